Imports System.IO
Imports Mono.Data.Sqlite

''' <summary>
''' Each test starts from an exe folder without Setting/, log/, AppSetting/, the batch file or the
''' Run value, and closes the form it opened. Every message box is answered with Answer, and its
''' text is kept in Boxes. A recording xdg-open stands first on PATH.
''' </summary>
Public MustInherit Class FormTestBase
    Implements IDisposable

    Protected Const HEADER As String = " ユーザー名  セッション名  ID  状態  アイドル時間  ログオン時刻"

    Protected ReadOnly Boxes As New List(Of String)
    Protected Answer As DialogResult = DialogResult.OK
    Protected objForm As frmRDPSession
    Private ReadOnly mBoxCloser As New Timer With {.Interval = 100}

    Shared Sub New()
        Directory.CreateDirectory(ExePath("opener"))
        File.WriteAllText(ExePath("opener", "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" >> """ & ExePath("opener", "opened.txt") & """" & vbLf)
        Process.Start("chmod", "+x """ & ExePath("opener", "xdg-open") & """").WaitForExit()
        Environment.SetEnvironmentVariable("PATH", ExePath("opener") & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    Protected Sub New()
        File.Delete(ExePath("opener", "opened.txt"))
        For Each strFolder As String In {"Setting", "log", "AppSetting"}
            If Directory.Exists(ExePath(strFolder)) Then Directory.Delete(ExePath(strFolder), True)
        Next
        File.Delete(ExePath("batRDPSession.bat"))
        pREGDel2AutoRun()
        AddHandler mBoxCloser.Tick, AddressOf CloseBoxes
        mBoxCloser.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If objForm IsNot Nothing AndAlso objForm.IsDisposed = False Then objForm.Close()
        mBoxCloser.Dispose()
        pREGDel2AutoRun()
    End Sub

    Private Sub CloseBoxes(sender As Object, e As EventArgs)
        For Each objBox As Form In Application.OpenForms.Cast(Of Form).ToList()
            If objBox.GetType().Name <> "MessageBoxForm" OrElse objBox.DialogResult <> DialogResult.None Then Continue For
            Boxes.Add(CStr(objBox.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or
                                                                    Reflection.BindingFlags.Instance).GetValue(objBox)))
            objBox.DialogResult = Answer
        Next
    End Sub

    ''' <summary>
    ''' A path in the exe's folder, which the program takes as its own.
    ''' </summary>
    Protected Shared Function ExePath(ParamArray aryPart() As String) As String
        Return Path.Combine({AppDomain.CurrentDomain.BaseDirectory}.Concat(aryPart).ToArray())
    End Function

    Protected Function ShowForm() As frmRDPSession
        objForm = New frmRDPSession
        objForm.Show()
        Pump(300)
        Return objForm
    End Function

    Protected Shared Sub Pump(intMSec As Integer)
        Dim dtEnd As DateTime = Now.AddMilliseconds(intMSec)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop While Now < dtEnd
    End Sub

    ''' <summary>
    ''' The paths handed to xdg-open, once intCount have come or five seconds have passed.
    ''' </summary>
    Protected Shared Function Opened(intCount As Integer) As String()
        Dim strFile As String = ExePath("opener", "opened.txt")
        Dim dtEnd As DateTime = Now.AddSeconds(5)
        While Now < dtEnd AndAlso (File.Exists(strFile) = False OrElse File.ReadAllLines(strFile).Length < intCount)
            Pump(50)
        End While
        Return If(File.Exists(strFile), File.ReadAllLines(strFile), {})
    End Function

    Protected Shared Sub WriteText(strFile As String, ParamArray aryLine() As String)
        Directory.CreateDirectory(Path.GetDirectoryName(strFile))
        File.WriteAllLines(strFile, aryLine, Text.Encoding.GetEncoding("Shift-JIS"))
    End Sub

    Protected Shared Sub WriteServers(ParamArray aryLine() As String)
        WriteText(ExePath("Setting", "iniServer.txt"), {"# servers"}.Concat(aryLine).ToArray())
    End Sub

    ''' <summary>
    ''' A log file as the batch names it, holding QUERY USER's output.
    ''' </summary>
    Protected Shared Sub WriteLog(dtTime As DateTime, strIp As String, ParamArray aryLine() As String)
        WriteText(ExePath("log", dtTime.ToString("yyyyMMdd_HHmmss") & "-IP." & strIp.Replace(".", "_") & ".txt"), aryLine)
    End Sub

    ''' <summary>
    ''' The stamp of a daily housekeeping task, as GetSaveYMD writes it.
    ''' </summary>
    Protected Shared Sub WriteStamp(strFile As String, dtDay As DateTime)
        WriteText(ExePath("Setting", strFile), "# stamp", dtDay.ToString("yyyyMMdd"))
    End Sub

    ''' <summary>
    ''' The rows of a query on the program's database, each as its fields joined by "|".
    ''' </summary>
    Protected Shared Function Query(strSQL As String) As List(Of String)
        Dim lstRow As New List(Of String)
        Using objConn As New SqliteConnection("Data Source=" & ExePath("Setting", "datRDPSession.MDB"))
            objConn.Open()
            Using objCmd As New SqliteCommand(strSQL, objConn), objReader As SqliteDataReader = objCmd.ExecuteReader()
                While objReader.Read()
                    lstRow.Add(String.Join("|", Enumerable.Range(0, objReader.FieldCount).Select(Function(i) Convert.ToString(objReader(i)))))
                End While
            End Using
        End Using
        Return lstRow
    End Function

    ''' <summary>
    ''' A grid row's cells, joined by ",".
    ''' </summary>
    Protected Function GridRow(intRow As Integer) As String
        Return String.Join(",", objForm.objGrid.Rows(intRow).Cells.Cast(Of DataGridViewCell).Select(Function(c) Convert.ToString(c.Value)))
    End Function

End Class
