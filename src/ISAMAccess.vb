''' <summary>
''' Access mode choice, Read (0) or ReadWrite (1), numbered by declaration order.
''' </summary>
Public Enum ISAMAccess
    Read
    ReadWrite
End Enum
