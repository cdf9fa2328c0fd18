' Reads a tab-delimited specification file into collections of reaches, land uses and load
' scenarios. PopulateScenarios scans the file for GLOBAL, AREA, REMOVAL, LOCK and POINTSOURCE
' blocks, each closed by a matching END line, and hands each content line to the matching Specify
' routine. AREA, REMOVAL and LOCK lines go either into project-wide collections, when the reach
' list covers the whole model, or into per-reach collections under ListReachesWithSpecs, creating
' reaches on first mention. After parsing, MergeSpecs copies each project-wide removal scenario
' into every specified reach that lacks one for that constituent. GLOBAL values such as
' SaveLastChangeOnly are applied as lines arrive, so they only affect scenarios created after
' them.
Option Strict Off
Option Explicit On

Imports atcUtility
Imports MapWinUtility
Imports System
Imports System.IO
''' <summary>
''' Although it inherits a delimited-table type, the parsing here uses its own StreamReader and tab
''' splitting rather than the base table.
''' </summary>
Public Class clsSpec
    Inherits atcTableDelimited

    ''' <summary> Project related to this specification</summary>
    Public attProj As clsProject
    ''' <summary> Specification file name</summary>
    Public attFilename As String

    ''' <summary>
    ''' Keyed by integer reach ID; reaches are added on first mention by AREA, REMOVAL, LOCK or
    ''' POINTSOURCE lines.
    ''' </summary>
    Public ListReachesWithSpecs As atcCollection 'of clsReach (Reach ID)
    ''' <summary>
    ''' Removal scenarios that apply to every reach, keyed by constituent name; MergeSpecs later
    ''' copies them into each reach in ListReachesWithSpecs.
    ''' </summary>
    Public ListConstituentsForAllReaches As atcCollection 'of clsLoadScenario (Constituent)
    ''' <summary>
    ''' Keyed by upper-cased land-use type, a colon and the ID, for example "PERLND:12".
    ''' </summary>
    Public ListLandusesForAllReaches As atcCollection 'of clsBMPLanduse (ID)
    ''' <summary>
    ''' Lock scenarios that apply to every reach, keyed by constituent; they are not merged into
    ''' reaches by MergeSpecs.
    ''' </summary>
    Public ListConstituentsWithLockedLandusesForAllReaches As atcCollection 'of clsLoadScenario (Constituent)
    ''' <summary>
    ''' Default run limit, replaced only by a GLOBAL MAXRUN value that parses as an integer.
    ''' </summary>
    Public MaxRun As Integer = 50
    Public IgnoreBMPOverApplyCheck As Boolean = False
    Public SaveLastChangeOnly As Boolean = False
    ''' <summary>
    ''' Holds 0 to 3; SpecifyGlobal turns any other parsed MESSAGELEVEL into 0.
    ''' </summary>
    Public MsgLevel As Integer = 0

    ''' <summary>
    ''' Only False entries are added, recording constituents for which the user declined the log
    ''' transform.
    ''' </summary>
    Public LogTransform As atcCollection 'of true/false keyed to constituent name 
    Public Rounding As Boolean = True
    ''' <summary>
    ''' Stays Nothing until a GLOBAL FLOWPERCENTILES line supplies at least one integer; the first
    ''' such line wins.
    ''' </summary>
    Public FlowPercentiles() As Integer = Nothing

    ''' <summary>
    ''' The collections are created here so the Specify routines can add to them without null
    ''' checks; Clear later empties three of them and sets them to Nothing.
    ''' </summary>
    Public Sub New(ByVal aProj As clsProject)
        attProj = aProj

        If ListReachesWithSpecs Is Nothing Then ListReachesWithSpecs = New atcCollection
        If ListConstituentsForAllReaches Is Nothing Then ListConstituentsForAllReaches = New atcCollection
        If ListLandusesForAllReaches Is Nothing Then ListLandusesForAllReaches = New atcCollection
        If ListConstituentsWithLockedLandusesForAllReaches Is Nothing Then
            ListConstituentsWithLockedLandusesForAllReaches = New atcCollection
        End If
        If LogTransform Is Nothing Then LogTransform = New atcCollection
    End Sub

    ''' <summary>
    ''' Without a project or an existing file nothing is parsed, yet MergeSpecs still runs over
    ''' whatever the collections already hold. Each Specify routine sees a line only after its block
    ''' keyword has been read.
    ''' </summary>
    Public Sub PopulateScenarios()
        If attProj IsNot Nothing Then
            If File.Exists(attFilename) Then
                Using lTextReader As StreamReader = New StreamReader(attFilename)
                    Dim aLine As String
                    While Not lTextReader.EndOfStream
                        aLine = lTextReader.ReadLine()

                        ' A line containing "***" anywhere is treated as a comment, both here and
                        ' inside blocks, so data lines must never contain it.
                        If aLine.Contains("***") Then
                            'do nothing to skip iterating
                        ElseIf aLine.Trim = "" Then
                            'do nothing to skip iterating  
                        Else
                            ' The block tests are separate Ifs rather than ElseIf. When a block
                            ' reaches end of file without its END line, lFoundEnd stays False and
                            ' control falls through to the next test, which then runs against the
                            ' last line read. Keywords are matched case-sensitively and must start
                            ' the line.
                            If aLine.StartsWith("GLOBAL") Then
                                Dim lFoundEnd As Boolean = False
                                ' Each content line up to END GLOBAL goes to SpecifyGlobal, so
                                ' later settings override earlier ones.
                                While Not lTextReader.EndOfStream
                                    aLine = lTextReader.ReadLine()

                                    If aLine.Contains("***") Then
                                        'do nothing to skip iterating
                                    ElseIf aLine.Trim = "" Then
                                        'do nothing to skip iterating
                                    ElseIf aLine.StartsWith("END GLOBAL") Then
                                        lFoundEnd = True
                                        Exit While
                                    Else
                                        SpecifyGlobal(aLine)
                                    End If
                                End While
                                ' Continue goes back to the outer loop, which reads the line after
                                ' END GLOBAL.
                                If lFoundEnd Then Continue While
                            End If

                            ' AREA lines define BMP land-use coverage, handled by SpecifyArea.
                            If aLine.StartsWith("AREA") Then
                                Dim lFoundEnd As Boolean = False
                                While Not lTextReader.EndOfStream
                                    aLine = lTextReader.ReadLine()

                                    If aLine.Contains("***") Then
                                        'do nothing to skip iterating
                                    ElseIf aLine.Trim = "" Then
                                        'do nothing to skip iterating
                                    ElseIf aLine.StartsWith("END AREA") Then
                                        lFoundEnd = True
                                        Exit While
                                    Else
                                        SpecifyArea(aLine)
                                    End If
                                End While
                                If lFoundEnd Then Continue While
                            End If

                            ' REMOVAL lines define targeted constituents with thresholds, handled
                            ' by SpecifyRemoval.
                            If aLine.StartsWith("REMOVAL") Then
                                Dim lFoundEnd As Boolean = False
                                While Not lTextReader.EndOfStream
                                    aLine = lTextReader.ReadLine()

                                    If aLine.Contains("***") Then
                                        'do nothing to skip iterating
                                    ElseIf aLine.Trim = "" Then
                                        'do nothing to skip iterating
                                    ElseIf aLine.StartsWith("END REMOVAL") Then
                                        lFoundEnd = True
                                        Exit While
                                    Else
                                        SpecifyRemoval(aLine)
                                    End If
                                End While
                                If lFoundEnd Then Continue While
                            End If

                            ' LOCK lines list land uses to hold fixed for a constituent, handled
                            ' by SpecifyLock.
                            If aLine.StartsWith("LOCK") Then
                                Dim lFoundEnd As Boolean = False
                                While Not lTextReader.EndOfStream
                                    aLine = lTextReader.ReadLine()

                                    If aLine.Contains("***") Then
                                        'do nothing to skip iterating
                                    ElseIf aLine.Trim = "" Then
                                        'do nothing to skip iterating
                                    ElseIf aLine.StartsWith("END LOCK") Then
                                        lFoundEnd = True
                                        Exit While
                                    Else
                                        SpecifyLock(aLine)
                                    End If
                                End While
                                If lFoundEnd Then Continue While
                            End If

                            ' POINTSOURCE lines attach point-source datasets to one reach each,
                            ' handled by SpecifyPointSource.
                            If aLine.StartsWith("POINTSOURCE") Then
                                Dim lFoundEnd As Boolean = False
                                While Not lTextReader.EndOfStream
                                    aLine = lTextReader.ReadLine()

                                    If aLine.Contains("***") Then
                                        'do nothing to skip iterating
                                    ElseIf aLine.Trim = "" Then
                                        'do nothing to skip iterating
                                    ElseIf aLine.StartsWith("END POINTSOURCE") Then
                                        lFoundEnd = True
                                        Exit While
                                    Else
                                        SpecifyPointSource(aLine)
                                    End If
                                End While
                                If lFoundEnd Then Continue While
                            End If
                        End If
                    End While
                End Using
            End If
        End If

        'merge
        MergeSpecs()
    End Sub

    ''' <summary>
    ''' Only reaches already in ListReachesWithSpecs receive copies, so with no reach-specific lines
    ''' nothing is merged. Example: an all-reach REMOVAL for TSS and a reach 5 line for TP give
    ''' reach 5 a TSS copy beside its TP, while a reach that already had its own TSS keeps it. The
    ''' copy takes constituent, max, threshold, tolerance, log transform and a cloned flow range; it
    ''' does not get attReach or attIncludeAllLanduses. The result is always True.
    ''' </summary>
    Private Function MergeSpecs() As Boolean
        Dim lSuccess As Boolean = True

        'add scenarios for all constituent of all reaches
        For Each lLoadScen As clsLoadScenario In ListConstituentsForAllReaches
            For Each lReach As clsReach In ListReachesWithSpecs
                ' Lookup by constituent name, so a reach's own REMOVAL or LOCK scenario for the
                ' same constituent blocks the copy.
                Dim lReachSpec As clsLoadScenario = lReach.attLoads.ItemByKey(lLoadScen.attConstituent)
                If lReachSpec Is Nothing Then
                    lReachSpec = New clsLoadScenario(SaveLastChangeOnly)
                    With lLoadScen
                        lReachSpec.attConstituent = .attConstituent
                        lReachSpec.attBMPRACMax = .attBMPRACMax
                        lReachSpec.attThreshold = .attThreshold
                        lReachSpec.attTolerance = .attTolerance
                        lReachSpec.attLogTransform = .attLogTransform
                        lReachSpec.IsTargeted = True
                        If .attFlowRange IsNot Nothing Then
                            ' Calls Clone rather than sharing the same FlowRange reference across
                            ' reaches.
                            lReachSpec.attFlowRange = .attFlowRange.Clone
                        End If
                    End With
                    lReach.attLoads.Add(lReachSpec.attConstituent, lReachSpec)
                End If
            Next
        Next

        Return lSuccess
    End Function

    ''' <summary>
    ''' Expects key, tab, value. A line with no tab has no second element, so lSpecs(1) throws for
    ''' any recognised key; unrecognised keys are ignored.
    ''' </summary>
    Private Sub SpecifyGlobal(ByVal aSpec As String)
        Dim lSpecs() As String = aSpec.Split(vbTab)
        Select Case lSpecs(0).Trim
            Case "MAXRUN"
                Dim lMaxTmp As Integer = 0
                ' A value that does not parse leaves MaxRun unchanged.
                If Integer.TryParse(lSpecs(1), lMaxTmp) Then MaxRun = lMaxTmp
            Case "IGNOREBMPOVERAPPLY"
                Dim lIgnore As Integer
                If Integer.TryParse(lSpecs(1), lIgnore) Then
                    If lIgnore > 0 Then
                        IgnoreBMPOverApplyCheck = True
                    Else : IgnoreBMPOverApplyCheck = False
                    End If
                End If
            Case "SAVELASTCHANGEONLY"
                Dim lParsedValue As Integer
                If Integer.TryParse(lSpecs(1), lParsedValue) Then
                    If lParsedValue > 0 Then
                        SaveLastChangeOnly = True
                    Else : SaveLastChangeOnly = False
                    End If
                End If
            Case "MESSAGELEVEL"
                Dim lLevel As Integer
                If Integer.TryParse(lSpecs(1), lLevel) Then
                    ' Example: 2 sets MsgLevel to 2, while 5 or -1 set it to 0.
                    If lLevel > 0 AndAlso lLevel < 4 Then
                        MsgLevel = lLevel
                    Else : MsgLevel = 0
                    End If
                End If
            ' Only "NO", in any case, changes Rounding; any other value leaves it as it was, so
            ' this key can switch rounding off but never on.
            Case "ROUNDING"
                Dim lSpec As String = lSpecs(1).Trim
                If Not String.IsNullOrEmpty(lSpec) Then
                    If lSpec.ToUpper = "NO" Then
                        Rounding = False
                    End If
                End If
            ' Example: "90, 10,50,10" parses to 90, 10 and 50, with the repeated 10 dropped;
            ' sorting gives FlowPercentiles = {10, 50, 90}.
            Case "FLOWPERCENTILES"
                If Not String.IsNullOrEmpty(lSpecs(1).Trim) Then
                    Dim lValues() As String = lSpecs(1).Trim.Split(",")
                    Dim lCollect As New atcCollection
                    Dim lParsedValue As Integer
                    For Each lValue As String In lValues
                        If Integer.TryParse(lValue, lParsedValue) Then
                            If Not lCollect.Contains(lParsedValue) Then lCollect.Add(lParsedValue)
                        End If
                    Next
                    If lCollect.Count > 0 Then
                        lCollect.SortByValue()
                        ' Skipped once FlowPercentiles is set, so a later FLOWPERCENTILES line has
                        ' no effect.
                        If FlowPercentiles Is Nothing Then
                            ReDim FlowPercentiles(lCollect.Count - 1)
                            For i As Integer = 0 To FlowPercentiles.Length - 1
                                FlowPercentiles(i) = lCollect.ItemByIndex(i)
                            Next
                        End If
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' AREA line columns are reach list, land-use type, land-use ID and percent of area under BMP. A
    ''' non-numeric ID or percent makes Parse throw. The first line for a given type and ID wins,
    ''' and later duplicates, even with a different percent, are ignored.
    ''' </summary>
    Private Sub SpecifyArea(ByVal aSpec As String)
        ' Column positions come from ColumnArea; a line with too few tabs throws on indexing.
        Dim lSpecs() As String = aSpec.Split(vbTab)
        Dim lReachID As Integer = 0

        Dim lModelRchrsStr As String = lSpecs(ColumnArea.C1Rchres) 'model reaches
        Dim lAllInModel As Boolean
        ' The reach text is resolved before any value is parsed, and lAllInModel comes back from
        ' the same call that builds the reach list.
        Dim lListModelRchrs As atcCollection = attProj.GetListOfRchres(lModelRchrsStr, lAllInModel) 'get list of reaches from the model

        Dim lLU As String = lSpecs(ColumnArea.PI)
        Dim lLuId As Integer = Integer.Parse(lSpecs(ColumnArea.LuId))
        Dim lBmpPctArea As Double = Double.Parse(lSpecs(ColumnArea.C4BmpPctArea))

        ' For whole-model areas no reach is created; the land use is stored only in the
        ' project-wide collection.
        If lAllInModel Then
            Dim lBmpLU As clsBMPLanduse
            Dim lKey As String = lLU.ToUpper & ":" & lLuId
            lBmpLU = ListLandusesForAllReaches.ItemByKey(lKey)
            If lBmpLU Is Nothing Then
                lBmpLU = New clsBMPLanduse(lLuId, lBmpPctArea)
                lBmpLU.LanduseType = lLU.ToUpper
                ListLandusesForAllReaches.Add(lKey, lBmpLU)
            End If
        Else
            ' Reuses the outer lReachID variable as the loop variable, and each listed reach is
            ' created in ListReachesWithSpecs if new.
            For Each lReachID In lListModelRchrs
                Dim lReach As clsReach = ListReachesWithSpecs.ItemByKey(lReachID)
                If lReach Is Nothing Then
                    lReach = New clsReach(attProj, lReachID)
                    ListReachesWithSpecs.Add(lReachID, lReach)
                End If

                'add Landuse
                Dim lBmpLU As clsBMPLanduse
                ' This key has no colon, unlike the project-wide key: "PERLND" and 12 give
                ' "PERLND12" here but "PERLND:12" above.
                Dim lKey As String = lLU.ToUpper & lLuId
                lBmpLU = lReach.attLanduses.ItemByKey(lKey)
                If lBmpLU Is Nothing Then
                    lBmpLU = New clsBMPLanduse(lLuId, lBmpPctArea)
                    lBmpLU.LanduseType = lLU.ToUpper
                    lReach.attLanduses.Add(lKey, lBmpLU)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Columns reach list through log transform are required and parsed with Parse, so a missing or
    ''' non-numeric one throws. The log flag goes through Double and then CInt, which rounds to
    ''' even: "1.0" gives 1, "0.5" gives 0 and "1.5" gives 2; any result above zero means on.
    ''' </summary>
    Public Sub SpecifyRemoval(ByVal aSpec As String)
        Dim lSpecs() As String = aSpec.Split(vbTab)
        Dim lReachID As Integer = 0

        Dim lModelRchrsStr As String = lSpecs(ColumnRemoval.C1Rchres) 'model reaches
        Dim lAllInModel As Boolean
        Dim lListModelRchrs As atcCollection = attProj.GetListOfRchres(lModelRchrsStr, lAllInModel) 'get list of reaches from the model

        Dim lConstituent As String = lSpecs(ColumnRemoval.C2Pollutant)
        Dim lThreshold As Double = Double.Parse(lSpecs(ColumnRemoval.C3ThresholdConc))
        Dim lTolerance As Double = Double.Parse(lSpecs(ColumnRemoval.C4Tolerance))
        Dim lLimit As Double = Double.Parse(lSpecs(ColumnRemoval.C5BmpMaxRac))
        Dim lLogTransInt As Integer = CInt(Double.Parse(lSpecs(ColumnRemoval.C6LogTransform)))

        ' Defaults describe the full range, 0 to 100 percent.
        Dim lFlowMin As Double = 0.0
        Dim lFlowMax As Double = 100.0
        Dim lFlowRangeType As String = "%"
        Dim lFlowParsed As Boolean = True
        Dim lFlowDataSizeString As String = ""

        ' A flow range is built only when the low column is present and numeric. Example: low "10"
        ' with an empty high gives 10 to 100 percent; an empty low gives no range even when a high
        ' is given; a non-numeric high also drops the range.
        If lSpecs.Length > ColumnRemoval.C7FlowRangeLow AndAlso Not String.IsNullOrEmpty(lSpecs(ColumnRemoval.C7FlowRangeLow)) Then
            If Double.TryParse(lSpecs(ColumnRemoval.C7FlowRangeLow), lFlowMin) Then
            Else : lFlowParsed = False
            End If
        Else : lFlowParsed = False
        End If
        If lSpecs.Length > ColumnRemoval.C8FlowRangeHigh AndAlso Not String.IsNullOrEmpty(lSpecs(ColumnRemoval.C8FlowRangeHigh)) Then
            If Double.TryParse(lSpecs(ColumnRemoval.C8FlowRangeHigh), lFlowMax) Then
            Else : lFlowParsed = False
            End If
        End If

        If lSpecs.Length > ColumnRemoval.C9FlowRangeType AndAlso Not String.IsNullOrEmpty(lSpecs(ColumnRemoval.C9FlowRangeType)) Then
            ' Lower-cased and trimmed, so "PCT " becomes "pct".
            lFlowRangeType = lSpecs(ColumnRemoval.C9FlowRangeType).ToLower.Trim
        End If

        If lSpecs.Length > ColumnRemoval.C10FlowMinDatasetSize AndAlso Not String.IsNullOrEmpty(lSpecs(ColumnRemoval.C10FlowMinDatasetSize)) Then
            lFlowDataSizeString = lSpecs(ColumnRemoval.C10FlowMinDatasetSize)
        End If

        'alert user about log transform (for non-bacteria)
        If lConstituent <> "BACT" AndAlso lLogTransInt = 1 Then
            ' A stored No suppresses the transform without asking again. A Yes answer is not
            ' stored, so the same constituent prompts again on its next REMOVAL line; BACT never
            ' prompts.
            If LogTransform.Keys.Contains(lConstituent) Then
                If Not LogTransform.ItemByKey(lConstituent) Then
                    lLogTransInt = 0 'skipping log Transform
                End If
            Else
                Dim lButtons() As String = {"No", "Yes"}
                ' The returned text is the caption of the clicked button, compared with "No"
                ' below.
                Dim lBtnClicked As String = Logger.MsgCustomOwned("Apply log transform to this constituent: " & lConstituent & "?", _
                                                                  "Warning: log transform of non-bacteria constituent", Nothing, lButtons)
                If lBtnClicked = "No" Then
                    lLogTransInt = 0 'skipping log Transform
                    LogTransform.Add(lConstituent, False)
                End If
            End If
        End If

        ' Applies to any constituent starting with "sed" in any case. Example: a limit of 1.2
        ' becomes 0.999, while 0.8 is kept.
        If lConstituent.ToLower.StartsWith("sed") Then
            If lLimit < 1 Then 'do nothing
            Else
                lLimit = 0.999
                Logger.Dbg("MaxBMPRac for Sed (Rch: " & lModelRchrsStr & ") is greater than or equal to 1, set it to 0.999 instead.")
            End If
        End If

        ' The first whole-model REMOVAL line per constituent wins; later ones are ignored, even if
        ' their values differ.
        If lAllInModel Then
            Dim lLoadScen As clsLoadScenario
            lLoadScen = ListConstituentsForAllReaches.ItemByKey(lConstituent)
            If lLoadScen Is Nothing Then
                lLoadScen = New clsLoadScenario(SaveLastChangeOnly)
                With lLoadScen
                    .attConstituent = lConstituent
                    .attBMPRACMax = lLimit
                    .attThreshold = lThreshold
                    .attTolerance = lTolerance
                    .attLogTransform = lLogTransInt > 0
                    .attIncludeAllLanduses = True
                    .IsTargeted = True
                    If lFlowParsed Then
                        .attFlowRange = New FlowRange(lFlowMin, lFlowMax, lFlowRangeType)
                        If Not String.IsNullOrEmpty(lFlowDataSizeString) Then
                            .attFlowRange.MinDatasetSizeText = lFlowDataSizeString
                        End If
                    End If
                End With

                'add load
                ListConstituentsForAllReaches.Add(lConstituent, lLoadScen)
            End If
        Else
            ' Per reach, the first scenario for a constituent wins, including one already created
            ' by a LOCK line.
            For Each lReachID In lListModelRchrs
                Dim lReach As clsReach = ListReachesWithSpecs.ItemByKey(lReachID)
                If lReach Is Nothing Then
                    lReach = New clsReach(attProj, lReachID)
                    ListReachesWithSpecs.Add(lReachID, lReach)
                End If

                'add load
                Dim lLoadScen As clsLoadScenario
                lLoadScen = lReach.attLoads.ItemByKey(lConstituent)
                If lLoadScen Is Nothing Then
                    lLoadScen = New clsLoadScenario(SaveLastChangeOnly)
                    With lLoadScen
                        .attConstituent = lConstituent
                        .attBMPRACMax = lLimit
                        .attThreshold = lThreshold
                        .attTolerance = lTolerance
                        .attLogTransform = lLogTransInt > 0
                        .attReach = lReach
                        .IsTargeted = True
                        If lFlowParsed Then
                            .attFlowRange = New FlowRange(lFlowMin, lFlowMax, lFlowRangeType)
                            If Not String.IsNullOrEmpty(lFlowDataSizeString) Then
                                .attFlowRange.MinDatasetSizeText = lFlowDataSizeString
                            End If
                        End If
                    End With
                    lReach.attLoads.Add(lConstituent, lLoadScen)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Columns are reach list, pollutant, PERLND IDs and IMPLND IDs, the last two comma-separated;
    ''' fewer columns throw on indexing.
    ''' </summary>
    Public Sub SpecifyLock(ByVal aSpec As String)
        Dim lSpecs() As String = aSpec.Split(vbTab)
        Dim lReachID As Integer = 0

        Dim lModelRchrs As String = lSpecs(ColumnLock.C1Rchres) 'model reaches
        Dim lAllInModel As Boolean
        Dim lListModelRchrs As atcCollection = attProj.GetListOfRchres(lModelRchrs, lAllInModel) 'get list of reaches from the model

        Dim lConstituent As String = lSpecs(ColumnLock.C2Pollutant)
        Dim lPerlndIdsText As String = lSpecs(ColumnLock.C3PerlndId)
        Dim lImplndIdsText As String = lSpecs(ColumnLock.C4ImplndId)

        Dim lPerlndIds() As String
        Dim lPerlndId As Integer
        Dim lImplndIds() As String
        Dim lImplndId As Integer

        Const cpPrefix As String = "P"
        Const cpiPrefix As String = "I"

        'parse Perlnd
        Dim lLanduses As New atcCollection
        ' IDs get a "P" or "I" prefix so PERLND and IMPLND numbers stay distinct. Example:
        ' "12,abc,12" and "3" give P12 and I3; non-integer entries are skipped and repeats
        ' dropped.
        Dim lLanduseId As String
        If Not String.IsNullOrEmpty(lPerlndIdsText) Then
            lPerlndIds = lPerlndIdsText.Split(",")
            For i As Integer = 0 To lPerlndIds.Length - 1
                If Integer.TryParse(lPerlndIds(i), lPerlndId) Then
                    lLanduseId = cpPrefix & lPerlndId.ToString
                    If Not lLanduses.Contains(lLanduseId) Then lLanduses.Add(lLanduseId)
                End If
            Next i
        End If

        'parse Implnd
        If Not String.IsNullOrEmpty(lImplndIdsText) Then
            lImplndIds = lImplndIdsText.Split(",")
            For i As Integer = 0 To lImplndIds.Length - 1
                If Integer.TryParse(lImplndIds(i), lImplndId) Then
                    lLanduseId = cpiPrefix & lImplndId.ToString
                    If Not lLanduses.Contains(lLanduseId) Then lLanduses.Add(lLanduseId)
                End If
            Next i
        End If

        ' Lock scenarios have a BMP limit of 0, threshold -99.9 and are not targeted. Unlike
        ' REMOVAL, an existing scenario still gets the new land uses appended, so several LOCK
        ' lines for one constituent accumulate.
        If lAllInModel Then
            Dim lLoadScen As clsLoadScenario
            lLoadScen = ListConstituentsWithLockedLandusesForAllReaches.ItemByKey(lConstituent)
            If lLoadScen Is Nothing Then
                lLoadScen = New clsLoadScenario(SaveLastChangeOnly)
                With lLoadScen
                    .attConstituent = lConstituent
                    .attBMPRACMax = 0
                    .attIncludeAllLanduses = True
                    .attThreshold = -99.9
                    .IsTargeted = False
                End With

                'add load
                ListConstituentsWithLockedLandusesForAllReaches.Add(lConstituent, lLoadScen)
            End If
            'get landuses
            For Each lLanduse As String In lLanduses
                If Not lLoadScen.attLockedLanduseIDs.Contains(lLanduse) Then
                    lLoadScen.attLockedLanduseIDs.Add(lLanduse)
                End If
            Next
        Else
            For Each lReachID In lListModelRchrs
                Dim lReach As clsReach = ListReachesWithSpecs.ItemByKey(lReachID)
                If lReach Is Nothing Then
                    lReach = New clsReach(attProj, lReachID)
                    ListReachesWithSpecs.Add(lReachID, lReach)
                End If

                'add load
                Dim lLoadScen As clsLoadScenario
                ' If the reach already has a REMOVAL scenario for this constituent, the locked
                ' land uses go onto that targeted scenario instead of a new untargeted one.
                lLoadScen = lReach.attLoads.ItemByKey(lConstituent)
                If lLoadScen Is Nothing Then
                    lLoadScen = New clsLoadScenario(SaveLastChangeOnly)
                    With lLoadScen
                        .attConstituent = lConstituent
                        .attBMPRACMax = 0
                        .attIncludeAllLanduses = True
                        .attThreshold = -99.9
                        .IsTargeted = False
                        .attReach = lReach
                    End With
                    lReach.attLoads.Add(lConstituent, lLoadScen)
                End If
                'get landuses
                For Each lLanduse As String In lLanduses
                    If Not lLoadScen.attLockedLanduseIDs.Contains(lLanduse) Then
                        lLoadScen.attLockedLanduseIDs.Add(lLanduse)
                    End If
                Next
            Next lReachID
        End If
    End Sub

    ''' <summary>
    ''' Columns are data source, dataset ID, target reach and "constituent/label"; ID and reach use
    ''' Parse and throw on non-integers. A pollutant column without "/" makes Substring throw.
    ''' Example: "BOD/Flow" gives constituent BOD and label Flow.
    ''' </summary>
    Public Sub SpecifyPointSource(ByVal aSpec As String)
        Dim lSpecs() As String = aSpec.Split(vbTab)
        Dim lDataSource As String = lSpecs(ColumnPointSrc.C1PtSrc) 'ex. "BASINS_WWTP"
        Dim lID As Integer = Integer.Parse(lSpecs(ColumnPointSrc.C2PtSrcId)) 'ex. 5873
        Dim lRchID As Integer = Integer.Parse(lSpecs(ColumnPointSrc.C3TargetRchresId)) 'ex. 702
        Dim lConsFlow As String = lSpecs(ColumnPointSrc.C4Pollutant) 'ex BOD/Flow
        Dim lConstituent As String = lConsFlow.Substring(0, lConsFlow.IndexOf("/"))
        Dim lFlow As String = lConsFlow.Substring(lConsFlow.IndexOf("/") + 1)

        ' Always per reach; point sources have no whole-model form.
        Dim lReach As clsReach = ListReachesWithSpecs.ItemByKey(lRchID)
        If lReach Is Nothing Then
            lReach = New clsReach(attProj, lRchID)
            ListReachesWithSpecs.Add(lRchID, lReach)
        End If

        'get the existing load scenario
        Dim lLoadScen As clsLoadScenario
        Dim lKey As String = lConstituent
        ' Example: "FLOW/Q1" is keyed as "Q1", so several flow datasets on one reach stay
        ' separate.
        If lConstituent = "FLOW" Then lKey = lFlow 'for flow datasets, add flow as constituent
        ' Point-source scenarios live in attLoadsPS, apart from attLoads, so MergeSpecs and the
        ' REMOVAL and LOCK lines never touch them.
        lLoadScen = lReach.attLoadsPS.ItemByKey(lKey)
        If lLoadScen Is Nothing Then
            lLoadScen = New clsLoadScenario(SaveLastChangeOnly)
            With lLoadScen
                .attConstituent = lKey
                .attReach = lReach
                .attBMPRACMax = 0
                .attBMPRacActive = 1
                .attIncludeAllLanduses = True
                .attThreshold = -99.9
                .IsTargeted = True
            End With

            'add point source
            lReach.attLoadsPS.Add(lLoadScen.attConstituent, lLoadScen)
        End If

        'update point source data
        lLoadScen.attPointSourceMFact0 = -99.9
        ' These fields are overwritten on every line, so here the last line for a reach and key
        ' wins, unlike the first-wins rule elsewhere; the multiplication factor is also reset to
        ' -99.9 each time.
        lLoadScen.attPointSourceDataId = lID
        lLoadScen.attPointSourceDataSource = lDataSource
        lLoadScen.attPointSourceDataLabel = lFlow
    End Sub

    ''' <summary>
    ''' Empties and drops three of the collections; ListConstituentsWithLockedLandusesForAllReaches
    ''' and LogTransform are left as they are.
    ''' </summary>
    Public Overrides Sub Clear()
        MyBase.Clear()
        If ListReachesWithSpecs IsNot Nothing Then
            ListReachesWithSpecs.Clear()
            ListReachesWithSpecs = Nothing
        End If
        If ListConstituentsForAllReaches IsNot Nothing Then
            ListConstituentsForAllReaches.Clear()
            ListConstituentsForAllReaches = Nothing
        End If
        If ListLandusesForAllReaches IsNot Nothing Then
            ListLandusesForAllReaches.Clear()
            ListLandusesForAllReaches = Nothing
        End If
    End Sub
End Class
