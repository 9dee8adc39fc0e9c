Option Explicit On
Option Strict On


Module basCommNet4
    ''' <summary>
    '''  pSleepDoEvents
    ''' </summary>
    Public Sub pSleepDoEvents(mSec As Long)
        ' Waits in 10 ms steps, so 25 waits 30 ms; zero or less waits none.
        For i As Long = 0 To mSec - 1 Step 10
            System.Threading.Thread.Sleep(10)
        Next i
    End Sub


    Public Function pURLDecode(strIn As String) As String
        ' Preset so a failed decode returns the input.
        pURLDecode = strIn
        Try
            pURLDecode = System.Net.WebUtility.UrlDecode(strIn)
        Catch ex As Exception
        End Try
    End Function

End Module
