' Stand-in for the simulation engine WinHspfLt.exe (arguments: [-1 -1] <uci> /nosendfeedback).
' It is not the real engine: it reads the UCI, takes each land segment's flow and loads per unit
' area from its EXT SOURCES datasets and routes them by the SCHEMATIC and NETWORK area factors, in
' OPN SEQUENCE order, through each BMPRAC (removing its fraction of each load) into the reaches,
' adding upstream outflow and point sources (EXT SOURCES into RCHRES, times MFACT). Each reach's
' EXT TARGETS datasets are written: FLOW as the summed flow, other constituents as load over flow.
Imports atcData
Imports atcUCI
Imports atcWDM

Module WinHspfLt
    Private pFiles As New Dictionary(Of String, String)
    Private pSources As New Dictionary(Of String, atcDataSourceWDM)
    Private pStart As Double = -1

    Function Main(ByVal aArgs() As String) As Integer
        Dim lUciName As String = aArgs.LastOrDefault(Function(aArg) File.Exists(aArg))
        If lUciName Is Nothing Then Return 2
        lUciName = Path.GetFullPath(lUciName)
        Dim lUci As New HspfUci
        lUci.FastReadUciForStarter(New HspfMsg, lUciName)
        For lIndex As Integer = 0 To lUci.FilesBlock.Count - 1
            pFiles(lUci.FilesBlock.Value(lIndex).Typ) = Path.Combine(Path.GetDirectoryName(lUciName), lUci.FilesBlock.Value(lIndex).Name.Trim)
        Next
        If Not pFiles.ContainsKey("MESSU") Then Return 2
        ' In this stub the MESSU file gets only the job start and end lines, the name of each
        ' RCHRES and BMPRAC as it is routed, and any error. HSPF writes a full run echo there.
        Using lEcho As New StreamWriter(pFiles("MESSU"), False)
            lEcho.WriteLine(" START OF JOB: " & lUciName)
            Try
                Dim lOut As New Dictionary(Of HspfOperation, Dictionary(Of String, Double()))
                For Each lConnection As HspfConnection In lUci.Connections
                    If lConnection.Typ = 1 AndAlso lConnection.Target.Opn IsNot Nothing Then
                        If Not lOut.ContainsKey(lConnection.Target.Opn) Then lOut(lConnection.Target.Opn) = New Dictionary(Of String, Double())
                        AddSeries(lOut(lConnection.Target.Opn), lConnection.Target.Member, Dataset(lConnection.Source), lConnection.MFact)
                    End If
                Next
                For Each lOperation As HspfOperation In lUci.OpnSeqBlock.Opns
                    If lOperation.Name <> "RCHRES" AndAlso lOperation.Name <> "BMPRAC" Then Continue For
                    lEcho.WriteLine(" " & lOperation.Name & " " & lOperation.Id)
                    Dim lIn As New Dictionary(Of String, Double())
                    For Each lConnection As HspfConnection In lOperation.Sources
                        If lConnection.Source.Opn Is Nothing Then
                            AddSeries(lIn, lConnection.Source.Member, Dataset(lConnection.Source), lConnection.MFact)
                        ElseIf lOut.ContainsKey(lConnection.Source.Opn) Then
                            For Each lMember As String In lOut(lConnection.Source.Opn).Keys
                                AddSeries(lIn, lMember, lOut(lConnection.Source.Opn)(lMember), lConnection.MFact)
                            Next
                        Else
                            Throw New ApplicationException(lConnection.Source.VolName & " " & lConnection.Source.VolId & " has no output ahead of " & lOperation.Name & " " & lOperation.Id)
                        End If
                    Next
                    For lIndex As Integer = 0 To lOperation.Removal.Count - 1
                        Dim lMember As String = lOperation.Removal.Keys(lIndex)
                        If lIn.ContainsKey(lMember) AndAlso lMember <> "FLOW" Then AddSeries(lIn, lMember, lIn(lMember).ToArray, -lOperation.Removal.ItemByIndex(lIndex))
                    Next
                    lOut(lOperation) = lIn
                Next
                Dim lVolumes As New Dictionary(Of String, List(Of String))
                For Each lConnection As HspfConnection In lUci.Connections
                    If lConnection.Typ <> 4 Then Continue For
                    Dim lData As Dictionary(Of String, Double()) = lOut(lConnection.Source.Opn)
                    Dim lMember As String = lConnection.Target.Member
                    If Not lData.ContainsKey(lMember) OrElse Not lData.ContainsKey("FLOW") Then Throw New ApplicationException("No " & lMember & " reaches RCHRES " & lConnection.Source.VolId)
                    Dim lValues As New List(Of String)
                    For lDay As Integer = 0 To lData("FLOW").Length - 1
                        Dim lFlow As Double = lData("FLOW")(lDay)
                        Dim lValue As Double = If(lMember = "FLOW", lFlow, If(lFlow > 0, lData(lMember)(lDay) / lFlow, 0.0))
                        lValues.Add((lValue * lConnection.MFact).ToString("G6", Globalization.CultureInfo.InvariantCulture))
                    Next
                    If Not lVolumes.ContainsKey(lConnection.Target.VolName) Then lVolumes(lConnection.Target.VolName) = New List(Of String) From {"*** datasets written by the WinHspfLt stand-in"}
                    lVolumes(lConnection.Target.VolName).Add(lConnection.Target.VolId & vbTab & lMember & vbTab & Date.FromOADate(pStart).ToString("yyyy\/MM\/dd") & vbTab & String.Join(vbTab, lValues))
                Next
                For Each lVolume As String In lVolumes.Keys
                    ' Each target volume is written as a tab-delimited text file over the file
                    ' that the FILES block names, one line per dataset. HSPF writes EXT TARGETS
                    ' into datasets inside the WDM file.
                    File.WriteAllLines(pFiles(lVolume), lVolumes(lVolume))
                Next
                lEcho.WriteLine(" END OF JOB")
                Return 0
            Catch lEx As Exception
                lEcho.WriteLine(" ERROR: " & lEx.Message)
                lEcho.WriteLine(" The RUN has been terminated.")
                Return 1
            End Try
        End Using
    End Function

    Private Function Dataset(ByVal aSource As HspfSrcTar) As Double()
        If Not pSources.ContainsKey(aSource.VolName) Then
            pSources(aSource.VolName) = New atcDataSourceWDM
            If Not pFiles.ContainsKey(aSource.VolName) OrElse Not pSources(aSource.VolName).Open(pFiles(aSource.VolName)) Then Throw New ApplicationException("Cannot open " & aSource.VolName)
        End If
        Dim lTs As atcTimeseries = pSources(aSource.VolName).DataSets.FindData("ID", aSource.VolId)(0)
        If lTs Is Nothing Then Throw New ApplicationException("Dataset " & aSource.VolName & " " & aSource.VolId & " not found")
        If pStart < 0 Then pStart = lTs.Dates.Values(0)
        Return lTs.Values.Skip(1).ToArray
    End Function

    Private Sub AddSeries(ByVal aTo As Dictionary(Of String, Double()), ByVal aMember As String, ByVal aValues() As Double, ByVal aFactor As Double)
        If Not aTo.ContainsKey(aMember) Then aTo(aMember) = New Double(aValues.Length - 1) {}
        If aTo(aMember).Length <> aValues.Length Then Throw New ApplicationException("Datasets of different lengths for " & aMember)
        For lDay As Integer = 0 To aValues.Length - 1
            aTo(aMember)(lDay) += aValues(lDay) * aFactor
        Next
    End Sub
End Module
