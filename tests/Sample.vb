<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Copies of the sample model in stubs/sample, opened the way frmMain opens a model.</summary>
Public Module Sample
    ''' <summary>
    ''' Trimming before appending leaves exactly one trailing separator, so names can be joined to
    ''' it directly, as with the engine executable below.
    ''' </summary>
    Public ReadOnly ProgramDir As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar

    ''' <summary>
    ''' Runs once, before the module's first member is used, so the statistics library is
    ''' initialized before any test opens a project.
    ''' </summary>
    Sub New()
        Call New atcTimeseriesStatistics.atcTimeseriesStatistics().Initialize()
    End Sub

    ''' <summary>A new folder holding the sample model and its base output, made by the engine.</summary>
    Public Function CopySample(Optional ByVal aWithSpec As Boolean = True) As String
        Dim lSampleDir As String = ProgramDir
        ' Walks up from the program folder, one parent at a time, until a folder containing
        ' stubs/sample is found.
        While Not Directory.Exists(Path.Combine(lSampleDir, "stubs", "sample"))
            lSampleDir = Path.GetDirectoryName(lSampleDir.TrimEnd(Path.DirectorySeparatorChar))
        End While
        ' A fresh GUID-named temp folder per call keeps each test's files apart.
        Dim lDir As String = Path.Combine(Path.GetTempPath(), "lrt" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(lDir)
        For Each lName As String In {"basin.uci", "basin_in.wdm", "basin.lrtspec"}
            ' With aWithSpec False only basin.uci and basin_in.wdm are copied, so no spec sits
            ' beside the UCI.
            If aWithSpec OrElse lName <> "basin.lrtspec" Then File.Copy(Path.Combine(lSampleDir, "stubs", "sample", lName), Path.Combine(lDir, lName))
        Next
        Dim lUci As String = Path.Combine(lDir, "basin.uci")
        ' Waiting for exit ensures the engine's base output exists before the path is returned.
        Process.Start(New ProcessStartInfo(ProgramDir & "WinHspfLt.exe", "-1 -1 " & lUci & " /nosendfeedback") With {.UseShellExecute = False, .WorkingDirectory = lDir}).WaitForExit()
        Return lUci
    End Function

    ''' <summary>Opens the UCI and the spec beside it as btnBrowseUCI_Click does.</summary>
    Public Function OpenProject(ByVal aUci As String, Optional ByVal aSpec As String = "") As LoadReductionTool.clsProject
        ' An empty aSpec selects the spec beside the UCI, e.g. basin.uci gives basin.lrtspec.
        Dim lProject As New LoadReductionTool.clsProject(aUci, If(aSpec = "", Path.ChangeExtension(aUci, ".lrtspec"), aSpec), ProgramDir, 1)
        lProject.BuildExtTargetDictionary()
        ' Specs are applied, loads recorded and initial values checked, in that order, only when
        ' the spec is ready.
        If lProject.SPECIsReady Then
            lProject.ApplySpecs()
            lProject.RecordLoads("Compute initial concentrations for all rchres.")
            lProject.CheckIniNew()
        End If
        Return lProject
    End Function

    Public Function Load(ByVal aProject As LoadReductionTool.clsProject, ByVal aReach As Integer, ByVal aConstituent As String) As LoadReductionTool.clsLoadScenario
        ' Finds the reach by number, then its load scenario by constituent name.
        Return CType(aProject.attListRchres.ItemByKey(aReach), LoadReductionTool.clsReach).attLoads.ItemByKey(aConstituent)
    End Function
End Module
