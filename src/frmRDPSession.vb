' Counts the user sessions open on a list of servers and shows them per hour in a grid. The user
' lists servers as IP<TAB>name lines in a settings file, and CreateQueyBat turns that list into a
' batch file that runs QUERY USER against each server and writes one timestamped text file per
' server into the log folder. On each timer cycle, or on cmdCheck, MDBCheckLog parses those files
' into the T_RDP_SERVER table of a Jet MDB in the Setting folder and moves them to monthly backup
' folders. MDBGetData then pivots the last twelve hours into the grid, and DelAll runs once-a-day
' cleanup of old backups, old rows and an oversized database. Each database step opens the shared
' connection through MDBConnect and closes it again itself, and a set of Boolean flags keeps
' handlers and grid loading from re-entering.
Option Explicit On
Option Strict On
Imports System.IO

Public Class frmRDPSession
    ''' <summary>
    ''' Set once in the Shown handler. Until then Resize and chkStartUp_CheckedChanged return early,
    ''' so no layout work or registry change happens while Load is still restoring settings.
    ''' </summary>
    Private mbolShown As Boolean = False
    ''' <summary>
    ''' Re-entrancy flag shared by cmdCheck, cmdCreateBat, chkStartUp and cmbInterval. While it is
    ''' set, those handlers return at once. So an interval change made during an import is ignored,
    ''' and the Checked resets inside chkStartUp_CheckedChanged do not run the registry logic a
    ''' second time.
    ''' </summary>
    Private mbolEvents As Boolean = False
    ''' <summary>
    ''' Guards the Resize handler, because assigning Width or Height inside it raises Resize again.
    ''' </summary>
    Private mbolResize As Boolean = False
    ''' <summary>
    ''' Blocks GridIni while a GridIni call or an MDBGetData fill is in progress, so the columns are
    ''' not cleared under a running load.
    ''' </summary>
    Private mbolGridEventsIni As Boolean = False
    ''' <summary>
    ''' True only between a successful MDBConnect and the next close of mMDBConn. FormClosing reads
    ''' it to decide whether the connection still needs closing.
    ''' </summary>
    Private mbolMDBConnect As Boolean = False

    ''' <summary>
    ''' While set, MDBGetData returns without touching the grid. It is set during a load and cleared
    ''' at its end.
    ''' </summary>
    Private mbolGridReadData As Boolean = False

#Region "フォームサイズ"

    ''' <summary>
    ''' Minimum client window size that Resize enforces whenever the form is not minimized.
    ''' </summary>
    Private Const mMIN_HEIGHT As Integer = 400
    Private Const mMIN_WIDTH As Integer = 830
#End Region

#Region "取得/保存定義"
    ''' <summary>
    ''' Values passed as bolGet to GetSaveYMD: True reads the saved day and False writes today.
    ''' </summary>
    Private Const mFILE_GET As Boolean = True
    Private Const mFILE_SAVE As Boolean = False
#End Region

    '******************************************************************
    '*
    '* 0        1         2         3         4         5
    '* 12345678901234567890123456789012345678901234567890
    '*

    Private Const mFORMAT_NUM0 As String = "#,0"
    Private Const mFORMAT_NUM2 As String = "#,0.00"
    Private Const mFORMAT_NUM4 As String = "#,0.0000"

    ' SETTING.
    Private Const mPATH_SETTING As String = "Setting"
    ''' <summary>
    ''' Server list file in the Setting folder beside the exe. Each usable line is an IP and a
    ''' server name separated by exactly one tab.
    ''' </summary>
    Private Const mFILE_SETTING_SERVER As String = "iniServer.txt"

    ''' <summary>
    ''' Marker files in the Setting folder. Each holds the yyyyMMdd of the last run of one daily
    ''' housekeeping step (log folder delete, MDB row delete, MDB compaction), and DelAll compares
    ''' that value with today.
    ''' </summary>
    Private mFILE_YMD_DEL_FILE_LOG As String = "iniLogDeleteLogFile.txt"
    Private mFILE_YMD_DEL_MDB_DATA As String = "iniLogDeleteMDBdata.txt"
    Private mFILE_YMD_COMPRESS_MDB As String = "iniLogCompressMDB.txt"

    ''' <summary>
    ''' Used both for display and inside Jet #...# date literals, so the SQL dates and the labels
    ''' share one layout.
    ''' </summary>
    Private Const mFORMAT_YMDHMS As String = "yyyy/MM/dd HH:mm:ss"
    Private Const mFORMAT_YMDH As String = "yyyy/MM/dd HH"
    Private Const mFORMAT_HMS As String = "HH:mm:ss"
    Private Const mFORMAT_YMD_NUM As String = "yyyyMMdd"

    ''' <summary>
    ''' Pads the row name given to each added grid row to five digits.
    ''' </summary>
    Private Const mMSG_FORMAT_NUM5 As String = "00000"

    ''' <summary>
    ''' Fixed column indexes of the grid. GridIni appends the twelve hour columns after these, at
    ''' indexes 3 to 14.
    ''' </summary>
    Private Const COL_IP As Integer = 0
    Private Const COL_SERVER As Integer = 1
    Private Const COL_LATESTCOUNT As Integer = 2

    ''' <summary>
    ''' The single connection used by every MDB step. MDBConnect opens it, and each caller closes
    ''' and disposes it when its work is done.
    ''' </summary>
    Private mMDBConn As OleDb.OleDbConnection

#Region "MDBファイル"

    '----+----+----+----+----+----+----+----+
    '共有フォルダのMDBファイルの定義
    '----+----+----+----+----+----+----+----+
    Private mFILE_MDB As String = "datRDPSession.MDB"
#End Region


#Region "サーバー情報レコード"
    ''' <summary>
    ''' One parsed line of the server file. GetSettingServerList stores the IP trimmed and the name
    ''' trimmed and upper-cased.
    ''' </summary>
    Private Structure minfIPRec
        Dim strIP As String
        Dim strServerNm As String
    End Structure
#End Region

    Private Structure minfTableColumns
        Dim bolFind As Boolean
        Dim bolPKey As Boolean
        Dim bolNotNull As Boolean
        Dim strColumName As String
        Dim enumType As ADOX.DataTypeEnum
        Dim intSize As Integer
    End Structure

    ''' <summary>
    ''' Moment after which the next timer tick starts a cycle. NextTime sets it, and objTimer_Tick
    ''' compares Now against it.
    ''' </summary>
    Private mNextTime As DateTime = Now
    ''' <summary>
    ''' Server records read by GetSettingServerList. mintminfIp holds the highest filled index and
    ''' -1 means empty, and MDBGetData scans minfIp(0) to minfIp(mintminfIp) to map an IP to its
    ''' server name.
    ''' </summary>
    Private minfIp() As minfIPRec = Nothing
    Private mintminfIp As Integer = -1

    ''' <summary>
    ''' Saves the window settings and the control values, then closes the MDB connection if it is
    ''' still open. A failure while closing is swallowed so that the form still closes.
    ''' </summary>
    Private Sub frmRDPSession_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        '-----------------------------------------------------------
        ' フォーム情報ファイルの保存.
        '-----------------------------------------------------------
        '                                    Form Size   Pos Scroll Value Grid

        pGetSaveFormSetting(basComm.eGetSave.eSave, Me, False, False, True, False, False, False, False)

        '-----------------------------------------------------------
        GetSaveFormControlSetting(basComm.eGetSave.eSave)
        '-----------------------------------------------------------

        If mbolMDBConnect = False Then Exit Sub
        Try
            mMDBConn.Close()
            mMDBConn.Dispose()
            mbolMDBConnect = False
        Catch ex As Exception
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Restores the window settings, fills the interval combo, stamps the version into the title,
    ''' schedules the first cycle and restores the saved control values. The registry check comes
    ''' last so it can override the restored auto-run state.
    ''' </summary>
    Private Sub frmRDPSession_Load(sender As Object, e As EventArgs) Handles Me.Load
        '-----------------------------------------------------------
        ' フォーム情報ファイルがあれば取得する.
        '-----------------------------------------------------------
        '                                         Form Size   Pos Scroll Value Grid
        pGetSaveFormSetting(basComm.eGetSave.eGet, Me, True, False, True, False, False, False, False)
        '-----------------------------------------------------------
        SetComboBox()

        Me.Text = (Me.Text _
            & " ver : " & pGetAppVersion(True))

        ' The tick fires every second to refresh the clock label and compare with mNextTime. The
        ' actual cycle length is the number of minutes chosen in cmbInterval.
        objTimer.Interval = 1000
        NextTime()
        lblTimePrev.Text = ""
        lblTimeNow.Text = Now.ToString(mFORMAT_HMS)

        ' Runs after SetComboBox, so a saved INTERVAL, LOG_MONTH_NUM, TIME_PREV or CHK_AUTO_RUN
        ' value replaces the defaults just set.
        GetSaveFormControlSetting(basComm.eGetSave.eGet)

        ' The list box is never shown. It only holds the raw server lines that CreateQueyBat
        ' splits again.
        lstServer.Visible = False
        '-----------------------------------------------------------
        ' StartUp に登録されているか? を確認する.
        '-------------------------------------------------------
        If pChkRegKey2AutoStart() = basComm.eRetCode.failed Then Exit Sub
        ' When startup registration is found, both boxes are checked, overriding a restored
        ' CHK_AUTO_RUN of False. chkStartUp_CheckedChanged only recolours the box here because
        ' mbolShown is still False, so nothing is written to the registry.
        chkStartUp.Checked = True
        chkAutoRun.Checked = True
        '-----------------------------------------------------------
    End Sub

    ''' <summary>
    ''' Performs the one-time start-up work on first display, then re-enables the buttons and clears
    ''' the busy message.
    ''' </summary>
    Private Sub frmRDPSession_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        '-----------------------------------------------------------
        ' 初期処理(画面が表示された時に実行)
        '-----------------------------------------------------------
        If mbolShown = False Then

            ' Set before the Resize call below, because Resize does no layout while this flag is
            ' False.
            mbolShown = True
            pShowMessageLabel(Me, lblMessage, True, "準備中です...", 3)
            pEnabledCommandBoutton(Me, False, False, True)

            ' A start through the startup registration opens minimized; a manual start brings the
            ' form to the front.
            If chkStartUp.Checked = False Then
                Me.Activate()
                Me.Focus()
            Else
                Me.WindowState = FormWindowState.Minimized
            End If

            ' Resize ignored every event raised before mbolShown was set, so it is called once
            ' here to lay out the controls.
            frmRDPSession_Resize(sender, e)

            lblMessageStatus.Visible = False

            ' Order matters. The server list must be loaded first, because MDBGetData keeps only
            ' rows whose IP appears in minfIp. GridIni builds the columns before the fill, and the
            ' timer starts last so no automatic cycle runs before the first load.
            GetSettingServerList()
            GridIni()
            MDBGetData()
            objTimer.Start()


        End If
        '-----------------------------------------------------------
        ' 初期処理終了時処理
        '-----------------------------------------------------------
        pEnabledCommandBoutton(Me, True, False, True)
        ' Clears the busy message shown at the top of first-time initialisation.
        pShowMessageLabel(Me, lblMessage, False, "", 3)

        Application.DoEvents()
        objGrid.Cursor = Me.DefaultCursor
        '-----------------------------------------------------------
    End Sub

    ''' <summary>
    ''' Enforces the minimum size and re-anchors the buttons, the grid and the two log lists to the
    ''' client area.
    ''' </summary>
    Private Sub frmRDPSession_Resize(sender As Object, e As EventArgs) Handles Me.Resize

        If mbolResize = True Then Exit Sub
        mbolResize = True

        Dim infWH As pinfWH

        ' The flag was already set above, so it is cleared again before leaving; otherwise every
        ' later resize would be ignored.
        If mbolShown = False Then
            mbolResize = False
            Exit Sub
        End If

        lblMessageStatus.Text = ""
        lblMessageStatus.Visible = False

        ' A minimized window reports a tiny size, so no clamping is done in that state.
        If Me.WindowState = FormWindowState.Minimized Then

        Else
            ' Example: dragging the width down to 700 sets it back to 830 and shows the "cannot
            ' get smaller" status text.
            If Me.Width < mMIN_WIDTH Then
                Me.Width = mMIN_WIDTH
                lblMessageStatus.Text = "これ以上小さくできません."
                lblMessageStatus.Visible = True
            End If
            If Me.Height < mMIN_HEIGHT Then
                Me.Height = mMIN_HEIGHT
                lblMessageStatus.Text = "これ以上小さくできません."
                lblMessageStatus.Visible = True
            End If

        End If

        Application.DoEvents()
        ' Read after DoEvents so that the clamped size has been applied before the client size is
        ' measured.
        infWH = pGetFormClientSize(Me)

        '----+----+----+----+----+----+----+----+
        ' ここから リサイズ描画処理.
        '          *----+----+----+----+----++ +
        cmdClose.Left = infWH.w - cmdClose.Width - 5
        ' The buttons and check boxes are chained leftwards from cmdClose with 5 pixel gaps, so
        ' they stay right-aligned at any width.
        cmdCreateBat.Left = cmdClose.Left - 5 - cmdCreateBat.Width
        chkStartUp.Left = cmdCreateBat.Left - 5 - chkStartUp.Width
        chkAutoRun.Left = chkStartUp.Left - 5 - chkAutoRun.Width

        ' The grid keeps equal left and right margins. Its height leaves room below for the status
        ' strip, a 15 pixel gap and the log lists.
        objGrid.Width = infWH.w - (objGrid.Left * 2)
        objGrid.Height = infWH.h - objGrid.Top - objStatus.Height - 15 - lstLog.Height

        ' Both log lists sit 5 pixels under the grid on the same row.
        lstLog.Top = objGrid.Top + objGrid.Height + 5
        lstErr.Top = lstLog.Top

        ' lstErr keeps the same right margin as lstLog's left margin, and lstLog stretches to 5
        ' pixels short of lstErr.
        lstErr.Left = infWH.w - lstLog.Left - lstErr.Width
        lstLog.Width = lstErr.Left - 5


        mbolResize = False
    End Sub

    ''' <summary>
    ''' A full cycle: import the log files, refresh the grid, then run the daily housekeeping.
    ''' objTimer_Tick calls this directly when auto-run is on.
    ''' </summary>
    Private Sub cmdCheck_Click(sender As Object, e As EventArgs) Handles cmdCheck.Click
        '-----------------------------------------------------------
        If mbolEvents = True Then Exit Sub
        mbolEvents = True
        '-----------------------------------------------------------
        pShowMessageLabel(Me, lblMessage, True, "取込中です...", 3)
        pEnabledCommandBoutton(Me, False, False, True)

        ' MDBCheckLog, MDBGetData and the housekeeping steps each open and close the shared
        ' connection themselves, so they can run in any order.
        MDBCheckLog()

        pShowMessageLabel(Me, lblMessage, True, "検索中です...", 3)
        MDBGetData()

        pShowMessageLabel(Me, lblMessage, True, "ログ削除です...", 3)
        ' DelAll does real work at most once per day per step, gated by the marker files.
        DelAll()

        pEnabledCommandBoutton(Me, True, False, True)
        pShowMessageLabel(Me, lblMessage, False, "", 3)

        Application.DoEvents()
        objGrid.Cursor = Me.DefaultCursor
        '-----------------------------------------------------------
        mbolEvents = False

        '-----------------------------------------------------------

    End Sub

    ''' <summary>
    ''' Closing through the button is refused while auto-run is checked, so an unattended instance
    ''' is not stopped by accident.
    ''' </summary>
    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        '-----------------------------------------------------------
        '確認
        '-----------------------------------------------------------
        If chkAutoRun.Checked = True Then
            lblMessageStatus.Text = " [自動実行]中は、操作できません."
            lblMessageStatus.Visible = True
            Application.DoEvents()
            Exit Sub
        End If
        Me.Close()
        '-----------------------------------------------------------
    End Sub

    ''' <summary>
    ''' Writes the batch file that produces the log files. Refused while auto-run is checked and
    ''' guarded against re-entry.
    ''' </summary>
    Private Sub cmdCreateBat_Click(sender As Object, e As EventArgs) Handles cmdCreateBat.Click

        If chkAutoRun.Checked = True Then
            lblMessageStatus.Text = " [自動実行]中は、操作できません."
            lblMessageStatus.Visible = True
            Application.DoEvents()
            Exit Sub
        End If
        '-----------------------------------------------------------
        If mbolEvents = True Then Exit Sub
        mbolEvents = True
        '-----------------------------------------------------------
        pShowMessageLabel(Me, lblMessage, True, "処理中です...", 3)

        pEnabledCommandBoutton(Me, False, False, True)

        '-----------------------------------------------------------
        GetSettingServerList()
        ' The server list is reloaded first, so the batch reflects the current contents of the
        ' server file.
        CreateQueyBat()
        '-----------------------------------------------------------

        pEnabledCommandBoutton(Me, True, False, True)
        pShowMessageLabel(Me, lblMessage, False, "", 3)

        Application.DoEvents()
        objGrid.Cursor = Me.DefaultCursor

        '-----------------------------------------------------------
        mbolEvents = False

        '-----------------------------------------------------------

    End Sub

    ''' <summary>
    ''' Opens the server file for editing. If it does not exist yet, a template is created instead.
    ''' </summary>
    Private Sub cmdServer_Click(sender As Object, e As EventArgs) Handles cmdServer.Click

        Dim strIniFile As String = GetFileSettingServer()
        Dim strErr As String = ""

        '-----------------------------------------------------------
        ' 設定ファイルの有無.
        '-----------------------------------------------------------
        pRetVal = pChk_File(strIniFile)
        If pRetVal = basComm.eRetCode.failed Then
            strErr = "対象サーバーが設定されていないようです."
            strErr &= ControlChars.NewLine & "設定をしてください."
            MessageBox.Show(Me, strErr, "確認",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' False suppresses CreateFileSettingServer's own message because one has just been
            ' shown.
            Call CreateFileSettingServer(strIniFile, False)
            Exit Sub
        End If

        pOpenExplorer(strIniFile)

    End Sub

    Private Sub cmdOpenFolderLog_Click(sender As Object, e As EventArgs) Handles cmdOpenFolderLog.Click
        Dim strPath As String = GetFolderLog()
        pOpenExplorer(strPath)
    End Sub


    ''' <summary>
    ''' Green marks auto-run as active; otherwise the form's own background colour is used.
    ''' </summary>
    Private Sub chkAuto_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutoRun.CheckedChanged
        If chkAutoRun.Checked = True Then
            chkAutoRun.BackColor = Color.LightGreen
        Else
            chkAutoRun.BackColor = MyBase.BackColor
        End If
    End Sub

    ''' <summary>
    ''' Registers or removes automatic start. On failure, or when the user says No, the check box is
    ''' put back to match the registry.
    ''' </summary>
    Private Sub chkStartUp_CheckedChanged(sender As Object, e As EventArgs) Handles chkStartUp.CheckedChanged

        If chkStartUp.Checked = True Then
            chkStartUp.BackColor = Color.LightGreen
        Else
            chkStartUp.BackColor = MyBase.BackColor
        End If

        ' The colour is updated above even during Load, but registry changes only happen after the
        ' form has been shown.
        If mbolShown = False Then Exit Sub
        If mbolEvents = True Then Exit Sub
        ' The Checked assignments below raise this handler again. With the flag set, those nested
        ' calls only recolour the box.
        mbolEvents = True

        Dim strMsg As String = "レジストリ登録に失敗しました."

        If chkStartUp.Checked = True Then
            pRetVal = pREGSet2AutoRun()
            If pRetVal = basComm.eRetCode.ok Then
                strMsg = "自動実行に登録しました."
                MessageBox.Show(Me, strMsg, "確認",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Exclamation)
            Else
                strMsg = "レジストリ登録に失敗しました."
                MessageBox.Show(Me, strMsg, "確認",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Exclamation)
                ' The registration failed, so the box is unchecked to match.
                chkStartUp.Checked = False
            End If
        Else

            strMsg = "自動起動を解除します."
            strMsg = strMsg & ControlChars.NewLine _
                            & "よろしいですか?"
            Select Case MessageBox.Show(Me, strMsg, "確認",
                                        MessageBoxButtons.YesNo,
                                        MessageBoxIcon.Question)
                ' No keeps the registration, so the box is re-checked.
                Case DialogResult.No
                    chkStartUp.Checked = True

                Case Else

                    pRetVal = pREGSet2AutoRun()
                    pRetVal = pREGDel2AutoRun()
                    ' Only the result of pREGDel2AutoRun decides the final state of the box.
                    If pRetVal = basComm.eRetCode.ok Then
                        chkStartUp.Checked = False
                    Else
                        chkStartUp.Checked = True

                        strMsg = "レジストリ登録削除に失敗しました."
                        MessageBox.Show(Me, strMsg, "確認",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)

                    End If
            End Select

        End If
        mbolEvents = False

    End Sub

    ''' <summary>
    ''' Every second: once mNextTime has passed it stamps the run time, runs a cycle if auto-run is
    ''' on, and schedules the next one; otherwise it only updates the clock.
    ''' </summary>
    Private Sub objTimer_Tick(sender As Object, e As EventArgs) Handles objTimer.Tick

        ' The timer is stopped while cmdCheck_Click runs, because its DoEvents calls would
        ' otherwise let further ticks start a nested cycle.
        If Now > mNextTime Then
            lblTimePrev.Text = Now.ToString(mFORMAT_YMDHMS)
            '----+----+----+----+
            If chkAutoRun.Checked = True Then
                '----+----+----+----+

                objTimer.Stop()

                '----------------------------------------------------
                cmdCheck_Click(sender, e)
                '----------------------------------------------------

                objTimer.Start()
            End If

            ' Rescheduled even when auto-run is off, so the next-time label keeps moving forward.
            NextTime()
        Else
            '----+----+----+----+----+----+----+----+
            lblTimeNow.Text = Now.ToString(mFORMAT_HMS)
        End If
        ' Hides status text such as the size warning on the next tick.
        lblMessageStatus.Visible = False
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Reschedules from now with the new interval. Ignored while another guarded handler is
    ''' running.
    ''' </summary>
    Private Sub cmbInterval_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbInterval.SelectedIndexChanged
        If mbolEvents = True Then Exit Sub
        mbolEvents = True
        objTimer.Stop()

        NextTime()

        objTimer.Start()
        mbolEvents = False
    End Sub

    ''' <summary>
    ''' Selecting an error line copies its full text into the status label. putLog's automatic
    ''' selection of the newest line triggers this as well.
    ''' </summary>
    Private Sub lstErr_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstErr.SelectedIndexChanged

        If lstErr.Items.Count = 0 Then Exit Sub

        lblMessageStatus.Text = lstErr.Text
        lblMessageStatus.Visible = True

    End Sub
    ''' <summary>
    ''' Sets mNextTime to now plus the number of minutes in cmbInterval. Example: "15" chosen at
    ''' 10:20:00 gives 10:35:00. Text that converts to 0 falls back to 5 minutes.
    ''' </summary>
    Private Sub NextTime()
        Dim intMinInterval As Integer = CInt(pIn2Number(cmbInterval.Text))
        If intMinInterval = 0 Then intMinInterval = 5
        mNextTime = (DateAdd(DateInterval.Minute, intMinInterval, Now))
        lblTimeNext.Text = mNextTime.ToString(mFORMAT_YMDHMS)
    End Sub

#Region "パス"
    ''' <summary>
    ''' Folder "log" beside the exe. The generated batch writes its result files here, and
    ''' MDBCheckLog imports them from here.
    ''' </summary>
    Private Function GetFolderLog() As String
        Dim strPath As String = ""

        strPath = pAdd_PathFileNet(pGetPath2Exe(), "log")

        Return strPath
    End Function

    ''' <summary>
    ''' Parent of the yyyyMM monthly folders that receive the imported files. DelFileLogFolder
    ''' prunes them.
    ''' </summary>
    Private Function GetFolderLogBackUp() As String
        Dim strPath As String = ""

        strPath = pAdd_PathFileNet(GetFolderLog(), "Backup")

        Return strPath
    End Function

    ''' <summary>
    ''' Folder that holds the working MDB, the server file and the daily marker files.
    ''' </summary>
    Private Function GetFolderSetting() As String
        Dim strPath As String = ""

        strPath = pAdd_PathFileNet(pGetPath2Exe(), mPATH_SETTING)

        Return strPath
    End Function

#End Region

#Region "セーブファイル"

    ''' <summary>
    ''' Full path of the server list file inside the Setting folder.
    ''' </summary>
    Private Function GetFileSettingServer() As String
        Dim strPath As String = ""

        strPath = pAdd_PathFileNet(pGetPath2Exe(), mPATH_SETTING)
        strPath = pAdd_PathFileNet(strPath, mFILE_SETTING_SERVER)

        Return strPath
    End Function

#End Region

#Region "セーブファイル"
    ''' <summary>
    ''' Reads or writes the form's control values as KEY:value lines in an ini file named after the
    ''' executable and the form. Unknown keys and lines without a colon are ignored on read.
    ''' </summary>
    Private Sub GetSaveFormControlSetting(bolGet As basComm.eGetSave)
        '-----------------------------------------------------------
        ' フォームのコントロールの設定.
        '-----------------------------------------------------------

        Dim strPathRoot As String = pGetPath2GalratecAppSettingExeRoute()
        Dim strFileFull As String = ""
        Dim strBuffer As String
        Dim cellNo As Integer = 0

        Dim strCellName As String
        Dim strCellVal As String = ""
        Dim cellNumVal As Double = 0
        Dim bolWork As Boolean = False


        '----+----+----+----+----+----+----+----+----+----+----+----+----+----+
        ' ファイルのフル名.
        '----+----+----+----+----+----+----+----+----+----+----+----+----+
        strFileFull = pAdd_PathFile(strPathRoot,
                                    pGetApp2RouteExecuteName() _
                                    & "_" & Me.Name _
                                    & ".ini")
        ' Read mode: a missing file leaves the defaults in place.
        If bolGet = basComm.eGetSave.eGet Then
            '----+----+----+----+----+
            ' フォーム情報ファイルがあれば取得する.
            '----+----+----+----+----+
            '                                    Form Size   Pos Scroll Value Grid
            If File.Exists(strFileFull) = False Then
                ' *----Exit----**************************************************
                Exit Sub
            End If

            '----+----+----+----+----+----+----+----+----+----+
            Dim r As System.IO.StreamReader = New System.IO.StreamReader(strFileFull, System.Text.Encoding.GetEncoding("Shift-JIS"))
            Try
                Do
                    strBuffer = r.ReadLine()
                    ' At end of file ReadLine returns Nothing, which VB compares equal to "", so
                    ' Continue Do goes straight to the Loop Until test and the loop ends.
                    If strBuffer = "" Then Continue Do
                    cellNo = InStr(strBuffer, ":")
                    If cellNo > 0 Then
                        ' The key keeps its colon because Mid stops at cellNo. Example:
                        ' "INTERVAL:15" gives "INTERVAL:" and "15". Header lines such as "# File
                        ' Make Date:..." produce keys that no Case matches.
                        strCellName = Mid(strBuffer, 1, cellNo)
                        strCellVal = Mid(strBuffer, cellNo + 1)
                        ' Case-insensitive, so "True" written by the save branch restores a
                        ' checked box; any other text unchecks it.
                        If UCase(strCellVal) = "TRUE" Then
                            bolWork = True
                        Else
                            bolWork = False
                        End If

                        cellNumVal = pIn2Number(strCellVal)

                        Select Case strCellName
                            Case "INTERVAL:"
                                cmbInterval.Text = strCellVal

                            Case "LOG_MONTH_NUM:"
                                ' Zero, a negative value or text that converts to 0 falls back to
                                ' 3 months.
                                If cellNumVal <= 0 Then cellNumVal = 3
                                txtLogMonthNum.Text = cellNumVal.ToString

                            Case "TIME_PREV:"
                                lblTimePrev.Text = strCellVal

                            Case "CHK_AUTO_RUN:"
                                chkAutoRun.Checked = bolWork

                        End Select
                    End If
                Loop Until strBuffer Is Nothing
                r.Close()
            Catch ex As Exception
            End Try

            Exit Sub
            '----+----+----+----+----+----+----+----+----+----+----+----+----+----+
            ' ローカルファイル作成.
            '----+----+----+----+----+----+----+----+----+----+----+----+----+----+
        End If

        ' Save mode deletes the old file first; if it cannot be deleted, nothing is written.
        If File.Exists(strFileFull) = True Then
            Try
                File.Delete(strFileFull)
            Catch ex As Exception
                Exit Sub
            End Try
        End If

        If File.Exists(strFileFull) = True Then Exit Sub

        ' Written in Shift-JIS, the same encoding the read branch uses.
        Dim w As System.IO.StreamWriter = New System.IO.StreamWriter(strFileFull, False, System.Text.Encoding.GetEncoding("Shift-JIS"))

        Try
            w.WriteLine("------------------------------------------------------")
            w.WriteLine("# File Make Date:" _
                        & Format(Now, mFORMAT_YMDHMS))
            w.WriteLine("------------------------------------------------------")

            strCellName = "INTERVAL:" & cmbInterval.Text.Trim
            w.WriteLine(strCellName)

            strCellName = "LOG_MONTH_NUM:" & txtLogMonthNum.Text.Trim
            w.WriteLine(strCellName)

            strCellName = "TIME_PREV:" & lblTimePrev.Text.Trim
            w.WriteLine(strCellName)

            ' Boolean.ToString writes "True" or "False", which the UCase test above accepts.
            strCellName = "CHK_AUTO_RUN:" & chkAutoRun.Checked.ToString
            w.WriteLine(strCellName)

            w.Close()

        Catch ex As Exception
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Creates the Setting folder and a template server file, optionally tells the user to fill it
    ''' in, and opens it so the user can edit it.
    ''' </summary>
    Private Sub CreateFileSettingServer(strFileFull As String, bolPutMsg As Boolean)
        Dim w As StreamWriter = Nothing
        pCreateFolder(GetFolderSetting())
        Try
            w = New StreamWriter(strFileFull,
                                    False,
                                    System.Text.Encoding.GetEncoding("Shift-JIS"))

            ' Every header line starts with "#", so GetSettingServerList skips all of them.
            w.WriteLine("#----+----+----+----+----+----+----+----+----+----+")
            w.WriteLine("# App      : " & pGetAppExeName())
            w.WriteLine("# Version  : " & pGetAppVersion(True))
            w.WriteLine("# FileSave : " & Now.ToString(mFORMAT_YMDHMS))
            w.WriteLine("#----+----+----+----+----+----+----+----+----+----+")
            w.WriteLine("")
            ' Hint for the expected line layout: an IP, one tab, a server name.
            w.WriteLine("#IPADDRESS <TAB> SERVER_NAME")
            w.WriteLine("")
            w.WriteLine("")
            w.WriteLine("")
            w.WriteLine("")
            w.WriteLine("")
            w.Close()
            If bolPutMsg = True Then

                Dim strMsg = "対象サーバーの設定をしてください."
                MessageBox.Show(Me, strMsg, "確認",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information)
            End If

            ' Opens the new file so the user can enter the servers.
            Call pOpenExplorer(strFileFull)
        Catch ex As Exception

        End Try

        ' Brings the form back to the front after the message box and the opened file.
        Me.Activate()
        Me.Focus()
    End Sub

#End Region

    ''' <summary>
    ''' Rebuilds lstServer and minfIp from the server file, creating the file when it is missing.
    ''' Lines that are blank, start with "#" or do not split into exactly two tab-separated parts
    ''' are skipped.
    ''' </summary>
    Public Sub GetSettingServerList()

        Dim strIniFile As String = GetFileSettingServer()
        Dim strBuffer As String
        Dim strServerValue As String() = Nothing
        '-----------------------------------------------------------
        lstServer.Items.Clear()
        lstServer.Sorted = False

        ' Shrinks minfIp back to a single slot before the records are added.
        ReDim minfIp(0)


        '-----------------------------------------------------------
        ' 設定ファイルの有無.
        '-----------------------------------------------------------
        pRetVal = pChk_File(strIniFile)
        If pRetVal = basComm.eRetCode.failed Then
            Call CreateFileSettingServer(strIniFile, True)
            Exit Sub
        End If
        Try
            '----------------------------------------------------+
            Dim r As System.IO.StreamReader = Nothing
            r = New System.IO.StreamReader(strIniFile,
                                           System.Text.Encoding.GetEncoding("Shift-JIS"))
            '----------------------------------------------------+
            Do

                strBuffer = r.ReadLine()
                ' Blank lines are skipped, and end of file (Nothing compares equal to "") ends the
                ' loop through the Loop Until test.
                If strBuffer = "" Then Continue Do
                '----+----+----+----+----+----+----+----+
                ' 先頭に"#"を認識した場合は、終了.
                '----+----+----+----+----+----+----+
                If strBuffer.IndexOf("#") = 0 Then Continue Do
                '----+----+----+----+----+----+----+----+
                ' 2ブロック?
                '----+----+----+----+----+----+----+----+
                strServerValue = strBuffer.Split(New Char() {ControlChars.Tab})
                If strServerValue.Length <> 2 Then
                    Continue Do
                End If

                ' The raw line is kept in lstServer for CreateQueyBat; the parsed values go into
                ' minfIp.
                lstServer.Items.Add(strBuffer)

                '----+----+----+----+----+----+----+----+
                mintminfIp += 1
                ReDim Preserve minfIp(mintminfIp)
                minfIp(mintminfIp).strIP = strServerValue(0).Trim
                ' The name is upper-cased, so the grid shows server names in capitals whatever
                ' case the file uses.
                minfIp(mintminfIp).strServerNm = strServerValue(1).Trim.ToUpper


            Loop Until strBuffer Is Nothing
            r.Close()
        Catch ex As Exception
        End Try

        ' Sorting is switched off while lines are added and on again afterwards, so the list ends
        ' up sorted by the full line text.
        lstServer.Sorted = True

        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Rebuilds the grid's columns: IP, server, latest count and twelve hour columns ending at the
    ''' current hour. Also sets fixed row heights, fonts and read-only cells. Rows are cleared too.
    ''' </summary>
    Private Sub GridIni(Optional bolSorted As Boolean = True)
        Dim strBuff As String = ""
        Dim grp As Graphics = Me.CreateGraphics()
        Dim BaseFontHeight As Integer = 10

        Dim intRetHour As Integer = 0

        '----+----+----+----+----+----+----+----+
        ' 2度処理しないようにガード.
        '    Levelでソートされる関係.
        '----+----+----+----+----+----+----+----+
        If mbolGridEventsIni = True Then Exit Sub
        ' The flag stays set until the end, so a nested call made through DoEvents does nothing.
        mbolGridEventsIni = True

        '----+----+----+----+----+----+----+----+
        Application.DoEvents()

        ' Redrawing is suspended while the columns are rebuilt, to avoid flicker.
        pControlRedrawOff(objGrid) '------これ以降コントロールの再描画を停止

        objGrid.AllowUserToAddRows = False

        '全てのデータをクリアする.
        objGrid.Rows.Clear()
        '全ての列をクリアする.
        objGrid.Columns.Clear()
        objGrid.EditMode = DataGridViewEditMode.EditOnEnter

        objGrid.RowTemplate.Height = 30
        objGrid.RowTemplate.MinimumHeight = 30
        objGrid.RowTemplate.Resizable = DataGridViewTriState.False

        objGrid.RowHeadersWidth = 20
        objGrid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        objGrid.ColumnHeadersHeight = 40

        'HeaderCell.の縦位置.
        objGrid.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        objGrid.RowCount = 0

        '選択するとセル単位で選択される.
        objGrid.SelectionMode = DataGridViewSelectionMode.CellSelect

        objGrid.MultiSelect = False

        objGrid.ColumnHeadersDefaultCellStyle.Font =
            New System.Drawing.Font(lblTimeNext.Font.FontFamily,
                                    BaseFontHeight,
                                    FontStyle.Regular)

        ' ロウ Font & 高さ  
        objGrid.DefaultCellStyle.Font =
            New System.Drawing.Font(lblTimeNext.Font.FontFamily,
                                    BaseFontHeight,
                                    FontStyle.Regular)

        '列を追加する."
        objGrid.Columns.Add("COL_" & COL_IP.ToString, "Ip Address")
        objGrid.Columns.Add("COL_" & COL_SERVER.ToString, "Server")
        objGrid.Columns.Add("COL_" & COL_LATESTCOUNT.ToString, "*")

        Dim i As Integer = 0
        ' The headers run from the hour eleven hours ago (i = 0) to the current hour (i = 11). At
        ' 14:xx the headers are 03 to 14; at 05:xx they are 18 to 23 followed by 00 to 05. Only
        ' the two-digit hour is shown, which MDBGetData matches against the pivot field names.
        For i = 0 To 11

            ' ------------------------------+
            intRetHour = Hour(
                            DateAdd(DateInterval.Hour,
                                    (12 - i - 1) * -1,
                                    Now()))
            ' Hour column i ends up at grid index 3 + i, after the three fixed columns.
            objGrid.Columns.Add("COL_" & CStr(2 + i),
                                intRetHour.ToString("00"))
        Next

        objGrid.ColumnHeadersVisible = True
        objGrid.RowHeadersVisible = False


        objGrid.EnableHeadersVisualStyles = False
        objGrid.ColumnHeadersDefaultCellStyle.BackColor = MyBase.BackColor
        objGrid.RowHeadersDefaultCellStyle.BackColor = MyBase.BackColor

        ' Every column is read-only and cannot be sorted. Widths are multiples of the width of "A"
        ' in the form font: 10 for IP and server, 3.2 for the count columns.
        For Each C As DataGridViewColumn In objGrid.Columns
            objGrid.Columns(C.Index).ReadOnly = True

            C.SortMode = DataGridViewColumnSortMode.NotSortable

            strBuff = "A"
            C.Width = CInt(grp.MeasureString(strBuff, MyBase.Font).Width)

            '左寄せ文字揃え
            objGrid.Columns(C.Index).CellTemplate.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

            Select Case C.Index

                Case COL_IP
                    C.Width = CInt(grp.MeasureString(strBuff, MyBase.Font).Width * 10)
                    objGrid.Columns(C.Index).CellTemplate.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

                Case COL_SERVER
                    C.Width = CInt(grp.MeasureString(strBuff, MyBase.Font).Width * 10)
                    objGrid.Columns(C.Index).CellTemplate.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

                Case Else
                    '真ん中寄せ文字揃え
                    C.Width = CInt(grp.MeasureString(strBuff, MyBase.Font).Width * 3.2)
                    objGrid.Columns(C.Index).CellTemplate.Style.Alignment = DataGridViewContentAlignment.MiddleCenter

            End Select

        Next

        '固定列は、左端から連続している必要がある.
        ' 幅を図って、左側に固定する???
        objGrid.Columns(COL_SERVER).Frozen = True

        ' Redrawing resumes once all the columns exist.
        pControlRedrawOn(objGrid) '------コントロールの再描画開始

        Application.DoEvents()
        ' Cleared last, so GridIni can run again on the next refresh.
        mbolGridEventsIni = False
        grp.Dispose()
    End Sub

    ''' <summary>
    ''' Writes batRDPSession.bat in the application folder. For each line of lstServer it queries
    ''' that server's user sessions into its own timestamped file in the log folder, in the name
    ''' layout that MDBCheckLog parses.
    ''' </summary>
    Private Function CreateQueyBat() As basComm.eRetCode

        CreateQueyBat = basComm.eRetCode.failed

        Dim strPath As String = GetFolderLog()
        Dim strFileNm As String = ""
        Dim strFileBat As String = ""
        Dim strFileLog As String = ""
        Dim strIniFile As String = GetFileSettingServer()
        Dim strErr As String = ""

        Dim i As Integer = 0
        Dim result() As String = Nothing
        Dim w As StreamWriter = Nothing

        lblMessageStatus.Visible = True
        lblMessageStatus.Text = ""

        Application.DoEvents()

        ' With no servers loaded, no batch is written and the server file is opened for editing
        ' instead.
        If lstServer.Items.Count = 0 Then
            strErr = "対象サーバーが設定されていないようです."
            strErr &= ControlChars.NewLine & "設定をしてください."
            MessageBox.Show(Me, strErr, "確認",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Call pOpenExplorer(strIniFile)
        Else

            Try
                '----------------------------------------------------
                strFileNm = "batRDPSession"
                ' Any old batch file is deleted and replaced, so the batch always matches the
                ' current server list.
                strFileBat = pAdd_PathFileNet(pGetAppPath(),
                                            strFileNm) & ".bat"

                pFileDelete(strFileBat, "")
                w = New StreamWriter(strFileBat,
                                            False,
                                            System.Text.Encoding.GetEncoding("Shift-JIS"))

                w.WriteLine("")
                ' Changes to the batch's own folder and drive, so the relative "MKDIR log" below
                ' creates the folder next to the batch.
                w.WriteLine("cd /d %~dp0")

                w.WriteLine("")
                w.WriteLine("REM ----+----+----+----+----+----+----+----+----+----+")
                w.WriteLine("REM Appliaction : " & pGetAppExeName())
                w.WriteLine("REM File Create : " & pIn2String(Now, False, mFORMAT_YMDHMS, False))
                w.WriteLine("REM ----+----+----+----+----+----+----+----+----+----+")
                w.WriteLine("")

                w.WriteLine("ECHO OFF")
                w.WriteLine("CLS")
                w.WriteLine("")

                ' Builds the run timestamp. Slashes are stripped from the date, and spaces in the
                ' time become zeros so an early hour such as " 9" becomes "09". Characters 0-1,
                ' 3-4 and 6-7 of the time give hours, minutes and seconds.
                w.WriteLine("set YYYYMMDD=%DATE:/=%")
                w.WriteLine("set TIMESTR=%time: =0%")
                w.WriteLine("set HH=%TIMESTR:~0,2%")
                w.WriteLine("set MN=%TIMESTR:~3,2%")
                w.WriteLine("set SS=%TIMESTR:~6,2%")
                w.WriteLine("")
                '----------------------------------------------------
                w.WriteLine("set FILE_YMDHMS=%YYYYMMDD%_%HH%%MN%%SS%")
                w.WriteLine("")
                '----------------------------------------------------
                w.WriteLine("REM 直下にログフォルダを作成する.")
                w.WriteLine("MKDIR log")
                '----------------------------------------------------
                '----------------------------------------------------
                w.WriteLine("")
                w.WriteLine("REM エラーのとき(何もない)ときは、2>(標準エラー出力)では何も出力されないので.")
                w.WriteLine("REM ファイルが空(0(Zero)バイト)か判断して、> で再実行する.")
                w.WriteLine("")

                '----+----+----+----+----+----+----+----+
                For i = 0 To lstServer.Items.Count - 1

                    result = lstServer.Items(i).ToString.Split(New Char() {ControlChars.Tab})
                    lblMessageStatus.Text = result(0).Trim & " 処理中..."
                    Application.DoEvents()

                    ' Name layout: timestamp, one "-", "IP.", then the IP with its dots turned
                    ' into underscores. MDBCheckLog splits on "-" and then "_" and turns the
                    ' underscores back into dots, so the name must contain exactly one "-".
                    strFileNm = "%FILE_YMDHMS%-IP." & result(0).ToString.Replace(".", "_") & ".txt"
                    strFileLog = pAdd_PathFileNet(strPath,
                                                strFileNm)

                    w.WriteLine("")
                    ' Quoted so that a log folder path containing spaces still works.
                    w.WriteLine("SET FILE_LOG=""" & strFileLog & """")
                    w.WriteLine("")
                    ' The first attempt captures only the error output, which is where a failed or
                    ' empty query reports.
                    w.WriteLine("QUERY.exe USER /server:" & result(0) & " 2> %FILE_LOG% ")
                    w.WriteLine("")
                    w.WriteLine("REM 出力結果ファイルが空のとき、2> ⇒ > として再処理する.")
                    w.WriteLine("")
                    ' %%~zF is the file's size. Zero bytes means nothing went to the error stream,
                    ' so the query is run again with normal output overwriting the file.
                    w.WriteLine("for %%F in (%FILE_LOG%) do (")
                    w.WriteLine("  if %%~zF==0 (")
                    w.WriteLine("    QUERY.exe USER /server:" & result(0) & " > %FILE_LOG% ")
                    w.WriteLine("  ) else (")
                    w.WriteLine("    ECHO 処理結果あり.")
                    w.WriteLine("  )")
                    w.WriteLine(")")
                    w.WriteLine("")

                Next
                w.WriteLine("")
                ' Ends the batch with exit code 0 whatever the individual queries returned.
                w.WriteLine("exit 0")
                w.Close()

                ' On success the message asks the user to register the batch in the task
                ' scheduler.
                strErr = "バッチファイルの作成しました."
                strErr &= ControlChars.NewLine & "タスクスケジューラの設定をしてください."
                MessageBox.Show(Me, strErr, "確認",
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)


            Catch ex As Exception
                strErr = "バッチファイルの作成に失敗しました."
                strErr &= " " & ex.Message
                strErr &= "のエラーがありました."
                MessageBox.Show(Me, strErr, "確認",
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End If


        lblMessageStatus.Visible = False
        lblMessageStatus.Text = ""
        Application.DoEvents()

    End Function

#Region "MDB共通"
    ''' <summary>
    ''' Prepares and opens mMDBConn on the working MDB in the Setting folder. The working copy is
    ''' copied from the MDB next to the exe when missing, and missing tables are added before the
    ''' OLE DB connection opens. Returns ok only when the connection is open and mbolMDBConnect is
    ''' True.
    ''' </summary>
    Private Function MDBConnect() As basComm.eRetCode

        MDBConnect = basComm.eRetCode.failed

        Dim strPath As String = pGetPath2Exe()
        Dim strPath2SoftMaster As String = pAdd_PathFileNet(strPath,
                                                                mPATH_SETTING)
        Dim strFileMdbOrig As String = pAdd_PathFileNet(strPath,
                                                mFILE_MDB)
        Dim strFileMdb As String = pAdd_PathFileNet(strPath2SoftMaster,
                                                    mFILE_MDB)

        Dim strErr As String = ""

        Dim bolRet As Boolean = False

        '----+----+----+----+----+----+----+----+----+----+----
        ' 作業用のSETTINGフォルダがない場合は、作成する.
        '----+----+----+----+----+----+----+----+----+----+----
        pCreateFolder(strPath2SoftMaster)

        ' Cleared first, so the flag only turns True after a successful open below.
        mbolMDBConnect = False

        '------------------------------------------------------
        ' .MDBファイルの存在チェック.exe.あたり check 済の時
        '------------------------------------------------------
        Try
            ' If the working copy is missing, the MDB beside the exe is copied in; if it is still
            ' missing afterwards, the function returns failed.
            pRetVal = pChk_File(strFileMdb)
            If pRetVal = basComm.eRetCode.failed Then
                pFileCopy(strFileMdbOrig, strFileMdb, True)
                pRetVal = pChk_File(strFileMdb)
                If pRetVal = basComm.eRetCode.failed Then
                    Exit Function
                End If
                bolRet = True
            Else
                bolRet = True
            End If

            ' MDB Check Create ...
            Call MDBChkTableField()
            '------------------------------------------------------
            ' Jetエンジン  .3.51/4.0 .NET Version
            '------------------------------------------------------
            If bolRet = False Then
                Exit Function
            End If
            '------------------------------------------------------
            pRetVal = pOLEDBConnectDB(strFileMdb, mMDBConn, "", "", False)
            ' MDBChkTableField has already opened its own ADODB connection and added missing
            ' tables before this OLE DB connection is opened.
            If pRetVal = basComm.eRetCode.failed Then
                '---------------------------------------------------------+
                strErr = "データベースに接続できませんでした."
                strErr &= vbCrLf & "管理者に連絡してください."
                Exit Function
            End If

            '-----------------------------------
            mbolMDBConnect = True
            '-----------------------------------
            '-----------------------------------
            MDBConnect = basComm.eRetCode.ok
            '-----------------------------------
        Catch ex As Exception
            Exit Function
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Imports every *.txt file in the log folder. For each file it derives the IP and survey time
    ''' from the file name and a session count from the content, inserts one T_RDP_SERVER row per IP
    ''' and time (plus a T_RDP_SERVER_STAT row on outage), then moves the file to this month's
    ''' backup folder. Files already in the table are only moved.
    ''' </summary>
    Private Function MDBCheckLog() As basComm.eRetCode

        MDBCheckLog = basComm.eRetCode.failed

        Dim strPathLog As String = GetFolderLog()
        Dim strPathLogBackUp As String = GetFolderLogBackUp()
        ' Replaced below with the yyyyMM subfolder of the backup folder.
        Dim strFOlderThisMonth As String = GetFolderLogBackUp()
        Dim aryFiles() As String = Nothing
        Dim aryFileLog() As String = Nothing
        Dim aryFileDateTime() As String = Nothing
        Dim strFileNm As String = ""
        Dim strFileFull As String = ""
        Dim strFileFullNext As String = ""
        Dim dtNow As DateTime = Now()
        Dim dtCheckDay As DateTime = Now()

        Dim strIp As String = ""
        Dim strDateTime As String = ""
        Dim intFileCountAdd As Integer = 0
        Dim intFileImportCount As Integer = 0
        Dim w As StreamWriter = Nothing
        Dim r As StreamReader = Nothing
        Dim strBufLine As String = ""
        Dim iHit As Integer = 0
        Dim strHit As String = ""

        Dim bolData As Boolean = False
        Dim bolFindAdd As Boolean = True

        Dim objCmd As New OleDb.OleDbCommand
        Dim dbR As OleDb.OleDbDataReader = Nothing
        Dim strSQL As String = ""
        Dim bolInsert As Boolean = False

        pRetVal = MDBConnect()
        If pRetVal = basComm.eRetCode.failed Then Exit Function

        ' *------------------------+
        pCreateFolder(strPathLog)
        ' Only the top level is scanned, so files already moved into the backup folders are not
        ' imported again.
        aryFiles = System.IO.Directory.GetFiles(strPathLog, "*.txt",
                                         System.IO.SearchOption.TopDirectoryOnly)

        ' With no files, the import is skipped but the connection is still closed at the end.
        If aryFiles.Length = 0 Then
        Else

            pCreateFolder(strPathLogBackUp)
            ' The backup month comes from the current time, not from the timestamp in the file
            ' name.
            strFOlderThisMonth = pAdd_PathFileNet(strPathLogBackUp,
                                                    dtNow.ToString("yyyyMM"))
            pCreateFolder(strFOlderThisMonth)

            ' Logs how many files were found before the import starts.
            putLog(lstLog, "取込ファイル数 : " & aryFiles.Count.ToString(mFORMAT_NUM0))
            Try
                objCmd.Connection = mMDBConn
                For intFileImportCount = 0 To aryFiles.Count - 1

                    ' Per-file state is reset, so no count, message or header flag carries over
                    ' from the previous file.
                    bolData = False
                    bolFindAdd = False
                    bolInsert = False
                    iHit = 0

                    strFileFull = aryFiles(intFileImportCount)
                    strFileNm = pGetFilePathName2FileNameNet(strFileFull)
                    strFileFullNext = pAdd_PathFileNet(strFOlderThisMonth,
                                                       strFileNm)

                    ' ファイルを閉じる. 
                    w = New StreamWriter(strFileFull, True, System.Text.Encoding.GetEncoding("Shift-JIS"))
                    ' Opening for append fails while another process still holds the file. The
                    ' outer Catch then sees the message containing 別のプロセス and ends the loop
                    ' quietly, leaving the remaining files for the next cycle.
                    w.Close()
                    '-----------------------------------
                    aryFileLog = strFileNm.Split(New Char() {"-"c})
                    'aryFileLog(0) = 20200209_094632

                    If aryFileLog.Length = 2 Then
                        ' Only a name with exactly one "-" is treated as a result file. Other
                        ' files are still read, but the database step is skipped for them and they
                        ' stay in the log folder.
                        bolData = True

                        ' Splitting "yyyyMMdd_HHmmss" on "_" gives the date digits, which
                        ' pInDateNum2Date turns into dtCheckDay, and the time digits.
                        aryFileDateTime = aryFileLog(0).Split(New Char() {"_"c})
                        pInDateNum2Date(aryFileDateTime(0), dtCheckDay)

                        ' The six time digits become HH:mm:ss. Example: "094632" gives "09:46:32".
                        strDateTime = Mid(aryFileDateTime(1), 1, 2) _
                        & ":" & Mid(aryFileDateTime(1), 3, 2) _
                        & ":" & Mid(aryFileDateTime(1), 5, 2)

                        ' The second part, e.g. "IP.a_b_c_d.txt", is lower-cased, stripped of
                        ' "ip." and ".txt", and its underscores become dots again.
                        strIp = aryFileLog(1).ToLower.Replace("ip.", "")
                        strIp = strIp.Replace(".txt", "") _
                                    .Replace("_", ".")
                        ' Date and time are joined into the survey timestamp used as the row key.
                        dtCheckDay = CDate(dtCheckDay.ToString("yyyy/MM/dd") _
                                           & " " & strDateTime)

                    End If

                    ' ログファイルの検証.
                    r = New StreamReader(strFileFull, System.Text.Encoding.GetEncoding("Shift-JIS"))
                    ' Scans the query output line by line, deciding between no users (count 0),
                    ' server unavailable (count -99), and counting "active" lines that follow the
                    ' header.
                    Do
                        strBufLine = r.ReadLine
                        ' Blank lines are skipped; end of file ends the loop through the Loop
                        ' Until test.
                        If strBufLine = "" Then Continue Do
                        ' Lower-casing lets "Active" match "active"; the Japanese phrases are not
                        ' affected.
                        strBufLine = strBufLine.ToLower

                        ' The query reported that no users exist: count 0 with the message
                        ' "セッションなし".
                        If strBufLine.IndexOf("に対するユーザーは存在しません") > -1 Then
                            iHit = 0
                            strHit = "セッションなし"
                        ElseIf strBufLine.IndexOf("サーバーを利用できません") > -1 Then
                            ' -99 marks an unreachable server. It is written as the session count,
                            ' logged to lstErr, and triggers the outage insert below.
                            iHit = -99
                            strHit = "RDPサーバー利用不可"

                            putLog(lstErr, "Error : " & strIp)
                            putLog(lstErr, "      : " & strHit)

                        ElseIf strBufLine.IndexOf("ユーザー名") > -1 Then
                            '-----------------------------------------------------------
                            ' セッション名などがあるパターン 0.
                            '           (Windows⇒Windows)
                            '-----------------------------------------------------------
                            '>                            2  Disc           39   2020/02/06 9:11
                            '
                            '-----------------------------------------------------------
                            ' セッション名などがあるパターン 1.
                            ' ★ID がない = Windows⇒Linux RDPセッションすら取れない.
                            '-----------------------------------------------------------
                            ' セッション名などがあるパターン 2.
                            '-----------------------------------------------------------

                            'Ctx_WalkStation0              1    Active      4:30   2019/12/16 8:53:05

                            If strBufLine.IndexOf("セッション名") > -1 Then
                                ' Only a header line containing both the user name and the session
                                ' name captions enables counting, so "active" lines in output
                                ' without that header are not counted.
                                bolFindAdd = True
                            End If

                        ElseIf strBufLine.IndexOf("active") > -1 And bolFindAdd = True Then
                            ' Each "active" line after the header adds one session. Example: a
                            ' header, two Active lines and one Disc line give 2 with the message
                            ' "-".
                            iHit += 1
                            strHit = "-"
                        End If

                    Loop Until strBufLine Is Nothing
                    ' The reader is closed before the file is moved below.
                    r.Close()

                    '---+----+----+
                    If bolData = False Then Continue For
                    '---+----+----+

                    Try

                        '-----------------------------------
                        ' 当該日付の IP があるか check.
                        '     Insert or Update.
                        '-----------------------------------
                        strSQL = "SELECT "
                        strSQL = strSQL & " t.セッション数 "
                        strSQL = strSQL & " FROM T_RDP_SERVER AS t"

                        ' The date goes in as a Jet #...# literal, while the IP is passed through
                        ' the "?" placeholder; OLE DB binds placeholders by position, so the
                        ' parameter name is only a label.
                        strSQL = strSQL & " WHERE    t.調査日   =#" _
                                        & pIn2String(dtCheckDay, False, mFORMAT_YMDHMS, False) & "#"
                        strSQL = strSQL & " AND      t.IPADDRESS = ?"

                        objCmd.CommandText = strSQL
                        objCmd.Parameters.Clear()
                        objCmd.Parameters.AddWithValue("@IPADDRESS", strIp)

                        dbR = objCmd.ExecuteReader()
                        ' No row for this IP and time means the file has not been imported yet.
                        If dbR.HasRows = False Then
                            bolInsert = True
                        Else
                            dbR.Read()
                            bolInsert = False
                        End If
                        dbR.Close()
                        '-----------------------------------
                        ' カウントをロジカルに考慮する.
                        ' Insert の場合を考慮(1件目処理にて、あるはずだから ...)
                        '-----------------------------------
                        If bolInsert = False Then
                            ' Already imported: a file of the same name already in the month
                            ' folder is deleted before the move below.
                            pRetVal = pChk_File(strFileFullNext)
                            If pRetVal = basComm.eRetCode.failed Then
                            Else
                                Call pFileDelete(strFileFullNext, "")
                            End If
                        Else
                            '-----------------------------------
                            ' Insert 処理して.
                            ' 正常に終了の場合、ファイルを移動して次ファイルへ ..
                            '-----------------------------------

                            strSQL = " InSert Into T_RDP_SERVER ( "

                            ' Insert column order. The count is written as a literal, and the IP
                            ' and the message are the two positional parameters in that order.
                            strSQL = strSQL & "  IPADDRESS"
                            strSQL = strSQL & " ,調査日"
                            strSQL = strSQL & " ,セッション数"
                            strSQL = strSQL & " ,MESSAGE"

                            strSQL = strSQL & " ) Values ("

                            strSQL = strSQL & "  ?"
                            strSQL = strSQL & " ,#" & pIn2String(dtCheckDay, False,
                                                                 mFORMAT_YMDHMS, False) & "#"
                            ' The -99 outage marker is stored as the session count as well.
                            strSQL = strSQL & " , " & iHit.ToString
                            strSQL = strSQL & " ,?"


                            strSQL = strSQL & " ) "

                            objCmd.CommandText = strSQL
                            objCmd.Parameters.Clear()
                            objCmd.Parameters.AddWithValue("@IPADDRESS", strIp)
                            objCmd.Parameters.AddWithValue("@MESSAGE", strHit)
                            objCmd.ExecuteNonQuery()

                            ' Counts only new rows, for the "追加数" log line after the loop.
                            intFileCountAdd += 1
                        End If

                        '-----------------------------------
                        ' データベース停止
                        '-----------------------------------
                        If iHit = -99 Then
                            '-----------------------------------
                            ' 当該日付の IP があるか check.
                            '     Insert or Update.
                            '-----------------------------------
                            strSQL = "SELECT "
                            ' An outage is also recorded in T_RDP_SERVER_STAT, at most once per IP
                            ' and timestamp, because the existing-row check comes first.
                            strSQL = strSQL & " t.MESSAGE "
                            strSQL = strSQL & " FROM T_RDP_SERVER_STAT AS t"

                            strSQL = strSQL & " WHERE    t.停止日   =#" _
                                            & pIn2String(dtCheckDay, False, mFORMAT_YMDHMS, False) & "#"
                            strSQL = strSQL & " AND      t.IPADDRESS = ?"

                            objCmd.CommandText = strSQL
                            objCmd.Parameters.Clear()
                            objCmd.Parameters.AddWithValue("@IPADDRESS", strIp)

                            '-----------------------------------
                            ' カウントをロジカルに考慮する.
                            ' Insert の場合を考慮(1件目処理にて、あるはずだから ...)
                            '-----------------------------------
                            dbR = objCmd.ExecuteReader()
                            If dbR.HasRows = False Then
                                bolInsert = True
                            Else
                                dbR.Read()
                                bolInsert = False
                            End If
                            dbR.Close()

                            If bolInsert = False Then

                            Else

                                strSQL = " InSert Into T_RDP_SERVER_STAT ( "

                                strSQL = strSQL & "  IPADDRESS"
                                strSQL = strSQL & " ,停止日"
                                strSQL = strSQL & " ,MESSAGE"

                                strSQL = strSQL & " ) Values ("

                                strSQL = strSQL & "  ?"
                                strSQL = strSQL & " ,#" & pIn2String(dtCheckDay, False,
                                                                     mFORMAT_YMDHMS, False) & "#"
                                strSQL = strSQL & " ,?"

                                strSQL = strSQL & " ) "

                                objCmd.CommandText = strSQL
                                objCmd.Parameters.Clear()
                                objCmd.Parameters.AddWithValue("@IPADDRESS", strIp)
                                objCmd.Parameters.AddWithValue("@MESSAGE", strHit)
                                objCmd.ExecuteNonQuery()

                            End If
                            '-----------------------------------
                        End If

                        ' Every file with a usable name is moved to the month folder, whether it
                        ' was just inserted or was already present. An exception in this block
                        ' logs the IP and message and goes on to the next file, leaving that file
                        ' in the log folder.
                        pRetVal = pFileMove(strFileFull, strFileFullNext)
                        pRetVal = pChk_File(strFileFullNext)

                    Catch ex As Exception
                        putLog(lstErr, "Error : " & strIp)
                        putLog(lstErr, "      : " & ex.Message)
                    End Try


                Next
            Catch ex As Exception
                ' Files still being written are skipped without an error entry; they remain in the
                ' log folder for the next cycle.
                If ex.Message.IndexOf("別のプロセス") > -1 Then
                    '取込み中(Write)なので、処理しない次回も処理されるから.
                Else
                    putLog(lstErr, "Error : " & strIp)
                    putLog(lstErr, "      : " & ex.Message)
                End If
            Finally
                ' The command is disposed whether the loop finished or stopped early.
                objCmd.Dispose()
            End Try
            ' Reports how many rows were inserted in this run.
            putLog(lstLog, "    追加数     : " & intFileCountAdd.ToString(mFORMAT_NUM0))
        End If

        ' The connection is closed on every path after a successful connect, even when there were
        ' no files.
        Try
            mMDBConn.Close()
            mMDBConn.Dispose()
            mbolMDBConnect = False
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the grid from T_RDP_SERVER. There is one row per IP that has data in the last
    ''' twelve hours and is listed in the server file. The row shows its server name, its latest
    ''' count, and the hourly maximum under the matching hour column.
    ''' </summary>
    Private Function MDBGetData() As basComm.eRetCode

        MDBGetData = basComm.eRetCode.failed

        '----+----+----+----+----+----+----+----+
        Dim objCmd As New OleDb.OleDbCommand
        Dim dbR As OleDb.OleDbDataReader = Nothing
        Dim objLastWorkCmd As New OleDb.OleDbCommand
        Dim dbLastWorkR As OleDb.OleDbDataReader = Nothing
        Dim strSQL As String = ""
        Dim strErr As String = ""
        Dim intRow As Integer = -1
        Dim bolIpfind As Boolean = False
        Dim strStripTimeST As String
        Dim strStripTimeED As String

        Dim strIp As String
        Dim strServerNm As String
        Dim intCountLatest As Integer
        Dim intCountHour As Integer
        Dim intCol As Integer

        Dim i As Integer

        '----+----+----+----+----+----+----+----+
        ' 検索する日付.
        '----+----+----+----+----+----+----+----+

        '----+----+----+----+----+----+----+----+
        Dim stripTimeST As DateTime = Now()
        ' The start is the top of the current hour minus 11 hours. At 14:25 the range runs from
        ' 03:00:00 to 14:25, which gives twelve hourly buckets and matches the twelve hour columns
        ' built by GridIni.
        stripTimeST = DateAdd(DateInterval.Hour,
                              -11,
                              CDate(stripTimeST.ToString(mFORMAT_YMDH) & ":00:00"))

        ' The window start as text for the #...# literals; the end is taken from Now just below.
        strStripTimeST = stripTimeST.ToString(mFORMAT_YMDHMS)

        stripTimeST = Now()

        strStripTimeED = stripTimeST.ToString(mFORMAT_YMDHMS)

        strIp = ""
        strServerNm = ""
        intCountLatest = 0
        intCountHour = 0
        i = 0
        '----+----+----+----+----+----+----+----+----+----+----+----+----+
        ' 初期処理.（念の為.)
        '----+----+----+----+----+----+----+----+----+----+----+----+----+
        If mbolGridReadData = True Then Exit Function

        ' GridIni clears the rows and re-heads the hour columns relative to now before any data is
        ' added; afterwards the guard flags are set for the duration of the load.
        Call GridIni()

        '----+----+----+----+----+----+----+----+
        ' 2度処理しないようにガード.
        '    Levelでソートされる関係.
        '----+----+----+----+----+----+----+----+
        mbolGridEventsIni = True
        ' Both flags are cleared again on a connect failure, and at the end of a normal run.
        mbolGridReadData = True
        '----+----+----+----+----+----+----+----+
        pRetVal = MDBConnect()
        ' Without a connection the grid stays empty with fresh headers.
        If pRetVal = basComm.eRetCode.failed Then
            mbolGridEventsIni = False
            mbolGridReadData = False
            Exit Function
        End If

        '----+----+----+----+----+----+----+----+
        pControlRedrawOff(objGrid) '------これ以降コントロールの再描画を停止
        Try
            objCmd.Connection = mMDBConn
            objLastWorkCmd.Connection = mMDBConn
            ' TMP_SERVER is emptied at the start of every refresh.
            strSQL = "DELETE FROM TMP_SERVER"
            objCmd.CommandText = strSQL
            objCmd.ExecuteNonQuery()

            ' Crosstab query. It returns one row per IP in the window with IPADDRESS as field 0,
            ' then one field per hour that has any data, named yyyy/mm/dd-hh and holding the
            ' highest count in that hour.
            strSQL = " TRANSFORM Max(t.[セッション数]) AS セッション数最大"
            strSQL = strSQL & " SELECT t.IPADDRESS"
            strSQL = strSQL & " FROM T_RDP_SERVER AS t"

            strSQL = strSQL & " WHERE    t.調査日   >=#" _
                            & strStripTimeST & "#"
            strSQL = strSQL & " AND      t.調査日   <=#" _
                            & strStripTimeED & "#"

            strSQL = strSQL & " GROUP BY t.IPADDRESS "

            strSQL = strSQL & " ORDER BY t.IPADDRESS "

            strSQL = strSQL & " PIVOT Format$([調査日],'yyyy/mm/dd-hh')"

            objCmd.CommandText = strSQL

            dbR = objCmd.ExecuteReader()
            ' With no rows in the window the grid keeps only its headers.
            If dbR.HasRows = False Then
            Else

                Call Application.DoEvents()

                Do While dbR.Read = True

                    bolIpfind = False
                    intCountLatest = 0
                    intCountHour = 0
                    strIp = pIn2String(dbR("IPADDRESS"), False, "", False)
                    ' Linear search of minfIp for the IP. IPs missing from the server file are
                    ' skipped, and listed servers without data get no row.
                    For i = 0 To mintminfIp
                        If strIp <> minfIp(i).strIP Then Continue For
                        bolIpfind = True
                        strServerNm = minfIp(i).strServerNm
                        Exit For
                    Next

                    If bolIpfind = False Then
                        Continue Do
                    End If

                    ' Latest count: the first row of the descending order is the most recent
                    ' survey since the window start.
                    strSQL = "SELECT "
                    strSQL = strSQL & " t.セッション数 "
                    strSQL = strSQL & " FROM T_RDP_SERVER AS t"

                    strSQL = strSQL & " WHERE    t.調査日   >=#" _
                                    & strStripTimeST & "#"
                    strSQL = strSQL & " AND      t.IPADDRESS = ?"
                    strSQL = strSQL & " ORDER BY t.調査日 DESC"

                    objLastWorkCmd.CommandText = strSQL
                    objLastWorkCmd.Parameters.Clear()
                    objLastWorkCmd.Parameters.AddWithValue("@IPADDRESS", strIp)
                    dbLastWorkR = objLastWorkCmd.ExecuteReader()

                    If dbLastWorkR.HasRows = False Then
                        'objGrid[col, 行]
                    Else

                        dbLastWorkR.Read()
                        ' The most recent count in the window, whichever hour it falls in.
                        intCountLatest = CInt(pIn2Number(dbLastWorkR("セッション数")))

                    End If
                    dbLastWorkR.Close()

                    '---+----+----+----+----+----+----+----+----+
                    objGrid.Rows.Add("ROW_" & Format(intRow,
                                                 mMSG_FORMAT_NUM5))
                    intRow = objGrid.RowCount - 1


                    objGrid.Item(COL_IP, intRow).Value = strIp
                    objGrid.Item(COL_SERVER, intRow).Value = strServerNm

                    ' A latest count of 0 shows as "-"; any other value, including -99, is shown
                    ' as the number.
                    If intCountLatest = 0 Then
                        objGrid.Item(COL_LATESTCOUNT, intRow).Value = "-"
                    Else
                        objGrid.Item(COL_LATESTCOUNT, intRow).Value = intCountLatest
                    End If

                    ' Field i is named by its hour (yyyy/mm/dd-hh) and goes to the hour column that
                    ' GridIni headed with the same hh. An hour with no rows has no field, and its
                    ' column stays empty.
                    For i = 1 To dbR.FieldCount - 1
                        intCol = (From C In objGrid.Columns.Cast(Of DataGridViewColumn)()
                                  Where C.Index > COL_LATESTCOUNT AndAlso C.HeaderText = Strings.Right(dbR.GetName(i), 2)
                                  Select C.Index).DefaultIfEmpty(-1).First
                        If intCol < 0 Then Continue For
                        ' Hourly maximum for this IP. A value that converts to 0 shows as "-".
                        intCountHour = CInt(pIn2Number(dbR(i)))
                        If intCountHour = 0 Then
                            objGrid.Item(intCol, intRow).Value = "-"
                        Else
                            objGrid.Item(intCol, intRow).Value = intCountHour
                        End If
                    Next

                Loop
                ' Cleared here and again at the end; only the end matters for the next refresh.
                mbolGridReadData = False
            End If

            dbR.Close()

        Catch ex As Exception
            ' Any failure during the load is shown in a message box, and the grid keeps the rows
            ' added so far.
            strErr = "MDBGetData.で処理エラーがありました."
            strErr = strErr & ControlChars.NewLine _
                & " " & ex.Message
            strErr = strErr & ControlChars.NewLine
            strErr = strErr & "のエラーがありました."
            MessageBox.Show(Me, strErr, "確認",
                MessageBoxButtons.OK, MessageBoxIcon.Warning)

        Finally
            objCmd.Dispose()
            objLastWorkCmd.Dispose()
        End Try

        ' Closed after the load whether or not it succeeded.
        Try
            mMDBConn.Close()
            mMDBConn.Dispose()
            mbolMDBConnect = False
        Catch ex As Exception
        End Try

        ' Redrawing resumes and the guard flags are cleared, so later refreshes and GridIni calls
        ' can run.
        pControlRedrawOn(objGrid) '------コントロールの再描画開始
        mbolGridEventsIni = False
        mbolGridReadData = False

    End Function

    ''' <summary>
    ''' Deletes T_RDP_SERVER rows older than the first day of the month twelve months back. On
    ''' success it writes today into the MDB-delete marker so DelAll skips it for the rest of the
    ''' day.
    ''' </summary>
    Private Function MDBDeleteData() As basComm.eRetCode

        MDBDeleteData = basComm.eRetCode.failed

        ' The retention is fixed at 12 months and held between 6 and 36 by the checks below.
        Dim intMonth As Integer = 12


        Dim strSQL As String = ""

        Dim objCmd As New OleDb.OleDbCommand

        Dim strYmdEnd As String = ""

        ' 最低6ケ月は保持する.
        If intMonth < 6 Then intMonth = 6

        ' 3 Year 保管.
        If intMonth > 36 Then intMonth = 36

        pRetVal = MDBConnect()
        If pRetVal = basComm.eRetCode.failed Then Exit Function

        'DateAddの月は、-12ケ月で (-1)にして考える.
        strYmdEnd = CStr(CDate(DateAdd(DateInterval.Month, -1 * intMonth, Now()).ToString("yyyy/MM") & "/01"))
        ' Example: with 12 months and any day in month M of year Y, the cutoff is the 1st of month
        ' M in year Y-1. Rows from that day on are kept.
        putLog(lstLog, "MDBデータ削除 : " & strYmdEnd & " より以前")

        Try
            objCmd.Connection = mMDBConn

            strSQL = "DELETE * FROM T_RDP_SERVER"
            strSQL = strSQL & " WHERE 調査日 < #" _
                            & strYmdEnd & "# "

            objCmd.CommandText = strSQL
            objCmd.ExecuteNonQuery()

            ' The marker is written only when the delete succeeded, so a failed delete is tried
            ' again on the next cycle.
            Call GetSaveYMD(mFILE_SAVE, 0, mFILE_YMD_DEL_MDB_DATA)
            MDBDeleteData = basComm.eRetCode.ok

        Catch ex As Exception
            putLog(lstErr, "MDBDeleteData.でエラーがありました.")
            putLog(lstErr, "MDBDeleteData.MESSAGE : " & ex.Message.ToString)
        Finally
            objCmd.Dispose()
        End Try

        Try
            mMDBConn.Close()
            mMDBConn.Dispose()
            mbolMDBConnect = False
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Compacts the working MDB only when the file has reached 1.5 × 1024³ bytes. Both the skip and
    ''' a successful compaction write today into the compaction marker.
    ''' </summary>
    Private Function MDBCompress() As basComm.eRetCode

        MDBCompress = basComm.eRetCode.failed

        Dim strPath2SoftMaster As String = GetFolderSetting()
        Dim strFile As String = pAdd_PathFileNet(strPath2SoftMaster,
                                                mFILE_MDB)
        ' Reads the working copy's file information; only its Size is used below.
        Dim finfMDB As basFile.pinfFile = pGetFileInfo(strFile, False, True)


        '----+----+----+----+----+----+----+----+
        ' Size    :  1,610,612,736 △
        ' LimitSize  : 1.5GB オーバー?
        If finfMDB.Size < 1.5 * 1024 * 1024 * 1024 Then
            ' Below the threshold nothing is compacted, but the day is still marked, so the size
            ' is checked again the next day.
            Call GetSaveYMD(mFILE_SAVE, 0, mFILE_YMD_COMPRESS_MDB)
            Return basComm.eRetCode.ok
        Else
            ' Size shown in MB with four decimals. Example: 1,700,000,000 bytes shows as
            ' "1,621.2463 MB".
            putLog(lstLog, "MDBファイルの圧縮 : " & (finfMDB.Size / (1024 * 1024)).ToString(mFORMAT_NUM4) & " MB")

        End If

        Try

            ' No caller has the connection open at this point, because each MDB step closes it
            ' when done.
            pCompactDatabase40(strFile)
            Call GetSaveYMD(mFILE_SAVE, 0, mFILE_YMD_COMPRESS_MDB)
            MDBCompress = basComm.eRetCode.ok

        Catch ex As Exception
            putLog(lstErr, "MDBCompress.でエラーがありました.")
            putLog(lstErr, "MDBCompress.MESSAGE : " & ex.Message.ToString)
            Exit Function
        End Try


    End Function

    ''' <summary>
    ''' Appends a timestamped line to a log list box: full date and time for lstErr, time only for
    ''' the others. Then it selects the new line.
    ''' </summary>
    Private Sub putLog(objList As ListBox,
                       strMsg As String)

        Dim strAddYMD As String = ""
        If objList.Name.ToLower = "lsterr" Then
            strAddYMD = Now.ToString(mFORMAT_YMDHMS)
        Else
            ' 時分秒.
            strAddYMD = Now.ToString(mFORMAT_HMS)
        End If
        If objList.Items.Count > 50 Then
            objList.Items.Clear()
        End If
        objList.Items.Add(strAddYMD & " : " & strMsg)
        ' Selecting the newest line scrolls it into view. On lstErr this also raises
        ' SelectedIndexChanged, which copies the message into the status label.
        objList.SelectedIndex = objList.Items.Count - 1

        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Fills the interval choices in minutes with 5 as the default. mbolEvents is set meanwhile so
    ''' that setting Text does not run the reschedule handler.
    ''' </summary>
    Private Sub SetComboBox()
        '-----------------------------------------------------------
        mbolEvents = True

        cmbInterval.Items.Clear()
        cmbInterval.Items.Add("01")
        cmbInterval.Items.Add("03")
        cmbInterval.Items.Add("05")
        cmbInterval.Items.Add("15")
        cmbInterval.Items.Add("30")

        cmbInterval.Text = "05"


        '-----------------------------------------------------------
        mbolEvents = False


        '-----------------------------------------------------------
    End Sub

    ''' <summary>
    ''' Runs the three housekeeping steps in turn: old backup folders, old MDB rows, then
    ''' compaction. Each is skipped when its marker file already holds today's yyyyMMdd.
    ''' </summary>
    Private Sub DelAll()
        ' Today as a number of the form yyyyMMdd, compared with each marker value.
        Dim lngDeleteYMD As Long = CLng(pIn2Number(Now.ToString(mFORMAT_YMD_NUM)))
        Dim lngDeleteYMDSave As Long = 0

        lblMessageStatus.Text = " ログフォルダ削除中です..."
        lblMessageStatus.Visible = True
        Application.DoEvents()
        ' GetSaveYMD first sets the variable to today. When the marker file is missing, it creates
        ' the file and keeps today, so a new marker causes the step to be skipped until the next
        ' day.
        Call GetSaveYMD(mFILE_GET, lngDeleteYMDSave, mFILE_YMD_DEL_FILE_LOG)
        If lngDeleteYMDSave = lngDeleteYMD Then
            '削除済み.
        Else
            ' Writes the marker only when it finishes without an exception.
            DelFileLogFolder()

        End If

        lblMessageStatus.Text = " MDBデータ削除中です..."
        lblMessageStatus.Visible = True
        Application.DoEvents()

        Call GetSaveYMD(mFILE_GET, lngDeleteYMDSave, mFILE_YMD_DEL_MDB_DATA)
        If lngDeleteYMDSave = lngDeleteYMD Then
            '削除済み.
        Else
            ' Writes its marker only after a successful delete.
            Call MDBDeleteData()

        End If

        lblMessageStatus.Text = " MDB Compress 中です..."
        lblMessageStatus.Visible = True
        Application.DoEvents()
        Call GetSaveYMD(mFILE_GET, lngDeleteYMDSave, mFILE_YMD_COMPRESS_MDB)
        If lngDeleteYMDSave = lngDeleteYMD Then
            '削除済み.
        Else
            ' Marks the day both when compaction is not needed and after a successful compaction.
            Call MDBCompress()

        End If

        lblMessageStatus.Visible = False
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Deletes monthly backup folders older than the retention in txtLogMonthNum. The names are
    ''' compared as yyyyMM numbers, and folders whose name does not convert to a number are left
    ''' alone.
    ''' </summary>
    Private Sub DelFileLogFolder()

        Dim strFoler As String = GetFolderLogBackUp()

        Dim intMonth As Integer = CInt(pIn2Number(txtLogMonthNum.Text))
        ' フォルダ名の年月.
        Dim lngDeleteYMD As Long = 0
        Dim lngCheck As Long
        Dim aryDirs() As String = Nothing
        Dim strBuff As String = ""
        Dim i As Integer = 0

        ' Zero, a negative value or non-numeric text falls back to 12 months here, while a
        ' restored LOG_MONTH_NUM of 0 is replaced by 3 when it is loaded.
        If intMonth <= 0 Then intMonth = 12

        ' Example: with 3 months in month 05 of year Y, the cutoff is Y02. Folders Y01 and earlier
        ' are deleted, and Y02 is kept.
        lngDeleteYMD = CLng(pIn2Number(
                        Format(DateAdd(DateInterval.Month,
                               0 - intMonth,
                               Now),
                               "yyyyMM")))

        putLog(lstLog, "ログファイル削除 : " & lngDeleteYMD.ToString & " より以前")

        Try
            aryDirs = System.IO.Directory.GetDirectories(strFoler)
            If aryDirs.Length = 0 Then
            Else

                For i = 0 To aryDirs.Length - 1

                    strBuff = pGetFilePathName2LastPathNameNet(aryDirs(i))
                    '----+----+----+----+----+----+----+----+----+----+----+----+----+
                    lngCheck = CLng(pIn2Number(strBuff))

                    ' A folder name that converts to 0 is skipped.
                    If lngCheck = 0 Then Continue For

                    ' Strictly older than the cutoff month, so the cutoff month itself survives.
                    If lngCheck < lngDeleteYMD Then
                        Call pFolderDelete(aryDirs(i))

                    End If

                Next
            End If

            ' The day is marked only after the scan completes without an exception.
            Call GetSaveYMD(mFILE_SAVE, 0, mFILE_YMD_DEL_FILE_LOG)

        Catch ex As Exception
            putLog(lstErr, "DelFileLogFolder.でエラーがありました.")
            putLog(lstErr, "DelFileLogFolder.MESSAGE : " & ex.Message.ToString)
            Exit Sub

        End Try



    End Sub

    ''' <summary>
    ''' Reads or writes a daily marker file in the Setting folder. On read, rYMD ends up as the last
    ''' non-comment number in the file, or today when the file is missing or has no such line.
    ''' </summary>
    Sub GetSaveYMD(bolGet As Boolean,
                   ByRef rYMD As Long,
                   strFileNm As String)


        ' Lines containing this character, such as the header written by the save branch, are
        ' ignored on read.
        Const SEPARATOR As String = "#"

        Dim strFuncNm As String = "GetSaveDeleteYMD_" & strFileNm
        Dim strPath2SoftMaster As String = GetFolderSetting()
        Dim strFileDelYmd As String = pAdd_PathFileNet(strPath2SoftMaster,
                                                strFileNm)

        Dim strBuff As String = ""
        Dim iHit2 As Integer = 0

        If bolGet = True Then
            ' Today is the starting value, so a missing file or a file without a number line gives
            ' today.
            rYMD = CLng(pIn2Number(pIn2String(Now, False, mFORMAT_YMD_NUM, False)))

            pRetVal = pChk_File(strFileDelYmd)
            If pRetVal = basComm.eRetCode.failed Then
                ' A missing file is created on the spot holding today's date.
                Call GetSaveYMD(mFILE_SAVE, 0, strFileNm)
                Exit Sub
            End If

            Try
                Dim r As System.IO.StreamReader = New System.IO.StreamReader(strFileDelYmd, System.Text.Encoding.GetEncoding("Shift-JIS"))

                Do
                    strBuff = r.ReadLine()
                    If strBuff = "" Then Continue Do

                    ' Header lines containing "#" are ignored; the last other non-blank line wins.
                    iHit2 = InStr(strBuff, SEPARATOR)
                    If iHit2 > 0 Then
                        '未処理もも.
                    Else
                        '   0 18000101
                        rYMD = CLng(pIn2Number(strBuff))

                    End If

                Loop Until strBuff Is Nothing
                r.Close()

            Catch ex As Exception
                putLog(lstErr, strFuncNm & ".Get.でエラーがありました.")
                putLog(lstErr, strFuncNm & ".Get.MESSAGE : " & ex.Message.ToString)
                Exit Sub
            End Try

        Else
            Try
                Dim w As StreamWriter = New StreamWriter(strFileDelYmd,
                                                False,
                                                System.Text.Encoding.GetEncoding("Shift-JIS"))

                w.WriteLine("#----+----+----+----+----+----+----+----+----+----+")
                w.WriteLine("# App      : " & pGetAppExeName())
                w.WriteLine("# Version  : " & pGetAppVersion(True))
                w.WriteLine("# FileSave : " & Now.ToString(mFORMAT_YMDHMS))
                w.WriteLine("#----+----+----+----+----+----+----+----+----+----+")
                w.WriteLine("")

                ' Today as yyyyMMdd digits, the only line without "#".
                w.WriteLine(pIn2String(Now, False, mFORMAT_YMD_NUM, False))

                w.Close()

            Catch ex As Exception
                putLog(lstErr, strFuncNm & ".Save.でエラーがありました.")
                putLog(lstErr, strFuncNm & ".Save.MESSAGE : " & ex.Message.ToString)
                Exit Sub
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Opens the working MDB through ADODB with the Jet 4.0 provider and lets ADOX add TMP_SERVER
    ''' and T_RDP_SERVER_STAT when they are missing. T_RDP_SERVER is not created here, so it has to
    ''' exist in the MDB that MDBConnect copies.
    ''' </summary>
    Private Function MDBChkTableField() As basComm.eRetCode

        MDBChkTableField = basComm.eRetCode.failed
        '----+----+----+----+----+----+----+----+----+----+

        Dim strErr As String = ""
        Dim strOleValue As String = ""
        Dim strOleValueName As String = ""

        ' データベース部品
        Dim strPathSaveData As String = GetFolderSetting()

        Dim objDBADO As ADODB.Connection = New ADODB.Connection
        Dim objCat As ADOX.Catalog = New ADOX.Catalog


        strOleValueName = pAdd_PathFileNet(strPathSaveData,
                                            mFILE_MDB)


        ' Same file that MDBConnect opens afterwards through OLE DB.
        strOleValue = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & strOleValueName & ";"

        Try
            objDBADO.Open(strOleValue)

            objCat.ActiveConnection = objDBADO

            ' The return values are not checked; each helper reports its own failure in a message
            ' box.
            pRetVal = MDBAddTMP_SERVER(objDBADO, objCat)

            pRetVal = MDBAddT_RDP_SERVER_STAT(objDBADO, objCat)

            objCat = Nothing

            objDBADO.Close()

        Catch ex As Exception
            strErr = "MDBChkTableField.でエラーがありました."
            strErr = strErr & ControlChars.NewLine _
                & " " & ex.Message
            MessageBox.Show(strErr, "確認",
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        objDBADO = Nothing


    End Function

    ''' <summary>
    ''' Creates TMP_SERVER, keyed on IPADDRESS and データ区分, unless a table of that name already
    ''' exists.
    ''' </summary>
    Private Function MDBAddTMP_SERVER(objDBADO As ADODB.Connection, objCat As ADOX.Catalog) As basComm.eRetCode

        MDBAddTMP_SERVER = basComm.eRetCode.failed

        Dim objTable As ADOX.Table = Nothing
        Dim objKey As ADOX.Key = Nothing
        Dim bolTrue As Boolean = False
        Dim strErr As String = ""

        Dim i As Integer = 0
        Dim strColumnName As String = ""

        ' TABLE CHECK.
        Try
            ' Looking up a missing table throws, and that exception is the only "not found" signal
            ' used here.
            objTable = objCat.Tables("TMP_SERVER")

            bolTrue = True
        Catch ex As Exception
            bolTrue = False
        Finally
            objTable = Nothing

        End Try

        If bolTrue = True Then
            Exit Function
        End If

        Try

            objTable = New ADOX.Table
            'TABLE名を設定
            objTable.Name = "TMP_SERVER"

            objTable.Columns.Append("IPADDRESS", ADOX.DataTypeEnum.adVarWChar, 20)
            objTable.Columns.Append("データ区分", ADOX.DataTypeEnum.adInteger)
            ' Twelve numeric columns named t00 to t11.
            For i = 0 To 11
                strColumnName = "t" & i.ToString("00") ' t10.時間.
                objTable.Columns.Append(strColumnName,
                                            ADOX.DataTypeEnum.adDouble)
            Next


            ' Composite primary key on the IP and the data category.
            objKey = New ADOX.Key
            ''プライマリキーを設定
            objKey.Name = "PrimaryKey"

            With objKey
                .Columns.Append("IPADDRESS", ADOX.DataTypeEnum.adVarWChar)
                .Columns.Append("データ区分", ADOX.DataTypeEnum.adVarWChar)
            End With

            objTable.Keys.Append(objKey, ADOX.KeyTypeEnum.adKeyPrimary)


            objCat.Tables.Append(objTable)


        Catch ex As Exception
            strErr = "MDBAddTMP_SERVER.でエラーがありました."
            strErr = strErr & ControlChars.NewLine _
                            & " " & ex.Message

            MessageBox.Show(strErr, "確認",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

    End Function

    ''' <summary>
    ''' Creates T_RDP_SERVER_STAT, the outage table filled by MDBCheckLog, unless it already exists.
    ''' </summary>
    Private Function MDBAddT_RDP_SERVER_STAT(objDBADO As ADODB.Connection, objCat As ADOX.Catalog) As basComm.eRetCode

        MDBAddT_RDP_SERVER_STAT = basComm.eRetCode.failed

        Dim objTable As ADOX.Table = Nothing
        Dim objKey As ADOX.Key = Nothing
        Dim bolTrue As Boolean = False
        Dim strErr As String = ""

        ' TABLE CHECK.
        Try
            ' As in MDBAddTMP_SERVER, a failed lookup means the table has to be created.
            objTable = objCat.Tables("T_RDP_SERVER_STAT")

            bolTrue = True
        Catch ex As Exception
            bolTrue = False
        Finally
            objTable = Nothing

        End Try

        If bolTrue = True Then
            Exit Function
        End If

        Try

            objTable = New ADOX.Table
            'TABLE名を設定
            objTable.Name = "T_RDP_SERVER_STAT"

            objTable.Columns.Append("IPADDRESS", ADOX.DataTypeEnum.adVarWChar, 20)
            ' Date column holding the survey timestamp at which the server was unreachable.
            objTable.Columns.Append("停止日", ADOX.DataTypeEnum.adDate)
            objTable.Columns.Append("MESSAGE", ADOX.DataTypeEnum.adVarWChar, 100)

            objKey = New ADOX.Key
            ''プライマリキーを設定
            objKey.Name = "PrimaryKey"

            ' The key on IP and outage time allows one row per server and timestamp, matching the
            ' existence check MDBCheckLog runs before inserting.
            With objKey
                .Columns.Append("IPADDRESS", ADOX.DataTypeEnum.adVarWChar)
                .Columns.Append("停止日", ADOX.DataTypeEnum.adVarWChar)
            End With

            objTable.Keys.Append(objKey, ADOX.KeyTypeEnum.adKeyPrimary)


            objCat.Tables.Append(objTable)


        Catch ex As Exception
            strErr = "MDBAddT_RDP_SERVER_STAT.でエラーがありました."
            strErr = strErr & ControlChars.NewLine _
                            & " " & ex.Message

            MessageBox.Show(strErr, "確認",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

    End Function

End Class
