''' <summary>
''' Provides a wait that keeps processing window messages while sleeping in 10 ms slices, and a URL
''' decode that returns the input unchanged if decoding throws.
''' </summary>
Module basCommNet4
    ''' <summary>
    ''' 小時間待機(DoEventsしながら指定時間待ち)
    ''' </summary>
    ''' <param name="mSec">メッセージ処理をしながら待つ時間(msec)</param>

    Public Sub pSleepDoEvents(ByVal mSec As Long)

        Dim w10msec As Long

        ' Each pass sleeps 10 ms, so the wait rounds up to a multiple of 10: mSec 25 runs passes
        ' at 0, 10 and 20, about 30 ms, and zero or negative mSec skips waiting.
        For w10msec = 0 To mSec - 1 Step 10
            System.Threading.Thread.Sleep(10)
            Application.DoEvents()
        Next

    End Sub

    ''' <summary>
    ''' URLデコードを行う
    ''' </summary>
    ''' <param name="strIn">デコードされる文字列</param>
    ''' <returns>デコードされた文字列</returns>

    Public Function pURLDecode(strIn As String) As String

        Dim strRet As String

        strRet = strIn
        Try
            strRet = System.Net.WebUtility.UrlDecode(strIn)
        Catch ex As Exception

        End Try

        Return strRet

    End Function

End Module
