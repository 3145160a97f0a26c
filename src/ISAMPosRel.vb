''' <summary>
''' Only -1 and 1 exist; no member has the value 0.
''' </summary>
Public Enum ISAMPosRel
    LT = -1     ' v < rcd
    GT = 1      ' v > rcd
End Enum
