Imports atcData
Imports LoadReductionTool

''' <summary>The rules the jobs rest on: spec parsing, means, flow ranges and BMP estimates.</summary>
Public Class RuleTests

    ''' <summary>
    ''' Builds a daily series laid out like the WDM stub's datasets: Values(0) is NaN and Dates(0)
    ''' the start, so Series(2, 4) holds two values at indices 1 and 2.
    ''' </summary>
    Private Shared Function Series(ByVal ParamArray aValues() As Double) As atcTimeseries
        Dim lTs As New atcTimeseries
        lTs.Values = {Double.NaN}.Concat(aValues).ToArray
        lTs.Dates = New atcTimeseries With {.Values = Enumerable.Range(0, aValues.Length + 1).Select(Function(aDay) 43466.0 + aDay).ToArray}
        Return lTs
    End Function

    <Fact>
    Public Sub SpecOfTheSampleIsMergedIntoItsReaches()
        Dim lProject As clsProject = OpenProject(CopySample())
        With lProject.attSpec
            ' MaxRun 30, thresholds and the locked P101 all come from the sample spec merged into
            ' reaches 10, 20 and 30.
            Assert.Equal(30, .MaxRun)
            Dim lReach20 As clsReach = .ListReachesWithSpecs.ItemByKey(20)
            Dim lSed20 As clsLoadScenario = lReach20.attLoads.ItemByKey("SED")
            Assert.Equal(95.0, lSed20.attThreshold)
            Assert.True(lSed20.attLockedLanduseIDs.Contains("P101"))
            Dim lSed10 As clsLoadScenario = CType(.ListReachesWithSpecs.ItemByKey(10), clsReach).attLoads.ItemByKey("SED")
            Assert.Equal(90.0, lSed10.attThreshold)
            Dim lCbod As clsLoadScenario = CType(.ListReachesWithSpecs.ItemByKey(30), clsReach).attLoads.ItemByKey("CBOD")
            Assert.Equal(10.0, lCbod.attFlowRange.LowPercentile)
            Assert.Equal("P", CType(lReach20.attLanduses.ItemByKey("P101"), clsBMPLanduse).LanduseType)
        End With
        Dim lPS As clsLoadScenario = CType(lProject.attListRchres.ItemByKey(30), clsReach).attLoadsPS.ItemByKey("CBOD")
        Assert.Equal(501, lPS.attPointSourceDataId)
        ' Reach 30 has exactly one point-source load, the CBOD one on dataset 501.
        Assert.Equal(1, CType(lProject.attListRchres.ItemByKey(30), clsReach).attLoadsPS.Count)
    End Sub

    <Fact>
    Public Sub SpecLinesFollowTheirParsingRules()
        Dim lUci As String = CopySample()
        Dim lSpec As String = Path.ChangeExtension(lUci, ".lrtspec")
        ' Writes a spec of GLOBAL, LOCK and REMOVAL blocks with deliberately irregular values to
        ' pin each parsing rule.
        File.WriteAllText(lSpec, "GLOBAL" & vbLf & "MESSAGELEVEL" & vbTab & "4" & vbLf & "FLOWPERCENTILES" & vbTab & "90,10,50,10,x" & vbLf & "ROUNDING" & vbTab & "no" & vbLf & "END GLOBAL" & vbLf &
                             "LOCK" & vbLf & "10" & vbTab & "SED" & vbTab & "3,5,03" & vbTab & "2" & vbLf & "END LOCK" & vbLf &
                             "REMOVAL" & vbLf & "10" & vbTab & "SED" & vbTab & "50" & vbTab & "1" & vbTab & "1.5" & vbTab & "0" & vbLf &
                             "20" & vbTab & "SEDIMENT" & vbTab & "50" & vbTab & "1" & vbTab & "1.5" & vbTab & "0" & vbTab & "10" & vbLf & "END REMOVAL" & vbLf)
        Dim lProject As New clsProject(lUci, lSpec, ProgramDir, 1)
        With lProject.attSpec
            ' MESSAGELEVEL 4 in the spec must still leave MsgLevel at 0.
            Assert.Equal(0, .MsgLevel)
            ' The percentiles 90,10,50,10,x come back sorted, with the repeated 10 and the
            ' non-numeric x dropped.
            Assert.Equal({10, 50, 90}, .FlowPercentiles)
            Assert.False(.Rounding)
            Dim lLocked As clsLoadScenario = CType(.ListReachesWithSpecs.ItemByKey(10), clsReach).attLoads.ItemByKey("SED")
            Assert.False(lLocked.IsTargeted)
            Assert.Equal({"P3", "P5", "I2"}, lLocked.attLockedLanduseIDs.Cast(Of String).ToArray)
            Dim lSediment As clsLoadScenario = CType(.ListReachesWithSpecs.ItemByKey(20), clsReach).attLoads.ItemByKey("SEDIMENT")
            ' A removal maximum of 1.5 comes back as 0.999, and the seventh field of 10 still
            ' leaves a high percentile of 100.
            Assert.Equal(0.999, lSediment.attBMPRACMax)
            Assert.Equal(100.0, lSediment.attFlowRange.HighPercentile)
        End With
    End Sub

    <Fact>
    Public Sub MeansWeightAndTransformAsDocumented()
        ' Concentrations come first and flows second: (2*1 + 4*3)/(1 + 3) = 3.5.
        Assert.Equal(3.5, clsUtil.FlowWeightedConc(Series(2, 4), Series(1, 3)), 6)
        Dim lLog As New atcDataAttributes
        lLog.Add("Log", True)
        ' With Log set, the flow weighting applies to log10 concentrations and the result is
        ' transformed back with 10^.
        Assert.Equal(10 ^ ((Math.Log10(2) + 3 * Math.Log10(4)) / 4), clsUtil.FlowWeightedConc(Series(2, 4), Series(1, 3), lLog), 6)
        Dim lRange As New atcDataAttributes
        lRange.Add("FlowRange", New FlowRange(2, 10, "cfs"))
        ' Only pairs 2 and 3 count for the 2 to 10 cfs range: (4*3 + 5*6)/(3 + 6) = 42/9.
        Assert.Equal(42 / 9, clsUtil.FlowWeightedConc(Series(2, 4, 5, -1), Series(1, 3, 6, 2), lRange), 6)
        ' A total flow of zero gives 0, not a division error.
        Assert.Equal(0.0, clsUtil.FlowWeightedConc(Series(2), Series(0)))
        ' The zero is skipped: the geometric mean of 10 and 1000 is 100, and their plain mean 505.
        Assert.Equal(100.0, clsUtil.GeoMetricMean(Series(0, 10, 1000), lLog), 6)
        Assert.Equal(505.0, clsUtil.GeoMetricMean(Series(0, 10, 1000)), 6)
        ' -1 and NaN are skipped as well, so the mean stays 505.
        Assert.Equal(505.0, clsUtil.GeoMetricMean(Series(-1, 10, Double.NaN, 1000)), 6)
        ' 1.5 is where the straight line through (0,10), (1,8) and (2,6) reaches 7.
        Assert.Equal(1.5, clsUtil.GetChangePct({0, 1, 2}, {10, 8, 6}, 7), 6)
    End Sub

    <Fact>
    Public Sub FlowRangesFillAndValidateAgainstTheFlows()
        Dim lFlows As atcTimeseries = Series(1, 2, 3, 4, 5)
        Dim lPercent As New FlowRange(25, 75, "%")
        Assert.False(lPercent.IsFullRange(lFlows))
        lPercent.SetRangeValue(lFlows)
        ' For flows 1 to 5, the 25th and 75th percentiles give 2 and 4.
        Assert.Equal(2.0, lPercent.LowValue)
        Assert.Equal(4.0, lPercent.HighValue)
        Dim lClone As FlowRange = lPercent.Clone
        lClone.LowValue = 0
        ' The clone is independent: changing its LowValue leaves the original at 2.
        Assert.Equal(2.0, lPercent.LowValue)
        Assert.True(New FlowRange(0, 100, "%").IsFullRange(lFlows))
        ' A cfs range of 0 to 9 covers every flow from 1 to 5, so it counts as full.
        Assert.True(New FlowRange(0, 9, "cfs").IsFullRange(lFlows))
        Assert.True(lPercent.Validated(lFlows))
        Dim lReversed As New FlowRange(80, 20, "%")
        Assert.False(lReversed.Validated(lFlows))
        Assert.Contains("low bound", lReversed.Status)
        Assert.False(New FlowRange(10, 150, "%").Validated(lFlows))
        Dim lSmall As New FlowRange(25, 75, "%") With {.MinDatasetSizeText = "4"}
        ' Flows 2, 3 and 4 fall in the range; 3 values fall short of a minimum of 4 but meet 60%
        ' of 5.
        Assert.False(lSmall.Validated(lFlows))
        lSmall.MinDatasetSizeText = "60%"
        Assert.True(lSmall.Validated(lFlows))
        ' No flow lies in 6 to 9 cfs, so the range fails.
        Assert.False(New FlowRange(6, 9, "cfs").Validated(lFlows))
    End Sub

    ''' <summary>
    ''' History comes in (BMP factor, concentration) pairs, with trial index lIndex \ 2; an odd
    ''' count throws on aHistory(lIndex + 1).
    ''' </summary>
    Private Shared Function Scenario(ByVal aConstituent As String, ByVal aThreshold As Double, ByVal ParamArray aHistory() As Double) As clsLoadScenario
        Dim lLoad As New clsLoadScenario(False) With {.attConstituent = aConstituent, .attThreshold = aThreshold, .attTolerance = 0.5, .attBMPRACMax = 0.9, .IsTargeted = True}
        For lIndex As Integer = 0 To aHistory.Length - 1 Step 2
            lLoad.RecordBMPEffect(lIndex \ 2, aHistory(lIndex), aHistory(lIndex + 1))
        Next
        Return lLoad
    End Function

    <Fact>
    Public Sub ViolationAndOverApplicationFollowTheThreshold()
        Assert.True(Scenario("SED", 10, 0, 12)(-1))
        ' With tolerance 0.5, 10.00001 against a threshold of 10 is not a violation.
        Assert.False(Scenario("SED", 10, 0, 10.00001)(-1))
        ' DO works the other way round: below its threshold of 5 is a violation.
        Assert.True(Scenario("DO", 5, 0, 4)(-1))
        Assert.False(Scenario("DO", 5, 0, 6)(-1))
        Dim lHistory As clsLoadScenario = Scenario("SED", 10, 0, 12, 0.5, 8)
        Assert.False(lHistory(0))
        ' Dropping from 12 to 8 overshoots the 10 threshold by more than the tolerance, whereas
        ' 9.8 stays within it.
        Assert.True(lHistory.IsBMPOverApplied(-1))
        Assert.False(Scenario("SED", 10, 0, 12, 0.5, 9.8).IsBMPOverApplied(-1))
        ' Going from 8, already under the threshold, to 2 is not counted as over-application.
        Assert.False(Scenario("SED", 10, 0, 8, 0.5, 2).IsBMPOverApplied(-1))
        Dim lLast As New clsLoadScenario(True)
        lLast.RecordBMPEffect(0, 0, 12)
        lLast.RecordBMPEffect(1, 0.2, 11)
        lLast.RecordBMPEffect(2, 0.4, 10.5)
        ' A scenario built with True keeps only 2 of the 3 recorded trials, and LoadConc is the
        ' last concentration, 10.5.
        Assert.Equal(2, lLast.attBMPHistory.Count)
        Assert.Equal(10.5, lLast.LoadConc)
    End Sub

    <Fact>
    Public Sub EstimatesStepTowardsTheThresholdWithinTheMaximum()
        Dim lReach As New clsReach(OpenProject(CopySample()), 10)
        lReach.attLanduses.Add("I101", New clsBMPLanduse(101, 50) With {.LanduseType = "I"})
        Dim lLoad As clsLoadScenario = Scenario("SED", 10, 0, 12.5)
        lLoad.attReach = lReach
        ' With a reach holding 50 units of I101, 12.5 against a threshold of 10 gives a BMPRAC of
        ' 0.4.
        Assert.Equal(0.4, lLoad.BMPRACReg(), 6)
        Assert.Equal(0.0, Scenario("SED", 10, 0, 9.9).BMPRACReg())
        Dim lAtMax As clsLoadScenario = Scenario("SED", 10, 0, 20, 0.9, 15)
        ' A load whose last trial is already at the 0.9 maximum gets 0.9 again, and one already
        ' under its target, such as 9.9 SED or 4 DO, gets 0.
        Assert.Equal(0.9, lAtMax.BMPRACReg())
        Dim lDo As clsLoadScenario = Scenario("DO", 5, 0, 4)
        Assert.Equal(0.0, lDo.BMPRACReg())
    End Sub
End Class
