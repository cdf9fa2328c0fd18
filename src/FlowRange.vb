Imports atcData

''' <summary>
''' The flows a concentration is computed over, given as percentiles ("%") or as flow values. A
''' bound of -99 is unset until SetRangeValue fills it from a flow series.
''' </summary>
Public Class FlowRange
    ''' <summary>
    ''' Each of the four bounds starts at -99. With this value the ordering test in Validated fails
    ''' for an unset pair of flow values, because -99 is not below -99.
    ''' </summary>
    Public LowValue As Double = -99
    Public HighValue As Double = -99
    Public LowPercentile As Double = -99
    Public HighPercentile As Double = -99
    ''' <summary>The fewest flows the range must hold: a count, or a percent of all flows ("10%").</summary>
    Public MinDatasetSizeText As String = ""
    ''' <summary>Why Validated failed, empty when it passed.</summary>
    Public Status As String = ""
    ''' <summary>
    ''' This is fixed by the constructor and copied by Clone. It decides which pair of bounds is the
    ''' input and which pair SetRangeValue derives from the flows.
    ''' </summary>
    Private pIsPercentile As Boolean

    ''' <summary>
    ''' Only the exact string "%" selects percentiles. Any other aType, including an empty string,
    ''' takes aLow and aHigh as flow values.
    ''' </summary>
    Public Sub New(ByVal aLow As Double, ByVal aHigh As Double, ByVal aType As String)
        pIsPercentile = (aType = "%")
        If pIsPercentile Then
            LowPercentile = aLow
            HighPercentile = aHigh
        Else
            LowValue = aLow
            HighValue = aHigh
        End If
    End Sub

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy. Every field is a number, a Boolean or an immutable
    ''' string, so changing the bounds or Status of the clone leaves the original unchanged.
    ''' </summary>
    Public Function Clone() As FlowRange
        Return CType(MemberwiseClone(), FlowRange)
    End Function

    ''' <summary>Fills the flow values from the percentiles, or the percentiles from the flow values.</summary>
    Public Sub SetRangeValue(ByVal aFlowTs As atcTimeseries)
        Dim lFlows As List(Of Double) = SortedFlows(aFlowTs)
        ' When the series has no usable flows, the derived pair keeps whatever it held before,
        ' which is -99 if it was never filled.
        If lFlows.Count = 0 Then Exit Sub
        If pIsPercentile Then
            LowValue = FlowAt(lFlows, LowPercentile)
            HighValue = FlowAt(lFlows, HighPercentile)
        Else
            ' The low bound counts flows strictly below it and the high bound counts flows at or
            ' below it, so flows equal to either bound fall inside the range. For example, with
            ' flows 1, 2, 3, 4, a low of 2 and a high of 3, the percentiles are 100*1/4 = 25 and
            ' 100*3/4 = 75.
            LowPercentile = 100.0 * lFlows.FindAll(Function(aFlow) aFlow < LowValue).Count / lFlows.Count
            HighPercentile = 100.0 * lFlows.FindAll(Function(aFlow) aFlow <= HighValue).Count / lFlows.Count
        End If
    End Sub

    Public Function IsFullRange(ByVal aFlowTs As atcTimeseries) As Boolean
        ' Percentiles are judged without reading the flows. Flow values are judged against the
        ' smallest and largest flow, and a series with no flows counts as full.
        If pIsPercentile Then Return LowPercentile <= 0 AndAlso HighPercentile >= 100
        Dim lFlows As List(Of Double) = SortedFlows(aFlowTs)
        Return lFlows.Count = 0 OrElse (LowValue <= lFlows(0) AndAlso HighValue >= lFlows(lFlows.Count - 1))
    End Function

    ''' <summary>True when the range is ordered, within the flows and holds enough of them.</summary>
    Public Function Validated(ByVal aFlowTs As atcTimeseries) As Boolean
        Dim lFlows As List(Of Double) = SortedFlows(aFlowTs)
        ' Flow values are compared as they are. In percentile mode, these are recomputed from the
        ' current flows, so SetRangeValue does not have to run first.
        Dim lLow As Double = LowValue
        Dim lHigh As Double = HighValue
        Status = ""
        ' The tests run in order and only the first failure is recorded: percentile bounds, then
        ' ordering, then an empty series, then the count.
        If pIsPercentile AndAlso (LowPercentile < 0 OrElse HighPercentile > 100) Then
            Status = "percentiles must lie within 0 and 100"
        ElseIf (pIsPercentile AndAlso LowPercentile >= HighPercentile) OrElse (Not pIsPercentile AndAlso lLow >= lHigh) Then
            Status = "low bound is not below high bound"
        ElseIf lFlows.Count = 0 Then
            Status = "no flow values"
        Else
            If pIsPercentile Then
                lLow = FlowAt(lFlows, LowPercentile)
                lHigh = FlowAt(lFlows, HighPercentile)
            End If
            Dim lCount As Integer = lFlows.FindAll(Function(aFlow) aFlow >= lLow AndAlso aFlow <= lHigh).Count
            Dim lMinSize As Double = 1
            ' Val reads only the leading number, so "10%" gives 10. With 200 flows that gives a
            ' minimum of 20, and "0.2%" would give 0.4, which is raised to 1. Blank text also
            ' gives a minimum of 1.
            If MinDatasetSizeText.Trim.EndsWith("%") Then
                lMinSize = Math.Max(1, Val(MinDatasetSizeText) / 100 * lFlows.Count)
            ElseIf MinDatasetSizeText.Trim <> "" Then
                lMinSize = Math.Max(1, Val(MinDatasetSizeText))
            End If
            ' The limit can be fractional, so it is rounded up in the message. A minimum of 20.5
            ' rejects 20 flows and reports "fewer than 21".
            If lCount < lMinSize Then Status = lCount & " flow values within the range, fewer than " & Math.Ceiling(lMinSize)
        End If
        Return Status = ""
    End Function

    ''' <summary>
    ''' The loop reads Values from 1 to numValues, drops NaN values and sorts the rest in ascending
    ''' order, so callers can take element 0 as the smallest flow and the last element as the
    ''' largest.
    ''' </summary>
    Private Shared Function SortedFlows(ByVal aFlowTs As atcTimeseries) As List(Of Double)
        Dim lFlows As New List(Of Double)
        For lIndex As Integer = 1 To aFlowTs.numValues
            If Not Double.IsNaN(aFlowTs.Values(lIndex)) Then lFlows.Add(aFlowTs.Values(lIndex))
        Next
        lFlows.Sort()
        Return lFlows
    End Function

    ''' <summary>
    ''' The function needs a non-empty list, and every caller checks this first. It interpolates
    ''' linearly on the rank p/100*(n-1), with p clamped to 0..100. For flows 10, 20, 30, 40, 50 at
    ''' the 30th percentile, the rank is 1.2, so the result is 20 + 0.2*(30-20) = 22.
    ''' </summary>
    Private Shared Function FlowAt(ByVal aSortedFlows As List(Of Double), ByVal aPercentile As Double) As Double
        Dim lRank As Double = Math.Max(0, Math.Min(100, aPercentile)) / 100 * (aSortedFlows.Count - 1)
        Dim lLow As Integer = Math.Floor(lRank)
        ' This returns the last flow at the 100th percentile or when there is only one flow, where
        ' lLow+1 would run past the end of the list.
        If lLow >= aSortedFlows.Count - 1 Then Return aSortedFlows(aSortedFlows.Count - 1)
        Return aSortedFlows(lLow) + (lRank - lLow) * (aSortedFlows(lLow + 1) - aSortedFlows(lLow))
    End Function
End Class
