''' <summary>
''' A land use (PERLND "P" or IMPLND "I" and its id) and the percent of its area that drains
''' through the reach's BMP.
''' </summary>
Public Class clsBMPLanduse
    Public LanduseId As Integer
    Public LanduseType As String = ""
    Public LandusePct4BMP As Double

    Public Sub New(ByVal aLanduseId As Integer, ByVal aPct As Double)
        LanduseId = aLanduseId
        LandusePct4BMP = aPct
    End Sub
End Class
