Imports System.IO

''' <summary>
''' Wraps System.IO for joining paths, checking files, creating folders, copying, moving and
''' deleting, and reading a file's size. It also opens a path in the desktop shell. Each copy, move,
''' delete and folder call catches any exception and returns eRetCode.failed, so callers learn
''' whether it worked but not why.
''' </summary>
Module basFile

    ''' <summary>
    ''' ファイル情報
    ''' </summary>
    Public Structure pinfFile
        ''' <summary>
        ''' サイズ(バイト)
        ''' </summary>
        Dim Size As Long
    End Structure

    ''' <summary>
    ''' フォルダとファイル名を結合する
    ''' </summary>
    Public Function pAdd_PathFileNet(strPath As String, strFileNm As String) As String
        ' Path.Combine inserts a separator when needed, e.g. "C:\a" and "b.txt" give "C:\a\b.txt".
        ' A rooted strFileNm replaces strPath entirely.
        Return Path.Combine(strPath, strFileNm)
    End Function

    ''' <summary>
    ''' フォルダとファイル名を結合する
    ''' </summary>
    Public Function pAdd_PathFile(strPath As String, strFileNm As String) As String
        ' Calls pAdd_PathFileNet and returns its result unchanged.
        Return pAdd_PathFileNet(strPath, strFileNm)
    End Function

    ''' <summary>
    ''' フルパスからファイル名を取り出す
    ''' </summary>
    Public Function pGetFilePathName2FileNameNet(strFileFull As String) As String
        Return Path.GetFileName(strFileFull)
    End Function

    ''' <summary>
    ''' フルパスから最後のフォルダ名を取り出す
    ''' </summary>
    Public Function pGetFilePathName2LastPathNameNet(strPath As String) As String
        ' Trailing separators are trimmed first, so "C:\data\logs\" gives "logs" rather than an
        ' empty string.
        Return Path.GetFileName(strPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
    End Function

    ''' <summary>
    ''' ファイルの有無
    ''' </summary>
    Public Function pChk_File(strFileFull As String) As eRetCode
        ' A path that names a folder gives failed.
        Return If(File.Exists(strFileFull), eRetCode.ok, eRetCode.failed)
    End Function

    ''' <summary>
    ''' フォルダがなければ作成する
    ''' </summary>
    Public Function pCreateFolder(strPath As String) As eRetCode

        Try
            ' CreateDirectory also makes missing parent folders and returns normally when the
            ' folder exists, so both cases give ok.
            Directory.CreateDirectory(strPath)
            Return eRetCode.ok
        Catch ex As Exception
            Return eRetCode.failed
        End Try

    End Function

    ''' <summary>
    ''' ファイルのコピー
    ''' </summary>
    Public Function pFileCopy(strFrom As String, strTo As String, bolOverWrite As Boolean) As eRetCode

        Try
            ' With bolOverWrite False, an existing target makes Copy throw, which gives failed.
            File.Copy(strFrom, strTo, bolOverWrite)
            Return eRetCode.ok
        Catch ex As Exception
            Return eRetCode.failed
        End Try

    End Function

    ''' <summary>
    ''' ファイルの移動
    ''' </summary>
    Public Function pFileMove(strFrom As String, strTo As String) As eRetCode

        Try
            ' Move throws when the target exists, and also when the source is missing.
            File.Move(strFrom, strTo)
            Return eRetCode.ok
        Catch ex As Exception
            Return eRetCode.failed
        End Try

    End Function

    ''' <summary>
    ''' ファイルの削除
    ''' </summary>
    Public Function pFileDelete(strFileFull As String, strMsg As String) As eRetCode

        Try
            ' File.Delete does not throw for a file that isn't there, so a missing file gives ok.
            File.Delete(strFileFull)
            Return eRetCode.ok
        Catch ex As Exception
            Return eRetCode.failed
        End Try

    End Function

    ''' <summary>
    ''' フォルダを中身ごと削除する
    ''' </summary>
    Public Function pFolderDelete(strPath As String) As eRetCode

        Try
            ' True deletes the contents too. A missing folder throws and gives failed.
            Directory.Delete(strPath, True)
            Return eRetCode.ok
        Catch ex As Exception
            Return eRetCode.failed
        End Try

    End Function

    ''' <summary>
    ''' ファイル情報の取得(ないときはサイズ 0)
    ''' </summary>
    Public Function pGetFileInfo(strFileFull As String, bolDate As Boolean, bolSize As Boolean) As pinfFile

        Dim infFile As pinfFile
        ' A missing file leaves Size at 0, the same as an empty file.
        If File.Exists(strFileFull) = True Then infFile.Size = New FileInfo(strFileFull).Length
        Return infFile

    End Function

    ''' <summary>
    ''' ファイルまたはフォルダを開く(Windows はエクスプローラーまたはエディター、それ以外は xdg-open.
    ''' 開けなくてもプログラムは止めない)
    ''' </summary>
    Public Sub pOpenExplorer(strPath As String)

        Try
            ' Win32NT covers every current Windows version, so any other platform takes the
            ' xdg-open branch.
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                Process.Start(strPath)
            Else
                ' The quotes keep a path with spaces as one argument to xdg-open.
                Process.Start(New ProcessStartInfo("xdg-open", """" & strPath & """") With {.UseShellExecute = False})
            End If
        Catch ex As Exception
        End Try

    End Sub

End Module
