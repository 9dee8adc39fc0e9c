' Small helpers: a chunked sleep, running a batch file through cmd.exe without a window, and URL
' decoding that falls back to its input.
Option Explicit On
Option Strict On


Module basCommNet4
    ''' <summary>
    '''  pSleepDoEvents
    ''' </summary>
    Public Sub pSleepDoEvents(mSec As Long)
        ' Sleeps in 10 ms steps, rounding up: mSec 25 gives i = 0, 10, 20, so 30 ms; zero or less
        ' sleeps not at all.
        For i As Long = 0 To mSec - 1 Step 10
            System.Threading.Thread.Sleep(10)
        Next i
    End Sub

    ''' <summary>
    '''  バッチファイルをウィンドウなしで実行する(bolNoWait=False のときは終了を待つ)
    ''' </summary>
    Public Sub pExecuteFileBatHidden(strFileBat As String, bolNoWait As Boolean)
        Try
            ' Quotes the path so that spaces in it survive cmd /c.
            Dim psi As New System.Diagnostics.ProcessStartInfo("cmd.exe", "/c """ & strFileBat & """")
            psi.UseShellExecute = False
            psi.CreateNoWindow = True
            psi.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden
            Using prc As System.Diagnostics.Process = System.Diagnostics.Process.Start(psi)
                If Not bolNoWait Then prc.WaitForExit()
            End Using
        Catch ex As Exception
            Console.WriteLine("pExecuteFileBatHidden.エラーがありました.")
            Console.WriteLine(" " & ex.Message)
        End Try
    End Sub


    Public Function pURLDecode(strIn As String) As String
        ' Preset so that the input comes back unchanged if decoding throws.
        pURLDecode = strIn
        Try
            pURLDecode = System.Net.WebUtility.UrlDecode(strIn)
        Catch ex As Exception
        End Try
    End Function

End Module
