<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmRDPSession
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRDPSession))
        Me.objGrid = New System.Windows.Forms.DataGridView()
        Me.objStatus = New System.Windows.Forms.StatusStrip()
        Me.lblMessageStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.cmdCheck = New System.Windows.Forms.Button()
        Me.lstServer = New System.Windows.Forms.ListBox()
        Me.cmdCreateBat = New System.Windows.Forms.Button()
        Me.lstLog = New System.Windows.Forms.ListBox()
        Me.lstErr = New System.Windows.Forms.ListBox()
        Me.chkAutoRun = New System.Windows.Forms.CheckBox()
        Me.objTimer = New System.Windows.Forms.Timer(Me.components)
        Me.cmbInterval = New System.Windows.Forms.ComboBox()
        Me.lblTimeNext = New System.Windows.Forms.Label()
        Me.lblTimePrev = New System.Windows.Forms.Label()
        Me.lblTimeNow = New System.Windows.Forms.Label()
        Me.objToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdServer = New System.Windows.Forms.Button()
        Me.cmdOpenFolderLog = New System.Windows.Forms.Button()
        Me.chkStartUp = New System.Windows.Forms.CheckBox()
        Me.txtLogMonthNum = New System.Windows.Forms.TextBox()
        CType(Me.objGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.objStatus.SuspendLayout()
        Me.SuspendLayout()
        '
        'objGrid
        '
        Me.objGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.objGrid.Location = New System.Drawing.Point(4, 36)
        Me.objGrid.Name = "objGrid"
        Me.objGrid.RowTemplate.Height = 21
        Me.objGrid.Size = New System.Drawing.Size(240, 150)
        Me.objGrid.TabIndex = 0
        '
        'objStatus
        '
        Me.objStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblMessageStatus})
        Me.objStatus.Location = New System.Drawing.Point(0, 428)
        Me.objStatus.Name = "objStatus"
        Me.objStatus.Size = New System.Drawing.Size(800, 22)
        Me.objStatus.TabIndex = 1
        Me.objStatus.Text = "StatusStrip1"
        '
        'lblMessageStatus
        '
        Me.lblMessageStatus.BackColor = System.Drawing.Color.Navy
        Me.lblMessageStatus.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblMessageStatus.ForeColor = System.Drawing.Color.White
        Me.lblMessageStatus.Name = "lblMessageStatus"
        Me.lblMessageStatus.Size = New System.Drawing.Size(14, 17)
        Me.lblMessageStatus.Text = "-"
        '
        'lblMessage
        '
        Me.lblMessage.BackColor = System.Drawing.Color.Yellow
        Me.lblMessage.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblMessage.Location = New System.Drawing.Point(194, 92)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(362, 26)
        Me.lblMessage.TabIndex = 2
        Me.lblMessage.Text = "-"
        Me.lblMessage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmdClose
        '
        Me.cmdClose.BackColor = System.Drawing.Color.Silver
        Me.cmdClose.Location = New System.Drawing.Point(738, 3)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(58, 31)
        Me.cmdClose.TabIndex = 3
        Me.cmdClose.TabStop = False
        Me.cmdClose.Text = "Close"
        Me.objToolTip.SetToolTip(Me.cmdClose, "Close App")
        Me.cmdClose.UseVisualStyleBackColor = False
        '
        'cmdCheck
        '
        Me.cmdCheck.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.cmdCheck.Location = New System.Drawing.Point(4, 3)
        Me.cmdCheck.Name = "cmdCheck"
        Me.cmdCheck.Size = New System.Drawing.Size(54, 31)
        Me.cmdCheck.TabIndex = 4
        Me.cmdCheck.TabStop = False
        Me.cmdCheck.Text = "Check"
        Me.objToolTip.SetToolTip(Me.cmdCheck, "Check Log")
        Me.cmdCheck.UseVisualStyleBackColor = False
        '
        'lstServer
        '
        Me.lstServer.BackColor = System.Drawing.Color.Red
        Me.lstServer.FormattingEnabled = True
        Me.lstServer.Location = New System.Drawing.Point(42, 63)
        Me.lstServer.Name = "lstServer"
        Me.lstServer.Size = New System.Drawing.Size(120, 95)
        Me.lstServer.TabIndex = 5
        '
        'cmdCreateBat
        '
        Me.cmdCreateBat.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cmdCreateBat.Location = New System.Drawing.Point(676, 3)
        Me.cmdCreateBat.Name = "cmdCreateBat"
        Me.cmdCreateBat.Size = New System.Drawing.Size(58, 31)
        Me.cmdCreateBat.TabIndex = 6
        Me.cmdCreateBat.TabStop = False
        Me.cmdCreateBat.Text = "Create"
        Me.objToolTip.SetToolTip(Me.cmdCreateBat, "Create BAT file")
        Me.cmdCreateBat.UseVisualStyleBackColor = False
        '
        'lstLog
        '
        Me.lstLog.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lstLog.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lstLog.FormattingEnabled = True
        Me.lstLog.Location = New System.Drawing.Point(4, 288)
        Me.lstLog.Name = "lstLog"
        Me.lstLog.Size = New System.Drawing.Size(259, 134)
        Me.lstLog.TabIndex = 7
        Me.lstLog.TabStop = False
        Me.objToolTip.SetToolTip(Me.lstLog, "Import Log")
        '
        'lstErr
        '
        Me.lstErr.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lstErr.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lstErr.FormattingEnabled = True
        Me.lstErr.Location = New System.Drawing.Point(269, 288)
        Me.lstErr.Name = "lstErr"
        Me.lstErr.Size = New System.Drawing.Size(467, 134)
        Me.lstErr.TabIndex = 8
        Me.lstErr.TabStop = False
        Me.objToolTip.SetToolTip(Me.lstErr, "Error Log")
        '
        'chkAutoRun
        '
        Me.chkAutoRun.AutoSize = True
        Me.chkAutoRun.Location = New System.Drawing.Point(523, 11)
        Me.chkAutoRun.Name = "chkAutoRun"
        Me.chkAutoRun.Size = New System.Drawing.Size(75, 17)
        Me.chkAutoRun.TabIndex = 9
        Me.chkAutoRun.TabStop = False
        Me.chkAutoRun.Text = "AutoRun"
        Me.objToolTip.SetToolTip(Me.chkAutoRun, "AutoRun")
        Me.chkAutoRun.UseVisualStyleBackColor = True
        '
        'objTimer
        '
        '
        'cmbInterval
        '
        Me.cmbInterval.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbInterval.FormattingEnabled = True
        Me.cmbInterval.Location = New System.Drawing.Point(64, 7)
        Me.cmbInterval.Name = "cmbInterval"
        Me.cmbInterval.Size = New System.Drawing.Size(38, 21)
        Me.cmbInterval.TabIndex = 10
        Me.cmbInterval.TabStop = False
        Me.objToolTip.SetToolTip(Me.cmbInterval, "Interval Minute")
        '
        'lblTimeNext
        '
        Me.lblTimeNext.BackColor = System.Drawing.Color.Navy
        Me.lblTimeNext.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblTimeNext.Font = New System.Drawing.Font("Times New Roman", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTimeNext.ForeColor = System.Drawing.Color.White
        Me.lblTimeNext.Location = New System.Drawing.Point(112, 6)
        Me.lblTimeNext.Name = "lblTimeNext"
        Me.lblTimeNext.Size = New System.Drawing.Size(124, 25)
        Me.lblTimeNext.TabIndex = 11
        Me.lblTimeNext.Text = "-"
        Me.lblTimeNext.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.objToolTip.SetToolTip(Me.lblTimeNext, "Next Check")
        '
        'lblTimePrev
        '
        Me.lblTimePrev.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblTimePrev.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblTimePrev.Font = New System.Drawing.Font("Times New Roman", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTimePrev.ForeColor = System.Drawing.Color.White
        Me.lblTimePrev.Location = New System.Drawing.Point(240, 6)
        Me.lblTimePrev.Name = "lblTimePrev"
        Me.lblTimePrev.Size = New System.Drawing.Size(124, 25)
        Me.lblTimePrev.TabIndex = 12
        Me.lblTimePrev.Text = "-"
        Me.lblTimePrev.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.objToolTip.SetToolTip(Me.lblTimePrev, "Previus Time")
        '
        'lblTimeNow
        '
        Me.lblTimeNow.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.lblTimeNow.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblTimeNow.Font = New System.Drawing.Font("Times New Roman", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTimeNow.ForeColor = System.Drawing.Color.Black
        Me.lblTimeNow.Location = New System.Drawing.Point(369, 6)
        Me.lblTimeNow.Name = "lblTimeNow"
        Me.lblTimeNow.Size = New System.Drawing.Size(68, 25)
        Me.lblTimeNow.TabIndex = 13
        Me.lblTimeNow.Text = "-"
        Me.lblTimeNow.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.objToolTip.SetToolTip(Me.lblTimeNow, "Now Time")
        '
        'cmdServer
        '
        Me.cmdServer.Location = New System.Drawing.Point(440, 6)
        Me.cmdServer.Name = "cmdServer"
        Me.cmdServer.Size = New System.Drawing.Size(21, 23)
        Me.cmdServer.TabIndex = 15
        Me.cmdServer.TabStop = False
        Me.cmdServer.Text = "!!"
        Me.objToolTip.SetToolTip(Me.cmdServer, "Setting Server Info")
        Me.cmdServer.UseVisualStyleBackColor = True
        '
        'cmdOpenFolderLog
        '
        Me.cmdOpenFolderLog.Location = New System.Drawing.Point(463, 6)
        Me.cmdOpenFolderLog.Name = "cmdOpenFolderLog"
        Me.cmdOpenFolderLog.Size = New System.Drawing.Size(21, 23)
        Me.cmdOpenFolderLog.TabIndex = 16
        Me.cmdOpenFolderLog.TabStop = False
        Me.cmdOpenFolderLog.Text = "-"
        Me.objToolTip.SetToolTip(Me.cmdOpenFolderLog, "Open Log Folder")
        Me.cmdOpenFolderLog.UseVisualStyleBackColor = True
        '
        'chkStartUp
        '
        Me.chkStartUp.AutoSize = True
        Me.chkStartUp.Location = New System.Drawing.Point(604, 11)
        Me.chkStartUp.Name = "chkStartUp"
        Me.chkStartUp.Size = New System.Drawing.Size(69, 17)
        Me.chkStartUp.TabIndex = 14
        Me.chkStartUp.TabStop = False
        Me.chkStartUp.Text = "StartUp"
        Me.objToolTip.SetToolTip(Me.chkStartUp, "Add to StartUp")
        Me.chkStartUp.UseVisualStyleBackColor = True
        '
        'txtLogMonthNum
        '
        Me.txtLogMonthNum.Location = New System.Drawing.Point(491, 7)
        Me.txtLogMonthNum.MaxLength = 2
        Me.txtLogMonthNum.Name = "txtLogMonthNum"
        Me.txtLogMonthNum.Size = New System.Drawing.Size(26, 20)
        Me.txtLogMonthNum.TabIndex = 17
        Me.txtLogMonthNum.TabStop = False
        Me.txtLogMonthNum.Text = "3"
        Me.txtLogMonthNum.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.objToolTip.SetToolTip(Me.txtLogMonthNum, "処理ログの保管月数")
        '
        'frmRDPSession
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.txtLogMonthNum)
        Me.Controls.Add(Me.cmdOpenFolderLog)
        Me.Controls.Add(Me.cmdServer)
        Me.Controls.Add(Me.chkStartUp)
        Me.Controls.Add(Me.lblTimeNow)
        Me.Controls.Add(Me.lblTimePrev)
        Me.Controls.Add(Me.lblTimeNext)
        Me.Controls.Add(Me.cmbInterval)
        Me.Controls.Add(Me.chkAutoRun)
        Me.Controls.Add(Me.lstErr)
        Me.Controls.Add(Me.lstLog)
        Me.Controls.Add(Me.cmdCreateBat)
        Me.Controls.Add(Me.lstServer)
        Me.Controls.Add(Me.cmdCheck)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.objStatus)
        Me.Controls.Add(Me.objGrid)
        Me.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmRDPSession"
        Me.Text = "RDP Session"
        CType(Me.objGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.objStatus.ResumeLayout(False)
        Me.objStatus.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents objGrid As DataGridView
    Friend WithEvents objStatus As StatusStrip

    Friend WithEvents lblMessageStatus As ToolStripStatusLabel
    Friend WithEvents lblMessage As Label
    Friend WithEvents cmdClose As Button
    Friend WithEvents cmdCheck As Button
    Friend WithEvents lstServer As ListBox
    Friend WithEvents cmdCreateBat As Button
    Friend WithEvents lstLog As ListBox
    Friend WithEvents lstErr As ListBox
    Friend WithEvents chkAutoRun As CheckBox
    Friend WithEvents objTimer As Timer
    Friend WithEvents cmbInterval As ComboBox
    Friend WithEvents lblTimeNext As Label
    Friend WithEvents lblTimePrev As Label
    Friend WithEvents lblTimeNow As Label
    Friend WithEvents objToolTip As ToolTip
    Friend WithEvents chkStartUp As CheckBox
    Friend WithEvents cmdServer As Button
    Friend WithEvents cmdOpenFolderLog As Button
    Friend WithEvents txtLogMonthNum As TextBox
End Class
