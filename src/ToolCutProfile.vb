''' <summary>One tool's cutting shape for the cut view, looked up by tool number.</summary>
Public Class ToolCutProfile
    Public Property Diameter As Double
    Public Property ToolType As CutToolType
    ''' <summary>Included angle of a V-bit, in degrees.</summary>
    Public Property VBitAngle As Double = 90.0
End Class
