''' <summary>
''' Sharing levels None, Read, ReadWrite, valued 0 to 2, so unset means None.
''' </summary>
Public Enum ISAMShare
    None
    Read
    ReadWrite
End Enum
