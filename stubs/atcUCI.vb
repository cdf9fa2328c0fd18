' Stand-in for the atcUCI library: reads and writes the text UCI blocks the program uses (FILES,
' OPN SEQUENCE, SCHEMATIC, NETWORK, EXT SOURCES, EXT TARGETS and the BMPRAC removal table) and
' keeps every other block's text as it was. Column layouts are in stubs/README.md.
Imports atcUtility

Namespace atcUCI

    ''' <summary>The message file; this stand-in only needs it to be there.</summary>
    Public Class HspfMsg
        Public Sub Open(ByVal aFilename As String)
            ' Only the file's existence is checked here and nothing is read from it, whereas the
            ' real HspfMsg loads the HSPF message data that the library uses to know each UCI
            ' block's tables and fields.
            If Not File.Exists(aFilename) Then Throw New FileNotFoundException("Message file not found", aFilename)
        End Sub
    End Class

    Public Class HspfFile
        Public Typ As String
        Public Unit As Integer
        Public Name As String
    End Class

    Public Class HspfFilesBlk
        Private pFiles As New List(Of HspfFile)

        Public ReadOnly Property Count As Integer
            Get
                Return pFiles.Count
            End Get
        End Property

        Public ReadOnly Property Value(ByVal aIndex As Integer) As HspfFile
            Get
                Return pFiles(aIndex)
            End Get
        End Property

        Friend Sub Add(ByVal aFile As HspfFile)
            pFiles.Add(aFile)
        End Sub
    End Class

    Public Class HspfSrcTar
        Public VolName As String = ""
        Public VolId As Integer
        Public Opn As HspfOperation
        Public Group As String = ""
        Public Member As String = ""
        Public MemSub1 As Integer
        Public MemSub2 As Integer
    End Class

    ''' <summary>Typ: 1 EXT SOURCES, 2 NETWORK, 3 SCHEMATIC (mass-link), 4 EXT TARGETS.</summary>
    Public Class HspfConnection
        Public Typ As Integer
        Public MassLink As Integer
        Public MFact As Double = 1.0
        Public Source As New HspfSrcTar
        Public Target As New HspfSrcTar
        Friend Line As String
    End Class

    Public Class HspfPointSource
        Inherits HspfConnection
        Public AssocOperationId As Integer
    End Class

    Public Class HspfOperation
        Public Name As String
        Public Id As Integer
        Public Sources As New atcCollection
        Public Targets As New atcCollection
        ''' <summary>BMPRAC only: removal fraction keyed by constituent.</summary>
        Public Removal As New atcCollection
    End Class

    Public Class HspfOpnBlk
        Public Name As String
        Public Ids As New atcCollection

        Public Function OperFromId(ByVal aId As Integer) As HspfOperation
            For Each lOperation As HspfOperation In Ids
                If lOperation.Id = aId Then Return lOperation
            Next
            Return Nothing
        End Function
    End Class

    Public Class HspfOpnSeqBlk
        Public Opns As New List(Of HspfOperation)
        Friend Header As String = "    INGRP              INDELT 24:00"
    End Class

    Public Class HspfUci
        Public Name As String = ""
        Public Edited As Boolean
        Public Connections As New atcCollection
        Public PointSources As New atcCollection
        Public FilesBlock As New HspfFilesBlk
        Public OpnSeqBlock As New HspfOpnSeqBlk
        Private pOpnBlks As New Dictionary(Of String, HspfOpnBlk)
        Private pText As New List(Of String) 'other lines as read; "<<NAME>>" marks a block written from the objects
        Private Shared ReadOnly pBlocks() As String = {"FILES", "OPN SEQUENCE", "SCHEMATIC", "NETWORK", "EXT SOURCES", "EXT TARGETS", "BMPRAC"}
        'the block of each connection type (Typ is the index)
        Private Shared ReadOnly pConnectionBlocks() As String = {"", "EXT SOURCES", "NETWORK", "SCHEMATIC", "EXT TARGETS"}
        'start and length of: source volume, id, group, member, sub1, sub2, factor, target volume, id, group, member, sub1, sub2
        Private Shared ReadOnly pColumns As New Dictionary(Of String, Integer()) From {
            {"EXT SOURCES", {0, 6, 6, 4, 0, 0, 11, 6, 17, 2, 0, 0, 28, 10, 43, 6, 49, 4, 58, 6, 65, 6, 71, 2, 73, 2}},
            {"NETWORK", {0, 6, 6, 4, 11, 6, 18, 6, 24, 2, 26, 2, 28, 10, 43, 6, 49, 4, 58, 6, 65, 6, 71, 2, 73, 2}},
            {"EXT TARGETS", {0, 6, 6, 4, 11, 6, 18, 6, 24, 2, 26, 2, 28, 10, 43, 6, 49, 4, 0, 0, 54, 6, 0, 0, 0, 0}}}

        ''' <summary>The block of that operation type; an empty one for a type the UCI lacks.</summary>
        Public ReadOnly Property OpnBlks(ByVal aName As String) As HspfOpnBlk
            Get
                If Not pOpnBlks.ContainsKey(aName) Then pOpnBlks(aName) = New HspfOpnBlk With {.Name = aName}
                Return pOpnBlks(aName)
            End Get
        End Property

        Public Sub FastReadUciForStarter(ByVal aMsg As HspfMsg, ByVal aFilename As String)
            Name = aFilename
            Dim lLines() As String = File.ReadAllLines(aFilename)
            Dim lIndex As Integer = 0
            While lIndex < lLines.Length
                Dim lBlock As String = lLines(lIndex).TrimEnd
                If Array.IndexOf(pBlocks, lBlock) >= 0 Then
                    pText.Add("<<" & lBlock & ">>")
                    lIndex += 1
                    While lIndex < lLines.Length AndAlso lLines(lIndex).Trim <> "END " & lBlock
                        If lLines(lIndex).Contains("***") Then
                            pText.Add(lLines(lIndex))
                        ElseIf lLines(lIndex).Trim <> "" Then
                            ReadLine(lBlock, lLines(lIndex))
                        End If
                        lIndex += 1
                    End While
                Else
                    pText.Add(lLines(lIndex))
                End If
                lIndex += 1
            End While
            For Each lConnection As HspfConnection In Connections.Cast(Of HspfConnection).Concat(PointSources.Cast(Of HspfConnection))
                For Each lEnd As HspfSrcTar In {lConnection.Source, lConnection.Target}
                    If pOpnBlks.ContainsKey(lEnd.VolName) Then lEnd.Opn = pOpnBlks(lEnd.VolName).OperFromId(lEnd.VolId)
                Next
                If lConnection.Source.Opn IsNot Nothing Then lConnection.Source.Opn.Targets.Add(lConnection)
                If lConnection.Target.Opn IsNot Nothing Then lConnection.Target.Opn.Sources.Add(lConnection)
            Next
        End Sub

        Private Sub ReadLine(ByVal aBlock As String, ByVal aLine As String)
            Dim lTokens() As String = aLine.Split(New Char() {" "c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
            Select Case aBlock
                Case "FILES"
                    FilesBlock.Add(New HspfFile With {.Typ = lTokens(0), .Unit = CInt(lTokens(1)), .Name = aLine.Substring(aLine.IndexOf(lTokens(1), lTokens(0).Length) + lTokens(1).Length).Trim})
                Case "OPN SEQUENCE"
                    If lTokens(0) = "INGRP" Then OpnSeqBlock.Header = aLine
                    If lTokens.Length = 2 AndAlso IsNumeric(lTokens(1)) Then
                        Dim lOperation As New HspfOperation With {.Name = lTokens(0), .Id = CInt(lTokens(1))}
                        OpnSeqBlock.Opns.Add(lOperation)
                        OpnBlks(lOperation.Name).Ids.Add(lOperation)
                    End If
                Case "SCHEMATIC"
                    Dim lConnection As New HspfConnection With {.Typ = 3, .MFact = Double.Parse(lTokens(2), CultureInfo.InvariantCulture), .MassLink = CInt(lTokens(5))}
                    lConnection.Source.VolName = lTokens(0) : lConnection.Source.VolId = CInt(lTokens(1))
                    lConnection.Target.VolName = lTokens(3) : lConnection.Target.VolId = CInt(lTokens(4))
                    Connections.Add(lConnection)
                Case "BMPRAC"
                    If lTokens.Length = 3 AndAlso IsNumeric(lTokens(0)) Then
                        Dim lOperation As HspfOperation = OpnBlks("BMPRAC").OperFromId(CInt(lTokens(0)))
                        If lOperation IsNot Nothing Then lOperation.Removal.ItemByKey(lTokens(1)) = Double.Parse(lTokens(2), CultureInfo.InvariantCulture)
                    End If
                Case Else
                    Dim lConnection As HspfConnection = If(aBlock = "EXT SOURCES" AndAlso Field(aLine, aBlock, 7) = "RCHRES", New HspfPointSource, New HspfConnection)
                    lConnection.Typ = Array.IndexOf(pConnectionBlocks, aBlock)
                    lConnection.Line = aLine
                    Dim lEnd As HspfSrcTar = lConnection.Source
                    For lField As Integer = 0 To 12
                        If lField = 7 Then lEnd = lConnection.Target
                        Dim lText As String = Field(aLine, aBlock, lField)
                        Select Case lField Mod 7
                            Case 0 : lEnd.VolName = lText
                            Case 1 : lEnd.VolId = Val(lText)
                            Case 2 : lEnd.Group = lText
                            Case 3 : lEnd.Member = lText
                            Case 4 : lEnd.MemSub1 = Val(lText)
                            Case 5 : lEnd.MemSub2 = Val(lText)
                            Case 6 : If lText <> "" Then lConnection.MFact = Double.Parse(lText, CultureInfo.InvariantCulture)
                        End Select
                    Next
                    If TypeOf lConnection Is HspfPointSource Then
                        CType(lConnection, HspfPointSource).AssocOperationId = lConnection.Target.VolId
                        PointSources.Add(lConnection)
                    Else
                        Connections.Add(lConnection)
                    End If
            End Select
        End Sub

        Private Shared Function Field(ByVal aLine As String, ByVal aBlock As String, ByVal aField As Integer) As String
            Dim lStart As Integer = pColumns(aBlock)(2 * aField)
            Dim lLength As Integer = pColumns(aBlock)(2 * aField + 1)
            If lLength = 0 OrElse lStart >= aLine.Length Then Return ""
            Return aLine.Substring(lStart, Math.Min(lLength, aLine.Length - lStart)).Trim
        End Function

        ''' <summary>Writes the UCI to Name and clears Edited.</summary>
        Public Sub Save()
            Dim lText As New System.Text.StringBuilder
            Dim lBlock As String = ""
            For Each lLine As String In pText
                If lBlock <> "" AndAlso Not lLine.Contains("***") Then
                    WriteBlock(lText, lBlock)
                    lBlock = ""
                End If
                If lLine = "END RUN" AndAlso Not pText.Contains("<<BMPRAC>>") AndAlso OpnBlks("BMPRAC").Ids.Count > 0 Then
                    lText.AppendLine("BMPRAC")
                    WriteBlock(lText, "BMPRAC")
                End If
                If lLine.StartsWith("<<") Then
                    lBlock = lLine.Trim("<"c, ">"c)
                    lText.AppendLine(lBlock)
                Else
                    lText.AppendLine(lLine)
                End If
            Next
            If lBlock <> "" Then WriteBlock(lText, lBlock)
            File.WriteAllText(Name, lText.ToString)
            Edited = False
        End Sub

        Private Sub WriteBlock(ByVal aText As System.Text.StringBuilder, ByVal aBlock As String)
            Select Case aBlock
                Case "FILES"
                    For lIndex As Integer = 0 To FilesBlock.Count - 1
                        aText.AppendLine(FilesBlock.Value(lIndex).Typ.PadRight(10) & FilesBlock.Value(lIndex).Unit.ToString.PadLeft(3) & "   " & FilesBlock.Value(lIndex).Name)
                    Next
                Case "OPN SEQUENCE"
                    aText.AppendLine(OpnSeqBlock.Header)
                    For Each lOperation As HspfOperation In OpnSeqBlock.Opns
                        aText.AppendLine("      " & lOperation.Name.PadRight(6) & lOperation.Id.ToString.PadLeft(8))
                    Next
                    aText.AppendLine("    END INGRP")
                Case "BMPRAC"
                    aText.AppendLine("  REMOVAL")
                    For Each lOperation As HspfOperation In OpnBlks("BMPRAC").Ids
                        For lIndex As Integer = 0 To lOperation.Removal.Count - 1
                            aText.AppendLine(lOperation.Id.ToString.PadLeft(5) & " " & CStr(lOperation.Removal.Keys(lIndex)).PadRight(12) & CDbl(lOperation.Removal.ItemByIndex(lIndex)).ToString("0.00000", CultureInfo.InvariantCulture).PadLeft(10))
                        Next
                    Next
                    aText.AppendLine("  END REMOVAL")
                Case "SCHEMATIC"
                    For Each lConnection As HspfConnection In Connections
                        If lConnection.Typ <> 3 Then Continue For
                        With lConnection
                            aText.AppendLine(.Source.VolName.PadRight(6) & .Source.VolId.ToString.PadLeft(4) & .MFact.ToString("0.####", CultureInfo.InvariantCulture).PadLeft(28) & "     " & .Target.VolName.PadRight(6) & .Target.VolId.ToString.PadLeft(4) & .MassLink.ToString.PadLeft(7))
                        End With
                    Next
                Case Else
                    For Each lConnection As HspfConnection In Connections.Cast(Of HspfConnection).Concat(PointSources.Cast(Of HspfConnection))
                        If lConnection.Typ <> Array.IndexOf(pConnectionBlocks, aBlock) Then Continue For
                        Dim lLine As String = lConnection.Line.PadRight(38)
                        If Val(lLine.Substring(28, 10)) <> lConnection.MFact Then lLine = lLine.Substring(0, 28) & lConnection.MFact.ToString("0.#####", CultureInfo.InvariantCulture).PadLeft(10) & lLine.Substring(38)
                        aText.AppendLine(lLine.TrimEnd)
                    Next
            End Select
            aText.AppendLine("END " & aBlock)
        End Sub

        ''' <summary>This stand-in holds no output datasets itself: it drops the output volumes' data sources.</summary>
        Public Sub ClearAllOutputDsns()
            For Each lConnection As HspfConnection In Connections
                If lConnection.Typ = 4 Then DropDataSource(lConnection.Target.VolName)
            Next
        End Sub

        ''' <summary>Drops the data sources of every WDM volume named in the FILES block.</summary>
        Public Sub ClearWDM()
            For lIndex As Integer = 0 To FilesBlock.Count - 1
                If FilesBlock.Value(lIndex).Typ.StartsWith("WDM") Then DropDataSource(FilesBlock.Value(lIndex).Typ)
            Next
        End Sub

        Private Sub DropDataSource(ByVal aVolume As String)
            For lIndex As Integer = 0 To FilesBlock.Count - 1
                If FilesBlock.Value(lIndex).Typ = aVolume Then
                    Dim lSource As Object = atcData.atcDataManager.DataSourceBySpecification(Path.Combine(Path.GetDirectoryName(Name), FilesBlock.Value(lIndex).Name))
                    If lSource IsNot Nothing Then atcData.atcDataManager.DataSources.Remove(lSource)
                End If
            Next
        End Sub
    End Class
End Namespace
