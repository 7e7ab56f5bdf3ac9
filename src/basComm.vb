Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' Holds the shared form and system helpers. They show a centred busy label, switch buttons and the
''' wait cursor, and keep a form's position in an ini file under an AppSetting folder beside the
''' executable. They turn loose values into numbers, strings and dates, add or remove the executable
''' under the current user's Run key, and open and compact Jet 4.0 databases. Results come back as
''' eRetCode. The registry, settings and connection helpers catch exceptions and report failed or do
''' nothing, while pCompactDatabase40 lets errors reach the caller. pGetApp2RouteExecuteName names
''' both the settings file and the Run value.
''' </summary>
Module basComm

    ''' <summary>
    ''' 取得/保存の区分
    ''' </summary>
    Public Enum eGetSave
        eGet
        eSave
    End Enum

    ''' <summary>
    ''' 処理結果
    ''' </summary>
    Public Enum eRetCode
        ok
        failed
    End Enum

    ''' <summary>
    ''' 幅と高さ
    ''' </summary>
    Public Structure pinfWH
        Dim w As Integer
        Dim h As Integer
    End Structure

    ''' <summary>
    ''' 直前の処理結果(フォームが代入して判定する)
    ''' </summary>
    Public pRetVal As eRetCode = eRetCode.ok

    ''' <summary>
    ''' Relative to HKEY_CURRENT_USER. Windows starts each command stored as a value here when this
    ''' user logs on.
    ''' </summary>
    Private Const mREG_KEY_RUN As String = "Software\Microsoft\Windows\CurrentVersion\Run"

    ''' <summary>
    ''' 処理中メッセージを表示/非表示にする
    ''' </summary>
    Public Sub pShowMessageLabel(frm As Form, lbl As Label, bolShow As Boolean,
                                 strMsg As String, intStyle As Integer)

        ' The text is set even when hiding, so a hidden label still holds the last message.
        lbl.Text = strMsg
        If bolShow = True Then
            ' Centred over the client area, on top of the other controls.
            lbl.Left = (frm.ClientSize.Width - lbl.Width) \ 2
            lbl.Top = (frm.ClientSize.Height - lbl.Height) \ 2
            lbl.BringToFront()
        End If
        lbl.Visible = bolShow
        ' Refresh paints the label now, and DoEvents lets the screen update before the caller's
        ' long job blocks the UI thread.
        lbl.Refresh()
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' フォームのボタンを使用可/不可にする
    ''' </summary>
    ''' <param name="bolAllControls">False: the buttons only.</param>
    ''' <param name="bolCursor">The wait cursor shows while the buttons are disabled.</param>
    Public Sub pEnabledCommandBoutton(frm As Form, bolEnabled As Boolean,
                                      bolAllControls As Boolean, bolCursor As Boolean)

        ' Only controls directly in frm.Controls are visited, so buttons inside panels or group
        ' boxes keep their state.
        For Each ctl As Control In frm.Controls
            If TypeOf ctl Is Button Then ctl.Enabled = bolEnabled
        Next
        If bolCursor = True Then
            ' Enabling restores the default cursor and disabling shows the wait cursor, so call
            ' this in pairs around the busy work.
            frm.Cursor = If(bolEnabled, Cursors.Default, Cursors.WaitCursor)
        End If
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' フォームのクライアント領域のサイズ
    ''' </summary>
    Public Function pGetFormClientSize(frm As Form) As pinfWH

        Dim infWH As pinfWH
        ' ClientSize leaves out the border and title bar.
        infWH.w = frm.ClientSize.Width
        infWH.h = frm.ClientSize.Height
        Return infWH

    End Function

    ''' <summary>
    ''' フォーム情報ファイル(位置)の取得/保存
    ''' </summary>
    ''' <param name="bolForm">On a get, the form is placed where the file says, not where Windows puts it.</param>
    ''' <param name="bolPos">The form's Left and Top.</param>
    Public Sub pGetSaveFormSetting(enmGetSave As eGetSave, frm As Form,
                                   bolForm As Boolean, bolSize As Boolean, bolPos As Boolean,
                                   bolScroll As Boolean, bolValue As Boolean, bolGrid As Boolean,
                                   bolExtra As Boolean)

        Dim strFileFull As String = pAdd_PathFileNet(pGetPath2GalratecAppSettingExeRoute(),
                                                     pGetApp2RouteExecuteName() & "_" & frm.Name & "_Form.ini")
        Dim strBuffer As String
        Dim strCell() As String

        Try
            If enmGetSave = eGetSave.eGet Then
                ' With no file yet, for example on the first run, the form keeps the position
                ' Windows gives it.
                If File.Exists(strFileFull) = False Then Exit Sub
                ' Manual must be set before the form is shown, or the default start position
                ' replaces the Left and Top set below.
                If bolForm = True Then frm.StartPosition = FormStartPosition.Manual
                For Each strBuffer In File.ReadAllLines(strFileFull)
                    strCell = strBuffer.Split(":"c)
                    ' "LEFT:120" splits into two cells. A line with no colon or with several
                    ' colons is skipped. When bolPos is False every line is skipped.
                    If strCell.Length <> 2 OrElse bolPos = False Then Continue For
                    Select Case strCell(0)
                        Case "LEFT"
                            ' A value that isn't numeric becomes 0 through pIn2Number, which moves
                            ' the form to the screen edge.
                            frm.Left = CInt(pIn2Number(strCell(1)))
                        Case "TOP"
                            frm.Top = CInt(pIn2Number(strCell(1)))
                    End Select
                Next
                ' Ends the get so the save code below never runs on a read.
                Exit Sub
            End If

            ' A minimized window reports a position off the screen, so it is not saved.
            If bolPos = False OrElse frm.WindowState <> FormWindowState.Normal Then Exit Sub
            ' Each save replaces the whole file with exactly these two lines.
            File.WriteAllLines(strFileFull, New String() {"LEFT:" & frm.Left.ToString,
                                                          "TOP:" & frm.Top.ToString})
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' アプリケーションのバージョン
    ''' </summary>
    Public Function pGetAppVersion(bolFull As Boolean) As String

        ' Version.ToString gives all four parts, e.g. 1.2.0.0.
        Return GetType(basComm).Assembly.GetName().Version.ToString

    End Function

    ''' <summary>
    ''' 実行ファイル名(拡張子付き)
    ''' </summary>
    Public Function pGetAppExeName() As String
        ' This is the assembly that holds basComm, so the name is the program's own file.
        Return Path.GetFileName(GetType(basComm).Assembly.Location)
    End Function

    ''' <summary>
    ''' 実行ファイル名(拡張子なし)
    ''' </summary>
    Public Function pGetApp2RouteExecuteName() As String
        Return Path.GetFileNameWithoutExtension(pGetAppExeName())
    End Function

    ''' <summary>
    ''' 実行ファイルのフォルダ
    ''' </summary>
    Public Function pGetPath2Exe() As String
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function

    ''' <summary>
    ''' 実行ファイルのフォルダ
    ''' </summary>
    Public Function pGetAppPath() As String
        Return pGetPath2Exe()
    End Function

    ''' <summary>
    ''' フォーム情報ファイルのフォルダ(なければ作成する)
    ''' </summary>
    Public Function pGetPath2GalratecAppSettingExeRoute() As String

        ' The folder is created on every call. Directory.CreateDirectory does nothing when the
        ' folder exists, and its result is not checked, so a failure shows up later when a file is
        ' written.
        Dim strPath As String = pAdd_PathFileNet(pGetPath2Exe(), "AppSetting")
        pCreateFolder(strPath)
        Return strPath

    End Function

    ''' <summary>
    ''' 値を数値にする(数値でなければ 0)
    ''' </summary>
    Public Function pIn2Number(objIn As Object) As Double

        ' Nothing and DBNull both count as 0, so a missing value can't be told from a real zero.
        If objIn Is Nothing OrElse IsDBNull(objIn) Then Return 0
        ' IsNumeric follows the current culture: "3.5" gives 3.5 and "12abc" gives 0.
        If IsNumeric(objIn) = False Then Return 0
        Return CDbl(objIn)

    End Function

    ''' <summary>
    ''' 値を文字列にする(日付は書式で)
    ''' </summary>
    Public Function pIn2String(objIn As Object, bolTrim As Boolean, strFormat As String,
                               bolZero As Boolean) As String

        ' Nothing and DBNull give an empty string.
        If objIn Is Nothing OrElse IsDBNull(objIn) Then Return ""
        ' The format applies only to a DateTime and only when one is given. Any other value, or a
        ' date with no format, uses ToString in the current culture.
        If TypeOf objIn Is DateTime AndAlso strFormat <> "" Then
            Return CDate(objIn).ToString(strFormat)
        End If
        Return objIn.ToString

    End Function

    ''' <summary>
    ''' yyyyMMdd の数字を日付にする
    ''' </summary>
    ''' <param name="dtRet">Left as it was when the text is no such date.</param>
    Public Function pInDateNum2Date(strYMD As String, ByRef dtRet As DateTime) As eRetCode

        Dim dtWork As DateTime
        ' Exactly eight digits in the invariant culture. Seven digits or month 13 fail.
        If DateTime.TryParseExact(strYMD, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture,
                                  Globalization.DateTimeStyles.None, dtWork) = False Then
            Return eRetCode.failed
        End If
        ' dtRet is written only here, after a successful parse.
        dtRet = dtWork
        Return eRetCode.ok

    End Function

    ''' <summary>
    ''' コントロールの再描画停止
    ''' </summary>
    Public Sub pControlRedrawOff(ctl As Control)
        ' SuspendLayout pauses layout logic, not painting. Pair each call with pControlRedrawOn.
        ctl.SuspendLayout()
    End Sub

    ''' <summary>
    ''' コントロールの再描画開始
    ''' </summary>
    Public Sub pControlRedrawOn(ctl As Control)
        ctl.ResumeLayout()
        ' Refresh repaints at once with the resumed layout.
        ctl.Refresh()
    End Sub

    ''' <summary>
    ''' スタートアップ(Run)に登録されているか
    ''' </summary>
    Public Function pChkRegKey2AutoStart() As eRetCode

        Try
            ' Opened read-only. OpenSubKey returns Nothing when the key is missing, which the next
            ' line checks.
            Using objKey As RegistryKey = Registry.CurrentUser.OpenSubKey(mREG_KEY_RUN)
                ' Any value under the program's name counts, whatever path it holds.
                If objKey IsNot Nothing AndAlso objKey.GetValue(pGetApp2RouteExecuteName()) IsNot Nothing Then
                    Return eRetCode.ok
                End If
            End Using
        Catch ex As Exception
        End Try
        ' Reached both when the value is absent and when reading the registry fails.
        Return eRetCode.failed

    End Function

    ''' <summary>
    ''' スタートアップ(Run)に登録する
    ''' </summary>
    Public Function pREGSet2AutoRun() As eRetCode

        Try
            ' CreateSubKey opens the key when it exists and creates it when it doesn't.
            Using objKey As RegistryKey = Registry.CurrentUser.CreateSubKey(mREG_KEY_RUN)
                ' An existing value of the same name is overwritten with this assembly path.
                objKey.SetValue(pGetApp2RouteExecuteName(), GetType(basComm).Assembly.Location)
            End Using
            Return eRetCode.ok
        Catch ex As Exception
            Return eRetCode.failed
        End Try

    End Function

    ''' <summary>
    ''' スタートアップ(Run)から削除する
    ''' </summary>
    Public Function pREGDel2AutoRun() As eRetCode

        Try
            ' Opened writable. A missing key gives Nothing, and the call below then throws, which
            ' returns failed.
            Using objKey As RegistryKey = Registry.CurrentUser.OpenSubKey(mREG_KEY_RUN, True)
                ' With False, a value that isn't there raises no error, so removing an absent
                ' entry still returns ok.
                objKey.DeleteValue(pGetApp2RouteExecuteName(), False)
            End Using
            Return eRetCode.ok
        Catch ex As Exception
            Return eRetCode.failed
        End Try

    End Function

    ''' <summary>
    ''' Jet 4.0 のデータベースに接続する
    ''' </summary>
    Public Function pOLEDBConnectDB(strFile As String, ByRef objConn As OleDb.OleDbConnection,
                                    strUser As String, strPassword As String,
                                    bolExclusive As Boolean) As eRetCode

        Try
            ' Only the file goes into the connection string; strUser, strPassword and bolExclusive
            ' are not passed on.
            objConn = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strFile)
            ' When Open throws, objConn still holds the unopened connection object.
            objConn.Open()
            Return eRetCode.ok
        Catch ex As Exception
            Return eRetCode.failed
        End Try

    End Function

    ''' <summary>
    ''' Jet 4.0 のデータベースを最適化する(失敗は例外で返す)
    ''' </summary>
    Public Sub pCompactDatabase40(strFile As String)

        Const PROVIDER As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source="
        Dim strFileNew As String = strFile & ".compact"
        ' Created late-bound by its ProgID, so the calls below are resolved at run time.
        Dim objJro As Object = CreateObject("JRO.JetEngine")

        ' The compacted copy is written beside the file, then takes its place.
        If File.Exists(strFileNew) = True Then File.Delete(strFileNew)
        objJro.CompactDatabase(PROVIDER & strFile, PROVIDER & strFileNew)
        ' The original is deleted only after compaction succeeds. Until the Move below finishes,
        ' the database exists only under the .compact name.
        File.Delete(strFile)
        File.Move(strFileNew, strFile)

    End Sub

End Module
