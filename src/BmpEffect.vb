''' <summary>
''' One trial's BMP removal factor and the load or concentration it gave.
''' </summary>
Public Class BmpEffect
    Public attBMPFactor As Double
    Public attLoadConc As Double

    Public Sub New(ByVal aBMPFactor As Double, ByVal aLoadConc As Double)
        attBMPFactor = aBMPFactor
        attLoadConc = aLoadConc
    End Sub
End Class
