' Stand-in for the atcUtility library: the collection, delimited and fixed-width tables, file
' helpers, number formatting and the argument dialog that the program calls, written from its calls.

Namespace atcUtility

    ''' <summary>Ordered values, each with a key (the value itself when none is given).</summary>
    Public Class atcCollection
        Implements IEnumerable

        Private pKeys As New List(Of Object)
        Private pValues As New List(Of Object)

        Public Sub Add(ByVal aKey As Object, ByVal aValue As Object)
            pKeys.Add(aKey)
            pValues.Add(aValue)
        End Sub

        Public Sub Add(ByVal aValue As Object)
            Add(aValue, aValue)
        End Sub

        Public Property ItemByKey(ByVal aKey As Object) As Object
            Get
                Dim lIndex As Integer = pKeys.IndexOf(aKey)
                If lIndex < 0 Then Return Nothing
                Return pValues(lIndex)
            End Get
            Set(ByVal aValue As Object)
                Dim lIndex As Integer = pKeys.IndexOf(aKey)
                If lIndex < 0 Then Add(aKey, aValue) Else pValues(lIndex) = aValue
            End Set
        End Property

        Public Function ItemByIndex(ByVal aIndex As Integer) As Object
            If aIndex < 0 OrElse aIndex >= pValues.Count Then Return Nothing
            Return pValues(aIndex)
        End Function

        Default Public ReadOnly Property Item(ByVal aIndex As Integer) As Object
            Get
                Return ItemByIndex(aIndex)
            End Get
        End Property

        Public ReadOnly Property Keys As List(Of Object)
            Get
                Return pKeys
            End Get
        End Property

        Public Function Contains(ByVal aValue As Object) As Boolean
            Return pValues.Contains(aValue)
        End Function

        Public Function IndexOf(ByVal aValue As Object) As Integer
            Return pValues.IndexOf(aValue)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return pValues.Count
            End Get
        End Property

        Public Sub Clear()
            pKeys.Clear()
            pValues.Clear()
        End Sub

        Public Sub Remove(ByVal aValue As Object)
            Dim lIndex As Integer = pValues.IndexOf(aValue)
            If lIndex >= 0 Then RemoveAt(lIndex)
        End Sub

        Public Sub RemoveAt(ByVal aIndex As Integer)
            pKeys.RemoveAt(aIndex)
            pValues.RemoveAt(aIndex)
        End Sub

        Public Sub SortByValue()
            Dim lOrder As New List(Of Integer)(Enumerable.Range(0, pValues.Count))
            Dim lValues As New List(Of Object)(pValues)
            lOrder.Sort(Function(a, b) If(Comparer.Default.Compare(lValues(a), lValues(b)) = 0, a.CompareTo(b), Comparer.Default.Compare(lValues(a), lValues(b))))
            Dim lKeys As New List(Of Object)(pKeys)
            Clear()
            For Each lIndex As Integer In lOrder
                Add(lKeys(lIndex), lValues(lIndex))
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pValues.GetEnumerator()
        End Function
    End Class

    ''' <summary>A table of text records held in memory, read from and written as delimited text.</summary>
    Public Class atcTableDelimited
        Private pFieldNames As New List(Of String)
        Private pRecords As New List(Of List(Of String))
        Private pCurrentRecord As Integer = 1
        Public Delimiter As String = vbTab

        Public Property NumFields As Integer
            Get
                Return pFieldNames.Count
            End Get
            Set(ByVal aValue As Integer)
                While pFieldNames.Count < aValue
                    pFieldNames.Add("")
                End While
                If pFieldNames.Count > aValue Then pFieldNames.RemoveRange(aValue, pFieldNames.Count - aValue)
            End Set
        End Property

        Public Property FieldName(ByVal aField As Integer) As String
            Get
                Return pFieldNames(aField - 1)
            End Get
            Set(ByVal aValue As String)
                pFieldNames(aField - 1) = aValue
            End Set
        End Property

        Public ReadOnly Property NumRecords As Integer
            Get
                Return pRecords.Count
            End Get
        End Property

        Public Property CurrentRecord As Integer
            Get
                Return pCurrentRecord
            End Get
            Set(ByVal aValue As Integer)
                pCurrentRecord = aValue
            End Set
        End Property

        Public Property Value(ByVal aField As Integer) As String
            Get
                If pCurrentRecord < 1 OrElse pCurrentRecord > pRecords.Count Then Return ""
                Dim lRecord As List(Of String) = pRecords(pCurrentRecord - 1)
                If aField < 1 OrElse aField > lRecord.Count Then Return ""
                Return lRecord(aField - 1)
            End Get
            Set(ByVal aValue As String)
                While pRecords.Count < pCurrentRecord
                    pRecords.Add(New List(Of String))
                End While
                Dim lRecord As List(Of String) = pRecords(pCurrentRecord - 1)
                While lRecord.Count < aField
                    lRecord.Add("")
                End While
                lRecord(aField - 1) = aValue
            End Set
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return pCurrentRecord > pRecords.Count
            End Get
        End Property

        Public Sub MoveNext()
            pCurrentRecord += 1
        End Sub

        Public Function OpenFile(ByVal aFilename As String) As Boolean
            If Not File.Exists(aFilename) Then Return False
            Clear()
            Dim lLines() As String = File.ReadAllLines(aFilename)
            If lLines.Length = 0 Then Return False
            pFieldNames.AddRange(lLines(0).Split(Delimiter))
            For lIndex As Integer = 1 To lLines.Length - 1
                If lLines(lIndex).Length > 0 Then pRecords.Add(New List(Of String)(lLines(lIndex).Split(Delimiter)))
            Next
            pCurrentRecord = 1
            Return True
        End Function

        Public Overridable Sub Clear()
            pFieldNames.Clear()
            pRecords.Clear()
            pCurrentRecord = 1
        End Sub

        Public Overrides Function ToString() As String
            Dim lText As New System.Text.StringBuilder
            lText.AppendLine(String.Join(Delimiter, pFieldNames))
            For Each lRecord As List(Of String) In pRecords
                Dim lFields As New List(Of String)(lRecord)
                While lFields.Count < pFieldNames.Count
                    lFields.Add("")
                End While
                lText.AppendLine(String.Join(Delimiter, lFields))
            Next
            Return lText.ToString.TrimEnd(vbCr, vbLf)
        End Function
    End Class

    ''' <summary>A text file read as records of fixed-width fields.</summary>
    Public Class atcTableFixed
        Private pLines As New List(Of String)
        Public FieldStart As New Dictionary(Of Integer, Integer)
        Public FieldLength As New Dictionary(Of Integer, Integer)
        Public NumFields As Integer
        Public CurrentRecord As Integer = 1

        Public Function OpenFile(ByVal aFilename As String) As Boolean
            If Not File.Exists(aFilename) Then Return False
            pLines = New List(Of String)(File.ReadAllLines(aFilename))
            CurrentRecord = 1
            Return True
        End Function

        Public ReadOnly Property NumRecords As Integer
            Get
                Return pLines.Count
            End Get
        End Property

        Public ReadOnly Property Value(ByVal aField As Integer) As String
            Get
                If CurrentRecord < 1 OrElse CurrentRecord > pLines.Count Then Return ""
                Dim lLine As String = pLines(CurrentRecord - 1)
                Dim lStart As Integer = FieldStart(aField) - 1
                If lStart >= lLine.Length Then Return ""
                Return lLine.Substring(lStart, Math.Min(FieldLength(aField), lLine.Length - lStart))
            End Get
        End Property

        Public Sub Clear()
            pLines.Clear()
        End Sub
    End Class

    Public Module modFile
        Private pHelpFile As String = ""

        Public Enum LoadLibraryFlags
            LOAD_WITH_ALTERED_SEARCH_PATH = &H8
        End Enum

        ''' <summary>
        ''' Stands in for the system loader: the handle is non-zero when the library file is there.
        ''' </summary>
        Public Function LoadLibraryEx(ByVal aFilename As String, ByVal aReserved As IntPtr, ByVal aFlags As LoadLibraryFlags) As IntPtr
            ' The library is never loaded, and aFlags and aReserved are ignored. File.Exists
            ' checks only the path as given, relative to the current folder. The Windows
            ' LoadLibraryEx maps the module into the process, and for a bare name it searches the
            ' system folders and PATH.
            If File.Exists(aFilename) Then Return New IntPtr(1)
            Return IntPtr.Zero
        End Function

        ''' <summary>
        ''' The first call names the help file; a later call shows that topic, the file of that
        ''' name in the help file's folder, in a plain window.
        ''' </summary>
        Public Sub ShowHelp(ByVal aHelpFileOrTopic As String)
            If pHelpFile = "" Then
                pHelpFile = aHelpFileOrTopic
                Exit Sub
            End If
            Dim lTopic As String = Path.Combine(Path.GetDirectoryName(pHelpFile), aHelpFileOrTopic)
            Dim lForm As New Form
            lForm.Text = "Help - " & aHelpFileOrTopic
            lForm.Size = New Drawing.Size(640, 480)
            Dim lText As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill}
            lForm.Controls.Add(lText)
            If File.Exists(lTopic) Then
                Dim lHtml As String = Text.RegularExpressions.Regex.Replace(File.ReadAllText(lTopic), "\s+", " ")
                lHtml = Text.RegularExpressions.Regex.Replace(lHtml, "<(title|style)>.*?</\1>", "")
                lHtml = Text.RegularExpressions.Regex.Replace(lHtml, " *<(br|p|li|h\d|tr)[^>]*> *", vbCrLf, Text.RegularExpressions.RegexOptions.IgnoreCase)
                lText.Text = Net.WebUtility.HtmlDecode(Text.RegularExpressions.Regex.Replace(lHtml, "<[^>]+>", "")).Trim
            Else
                lText.Text = "Help topic not found: " & lTopic
            End If
            lForm.Show()
            lText.Select(0, 0)
        End Sub

        ''' <summary>Returns the file when it exists; otherwise asks the user when aUserVerify is set.</summary>
        Public Function FindFile(ByVal aTitle As String, ByVal aDefaultName As String, ByVal aExt As String, ByVal aFilter As String, ByVal aUserVerify As Boolean, ByVal aChangeDir As Boolean, ByVal aFilterIndex As Integer) As String
            If File.Exists(aDefaultName) Then Return aDefaultName
            If Not aUserVerify Then Return ""
            Dim lDialog As New OpenFileDialog
            lDialog.Title = aTitle
            lDialog.FileName = Path.GetFileName(aDefaultName)
            lDialog.Filter = If(aFilter = "", aExt & " files|*." & aExt & "|All files|*.*", aFilter)
            If lDialog.ShowDialog() = DialogResult.OK Then Return lDialog.FileName
            Return ""
        End Function

        Public Function TryDelete(ByVal aFilename As String) As Boolean
            Try
                File.Delete(aFilename)
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Function TryCopy(ByVal aFrom As String, ByVal aTo As String) As Boolean
            Try
                File.Copy(aFrom, aTo, True)
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Function FilenameNoExt(ByVal aFilename As String) As String
            Dim lExt As String = Path.GetExtension(aFilename)
            Return aFilename.Substring(0, aFilename.Length - lExt.Length)
        End Function

        Public Function SafeFilename(ByVal aFilename As String, ByVal aReplace As String) As String
            For Each lChar As Char In Path.GetInvalidFileNameChars()
                aFilename = aFilename.Replace(lChar, aReplace)
            Next
            Return aFilename
        End Function

        Public Sub ChDriveDir(ByVal aPath As String)
            Directory.SetCurrentDirectory(aPath)
        End Sub

        Public Function PathNameOnly(ByVal aFilename As String) As String
            Return Path.GetDirectoryName(aFilename)
        End Function

        Public Function FileExists(ByVal aName As String, ByVal aAllowFolders As Boolean, ByVal aAllowFiles As Boolean) As Boolean
            If aName = "" Then Return False
            Return (aAllowFiles AndAlso File.Exists(aName)) OrElse (aAllowFolders AndAlso Directory.Exists(aName))
        End Function

        ''' <summary>
        ''' Formats aValue with aFormat, switching to aExpFormat (or rounding to aSignificantDigits)
        ''' when the text would be wider than aMaxWidth; aCantFit when even that does not fit.
        ''' </summary>
        Public Function DoubleToString(ByVal aValue As Double, Optional ByVal aMaxWidth As Integer = 10, Optional ByVal aFormat As String = "#,##0.########", Optional ByVal aExpFormat As String = "#.#e#", Optional ByVal aCantFit As String = "#", Optional ByVal aSignificantDigits As Integer = 5) As String
            If Double.IsNaN(aValue) Then Return "NaN"
            Dim lValue As Double = aValue
            If aValue <> 0 AndAlso aSignificantDigits > 0 Then
                Dim lScale As Double = Math.Pow(10, aSignificantDigits - 1 - Math.Floor(Math.Log10(Math.Abs(aValue))))
                lValue = Math.Round(aValue * lScale) / lScale
            End If
            Dim lText As String = lValue.ToString(aFormat)
            If lText.Length > aMaxWidth Then lText = lValue.ToString("0.####e+0")
            If lText.Length > aMaxWidth Then lText = aCantFit
            Return lText
        End Function
    End Module

    ''' <summary>Asks for one value per item of a collection: Boolean items as check boxes.</summary>
    Public Class frmArgs
        Inherits Form

        Public Function AskUser(ByVal aTitle As String, ByVal aArgs As atcCollection) As Boolean
            Text = aTitle
            FormBorderStyle = FormBorderStyle.FixedDialog
            Dim lControls As New List(Of Control)
            Dim lTop As Integer = 10
            For lIndex As Integer = 0 To aArgs.Count - 1
                Dim lControl As Control
                If TypeOf aArgs.ItemByIndex(lIndex) Is Boolean Then
                    lControl = New CheckBox With {.Text = aArgs.Keys(lIndex), .Checked = aArgs.ItemByIndex(lIndex), .Left = 10, .Width = 300}
                Else
                    Controls.Add(New Label With {.Text = aArgs.Keys(lIndex), .Left = 10, .Top = lTop + 3, .Width = 200})
                    lControl = New TextBox With {.Text = aArgs.ItemByIndex(lIndex), .Left = 210, .Width = 110}
                End If
                lControl.Top = lTop
                Controls.Add(lControl)
                lControls.Add(lControl)
                lTop += 30
            Next
            Dim lOk As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Left = 150, .Top = lTop}
            Dim lCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Left = 235, .Top = lTop}
            Controls.Add(lOk)
            Controls.Add(lCancel)
            AcceptButton = lOk
            CancelButton = lCancel
            ClientSize = New Drawing.Size(340, lTop + 35)
            If ShowDialog() <> DialogResult.OK Then Return False
            For lIndex As Integer = 0 To lControls.Count - 1
                If TypeOf lControls(lIndex) Is CheckBox Then
                    aArgs.ItemByKey(aArgs.Keys(lIndex)) = CType(lControls(lIndex), CheckBox).Checked
                Else
                    aArgs.ItemByKey(aArgs.Keys(lIndex)) = lControls(lIndex).Text
                End If
            Next
            Return True
        End Function
    End Class
End Namespace
