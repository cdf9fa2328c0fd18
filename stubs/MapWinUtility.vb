' Stand-in for the MapWinUtility library: the Logger (log file, message dialogs, status window)
' and the status monitor wrapper that the program calls, written from its calls.

Namespace MapWinUtility

    Public Interface IProgressStatus
        Sub Status(ByVal aStatusMessage As String)
        Sub Progress(ByVal aCurrent As Integer, ByVal aLast As Integer)
    End Interface

    ''' <summary>Shows status messages and progress in a small window that stays on top.</summary>
    Public Class StatusWindow
        Inherits Form
        Implements IProgressStatus

        Private pLabel As New Label With {.Dock = DockStyle.Top, .Height = 40}
        Private pBar As New ProgressBar With {.Dock = DockStyle.Bottom}

        Public Sub New()
            Text = "Status"
            TopMost = True
            ShowInTaskbar = False
            ClientSize = New Drawing.Size(420, 70)
            Controls.Add(pLabel)
            Controls.Add(pBar)
        End Sub

        Public Sub Status(ByVal aStatusMessage As String) Implements IProgressStatus.Status
            If aStatusMessage.ToUpper = "HIDE" Then
                Hide()
            Else
                pLabel.Text = aStatusMessage
                If Not Visible Then Show()
            End If
            Application.DoEvents()
        End Sub

        Public Sub Progress(ByVal aCurrent As Integer, ByVal aLast As Integer) Implements IProgressStatus.Progress
            pBar.Maximum = Math.Max(aLast, 1)
            pBar.Value = Math.Max(0, Math.Min(aCurrent, pBar.Maximum))
            If Not Visible Then Show()
            Application.DoEvents()
        End Sub
    End Class

    Public Class Logger
        Private Shared pLogFilename As String = ""
        Public Shared Icon As Drawing.Icon
        Public Shared ProgressStatus As IProgressStatus
        ''' <summary>Answers for the next prompts, in order; only a test fills it.</summary>
        Public Shared QueuedAnswers As New Queue(Of String)

        ''' <summary>
        ''' This stub ignores aRenameExisting and aForceNameChange. It empties or appends to an
        ''' existing log but never renames it, unlike the library, where these arguments govern
        ''' renaming an existing log.
        ''' </summary>
        Public Shared Sub StartToFile(ByVal aLogFilename As String, Optional ByVal aAppend As Boolean = False, Optional ByVal aRenameExisting As Boolean = True, Optional ByVal aForceNameChange As Boolean = False)
            pLogFilename = aLogFilename.Replace("\", Path.DirectorySeparatorChar)
            Directory.CreateDirectory(Path.GetDirectoryName(pLogFilename))
            If Not aAppend Then File.WriteAllText(pLogFilename, "")
            Dbg("Log started")
        End Sub

        Public Shared Sub Dbg(ByVal aMessage As String)
            If pLogFilename <> "" Then File.AppendAllText(pLogFilename, Format(Now, "HH:mm:ss") & vbTab & aMessage & vbCrLf)
        End Sub

        Public Shared Sub Status(ByVal aMessage As String)
            Dbg("Status: " & aMessage)
            If ProgressStatus Is Nothing AndAlso Application.OpenForms.Count > 0 Then ProgressStatus = New StatusWindow
            If ProgressStatus IsNot Nothing Then ProgressStatus.Status(aMessage)
        End Sub

        Public Shared Sub Progress(ByVal aCurrent As Integer, ByVal aLast As Integer)
            If ProgressStatus IsNot Nothing Then ProgressStatus.Progress(aCurrent, aLast)
        End Sub

        Public Shared Function Msg(ByVal aMessage As String, Optional ByVal aStyle As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal aTitle As String = "") As MsgBoxResult
            Dbg("Msg: " & aMessage)
            If QueuedAnswers.Count > 0 Then Return [Enum].Parse(GetType(MsgBoxResult), QueuedAnswers.Dequeue)
            Return MsgBox(aMessage, aStyle, aTitle)
        End Function

        ''' <summary>Asks with one button per caption and returns the caption of the button pressed.</summary>
        Public Shared Function MsgCustomOwned(ByVal aMessage As String, ByVal aTitle As String, ByVal aOwner As IWin32Window, ByVal ParamArray aButtons() As String) As String
            Dbg("Msg: " & aTitle & ": " & aMessage)
            If QueuedAnswers.Count > 0 Then Return QueuedAnswers.Dequeue
            Dim lForm As New Form With {.Text = aTitle, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterScreen, .Icon = Icon, .ShowIcon = Icon IsNot Nothing}
            Dim lLabel As New Label With {.Text = aMessage, .AutoSize = True, .Left = 12, .Top = 12, .MaximumSize = New Drawing.Size(560, 0)}
            lForm.Controls.Add(lLabel)
            Dim lAnswer As String = ""
            Dim lLeft As Integer = 12
            Dim lTop As Integer = lLabel.PreferredHeight + 24
            For Each lCaption As String In aButtons
                Dim lButton As New Button With {.Text = lCaption, .Left = lLeft, .Top = lTop}
                AddHandler lButton.Click, Sub()
                                              lAnswer = lCaption
                                              lForm.Close()
                                          End Sub
                lForm.Controls.Add(lButton)
                lLeft += lButton.Width + 8
            Next
            lForm.ClientSize = New Drawing.Size(Math.Max(Math.Max(lLeft, lLabel.PreferredWidth + 24), TextRenderer.MeasureText(aTitle, lForm.Font).Width + 100), lTop + 35)
            lForm.ShowDialog(aOwner)
            Return lAnswer
        End Function
    End Class

    ''' <summary>
    ''' Hands status messages to the separate status monitor program; StartMonitor answers False
    ''' when that program is not there.
    ''' </summary>
    Public Class MonitorProgressStatus
        Implements IProgressStatus

        Private pProcess As Process
        Public InnerProgressStatus As IProgressStatus

        Public Function StartMonitor(ByVal aMonitorExe As String, ByVal aLogFolder As String, ByVal aParentProcessId As Integer) As Boolean
            If Not File.Exists(aMonitorExe) Then Return False
            Dim lInfo As New ProcessStartInfo(aMonitorExe, aParentProcessId & " """ & aLogFolder & """") With {.UseShellExecute = False, .RedirectStandardInput = True}
            pProcess = Process.Start(lInfo)
            Return True
        End Function

        Public Sub StopMonitor()
            If pProcess IsNot Nothing AndAlso Not pProcess.HasExited Then pProcess.Kill()
            pProcess = Nothing
        End Sub

        Public Sub Status(ByVal aStatusMessage As String) Implements IProgressStatus.Status
            If pProcess IsNot Nothing Then pProcess.StandardInput.WriteLine(aStatusMessage)
            If InnerProgressStatus IsNot Nothing Then InnerProgressStatus.Status(aStatusMessage)
        End Sub

        Public Sub Progress(ByVal aCurrent As Integer, ByVal aLast As Integer) Implements IProgressStatus.Progress
            If pProcess IsNot Nothing Then pProcess.StandardInput.WriteLine("PROGRESS " & aCurrent & " OF " & aLast)
            If InnerProgressStatus IsNot Nothing Then InnerProgressStatus.Progress(aCurrent, aLast)
        End Sub
    End Class
End Namespace
