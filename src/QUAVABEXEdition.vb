''' <summary>
''' Std is 0, so an unset QUAVABEXEdition value means Std.
''' </summary>
Public Enum QUAVABEXEdition
    Std
    Pro
End Enum
