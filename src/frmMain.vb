' Drives a load-reduction workflow over an HSPF model: a UCI file and its .lrtspec specification
' are loaded into a clsProject, reach endpoint results are shown in a grid, and the user applies
' BMPs and reruns the model. Load prepares the environment (engine library, message WDM, log file,
' optional status monitor) before any project exists. Browse UCI builds the project and, when its
' spec is ready, applies specs, records initial loads and offers to resume a prior session; Browse
' Spec repeats those steps for an already-loaded UCI. Apply BMP calls SetupBMPs, then in auto-run
' mode loops through Run Model and Report itself, and otherwise enables Run Model for one manual
' run. mProject is the shared state, and its UCIIsReady and SPECIsReady flags gate most actions.
Imports atcData
Imports atcUCI
Imports atcUtility
Imports atcControls
Imports MapWinUtility
Imports atcWDM
Imports System.IO

Public Class frmMain

    ''' <summary>
    ''' The single open project; browsing a new UCI clears and replaces it, and disposing the form
    ''' writes its log and clears it.
    ''' </summary>
    Private mProject As clsProject

    ''' <summary>
    ''' Set in Load to the entry assembly's folder plus a trailing separator, so file names are
    ''' appended to it directly.
    ''' </summary>
    Public g_ProgramDir As String = ""
    Public g_PathChar As String = Path.DirectorySeparatorChar

    Friend Const g_AppNameRegistry As String = "LRT1.2"
    Friend Const g_AppNameShort As String = "LRT"
    Friend Const g_AppNameLong As String = "LRT 1.2"
    Friend Const g_AppVersion As String = "1.2"
    Friend Const g_AppVersionDate As String = "June, 2021"

    ''' <summary>
    ''' Holds a monitor only when a new external status monitor started successfully; otherwise
    ''' stays Nothing.
    ''' </summary>
    Private pStatusMonitor As MonitorProgressStatus

    ''' <summary>
    ''' Brings a minimized window back to normal size whenever the form is activated.
    ''' </summary>
    Private Sub frmMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If Me.WindowState = FormWindowState.Minimized Then
            Me.WindowState = FormWindowState.Normal
            Me.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' The lrtini log is written beside the UCI only when both UCI and spec are loaded, but Clear
    ''' runs for any existing project.
    ''' </summary>
    Private Sub frmMain_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        If mProject IsNot Nothing Then
            If mProject.UCIIsReady AndAlso mProject.SPECIsReady Then
                mProject.WriteLogFile(Path.ChangeExtension(mProject.Name, "lrtini"))
            End If
            mProject.Clear()
        End If
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim programDll As New atcTimeseriesStatistics.atcTimeseriesStatistics
        programDll.Initialize()
        g_ProgramDir = PathNameOnly(System.Reflection.Assembly.GetEntryAssembly().Location) & g_PathChar
        Dim pathError As String = Path.Combine(g_ProgramDir, "ERROR.FIL")

        ' Removes an ERROR.FIL left in the program folder before the engine library is loaded.
        If File.Exists(pathError) Then TryDelete(pathError)
        atcUtility.modFile.ShowHelp(g_ProgramDir & "LoadReductionTool.chm")

        Try
            'force the hspf engine to be in our path
            Environment.SetEnvironmentVariable("PATH", g_ProgramDir & ";" & Environment.GetEnvironmentVariable("PATH"))
            Dim HspfEnginePath As String = Path.Combine(g_ProgramDir, "hass_ent.dll")

            ' LOAD_WITH_ALTERED_SEARCH_PATH makes Windows resolve the DLL's own dependencies from
            ' the DLL's folder; a zero handle shows a message and End terminates the application.
            Dim HspfLibrary As IntPtr = atcUtility.modFile.LoadLibraryEx(HspfEnginePath, IntPtr.Zero, atcUtility.modFile.LoadLibraryFlags.LOAD_WITH_ALTERED_SEARCH_PATH)
            If HspfLibrary = IntPtr.Zero Then
                Logger.Msg("Missing HSPF Library at install location:" & vbCrLf & HspfEnginePath)
                End
            End If
        Catch ex As Exception
        End Try
        ' The HSPF message WDM path is set before any WDM data source is opened.
        atcWDM.atcDataSourceWDM.HSPFMsgFilename = Path.Combine(g_ProgramDir, "hspfmsg.wdm")

        ' Log goes under cache\log in the program folder; a start at 14:05 gives a name ending
        ' "at14-05-LRT.log" after the yyyy-MM-dd date.
        Logger.StartToFile(g_ProgramDir & "cache\log" & g_PathChar & _
                           Format(Now, "yyyy-MM-dd") & "at" & _
                           Format(Now, "HH-mm") & "-LRT.log", False, True, False)
        Logger.Icon = Me.Icon

        If Logger.ProgressStatus Is Nothing OrElse Not TypeOf (Logger.ProgressStatus) Is MonitorProgressStatus Then
            'Only need to create new monitor if current one not the requested type
            pStatusMonitor = New MonitorProgressStatus
            ' StartMonitor gets the found StatusMonitor.exe, the log folder and this process id;
            ' on success it wraps the previous progress status as its inner one, on failure it is
            ' stopped and Logger keeps its original status.
            If pStatusMonitor.StartMonitor(atcUtility.modFile.FindFile("Find Status Monitor", "StatusMonitor.exe", "", "", False, False, 1), g_ProgramDir & "cache\log" & g_PathChar, System.Diagnostics.Process.GetCurrentProcess.Id) Then
                pStatusMonitor.InnerProgressStatus = Logger.ProgressStatus
                Logger.ProgressStatus = pStatusMonitor
                ' These strings are commands to the monitor: the window title and elapsed-time
                ' display.
                Logger.Status("LABEL TITLE LRT Status")
                Logger.Status("PROGRESS TIME ON")
                Logger.Status("")
            Else
                pStatusMonitor.StopMonitor()
                pStatusMonitor = Nothing
            End If

        End If

        Dim uciName As String = ""
        Dim specName As String = ""

        If FileExists(uciName, False, True) AndAlso FileExists(specName, False, True) Then
            Dim response As String = Logger.MsgCustomOwned("Would you like to use the previous UCI?" & vbCrLf & uciName, "Loading previous UCI", Me, "No", "Yes")
            If response = "Yes" Then
                ' BuildExtTargetDictionary must run before PopulateGrid, and the grid is enabled
                ' only when both UCI and spec report ready.
                mProject = New clsProject(uciName, specName, g_ProgramDir, 1)
                If mProject.UCIIsReady() AndAlso mProject.SPECIsReady() Then
                    mProject.BuildExtTargetDictionary()
                    grdMain.Enabled = True
                    PopulateGrid()
                Else
                    grdMain.Enabled = False
                End If
            Else
                grdMain.Enabled = False
            End If
        Else
            grdMain.Enabled = False
        End If

        ' The handler forwards this flag to mProject when one exists; the browse handlers call it
        ' again after a project loads.
        Me.chkStatus.Checked = True

        Me.Text = Me.Text & " Version " & g_AppVersion & " (" & g_AppVersionDate & ")"
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from a fresh reach endpoint grid source and resizes columns to fit;
    ''' mProject must be set before calling.
    ''' </summary>
    Private Sub PopulateGrid()
        Dim gs As atcGridSource = mProject.BuildReachEndpointGridSource
        grdMain.Initialize(gs)
        grdMain.SizeAllColumnsToContents(0, False)
        grdMain.Refresh()
    End Sub

    ''' <summary>
    ''' Runs the model only when the project reports no edits; success comes from
    ''' attNewSimulationDone, and any exception counts as failure. Success reopens outputs, records
    ''' loads tagged with the trial number, refreshes the grid and writes the report. Failure
    ''' unchecks Auto Run, which through chkAutoRun_CheckedChanged clears the project's attAutoRun
    ''' and so ends the loop in btnReduce_Click.
    ''' </summary>
    Private Sub btnCalc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCalc.Click
        If String.IsNullOrEmpty(txtUCI.Text) OrElse mProject Is Nothing Then Exit Sub

        If Not mProject Is Nothing Then
            If Not mProject.UCIIsReady Then
                Logger.Msg("UCI is not properly loaded. Unable to run model.", MsgBoxStyle.Information, "Load Reduction Simulation")
                Exit Sub
            End If
            If Not mProject.SPECIsReady Then
                Logger.Msg("Spec file is not properly loaded. Unable to run model.", MsgBoxStyle.Information, "Load Reduction Simulation")
                Exit Sub
            End If
        End If

        ' Clears all data sources held by atcDataManager before the run, so OpenOutputDataSources
        ' afterwards opens them anew.
        atcData.atcDataManager.Clear()

        If Not mProject.Edited Then
            'no changes in scenario, should just run without rebuilding scenario
            Dim result As Boolean = True
            Try
                mProject.Run(mProject.Name, IO.Path.GetDirectoryName(mProject.Name), mProject.attShowStatus)
                result = mProject.attNewSimulationDone
            Catch ex As Exception
                result = False
            End Try

            If result Then
                mProject.OpenOutputDataSources()
                mProject.RecordLoads("Compute concentrations for all rchres after trial run " & mProject.TrialCount)
                PopulateGrid()
                btnReport_Click(Nothing, Nothing)
            Else
                chkAutoRun.Checked = False
                Logger.MsgCustomOwned("HSPF Model Run Failed:" & vbCrLf & mProject.Name, "HSPF Model Failure", Me, "OK")
            End If
            If Not mProject.attAutoRun Then btnReduce.Enabled = True    'In Autorun, button state is controlled by btnReduce
        End If
    End Sub

    Private Sub btnBrowseUCI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseUCI.Click

        Dim FileOpen As OpenFileDialog = New OpenFileDialog()
        ' The last UCI path comes from saved settings; the dialog starts in its folder, falling
        ' back to C:\ when that folder no longer exists.
        Dim DialogInitialDir As String = GetSetting("JALRIBEXLoadReductionTool", "Settings", "UCI", "")
        Dim initPath As String = "C:\"

        If Not String.IsNullOrEmpty(DialogInitialDir) Then
            initPath = Path.GetDirectoryName(DialogInitialDir)
            If Not Directory.Exists(initPath) Then initPath = "C:\"
        End If
        With FileOpen
            .Title = "Open File Dialog"
            .InitialDirectory = initPath
            .Filter = "UCI files (*.uci)|*.uci|All files (*.*)|*.*"
            If .ShowDialog() = DialogResult.OK Then
                DialogInitialDir = .FileName
            Else
                Exit Sub
            End If
        End With

        ' The spec is expected beside the UCI with the same base name, e.g. C:\m\basin.uci gives
        ' C:\m\basin.lrtspec.
        Dim specName As String = Path.ChangeExtension(DialogInitialDir, ".lrtspec")

        txtUCI.Text = DialogInitialDir
        Dim pathError As String = Path.Combine(Path.GetDirectoryName(DialogInitialDir), "ERROR.FIL")

        If File.Exists(pathError) Then TryDelete(pathError)
        ' Any previous project is cleared before a new one replaces it.
        If Not mProject Is Nothing Then
            mProject.Clear()
            mProject = Nothing
        End If
        mProject = New clsProject(DialogInitialDir, specName, g_ProgramDir, 1)
        ' The project takes the current Auto Run state at creation, since the checkbox handler
        ' only updates an existing project.
        mProject.attAutoRun = chkAutoRun.Checked
        If mProject.UCIIsReady Then
            ' Runs whenever the UCI is ready, even if the spec then fails, so Browse Spec can load
            ' a spec later.
            mProject.BuildExtTargetDictionary()
            If mProject.SPECIsReady Then
                mProject.ApplySpecs()
                mProject.RecordLoads("Compute initial concentrations for all rchres.")
                mProject.CheckIniNew()
                ' When TrialCountStart is above 1 the user may resume; Yes sets TrialCount to it,
                ' No leaves TrialCount as the project set it.
                If mProject.TrialCountStart > 1 Then
                    Dim response As String = Logger.MsgCustomOwned("Continue from last trial run #" & mProject.TrialCountStart & "?", "Continue previous session or restart", Me, "Yes", "No")
                    If response = "Yes" Then
                        mProject.TrialCount = mProject.TrialCountStart
                    End If
                End If
                grdMain.Enabled = True
                PopulateGrid()
                txtSpec.Text = specName
                ' Browse Spec stays disabled once a spec is loaded and is enabled again only when
                ' the spec or UCI fails.
                btnBrowseSpec.Enabled = False
                ' Called directly to push the Show Status flag into the new project.
                chkStatus_CheckedChanged(Nothing, Nothing)
                ' Saved paths become the starting folders of the next browse dialogs.
                SaveSetting("JALRIBEXLoadReductionTool", "Settings", "LRTSPEC", mProject.attSpec.attFilename)
            Else
                Logger.Msg("Specification file is not ready. Result grid is not activiated.")
                btnBrowseSpec.Enabled = True
                grdMain.Enabled = False
            End If
            SaveSetting("JALRIBEXLoadReductionTool", "Settings", "UCI", mProject.Name)
            Logger.Status("HIDE")
        Else
            btnBrowseSpec.Enabled = True
            grdMain.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Requires a project whose UCI is ready, then performs the same spec steps as Browse UCI on
    ''' the chosen file.
    ''' </summary>
    Private Sub btnBrowseSpec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseSpec.Click
        If mProject Is Nothing Then
            Logger.Msg("Must load HSPF UCI file first.")
            Exit Sub
        End If

        If Not mProject.UCIIsReady Then
            Logger.Msg("Must load HSPF UCI file first.")
            btnBrowseSpec.Enabled = True
            grdMain.Enabled = False
            Exit Sub
        End If

        Dim FileOpen As OpenFileDialog = New OpenFileDialog()
        Dim DialogInitialDir As String = GetSetting("JALRIBEXLoadReductionTool", "Settings", "LRTSPEC", "")
        Dim initPath As String = "C:\"

        If Not String.IsNullOrEmpty(DialogInitialDir) Then
            initPath = Path.GetDirectoryName(DialogInitialDir)
            If Not Directory.Exists(initPath) Then initPath = "C:\"
        End If
        With FileOpen
            .Title = "Open File Dialog"
            .InitialDirectory = initPath
            .Filter = "Spec files (*.lrtspec)|*.lrtspec|All files (*.*)|*.*"
            If .ShowDialog() = DialogResult.OK Then
                DialogInitialDir = .FileName
            Else
                Exit Sub
            End If
        End With

        txtSpec.Text = DialogInitialDir
        ' OpenSpec returns whether the spec loaded; only then are specs applied and loads
        ' recorded.
        If mProject.OpenSpec(DialogInitialDir) Then
            mProject.ApplySpecs()
            mProject.RecordLoads("Compute initial concentrations for all rchres.")
            mProject.CheckIniNew()
            If mProject.TrialCountStart > 1 Then
                Dim response As String = Logger.MsgCustomOwned("Continue from last trial run #" & mProject.TrialCountStart & "?", "Continue previous session or restart", Me, "Yes", "No")
                If response = "Yes" Then
                    mProject.TrialCount = mProject.TrialCountStart
                End If
            End If
            grdMain.Enabled = True
            PopulateGrid()
            txtSpec.Text = DialogInitialDir
            btnBrowseSpec.Enabled = False
            chkStatus_CheckedChanged(Nothing, Nothing)
            SaveSetting("JALRIBEXLoadReductionTool", "Settings", "LRTSPEC", DialogInitialDir)
        Else
            Logger.Msg("Specification file is not ready. Result grid is not activiated.")
            btnBrowseSpec.Enabled = True
            grdMain.Enabled = False
        End If
        Logger.Status("HIDE")
    End Sub

    Private Sub btnReduce_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReduce.Click
        If mProject Is Nothing OrElse (Not mProject Is Nothing AndAlso Not mProject.UCIIsReady) Then
            Logger.Msg("UCI is not properly loaded. Unable to apply BMP.", MsgBoxStyle.Information, "Load Reduction")
            Exit Sub
        End If
        If mProject Is Nothing OrElse (Not mProject Is Nothing AndAlso Not mProject.SPECIsReady) Then
            Logger.Msg("Spec file is not properly loaded. Unable to apply BMP.", MsgBoxStyle.Information, "Load Reduction")
            Exit Sub
        End If
        ' BMPs are applied only after the project's flow ranges pass their check.
        If Not mProject.CheckFlowRanges Then
            Logger.Msg("There are problems with flow ranges specification." & vbCrLf & _
            "Please check the log file in the cache folder under the installation directory for error messages and correct flow ranges before proceed.", MsgBoxStyle.Information, "Load Reduction")
            Exit Sub
        End If

        If mProject.attAutoRun Then
            Dim StopAutoRun As Boolean = False
            Dim AbnormalStop As Boolean = False

            While True
                ' Stops at the limit: with MaxRun 50 and TrialCountStart 1, the prompt appears
                ' once TrialCount exceeds 51; adding 20 runs raises MaxRun to 70 and the loop
                ' continues.
                If mProject.TrialCount > (mProject.attSpec.MaxRun + mProject.TrialCountStart) Then
                    Dim response As String = Logger.MsgCustomOwned("Maximum number of trial runs (" & mProject.attSpec.MaxRun & ") exceeded." & vbCrLf & _
                                                       "Would you like to have more runs?", "Max Run Exceeded", Nothing, "Yes", "No")
                    If response = "Yes" Then
                        Dim argForm As New atcUtility.frmArgs
                        Dim aTmp As New atcCollection
                        With aTmp
                            .Add("Additional Runs", "50")
                        End With
                        Dim ok As Boolean = argForm.AskUser("Specify", aTmp)
                        If ok Then
                            Dim extraRuns As Integer = 0
                            Integer.TryParse(CStr(aTmp.ItemByKey("Additional Runs")), extraRuns)
                            ' Zero, a negative count or text that is no number ends auto run
                            ' instead of extending it.
                            If extraRuns > 0 Then
                                mProject.attSpec.MaxRun += extraRuns
                            Else
                                StopAutoRun = True
                                Logger.Msg("Auto-Run is not extended.")
                                Exit While
                            End If
                        Else
                            StopAutoRun = True
                            Logger.Msg("Extending auto-run is cancelled.")
                            Exit While
                        End If
                    ElseIf response = "No" Then
                        StopAutoRun = True
                        Exit While
                    End If
                End If
                ' False from SetupBMPs means no BMP is left to apply, which ends the loop with the
                ' "Finished BMP applications" message.
                If mProject.SetupBMPs Then
                    ' Each trial runs the model through btnCalc_Click; a failed run leaves
                    ' attNewSimulationDone false and ends the loop.
                    btnCalc_Click(Nothing, Nothing)
                    If mProject.attNewSimulationDone Then
                        btnReport_Click(Nothing, Nothing)
                        Logger.Status("Finished Trial Run #" & mProject.TrialCount)
                    Else
                        Logger.Status("Model Trial Run #" & mProject.TrialCount & " is stopped.")
                        Exit While
                    End If
                Else
                    'no more BMP to apply
                    AbnormalStop = True
                    Exit While
                End If
                ' Unchecking Auto Run during the loop, by the user or by a failed run, ends it
                ' after the current trial.
                If Not mProject.attAutoRun Then Exit While
            End While
            ' User-chosen stops at the run limit show no further message; running out of BMPs and
            ' other interruptions each show their own.
            If AbnormalStop Then
                Logger.MsgCustomOwned("Finished BMP applications.", "Done", Me, "OK")
            ElseIf Not StopAutoRun Then
                Logger.MsgCustomOwned("Auto run stopped.", "Auto Run Interrupted", Me, "OK")
            End If
            Logger.Status("HIDE")
        Else
            'single BMP application for each activation of this button
            btnReduce.Enabled = False
            ' On success only Run Model is enabled, so each manual trial alternates between Apply
            ' BMP and Run Model.
            If mProject.SetupBMPs Then
                btnCalc.Enabled = True
                btnReduce.Enabled = False
            Else
                btnCalc.Enabled = False
                btnReduce.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes a template spec beside the UCI, e.g. basin.uci gives basin_template.lrtspec, after
    ''' the user edits defaults of 50 runs, 20% tolerance, 0.9 maximum BMPRAC and the overapply
    ''' check off.
    ''' </summary>
    Private Sub btnSpec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSpec.Click

        If Not mProject Is Nothing AndAlso Not mProject.attListRchres Is Nothing AndAlso mProject.attListRchres.Count > 0 Then
            Dim dirLocal As String = IO.Path.GetDirectoryName(mProject.Name)
            Dim specName As String = ""
            Dim baseName As String = IO.Path.GetFileNameWithoutExtension(mProject.Name)

            specName = IO.Path.Combine(dirLocal, baseName & "_template.lrtspec")

            Dim argForm As New atcUtility.frmArgs
            Dim aTmp As New atcCollection
            With aTmp
                .Add("Maximum Run", "50")
                .Add("Tolerance% (0-100%)", "20")
                .Add("Maximum BMPRAC (>0 and <=1)", "0.9")
                Dim defaultWarning As Boolean = False
                .Add("Ignore Overapply BMP Check", defaultWarning)
            End With
            Dim ok As Boolean = argForm.AskUser("Specify", aTmp)
            ' The file is written only if the user confirmed the dialog; the messages separate a
            ' cancelled dialog from a failed write.
            If ok AndAlso mProject.WriteSpecFile(specName, aTmp) Then
                Logger.Msg("Spec file is created: " & vbCrLf & specName)
            Else
                If ok Then
                    Logger.Msg("Creating spec file failed: " & vbCrLf & specName)
                Else
                    Logger.Msg("Creating spec file is cancelled.")
                End If
            End If
        Else
            Logger.Msg("Need to open project UCI first.")
        End If
        Logger.Status("HIDE")
    End Sub

    ''' <summary>
    ''' The report goes beside the UCI with extension rpt; its result messages are suppressed while
    ''' Auto Run is checked, so the auto-run loop shows no dialog per trial.
    ''' </summary>
    Private Sub btnReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReport.Click
        If Not mProject Is Nothing AndAlso mProject.UCIIsReady AndAlso mProject.SPECIsReady Then
            If Not mProject.attListRchres Is Nothing AndAlso mProject.attListRchres.Count > 0 Then
                Dim dirLocal As String = IO.Path.GetDirectoryName(mProject.Name)
                Dim reportName As String = IO.Path.ChangeExtension(mProject.Name, "rpt")
                Dim realAutoRun As Boolean
                If chkAutoRun.Checked Then
                    realAutoRun = True
                Else
                    realAutoRun = False
                End If

                ' The Auto Run checkbox state, not the project flag, is passed to WriteReportFile.
                If mProject.WriteReportFile(reportName, realAutoRun) Then
                    If Not realAutoRun Then
                        Logger.Msg("Report file is created: " & vbCrLf & reportName)
                    End If
                Else
                    If Not realAutoRun Then
                        Logger.Msg("Creating report file failed: " & vbCrLf & reportName)
                    End If
                End If
            Else
                Logger.Msg("Need to open project UCI first.")
            End If
            Logger.Status("HIDE")
        Else
            Logger.Msg("Either UCI file or Spec file is not properly loaded. Unable to write report.")
        End If
    End Sub

    Private Sub chkAutoRun_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAutoRun.CheckedChanged
        If chkAutoRun.Checked Then
            btnCalc.Enabled = False
            ' The flag is only pushed to a project that already exists; a project created later
            ' takes it when its UCI loads. Run Model is disabled whenever Auto Run is checked, so
            ' runs then start only from Apply BMP.
            If Not mProject Is Nothing Then
                mProject.attAutoRun = True
            End If
        Else
            btnCalc.Enabled = True
            If Not mProject Is Nothing Then
                mProject.attAutoRun = False
            End If
        End If
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        ' Both the Help button and the F1 key open the same help page.
        atcUtility.modFile.ShowHelp("Cover.html")
    End Sub

    Private Sub frm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyValue = Keys.F1 Then atcUtility.modFile.ShowHelp("Cover.html")
    End Sub

    Private Sub chkStatus_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkStatus.CheckedChanged
        ' Stored on the project and passed as attShowStatus to each model run.
        If mProject IsNot Nothing Then mProject.attShowStatus = chkStatus.Checked
    End Sub
End Class
