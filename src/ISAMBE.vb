''' <summary>
''' Names the two file ends, BOF (0) and EOF (1).
''' </summary>
Public Enum ISAMBE
    BOF
    EOF
End Enum
