Imports System.IO

Public Class FormTests
    Inherits FormTestBase

    ''' <summary>
    ''' Stamp files under Setting whose last non-empty line the housekeeping tests read back as the
    ''' yyyyMMdd date of the last run. An older date lets the step run; today's date makes it skip.
    ''' </summary>
    Private Shared ReadOnly mStamps As String() = {"iniLogDeleteLogFile.txt", "iniLogDeleteMDBdata.txt", "iniLogCompressMDB.txt"}

    <Fact>
    Public Sub Start_RestoresSettingsAndHeadsTheGridWithTheLastTwelveHours()
        WriteServers()
        ' The form and position ini files are written before ShowForm, so the values asserted
        ' below can only come from loading them at start.
        WriteText(ExePath("AppSetting", "altaNix_frmRDPSession.ini"),
                  "INTERVAL:15", "LOG_MONTH_NUM:6", "TIME_PREV:2026/12/01 10:00:00", "CHK_AUTO_RUN:True")
        WriteText(ExePath("AppSetting", "altaNix_frmRDPSession_Form.ini"), "LEFT:120", "TOP:90")

        Dim f As frmRDPSession = ShowForm()

        Assert.Equal({"15", "6", "2026/12/01 10:00:00", "True"},
                     {f.cmbInterval.Text, f.txtLogMonthNum.Text, f.lblTimePrev.Text, f.chkAutoRun.Checked.ToString})
        Assert.Equal({120, 90}, {f.Left, f.Top})
        Dim lstHeader As List(Of String) = f.objGrid.Columns.Cast(Of DataGridViewColumn).Select(Function(c) c.HeaderText).ToList()
        ' The twelve hour headers run from eleven hours ago up to the current hour. At 14:xx, i =
        ' 0..11 gives AddHours(-11..0), so the headers are 03 through 14 after the three fixed
        ' columns.
        Assert.Equal({"Ip Address", "Server", "*"}.Concat(
                     Enumerable.Range(0, 12).Select(Function(i) Now.AddHours(i - 11).Hour.ToString("00"))), lstHeader)
        Assert.StartsWith("RDP Session ver : ", f.Text)
    End Sub

    <Fact>
    Public Sub ServerSettings_FirstStartWritesTheTemplate_ThenValidLinesOnly()
        Dim f As frmRDPSession = ShowForm()
        ' There is no WriteServers call, so the server file does not exist yet. The click must
        ' create the template and show the prompt, and it must leave cmdCheck enabled.
        f.cmdCheck.PerformClick()

        Assert.Equal({"対象サーバーの設定をしてください."}, Boxes)
        Assert.Contains("#IPADDRESS <TAB> SERVER_NAME", File.ReadAllLines(ExePath("Setting", "iniServer.txt")))
        Assert.True(f.cmdCheck.Enabled)
        f.cmdServer.PerformClick()
        ' After the warning and the cmdServer click, Opened(2) is expected to hold the server file
        ' path twice.
        Assert.Equal({ExePath("Setting", "iniServer.txt"), ExePath("Setting", "iniServer.txt")}, Opened(2))

        WriteServers("10.0.0.2" & vbTab & "srv-b", "#10.0.0.3" & vbTab & "off", "10.0.0.4 no tab",
                     "10.0.0.5" & vbTab & "a" & vbTab & "b", "10.0.0.1" & vbTab & "srv-a")
        f.GetSettingServerList()

        Assert.Equal({"10.0.0.1" & vbTab & "srv-a", "10.0.0.2" & vbTab & "srv-b"}, f.lstServer.Items.Cast(Of String))
    End Sub

    <Fact>
    Public Sub LogFolderButton_HandsTheLogFolderToTheOpener()
        WriteServers()
        Dim f As frmRDPSession = ShowForm()

        f.cmdOpenFolderLog.PerformClick()

        Assert.Equal({ExePath("log")}, Opened(1))
    End Sub

    <Fact>
    Public Sub Create_WritesOneQueryBlockPerSortedServer_RefusedWithoutServersOrUnderAutoRun()
        WriteServers()
        Dim f As frmRDPSession = ShowForm()
        Dim strBat As String = ExePath("batRDPSession.bat")

        ' The server file is still empty here, so the click is refused with a message and no batch
        ' file is written.
        f.cmdCreateBat.PerformClick()
        Assert.StartsWith("対象サーバーが設定されていないようです.", Boxes.Single())
        Assert.False(File.Exists(strBat))

        WriteServers("10.0.0.2" & vbTab & "srv-b", "10.0.0.1" & vbTab & "srv-a")
        ' With auto-run on, creation is refused with only a status-label message and no dialog,
        ' and the file is still not written.
        f.chkAutoRun.Checked = True
        f.cmdCreateBat.PerformClick()
        Assert.Equal(" [自動実行]中は、操作できません.", f.lblMessageStatus.Text)
        Assert.False(File.Exists(strBat))

        f.chkAutoRun.Checked = False
        f.cmdCreateBat.PerformClick()
        Assert.StartsWith("バッチファイルの作成しました.", Boxes.Last())
        Dim lstQuery As List(Of String) = File.ReadAllLines(strBat).Where(Function(s) s.Contains("QUERY.exe")).ToList()
        Assert.Equal({"QUERY.exe USER /server:10.0.0.1 2> %FILE_LOG% ", "    QUERY.exe USER /server:10.0.0.1 > %FILE_LOG% ",
                      "QUERY.exe USER /server:10.0.0.2 2> %FILE_LOG% ", "    QUERY.exe USER /server:10.0.0.2 > %FILE_LOG% "}, lstQuery)
        ' The log file name carries the address with its dots replaced by underscores.
        Assert.Contains("SET FILE_LOG=""" & ExePath("log", "%FILE_YMDHMS%-IP.10_0_0_2.txt") & """", File.ReadAllLines(strBat))
        Assert.True(f.cmdCheck.Enabled)
    End Sub

    <Fact>
    Public Sub Check_ImportsLogsOnceAndShowsEachHoursHighestCountUnderItsHour()
        WriteServers("10.0.0.1" & vbTab & "srv-a", "10.0.0.2" & vbTab & "srv-b")
        Dim dtHour As DateTime = Today.AddHours(Now.Hour)
        ' Lines before HEADER and the line without an rdp-tcp session name are not counted. Only
        ' the two rdp-tcp lines count, giving 2 for the current hour.
        WriteLog(dtHour, "10.0.0.1", "x  Active", HEADER, ">a  rdp-tcp#0  2  Active  .  9:00", " b  rdp-tcp#1  3  Active  .  9:00", " c    4  Disc  1:00  8:00")
        WriteLog(dtHour.AddHours(-2), "10.0.0.1", HEADER, " a  rdp-tcp#0  2  Active  .  9:00")
        WriteLog(dtHour, "10.0.0.2", "エラー 0x000006BA: サーバーを利用できません")
        WriteLog(dtHour.AddHours(-2), "10.0.0.2", "10.0.0.2 に対するユーザーは存在しません")
        WriteLog(dtHour, "10.0.0.7", HEADER, " a  rdp-tcp#0  2  Active  .  9:00")
        Dim f As frmRDPSession = ShowForm()

        f.cmdCheck.PerformClick()

        Assert.Equal({"10.0.0.1|1", "10.0.0.1|2", "10.0.0.2|-99", "10.0.0.2|0", "10.0.0.7|1"},
                     Query("SELECT IPADDRESS, セッション数 FROM T_RDP_SERVER ORDER BY 1, 2"))
        Assert.Equal({"10.0.0.2|RDPサーバー利用不可"}, Query("SELECT IPADDRESS, MESSAGE FROM T_RDP_SERVER_STAT"))
        Assert.Empty(Directory.GetFiles(ExePath("log"), "*.txt"))
        ' All five imported files are moved out of log into Backup under the current yyyyMM
        ' folder.
        Assert.Equal(5, Directory.GetFiles(ExePath("log", "Backup", Now.ToString("yyyyMM"))).Length)
        Assert.Equal(2, f.objGrid.RowCount)
        ' The row has 15 fields: IP, upper-cased name, "*", then twelve hours. Field 12 is hour
        ' offset 12-3-11 = -2, which shows 1. Field 14 is the current hour, which shows 2.
        Assert.Equal("10.0.0.1,SRV-A,2,,,,,,,,,,1,,2", GridRow(0))
        ' A stored 0 is shown as "-", and -99 is shown as is. In both rows the "*" column equals
        ' the current hour's value.
        Assert.Equal("10.0.0.2,SRV-B,-99,,,,,,,,,,-,,-99", GridRow(1))

        ' The same time and address again: the file is moved, and no row is added.
        WriteLog(dtHour, "10.0.0.1", HEADER, " a  rdp-tcp#0  2  Active  .  9:00")
        f.cmdCheck.PerformClick()

        Assert.Equal({"10.0.0.1|2"}, Query("SELECT IPADDRESS, セッション数 FROM T_RDP_SERVER WHERE IPADDRESS = '10.0.0.1' AND セッション数 > 1"))
        Assert.Empty(Directory.GetFiles(ExePath("log"), "*.txt"))
        Assert.True(f.cmdCheck.Enabled)
    End Sub

    <Fact>
    Public Sub Housekeeping_OnceADay_DeletesOldBackupFoldersAndRows()
        WriteServers("10.0.0.1" & vbTab & "srv-a")
        Dim strOld As String = Now.AddMonths(-4).ToString("yyyyMM")
        Dim strKept As String = Now.AddMonths(-3).ToString("yyyyMM")
        ' The month four back is past the cut-off and the month three back is not. "misc" is not a
        ' yyyyMM name and must survive.
        For Each strFolder As String In {strOld, strKept, "misc"}
            Directory.CreateDirectory(ExePath("log", "Backup", strFolder))
        Next
        For Each strStamp As String In mStamps
            WriteStamp(strStamp, Today.AddDays(-1))
        Next
        ' Of the two logs, the 13-month-old row is expected to be deleted and the 11-month-old row
        ' kept, leaving a count of 1.
        WriteLog(Now.AddMonths(-13), "10.0.0.1", HEADER, " a  rdp  2  Active")
        WriteLog(Now.AddMonths(-11), "10.0.0.1", HEADER, " a  rdp  2  Active")
        Dim f As frmRDPSession = ShowForm()

        f.cmdCheck.PerformClick()

        Assert.False(Directory.Exists(ExePath("log", "Backup", strOld)))
        Assert.True(Directory.Exists(ExePath("log", "Backup", strKept)) AndAlso Directory.Exists(ExePath("log", "Backup", "misc")))
        Assert.Equal({"1"}, Query("SELECT COUNT(*) FROM T_RDP_SERVER"))
        For Each strStamp As String In mStamps
            Assert.Equal(Today.ToString("yyyyMMdd"), File.ReadAllLines(ExePath("Setting", strStamp)).Last(Function(s) s <> ""))
        Next

        ' A second check on the same day deletes nothing.
        Directory.CreateDirectory(ExePath("log", "Backup", strOld))
        WriteLog(Now.AddMonths(-14), "10.0.0.1", HEADER, " a  rdp  2  Active")
        f.cmdCheck.PerformClick()

        Assert.True(Directory.Exists(ExePath("log", "Backup", strOld)))
        Assert.Equal({"2"}, Query("SELECT COUNT(*) FROM T_RDP_SERVER"))
    End Sub

    <Fact>
    Public Sub Housekeeping_CompactsTheDatabaseOnlyPast1_5GB()
        WriteServers("10.0.0.1" & vbTab & "srv-a")
        Dim f As frmRDPSession = ShowForm()
        Dim strMdb As String = ExePath("Setting", "datRDPSession.MDB")
        ' The two delete stamps are set to today so that only the compaction step is due.
        WriteStamp(mStamps(0), Today)
        WriteStamp(mStamps(1), Today)
        WriteStamp(mStamps(2), Today.AddDays(-1))
        WriteLog(Now, "10.0.0.1", HEADER, " a  rdp  2  Active")
        ' 1400 MiB is below the 1.5 GB threshold. The file must keep that length, yet the
        ' compaction stamp is still advanced to today.
        SetFileLength(strMdb, 1400L * 1024 * 1024)

        f.cmdCheck.PerformClick()

        Assert.Equal(1400L * 1024 * 1024, New FileInfo(strMdb).Length)
        Assert.Equal(Today.ToString("yyyyMMdd"), File.ReadAllLines(ExePath("Setting", mStamps(2))).Last(Function(s) s <> ""))

        WriteStamp(mStamps(2), Today.AddDays(-1))
        ' 1600 MiB is over the threshold, so compaction shrinks the file to under 1 MiB while
        ' keeping the single row and adding no error entries.
        SetFileLength(strMdb, 1600L * 1024 * 1024)
        f.cmdCheck.PerformClick()

        Assert.InRange(New FileInfo(strMdb).Length, 1, 1024 * 1024)
        Assert.Equal({"1"}, Query("SELECT COUNT(*) FROM T_RDP_SERVER"))
        Assert.Empty(f.lstErr.Items)
    End Sub

    ''' <summary>
    ''' Pads the database file with a sparse tail; SQLite reads its size from the header.
    ''' </summary>
    Private Shared Sub SetFileLength(strFile As String, lngLength As Long)
        ' FileMode.Open throws when the file is missing, so this may only be called after ShowForm
        ' has produced the database.
        Using objStream As New FileStream(strFile, FileMode.Open)
            objStream.SetLength(lngLength)
        End Using
    End Sub

    <Fact>
    Public Sub AutoRun_TickPastTheNextTimeRunsACheck_NewIntervalRestartsTheCountdown()
        WriteServers("10.0.0.1" & vbTab & "srv-a")
        Dim f As frmRDPSession = ShowForm()
        WriteLog(Today.AddHours(Now.Hour), "10.0.0.1", HEADER, " a  rdp  2  Active")
        ' mNextTime is private, so reflection moves the countdown target into the past instead of
        ' waiting a whole interval.
        Dim objNextTime As Reflection.FieldInfo = GetType(frmRDPSession).GetField("mNextTime", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)

        objNextTime.SetValue(f, Now.AddSeconds(-1))
        ' Without auto-run, an overdue next time must not trigger a check, so the log file stays
        ' unimported.
        Pump(1500)
        Assert.Single(Directory.GetFiles(ExePath("log"), "*.txt"))

        f.chkAutoRun.Checked = True
        objNextTime.SetValue(f, Now.AddSeconds(-1))
        ' With auto-run on, the overdue tick runs a check. The file is moved, and the "*" column
        ' of the first row shows the imported 1.
        Pump(1500)
        Assert.Empty(Directory.GetFiles(ExePath("log"), "*.txt"))
        Assert.Equal("1", GridRow(0).Split(","c)(2))

        f.cmbInterval.SelectedItem = "30"
        ' Choosing a new interval sets the next time to now plus 30 minutes. The 5-second window
        ' allows for the time taken between the selection and the assert.
        Assert.InRange(CDate(f.lblTimeNext.Text), Now.AddMinutes(30).AddSeconds(-5), Now.AddMinutes(30))
    End Sub

    <Fact>
    Public Sub StartUp_CheckWritesTheRunValue_UncheckWithYesDeletesIt()
        WriteServers()
        Dim f As frmRDPSession = ShowForm()

        f.chkStartUp.Checked = True
        Assert.Equal({"自動実行に登録しました."}, Boxes)
        ' pChkRegKey2AutoStart returns ok only while the startup entry exists.
        Assert.Equal(eRetCode.ok, pChkRegKey2AutoStart())

        f.Close()
        f = ShowForm()
        ' A form reopened after registration starts with both startup and auto-run checked.
        Assert.True(f.chkStartUp.Checked AndAlso f.chkAutoRun.Checked)

        ' Answer is pre-set to Yes so that the confirmation on unchecking accepts, and the entry
        ' is deleted.
        Answer = DialogResult.Yes
        f.chkStartUp.Checked = False
        Assert.Equal(eRetCode.failed, pChkRegKey2AutoStart())
        Assert.False(f.chkStartUp.Checked)
    End Sub

    <Fact>
    Public Sub CloseAndLayout_RefusedUnderAutoRun_SavesSettingsAndPosition_KeepsTheMinimumSize()
        WriteServers()
        Dim f As frmRDPSession = ShowForm()

        f.Width = 600
        f.Height = 300
        Pump(300)
        ' Shrinking to 600x300 is undone to the 830x400 minimum, and the status label shows the
        ' minimum-size message.
        Assert.Equal({830, 400, 1}, {f.Width, f.Height, If(f.lblMessageStatus.Text = "これ以上小さくできません.", 1, 0)})

        f.chkAutoRun.Checked = True
        f.cmdClose.PerformClick()
        Pump(100)
        Assert.False(f.IsDisposed)
        Assert.Equal(" [自動実行]中は、操作できません.", f.lblMessageStatus.Text)

        f.chkAutoRun.Checked = False
        f.cmbInterval.SelectedItem = "30"
        f.txtLogMonthNum.Text = "4"
        f.Location = New Drawing.Point(100, 80)
        f.cmdClose.PerformClick()
        Pump(100)

        Assert.True(f.IsDisposed)
        ' TIME_PREV is saved empty because no check ran in this test. Lines starting with "-" or
        ' "#" are filtered out before comparing.
        Assert.Equal({"INTERVAL:30", "LOG_MONTH_NUM:4", "TIME_PREV:", "CHK_AUTO_RUN:False"},
                     File.ReadAllLines(ExePath("AppSetting", "altaNix_frmRDPSession.ini")).Where(Function(s) Not s.StartsWith("-") AndAlso Not s.StartsWith("#")))
        Assert.Equal({"LEFT:100", "TOP:80"}, File.ReadAllLines(ExePath("AppSetting", "altaNix_frmRDPSession_Form.ini")))
    End Sub

    <Fact>
    Public Sub BasCommNet4_DecodesUrlsAndRunsQueuedMessagesWhileSleeping()
        ' "+" decodes to a space, "%2B" to a literal plus, and the three percent-escaped UTF-8
        ' bytes to the one character in the expected value.
        Assert.Equal("a b+あ", pURLDecode("a+b%2B%E3%81%82"))

        Dim bolRan As Boolean = False
        Dim objControl As New Control
        ' BeginInvoke needs a window handle, so the control is created first.
        objControl.CreateControl()
        objControl.BeginInvoke(Sub() bolRan = True)
        ' The queued delegate can only run if the sleep helper pumps the message queue while it
        ' waits.
        pSleepDoEvents(30)
        Assert.True(bolRan)
    End Sub

End Class
