''' <summary>
''' Status codes where OK is 0, so an unset value reads as OK.
''' </summary>
Public Enum ISAMErrNum
    OK
    MiscErr
    DupKey
    EOF
    NoRecRead
    NotFound
    PosLost
    PosNotSet
    ResourceLocked
End Enum
