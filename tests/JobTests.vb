Imports atcControls
Imports atcData
Imports atcUtility
Imports MapWinUtility
Imports LoadReductionTool
Imports System.Windows.Forms

''' <summary>The jobs of the main window, through clsProject as frmMain joins it.</summary>
Public Class JobTests

    ''' <summary>
    ''' Finds a cell by its headers, taking row 0 as the constituent header row and column 0 as the
    ''' reach-id column, and returns {row, column}; Enumerable.First throws if either header is
    ''' absent, which fails the calling test.
    ''' </summary>
    Private Shared Function Cell(ByVal aGrid As atcGridSource, ByVal aReach As Integer, ByVal aConstituent As String) As Integer()
        Dim lColumn As Integer = Enumerable.Range(0, aGrid.Columns).First(Function(aColumn) aGrid.CellValue(0, aColumn) = aConstituent)
        Dim lRow As Integer = Enumerable.Range(0, aGrid.Rows).First(Function(aRow) aGrid.CellValue(aRow, 0) = CStr(aReach))
        Return {lRow, lColumn}
    End Function

    ''' <summary>Apply BMP then Run Model, as btnReduce_Click and btnCalc_Click do; False when no reach is left.</summary>
    Private Shared Function Trial(ByVal aProject As clsProject) As Boolean
        ' A False from SetupBMPs ends the trial before any run, and callers such as the auto-run
        ' loop rely on that to stop.
        If Not aProject.SetupBMPs Then Return False
        ' Clears the shared data manager before the run so OpenOutputDataSources reopens the new
        ' trial's output files.
        atcDataManager.Clear()
        aProject.Run(aProject.Name, Path.GetDirectoryName(aProject.Name), aProject.attShowStatus)
        Assert.True(aProject.attNewSimulationDone)
        aProject.OpenOutputDataSources()
        ' The progress message carries TrialCount, so each trial's recorded loads are labelled
        ' with the trial just run.
        aProject.RecordLoads("Compute concentrations for all rchres after trial run " & aProject.TrialCount)
        Return True
    End Function

    <Fact>
    Public Sub BrowseUciShowsTheTargetedReachesInRedWhereAboveTarget()
        Dim lProject As clsProject = OpenProject(CopySample())
        Dim lGrid As atcGridSource = lProject.BuildReachEndpointGridSource
        ' Four rows means the header row from Cell plus one row for each of reaches 10, 20 and 30.
        Assert.Equal(4, lGrid.Rows)
        Dim lBact10() As Integer = Cell(lGrid, 10, "BACT")
        ' The cell text must be the load concentration formatted exactly as DoubleToString formats
        ' it with these width and format arguments, so any other formatting fails this check.
        Assert.Equal(DoubleToString(Load(lProject, 10, "BACT").LoadConc, 10, "#0.000", , "#", 5), lGrid.CellValue(lBact10(0), lBact10(1)))
        Assert.Equal(Drawing.Color.Red, lGrid.CellColor(lBact10(0), lBact10(1)))
        Dim lBact20() As Integer = Cell(lGrid, 20, "BACT")
        Assert.NotEqual(Drawing.Color.Red, lGrid.CellColor(lBact20(0), lBact20(1)))
        ' Reach 30 CBOD is only bounded between 7 and 12, since its exact value depends on the
        ' sample simulation.
        Assert.InRange(Load(lProject, 30, "CBOD").LoadConc, 7.0, 12.0)
    End Sub

    <Fact>
    Public Sub BrowseSpecLoadsTheSpecForAUciThatHadNone()
        Dim lUci As String = CopySample(False)
        ' Queues Ok as the answer to one Logger message raised while opening a project whose spec
        ' is not ready.
        Logger.QueuedAnswers.Enqueue("Ok")
        Dim lProject As clsProject = OpenProject(lUci)
        Assert.False(lProject.SPECIsReady)
        ' Copies a fresh sample's spec under a different extension, so OpenSpec is exercised with
        ' a file name not derived from the UCI.
        File.Copy(Path.Combine(Path.GetDirectoryName(CopySample()), "basin.lrtspec"), Path.ChangeExtension(lUci, "other"))
        Assert.True(lProject.OpenSpec(Path.ChangeExtension(lUci, "other")))
        ' The spec is applied and loads recorded again before the grid is built, because the red
        ' colouring comes from these loads checked against the spec targets.
        lProject.ApplySpecs()
        lProject.RecordLoads()
        Dim lGrid As atcGridSource = lProject.BuildReachEndpointGridSource
        Dim lSed20() As Integer = Cell(lGrid, 20, "SED")
        Assert.Equal(Drawing.Color.Red, lGrid.CellColor(lSed20(0), lSed20(1)))
    End Sub

    <Fact>
    Public Sub SpecTemplateWritesAreasRemovalsPointSourcesAndFlows()
        Dim lProject As clsProject = OpenProject(CopySample())
        Dim lArgs As New atcCollection
        lArgs.Add("Maximum Run", "40")
        lArgs.Add("Tolerance% (0-100%)", "20")
        lArgs.Add("Maximum BMPRAC (>0 and <=1)", "0.9")
        lArgs.Add("Ignore Overapply BMP Check", False)
        Dim lTemplate As String = Path.Combine(Path.GetDirectoryName(lProject.Name), "basin_template.lrtspec")
        ' The four argument keys match the labels of the template dialog, and False for the
        ' overapply check must appear as 0 in the file.
        Assert.True(lProject.WriteSpecFile(lTemplate, lArgs))
        Dim lLines() As String = File.ReadAllLines(lTemplate)
        Assert.Contains("MAXRUN" & vbTab & "40", lLines)
        Assert.Contains("IGNOREBMPOVERAPPLY" & vbTab & "0", lLines)
        ' One area row per reach and land use: reach 20, type i, id 101, then the two area values.
        Assert.Contains("20" & vbTab & "i" & vbTab & "101" & vbTab & "100" & vbTab & "300", lLines)
        Dim lSed As String = lLines.First(Function(aLine) aLine.StartsWith("10" & vbTab & "SED" & vbTab))
        ' Precision 1 compares to one decimal place, so the written concentration only has to
        ' match LoadConc after rounding.
        Assert.Equal(Load(lProject, 10, "SED").LoadConc, Double.Parse(lSed.Split(vbTab)(2)), 1)
        ' The removal column reads 0.999 for reach 10 SED, not the 0.9 passed as Maximum BMPRAC.
        Assert.Equal("0.999", lSed.Split(vbTab)(4))
        ' A point-source row gives the WDM, dataset 501, reach 30 and the CBOD member text,
        ' tab-separated.
        Assert.Contains("WDM1" & vbTab & "501" & vbTab & "30" & vbTab & "CBOD/OXIF:2:0", lLines)
        Dim lFlows() As String = File.ReadAllLines(Path.ChangeExtension(lTemplate, ".Flow.txt"))(2).Split(vbTab)
        Assert.Equal("10", lFlows(0))
        ' The flow file's third line (index 2) starts with reach 10, and its flows must rise
        ' across fields 1, 11 and 25.
        Assert.True(CDbl(lFlows(1)) < CDbl(lFlows(11)) AndAlso CDbl(lFlows(11)) < CDbl(lFlows(25)))
    End Sub

    <Fact>
    Public Sub SpecTemplateAndApplyBmpTakeLanduseAreasGivenForEveryReach()
        Dim lUci As String = CopySample()
        Dim lSpec As String = Path.ChangeExtension(lUci, ".lrtspec")
        ' Replacing reach 30 with * in the P 102 area row turns that land use into one given for
        ' every reach.
        File.WriteAllText(lSpec, File.ReadAllText(lSpec).Replace("30" & vbTab & "P" & vbTab & "102", "*" & vbTab & "P" & vbTab & "102"))
        Dim lProject As clsProject = OpenProject(lUci)
        ' Exactly one land use must then be listed as applying to all reaches.
        Assert.Equal(1, lProject.attSpec.ListLandusesForAllReaches.Count)
        Assert.True(lProject.WriteSpecFile(Path.Combine(Path.GetDirectoryName(lUci), "basin_template.lrtspec")))
        Assert.True(lProject.CheckFlowRanges)
    End Sub

    <Fact>
    Public Sub ReportHasARowPerTargetedReachAndConstituent()
        Dim lProject As clsProject = OpenProject(CopySample())
        Dim lReport As String = Path.ChangeExtension(lProject.Name, "rpt")
        Assert.True(lProject.WriteReportFile(lReport, True))
        Dim lRows As List(Of String()) = File.ReadAllLines(lReport).Skip(1).Select(Function(aLine) aLine.Split(vbTab)).ToList
        ' Rows follow reach order and, within a reach, spec order, with a final *** *** row after
        ' the last targeted pair.
        Assert.Equal({"10 SED", "10 BACT", "20 SED", "30 SED", "30 CBOD", "*** ***"}, lRows.Select(Function(aRow) aRow(0) & " " & aRow(1)).ToArray)
        Assert.Equal("0", lRows(0)(6))
        ' Column 13 of the reach 30 CBOD row holds 10.00, printed with two decimals.
        Assert.Equal("10.00", lRows(4)(13))
    End Sub

    <Fact>
    Public Sub StatusSwitchesTheProgressMessagesOfLoading()
        Dim lProject As clsProject = OpenProject(CopySample())
        Dim lLog As String = Path.ChangeExtension(lProject.Name, "log")
        ' The log file is the only evidence checked, so both RecordLoads calls must run after
        ' logging starts.
        Logger.StartToFile(lLog)
        lProject.attShowStatus = False
        lProject.RecordLoads("Quiet step")
        lProject.attShowStatus = True
        lProject.RecordLoads("Shown step")
        Dim lText As String = File.ReadAllText(lLog)
        Assert.DoesNotContain("Quiet step", lText)
        Assert.Contains("Shown step", lText)
    End Sub

    <Fact>
    Public Sub ApplyBmpSavesTheNextTrialWithBmpracsAndTheirRouting()
        Dim lProject As clsProject = OpenProject(CopySample())
        Assert.True(lProject.CheckFlowRanges)
        ' SetupBMPs saves the next trial as basin_try1.uci and leaves the project unedited.
        Assert.True(lProject.SetupBMPs)
        Assert.EndsWith("basin_try1.uci", lProject.Name)
        Assert.False(lProject.Edited)
        Dim lReach10 As clsReach = lProject.attListRchres.ItemByKey(10)
        Assert.Equal(100.0, lReach10.AreaOfLanduseInReach("I101"), 6)
        ' The lookup value for IMPLND 101 routed through BMPRAC 10 is 2; the test adds 2 and
        ' compares with 4.
        Assert.Equal(4, lProject.MassLinkUsageLookupNew.ItemByKey("IMPLND|101|BMPRAC|10") + 2)
        ' Reach 30 gets no BMPRAC operation.
        Assert.Null(lProject.OpnBlks("BMPRAC").OperFromId(30))
        Dim lSaved As New atcUCI.HspfUci
        ' Reading the saved file back checks what was written, not the project in memory.
        lSaved.FastReadUciForStarter(Nothing, lProject.Name)
        Dim lBmp As atcUCI.HspfOperation = lSaved.OpnBlks("BMPRAC").OperFromId(10)
        ' BMPRAC 10 must sit immediately before RCHRES 10 in the operation sequence.
        Assert.Equal(lSaved.OpnSeqBlock.Opns.IndexOf(lSaved.OpnBlks("RCHRES").OperFromId(10)) - 1, lSaved.OpnSeqBlock.Opns.IndexOf(lBmp))
        ' The SED removal saved on BMPRAC 10 equals the load's active BMPRAC to 4 decimals.
        Assert.Equal(Load(lProject, 10, "SED").attBMPRacActive, CDbl(lBmp.Removal.ItemByKey("SED")), 4)
        Dim lAreas = lSaved.Connections.Cast(Of atcUCI.HspfConnection).Where(Function(aConn) aConn.Typ = 3 AndAlso aConn.Source.VolName = "IMPLND" AndAlso aConn.Target.VolId = 10)
        ' The 100 units of I101 reaching reach 10 appear as two type-3 connections with factors 30
        ' and 70, in that order.
        Assert.Equal({30.0, 70.0}, lAreas.Select(Function(aConn) Math.Round(aConn.MFact, 4)).ToArray)
    End Sub

    <Fact>
    Public Sub ApplyBmpTakesAViolatedDoTargetInAReachWithoutCbod()
        Dim lProject As clsProject = OpenProject(CopySample())
        Dim lReach10 As clsReach = lProject.attListRchres.ItemByKey(10)
        lReach10.attLoads.Remove(Load(lProject, 10, "CBOD"))
        ' A DO target with threshold 5 and a trial-0 concentration of 4 is below its threshold,
        ' while reach 10 has no CBOD load left.
        Dim lDo As New clsLoadScenario(False) With {.attConstituent = "DO", .attThreshold = 5, .attTolerance = 0.5, .attBMPRACMax = 0.9, .IsTargeted = True, .attReach = lReach10}
        lDo.RecordBMPEffect(0, 0, 4)
        lReach10.attLoads.Add("DO", lDo)
        Assert.True(lProject.SetupBMPs)
    End Sub

    <Fact>
    Public Sub RunModelLowersATreatedReachAndKeepsTheTrialEcho()
        Dim lProject As clsProject = OpenProject(CopySample())
        Dim lStart As Double = Load(lProject, 10, "SED").LoadConc
        Assert.True(Trial(lProject))
        Assert.True(File.Exists(Path.ChangeExtension(lProject.Name, "ech")))
        ' The trial must cut reach 10 SED by more than 5 from its starting concentration.
        Assert.True(Load(lProject, 10, "SED").LoadConc < lStart - 5)
        ' Reach 20 CBOD must stay equal to its trial-0 concentration after the trial.
        Assert.Equal(Load(lProject, 20, "CBOD").attBMPHistory(0).attLoadConc, Load(lProject, 20, "CBOD").LoadConc, 6)
        Dim lAll As String = Path.ChangeExtension(lProject.Name, "all.rpt")
        Assert.True(lProject.WriteReportFileAll(lAll, True))
        Dim lAllLines() As String = File.ReadAllLines(lAll)
        ' After the first five columns the all-trials report has one column per trial
        ' concentration, then the BMPRAC of trial 1, then Achieved.
        Assert.Equal({"C0", "C1", "BMPRAC1", "Achieved"}, lAllLines(0).Split(vbTab).Skip(5).ToArray)
        Dim lSed10() As String = lAllLines.First(Function(aLine) aLine.StartsWith("10" & vbTab & "SED" & vbTab)).Split(vbTab)
        Assert.Equal(Load(lProject, 10, "SED").LoadConc, Double.Parse(lSed10(6)), 0.001)
        ' Column 6 (C1) holds the current concentration and column 7 the trial-1 BMP factor.
        Assert.Equal(Load(lProject, 10, "SED").attBMPHistory.ItemByKey(1).attBMPFactor, Double.Parse(lSed10(7)), 6)
    End Sub

    <Fact>
    Public Sub AutoRunEndsWithEveryTargetMetOrAtItsMaximum()
        Dim lProject As clsProject = OpenProject(CopySample())
        lProject.attAutoRun = True
        Logger.QueuedAnswers.Enqueue("OK")
        ' Trial returns False once SetupBMPs leaves no reach to treat; TrialCount must never pass
        ' the spec's MaxRun on the way.
        While Trial(lProject)
            Assert.True(lProject.TrialCount <= lProject.attSpec.MaxRun)
        End While
        ' The queued OK must have been consumed by a Logger message during the auto run.
        Assert.Empty(Logger.QueuedAnswers)
        For Each lReach As clsReach In lProject.attListRchres
            For Each lLoad As clsLoadScenario In lReach.attLoads
                ' Indexer -1 is taken as the last trial: each targeted load must end either not
                ' violated or with its BMPRAC at the maximum.
                If lLoad.IsTargeted Then Assert.True(Not lLoad(-1) OrElse lLoad.IsBMPatMax(-1), lReach.attId & " " & lLoad.attConstituent)
            Next
        Next
        Dim lPS As clsLoadScenario = CType(lProject.attListRchres.ItemByKey(30), clsReach).attLoadsPS.ItemByKey("CBOD")
        ' The reach 30 CBOD point source must end with an active factor below 1.
        Assert.True(lPS.attBMPRacActive < 1)
        Assert.True(lProject.WriteReportFile(Path.ChangeExtension(lProject.Name, "rpt"), True))
        Assert.Contains("10" & vbTab & "SED", File.ReadAllLines(Path.ChangeExtension(lProject.Name, "rpt")).First(Function(aLine) aLine.StartsWith("10" & vbTab & "SED")))
    End Sub

    <Fact>
    Public Sub AFailedRunKeepsItsEchoAndIsNotDone()
        Dim lProject As clsProject = OpenProject(CopySample())
        Assert.True(lProject.SetupBMPs)
        ' Deleting the input WDM before the run makes the simulation fail.
        File.Delete(Path.Combine(Path.GetDirectoryName(lProject.Name), "basin_in.wdm"))
        lProject.Run(lProject.Name, Path.GetDirectoryName(lProject.Name))
        Assert.False(lProject.attNewSimulationDone)
        ' The echo file stays on disk and holds the termination message even though the run
        ' failed.
        Assert.Contains("The RUN has been terminated.", File.ReadAllText(Path.ChangeExtension(lProject.Name, "ech")))
    End Sub

    <Fact>
    Public Sub TrialNamesCountOnFromTheCurrentTrial()
        Dim lProject As clsProject = OpenProject(CopySample())
        Dim lFolder As String = Path.GetDirectoryName(lProject.Name)
        lProject.TrialCount = 3
        File.WriteAllText(Path.Combine(lFolder, "proj_try4.uci"), "old")
        ' From TrialCount 3 the next name is _try4; the file already there is deleted, and
        ' TrialCount advances to 4.
        Assert.Equal(Path.Combine(lFolder, "proj_try4.uci"), lProject.GetNewUCIFilename(Path.Combine(lFolder, "proj_try3.uci")))
        Assert.Equal(4, lProject.TrialCount)
        Assert.False(File.Exists(Path.Combine(lFolder, "proj_try4.uci")))
        lProject.TrialCount = 0
        ' With TrialCount 0 and a UCI without a _try suffix, numbering starts at _try1.
        Assert.Equal(Path.Combine(lFolder, "proj_try1.uci"), lProject.GetNewUCIFilename(Path.Combine(lFolder, "proj.uci")))
    End Sub

    <Fact>
    Public Sub AFlowRangeThatCannotBeMetStopsTheTrial()
        Dim lUci As String = CopySample()
        Dim lSpec As String = Path.ChangeExtension(lUci, ".lrtspec")
        ' Raising the high percentile from 90 to 150 gives a range that FlowRange.Validated
        ' rejects, as in RuleTests.
        File.WriteAllText(lSpec, File.ReadAllText(lSpec).Replace(vbTab & "10" & vbTab & "90" & vbTab & "%", vbTab & "10" & vbTab & "150" & vbTab & "%"))
        Assert.False(OpenProject(lUci).CheckFlowRanges)
    End Sub

    <Fact>
    Public Sub ClosingAfterTrialsWritesTheLogThatTheNextSessionContinuesFrom()
        Dim lProject As clsProject = OpenProject(CopySample())
        ' AndAlso runs the second trial only if the first one succeeds.
        Assert.True(Trial(lProject) AndAlso Trial(lProject))
        Assert.True(lProject.WriteLogFile(Path.ChangeExtension(lProject.Name, "lrtini")))
        ' Appends a reach 10 SED PSBR row to the written log before it is read back.
        File.AppendAllText(Path.ChangeExtension(lProject.Name, "lrtini"), vbLf & "10" & vbTab & "SED" & vbTab & "PSBR" & vbTab & "1" & vbTab & "NA" & vbTab & "0" & vbLf)
        Dim lSpec As String = Path.ChangeExtension(Path.Combine(Path.GetDirectoryName(lProject.Name), "basin.uci"), ".lrtspec")
        Logger.QueuedAnswers.Enqueue("No")
        ' Answering No to the continue prompt opens the trial UCI with TrialCountStart 1.
        Assert.Equal(1, OpenProject(lProject.Name, lSpec).TrialCountStart)
        Logger.QueuedAnswers.Enqueue("Yes")
        ' Answering Yes makes the new session continue from the log, with TrialCountStart 2.
        Dim lNext As clsProject = OpenProject(lProject.Name, lSpec)
        Assert.Equal(2, lNext.TrialCountStart)
        lNext.TrialCount = lNext.TrialCountStart
        For Each lTrial As Integer In {1, 2}
            ' The reloaded BMP factors and concentrations of trials 1 and 2 must match the first
            ' session to 6 decimals.
            Assert.Equal(Load(lProject, 10, "SED").attBMPHistory.ItemByKey(lTrial).attBMPFactor, Load(lNext, 10, "SED").attBMPHistory.ItemByKey(lTrial).attBMPFactor, 6)
            Assert.Equal(Load(lProject, 10, "SED").attBMPHistory.ItemByKey(lTrial).attLoadConc, Load(lNext, 10, "SED").attBMPHistory.ItemByKey(lTrial).attLoadConc, 6)
        Next
        Assert.Equal(Load(lProject, 10, "SED").attBMPHistory(0).attLoadConc, Load(lNext, 10, "SED").attBMPHistory(0).attLoadConc, 6)
        Assert.True(lNext.SetupBMPs)
        ' Continuing from trial 2, the next saved trial is basin_try3.uci.
        Assert.EndsWith("basin_try3.uci", lNext.Name)
    End Sub

    ' frmMain_Load names the help file and Help or F1 asks for the cover topic. The test host has no
    ' entry assembly for frmMain_Load, so the two calls are made here as frmMain makes them.
    <Fact>
    Public Sub HelpShowsTheCoverPageFromTheProgramFolder()
        atcUtility.modFile.ShowHelp(ProgramDir & "LoadReductionTool.chm")
        atcUtility.modFile.ShowHelp("Cover.html")
        ' Single throws unless exactly one open form has this title, so the page must open once.
        Dim lPage As Form = Application.OpenForms.Cast(Of Form).Single(Function(aForm) aForm.Text = "Help - Cover.html")
        Assert.Contains("Apply BMP", lPage.Controls(0).Text)
        ' Closing the form keeps it from staying in Application.OpenForms after the test.
        lPage.Close()
    End Sub
End Class
