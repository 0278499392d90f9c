''' <summary>The cutting shape of a tool in the cut view.</summary>
Public Enum CutToolType
    Flat
    Ballnose
    VBit
End Enum
