<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.lblUCI = New System.Windows.Forms.Label
        Me.txtUCI = New System.Windows.Forms.TextBox
        Me.btnBrowseUCI = New System.Windows.Forms.Button
        Me.btnCalc = New System.Windows.Forms.Button
        Me.btnReduce = New System.Windows.Forms.Button
        Me.btnSpec = New System.Windows.Forms.Button
        Me.btnReport = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtSpec = New System.Windows.Forms.TextBox
        Me.btnBrowseSpec = New System.Windows.Forms.Button
        Me.chkAutoRun = New System.Windows.Forms.CheckBox
        Me.grdMain = New atcControls.atcGrid
        Me.btnHelp = New System.Windows.Forms.Button
        Me.chkStatus = New System.Windows.Forms.CheckBox
        Me.pictureLogo = New System.Windows.Forms.PictureBox
        CType(Me.pictureLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblUCI
        '
        Me.lblUCI.AutoSize = True
        Me.lblUCI.Location = New System.Drawing.Point(13, 13)
        Me.lblUCI.Name = "lblUCI"
        Me.lblUCI.Size = New System.Drawing.Size(28, 13)
        Me.lblUCI.TabIndex = 0
        Me.lblUCI.Text = "UCI:"
        '
        'txtUCI
        '
        Me.txtUCI.Location = New System.Drawing.Point(55, 10)
        Me.txtUCI.Name = "txtUCI"
        Me.txtUCI.ReadOnly = True
        Me.txtUCI.Size = New System.Drawing.Size(414, 20)
        Me.txtUCI.TabIndex = 1
        '
        'btnBrowseUCI
        '
        Me.btnBrowseUCI.Location = New System.Drawing.Point(474, 7)
        Me.btnBrowseUCI.Name = "btnBrowseUCI"
        Me.btnBrowseUCI.Size = New System.Drawing.Size(75, 23)
        Me.btnBrowseUCI.TabIndex = 2
        Me.btnBrowseUCI.Text = "Browse"
        Me.btnBrowseUCI.UseVisualStyleBackColor = True
        '
        'btnCalc
        '
        Me.btnCalc.Location = New System.Drawing.Point(97, 75)
        Me.btnCalc.Name = "btnCalc"
        Me.btnCalc.Size = New System.Drawing.Size(75, 23)
        Me.btnCalc.TabIndex = 3
        Me.btnCalc.Text = "Run Model"
        Me.btnCalc.UseVisualStyleBackColor = True
        '
        'btnReduce
        '
        Me.btnReduce.Location = New System.Drawing.Point(16, 75)
        Me.btnReduce.Name = "btnReduce"
        Me.btnReduce.Size = New System.Drawing.Size(75, 23)
        Me.btnReduce.TabIndex = 4
        Me.btnReduce.Text = "Apply BMP"
        Me.btnReduce.UseVisualStyleBackColor = True
        '
        'btnSpec
        '
        Me.btnSpec.Location = New System.Drawing.Point(178, 75)
        Me.btnSpec.Name = "btnSpec"
        Me.btnSpec.Size = New System.Drawing.Size(87, 23)
        Me.btnSpec.TabIndex = 5
        Me.btnSpec.Text = "Spec Template"
        Me.btnSpec.UseVisualStyleBackColor = True
        '
        'btnReport
        '
        Me.btnReport.Location = New System.Drawing.Point(271, 75)
        Me.btnReport.Name = "btnReport"
        Me.btnReport.Size = New System.Drawing.Size(75, 23)
        Me.btnReport.TabIndex = 6
        Me.btnReport.Text = "Report"
        Me.btnReport.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 43)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(35, 13)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Spec:"
        '
        'txtSpec
        '
        Me.txtSpec.Location = New System.Drawing.Point(55, 40)
        Me.txtSpec.Name = "txtSpec"
        Me.txtSpec.ReadOnly = True
        Me.txtSpec.Size = New System.Drawing.Size(414, 20)
        Me.txtSpec.TabIndex = 9
        '
        'btnBrowseSpec
        '
        Me.btnBrowseSpec.Location = New System.Drawing.Point(474, 37)
        Me.btnBrowseSpec.Name = "btnBrowseSpec"
        Me.btnBrowseSpec.Size = New System.Drawing.Size(75, 23)
        Me.btnBrowseSpec.TabIndex = 10
        Me.btnBrowseSpec.Text = "Browse"
        Me.btnBrowseSpec.UseVisualStyleBackColor = True
        '
        'chkAutoRun
        '
        Me.chkAutoRun.AutoSize = True
        Me.chkAutoRun.Location = New System.Drawing.Point(352, 79)
        Me.chkAutoRun.Name = "chkAutoRun"
        Me.chkAutoRun.Size = New System.Drawing.Size(71, 17)
        Me.chkAutoRun.TabIndex = 11
        Me.chkAutoRun.Text = "Auto Run"
        Me.chkAutoRun.UseVisualStyleBackColor = True
        '
        'grdMain
        '
        Me.grdMain.AllowHorizontalScrolling = True
        Me.grdMain.AllowNewValidValues = False
        Me.grdMain.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.grdMain.CellBackColor = System.Drawing.SystemColors.Window
        Me.grdMain.Fixed3D = False
        Me.grdMain.LineColor = System.Drawing.SystemColors.Control
        Me.grdMain.LineWidth = 1.0!
        Me.grdMain.Location = New System.Drawing.Point(16, 104)
        Me.grdMain.Name = "grdMain"
        Me.grdMain.Size = New System.Drawing.Size(667, 296)
        Me.grdMain.Source = Nothing
        Me.grdMain.TabIndex = 7
        '
        'btnHelp
        '
        Me.btnHelp.Location = New System.Drawing.Point(474, 73)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(75, 23)
        Me.btnHelp.TabIndex = 12
        Me.btnHelp.Text = "Help"
        Me.btnHelp.UseVisualStyleBackColor = True
        '
        'chkStatus
        '
        Me.chkStatus.AutoSize = True
        Me.chkStatus.Location = New System.Drawing.Point(416, 79)
        Me.chkStatus.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.chkStatus.Name = "chkStatus"
        Me.chkStatus.Size = New System.Drawing.Size(56, 17)
        Me.chkStatus.TabIndex = 13
        Me.chkStatus.Text = "Status"
        Me.chkStatus.UseVisualStyleBackColor = True
        '
        'pictureLogo
        '
        Me.pictureLogo.Image = Global.LoadReductionTool.My.Resources.Resources.transparent177x121
        Me.pictureLogo.Location = New System.Drawing.Point(556, 7)
        Me.pictureLogo.Name = "pictureLogo"
        Me.pictureLogo.Size = New System.Drawing.Size(135, 91)
        Me.pictureLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pictureLogo.TabIndex = 14
        Me.pictureLogo.TabStop = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(695, 412)
        Me.Controls.Add(Me.pictureLogo)
        Me.Controls.Add(Me.chkStatus)
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.chkAutoRun)
        Me.Controls.Add(Me.btnBrowseSpec)
        Me.Controls.Add(Me.txtSpec)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.grdMain)
        Me.Controls.Add(Me.btnReport)
        Me.Controls.Add(Me.btnSpec)
        Me.Controls.Add(Me.btnReduce)
        Me.Controls.Add(Me.btnCalc)
        Me.Controls.Add(Me.btnBrowseUCI)
        Me.Controls.Add(Me.txtUCI)
        Me.Controls.Add(Me.lblUCI)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "frmMain"
        Me.Text = "JALRIBEX Load Reduction Tool"
        CType(Me.pictureLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblUCI As System.Windows.Forms.Label
    Friend WithEvents txtUCI As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowseUCI As System.Windows.Forms.Button
    Friend WithEvents btnCalc As System.Windows.Forms.Button
    Friend WithEvents btnReduce As System.Windows.Forms.Button
    Friend WithEvents btnSpec As System.Windows.Forms.Button
    Friend WithEvents btnReport As System.Windows.Forms.Button
    Friend WithEvents grdMain As atcControls.atcGrid
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtSpec As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowseSpec As System.Windows.Forms.Button
    Friend WithEvents chkAutoRun As System.Windows.Forms.CheckBox
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Friend WithEvents chkStatus As System.Windows.Forms.CheckBox
    Friend WithEvents pictureLogo As System.Windows.Forms.PictureBox

End Class
