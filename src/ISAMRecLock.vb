''' <summary>
''' Record-lock settings No, Yes, Open, valued 0 to 2, so unset means No.
''' </summary>
Public Enum ISAMRecLock
    No
    Yes
    Open
End Enum
