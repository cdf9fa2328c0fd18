Imports atcData
Imports atcUtility
Imports MapWinUtility
Imports atcTimeseriesStatistics

Public Class clsUtil

    ''' <summary>
    ''' Calculating geometric mean (or sub-geometric mean) of given timeseries
    ''' </summary>
    ''' <param name="aWQts">Target constituent timeseries, ex. Sediment, TP, Bacteria</param>
    ''' <param name="aSpecs">Calculation specification (start/end date, significant digit, use log transform or not)</param>
    ''' <returns>The geometric mean</returns>
    ''' <remarks></remarks>
    Public Shared Function GeoMetricMean(ByVal aWQts As atcTimeseries, _
                                         Optional ByVal aSpecs As atcDataAttributes = Nothing) As Double
        ' Values are read from index 1 to numValues. Only positive values count in the divisor.
        ' Zeros, negatives and missing (NaN) values add 0 to the sum, so they drop out entirely: 0,
        ' 10 and 1000 give 10^((0+1+3)/2) = 100 with log transform and (0+10+1000)/2 = 505
        ' without. Returns 0.0 when no value is positive.
        Dim aGeoMeanOrSubGeoMean As Double = 0.0
        Dim sumLOG10ofAllValues As Double = 0.0
        Dim numPositiveValues As Double = 0.0
        Dim aValue As Double

        Dim lUseLogTransform As Boolean = False
        Dim lStartDate As Double = -99.0
        Dim lEndDate As Double = -99.0
        Dim lSigDigit As Integer = -99

        If aSpecs IsNot Nothing Then
            With aSpecs
                lUseLogTransform = .GetValue("Log", False) 'defaulted false, not use log transform
                lStartDate = .GetValue("Start", -99)
                lEndDate = .GetValue("End", -99)
                lSigDigit = .GetValue("SigDigit", -99)
            End With
            ' An empty or reversed date range disables subsetting. So does leaving either date at
            ' the -99 default, since both must be above 0.
            If lStartDate >= lEndDate Then
                lStartDate = -99
                lEndDate = -99
            End If
        End If

        If lStartDate > 0 AndAlso lEndDate > 0 Then
            Dim lNewTs As atcTimeseries = SubsetByDate(aWQts, lStartDate, lEndDate, Nothing)
            aWQts = lNewTs
        End If

        Dim lNumVals As Integer = aWQts.numValues
        For j As Integer = 1 To lNumVals
            aValue = aWQts.Values(j)
            'round value if needed
            If lSigDigit > 0 Then aValue = Math.Round(aValue, lSigDigit)

            'NOTES ON GEO MEAN CALCULATION:
            ' It calculates the average from values greater than 0
            'In case of value equal to 0, it doesn not include value 0 in the average
            'Results do not change with user adding or removing some rows with 0-values
            'as long as these rows DO NOT contain the starting or ending dates 
            '   =GEOMEAN(Array) results 1.67057331
            'Geo Mean manual formula calculation results 4.79857103, see below:
            ' =LOG(1,10) results 0
            ' =LOG(10,10) results 1
            ' =LOG(100,10) results 2
            ' =LOG(1000,10) results 3
            ' =(0+0+0+3)/4 results 0.75
            '   =10^0.75 results 4.79857103
            If aValue > 0.0 Then
                ' Rounding happens before this test, so a value that rounds to 0 is not counted,
                ' for example 0.004 with SigDigit 2.
                numPositiveValues += 1.0 'found one positive value
            End If

            If lUseLogTransform Then
                If aValue > 0.0 Then aValue = Math.Log10(aValue) Else aValue = 0.0
            ElseIf Not aValue > 0.0 Then
                aValue = 0.0
            End If
            sumLOG10ofAllValues += aValue
        Next
        If numPositiveValues > 0.0 Then
            If lUseLogTransform Then
                aGeoMeanOrSubGeoMean = 10 ^ (sumLOG10ofAllValues / numPositiveValues)
            Else
                aGeoMeanOrSubGeoMean = sumLOG10ofAllValues / numPositiveValues
            End If
        End If
        Return aGeoMeanOrSubGeoMean
    End Function

    ''' <summary>
    ''' Returns sum(c*q)/sum(q). For example, c = 2, 4 and q = 1, 3 give (2+12)/4 = 3.5. With log
    ''' transform the result is 10^((0.301 + 3*0.602)/4), about 3.36. Returns 0.0 when no flow is
    ''' counted.
    ''' </summary>
    Public Shared Function FlowWeightedConc(ByVal aWQts As atcTimeseries, ByVal aFlowts As atcTimeseries, _
                                            Optional ByVal aSpec As atcDataAttributes = Nothing) As Double

        Dim aMean As Double
        aMean = 0.0

        Dim sumAllValues As Double = 0.0
        Dim sumAllFlows As Double = 0.0
        Dim aValue, aValueFlow As Double

        Dim lUseLogTransform As Boolean = False
        Dim lStartDate As Double = -99.0
        Dim lEndDate As Double = -99.0
        Dim lSigDigit As Integer = -99
        Dim lFlowRange As FlowRange = Nothing

        If aSpec IsNot Nothing Then
            With aSpec
                lUseLogTransform = .GetValue("Log", False) 'defaulted false, not use log transform
                lStartDate = .GetValue("Start", -99)
                lEndDate = .GetValue("End", -99)
                lSigDigit = .GetValue("SigDigit", -99)
                lFlowRange = .GetValue("FlowRange", Nothing)
            End With
            If lStartDate >= lEndDate Then
                lStartDate = -99
                lEndDate = -99
            End If
        End If

        ' Values are paired by index, so both series are cut to the same span: the explicit dates
        ' if valid, else their common dates.
        If lStartDate > 0 AndAlso lEndDate > 0 Then
            Dim lNewTs As atcTimeseries = SubsetByDate(aWQts, lStartDate, lEndDate, Nothing)
            aWQts = lNewTs
            lNewTs = SubsetByDate(aFlowts, lStartDate, lEndDate, Nothing)
            aFlowts = lNewTs
        Else
            'get timeseries with common dates
            Dim lTsGroup As New atcTimeseriesGroup
            lTsGroup.Add(aWQts)
            lTsGroup.Add(aFlowts)
            Dim lStartingDate As Double, lCommonStartingDate As Double
            Dim lEndingDate As Double, lCommonEndingDate As Double
            If CommonDates(lTsGroup, lStartingDate, lEndingDate, lCommonStartingDate, lCommonEndingDate) Then
                ' Subsetting only happens when the common span differs from the overall span.
                If lStartingDate <> lCommonStartingDate OrElse lEndingDate <> lCommonEndingDate Then 'get sub set of dates
                    aWQts = SubsetByDate(aWQts, lCommonStartingDate, lCommonEndingDate, Nothing)
                    aFlowts = SubsetByDate(aFlowts, lCommonStartingDate, lCommonEndingDate, Nothing)
                End If
            End If
            lTsGroup.Clear()
        End If

        Dim lIsFullRange As Boolean = True
        If lFlowRange IsNot Nothing Then
            'check if this is full range
            lIsFullRange = lFlowRange.IsFullRange(aFlowts)
            ' A bound below -90 marks the range as unset, and SetRangeValue then fills it from
            ' this flow series. lIsFullRange is taken before this happens.
            If lFlowRange.LowValue < -90 OrElse lFlowRange.HighValue < -90 OrElse lFlowRange.LowPercentile < -90 OrElse lFlowRange.HighPercentile < -90 Then
                'spec is set by use to use dataset, should updates ranges 
                lFlowRange.SetRangeValue(aFlowts)
            End If
        End If

        Dim lNumVals As Integer = aWQts.numValues
        For j As Integer = 1 To lNumVals
            aValue = aWQts.Values(j)
            aValueFlow = aFlowts.Values(j)
            If lFlowRange IsNot Nothing AndAlso Not lIsFullRange Then
                ' Bounds are inclusive, so a flow equal to LowValue or HighValue is kept.
                If aValueFlow < lFlowRange.LowValue OrElse _
                   aValueFlow > lFlowRange.HighValue Then
                    'skip this value if flow date is not inside flow range
                    Continue For
                End If
            End If
            ' A negative, NaN or infinite concentration or flow removes the pair from both sums. A
            ' zero flow is kept but adds nothing.
            If aValue >= 0.0 AndAlso aValueFlow >= 0.0 AndAlso _
               Not Double.IsNaN(aValue) AndAlso Not Double.IsNaN(aValueFlow) AndAlso Not Double.IsInfinity(aValue) AndAlso Not Double.IsInfinity(aValueFlow) Then 'check for NoData, out of range, etc.
                'round value if needed
                If lSigDigit > 0 Then aValue = Math.Round(aValue, lSigDigit)
                If lUseLogTransform Then
                    ' A non-positive concentration enters as log 0, so it is weighted like a
                    ' concentration of 1.
                    If aValue > 0 Then aValue = Math.Log10(aValue) Else aValue = 0.0
                End If
                sumAllValues += aValue * aValueFlow
                sumAllFlows += aValueFlow
            End If
        Next
        If sumAllFlows > 0.0 Then
            If lUseLogTransform Then
                aMean = 10 ^ (sumAllValues / sumAllFlows)
            Else
                aMean = sumAllValues / sumAllFlows
            End If
        End If
        Return aMean
    End Function

    ''' <summary>
    ''' Fits a least-squares line y = y0 + slope*x over the first min(length) pairs and solves it
    ''' for x at aY. For example, xs 0, 1, 2 and ys 10, 8, 6 give slope -2 and y0 10, so aY 7
    ''' returns 1.5. Equal x values, fewer than two pairs or a flat line cause a Double division by
    ''' zero, which yields Infinity or NaN rather than an exception.
    ''' </summary>
    Public Shared Function GetChangePct(ByVal aXs() As Double, ByVal aYs() As Double, ByVal aY As Double) As Double
        Dim n As Integer = aXs.Length
        If n > aYs.Length Then n = aYs.Length

        Dim sx As Double
        Dim sy As Double
        Dim sx2 As Double
        Dim sxy As Double
        Dim slope As Double
        Dim y0 As Double

        For i As Integer = 0 To n - 1
            sx += aXs(i)
            sy += aYs(i)
            sx2 += aXs(i) * aXs(i)
            sxy += aXs(i) * aYs(i)
        Next

        'calculate LR
        slope = (n * sxy - sx * sy) / (n * sx2 - sx * sx)
        y0 = ((sy * sx2) - (sxy * sx)) / ((n * sx2) - (sx * sx))

        'find aX when aY is given
        Dim ax_found As Double = (aY - y0) / slope
        Return ax_found
    End Function

    ''' <summary>
    ''' Writes a debug dump to a fixed path. A failed delete is ignored, and a failed open returns
    ''' without writing. Rows stop at the shortest series, and each row pairs Dates.Value(k) with
    ''' Value(k + 1), with dates written as raw numbers.
    ''' </summary>
    Public Shared Sub DbgWriteTsers(ByVal aTsGroup As atcTimeseriesGroup)
        ' Count is used as a Boolean here, so any nonzero count passes.
        If Not aTsGroup Is Nothing AndAlso aTsGroup.Count Then
            Dim outFlow As String = "C:\Tmp\TserListing.txt"
            If IO.File.Exists(outFlow) Then
                Try
                    IO.File.Delete(outFlow)
                Catch ex As Exception

                End Try
            End If
            Dim mStreamFlowOutput As System.IO.StreamWriter = Nothing
            Try
                mStreamFlowOutput = New System.IO.StreamWriter(outFlow, False)
            Catch ex As Exception
                If mStreamFlowOutput IsNot Nothing Then
                    mStreamFlowOutput.Close()
                    mStreamFlowOutput = Nothing
                End If
                Return
            End Try
            Dim aHeader As String = ""
            Dim maxNumRows As Integer = Integer.MaxValue
            For i As Integer = 0 To aTsGroup.Count - 1
                aHeader &= "Date" & vbTab & aTsGroup(i).Attributes.GetValue("Constituent", Nothing) & vbTab
                If aTsGroup(i).numValues < maxNumRows Then
                    maxNumRows = aTsGroup(i).numValues
                End If
            Next
            mStreamFlowOutput.WriteLine(aHeader)
            For k As Integer = 0 To maxNumRows - 1
                For i As Integer = 0 To aTsGroup.Count - 1
                    With aTsGroup(i)
                        'writing out date and value
                        mStreamFlowOutput.Write(.Dates.Value(k) & vbTab & .Value(k + 1) & vbTab)
                    End With
                Next
                'end with new line
                mStreamFlowOutput.Write(vbCrLf)
            Next
            mStreamFlowOutput.Flush()
            mStreamFlowOutput.Close()
            mStreamFlowOutput.Dispose()
            mStreamFlowOutput = Nothing
        End If
    End Sub


End Class
