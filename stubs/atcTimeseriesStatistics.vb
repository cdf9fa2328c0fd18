' Stand-in for the atcTimeseriesStatistics plug-in: after Initialize, a timeseries' attributes
' compute Mean, Min, Max and the flow percentiles "%00".."%100" from its values.
Imports atcData

Namespace atcTimeseriesStatistics

    Public Class atcTimeseriesStatistics
        Public Sub Initialize()
            If Not atcDataAttributes.Calculators.Contains(AddressOf Compute) Then atcDataAttributes.Calculators.Add(AddressOf Compute)
        End Sub

        Private Shared Function Compute(ByVal aTs As atcTimeseries, ByVal aName As String) As Object
            Dim lValues As New List(Of Double)
            For lIndex As Integer = 1 To aTs.numValues
                If Not Double.IsNaN(aTs.Values(lIndex)) Then lValues.Add(aTs.Values(lIndex))
            Next
            If lValues.Count = 0 Then Return Nothing
            Dim lPercent As Integer
            ' This stub computes only Mean, Min, Max and the percentiles, and gives Nothing for
            ' any other name. The real plug-in also computes statistics such as the standard
            ' deviation.
            Select Case aName.ToUpper
                Case "MEAN" : Return lValues.Average
                Case "MIN" : Return lValues.Min
                Case "MAX" : Return lValues.Max
            End Select
            If aName.StartsWith("%") AndAlso Integer.TryParse(aName.Substring(1), lPercent) AndAlso lPercent >= 0 AndAlso lPercent <= 100 Then
                Return Percentile(lValues, lPercent)
            End If
            Return Nothing
        End Function

        ''' <summary>The value below which aPercent of the values lie, interpolated between ranks.</summary>
        Public Shared Function Percentile(ByVal aValues As List(Of Double), ByVal aPercent As Double) As Double
            Dim lSorted As New List(Of Double)(aValues)
            lSorted.Sort()
            Dim lRank As Double = aPercent / 100 * (lSorted.Count - 1)
            Dim lLow As Integer = Math.Floor(lRank)
            If lLow >= lSorted.Count - 1 Then Return lSorted(lSorted.Count - 1)
            Return lSorted(lLow) + (lRank - lLow) * (lSorted(lLow + 1) - lSorted(lLow))
        End Function
    End Class
End Namespace
