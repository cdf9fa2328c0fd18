' Drives an iterative load-reduction loop over an HSPF UCI model. The project reads the UCI and a
' spec file, then turns each RCHRES output written to a WDM into clsReach and clsLoadScenario
' objects. After that it alternates between choosing reaches, adding BMPs, saving a numbered
' "_try" UCI and running the model. BuildExtTargetDictionary has to run before ApplySpecs,
' RecordLoads and the report builders, because it fills attListRchres, attListConstituents and
' attExtTargetDictionary, which they all read. Every opened WDM is registered in the shared
' atcDataManager, and several methods clear it before reopening output files. Trial history is
' written by WriteLog and WriteLogHistory and read back from a ".lrtini" file by CheckIni and
' CheckIniNew.
Option Strict Off

Imports MapWinUtility
Imports atcUtility
Imports atcData
Imports atcControls
Imports atcUCI

''' <summary>
''' Inherits HspfUci, so the UCI content that OpenUCI reads (OpnBlks, Connections, PointSources,
''' FilesBlock) belongs to the project object itself. Name holds the current trial file name, and
''' SetupBMPs advances it before calling Save.
''' </summary>
Public Class clsProject
    Inherits HspfUci

    Public attFilenameSpec As String 'full path and name of specification file
    ''' <summary>
    ''' Replaced on each OpenSpec call after the old spec's Clear, and released by Clear. It decides
    ''' which reaches and loads count as targeted throughout this class.
    ''' </summary>
    Public attSpec As clsSpec	        ' access to information and methods involving the specification
    ''' <summary>
    ''' Created and opened once by OpenUCI. While it is set, later OpenUCI calls skip both the
    ''' message file and the UCI read.
    ''' </summary>
    Public attMsg As HspfMsg
    ''' <summary>
    ''' Filled by BuildExtTargetDictionary. For example, key "10:FLOW" maps to "WDM2:105", which
    ''' BuildReachEndpointTable splits at the colon into a FILES-block type and a dataset id.
    ''' </summary>
    Public attExtTargetDictionary As atcCollection  'key: "rchres:reachTargetConstituet", value: "targetwdm:targetdatasetid"
    Public attExtTargetWDMs As atcCollection 'external target wdms (used to store targeted wdms)
    ''' <summary>
    ''' Holds one clsReach per RCHRES id that writes at least one series to a WDM. ApplySpecs,
    ''' RecordLoads and the report writers iterate it, while attSpec.ListReachesWithSpecs decides
    ''' which of these reaches are targeted.
    ''' </summary>
    Public attListRchres As atcCollection       'list of rchres to be processed, key="reachId", value =clsReach
    Public attListConstituents As atcCollection 'key: constituent label being used to define clsLoadScenario, value: constituent timeseries id label within the wdm
    ''' <summary>
    ''' CheckIni and CheckIniNew overwrite this with the LASTRUN value from a previous log. The
    ''' history readers map their columns to trial numbers counted from it.
    ''' </summary>
    Public TrialCountStart As Integer ' Starting index of trial run as stored in LoadReductionTool.ini file. 1 means Starting with try1... by default
    ''' <summary>
    ''' Starts one below TrialCountStart. GetNewUCIFilename raises it by one per trial, so with the
    ''' default start of 1 the first generated file ends in "_try1".
    ''' </summary>
    Public TrialCount As Integer ' counter for "try#" number
    ''' <summary>
    ''' Set by Run: True only when the model exit code is 0 and the echo file shows no terminated
    ''' run. SetupBMPs resets it to False before preparing the next trial.
    ''' </summary>
    Public attNewSimulationDone As Boolean 'new simulation runtime success status; for auto=yes mode
    Public attOriginalUCIName As String
    Public attAutoRun As Boolean = False
    ''' <summary>
    ''' Gates the Logger.Status and Logger.Progress calls inside the long loops, so a caller can
    ''' turn off display updates without changing the processing.
    ''' </summary>
    Public attShowStatus As Boolean = True   'show progress update in display
    Public ProgramDir As String = ""

    ''' <summary>
    ''' Reach ids queued by the previous SetupBMPs call. Kept only for the MsgLevel 1 log, so the
    ''' queue is logged again only when it changes.
    ''' </summary>
    Private TargetRchresPrev As atcCollection

    ''' <summary>
    ''' Filled once in OpenUCI from the type-3 mass-link connections. For each connection key, only
    ''' the first mass-link number found is kept.
    ''' </summary>
    Public MassLinkUsageLookupOri As atcCollection  ' keys: ConnectionKey("Source.VolName | Source.VolId | Target.VolName | Target.VolId") values: Hspf MassLink Id
    Public MassLinkUsageLookupNew As atcCollection  ' keys: ConnectionKey("Source.VolName | Source.VolId | Target.VolName | Target.VolId") values: Hspf MassLink Id

    Public ReadOnly Property UCIIsReady() As Boolean
        Get
            Return pUCIIsReady
        End Get
    End Property
    Public ReadOnly Property SPECIsReady() As Boolean
        Get
            Return pSPECIsReady
        End Get
    End Property
    ''' <summary>
    ''' Both readiness flags start False and are set only by OpenUCI and OpenSpec.
    ''' GetSpecFileReachesList and CheckIni consult them to decide which data they can rely on.
    ''' </summary>
    Private pUCIIsReady As Boolean = False
    Private pSPECIsReady As Boolean = False

    ''' <summary>
    ''' Name and ProgramDir are assigned before OpenUCI, because that method reads the UCI path from
    ''' Name and looks for hspfmsg.wdm under ProgramDir. The spec is opened only afterwards, since
    ''' clsSpec is built with a reference to this already-read project. Failures in either step are
    ''' only logged and reflected in UCIIsReady and SPECIsReady, so callers must check those flags
    ''' before using the project.
    ''' </summary>
    Public Sub New(ByVal aUCIName As String, ByVal aSpec As String, ByVal aProgramDir As String, Optional ByVal aTrialCountStart As Integer = 1)
        MyBase.New()

        Name = aUCIName
        attFilenameSpec = aSpec
        ProgramDir = aProgramDir

        OpenUCI(aUCIName)

        OpenSpec(aSpec)

        TrialCountStart = aTrialCountStart
        ' TrialCount is one less than the start, so the first GetNewUCIFilename call produces
        ' "_try" followed by aTrialCountStart. For example, a start of 3 gives TrialCount 2, and
        ' the first new file then ends in "_try3".
        TrialCount = aTrialCountStart - 1

        attNewSimulationDone = False
    End Sub

    ''' <summary>
    ''' Reads the message WDM and the UCI, sets UCIIsReady, then builds MassLinkUsageLookupOri from
    ''' the loaded connections. The path checked and read is Name, not the argument. A missing file
    ''' only logs a message and returns False.
    ''' </summary>
    Public Function OpenUCI(ByVal aUCIName As String) As Boolean
        If IO.File.Exists(Name) Then ' make sure ucifile exists before continue
            Logger.Status("Opening UCI file: " & Name)

            Try
                ' The message file and the UCI are read only while attMsg is Nothing. A second
                ' call on the same object keeps the first read and just refreshes the flags and
                ' the mass-link lookup.
                If attMsg Is Nothing Then '' IMPORT MESSAGE STRUCTURE ONLY ONCE
                    attMsg = New HspfMsg
                    'Try standard location first
                    Dim lPathMsgFile As String = IO.Path.Combine(ProgramDir, "hspfmsg.wdm")
                    If Not IO.File.Exists(lPathMsgFile) Then
                        'Let the user locate it
                        lPathMsgFile = FindFile("Locate Message WDM", lPathMsgFile, "wdm", "", True, False, 1)
                    End If
                    ' The run cannot go on without the message file. If the chosen path does not
                    ' exist, or its name does not end with hspfmsg.wdm (compared in lower case),
                    ' End terminates the whole application at once instead of returning to the
                    ' caller.
                    If Not IO.File.Exists(lPathMsgFile) OrElse Not lPathMsgFile.ToLower.EndsWith("hspfmsg.wdm") Then
                        Logger.Msg("HSPF message file (hspfmsg.wdm) not found, exiting.")
                        End '########## EXIT POINT ###########
                    End If
                    attMsg.Open(lPathMsgFile)
                    'Open the UCI in "Inputs only" mode
                    Me.FastReadUciForStarter(attMsg, Name)
                End If

                pUCIIsReady = True
                attOriginalUCIName = Name
            Catch lEx As Exception
                ' When the exception carries an InnerException, that message is shown instead of
                ' the outer one. pUCIIsReady is left False either way.
                Logger.Msg("Failed opening UCI:" & Name & vbCrLf & "Error: " & If(lEx.InnerException IsNot Nothing, lEx.InnerException.Message, lEx.Message))
                pUCIIsReady = False
            End Try

        Else
            Logger.Msg("UCI file not found:" & Name)
            pUCIIsReady = False
        End If

        If pUCIIsReady Then
            If MassLinkUsageLookupOri Is Nothing Then MassLinkUsageLookupOri = New atcCollection
            If MassLinkUsageLookupNew Is Nothing Then MassLinkUsageLookupNew = New atcCollection

            ' Only type-3 connections (mass links) are recorded. For example, a PERLND 101 to
            ' RCHRES 10 link gets the key "PERLND|101|RCHRES|10" mapped to its mass-link number,
            ' and a later connection with the same key keeps the first number.
            For Each lMConn As HspfConnection In Me.Connections
                With lMConn
                    If .Typ = 3 Then
                        Dim lConnKey As String = BuildConnKey(lMConn)
                        If Not MassLinkUsageLookupOri.Keys.Contains(lConnKey) Then
                            MassLinkUsageLookupOri.Add(lConnKey, .MassLink)
                        End If
                    End If
                End With
            Next
        End If

        Return pUCIIsReady
    End Function

    ''' <summary>
    ''' Key format shared by both mass-link lookups: source volume name and id, then target volume
    ''' name and id, joined by "|". For example, RCHRES 5 feeding RCHRES 10 gives
    ''' "RCHRES|5|RCHRES|10".
    ''' </summary>
    Public Shared Function BuildConnKey(ByVal aConn As HspfConnection) As String
        With aConn
            Return .Source.VolName & "|" & .Source.VolId & "|" & .Target.VolName & "|" & .Target.VolId
        End With
    End Function

    ''' <summary>
    ''' Rebuilds attSpec from a spec file and sets SPECIsReady. A path that does not exist is not an
    ''' error by itself: the previous attFilenameSpec is reused. Only when that file is also missing
    ''' does the method log a message and return False.
    ''' </summary>
    Public Function OpenSpec(ByVal aSpec As String) As Boolean
        ''open a specification file
        If IO.File.Exists(aSpec) Then attFilenameSpec = aSpec 'since it happens so often that spec file has the same name as before

        If IO.File.Exists(attFilenameSpec) Then
            Logger.Status("Opening spec file: " & attFilenameSpec)
            Try
                ' The old spec is cleared before replacement. Any exception from construction or
                ' PopulateScenarios leaves pSPECIsReady False, although attSpec then still refers
                ' to the partly built object.
                If Not attSpec Is Nothing Then
                    attSpec.Clear()
                    attSpec = Nothing
                End If

                attSpec = New clsSpec(Me)
                With attSpec
                    .attFilename = attFilenameSpec
                End With
                attSpec.PopulateScenarios()

                pSPECIsReady = True
            Catch lEx As Exception
                Logger.Msg("Failed openning/reading spec file:" & attFilenameSpec & vbCrLf & "Error: " & If(lEx.InnerException IsNot Nothing, lEx.InnerException.Message, lEx.Message))
                pSPECIsReady = False
            End Try

        Else
            Logger.Msg("Spec file not found:" & attFilenameSpec)
            pSPECIsReady = False
        End If
        Return pSPECIsReady

    End Function



    ''' <summary>
    ''' return list of RCHRES Objects
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>assume the reach and its downstreams are all in the same wdm</remarks>
	Public Function GetRchres() As atcCollection
        Dim lRchresList As New atcCollection
        Dim lTarget_Wdm As String = ""

        For Each Operation As HspfOperation In Me.OpnBlks("RCHRES").Ids
            'find a Rchres target wdm
            For Each lConnection As HspfConnection In Operation.Targets
                If lConnection.Target.VolName.StartsWith("WDM") = True Then lTarget_Wdm = lConnection.Target.VolName
            Next
        Next

        Return lRchresList
    End Function


    ''' <summary>
    ''' Return a table of concentrations for a scenario and the modeled baseflow in the uci file
    ''' </summary>
    ''' <returns>atcGridSourceTable with reaches vs. concentrations</returns>
    ''' <remarks>
    ''' Used to generate endpoint report for selected-reach boundary condition for HSPF
    ''' BMP scenarios
    ''' </remarks>
    Public Function BuildReachEndpointTable() As atcGridSourceTable
        ' The table layout is fixed. These 14 constituent labels become columns 2 to 15, and the
        ' 18 reach ids below become rows in the listed order. Neither list is read from the UCI or
        ' the spec.
        Dim lConstituents() As String = {"FLOW", "TEMP", "CBOD", "ORGN", "NH3N", "NO3N", "ORGP", "ORTHOP", "DO", "BACT", "SED", "PB", "ZN", "CHLA"}
        Dim lTargetReaches() As Integer = {10, 20, 30, 50, 40, 60, 290, 280, 340, 360, 300, 370, 400, 330, 350, 380, 160, 70}
        Dim lTableInput As New atcTableDelimited
        Dim lTargetReachGridSourceTable As New atcGridSourceTable

        lTargetReachGridSourceTable.ColorCells = True
        With lTableInput
            .Delimiter = vbTab
            .NumFields = lConstituents.Length + 1
            .FieldName(1) = "Reach"
            For lConstIndex As Integer = 0 To lConstituents.Length - 1
                .FieldName(lConstIndex + 2) = lConstituents(lConstIndex)
            Next
            For lReachIndex As Integer = 0 To lTargetReaches.Length - 1
                .CurrentRecord = lReachIndex + 1
                .Value(1) = lTargetReaches(lReachIndex)
                For lConstIndex As Integer = 0 To lConstituents.Length - 1
                    Dim lRchCons As String = lTargetReaches(lReachIndex).ToString & ":" & lConstituents(lConstIndex)
                    ' Requires BuildExtTargetDictionary to have run. A stored value such as
                    ' "WDM2:105" is split at its first colon into the FILES-block type "WDM2" and
                    ' the dataset id 105.
                    Dim lWdmDataPath As String = attExtTargetDictionary.ItemByKey(lRchCons)
                    Dim lWdmFile As String = lWdmDataPath.Substring(0, lWdmDataPath.IndexOf(":"))
                    Dim lTserId As String = lWdmDataPath.Substring(lWdmDataPath.IndexOf(":") + 1)
                    ' GetTser returns Nothing when the resolved file is not a .wdm or cannot be
                    ' opened, and that cell then shows "NaN" instead of a mean.
                    Dim lTser As atcTimeseries = GetTser(GetDataSourceFullFilename(lWdmFile), Integer.Parse(lTserId))
                    If Not lTser Is Nothing Then
                        ' Each cell is the Mean attribute of the whole timeseries, formatted by
                        ' DoubleToString with the "#0.000" pattern.
                        .Value(lConstIndex + 2) = DoubleToString(lTser.Attributes.GetValue("Mean"), 10, "#0.000", , "#", 5)
                    Else
                        .Value(lConstIndex + 2) = "NaN"
                    End If
                Next
            Next
        End With
        lTargetReachGridSourceTable.Table = lTableInput

        With lTargetReachGridSourceTable
            Dim lValue As Double
            ' Every parsable cell is checked, the Reach column included. Values under 0.05, such
            ' as 0.012, are colored aqua; text that does not parse is left uncolored.
            For lRow As Integer = 1 To .Rows
                For lCol As Integer = 1 To .Columns
                    If Double.TryParse(.CellValue(lRow, lCol), lValue) Then
                        If lValue < 0.05 Then 'flag small numbers
                            .CellColor(lRow, lCol) = Drawing.Color.Aqua
                        End If
                    End If
                Next
            Next
        End With

        Return lTargetReachGridSourceTable

    End Function

    ''' <summary>
    ''' Builds a grid with targeted reaches as rows and targeted constituents as columns, using the
    ''' loads in attListRchres. Each reach is taken once, in spec order. Constituent columns follow
    ''' the order in which they are first met across those reaches.
    ''' </summary>
    Public Function BuildReachEndpointGridSource() As atcGridSource

        Dim constitAL As New ArrayList
        Dim reachAL As New ArrayList
        For Each r As clsReach In attSpec.ListReachesWithSpecs
            If Not reachAL.Contains(r.attId) AndAlso r.IsTargeted Then
                reachAL.Add(r.attId)

                For Each lLoad As clsLoadScenario In r.attLoads
                    If lLoad.IsTargeted Then
                        If Not constitAL.Contains(lLoad.attConstituent) Then
                            constitAL.Add(lLoad.attConstituent)
                        End If
                    End If
                Next
            End If
        Next

        Dim constitArr() As Object = constitAL.ToArray
        Dim reachArr() As Object = reachAL.ToArray
        Dim gridsource As New atcControls.atcGridSource
        gridsource.ColorCells = True
        With gridsource
            .Columns = constitArr.Length
            .FixedRows = 1
            ' Row 0 is the fixed header row. Row j (from 1) shows reach j - 1 of reachArr, and
            ' column m + 1 shows constituent m of constitArr.
            .CellValue(0, 0) = "Reach"

            For i As Integer = 0 To constitArr.Length - 1
                .CellValue(0, i + 1) = constitArr(i)
            Next
            Dim ltmpconc As Double = 0.0
            Dim lreachspec As clsReach = Nothing
            For i As Integer = 0 To reachArr.Length - 1
                Dim j As Integer = i + 1
                ' Rows is raised to j before the row is filled, so the grid grows one reach at a
                ' time.
                .Rows = j
                .CellValue(j, 0) = reachArr(i)
                ' Cell values come from the project reach in attListRchres, not from the spec
                ' object. The grid therefore shows the project's current LoadConc values.
                lreachspec = attListRchres.ItemByKey(reachArr(i))
                For m As Integer = 0 To constitArr.Length - 1
                    ' -99.9 stands for "no value". A negative concentration and a constituent the
                    ' reach does not carry are both shown as "None".
                    ltmpconc = -99.9
                    Dim lloadspec As clsLoadScenario = lreachspec.attLoads.ItemByKey(constitArr(m))
                    If Not lloadspec Is Nothing Then
                        ltmpconc = lloadspec.LoadConc
                        If ltmpconc >= 0 Then
                            .CellValue(j, m + 1) = DoubleToString(ltmpconc, 10, "#0.000", , "#", 5)
                            ' Color order: red when the load's default member called with -1
                            ' returns True, otherwise pink when IsBMPOverApplied(-1) is True. A
                            ' cell receives at most one of the two colors.
                            If lloadspec(-1) Then
                                .CellColor(j, m + 1) = Drawing.Color.Red
                            ElseIf lloadspec.IsBMPOverApplied(-1) Then
                                .CellColor(j, m + 1) = Drawing.Color.Pink
                            End If
                        Else
                            .CellValue(j, m + 1) = "None"
                        End If
                    Else
                        .CellValue(j, m + 1) = "None"
                    End If

                Next
            Next
        End With

        Return gridsource

    End Function

    'sets up generation of tables of results that would come from the opening of a runs results
    Public Sub BuildExtTargetDictionary()
        'Build Target reach dictionary with its corresponding WDM label acquired from UCI file
        'Dictionary is designed for handling existing as well as new wdm and tser attached to Reach
        'Includes new tser attachment to the target reachs for specified constituent

        '1. Key: "Rchres:consTargetLabel"                 value: "wdmfilename:tserid" 

        If attExtTargetDictionary Is Nothing Then
            ' Each collection is reused and cleared when it already exists, so the method can be
            ' called again to rebuild everything from the current UCI.
            attExtTargetDictionary = New atcCollection
        Else
            attExtTargetDictionary.Clear()
        End If
        ' Builds the project's reach model from the UCI. Every RCHRES connection that writes to a
        ' WDM volume yields a clsReach (once per reach), an untargeted load per constituent, a
        ' constituent lookup label and a dictionary entry. INFLOW point sources then become
        ' attLoadsPS entries. Clearing atcDataManager here also drops WDM sources that other
        ' methods opened earlier.
        atcDataManager.Clear()
        If attListConstituents Is Nothing Then
            attListConstituents = New atcCollection
        Else
            attListConstituents.Clear()
        End If

        If attListRchres Is Nothing Then
            attListRchres = New atcCollection
        Else
            attListRchres.Clear()
        End If

        ' Resets the shared trial counter on clsReach before any new reach objects are created.
        clsReach.attTrialNumber = 0 'reset
        For Each operation As HspfOperation In OpnBlks("RCHRES").Ids
            Logger.Status("Processing " & operation.Name & ":" & operation.Id)
            For Each lConnection As HspfConnection In operation.Targets
                With lConnection
                    If .Target.VolName.StartsWith("WDM") = True Then
                        ' Key form is "<reach id>:<target member>", for example "10:FLOW". This is
                        ' the key BuildReachEndpointTable looks up.
                        Dim lRchresConsKey As String = operation.Id & ":" & lConnection.Target.Member
                        'load rchres 
                        Dim lRchres As clsReach = attListRchres.ItemByKey(operation.Id)
                        If lRchres Is Nothing Then
                            lRchres = New clsReach(Me, operation.Id)
                            ' The output file is resolved once, from the reach's first WDM
                            ' connection. Later connections of the same reach do not change it,
                            ' even if they name another WDM volume.
                            lRchres.attOutputFilename = GetDataSourceFullFilename(.Target.VolName) 'output file is saved in fullname with the root folder of the UCI file. 
                            attListRchres.Add(operation.Id, lRchres)
                        End If
                        Dim lConstituent As String = lConnection.Target.Member
                        'load rchres's load spec
                        If Not lRchres.attLoads.Keys.Contains(lConstituent) Then
                            ' Only the first connection for a constituent creates a load.
                            ' Threshold -99.9 and IsTargeted False mark it as not yet specified,
                            ' until ApplySpecs copies spec values onto it.
                            Dim lLoadLabel As String = ""
                            Dim lConstLoad As New clsLoadScenario(True)
                            With lConstLoad
                                .attReach = lRchres
                                .attConstituent = lConstituent
                                .attThreshold = -99.9
                                .attIncludeAllLanduses = True
                                lLoadLabel = .attConstituent
                                .attDatasetId = lConnection.Target.VolId
                                .IsTargeted = False
                            End With
                            lRchres.attLoads.Add(lLoadLabel, lConstLoad)
                        End If

                        'Find existing output wdm file, open in datamanager with atcWDM object if don't exist
                        If IO.File.Exists(lRchres.attOutputFilename) Then 'existing output wdm. (base scenario included)
                            ' Opening here only registers the output WDM with atcDataManager, so
                            ' later lookups by file name reuse it. A failed open leaves nothing
                            ' registered, and processing continues with the next connection.
                            Dim lTargetDataSource As atcWDM.atcDataSourceWDM = Nothing
                            lTargetDataSource = atcDataManager.DataSourceBySpecification(lRchres.attOutputFilename)
                            If lTargetDataSource Is Nothing Then '
                                lTargetDataSource = New atcWDM.atcDataSourceWDM
                                If lTargetDataSource.Open(lRchres.attOutputFilename) Then
                                    atcDataManager.DataSources.Add(lTargetDataSource)
                                Else
                                    lTargetDataSource = Nothing
                                End If
                            End If
                        End If

                        ' The first reach seen for a constituent fixes its lookup label: the
                        ' source member, plus ":" and the first subscript when that subscript is
                        ' above 1. For example, member "X" with subscript 2 gives "X:2", while
                        ' subscript 1 gives just "X".
                        If Not attListConstituents.Keys.Contains(lConstituent) Then
                            Dim lConsLookupLabel As String = lConnection.Source.Member
                            If lConnection.Source.MemSub1 > 1 Then
                                lConsLookupLabel &= ":" & lConnection.Source.MemSub1
                            End If
                            attListConstituents.Add(lConstituent, lConsLookupLabel)
                        End If

                        'EXTERNAL WDM: collect constituents
                        If Not attExtTargetDictionary.Keys.Contains(lRchresConsKey) Then
                            ' The value keeps the volume name and dataset id, for example
                            ' "WDM2:105". The first connection for a given reach and constituent
                            ' wins.
                            attExtTargetDictionary.Add(lRchresConsKey, .Target.VolName & ":" & .Target.VolId) 'input targeted wdm file and id
                        End If
                    End If
                End With
            Next
        Next

        'Point source PERLND..PWAT-SED
        For Each lPS As HspfPointSource In PointSources
            ' Point sources aimed at a volume id that is not a known reach get Nothing here and
            ' are skipped by the check below.
            Dim lRchres As clsReach = attListRchres.ItemByKey(lPS.Target.VolId)
            With lPS
                ' Only INFLOW-group point sources whose associated operation is this same reach
                ' are kept. A source reaching the reach through another operation is not attached.
                If Not lRchres Is Nothing AndAlso .Target.Group = "INFLOW" AndAlso .AssocOperationId = lRchres.attId Then
                    Dim lPointSrc As New clsLoadScenario(True)
                    lPointSrc.attReach = lRchres
                    ' Flow point sources are labelled by their target member and subscripts, for
                    ' example "IVOL:0:0", which FindMatchingTargetConstituent later maps to FLOW.
                    ' All other point sources use the source member name.
                    If .Source.Member = "FLOW" Then
                        lPointSrc.attConstituent = .Target.Member & ":" & .Target.MemSub1 & ":" & .Target.MemSub2
                    Else
                        lPointSrc.attConstituent = .Source.Member
                    End If
                    lPointSrc.attPointSourceDataId = .Source.VolId
                    lPointSrc.attPointSourceDataLabel = .Target.Member & ":" & .Target.MemSub1 & ":" & .Target.MemSub2
                    lPointSrc.attPointSourceDataSource = .Source.VolName
                    ' MFact0 -99.9, a BMPRAC maximum of 0, an active factor of 1.0 and IsTargeted
                    ' False mark the point source as unreduced and unspecified. ApplySpecs or
                    ' CheckIniNew fill in spec values later.
                    lPointSrc.attPointSourceMFact0 = -99.9
                    lPointSrc.attBMPRACMax = 0.0
                    lPointSrc.attBMPRacActive = 1.0
                    lPointSrc.IsTargeted = False
                    ' The first point source per constituent label wins. Later ones with the same
                    ' label on the same reach are not added.
                    If Not lRchres.attLoadsPS.Keys.Contains(lPointSrc.attConstituent) Then
                        lRchres.attLoadsPS.Add(lPointSrc.attConstituent, lPointSrc)
                    End If
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Verify if the target reach is supposed to receive the point source 
    ''' </summary>
    ''' <param name="aRchresId">Operation ID number as in UCI</param>
    ''' <param name="aTargetConsLabel">Mapped hspf Constant (given by clsLoadScenario.attPointSourceDataLabel)</param>
    ''' <returns></returns>
    ''' <remarks>this is used to delect and activate new point sources to be turned on at later enhanced scenarios</remarks>
    Private Function IsPointSourceOfInterest(ByVal aRchresId As Integer, ByVal aTargetConsLabel As String) As Boolean
        ' Looks the reach up in the spec, not in attListRchres. Returns True as soon as one of its
        ' point-source loads carries the given data label, for example "IVOL:0:0". A reach with no
        ' spec entry gives False.
        Dim lContainsPS As Boolean = False
        Dim lReach As clsReach = attSpec.ListReachesWithSpecs.ItemByKey(aRchresId)
        If lReach Is Nothing Then
            lContainsPS = False '########## EXIT POINT #############
        Else
            For Each lLoad As clsLoadScenario In lReach.attLoadsPS
                If lLoad.attPointSourceDataLabel = aTargetConsLabel Then
                    lContainsPS = True
                    Exit For
                End If
            Next
        End If
        Return lContainsPS
    End Function

    ''' <summary>
    ''' Clears atcDataManager and reopens the output WDM of every targeted spec reach, so later data
    ''' source lookups by file name find them registered. An exception, such as a spec reach missing
    ''' from attListRchres, makes it return False. A file that merely fails to open is skipped and
    ''' still counts as success.
    ''' </summary>
    Public Function OpenOutputDataSources() As Boolean
        atcDataManager.Clear()
        Try
            'link attListRchres data set to its output WDM object
            'to be used for flow and concentrations computation
            Dim lWdmfile As String
            Dim lTargetDataSource As atcWDM.atcDataSourceWDM = Nothing
            For Each lReachSpec As clsReach In attSpec.ListReachesWithSpecs
                If Not lReachSpec.IsTargeted("") Then Continue For

                Dim lReach As clsReach = attListRchres.ItemByKey(lReachSpec.attId)

                lWdmfile = lReach.attOutputFilename
                lTargetDataSource = atcDataManager.DataSourceBySpecification(lWdmfile)
                If lTargetDataSource Is Nothing Then '
                    lTargetDataSource = New atcWDM.atcDataSourceWDM
                    If lTargetDataSource.Open(lWdmfile) Then
                        atcDataManager.DataSources.Add(lTargetDataSource)
                    Else
                        lTargetDataSource = Nothing
                    End If
                End If
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For all rchres in attListRchres, compute concentration and record it in 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RecordLoads(Optional ByVal aMessage As String = "Compute concentrations for all rchres.")

        ' Walks every reach in attListRchres, targeted or not, and lets each one compute and
        ' record its own loads. The counter only feeds the progress display.
        Dim lTotalCount As Integer = attListRchres.Count
        Dim lProgressCount As Integer = 1

        If attShowStatus Then Logger.Status(aMessage)
        For Each lRchres2 As clsReach In attListRchres
            If attShowStatus Then Logger.Progress(lProgressCount, lTotalCount)
            lRchres2.RecordLoads() ' Compute and record concentration, flow, bmprac of each targeted constituent
            lProgressCount += 1
        Next

    End Sub

    Public Sub CheckIni()
        ' The ini file is named after the original UCI, not the current trial. For example,
        ' "basin.uci" gives "basin.lrtini" in the same folder. The prompt, however, depends on
        ' Summary_rpt.txt in the current UCI's folder. The layout read here is the one WriteLog
        ' writes: Rchres or "PTSRC:<id>", Constituent, InitConc, LastConc, LastBMPRAC,
        ' BMPStartConc, BMPStartRAC/MFact0, NextLastConc, NextLastBMPRAC.
        Dim lPathIniFile As String = IO.Path.ChangeExtension(attOriginalUCIName, "lrtini")
        Dim lPathSummRptFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(Name), "Summary_rpt.txt")

        If IO.File.Exists(lPathSummRptFile) Then
            Dim yesNo(1) As String
            yesNo(0) = "No"
            yesNo(1) = "Yes"
            Dim lReOpenStatus As String
            ' MsgCustomOwned returns the caption of the pressed button, so the answer is compared
            ' with the literal "No".
            lReOpenStatus = Logger.MsgCustomOwned("Loading history from previous log file? " & vbCrLf & lPathIniFile, "Warning: some conditions might be overwritten during reinitiation", Nothing, yesNo)

            If lReOpenStatus = "No" Then
                Exit Sub
            Else
                Dim lTable As New atcTableDelimited
                With lTable
                    .Delimiter = vbTab
                    If .OpenFile(lPathIniFile) Then
                        .CurrentRecord = 1

                        ' SaveLastChangeOnly is set False on the spec before any history is
                        ' loaded, and only when a spec was read successfully.
                        If SPECIsReady Then attSpec.SaveLastChangeOnly = False

                        While Not .EOF
                            ' Blank first cells are skipped, and so are rows marked with "***",
                            ' such as the closing rows the writers append.
                            If String.IsNullOrEmpty(.Value(1)) OrElse .Value(1).Contains("***") Then
                                .MoveNext()
                                Continue While
                            End If

                            Dim lConstituent As String = .Value(2) 'constituent name

                            ' LASTRUN has to come before the reach rows. Its trial number becomes
                            ' TrialCountStart, which the RecordBMPEffect calls below use as the
                            ' last trial index. A value of 0 means nothing ran yet, so reading
                            ' stops there. A non-numeric value leaves TrialCountStart unchanged.
                            If .Value(1) = "LASTRUN" Then
                                Dim lAlreadyRan As Integer = 0
                                If Integer.TryParse(.Value(2), lAlreadyRan) Then
                                    If lAlreadyRan = 0 Then
                                        'not run yet
                                        Exit While '########## EXIT POINT ###########
                                    Else
                                        'prev results already obtained, set new
                                        'ini trial number(by default 1)
                                        TrialCountStart = lAlreadyRan
                                    End If
                                End If
                            Else
                                Dim lLoad As Double
                                Dim lLastConc As Double
                                Dim lBMPStartRAC As Double
                                Dim lBMPStartConc As Double
                                Dim lNextLastBMPRAC As Double
                                Dim lNextLastConc As Double
                                Dim lLastBMPRAC As Double
                                Dim lRchresId As Integer
                                Dim lReach As clsReach
                                Dim lLoadSpec As clsLoadScenario = Nothing

                                ' Column 1 is either a plain reach id or "PTSRC:" followed by the
                                ' id; for example, "PTSRC:12" yields 12. Column 3, the initial
                                ' concentration, must also parse, or the whole row is ignored.
                                If (Integer.TryParse(.Value(1), lRchresId) OrElse (Integer.TryParse(.Value(1).Substring("PTSRC:".Length), lRchresId))) AndAlso Double.TryParse(.Value(3), lLoad) Then
                                    Dim lIsPtSrc = .Value(1).StartsWith("PTSRC") ' flag is PointSource

                                    lReach = attListRchres.ItemByKey(lRchresId)
                                    If lReach Is Nothing Then
                                        'no reach, nothing to do
                                    Else
                                        If lIsPtSrc Then
                                            lLoadSpec = lReach.attLoadsPS.ItemByKey(lConstituent)
                                        Else
                                            lLoadSpec = lReach.attLoads.ItemByKey(lConstituent)
                                        End If

                                        If lLoadSpec IsNot Nothing Then
                                            ' Only targeted loads are restored. Untargeted ones
                                            ' keep the values that BuildExtTargetDictionary and
                                            ' ApplySpecs gave them.
                                            If lLoadSpec.IsTargeted Then
                                                lLoadSpec.attBMPHistory(0).attLoadConc = lLoad ' set load conc to initial concentration

                                                ' Columns 8 and 9 restore the trial before LASTRUN.
                                                ' With TrialCountStart 5, they are recorded as trial
                                                ' 4. Nothing is recorded when TrialCountStart is 0
                                                ' or less.
                                                If Double.TryParse(.Value(8), lNextLastConc) AndAlso Double.TryParse(.Value(9), lNextLastBMPRAC) Then 'NEXT-TO-LAST CONCENTRATION AND BMPRAC PROVIDED OVERRIDES any
                                                    'previously resulted conditions (explicit override)
                                                    If TrialCountStart > 0 Then lLoadSpec.RecordBMPEffect(TrialCountStart - 1, lNextLastBMPRAC, lNextLastConc) 'Load with reduction              
                                                End If

                                                ' Columns 4 and 5 become trial TrialCountStart
                                                ' itself. The same factor is also set as the active
                                                ' BMP factor of the load.
                                                If Double.TryParse(.Value(4), lLastConc) AndAlso Double.TryParse(.Value(5), lLastBMPRAC) Then 'load with reduction
                                                    If TrialCountStart > 0 Then
                                                        lLoadSpec.RecordBMPEffect(TrialCountStart, lLastBMPRAC, lLastConc)
                                                        lLoadSpec.attBMPRacActive = lLastBMPRAC
                                                    End If
                                                End If

                                                ' Point sources need only column 7, their initial
                                                ' multiplication factor, so an unparsable column 6
                                                ' does not block them. Nonpoint loads need both the
                                                ' start concentration and the start factor to parse.
                                                If (Double.TryParse(.Value(6), lBMPStartConc) OrElse lIsPtSrc) AndAlso Double.TryParse(.Value(7), lBMPStartRAC) Then
                                                    If lIsPtSrc Then
                                                        lLoadSpec.attPointSourceMFact0 = lBMPStartRAC
                                                        'reduction of the initial concentration
                                                    Else
                                                        If lLoadSpec.attBMPStart Is Nothing Then
                                                            lLoadSpec.attBMPStart = New BmpEffect(lBMPStartRAC, lBMPStartConc)
                                                        Else
                                                            lLoadSpec.attBMPStart.attBMPFactor = lBMPStartRAC
                                                            lLoadSpec.attBMPStart.attLoadConc = lBMPStartConc
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            .MoveNext()
                        End While
                        .Clear()
                    End If
                End With
            End If
        End If
    End Sub
    ''' <summary>
    ''' Get Previous trial run results from INI file if it exists in the same directory
    ''' as the UCI file, allowing the continuation of results from previous run
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CheckIniNew()
        ' Restores history from the layout WriteLogHistory writes: Rchres, Cons, Type (NPSBR,
        ' NPSCONC, PSBR, PSCONC), MFact0, BMPStart, BMP0, then one column per trial in the saved
        ' window. The ini file sits beside the current UCI, with the same name and the extension
        ' .lrtini.
        Dim lPathIniFile As String = IO.Path.ChangeExtension(Name, "lrtini") 'lrtini

        If IO.File.Exists(lPathIniFile) Then
            Dim yesNo(1) As String
            yesNo(0) = "No"
            yesNo(1) = "Yes"
            Dim lReOpenStatus As String
            lReOpenStatus = Logger.MsgCustomOwned("Loading conditions from previous log file? " & vbCrLf & lPathIniFile, "Warning: some conditions might be overwritten during reinitiation", Nothing, yesNo)

            If lReOpenStatus = "No" Then
                Exit Sub
            Else
                Dim ltable As New atcTableDelimited
                With ltable
                    .Delimiter = vbTab
                    If Not .OpenFile(lPathIniFile) Then Exit Sub

                    ' Fixed column positions shared with WriteLogHistory. Every column after
                    ' startBMPColt belongs to the trial window.
                    Dim RchresColt As Integer = 1
                    Dim ConstiColt As Integer = 2
                    Dim TypeColt As Integer = 3
                    Dim LoadMfactColt As Integer = 4
                    Dim startLoadConcentColt As Integer = 5
                    Dim startBMPColt As Integer = 6

                    .CurrentRecord = 1

                    If SPECIsReady Then attSpec.SaveLastChangeOnly = False

                    While Not .EOF
                        If String.IsNullOrEmpty(.Value(RchresColt)) OrElse .Value(RchresColt).Contains("***") Then
                            .MoveNext()
                            Continue While
                        End If

                        ' As in the writer, LASTRUN is the first data record. Its trial number
                        ' replaces TrialCountStart before any history column is mapped to a trial.
                        If .Value(RchresColt) = "LASTRUN" Then
                            Dim lAlreadyRan As Integer = 0
                            If Integer.TryParse(.Value(2), lAlreadyRan) Then
                                If lAlreadyRan = 0 Then
                                    Exit While '########## EXIT POINT ########### not run yet
                                Else
                                    TrialCountStart = lAlreadyRan 'prev results already obtained,set new ini trial number(by default 1)
                                End If
                            End If

                        Else
                            Dim lRchresId As Integer
                            Dim lReachConstit As String = .Value(ConstiColt)
                            Dim lReachtype As String = .Value(TypeColt)

                            Dim lBaseCondition As BmpEffect = Nothing
                            Dim lprevlineCondition As BmpEffect = Nothing
                            Dim lcondition As BmpEffect = Nothing

                            ' Rows whose first column is not a plain integer are skipped.
                            ' WriteLogHistory writes point-source rows with the bare reach id, so
                            ' those rows pass this check.
                            If Integer.TryParse(.Value(RchresColt), lRchresId) Then
                                Dim lReach As clsReach
                                lReach = attListRchres.ItemByKey(lRchresId)
                                If lReach IsNot Nothing Then
                                    Dim lLoadSpec As clsLoadScenario = Nothing

                                    ' The type decides which collection is searched: "PS..." rows
                                    ' are looked up among point-source loads, and "NPS..." rows
                                    ' among nonpoint loads. Any other type skips the row.
                                    If lReachtype.StartsWith("PS") Then
                                        lLoadSpec = lReach.attLoadsPS.ItemByKey(lReachConstit)
                                        ' MFact0 of a known point source is taken from column 4
                                        ' before the targeted check, so it is restored even for
                                        ' untargeted point sources.
                                        If lLoadSpec IsNot Nothing Then Double.TryParse(.Value(LoadMfactColt), lLoadSpec.attPointSourceMFact0)
                                        'reduction of the initial concentration
                                    ElseIf lReachtype.StartsWith("NPS") Then
                                        lLoadSpec = lReach.attLoads.ItemByKey(lReachConstit)
                                    Else
                                        .MoveNext()
                                        Continue While
                                    End If

                                    ' BR rows carry the BMP factors and CONC rows the
                                    ' concentrations of the same trials. The BR row must come
                                    ' first, because only it creates missing history entries; the
                                    ' CONC branch only fills entries that already exist.
                                    If lLoadSpec IsNot Nothing AndAlso lLoadSpec.IsTargeted Then
                                        'read in history
                                        If lReachtype.Contains("BR") Then
                                            ' Column 5 goes into the start factor. A new BmpEffect
                                            ' takes the factor first and 0 for the concentration,
                                            ' matching the argument order used elsewhere (factor,
                                            ' then concentration).
                                            Dim lStartingValue As Double = 0.0
                                            If Double.TryParse(.Value(startLoadConcentColt), lStartingValue) Then
                                                If lLoadSpec.attBMPStart Is Nothing Then
                                                    lLoadSpec.attBMPStart = New BmpEffect(lStartingValue, 0.0)
                                                Else
                                                    lLoadSpec.attBMPStart.attBMPFactor = lStartingValue
                                                End If
                                            End If

                                            lStartingValue = 0.0
                                            ' Column 6 is history entry 0, the base condition
                                            ' before any trial ran.
                                            lBaseCondition = lLoadSpec.attBMPHistory(0)
                                            If Double.TryParse(.Value(startBMPColt), lStartingValue) Then
                                                If lBaseCondition Is Nothing Then
                                                    lBaseCondition = New BmpEffect(lStartingValue, 0.0)
                                                    lLoadSpec.attBMPHistory.Add(0, lBaseCondition)
                                                Else
                                                    lBaseCondition.attBMPFactor = lStartingValue
                                                End If
                                            End If

                                            Dim lTrialNumber As Integer
                                            ' Trial numbers are counted back from TrialCountStart,
                                            ' so the last column is the last run. Example: 8
                                            ' fields and TrialCountStart 5 give ncol 2, so column
                                            ' 7 is trial 4 and column 8 is trial 5.
                                            Dim ncol As Integer = .NumFields - startBMPColt
                                            For colindx As Integer = startBMPColt + 1 To .NumFields
                                                lTrialNumber = TrialCountStart - ncol + (colindx - startBMPColt)
                                                lcondition = lLoadSpec.attBMPHistory.ItemByKey(lTrialNumber)
                                                If lcondition Is Nothing Then
                                                    lcondition = New BmpEffect(0.0, 0.0)
                                                    ' A new entry is added only when its cell parses;
                                                    ' "LastRunInComp", for example, leaves that trial
                                                    ' absent. An existing entry just gets its factor
                                                    ' overwritten.
                                                    If Double.TryParse(.Value(colindx), lcondition.attBMPFactor) Then
                                                        lLoadSpec.attBMPHistory.Add(lTrialNumber, lcondition)
                                                    End If
                                                Else
                                                    Double.TryParse(.Value(colindx), lcondition.attBMPFactor)
                                                End If
                                            Next

                                        ElseIf lReachtype.Contains("CONC") Then
                                            Dim lStartvalue As Double = 0.0
                                            If Double.TryParse(.Value(startLoadConcentColt), lStartvalue) Then
                                                If lLoadSpec.attBMPStart Is Nothing Then
                                                    ' For CONC rows the value goes into the
                                                    ' concentration slot, leaving the factor at 0 when a
                                                    ' new start object is created.
                                                    lLoadSpec.attBMPStart = New BmpEffect(0.0, lStartvalue)
                                                Else
                                                    lLoadSpec.attBMPStart.attLoadConc = lStartvalue
                                                End If
                                            End If

                                            lStartvalue = 0.0
                                            lBaseCondition = lLoadSpec.attBMPHistory(0)
                                            If Double.TryParse(.Value(startBMPColt), lStartvalue) Then
                                                If lBaseCondition Is Nothing Then
                                                    lBaseCondition = New BmpEffect(0.0, lStartvalue)
                                                    lLoadSpec.attBMPHistory.Add(0, lBaseCondition)
                                                Else
                                                    lBaseCondition.attLoadConc = lStartvalue
                                                End If
                                            End If

                                            Dim lTrialNumber As Integer
                                            Dim ncol As Integer = .NumFields - startBMPColt
                                            ' Same column-to-trial mapping as for the BR row.
                                            ' Trials that the BR row did not create are skipped
                                            ' here.
                                            For colindx As Integer = startBMPColt + 1 To .NumFields
                                                lTrialNumber = TrialCountStart - ncol + (colindx - startBMPColt)
                                                lcondition = lLoadSpec.attBMPHistory.ItemByKey(lTrialNumber)
                                                If lcondition IsNot Nothing Then
                                                    Double.TryParse(.Value(colindx), lcondition.attLoadConc)
                                                End If
                                            Next
                                        End If
                                    End If

                                End If
                            Else
                                .MoveNext()
                                Continue While
                            End If
                        End If
                        .MoveNext()
                    End While
                    .Clear()
                End With
            End If
        End If

    End Sub

    ''' <summary>
    ''' Apply the specifications of the spec file to all rchres in attListRchres.
    ''' This is the final process for the loading info.
    ''' Load information for all loadSpec objects are collected.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ApplySpecs()

        'clsSpecs(attSpec) includes key reach info and reach's load spec.
        'clsReach include list of landuse lookup, output file name, and data range of all in_out tables for this reach 
        '   also includes All constituents table (observed). 
        'clsLoadScenario  includes load spec

        For Each rchres As clsReach In attListRchres
            ' lNonBmpAreas keys are "PERLND:<id>" or "IMPLND:<id>" for land draining straight into
            ' this reach. lBmpAreas uses the same key form for land routed through the BMPRAC
            ' operation that shares the reach id. A landuse counts for the reach when it appears
            ' in either collection.
            Dim lNonBmpAreas = GetNonBmpAreas(Me, rchres.attId)
            Dim lBmpAreas = GetBmpAreas(Me, rchres.attId)

            'landuse
            For Each landuse As clsBMPLanduse In attSpec.ListLandusesForAllReaches
                Dim lLanduseKey As String = landuse.LanduseType & landuse.LanduseId
                'load one landuse which is presented in landuse spec of attSpec
                Dim lOpnName As String = ""
                If landuse.LanduseType = "P" Then
                    lOpnName = "PERLND"
                ElseIf landuse.LanduseType = "I" Then
                    lOpnName = "IMPLND"
                End If
                Dim lookupLanduseKey As String = lOpnName & ":" & landuse.LanduseId
                If lNonBmpAreas.Keys.Contains(lookupLanduseKey) OrElse lBmpAreas.Keys.Contains(lookupLanduseKey) Then
                    Dim landuseTmp As clsBMPLanduse = rchres.attLanduses.ItemByKey(lLanduseKey)
                    If landuseTmp Is Nothing Then 'does the collection have the landuse area loaded??? no
                        ' A new clsBMPLanduse is made for this reach instead of sharing the spec
                        ' object. Later per-reach changes to it therefore do not alter the entry
                        ' in attSpec.
                        landuseTmp = New clsBMPLanduse(landuse.LanduseId, landuse.LandusePct4BMP)
                        landuseTmp.LanduseType = landuse.LanduseType
                        rchres.attLanduses.Add(lLanduseKey, landuseTmp)
                    Else 'reset landuse pct (used landuse 's area minus applied BMP area ...percent of its current area )
                        landuseTmp.LandusePct4BMP = landuse.LandusePct4BMP
                        landuseTmp.LanduseType = landuse.LanduseType
                    End If
                Else
                    ' this landuse percent is not used for BMP's in reach--Ignore it ...do nothing 
                End If
            Next

            ' Global constituent settings are copied onto every reach, creating the load when the
            ' reach has none yet. The reach-specific settings applied below run afterwards and
            ' take precedence.
            For Each lConSpec As clsLoadScenario In attSpec.ListConstituentsForAllReaches
                Dim lScenarioSpec As clsLoadScenario = rchres.attLoads.ItemByKey(lConSpec.attConstituent)
                If lScenarioSpec Is Nothing Then
                    lScenarioSpec = New clsLoadScenario(True)
                    rchres.attLoads.Add(lConSpec.attConstituent, lScenarioSpec)
                End If
                With lScenarioSpec
                    .attReach = rchres
                    .attThreshold = lConSpec.attThreshold
                    .attTolerance = lConSpec.attTolerance
                    .attLogTransform = lConSpec.attLogTransform
                    .attBMPRACMax = lConSpec.attBMPRACMax
                    .attLockedLanduseIDs = lConSpec.attLockedLanduseIDs ' used for debug
                    .IsTargeted = lConSpec.IsTargeted
                    .attSaveLastChangeOnly = lConSpec.attSaveLastChangeOnly

                    If lConSpec.attFlowRange IsNot Nothing Then .attFlowRange = lConSpec.attFlowRange.Clone
                End With
            Next

            'Spec's attReachsList includes targeted rchres and any activated newly added rchres
            Dim lrchresSPEC As clsReach = attSpec.ListReachesWithSpecs.ItemByKey(rchres.attId)
            ' Only reaches named in the spec receive the reach-level overrides. All other reaches
            ' keep just the global settings.
            If Not lrchresSPEC Is Nothing Then
                For Each lUseSpec As clsBMPLanduse In lrchresSPEC.attLanduses
                    Dim lLanduseKey As String = lUseSpec.LanduseType & lUseSpec.LanduseId.ToString
                    Dim lOpnName As String = ""
                    If lUseSpec.LanduseType = "P" Then
                        lOpnName = "PERLND"
                    ElseIf lUseSpec.LanduseType = "I" Then
                        lOpnName = "IMPLND"
                    End If
                    Dim lookupLanduseKeys As String = lOpnName & ":" & lUseSpec.LanduseId
                    ' The spec's own landuse object is added only when the reach receives that
                    ' landuse and the global pass did not already create an entry for it. An
                    ' existing global entry is never replaced here.
                    If (lNonBmpAreas.Keys.Contains(lookupLanduseKeys) OrElse (lBmpAreas.Keys.Contains(lookupLanduseKeys))) AndAlso Not rchres.attLanduses.Keys.Contains(lLanduseKey) Then
                        'If the spec-defined landuse usage was not covered already in an earlier step
                        rchres.attLanduses.Add(lLanduseKey, lUseSpec)
                    End If
                Next

                For Each lps As clsLoadScenario In rchres.attLoads
                    Dim lspsLoad As clsLoadScenario = lrchresSPEC.attLoads.ItemByKey(lps.attConstituent)
                    If Not lspsLoad Is Nothing Then
                        With lps '' update load for each clsLoadScenario
                            .attReach = rchres
                            .attBMPRACMax = lspsLoad.attBMPRACMax
                            .attIncludeAllLanduses = lspsLoad.attIncludeAllLanduses
                            .attThreshold = lspsLoad.attThreshold
                            .attTolerance = lspsLoad.attTolerance
                            .attLogTransform = lspsLoad.attLogTransform
                            .IsTargeted = lspsLoad.IsTargeted
                            .attLockedLanduseIDs = lspsLoad.attLockedLanduseIDs
                            .attSaveLastChangeOnly = lspsLoad.attSaveLastChangeOnly

                            If lspsLoad.attFlowRange IsNot Nothing Then .attFlowRange = lspsLoad.attFlowRange.Clone
                        End With
                    End If
                Next

                'Point Source
                'Check for unused point sources and remove them
                Dim lColStaledPS As New atcCollection
                ' Point sources of the reach with no matching spec entry are collected first and
                ' removed after the loop. This way attLoadsPS is not changed while its For Each is
                ' still running.
                For Each lPS As clsLoadScenario In rchres.attLoadsPS
                    Dim lspsLoad As clsLoadScenario = lrchresSPEC.attLoadsPS.ItemByKey(lPS.attConstituent)
                    If Not lspsLoad Is Nothing Then
                        With lPS
                            .attConstituent = lspsLoad.attConstituent
                            .attPointSourceDataId = lspsLoad.attPointSourceDataId
                            .attPointSourceDataLabel = lspsLoad.attPointSourceDataLabel
                            .attPointSourceDataSource = lspsLoad.attPointSourceDataSource
                            .attBMPRACMax = lspsLoad.attBMPRACMax
                            .attBMPRacActive = lspsLoad.attBMPRacActive
                            .IsTargeted = lspsLoad.IsTargeted
                            .attSaveLastChangeOnly = lspsLoad.attSaveLastChangeOnly
                        End With
                    Else
                        lColStaledPS.Add(lPS.attConstituent, lPS)
                    End If
                Next
                If lColStaledPS.Count > 0 Then
                    For Each lStaledPS As clsLoadScenario In lColStaledPS
                        rchres.attLoadsPS.Remove(lStaledPS)
                    Next
                End If

            End If
        Next

    End Sub


    ''' <summary>
    ''' Get a timeseries by dataset id from a data source file
    ''' </summary>
    ''' <remarks>retrieve the data and access the data set from the wdm</remarks>
    Public Function GetTser(ByVal aDataSourceFullFilename As String, ByVal aDatasetId As Integer) As atcTimeseries
        'first find the data source. then find the data set id

        Dim lDataSource As atcWDM.atcDataSourceWDM = Nothing

        ' An already registered data source is reused. Otherwise only a file with a .wdm extension
        ' (compared in upper case) is opened and registered. FindData collects the datasets whose
        ' ID attribute matches, and the first of them is returned.
        lDataSource = atcDataManager.DataSourceBySpecification(aDataSourceFullFilename)
        If lDataSource Is Nothing Then
            If IO.Path.GetExtension(aDataSourceFullFilename).ToUpper = ".WDM" Then
                lDataSource = New atcWDM.atcDataSourceWDM
                If lDataSource.Open(aDataSourceFullFilename) Then
                    atcDataManager.DataSources.Add(lDataSource)
                Else
                    lDataSource = Nothing
                End If
            End If
            If lDataSource Is Nothing Then ' not a wdm file or the file failed to open as wdmItem
                Return Nothing
            End If
        End If

        Return lDataSource.DataSets.FindData("ID", CStr(aDatasetId))(0)
    End Function

    ''' <summary>
    ''' Lookup UCI File FILES section to find target wdm file associated with target reach
    ''' </summary>
    ''' <param name="aOutputWDMId"></param>
    ''' <returns></returns>
    ''' <remarks>given a file type for an opn ... find the path to the opn-specific wdm identified by the UCI file</remarks>
    Public Function GetDataSourceFullFilename(ByVal aOutputWDMId As String) As String
        ' Example: a FILES-block entry of type "WDM2" named " out.wdm " for a UCI in folder D
        ' gives D\out.wdm. The first matching entry wins. An unmatched type returns an empty
        ' string rather than a path.
        Dim lUciFolder As String = IO.Path.GetDirectoryName(Name)
        Dim lOutputWDMFileName As String = ""                'wdm file name of the reach activity file
        With FilesBlock
            For lFileIndex As Integer = 0 To .Count - 1
                If .Value(lFileIndex).Typ = aOutputWDMId Then
                    lOutputWDMFileName = .Value(lFileIndex).Name.Trim
                    Exit For
                End If
            Next
        End With
        If lOutputWDMFileName <> "" Then
            Return IO.Path.Combine(lUciFolder, lOutputWDMFileName)
        Else
            Return lOutputWDMFileName
        End If

    End Function

    ''' <summary>
    ''' Returns the RCHRES operations that feed aOperation, not including aOperation itself. With
    ''' aAllByRecursion, each found reach is searched again, so the result covers the whole upstream
    ''' network. The walk keeps no set of visited reaches, so it relies on the reach connections
    ''' forming no loop. Other source types, such as land segments, are ignored.
    ''' </summary>
    Public Function FindUpstreamOpns(ByRef aOperation As HspfOperation, _
                                     Optional ByVal aAllByRecursion As Boolean = False) As atcCollection
        'Find upstream rchres opns for input target opn
        'collecting all upstream opns in UCI file 

        Dim lUpstreamOpnsList As New atcCollection

        For Each lConnection As HspfConnection In aOperation.Sources
            With lConnection
                If .Source.VolName = "RCHRES" Then

                    If Not lUpstreamOpnsList.Keys.Contains(.Source.Opn) Then
                        lUpstreamOpnsList.Add(.Source.Opn)
                    End If

                    If aAllByRecursion Then
                        For Each lOpn As HspfOperation In FindUpstreamOpns(.Source.Opn, True)
                            If Not lUpstreamOpnsList.Keys.Contains(lOpn) Then
                                lUpstreamOpnsList.Add(lOpn)
                            End If
                        Next
                    End If

                End If
            End With
        Next

        Return lUpstreamOpnsList

    End Function


    ''' <summary>
    ''' Check if all upstream reaches (1-step or all) have been processed
    ''' for this aSpecificRchres(clsReach)
    ''' </summary>
    ''' <param name="aRchspec"></param>
    ''' <param name="aTestUpstream">True: check all upstream; False: check only this reach</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function UpstreamFinished(ByVal aRchspec As clsReach, _
                                      Optional ByVal aTestUpstream As Boolean = True) _
                                           As Boolean


        ' A set of reaches counts as finished when none of its targeted spec reaches still needs
        ' BMP work. The recursive set excludes the reach itself, which is why GetTargetRchres
        ' calls this twice: once upstream, once for the reach alone.
        Dim UpstreamTargets As atcCollection = Nothing

        If aTestUpstream = True Then
            UpstreamTargets = FindUpstreamOpns(aRchspec.RchresOperation, True)
        Else
            'only consider the targeted reach itself
            UpstreamTargets = New atcCollection
            UpstreamTargets.Add(aRchspec.RchresOperation)
        End If

        Dim lIsFinished As Boolean = True
        Dim lLoadsAtBMPMax As New atcCollection

        For Each lOpn As HspfOperation In UpstreamTargets
            ' Reaches without a targeted spec entry are skipped and do not affect the result.
            Dim lrchSpec As clsReach = Me.attSpec.ListReachesWithSpecs.ItemByKey(lOpn.Id)
            If Not lrchSpec Is Nothing AndAlso lrchSpec.IsTargeted("") Then

                Dim lClRchSpec As clsReach = attListRchres.ItemByKey(lOpn.Id)

                'Nitrogen loads are controlled through DO and CBOD concentrations
                Dim lspsDO As clsLoadScenario = Nothing
                Dim lspsCBOD As clsLoadScenario = Nothing
                For Each lclsLoad As clsLoadScenario In lClRchSpec.attLoads
                    If lclsLoad.attConstituent = "DO" OrElse lclsLoad.attConstituent = "DOX" Then
                        lspsDO = lclsLoad
                    ElseIf lclsLoad.attConstituent = "CBOD" Then
                        lspsCBOD = lclsLoad
                    End If
                Next

                ' When the reach may reduce flow, unmet flow constituents can keep it open, and
                ' the over-applied check further down is skipped.
                Dim lIsFlowReductionApplicable As Boolean = lClRchSpec.attApplyFlowReduction 'if transported on flow

                For Each lclsLoad As clsLoadScenario In lClRchSpec.attLoads
                    If Not lclsLoad.IsTargeted() Then Continue For

                    ' When the load's default member called with -1 returns True, the load still
                    ' keeps the reach under consideration. The report writers show such loads as
                    ' "0" in their Achieved column.
                    If lclsLoad(-1) Then
                        If Not lclsLoad.IsBMPatMax(-1) Then ' max bmp is not applied yet
                            Select Case lclsLoad.attConstituent
                                ' An unmet flow-type load keeps the reach open only when flow
                                ' reduction applies to it. Otherwise that load does not hold the
                                ' reach back.
                                Case "FLOW", "RO", "VOL"
                                    If lIsFlowReductionApplicable Then
                                        lIsFinished = False
                                    End If
                                Case "DO", "DOX"
                                    ' DO keeps the reach open only while CBOD, if the reach has it,
                                    ' is not over-applied and DO lies outside its tolerance of the
                                    ' threshold.
                                    If lspsCBOD Is Nothing OrElse Not lspsCBOD.IsBMPOverApplied(-1) Then ' when CBOD is not overapplied yet
                                        If Math.Abs(lclsLoad.LoadConc - lclsLoad.attThreshold) > lclsLoad.attTolerance Then
                                            lIsFinished = False
                                        End If
                                    End If

                                ' Any other unmet constituent whose BMP is below its maximum keeps
                                ' the reach open.
                                Case Else
                                    lIsFinished = False
                            End Select
                        Else
                            ' all bmp is used ... does it have point sources with loads that need to be considered
                            lLoadsAtBMPMax.Add(lclsLoad.attConstituent, lclsLoad)
                        End If
                    Else ' CHECK IF SPECIFICATION IS TO STOP LOADING P BMP WHEN OVERAPPLIED
                        ' A load that is met but has an over-applied BMP with a positive active
                        ' factor keeps the reach open. This does not apply when the spec ignores
                        ' the over-apply check or when flow reduction applies.
                        If Not lIsFlowReductionApplicable Then
                            If lclsLoad.IsBMPOverApplied(-1) Then
                                If lclsLoad.attBMPRacActive > 0 Then 'BMP is still applied,
                                    If Not attSpec.IgnoreBMPOverApplyCheck Then
                                        lIsFinished = False
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

                'turn on or off a point source load
                If lIsFinished Then
                    ' Point sources are consulted only when every unmet load has already reached
                    ' its BMP maximum. For a point source tied to such a constituent: if its last
                    ' factor is within 0.0001 of 0 and the stream's last concentration still
                    ' exceeds the threshold, its reduction is switched off. Any other last factor
                    ' switches its reduction on and keeps the reach open.
                    If lLoadsAtBMPMax.Count > 0 Then
                        For Each pointSrc As clsLoadScenario In lClRchSpec.attLoadsPS
                            Dim lStreamConstituent As String = FindMatchingTargetConstituent(pointSrc, "")
                            If lLoadsAtBMPMax.Keys.Contains(lStreamConstituent) AndAlso pointSrc.IsPointSource Then 'the constituent is involved in a polygonal load for the reach
                                Dim ptSrclastCondition As BmpEffect = pointSrc.attBMPHistory(pointSrc.attBMPHistory.Count - 1)
                                If Math.Abs(ptSrclastCondition.attBMPFactor - 0.0) < 0.0001 Then 'ptSrc has been turned off
                                    Dim lStreamLoad As clsLoadScenario = lClRchSpec.attLoads.ItemByKey(lStreamConstituent)
                                    If lStreamLoad Is Nothing Then
                                        Logger.Dbg("ERROR: PtSrc:" & pointSrc.attConstituent & "(" & lStreamConstituent & ")" & " has no matching load in stream.")
                                    Else
                                        Dim lStreamLastCondition As BmpEffect = lStreamLoad.attBMPHistory.ItemByKey(lStreamLoad.attBMPHistory.Count - 1)
                                        If lStreamLastCondition.attLoadConc > lStreamLoad.attThreshold Then
                                            pointSrc.attApplyPointSourceReduction = False
                                        End If
                                    End If

                                Else 'PS is yet to be turned on
                                    pointSrc.attApplyPointSourceReduction = True
                                    lIsFinished = False
                                    Exit For ' at least one point source can be reduced--try placing PS source bmp
                                End If
                            End If
                        Next
                    End If
                Else
                    ' Once one reach in the set is unfinished, the answer is known, so the
                    ' remaining reaches are not examined.
                    Exit For ' terminating load is not satisfied--continue to iterate bmp for reach
                End If


                ' Cleared per reach, so only this reach's maxed-out loads are matched against its
                ' own point sources.
                lLoadsAtBMPMax.Clear()
            End If 'all targeted constituent in rchres upstream
        Next
        Return lIsFinished
    End Function

    ''' <summary>
    ''' check if an upstream reach has room for some addition of BMP
    ''' Note: this is for cases of full use of BMP in original spec-file reach. 
    ''' </summary>
    ''' <param name="aRchspec"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function UpstreamCanHaveMoreBMP(ByVal aRchspec As clsReach) As Boolean

        ' Walks the full upstream network and returns False at the first spec reach whose default
        ' member, called with -1, True and an empty string, returns True. Reaches without a spec
        ' entry, and an empty upstream set, leave the result True.
        Dim lRchNode As HspfOperation = aRchspec.RchresOperation
        Dim lUpstreamOpns As atcCollection = FindUpstreamOpns(lRchNode, True)
        Dim lFound As Boolean = True
        For Each lUpstreamOpn As HspfOperation In lUpstreamOpns
            Dim lRch As clsReach = attSpec.ListReachesWithSpecs.ItemByKey(lUpstreamOpn.Id)
            If Not lRch Is Nothing Then
                If lRch(-1, True, "") Then
                    lFound = False
                    Exit For
                End If
            End If
        Next
        Return lFound

    End Function

    ''' <summary>
    ''' Runs one BMP step: chooses the reaches to work on, adds and configures BMPs in them, then
    ''' saves the model under the next "_try" name. When no reach is ready, it shows the end-of-run
    ''' report and returns False without saving. Otherwise it returns True after GetNewUCIFilename
    ''' has advanced TrialCount.
    ''' </summary>
    Public Function SetupBMPs() As Boolean
        Edited = True 'for the sake of the project file saving the latest uci filename
        attNewSimulationDone = False

        ' GetTargetRchres returns the spec's reach objects, not the project's. They are mapped
        ' back to attListRchres by id further down.
        Dim lqueueOpn As atcCollection = GetTargetRchres
        If lqueueOpn.Count = 0 Then
            'the currently active run is complete
            Dim lResponse As String = "Final Status: " _
                                      & vbCrLf & "Maximum BMP is applied in all specified reaches." _
                                      & vbCrLf & "No available reaches for further BMP application." _
                                      & vbCrLf
            Dim lButtons(0) As String
            lButtons(0) = "OK"
            Logger.MsgCustomOwned(ReportEndofRun(lResponse), "Load Reduction Finished", Nothing, lButtons)
            Return False
        Else
            ' With MsgLevel 1, the queued reach ids are compared with the previous call's set. A
            ' log line such as "TrialRun_2|TargetRchres|10,20" is written only when the set
            ' differs.
            If attSpec.MsgLevel = 1 Then
                Dim lTargetRchTrial As New atcCollection
                For Each rchres As clsReach In lqueueOpn
                    If Not lTargetRchTrial.Keys.Contains(rchres.attId) Then
                        lTargetRchTrial.Add(rchres.attId, rchres.attId)
                    End If
                Next

                If TargetRchresPrev Is Nothing Then TargetRchresPrev = New atcCollection
                Dim lTargetsChanged As Boolean = False
                ' lTargetsChanged is set True when the queued reach set differs from the previous
                ' trial's. Only then is the list stored and logged, so unchanged queues are not
                ' repeated in the log.
                If TargetRchresPrev.Count = 0 OrElse TargetRchresPrev.Count <> lTargetRchTrial.Count Then
                    lTargetsChanged = True
                Else
                    ' Same count, but any id missing from the previous set also counts as a
                    ' change.
                    For Each lKey As Integer In lTargetRchTrial.Keys
                        If TargetRchresPrev.ItemByKey(lKey) Is Nothing Then
                            lTargetsChanged = True
                            Exit For
                        End If
                    Next
                End If

                If lTargetsChanged Then
                    TargetRchresPrev.Clear()
                    For Each rchres As clsReach In lqueueOpn
                        If Not TargetRchresPrev.Keys.Contains(rchres.attId) Then
                            TargetRchresPrev.Add(rchres.attId, rchres.attId)
                        End If
                    Next

                    Dim lrchreachList As String = ""
                    ' Iterating the collection yields its values, and here those are the same ids
                    ' that were stored as keys.
                    For Each lKey As Integer In TargetRchresPrev
                        lrchreachList &= lKey & ","
                    Next
                    Logger.Dbg("TrialRun_" & TrialCount & "|TargetRchres|" & lrchreachList.TrimEnd(","c))
                End If
            End If

            Logger.Status("Setting up BMPs in targeted RCHRES:")
            Dim rchresList As New atcCollection
            For Each lRchrespec As clsReach In lqueueOpn
                Dim lRchres As clsReach = attListRchres.ItemByKey(lRchrespec.attId)
                If Not lRchres Is Nothing Then
                    If Not rchresList.Keys.Contains(lRchres.attId) Then
                        ' A queued reach gets BMP work only when it can still take more nonpoint
                        ' or point-source BMP, or when its BMP is over-applied (unless the spec
                        ' ignores that check). Each reach id is added once.
                        If (lRchres.IsMoreNPSBMPPossible OrElse lRchres.IsMorePSBMPPossible()) _
                            OrElse (Not attSpec.IgnoreBMPOverApplyCheck AndAlso lRchres.IsBMPOverApplied(-1, "")) Then
                            rchresList.Add(lRchrespec.attId, lRchres)
                        End If
                    End If
                End If
            Next
            Dim BMPRchresCount As Integer = rchresList.Count
            Dim BMPRchresProgressCount As Integer = 0
            For Each rchres As clsReach In rchresList
                If attShowStatus Then Logger.Progress(BMPRchresProgressCount, BMPRchresCount)
                ' For each reach the three steps run in this order: a BMP is added, then the BMP
                ' area percentages are set (passing the reach id as both ids), and finally the
                ' removal values are set.
                rchres.AddBmp()
                rchres.SetAllBmpAreaPercent(Me, rchres.attId, rchres.attId)
                rchres.SetBmpRemoval()
                BMPRchresProgressCount += 1
            Next

            If attShowStatus Then Logger.Progress(BMPRchresProgressCount, BMPRchresCount) ' to assure it completes
            ' Name is switched to the next trial file before Save. For example, "basin_try1.uci"
            ' becomes "basin_try2.uci", and TrialCount goes from 1 to 2.
            Name = Me.GetNewUCIFilename(Name)
            Save()
            Return True
        End If
    End Function

    ''' <summary>
    ''' Builds the final summary text. For each constituent it counts the targeted reach loads and
    ''' how many of them ended neither unmet nor over-applied. These counts are laid out in three
    ''' 19-character columns under the headers. Only reaches present in the spec are counted.
    ''' </summary>
    Private Function ReportEndofRun(Optional ByVal aMsg As String = "") As String
        Dim lTextReport As New System.Text.StringBuilder
        Dim lUniqueRchs As New atcCollection
        Dim lUniqueCons As New atcCollection
        Dim lUniqueConsMax As New atcCollection
        Dim lUniqueConsMaxAchieved As New atcCollection

        'collect the information
        For Each lRchres As clsReach In attListRchres
            If attSpec.ListReachesWithSpecs.Keys.Contains(lRchres.attId) Then
                If Not lUniqueConsMaxAchieved.Keys.Contains(lRchres.attId) Then
                    lUniqueConsMaxAchieved.Add(lRchres.attId, lRchres.attId)
                End If
                For Each lread As clsLoadScenario In lRchres.attLoads

                    If lread.IsTargeted Then
                        If Not lUniqueRchs.Keys.Contains(lread.attReach.attId) Then

                            ' lUniqueRchs counts distinct reaches that have at least one targeted
                            ' load; its count goes into the first report line.
                            lUniqueRchs.Add(lread.attReach.attId)
                        End If


                        If Not lUniqueCons.Keys.Contains(lread.attConstituent) Then
                            lUniqueCons.Add(lread.attConstituent, 0)
                        End If
                        ' Option Strict Off lets the stored Object count be incremented in place.
                        ' Each targeted load adds one occurrence for its constituent.
                        lUniqueCons.ItemByKey(lread.attConstituent) += 1

                        If Not lUniqueConsMax.Keys.Contains(lread.attConstituent) Then
                            lUniqueConsMax.Add(lread.attConstituent, 0)
                        End If
                        If Not lread(-1) AndAlso Not lread.IsBMPOverApplied(-1) Then ' output of final run
                            lUniqueConsMax.ItemByKey(lread.attConstituent) += 1
                        End If

                    End If
                Next
            End If
        Next

        lTextReport.AppendLine("Load reduction is done for " & lUniqueCons.Count & " constituents in " & lUniqueRchs.Count & " rchres to achieve specified concentrations.")
        lTextReport.AppendLine("Total number of trial runs: " & TrialCount)
        lTextReport.AppendLine(aMsg)
        lTextReport.AppendLine("")

        Dim constiHeader As String = "Constituent        "
        Dim totalOccurrHeader As String = "TotalOccurrence    "
        Dim screeningLevelAchievedHeader As String = "ScreenLevelAchieved"
        Dim dash As String = "-------------------"
        lTextReport.AppendLine(constiHeader & totalOccurrHeader & screeningLevelAchievedHeader)
        lTextReport.AppendLine(dash & dash & dash)

        For Each lkeyitm As String In lUniqueCons.Keys

            Dim lOccurrences As Integer = lUniqueCons.ItemByKey(lkeyitm)
            Dim lAchieved As Integer = lUniqueConsMax.ItemByKey(lkeyitm)

            ' Each row is padded to the header widths, for example "FLOW" followed by 15 spaces
            ' and then the count, so the columns line up under the 19-character headers.
            lTextReport.Append(lkeyitm.PadRight(constiHeader.Length))
            lTextReport.Append(lOccurrences.ToString.PadRight(totalOccurrHeader.Length))
            lTextReport.Append(lAchieved.ToString.PadRight(screeningLevelAchievedHeader.Length))
            lTextReport.AppendLine()

        Next
        lTextReport.AppendLine(dash & dash & dash)

        lUniqueConsMaxAchieved.SortByValue()

        Return lTextReport.ToString
    End Function


    ''' <summary> 
    ''' Return a collection of rchres that should be run for reduction in the coming 
    ''' execution of model: reaches in violation without upstream reaches in violation
    ''' </summary>
    ''' <remarks>the structure of this function is ready to be hooked up with methods to select best BMP algorithm</remarks>
    Private Function GetTargetRchres0() As atcCollection
        ' Queues reaches in violation whose direct upstream reaches are not in violation. Only one
        ' level upstream is checked, since FindUpstreamOpns is called without recursion, and every
        ' upstream reach is expected in attListRchres.
        Dim NewQ As New atcCollection
        For Each rchres As clsReach In attListRchres
            If rchres.IsInViolation Then
                'find all unprocessed upstream bmp targetable reaches
                Dim lUpstreamViolation As Boolean = False

                Dim tmpOpns As atcCollection = FindUpstreamOpns(rchres.RchresOperation, False)

                For Each tmprch As HspfOperation In tmpOpns
                    Dim lrch2 As clsReach = attListRchres.ItemByKey(tmprch.Id)
                    If lrch2.IsInViolation Then
                        lUpstreamViolation = True
                        Exit For
                    End If
                Next

                If lUpstreamViolation = False Then
                    'no upstream violation, so use this one.
                    NewQ.Add(rchres.attId, rchres)
                Else
                    'if an upstream rchres is in violation, then 
                    'skip the current rchres.
                End If
            End If
        Next

        Return NewQ

    End Function

    ''' <summary>
    ''' Queues each targeted spec reach whose whole upstream network is finished but which is not
    ''' finished itself, so BMP work moves from headwaters downstream. For example, reach 30 fed by
    ''' reaches 10 and 20 is queued only after both 10 and 20 report finished.
    ''' </summary>
    Private Function GetTargetRchres() As atcCollection
        Dim lTargetRchresOpnColl As New atcCollection
        Dim lReachFinished As Boolean

        For Each lRchresSpec As clsReach In attSpec.ListReachesWithSpecs
            If Not lRchresSpec.IsTargeted Then Continue For

            'If all upstream reaches are finished, check whether this reach is ready for a bmp application
            If UpstreamFinished(lRchresSpec, True) = True Then
                lReachFinished = UpstreamFinished(lRchresSpec, False)

                If lReachFinished = False Then 'this reach is not finished, so use this one.
                    lTargetRchresOpnColl.Add(lRchresSpec)
                Else
                    'all targeted constituents of this reach are finished, skip it.
                End If

            Else
                'not all upstream reaches have finished
            End If
        Next

        Return lTargetRchresOpnColl
    End Function

    ''' <summary>
    ''' Get a list of bmp areas from _UCI file: source volume keys and their mass-link factors
    ''' </summary>
    ''' <param name="aBmpId">hspf operation id for BMPRAC</param>
    ''' <remarks>returns the landuse ids and the area factor managed by the BMP in the file</remarks>
    Private Function GetBmpAreas(ByVal aUCI As atcUCI.HspfUci, _
                                ByVal aBmpId As Integer) As atcCollection

        'collection of bmp landuse ids contained in a user-selected bmp
        'Returns area- fraction values

        Dim lBmpAreas As New atcCollection

        ' Looks up the BMPRAC operation with the given id and collects its type-3 inflows. Keys
        ' have the form "<volume>:<id>", such as "PERLND:101", and values are the mass-link
        ' factors. The first connection per key wins, and an id with no BMPRAC operation gives an
        ' empty collection.
        Dim lblk As atcUCI.HspfOpnBlk = aUCI.OpnBlks("BMPRAC")

        Dim lOper As HspfOperation = lblk.OperFromId(aBmpId)

        If Not lOper Is Nothing Then
            For Each lmconn As HspfConnection In aUCI.Connections
                If lmconn.Typ = 3 Then 'masslink--connection type
                    If Not lmconn.Target.Opn Is Nothing Then
                        ' Both id and operation name must match, since operations of different
                        ' types can share an id.
                        If lmconn.Target.Opn.Id = lOper.Id And lmconn.Target.Opn.Name = lOper.Name Then
                            Dim lkey As String = lmconn.Source.VolName & ":" & lmconn.Source.VolId
                            If Not lBmpAreas.Keys.Contains(lkey) Then
                                lBmpAreas.Add(lkey, lmconn.MFact)
                            End If
                        End If
                    End If
                End If
            Next
        End If
        Return lBmpAreas
    End Function

    ''' <summary>
    ''' Get a list of landuse areas(PLS, ILS) from _UCI file: source volume keys and their mass-link factors
    ''' </summary>
    ''' <param name="aRchId">hspf operation id for RCHRES</param>
    ''' <remarks>returns the landuse ids and the area factor draining into the reach</remarks>
    Private Function GetNonBmpAreas(ByVal aUCI As atcUCI.HspfUci, _
                        ByVal aRchId As Integer) As atcCollection

        Dim lNonBmpAreas As New atcCollection

        ' Same lookup as GetBmpAreas, but aimed at the RCHRES operation and limited to PERLND and
        ' IMPLND sources. Upstream reaches and BMPRAC inflows are therefore left out of this
        ' collection.
        Dim lblk As atcUCI.HspfOpnBlk = aUCI.OpnBlks("RCHRES")

        Dim lOper As HspfOperation = lblk.OperFromId(aRchId)

        If Not lOper Is Nothing Then
            For Each lmconn As HspfConnection In aUCI.Connections
                If lmconn.Typ = 3 Then
                    If Not lmconn.Target.Opn Is Nothing Then
                        If lmconn.Target.Opn.Id = lOper.Id And lmconn.Target.Opn.Name = lOper.Name Then
                            If lmconn.Source.VolName = "PERLND" Or lmconn.Source.VolName = "IMPLND" Then
                                Dim lkey As String = lmconn.Source.VolName & ":" & lmconn.Source.VolId
                                If Not lNonBmpAreas.Keys.Contains(lkey) Then
                                    lNonBmpAreas.Add(lkey, lmconn.MFact)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If
        Return lNonBmpAreas
    End Function

    ''' <summary>
    ''' Runs a UCI with the model executable in ProgramDir and records whether the run succeeded.
    ''' ProgramDir is joined to the executable name by plain concatenation, so it must end with a
    ''' path separator.
    ''' </summary>
    Public Sub Run(ByVal aNewUcifilename As String, ByVal aNewFolder As String, Optional ByVal aShowProgress As Boolean = False)
        'Run the specified uci using WinHspfLt.exe
        Dim lPathStandAlone As String = ProgramDir & "WinHspfLt.exe"
        Dim lReturnCode As Integer = 0

        Dim lRunMode As String = " -1 -1 " 'special mode with rain flags both set to -1. this makes it so that the project wdm file is not opened making it faster
        If aShowProgress Then lRunMode = " " 'don't use rain flags

        ' The current directory and the child's working directory are both set to aNewFolder, so
        ' relative file names inside the UCI resolve there.
        ChDriveDir(aNewFolder)

        Dim lArguments As String = lRunMode & aNewUcifilename & " /nosendfeedback "
        Logger.Dbg("Start " & lPathStandAlone & " with Arguments '" & lArguments & "'")

        Dim lProcess As New Process
        With lProcess.StartInfo
            .FileName = lPathStandAlone
            .WorkingDirectory = aNewFolder
            .Arguments = lArguments
            .CreateNoWindow = True
            .UseShellExecute = False
        End With
        lProcess.Start()
        ' Polls every 50 ms while pumping Windows messages, so the interface keeps responding
        ' during the model run instead of blocking until the process exits.
        Do Until lProcess.HasExited
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(50)
        Loop
        lReturnCode = lProcess.ExitCode

        Logger.Dbg("Model exit code " & lReturnCode)
        ' The echo file is copied to a trial-specific name before it is checked, so each trial
        ' keeps its own copy of the model messages.
        CopyEchFile()
        attNewSimulationDone = True
        ' Success needs both exit code 0 and no terminating message in the echo file.
        If lReturnCode <> 0 OrElse ProblemInEch() Then
            Logger.Dbg("****************** Problem *********************")
            attNewSimulationDone = False
        End If
    End Sub

    Private Function ProblemInEch() As Boolean
        ' Reports a problem when the UCI names no MESSU file, when the echo file cannot be opened
        ' or read, or when "The RUN has been terminated." appears near its end. Each record is
        ' read as its first 67 characters.
        Dim lUciFolder As String = IO.Path.GetDirectoryName(Name)
        Dim lEchoFilename As String = ""                'file name of the echo file
        With FilesBlock
            For lFileIndex As Integer = 0 To .Count - 1
                If .Value(lFileIndex).Typ = "MESSU" Then
                    lEchoFilename = .Value(lFileIndex).Name.Trim
                    Exit For
                End If
            Next
        End With
        If Not String.IsNullOrEmpty(lEchoFilename) Then
            lEchoFilename = IO.Path.Combine(lUciFolder, lEchoFilename)
        Else
            'Error
            Return True
        End If

        Dim lMessageTable As atcTableFixed = Nothing
        Dim lProblem As Boolean = False
        Try
            lMessageTable = New atcTableFixed
            With lMessageTable
                .NumFields = 1
                .FieldLength(1) = 67
                .FieldStart(1) = 1
                If .OpenFile(lEchoFilename) Then


                    Dim lMsgCount As Integer = .NumRecords
                    ' Scans backwards from the last record down to NumRecords - 20, which covers
                    ' 21 records. For example, with 500 records it checks records 500 down to 480.
                    For lRecNum As Integer = lMsgCount To .NumRecords - 20 Step -1
                        .CurrentRecord = lRecNum
                        If .Value(1).Contains("The RUN has been terminated.") Then
                            lProblem = True
                            Exit For
                        End If
                    Next
                Else
                    lProblem = True
                End If
            End With
        Catch ex As Exception
            lProblem = True
        Finally
            If lMessageTable IsNot Nothing Then
                lMessageTable.Clear()
                lMessageTable = Nothing
            End If
        End Try

        Return lProblem

    End Function

    ''' <summary>
    ''' Derives the next trial file name and advances TrialCount. Example: TrialCount 3 and
    ''' "basin_try3.uci" give base "basin_try3", which minus "_try3" is "basin", so the result is
    ''' "basin_try4.uci". A first call with TrialCount 0 on "basin.uci" finds no "_try0" and returns
    ''' "basin_try1.uci". An existing file of that name is deleted first.
    ''' </summary>
    Public Function GetNewUCIFilename(ByVal aUCIName As String) As String
        Dim baseName As String = FilenameNoExt(aUCIName)
        Dim newCount As Integer = TrialCount + 1
        Dim TrialCountstring As String = "_try" & TrialCount
        Dim baseNameMinusNumber As String = baseName.Replace(TrialCountstring, "")
        Dim retUCI As String = baseNameMinusNumber & "_try" & newCount & ".uci"
        If IO.File.Exists(retUCI) Then
            TryDelete(retUCI)
        End If
        TrialCount = newCount
        Return retUCI
    End Function

    ''' <summary>
    ''' Copies the MESSU echo file (one whose name contains ".ech") to a name carrying the trial
    ''' number parsed from the current UCI name. When that number does not parse, TrialCount is used
    ''' instead. Returns the result of TryCopy for the first matching entry, or False when there is
    ''' none.
    ''' </summary>
    Private Function CopyEchFile() As Boolean
        'copy the .ech file to a trial-specific name in the same directory
        Dim lFileCount As Integer = filesBlock.Count
        Dim lCurFile As HspfFile

        For lFileIndex As Integer = 0 To lFileCount - 1
            lCurFile = filesBlock.Value(lFileIndex)
            With lCurFile
                If .Typ = "MESSU" AndAlso lCurFile.Name.Trim.ToLower.Contains(".ech") Then
                    Dim lUciFolder As String = IO.Path.GetDirectoryName(Name)
                    Dim lEchFile As String = lCurFile.Name.Trim
                    Dim tryIndex As Integer = Name.IndexOf("_try")
                    Dim tryEndIndex As Integer = Name.LastIndexOf(".")
                    Dim tryFileNum As Integer = TrialCount
                    ' For "basin_try4.uci", "_try" starts at index 5 and the last dot is at 10, so
                    ' the substring starts at 9 with length 1 and yields 4. The echo file
                    ' "basin.ech" is then copied to "basin_try4.ech" in the UCI folder.
                    Integer.TryParse(Name.Substring(tryIndex + 4, tryEndIndex - tryIndex - 4), tryFileNum)
                    Dim tryEchFile As String = FilenameNoExt(lEchFile) & "_try" & tryFileNum & ".ech"
                    Dim echFilename As String = IO.Path.Combine(lUciFolder, lEchFile)
                    Dim newechFilename As String = IO.Path.Combine(lUciFolder, tryEchFile)
                    Return TryCopy(echFilename, newechFilename)
                End If
            End With
        Next

        Return False

    End Function

    ''' <summary>
    ''' Parses a reach range token from the spec: "*" means all reaches, "7" means reach 7, and
    ''' "5-10" or "10-5" means every UCI reach with id 5 through 10. aForAllRchres reports whether
    ''' the list covers every reach, and in that case the list is returned empty.
    ''' </summary>
    Public Function GetListOfRchres(ByVal aSpec As String, ByRef aForAllRchres As Boolean) As atcCollection
        'provide rchres ids collection as a subrange if inBuiltID and OpnBlks("RCHRES").Ids are not equal
        Dim lRchresSpec() As String 'array containing rchres.loadscenario spec line read ins
        lRchresSpec = aSpec.Split("-"c)

        Dim lRchresList As New atcCollection
        aForAllRchres = True
        Dim lRchres As HspfOperation
        If lRchresSpec.Length = 0 Then
            aForAllRchres = False 'no tag exists in global specifications..... nothing to do
        ElseIf lRchresSpec.Length = 1 Then
            Dim lSingleNum As Integer = 0
            If Integer.TryParse(lRchresSpec(0), lSingleNum) Then
                lRchresList.Add(lSingleNum)
            End If

            If lRchresSpec(0).Trim <> "*" Then
                aForAllRchres = False
            End If
        ElseIf lRchresSpec.Length = 2 Then
            Dim lStart As Integer
            Dim lEnd As Integer
            If Integer.TryParse(lRchresSpec(0), lStart) AndAlso Integer.TryParse(lRchresSpec(1), lEnd) Then
                ' Equal ends, as in "7-7", give that single id even when no such reach exists in
                ' the UCI.
                If lStart = lEnd Then
                    lRchresList.Add(lStart)
                    aForAllRchres = False
                Else
                    If lEnd < lStart Then
                        Dim lTmp As Integer = lStart
                        lStart = lEnd
                        lEnd = lTmp
                    End If

                    'add specified reach ids
                    For Each lRchres In OpnBlks("RCHRES").Ids
                        If lRchres.Id >= lStart AndAlso lRchres.Id <= lEnd Then
                            If Not lRchresList.Contains(lRchres.Id) Then
                                lRchresList.Add(lRchres.Id)
                            End If
                        End If
                    Next

                    'check if for all reaches
                    For Each lRchres In OpnBlks("RCHRES").Ids
                        ' If any UCI reach lies outside the range, the list is a subset. For
                        ' example, reaches 5, 10 and 20 with "5-10" give 5 and 10, and
                        ' aForAllRchres becomes False.
                        If Not lRchresList.Contains(lRchres.Id) Then
                            aForAllRchres = False 'no for all reaches
                            Exit For
                        End If
                    Next
                End If
            Else
                aForAllRchres = False
            End If
        Else
            aForAllRchres = False
        End If

        If aForAllRchres Then lRchresList.Clear()

        Return lRchresList
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''' 
    'For Spec file preparation using the input graph interface and all available rchres
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Function SummarizeConstituents(Optional ByVal aSpec As atcCollection = Nothing) As String
        'update targeted Reaches Constituents Average Streamflow in a string to be written in a spec file 
        'design is based on model active reaches, rather than output directory

        Dim lTextReport As New System.Text.StringBuilder
        ' Writes the REMOVAL block of a spec file. Each reach gets one FLOW row with its
        ' flow-weighted mean flow, minimum and maximum. Every other WDM output of the reach gets a
        ' row with its flow-weighted concentration, tolerance, BMPRAC maximum and log flag.
        lTextReport.AppendLine("REMOVAL")
        lTextReport.AppendLine("log transform true (1); not true (0) ***")
        lTextReport.AppendLine("Rchres" & vbTab & "Constituent" & vbTab & "SrnLevel" & vbTab & "Tolerance" & vbTab & "BMPRAC_max" & vbTab & "Log" & vbTab & "MinFlow" & vbTab & "MaxFlow" & vbTab & "FlowRangeType ***")

        'specific constituents of interest
        Dim lReachesIds As atcCollection = GetSpecFileReachesList()

        ' The data manager is emptied so each WDM is opened again for this summary; sources
        ' registered earlier by other methods are dropped.
        atcDataManager.Clear() ' empty datasource

        ' Without aSpec, both values stay -99.0 and are written into the rows as they are.
        Dim lToleranceFraction As Double = -99.0
        Dim lMaxBMPRAC As Double = -99.0

        'SPEC CON INFO:Get tolerance value % to be incorporated in the SPECs
        If Not aSpec Is Nothing Then
            ' Tolerance is entered as a percent: 10 becomes 0.1, and anything outside 0 to 100
            ' falls back to 0.1. Text that does not parse leaves -99, so each written tolerance is
            ' then the concentration times -99.
            If Double.TryParse(aSpec.ItemByKey("Tolerance% (0-100%)").ToString(), lToleranceFraction) Then
                If lToleranceFraction < 0 Or lToleranceFraction > 100 Then
                    lToleranceFraction = 0.1
                Else
                    lToleranceFraction /= 100
                End If
            Else
                lToleranceFraction = -99.0
            End If

            ' The BMPRAC maximum is kept within (0, 1]: 0 or less becomes 0.9, above 1 becomes
            ' 1.0, and unparsable text gives -99.
            If Double.TryParse(aSpec.ItemByKey("Maximum BMPRAC (>0 and <=1)").ToString(), lMaxBMPRAC) Then
                If lMaxBMPRAC <= 0 Then
                    lMaxBMPRAC = 0.9
                ElseIf lMaxBMPRAC > 1 Then
                    lMaxBMPRAC = 1.0
                End If
            Else
                lMaxBMPRAC = -99.0
            End If

        End If

        For Each lrch As Integer In lReachesIds
            Dim lReach As clsReach = attListRchres.ItemByKey(lrch)

            ' Each reach id must exist in attListRchres. Its operation is then fetched again from
            ' the RCHRES block through the position of that operation.
            Dim lReachIndex As Integer = OpnBlks("RCHRES").Ids.IndexOf(lReach.RchresOperation)
            Dim lOper As HspfOperation = OpnBlks("RCHRES").Ids.Item(lReachIndex)
            If Not lOper Is Nothing Then
                Dim lTargetWDMId As Integer
                For Each lConnection As HspfConnection In lOper.Targets
                    With lConnection
                        If .Target.VolName.StartsWith("WDM") = True Then
                            Dim lColName As String = .Target.Member.ToUpper
                            If lColName = "FLOW" Then
                                ' The other members of this reach are weighted by the flow dataset
                                ' recorded here, so the FLOW connection has to come earlier in
                                ' lOper.Targets than they do.
                                lTargetWDMId = .Target.VolId

                                Dim lWdmFile As String = GetDataSourceFullFilename(.Target.VolName)
                                Dim lWdmDataSource As atcWDM.atcDataSourceWDM = Nothing
                                If IO.File.Exists(lWdmFile) Then
                                    lWdmDataSource = atcDataManager.DataSourceBySpecification(lWdmFile)
                                    If lWdmDataSource Is Nothing Then
                                        lWdmDataSource = New atcWDM.atcDataSourceWDM
                                        If lWdmDataSource.Open(lWdmFile) Then
                                            atcDataManager.DataSources.Add(lWdmDataSource)
                                        Else
                                            lWdmDataSource = Nothing
                                        End If
                                    End If
                                End If

                                If Not lWdmDataSource Is Nothing Then
                                    Dim lTser As atcTimeseries = lWdmDataSource.DataSets.FindData("ID", lTargetWDMId)(0)

                                    If Not lTser Is Nothing Then
                                        'calculate statistics flow-weighted average
                                        Dim lTmpTser As atcTimeseries = lTser.Clone()
                                        Dim lAttributes As New atcDataAttributes
                                        lAttributes.Add("Log", False)
                                        ' Weighting the flow by itself gives the flow-weighted
                                        ' mean flow, which is written as the FLOW screening level.
                                        Dim lFlowWeightedConc As Double = clsUtil.FlowWeightedConc(lTmpTser, lTser, lAttributes)
                                        Dim lMinFlow As Double = lTser.Attributes.GetValue("Min")
                                        Dim lMaxFlow As Double = lTser.Attributes.GetValue("Max")
                                        If lFlowWeightedConc >= 0 Then
                                            Dim lTolerance_Value As Double = lFlowWeightedConc * lToleranceFraction
                                            Dim lToleranceValueStr As String = DoubleToString(lTolerance_Value, 10, "0.000", , "#", 5)
                                            lTextReport.AppendLine(lOper.Id & vbTab & _
                                                                   lColName & vbTab & _
                                                                   DoubleToString(lFlowWeightedConc, 10, "0.0000", , "#", 5) & vbTab & _
                                                                   lToleranceValueStr & vbTab & _
                                                                   lMaxBMPRAC & vbTab & _
                                                                   "0" & vbTab & _
                                                                   DoubleToString(lMinFlow, 10, "0.0000", , "#", 5) & vbTab & _
                                                                   DoubleToString(lMaxFlow, 10, "0.0000", , "#", 5) & vbTab & _
                                                                   "flowvalue")
                                        Else
                                            Logger.Dbg("Warning: Reach " & _
                                                       lOper.Id & " " & _
                                                       lColName & "=" & lFlowWeightedConc)
                                        End If
                                        lAttributes.Clear()
                                        lAttributes = Nothing
                                    End If
                                End If

                            Else
                                Dim lConstituentMaxBMPRAC As Double = lMaxBMPRAC
                                ' A BACT output is kept only when its source member is DQAL. For
                                ' members starting with "sed", the BMPRAC maximum for the row is
                                ' capped at 0.999.
                                If lConnection.Target.Member = "BACT" AndAlso Not lConnection.Source.Member = "DQAL" Then Continue For 'excludes BACT-REF
                                If lConnection.Target.Member.ToLower.StartsWith("sed") Then lConstituentMaxBMPRAC = 0.999

                                Dim lTargetLoadLabel As String = lOper.Id & ":" & lConnection.Target.Member
                                Dim lTargetConcId As Integer = lConnection.Target.VolId
                                Dim lTargetDataSourceFileName As String = GetDataSourceFullFilename(lConnection.Target.VolName)
                                Dim lTargetDataSource As atcWDM.atcDataSourceWDM = Nothing
                                If IO.File.Exists(lTargetDataSourceFileName) Then
                                    lTargetDataSource = atcDataManager.DataSourceBySpecification(lTargetDataSourceFileName)
                                    If lTargetDataSource Is Nothing Then
                                        lTargetDataSource = New atcWDM.atcDataSourceWDM
                                        If lTargetDataSource.Open(lTargetDataSourceFileName) Then
                                            atcDataManager.DataSources.Add(lTargetDataSource)
                                        Else
                                            lTargetDataSource = Nothing
                                        End If
                                    End If
                                End If

                                If Not lTargetDataSource Is Nothing Then
                                    Dim lsingleTserFlow As atcTimeseries = lTargetDataSource.DataSets.FindData("ID", lTargetWDMId)(0)
                                    Dim lsingleTser As atcTimeseries = lTargetDataSource.DataSets.FindData("ID", lTargetConcId)(0)
                                    If Not lsingleTserFlow Is Nothing AndAlso Not lsingleTser Is Nothing Then

                                        Dim lConc As Double
                                        Dim lLogTrans As Integer = 0
                                        Dim lAttributes As New atcDataAttributes
                                        ' Bacteria are averaged on a log basis, rounded to one
                                        ' significant digit when the spec asks for rounding, and
                                        ' written with Log 1 in the row.
                                        If lColName = "BACT" Then
                                            lAttributes.Add("Log", True)
                                            If Not attSpec Is Nothing AndAlso attSpec.Rounding Then
                                                lAttributes.Add("SigDigit", 1)
                                            End If
                                            lConc = clsUtil.FlowWeightedConc(lsingleTser, lsingleTserFlow, lAttributes)
                                            lLogTrans = 1
                                        Else
                                            lAttributes.Add("Log", False)
                                            lConc = clsUtil.FlowWeightedConc(lsingleTser, lsingleTserFlow, lAttributes)
                                        End If
                                        ' After the statistic is taken, both series are marked as
                                        ' needing a fresh read and the local references are
                                        ' dropped before the next connection.
                                        lsingleTserFlow.ValuesNeedToBeRead = True
                                        lsingleTser.ValuesNeedToBeRead = True
                                        lsingleTserFlow = Nothing
                                        lsingleTser = Nothing
                                        ' A negative result is only logged, so that constituent
                                        ' gets no row in the block.
                                        If lConc >= 0 Then
                                            Dim lTolerance_Value As Double = lConc * lToleranceFraction
                                            Dim lToleranceValueStr As String = DoubleToString(lTolerance_Value, 10, "0.000", , "#", 5)
                                            lTextReport.AppendLine(lOper.Id & vbTab & _
                                                                   lColName & vbTab & _
                                                                   DoubleToString(lConc, 10, "0.0000", , "#", 5) & vbTab & _
                                                                   lToleranceValueStr & vbTab & _
                                                                   lConstituentMaxBMPRAC & vbTab & _
                                                                   lLogTrans)

                                        Else
                                            Logger.Dbg("Warning: Reach " & _
                                                     lOper.Id & " " & _
                                                     lColName & "=" & lConc)

                                        End If
                                        lAttributes.Clear()
                                        lAttributes = Nothing
                                    End If
                                End If
                            End If
                        End If
                    End With
                Next
            End If
        Next

        lTextReport.AppendLine("END REMOVAL")
        Return lTextReport.ToString
    End Function

    ''' <summary>
    ''' Calculate flow percentile values for all reaches in the current uci file
    ''' </summary>
    ''' <param name="aFlowPercentiles">flow percentile rank values (0-100)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SummarizeFlow(Optional ByVal aFlowPercentiles() As Integer = Nothing) As String
        Dim FlowPercentiles() As Integer = {0, 5, 10, 15, 20, 25, 30, 35, 40, 45, 50, 55, 60, 65, 70, 75, 80, 85, 90, 95, 96, 97, 98, 99, 100}
        ' An empty array or Nothing falls back to the default percentile list above.
        If Not aFlowPercentiles Is Nothing AndAlso aFlowPercentiles.Count > 0 Then FlowPercentiles = aFlowPercentiles

        Dim lText As String = "Streamflow percentile listing in Rchres" & vbCrLf

        'Header
        lText &= "Reach" & vbTab
        For Each lPercentile As Integer In FlowPercentiles
            lText &= lPercentile & "%" & vbTab
        Next
        Dim lSBuilder As New System.Text.StringBuilder
        lSBuilder.AppendLine(lText)

        'specific constituents of interest
        Dim lReachesIds As atcCollection = GetSpecFileReachesList()

        atcDataManager.Clear() 'empty datasource

        Dim lText2 As String = ""
        Dim lCount As Integer = lReachesIds.Count
        Dim lIndex As Integer = 1
        If attShowStatus Then Logger.Status("Summarizing streamflow in reaches")
        For Each lrch As Integer In lReachesIds
            Dim lReach As clsReach = attListRchres.ItemByKey(lrch)

            Dim lReachIndex As Integer = OpnBlks("RCHRES").Ids.IndexOf(lReach.RchresOperation)
            Dim lOper As HspfOperation = OpnBlks("RCHRES").Ids.Item(lReachIndex)
            If Not lOper Is Nothing Then
                Dim lTargetWDMId As Integer
                For Each lConnection As HspfConnection In lOper.Targets
                    With lConnection
                        If .Target.VolName.StartsWith("WDM") = True Then
                            Dim lColName As String = .Target.Member.ToUpper
                            If lColName = "FLOW" Then
                                lTargetWDMId = .Target.VolId

                                Dim lWdmFile As String = GetDataSourceFullFilename(.Target.VolName)
                                Dim lWdmDataSource As atcWDM.atcDataSourceWDM = Nothing
                                If IO.File.Exists(lWdmFile) Then
                                    lWdmDataSource = atcDataManager.DataSourceBySpecification(lWdmFile)
                                    If lWdmDataSource Is Nothing Then
                                        lWdmDataSource = New atcWDM.atcDataSourceWDM
                                        If lWdmDataSource.Open(lWdmFile) Then
                                            atcDataManager.DataSources.Add(lWdmDataSource)
                                        Else
                                            lWdmDataSource = Nothing
                                        End If
                                    End If
                                End If

                                If Not lWdmDataSource Is Nothing Then
                                    Dim lTser As atcTimeseries = lWdmDataSource.DataSets.FindData("ID", lTargetWDMId)(0)

                                    ' Each reach row starts with its id, followed by one
                                    ' tab-separated value per percentile in the header's order.
                                    lText2 = lOper.Id.ToString & vbTab

                                    Dim lThisPercentile As Double = 0.0
                                    For Each lPercentile As Integer In FlowPercentiles
                                        With lTser.Attributes
                                            ' Percentile attributes are named "%" plus the value
                                            ' padded to two digits: 5 gives "%05" and 100 gives
                                            ' "%100". A missing attribute yields -99, and each
                                            ' value is rounded to 4 decimals.
                                            lThisPercentile = .GetValue("%" & lPercentile.ToString.PadLeft(2, "0"c), -99)
                                            lThisPercentile = Math.Round(lThisPercentile, 4)
                                            lText2 &= lThisPercentile.ToString & vbTab
                                        End With
                                    Next
                                    lSBuilder.AppendLine(lText2)
                                End If
                            End If
                        End If
                    End With
                Next
            End If

            If attShowStatus Then Logger.Progress(lIndex, lCount)
            lIndex += 1

        Next
        If attShowStatus Then Logger.Status("Hide")
        Return lSBuilder.ToString
    End Function

    ''' <summary>
    ''' Validates each load's flow range against the reach's FLOW series and returns False if any
    ''' check fails, logging the reach, constituent and status. Unlike the summaries, it does not
    ''' clear atcDataManager, so WDMs already opened are reused. Reaches missing from attListRchres
    ''' are skipped.
    ''' </summary>
    Public Function CheckFlowRanges() As Boolean
        Dim lRangeValid As Boolean = True

        'specific constituents of interest
        Dim lReachesIds As atcCollection = GetSpecFileReachesList()

        Dim lCount As Integer = lReachesIds.Count
        Dim lIndex As Integer = 1
        If attShowStatus Then Logger.Status("Checking flow range specification against streamflow in reaches")
        For Each lrchId As Integer In lReachesIds
            Dim lReach As clsReach = attListRchres.ItemByKey(lrchId)
            If lReach Is Nothing Then Continue For

            Dim lReachIndex As Integer = OpnBlks("RCHRES").Ids.IndexOf(lReach.RchresOperation)
            Dim lOperation As HspfOperation = OpnBlks("RCHRES").Ids.Item(lReachIndex)
            If Not lOperation Is Nothing Then
                Dim lTargetWDMId As Integer
                For Each lConnection As HspfConnection In lOperation.Targets
                    With lConnection
                        If .Target.VolName.StartsWith("WDM") = True Then
                            Dim lColName As String = .Target.Member.ToUpper
                            If lColName <> "FLOW" Then Continue For
                            lTargetWDMId = .Target.VolId

                            Dim lWdmFile As String = GetDataSourceFullFilename(.Target.VolName)
                            Dim lWdmDataSource As atcWDM.atcDataSourceWDM = Nothing
                            If IO.File.Exists(lWdmFile) Then
                                lWdmDataSource = atcDataManager.DataSourceBySpecification(lWdmFile)
                                If lWdmDataSource Is Nothing Then
                                    lWdmDataSource = New atcWDM.atcDataSourceWDM
                                    If lWdmDataSource.Open(lWdmFile) Then
                                        atcDataManager.DataSources.Add(lWdmDataSource)
                                    Else
                                        lWdmDataSource = Nothing
                                    End If
                                End If
                            End If

                            If Not lWdmDataSource Is Nothing Then
                                Dim lTser As atcTimeseries = lWdmDataSource.DataSets.FindData("ID", lTargetWDMId)(0)

                                For Each lLoadScenario As clsLoadScenario In lReach.attLoads
                                    If Not lLoadScenario.attFlowRange Is Nothing Then
                                        'Do validation test
                                        If Not lLoadScenario.attFlowRange.Validated(lTser) Then
                                            lRangeValid = False
                                            Logger.Dbg("Flow Range Problem: Reach " & lrchId & " Constituent: " & lLoadScenario.attConstituent & ", " & lLoadScenario.attFlowRange.Status)
                                        End If
                                    End If
                                Next

                            End If
                            Exit For 'there is only one flow
                        End If
                    End With
                Next
            End If

            If attShowStatus Then Logger.Progress(lIndex, lCount)
            lIndex += 1

        Next
        If attShowStatus Then Logger.Status("Hide")
        Return lRangeValid
    End Function

    ''' <summary>
    ''' Writes the AREA block. For each reach it lists the PERLND and IMPLND ids linked to it by
    ''' mass links, either directly or through the BMPRAC that shares its id. %bmp_area is written
    ''' as a fixed 100, and the area comes from AreaOfLanduseInReach.
    ''' </summary>
    Public Function SummarizeLanduse() As String
        'list the landuses (PERLND and IMPLND) draining into the selected reaches (directly or through a BMPRAC)

        Dim lTextReport As New System.Text.StringBuilder
        lTextReport.AppendLine("AREA")
        lTextReport.AppendLine("Rchres" & vbTab & "p/i" & vbTab & "landuse_id" & vbTab & "%bmp_area***" & vbTab & "totalArea")
        Dim lRow As String

        'specific constituents of interest
        Dim lListRchresIds As atcCollection = GetSpecFileReachesList()
        ' With no reach ids, the block is left out entirely, header included, and an empty string
        ' is returned.
        If lListRchresIds.Count = 0 Then
            Logger.Dbg("No rchres available.")
            Return ""
        End If

        Dim lPerlndIds As New atcCollection
        Dim lImplndIds As New atcCollection

        For Each lOperID As Integer In lListRchresIds
            Logger.Status("Getting landuse areas for rchres: " & lOperID)
            Dim lBmpracId As Integer = lOperID
            For lMLIndex As Integer = 0 To Connections.Count - 1
                With Connections(lMLIndex)
                    'collect pervious landuse ids
                    If .Typ = 3 Then
                        ' VB's And binds tighter than Or, so this reads as (RCHRES id match or
                        ' BMPRAC id match), and then a PERLND source.
                        If (.Target.Opn.Id = lOperID And .Target.Opn.Name = "RCHRES" Or .Target.Opn.Id = lBmpracId And .Target.Opn.Name = "BMPRAC") _
                           And .Source.Opn.Name = "PERLND" Then
                            If Not lPerlndIds.Contains(.Source.Opn.Id) Then
                                lPerlndIds.Add(.Source.Opn.Id)
                            End If
                        End If
                    End If
                End With
            Next

            For lMLIndex As Integer = 0 To Connections.Count - 1
                With Connections(lMLIndex)
                    'collect impervious landuse ids
                    If .Typ = 3 Then
                        If (.Target.Opn.Id = lOperID And .Target.Opn.Name = "RCHRES" Or .Target.Opn.Id = lBmpracId And .Target.Opn.Name = "BMPRAC") _
                           And .Source.Opn.Name = "IMPLND" Then
                            If Not lImplndIds.Contains(.Source.Opn.Id) Then
                                lImplndIds.Add(.Source.Opn.Id)
                            End If
                        End If
                    End If
                End With
            Next

            Dim lLanduseKey As String = ""
            Dim lArea As Double = 0.0

            ' Keys passed to AreaOfLanduseInReach join the type letter and the id, for example
            ' "P101". The reach must be present in attListRchres.
            For Each lLanduseId As Integer In lPerlndIds
                lLanduseKey = "P" & lLanduseId.ToString()
                Dim lClRchresSpecs As clsReach = attListRchres.ItemByKey(lOperID)
                lArea = lClRchresSpecs.AreaOfLanduseInReach(lLanduseKey)
                lClRchresSpecs = Nothing

                lRow = lOperID & vbTab & "p" & vbTab & lLanduseId & vbTab & "100" & vbTab & lArea 'area in acres
                lTextReport.AppendLine(lRow)

            Next

            For Each lLanduseId As Integer In lImplndIds
                lLanduseKey = "I" & lLanduseId.ToString()
                Dim lClRchresSpecs As clsReach = attListRchres.ItemByKey(lOperID)
                lArea = lClRchresSpecs.AreaOfLanduseInReach(lLanduseKey)
                lClRchresSpecs = Nothing
                lRow = lOperID & vbTab & "i" & vbTab & lLanduseId & vbTab & "100" & vbTab & lArea 'area in acres
                lTextReport.AppendLine(lRow)
            Next

            ' The id lists are cleared per reach, so each reach lists only its own landuses.
            lPerlndIds.Clear()
            lImplndIds.Clear()

        Next

        lTextReport.AppendLine("END AREA")

        Return lTextReport.ToString
    End Function

    'list the point sources of the uci: source, dataset id, target rchres and constituent
    Private Function SummarizePointSources() As String
        ' Writes the POINTSOURCE block: one row per UCI point source with its source volume,
        ' dataset id, associated operation id and "<source member>/<target member>:<sub1>:<sub2>".
        Dim lTextReport As New System.Text.StringBuilder

        lTextReport.AppendLine("POINTSOURCE")
        lTextReport.AppendLine("Src" & vbTab & "PtSrcDatasetID" & vbTab & "TargetRchres" & vbTab & "Constituent ***")
        For Each lPS As HspfPointSource In PointSources
            With lPS
                lTextReport.Append(.Source.VolName & vbTab)
                lTextReport.Append(.Source.VolId & vbTab)
                lTextReport.Append(.AssocOperationId & vbTab)
                lTextReport.AppendLine(.Source.Member & "/" & .Target.Member & ":" & .Target.MemSub1 & ":" & .Target.MemSub2)
            End With
        Next
        lTextReport.AppendLine("END POINTSOURCE")

        Return lTextReport.ToString
    End Function

    ''' <summary>
    ''' Maps a point-source label to the in-stream constituent name it feeds. The label is aConsName
    ''' when aLoad is Nothing, otherwise attConstituent. When attConstituent has no colon,
    ''' attPointSourceDataLabel is used instead. The first part picks the HSPF inflow member, and
    ''' the numeric parts give its subscripts.
    ''' </summary>
    Public Function FindMatchingTargetConstituent(ByVal aLoad As clsLoadScenario, Optional ByVal aConsName As String = "") As String
        'return target constituent based on masslink target member and subscripts
        'this is used for matching point source (PS) constituent to
        'the in-stream constituent it targets

        Dim loadArray() As String = Nothing
        Dim targetLoad As String = ""
        Dim hspfConstituent As String = ""

        If aLoad Is Nothing Then
            targetLoad = aConsName.Trim
        Else
            targetLoad = aLoad.attConstituent
        End If

        If String.IsNullOrEmpty(targetLoad) Then Return "" '########## EXIT POINT
        If targetLoad.Contains(":") Then
            loadArray = targetLoad.Split(New Char() {":"c})
        ElseIf Not aLoad Is Nothing Then
            loadArray = aLoad.attPointSourceDataLabel.Split(New Char() {":"c})
        Else
            ' A name without colons and without a load is returned unchanged.
            hspfConstituent = targetLoad
        End If


        ' Examples: "IVOL:0:0" gives "FLOW", "NUIF1:1" gives "NO3N", "OXIF:2" gives "CBOD", and
        ' "ISQAL:1:2" gives "PB" followed by "S1", so "PBS1". A member not listed below gives an
        ' empty string.
        If String.IsNullOrEmpty(hspfConstituent) Then
            Dim targetArrayLoad As String = loadArray(0)
            Dim targetArrayMsub1 As Integer = 0
            Dim targetArrayMsub2 As Integer = 0

            If loadArray.Length > 1 Then
                Integer.TryParse(loadArray(1), targetArrayMsub1)
            End If
            ' Missing or non-numeric subscripts count as 0.
            If loadArray.Length > 2 Then Integer.TryParse(loadArray(2), targetArrayMsub2)
            'get hspfConstituent from targetId1 and targetId2
            Select Case targetArrayLoad

                Case "IDQAL"
                    If targetArrayMsub1 = 1 Then
                        hspfConstituent = "BACT"
                    ElseIf targetArrayMsub1 = 2 Then
                        hspfConstituent = "PBD"
                    ElseIf targetArrayMsub1 = 3 Then
                        hspfConstituent = "ZND"
                    End If
                Case "IHEAT"
                    If targetArrayMsub1 = 1 Then
                        hspfConstituent = "TEMP"
                    End If
                ' ISED with subscript 1, 2 or 3 becomes "SED1", "SED2" or "SED3"; any other
                ' subscript leaves plain "SED".
                Case "ISED"
                    hspfConstituent = "SED"
                    If targetArrayMsub1 = 1 Then 'SAND
                        hspfConstituent = hspfConstituent & "1"
                    ElseIf targetArrayMsub1 = 2 Then 'silt?
                        hspfConstituent = hspfConstituent & "2"
                    ElseIf targetArrayMsub1 = 3 Then 'clay?
                        hspfConstituent = hspfConstituent & "3"
                    ElseIf targetArrayMsub1 = 4 Then

                    End If
                Case "ISQAL"
                    If targetArrayMsub2 = 2 Then 'In Sorbed form
                        hspfConstituent = "PB"
                    ElseIf targetArrayMsub2 = 3 Then
                        hspfConstituent = "ZN"
                    End If
                    If targetArrayMsub1 = 1 Then
                        hspfConstituent = hspfConstituent & "S1"
                    ElseIf targetArrayMsub1 = 2 Then
                        hspfConstituent = hspfConstituent & "S2"
                    ElseIf targetArrayMsub1 = 3 Then
                        hspfConstituent = hspfConstituent & "S3"
                    End If
                Case "IVOL"
                    hspfConstituent = "FLOW"
                Case "NUIF1"
                    If targetArrayMsub1 = 1 Then
                        hspfConstituent = "NO3N"
                    ElseIf targetArrayMsub1 = 2 Then
                        hspfConstituent = "NH3N"
                    ElseIf targetArrayMsub1 = 4 Then
                        hspfConstituent = "ORTHOP"
                    End If
                Case "NUIF2"
                    If targetArrayMsub2 = 1 Then
                        hspfConstituent = "NH3"
                    ElseIf targetArrayMsub2 = 2 Then
                        hspfConstituent = "ORTH"
                    End If
                    If targetArrayMsub1 = 1 Then
                        hspfConstituent = hspfConstituent & "S1"
                    ElseIf targetArrayMsub1 = 2 Then
                        hspfConstituent = hspfConstituent & "S2"
                    ElseIf targetArrayMsub1 = 3 Then
                        hspfConstituent = hspfConstituent & "S3"
                    End If
                Case "OXIF"
                    If targetArrayMsub1 = 1 Then
                        hspfConstituent = "DO"
                    ElseIf targetArrayMsub1 = 2 Then
                        hspfConstituent = "CBOD"
                    End If
                Case "PKIF"
                    If targetArrayMsub1 = 1 Then
                        hspfConstituent = "CHLA"
                    ElseIf targetArrayMsub1 = 3 Then
                        hspfConstituent = "ORGN"
                    ElseIf targetArrayMsub1 = 4 Then
                        hspfConstituent = "ORGP"
                    End If
            End Select

        End If
        Return hspfConstituent
    End Function

    ''' <summary>
    ''' Get a list of reaches from Spec file and if not available , from a UCI file.
    ''' The reaches Ids is required to write Spec file properly and generates reports
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetSpecFileReachesList() As atcCollection
        'the list is derived from the Spec object attSpec, if the Spec object is ready
        'otherwise the list is derived from UCI file

        Dim lReachesIds As atcCollection = New atcCollection 'Reaches IDs list

        ' Reach ids come from the spec's reaches and constituents when a spec is loaded, with all
        ' UCI reaches when it gives landuses for every reach, otherwise from all UCI reaches. Key
        ' and value are both the id, sorted. Neither source gives an empty list.
        If Not attSpec Is Nothing AndAlso SPECIsReady Then
            For Each lReach As clsReach In attSpec.ListReachesWithSpecs
                'add rchres from spec's reach key 
                If Not lReachesIds.Contains(lReach.attId) Then
                    lReachesIds.Add(lReach.attId, lReach.attId)
                End If
            Next
            'add rchres from spec's landuse list: its landuses are given for every model reach
            If attSpec.ListLandusesForAllReaches.Count > 0 Then
                For Each lReach As clsReach In attListRchres
                    If Not lReachesIds.Contains(lReach.attId) Then
                        lReachesIds.Add(lReach.attId, lReach.attId)
                    End If
                Next
            End If
            'add rchres from spec's constituents list
            For Each lLoad As clsLoadScenario In attSpec.ListConstituentsForAllReaches
                If Not lLoad.attReach Is Nothing AndAlso Not lReachesIds.Contains(lLoad.attReach.attId) Then
                    lReachesIds.Add(lLoad.attReach.attId, lLoad.attReach.attId)
                End If
            Next
        ElseIf UCIIsReady AndAlso attListRchres IsNot Nothing Then
            For Each lRchres As clsReach In attListRchres
                If Not lReachesIds.Contains(lRchres.attId) Then
                    lReachesIds.Add(lRchres.attId, lRchres.attId)
                End If
            Next
        End If
        lReachesIds.SortByValue()
        Return lReachesIds
    End Function

    ''' <summary>
    ''' Writes two files: a flow percentile table next to aFilename with the extension ".Flow.txt",
    ''' then the spec itself with GLOBAL, AREA, REMOVAL and POINTSOURCE blocks in that order.
    ''' Returns False on a write error or when the user declines to overwrite an existing spec.
    ''' </summary>
    Public Function WriteSpecFile(ByVal aFilename As String, Optional ByVal aSpecs As atcCollection = Nothing) As Boolean
        'generate a spec file
        Dim lSW As IO.StreamWriter = Nothing
        Try
            Dim lBaseName As String = IO.Path.Combine(IO.Path.GetDirectoryName(aFilename), SafeFilename(IO.Path.GetFileName(aFilename), "_"))

            ' ChangeExtension replaces the spec's extension, so "run.spec" gives "run.Flow.txt" in
            ' the same folder.
            Dim lFlowFilename As String = IO.Path.ChangeExtension(lBaseName, ".Flow.txt")

            lSW = New IO.StreamWriter(lFlowFilename, False)
            'Write flow values reports
            If Not attSpec Is Nothing AndAlso Not attSpec.FlowPercentiles Is Nothing Then
                lSW.Write(SummarizeFlow(attSpec.FlowPercentiles))
            Else
                lSW.Write(SummarizeFlow())
            End If
            lSW.Flush()
            lSW.Close()
            lSW = Nothing
        Catch ex As Exception
            If Not lSW Is Nothing Then
                lSW.Flush()
                lSW.Close()
                lSW = Nothing
            End If

        End Try

        Dim lSpecSw As IO.StreamWriter = Nothing
        Try
            If IO.File.Exists(aFilename) Then
                If Logger.Msg("A spec file with the same name already exists, would you like to overwrite it?", MsgBoxStyle.YesNo, "Spec File Exists") = MsgBoxResult.Yes Then
                    TryDelete(aFilename)
                    lSpecSw = New IO.StreamWriter(aFilename, False)
                Else
                    Exit Function
                End If
            Else
                lSpecSw = New IO.StreamWriter(aFilename, False)
            End If

            Dim lMaxRunCount As Integer = 50
            Dim lIgnoreOverapplyCheck As Integer = 1 'True

            If Not aSpecs Is Nothing Then
                ' A maximum run that does not parse or is zero or less falls back to 50.
                ' IGNOREBMPOVERAPPLY stays 1 when no settings are given.
                If Not Integer.TryParse(aSpecs.ItemByKey("Maximum Run").ToString, lMaxRunCount) OrElse lMaxRunCount <= 0 Then
                    lMaxRunCount = 50
                End If
                ' Option Strict Off converts the stored setting to Boolean here. True writes 1 and
                ' False writes 0.
                If aSpecs.ItemByKey("Ignore Overapply BMP Check") Then
                    lIgnoreOverapplyCheck = 1
                Else
                    lIgnoreOverapplyCheck = 0
                End If
            End If

            lSpecSw.WriteLine("GLOBAL")
            lSpecSw.WriteLine("MAXRUN" & vbTab & lMaxRunCount.ToString)
            lSpecSw.WriteLine("IGNOREBMPOVERAPPLY" & vbTab & lIgnoreOverapplyCheck)
            lSpecSw.WriteLine("END GLOBAL")

            Logger.Status("Writing landuse block...")
            lSpecSw.Write(SummarizeLanduse())

            Logger.Status("Writing removal block...")
            lSpecSw.Write(SummarizeConstituents(aSpecs))
            Logger.Status("Writing point source block...")
            lSpecSw.Write(SummarizePointSources())
            lSpecSw.Flush()
            lSpecSw.Close()
            lSpecSw = Nothing
            Return True
        Catch ex As Exception
            If Not lSpecSw Is Nothing Then
                lSpecSw.Flush()
                lSpecSw.Close()
                lSpecSw = Nothing
            End If
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes one row per targeted load of each targeted reach: start and end concentrations,
    ''' screening level, tolerance, achieved flag, BMP factors, trial count and flow range. A row
    ''' for the first reduced point source matching the load follows it. Returns False when the user
    ''' keeps an existing file or on error; aModeAuto overwrites without asking.
    ''' </summary>
    Public Function WriteReportFile(ByVal aFilename As String, Optional ByVal aModeAuto As Boolean = False) As Boolean

        Dim lSW As IO.StreamWriter = Nothing
        Dim ltable As atcTableDelimited = Nothing
        Try
            If Not aModeAuto AndAlso IO.File.Exists(aFilename) Then
                'start with a new text file
                If Logger.Msg("A report file with the same name already exists, would you like to overwrite it?", MsgBoxStyle.YesNo, "Report File Exists") = MsgBoxResult.Yes Then
                    lSW = New IO.StreamWriter(aFilename, False)
                Else
                    Exit Function
                End If
            Else
                lSW = New IO.StreamWriter(aFilename, False)
            End If

            ltable = New atcTableDelimited
            With ltable
                .Delimiter = vbTab
                .NumFields = 15
                .FieldName(1) = "Rchres"
                .FieldName(2) = "Consti"
                .FieldName(3) = "ConcenStart"
                .FieldName(4) = "ConcenEnd"
                .FieldName(5) = "SrnLevel"
                .FieldName(6) = "Tolerance"
                .FieldName(7) = "Achieved"
                .FieldName(8) = "BMPRAC/MF0"
                .FieldName(9) = "BMPRACMax/MFnow"
                .FieldName(10) = "TrialRunCount"
                .FieldName(11) = "Type"
                .FieldName(12) = "FlowLow"
                .FieldName(13) = "FlowHigh"
                .FieldName(14) = "FlowLow%"
                .FieldName(15) = "FlowHigh%"

                .CurrentRecord = 1
                Dim lLoadSpec As clsLoadScenario = Nothing

                For Each lRchresSpecs As clsReach In attSpec.ListReachesWithSpecs
                    If Not lRchresSpecs.IsTargeted("") Then Continue For
                    Dim lRchres As clsReach = attListRchres.ItemByKey(lRchresSpecs.attId)

                    For Each lLoad As clsLoadScenario In lRchres.attLoads
                        lLoadSpec = Nothing
                        If Not lRchres.attLoadsPS Is Nothing Then
                            For Each lPtSrcLoad As clsLoadScenario In lRchres.attLoadsPS
                                ' A point source pairs with a load when its active factor is below
                                ' 1 and its mapped constituent equals or contains the load's name.
                                ' For example, "PBS1" pairs with "PB".
                                If lPtSrcLoad.attBMPRacActive < 1 Then
                                    Dim lConstituent As String = FindMatchingTargetConstituent(lPtSrcLoad)
                                    If lConstituent = lLoad.attConstituent OrElse lConstituent.Contains(lLoad.attConstituent) Then
                                        lLoadSpec = lPtSrcLoad
                                        Exit For
                                    End If
                                End If
                            Next
                        End If

                        If lLoad.IsTargeted Then
                            .Value(1) = lRchres.attId.ToString
                            .Value(2) = lLoad.attConstituent
                            ' The start concentration is history entry 0 and the end concentration
                            ' is the last entry.
                            Dim lBMP_conc1 As BmpEffect = lLoad.attBMPHistory(0) 'first interval
                            .Value(3) = DoubleToString(lBMP_conc1.attLoadConc, 10, "0.000", , "#", 5)
                            Dim lBMP_interval As BmpEffect = lLoad.attBMPHistory(lLoad.attBMPHistory.Count - 1)
                            .Value(4) = DoubleToString(lBMP_interval.attLoadConc, 10, "0.000", , "#", 5)
                            .Value(5) = DoubleToString(lLoad.attThreshold, 10, "0.000", , "#", 5)
                            .Value(6) = DoubleToString(lLoad.attTolerance, 10, "0.000", , "#", 5)

                            ' Achieved is written as "0" when the load's default member called
                            ' with -1 returns True, and "1" otherwise.
                            If lLoad(-1) Then
                                .Value(7) = "0"
                            Else
                                .Value(7) = "1"
                            End If
                            .Value(8) = DoubleToString(lBMP_interval.attBMPFactor, 10, "0.000", , "#", 5)
                            .Value(9) = DoubleToString(lLoad.attBMPRACMax, 10, "0.000", , "#", 5)
                            .Value(10) = TrialCount.ToString
                            .Value(11) = "NPS"
                            Dim lflowRange As FlowRange = lLoad.attFlowRange
                            ' Flow columns are filled only when a range exists and both its bounds
                            ' are non-negative; otherwise they stay empty.
                            If Not (lflowRange Is Nothing OrElse lflowRange.LowValue < 0 OrElse lflowRange.HighValue < 0) Then
                                .Value(12) = DoubleToString(lflowRange.LowValue, 10, "0.000", , "#", 5)
                                .Value(13) = DoubleToString(lflowRange.HighValue, 10, "0.000", , "#", 5)
                                .Value(14) = DoubleToString(lflowRange.LowPercentile, 10, "0.00", , "#", 5)
                                .Value(15) = DoubleToString(lflowRange.HighPercentile, 10, "0.00", , "#", 5)
                            End If
                            .CurrentRecord += 1
                        End If

                        ' The point-source row is written after each load it pairs with, whether
                        ' that load is targeted or not.
                        If Not lLoadSpec Is Nothing Then
                            .Value(1) = lRchres.attId.ToString
                            .Value(2) = lLoadSpec.attConstituent
                            Dim lBMP_conc1 As BmpEffect = lLoadSpec.attBMPHistory(0) 'first interval
                            .Value(3) = DoubleToString(lBMP_conc1.attLoadConc, 10, "0.000", , "#", 5)
                            Dim lBMP_interval As BmpEffect = lLoadSpec.attBMPHistory(lLoadSpec.attBMPHistory.Count - 1)
                            .Value(4) = DoubleToString(lBMP_interval.attLoadConc, 10, "0.000", , "#", 5)
                            .Value(5) = "NA"
                            .Value(6) = "NA"
                            .Value(7) = "NA"
                            ' For point sources, columns 8 and 9 hold the first and last
                            ' multiplication factors, matching the headers BMPRAC/MF0 and
                            ' BMPRACMax/MFnow.
                            .Value(8) = DoubleToString(lBMP_conc1.attBMPFactor, 10, "0.000", , "#", 5)
                            .Value(9) = DoubleToString(lBMP_interval.attBMPFactor, 10, "0.000", , "#", 5)
                            .Value(10) = TrialCount.ToString
                            .Value(11) = "PS"
                            .CurrentRecord += 1
                        End If
                    Next
                Next

                ' A closing row of "***" markers ends the table. The ini readers skip rows whose
                ' first cell contains "***".
                .Value(1) = "***"
                .Value(2) = "***"
                .Value(3) = "***"
                .Value(4) = "***"
                .Value(5) = "***"
                .Value(6) = "***"
                .Value(7) = "***"
                .Value(8) = "***"
                .Value(9) = "***"
                .Value(10) = "***"
            End With
            lSW.WriteLine(ltable.ToString)
            lSW.Flush()
            lSW.Close()
            lSW = Nothing
            ltable.Clear()
            ltable = Nothing
            Return True
        Catch ex As Exception
            If Not lSW Is Nothing Then
                lSW.Flush()
                lSW.Close()
                lSW = Nothing
            End If
            If Not ltable Is Nothing Then
                ltable.Clear()
                ltable = Nothing
            End If
            Return False

        End Try

    End Function 'Separated file

    ''' <summary>
    ''' Writes one row per targeted load with its settings, C0, one concentration per trial from
    ''' TrialCountStart to TrialCount, the matching BMPRAC factors, and an achieved flag in the last
    ''' field.
    ''' </summary>
    Public Function WriteReportFileAll(ByVal aFilename As String, Optional ByVal aModeAuto As Boolean = False) As Boolean
        Dim lSW As IO.StreamWriter = Nothing
        Dim ltable As atcTableDelimited = Nothing

        Try
            If Not aModeAuto AndAlso IO.File.Exists(aFilename) Then
                'start with a new text file
                If Logger.Msg("A report file with the same name already exists, would you like to overwrite it?", MsgBoxStyle.YesNo, "Report File Exists") = MsgBoxResult.Yes Then
                    lSW = New IO.StreamWriter(aFilename, False)
                Else
                    Exit Function
                End If
            Else
                lSW = New IO.StreamWriter(aFilename, False)
            End If

            ' Six fixed columns, one concentration and one BMPRAC column per trial, then Achieved;
            ' example: trials 1 to 3 give 6 + 2 * 3 + 1 = 13 fields.
            Dim lnFields As Integer = 7 + 2 * (TrialCount - TrialCountStart + 1)
            Dim lFieldNum As Integer
            ltable = New atcTableDelimited
            With ltable
                .Delimiter = vbTab
                .NumFields = lnFields
                .FieldName(1) = "Rchres"
                .FieldName(2) = "Constituent"
                .FieldName(3) = "SrnLevel"
                .FieldName(4) = "Tolerance"
                .FieldName(5) = "MaxBMPRAC"
                .FieldName(6) = "C0"

                'Column name for total trial runs individual loads
                For lColIndex As Integer = TrialCountStart To TrialCount
                    ' Example with TrialCountStart 2 and TrialCount 4: C2 to C4 take fields 7 to
                    ' 9, BMPRAC2 to BMPRAC4 take fields 10 to 12, and Achieved is field 13.
                    lFieldNum = 6 + 1 + lColIndex - TrialCountStart
                    .FieldName(lFieldNum) = "C" & lColIndex
                Next
                lFieldNum = 6 + 1 + TrialCount + 1 - TrialCountStart

                For lColIndex As Integer = TrialCountStart To TrialCount
                    .FieldName(lFieldNum) = "BMPRAC" & lColIndex
                    lFieldNum += 1
                Next
                .FieldName(lFieldNum) = "Achieved"

                .CurrentRecord = 1
                For Each lRchresSpecs As clsReach In attSpec.ListReachesWithSpecs
                    If Not lRchresSpecs.IsTargeted("") Then Continue For
                    Dim lRchres As clsReach = attListRchres.ItemByKey(lRchresSpecs.attId)
                    For Each lLoad As clsLoadScenario In lRchres.attLoads
                        If Not lLoad.IsTargeted Then Continue For
                        .Value(1) = lRchres.attId.ToString
                        .Value(2) = lLoad.attConstituent
                        .Value(3) = DoubleToString(lLoad.attThreshold, 10, "0.000", , "#", 5)
                        .Value(4) = DoubleToString(lLoad.attTolerance, 10, "0.000", , "#", 5)
                        .Value(5) = CStr(lLoad.attBMPRACMax)

                        Dim lBMP As BmpEffect = lLoad.attBMPHistory(0)
                        .Value(6) = DoubleToString(lBMP.attLoadConc, 10, "0.000", , "#", 5)

                        lFieldNum = 0
                        Dim lBMPHist As BmpEffect = Nothing
                        For lColIndex As Integer = TrialCountStart To TrialCount

                            lFieldNum = 6 + 1 + lColIndex - TrialCountStart
                            ' History entries are looked up by trial number, so a trial without an
                            ' entry shows "NA".
                            lBMPHist = lLoad.attBMPHistory.ItemByKey(lColIndex)
                            If Not lBMPHist Is Nothing Then
                                .Value(lFieldNum) = DoubleToString(lBMPHist.attLoadConc, 10, "0.000", , "#", 5)
                            Else
                                .Value(lFieldNum) = "NA"
                            End If
                        Next
                        lFieldNum = 6 + 1 + TrialCount + 1 - TrialCountStart

                        For lColIndex As Integer = TrialCountStart To TrialCount
                            lBMPHist = lLoad.attBMPHistory.ItemByKey(lColIndex)
                            If lBMPHist IsNot Nothing Then
                                .Value(lFieldNum) = CStr(lBMPHist.attBMPFactor)
                            Else
                                .Value(lFieldNum) = "NA"
                            End If
                            lFieldNum += 1
                        Next

                        '' last field has the boolean
                        If lLoad(-1) Then
                            .Value(lFieldNum) = "0"
                        Else
                            .Value(lFieldNum) = "1"
                        End If

                        .CurrentRecord += 1
                    Next
                Next

                .Value(1) = "***"
                .Value(2) = "***"
                .Value(3) = "***"
                .Value(4) = "***"
                .Value(5) = "***"
                .Value(6) = "***"
                .Value(7) = "***"
                .Value(8) = "***"
                .Value(9) = "***"
            End With

            lSW.WriteLine(ltable.ToString)
            lSW.Flush()
            lSW.Close()
            lSW = Nothing
            ltable.Clear()
            ltable = Nothing
            Return True

        Catch ex As Exception
            If Not lSW Is Nothing Then
                lSW.Flush()
                lSW.Close()
                lSW = Nothing
            End If
            If Not ltable Is Nothing Then
                ltable.Clear()
                ltable = Nothing
            End If
            Return False

        End Try

    End Function 'Msgs for each series in a single column

    ''' <summary>
    ''' Writes the WriteLogHistory table, which is the layout CheckIniNew reads back. Returns False
    ''' on any error, after closing the writer.
    ''' </summary>
    Public Function WriteLogFile(ByVal lLogFilename As String) As Boolean

        Dim lSWLogFile As IO.StreamWriter = Nothing
        Dim llogTable As atcTableDelimited = Nothing
        Try
            lSWLogFile = New IO.StreamWriter(lLogFilename, False)
            llogTable = WriteLogHistory()
            lSWLogFile.WriteLine(llogTable.ToString)
            lSWLogFile.Flush()
            lSWLogFile.Close()
            lSWLogFile = Nothing
            llogTable.Clear()
            llogTable = Nothing
            Return True
        Catch ex As Exception
            If Not lSWLogFile Is Nothing Then
                lSWLogFile.Flush()
                lSWLogFile.Close()
                lSWLogFile = Nothing
            End If
            If Not llogTable Is Nothing Then
                llogTable.Clear()
                llogTable = Nothing
            End If
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds a log table in the layout CheckIni reads. For nonpoint tables it starts with a
    ''' LASTRUN row (trial count and MaxRun), then adds one row per targeted spec load found on the
    ''' matching project reach. Fewer than 9 fields are raised to 9.
    ''' </summary>
    Public Function WriteLog(ByVal aPtSrc As Boolean, Optional ByVal aNumFields As Integer = 9) As atcTableDelimited
        Dim ltable As New atcTableDelimited
        With ltable
            .Delimiter = vbTab
            If aNumFields < 9 Then aNumFields = 9

            .NumFields = aNumFields '
            .FieldName(1) = "Rchres" 'p id or r id
            .FieldName(2) = "Constituent"
            .FieldName(3) = "InitConc"
            .FieldName(4) = "LastConc"
            .FieldName(5) = "LastBMPRAC"
            .FieldName(6) = "BMPStartConc"
            .FieldName(7) = "BMPStartRAC/MFact0"
            .FieldName(8) = "NextLastConc"
            .FieldName(9) = "NextLastBMPRAC"

            .CurrentRecord = 1
            If Not aPtSrc Then
                .Value(1) = "LASTRUN"
                .Value(2) = TrialCount.ToString
                ' Column 3 of LASTRUN holds the spec's maximum run count; the readers only use
                ' column 2.
                .Value(3) = attSpec.MaxRun
                For idx As Integer = 4 To .NumFields
                    .Value(idx) = "-"
                Next
            End If

            Dim lLoadCollection As atcCollection = Nothing

            For Each lRchresSpec As clsReach In attSpec.ListReachesWithSpecs
                Dim lRchres As clsReach = attListRchres.ItemByKey(lRchresSpec.attId)
                If Not lRchres Is Nothing Then
                    If aPtSrc Then
                        lLoadCollection = lRchresSpec.attLoadsPS
                    Else
                        lLoadCollection = lRchresSpec.attLoads
                    End If

                    For Each lSpecLoad As clsLoadScenario In lLoadCollection
                        If lSpecLoad.IsTargeted Then

                            Dim lLoad As clsLoadScenario = Nothing
                            If aPtSrc Then
                                lLoad = lRchres.attLoadsPS.ItemByKey(lSpecLoad.attConstituent)
                            Else
                                lLoad = lRchres.attLoads.ItemByKey(lSpecLoad.attConstituent)
                            End If

                            If Not lLoad Is Nothing Then
                                .CurrentRecord += 1
                                Dim lLastIndx As Integer = lLoad.attBMPHistory.Count - 1
                                Dim lLastCondHisData As BmpEffect = lLoad.attBMPHistory(lLastIndx)
                                Dim lStartConcValue As String = "-"
                                Dim lStartMFactValue As String = "-"
                                ' Missing start values are written as "-", so the reader's parse
                                ' fails and leaves them untouched. A point source without BMPStart
                                ' writes its MFact0 in the start-factor column instead.
                                If lLoad.attBMPStart Is Nothing Then
                                    If lLoad.IsPointSource Then 'attBMPStart is not used to store the Start conditions of point sources
                                        lStartConcValue = "-"
                                        lStartMFactValue = lLoad.attPointSourceMFact0.ToString
                                    End If
                                Else
                                    lStartConcValue = lLoad.attBMPStart.attLoadConc.ToString '' for pt source we set attPointSourceMFact0, for NPS, a BMPStart is saved 
                                    lStartMFactValue = lLoad.attBMPStart.attBMPFactor.ToString
                                End If

                                Dim lNextToLastIndx As Integer = lLastIndx - 1
                                Dim lNextToLastCondHisData As BmpEffect = Nothing

                                Dim lNextLastConcValue As String = "-"
                                Dim lNextLastMFactValue As String = "-"
                                ' The next-to-last entry is written only when the history has at
                                ' least three entries, so entry 0, the base, is never reported as
                                ' the previous trial.
                                If lNextToLastIndx > 0 Then
                                    lNextToLastCondHisData = lLoad.attBMPHistory(lNextToLastIndx)
                                    lNextLastConcValue = lNextToLastCondHisData.attLoadConc.ToString
                                    lNextLastMFactValue = lNextToLastCondHisData.attBMPFactor.ToString
                                End If

                                ' Point-source rows carry "PTSRC:" before the reach id, which
                                ' CheckIni strips when parsing.
                                If lLoad.IsPointSource Then 'link point source name to reach ids so it becomes clear which point source this is
                                    .Value(1) = "PTSRC:" & lRchres.attId
                                Else
                                    .Value(1) = lRchres.attId
                                End If

                                .Value(2) = lLoad.attConstituent
                                .Value(3) = CStr(lLoad.attBMPHistory(0).attLoadConc)
                                .Value(4) = CStr(lLastCondHisData.attLoadConc)
                                .Value(5) = CStr(lLastCondHisData.attBMPFactor)

                                .Value(6) = lStartConcValue
                                .Value(7) = lStartMFactValue
                                .Value(8) = lNextLastConcValue
                                .Value(9) = lNextLastMFactValue

                            End If
                        End If
                    Next
                End If
            Next

        End With

        Return ltable

    End Function

    ''' <summary>
    ''' Create a log table (so WriteLogFile() can then write the contents out to a file)
    ''' for global loops this table shows the loads for each run
    ''' </summary>
    ''' <remarks></remarks>
    Private Function WriteLogHistory() As atcTableDelimited
        ' Chooses a window of history indices from the point-source histories. lWindowStart drops
        ' to one before the first partial reduction (a factor between 0 and 1), and lWindowEnd
        ' rises to the index of a zero factor. Without any point source, the start stays
        ' TrialCount and the end stays 1, and the swap below orders them.
        Dim lWindowStart As Integer = TrialCount

        'find the maximum index that current includes the previous points
        Dim lWindowEnd As Integer = 1
        For Each lchres As clsReach In attListRchres
            For Each lLoadSpec As clsLoadScenario In lchres.attLoads
                If lLoadSpec.IsTargeted Then
                    Dim lFoundPtSrc As Boolean = False

                    Dim lPtSrcSpec As clsLoadScenario = Nothing
                    For Each lPtSrc As clsLoadScenario In lchres.attLoadsPS
                        Dim lConstituent As String = FindMatchingTargetConstituent(lPtSrc)
                        If lConstituent = lLoadSpec.attConstituent Then
                            lFoundPtSrc = True
                            lPtSrcSpec = lPtSrc
                            Exit For
                        End If
                    Next
                    If lFoundPtSrc AndAlso Not lPtSrcSpec Is Nothing Then
                        Dim itemsCondition As Integer = lPtSrcSpec.attBMPHistory.Count
                        Dim maxLoopToken As Integer = 0 ' must be initialized as zero 
                        Dim foundReduction As Boolean = False
                        Dim foundMAXReduction As Boolean = False
                        ' The scan stops once both a partial reduction and a zero factor have been
                        ' seen, so maxLoopToken is the zero found by then.
                        For index As Integer = 0 To lPtSrcSpec.attBMPHistory.Count - 1
                            If foundReduction AndAlso foundMAXReduction Then
                                Exit For
                            End If
                            Dim lLoadCondition As BmpEffect = lPtSrcSpec.attBMPHistory(index)
                            If lLoadCondition.attBMPFactor > 0 AndAlso lLoadCondition.attBMPFactor < 1 Then
                                If itemsCondition > index Then
                                    itemsCondition = index - 1
                                    If itemsCondition < 0 Then
                                        itemsCondition = 0
                                    End If
                                    foundReduction = True
                                End If
                            ElseIf lLoadCondition.attBMPFactor = 0 Then
                                If maxLoopToken < index Then
                                    maxLoopToken = index
                                    foundMAXReduction = True
                                End If
                            End If
                        Next
                        If foundReduction Then
                            If lWindowStart > itemsCondition Then
                                lWindowStart = itemsCondition '
                            End If
                        End If
                        If foundMAXReduction Then
                            If lWindowEnd < maxLoopToken Then
                                lWindowEnd = maxLoopToken
                            End If
                        End If
                    End If
                End If
            Next
        Next
        ' Example: TrialCount 5 with no point-source history gives start 5 and end 1, swapped to 1
        ' and 5. TrialCount 1 gives start and end both 1, so the start drops by 2 and is clamped
        ' to 0.
        If lWindowStart > lWindowEnd Then
            Dim tmp As Integer = lWindowStart
            lWindowStart = lWindowEnd
            lWindowEnd = tmp
        ElseIf lWindowStart = lWindowEnd Then
            lWindowStart -= 2  'to show the progression in the lookup anyway
            If lWindowStart < 0 Then
                lWindowStart = 0
            End If
        End If

        Dim lHasPastBMP As Boolean = True
        ' lHasPastBMP is True only when the window starts at 2 or later. With a start of 0 or 1 the
        ' table keeps 8 fields: BMP1 is the previous trial and BMP2 the current one.
        If lWindowStart = 0 OrElse lWindowStart = 1 Then
            ' starts at zero if there were no previous bmp-records at all
            lHasPastBMP = False
        End If
        Dim tableresult As New atcTableDelimited
        tableresult.Delimiter = vbTab
        ' Eight base fields, plus one per index when there is a window. Example: a window from 2
        ' to 4 gives 8 + 3 = 11 fields, with BMP1 to BMP3 in fields 7 to 9, BMP4 (previous trial)
        ' in field 10 and BMP5 (current trial) in field 11.
        tableresult.NumFields = 8 'basic number of fields
        If lHasPastBMP = True Then
            tableresult.NumFields += (lWindowEnd - lWindowStart + 1)
        End If

        'set names for its fields
        tableresult.FieldName(1) = "Rchres"
        tableresult.FieldName(2) = "Cons"
        tableresult.FieldName(3) = "Type"
        tableresult.FieldName(4) = "MFact0"
        tableresult.FieldName(5) = "BMPStart"
        tableresult.FieldName(6) = "BMP0"
        Dim ColCounter = 6       '
        Dim BmpHistColCounter = 0

        If lHasPastBMP = True Then
            ' Window column names run from BMP1 upward, one per trial index from lWindowStart to
            ' lWindowEnd inclusive.
            For lColIndex As Integer = lWindowStart To lWindowEnd
                BmpHistColCounter = lColIndex - lWindowStart + 1
                tableresult.FieldName(ColCounter + BmpHistColCounter) = "BMP" & BmpHistColCounter
            Next
        End If

        If lHasPastBMP = True Then
            BmpHistColCounter = lWindowEnd - lWindowStart + 2
            tableresult.FieldName(ColCounter + BmpHistColCounter) = "BMP" & BmpHistColCounter
        Else
            BmpHistColCounter = 1
            tableresult.FieldName(ColCounter + BmpHistColCounter) = "BMP" & BmpHistColCounter
        End If

        If lHasPastBMP = True Then
            BmpHistColCounter = lWindowEnd - lWindowStart + 3
            tableresult.FieldName(ColCounter + BmpHistColCounter) = "BMP" & BmpHistColCounter
        Else
            BmpHistColCounter = 2
            tableresult.FieldName(ColCounter + BmpHistColCounter) = "BMP" & BmpHistColCounter
        End If

        tableresult.CurrentRecord = 1
        tableresult.Value(1) = "LASTRUN"
        tableresult.Value(2) = TrialCount.ToString
        tableresult.Value(3) = attSpec.MaxRun
        ' LASTRUN row: trial count in column 2, MaxRun in column 3, and "-" in every other column.
        For idx As Integer = 4 To tableresult.NumFields
            tableresult.Value(idx) = "-" 'flagged as bmpblock 
        Next

        tableresult.CurrentRecord += 1


        ' The last two columns always show trial TrialCount - 1 (not below 0) and trial
        ' TrialCount, each looked up by key in every history.
        Dim loopCurrNum As Integer = TrialCount        'current trial item for all (point and polygonal) sources 
        Dim Prev1LoopNum As Integer = TrialCount - 1       'last but one trial item 
        If Prev1LoopNum < 0 Then
            Prev1LoopNum = 0
        End If

        For Each lchres As clsReach In attListRchres
            For Each lLoadSpec As clsLoadScenario In lchres.attLoads
                If lLoadSpec.IsTargeted Then
                    Dim lFoundPtSrc As Boolean = False

                    Dim lPtSrcSpec As clsLoadScenario = Nothing
                    For Each lPtSrc As clsLoadScenario In lchres.attLoadsPS
                        Dim lConstituent As String = FindMatchingTargetConstituent(lPtSrc)
                        If lConstituent = lLoadSpec.attConstituent Then
                            lFoundPtSrc = True
                            lPtSrcSpec = lPtSrc
                            Exit For
                        End If
                    Next

                    ' Each targeted load writes two rows: NPSBR with BMP factors, then NPSCONC
                    ' with concentrations. CheckIniNew relies on the BR row coming first.
                    Dim lNPSStartCondition As BmpEffect = lLoadSpec.attBMPHistory(0) 'first interval
                    Dim lNPSPrevCondition As BmpEffect = lLoadSpec.attBMPHistory.ItemByKey(Prev1LoopNum)
                    Dim lNPSLastCondition As BmpEffect = lLoadSpec.attBMPHistory.ItemByKey(loopCurrNum)

                    With tableresult
                        .Value(1) = lchres.attId.ToString
                        .Value(2) = lLoadSpec.attConstituent
                        .Value(3) = "NPSBR"
                        .Value(4) = "-99"
                        If Not lLoadSpec.attBMPStart Is Nothing Then
                            .Value(5) = CStr(lLoadSpec.attBMPStart.attBMPFactor) 'need to record the start bmp 
                        Else
                            .Value(5) = "NA"
                        End If
                        .Value(6) = CStr(lNPSStartCondition.attBMPFactor)

                        If lHasPastBMP = True Then
                            ' Window columns are filled only when the history is long enough to
                            ' reach lWindowEnd, reading entries by position; otherwise they stay
                            ' empty.
                            If lLoadSpec.attBMPHistory.Count - 1 >= lWindowEnd Then
                                For lColIndex As Integer = lWindowStart To lWindowEnd
                                    Dim lLoadCondition As BmpEffect = lLoadSpec.attBMPHistory(lColIndex)
                                    Dim lHistColCounter As Integer = lColIndex - lWindowStart + 1
                                    .Value(ColCounter + lHistColCounter) = CStr(lLoadCondition.attBMPFactor)
                                Next
                            End If
                        End If

                        If lHasPastBMP = True Then
                            .Value(ColCounter + lWindowEnd - lWindowStart + 2) = CStr(lNPSPrevCondition.attBMPFactor)
                        Else
                            .Value(ColCounter + 1) = CStr(lNPSPrevCondition.attBMPFactor)
                        End If
                        If lHasPastBMP = True Then
                            If lNPSLastCondition Is Nothing Then
                                ' A missing entry for TrialCount is written as "LastRunInComp",
                                ' which CheckIniNew cannot parse and therefore skips.
                                .Value(ColCounter + lWindowEnd - lWindowStart + 3) = "LastRunInComp"
                            Else
                                .Value(ColCounter + lWindowEnd - lWindowStart + 3) = CStr(lNPSLastCondition.attBMPFactor)
                            End If
                        Else
                            If lNPSLastCondition Is Nothing Then
                                .Value(ColCounter + 2) = "LastRunInComp"
                            Else
                                .Value(ColCounter + 2) = CStr(lNPSLastCondition.attBMPFactor)
                            End If
                        End If

                        .CurrentRecord += 1


                        .Value(1) = lchres.attId.ToString
                        .Value(2) = lLoadSpec.attConstituent
                        .Value(3) = "NPSCONC"
                        .Value(4) = "-99"
                        If Not lLoadSpec.attBMPStart Is Nothing Then
                            .Value(5) = CStr(lLoadSpec.attBMPStart.attLoadConc)
                        Else
                            .Value(5) = "NA"
                        End If
                        .Value(6) = CStr(lNPSStartCondition.attLoadConc)

                        If lHasPastBMP = True Then
                            If lLoadSpec.attBMPHistory.Count - 1 >= lWindowEnd Then
                                For lColIndex As Integer = lWindowStart To lWindowEnd
                                    Dim lLoadCondition As BmpEffect = lLoadSpec.attBMPHistory(lColIndex)
                                    Dim lHistColCounter As Integer = lColIndex - lWindowStart + 1
                                    .Value(ColCounter + lHistColCounter) = CStr(lLoadCondition.attLoadConc)
                                Next
                            End If
                        End If

                        If lHasPastBMP = True Then
                            .Value(ColCounter + lWindowEnd - lWindowStart + 2) = CStr(lNPSPrevCondition.attLoadConc)
                        Else
                            .Value(ColCounter + 1) = CStr(lNPSPrevCondition.attLoadConc)
                        End If
                        If lHasPastBMP = True Then
                            If lNPSLastCondition Is Nothing Then
                                .Value(ColCounter + lWindowEnd - lWindowStart + 3) = "LastRunInComp"
                            Else
                                .Value(ColCounter + lWindowEnd - lWindowStart + 3) = CStr(lNPSLastCondition.attLoadConc)
                            End If
                        Else
                            If lNPSLastCondition Is Nothing Then
                                .Value(ColCounter + 2) = "LastRunInComp"
                            Else
                                .Value(ColCounter + 2) = CStr(lNPSLastCondition.attLoadConc)
                            End If
                        End If

                        .CurrentRecord += 1

                    End With

                    ' When a point source maps to this load's constituent, PSBR and PSCONC rows
                    ' follow, with MFact0 in column 4 instead of -99.
                    If lFoundPtSrc AndAlso Not lPtSrcSpec Is Nothing Then
                        Dim lPtStartCondition As BmpEffect = lPtSrcSpec.attBMPHistory(0)
                        Dim lPtPrevCondition As BmpEffect = lPtSrcSpec.attBMPHistory.ItemByKey(Prev1LoopNum)
                        Dim lPtLastCondition As BmpEffect = lPtSrcSpec.attBMPHistory.ItemByKey(loopCurrNum)

                        With tableresult
                            .Value(1) = lchres.attId.ToString
                            .Value(2) = lPtSrcSpec.attConstituent
                            .Value(3) = "PSBR"
                            .Value(4) = CStr(lPtSrcSpec.attPointSourceMFact0)
                            If Not lPtSrcSpec.attBMPStart Is Nothing Then
                                .Value(5) = CStr(lPtSrcSpec.attBMPStart.attBMPFactor)
                            Else
                                .Value(5) = "NA"
                            End If
                            .Value(6) = CStr(lPtStartCondition.attBMPFactor)

                            If lHasPastBMP = True Then
                                If lPtSrcSpec.attBMPHistory.Count - 1 >= lWindowEnd Then
                                    For lColIndex As Integer = lWindowStart To lWindowEnd
                                        Dim lLoadCondition As BmpEffect = lPtSrcSpec.attBMPHistory(lColIndex)
                                        Dim lHistColCounter As Integer = lColIndex - lWindowStart + 1
                                        .Value(ColCounter + lHistColCounter) = CStr(lLoadCondition.attBMPFactor)
                                    Next
                                End If
                            End If

                            If lHasPastBMP = True Then
                                .Value(ColCounter + lWindowEnd - lWindowStart + 2) = CStr(lPtPrevCondition.attBMPFactor)
                            Else
                                .Value(ColCounter + 1) = CStr(lPtPrevCondition.attBMPFactor)
                            End If


                            If lHasPastBMP = True Then
                                If lPtLastCondition Is Nothing Then
                                    .Value(ColCounter + lWindowEnd - lWindowStart + 3) = "LastRunInComp"
                                Else
                                    .Value(ColCounter + lWindowEnd - lWindowStart + 3) = CStr(lPtLastCondition.attBMPFactor)
                                End If
                            Else
                                If lPtLastCondition Is Nothing Then
                                    .Value(ColCounter + 2) = "LastRunInComp"
                                Else
                                    .Value(ColCounter + 2) = CStr(lPtLastCondition.attBMPFactor)
                                End If
                            End If

                            .CurrentRecord += 1

                            .Value(1) = lchres.attId.ToString
                            .Value(2) = lPtSrcSpec.attConstituent
                            .Value(3) = "PSCONC"
                            .Value(4) = CStr(lPtSrcSpec.attPointSourceMFact0)
                            If Not lPtSrcSpec.attBMPStart Is Nothing Then
                                .Value(5) = CStr(lPtSrcSpec.attBMPStart.attLoadConc)
                            Else
                                .Value(5) = "NA"
                            End If
                            .Value(6) = CStr(lPtStartCondition.attLoadConc)

                            If lHasPastBMP = True Then
                                If lPtSrcSpec.attBMPHistory.Count - 1 >= lWindowEnd Then
                                    For lColIndex As Integer = lWindowStart To lWindowEnd
                                        Dim lLoadCondition As BmpEffect = lPtSrcSpec.attBMPHistory(lColIndex)
                                        Dim lHistColCounter As Integer = lColIndex - lWindowStart + 1
                                        .Value(ColCounter + lHistColCounter) = CStr(lLoadCondition.attLoadConc)
                                    Next
                                End If
                            End If

                            If lHasPastBMP = True Then
                                .Value(ColCounter + lWindowEnd - lWindowStart + 2) = CStr(lPtPrevCondition.attLoadConc)
                            Else
                                .Value(ColCounter + 1) = CStr(lPtPrevCondition.attLoadConc)
                            End If


                            If lHasPastBMP = True Then
                                If lPtLastCondition Is Nothing Then
                                    .Value(ColCounter + lWindowEnd - lWindowStart + 3) = "LastRunInComp"
                                Else
                                    .Value(ColCounter + lWindowEnd - lWindowStart + 3) = CStr(lPtLastCondition.attLoadConc)
                                End If
                            Else
                                If lPtLastCondition Is Nothing Then
                                    .Value(ColCounter + 2) = "LastRunInComp"
                                Else
                                    .Value(ColCounter + 2) = CStr(lPtLastCondition.attLoadConc)
                                End If
                            End If

                            .CurrentRecord += 1
                        End With
                    End If

                End If


            Next
        Next

        Return tableresult

    End Function


    ''' <summary>
    ''' Calls ClearAllOutputDsns and ClearWDM, drops the spec and the target dictionary, then clears
    ''' every data source registered in atcDataManager and empties its list.
    ''' </summary>
    Public Sub Clear()
        ClearAllOutputDsns()
        Call ClearWDM()
        If Not attSpec Is Nothing Then
            attSpec.Clear()
            attSpec = Nothing
        End If

        If Not attExtTargetDictionary Is Nothing Then
            attExtTargetDictionary.Clear()
            attExtTargetDictionary = Nothing
        End If

        If Not atcDataManager.DataSources Is Nothing Then
            For Each lDataSource As atcDataSource In atcDataManager.DataSources
                lDataSource.Clear()
                ' Setting the loop variable to Nothing does not remove the entry; the
                ' DataSources.Clear call afterwards empties the list.
                lDataSource = Nothing
            Next
            atcDataManager.DataSources.Clear()
        End If
    End Sub

End Class
