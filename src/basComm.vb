Option Explicit On

Module basComm

    ''' <summary>処理結果(failed = 0 = False)</summary>
    Public Enum eRetCode
        failed = 0
        ok = 1
    End Enum

    ''' <summary>処理結果</summary>
    Public pRetVal As eRetCode = eRetCode.failed

    ''' <summary>
    ''' アプリのバージョン(True=1.2.3.4, False=1.2)
    ''' </summary>
    Public Function pGetAppVersion(ByVal bolFull As Boolean) As String
        ' Reads the version of the process's entry assembly, which is not necessarily the assembly
        ' that holds this module.
        Dim ver As Version = System.Reflection.Assembly.GetEntryAssembly().GetName().Version
        If bolFull Then
            pGetAppVersion = ver.ToString()
        Else
            pGetAppVersion = ver.ToString(2)
        End If
    End Function

    ''' <summary>
    ''' アプリのファイル名
    ''' </summary>
    Public Function pGetAppExeName() As String
        ' Location is the path of the entry assembly file, so this gives the .dll name, as in the
        ' usage text the tests expect ("weldeRix.dll"), rather than a launcher name.
        pGetAppExeName = System.IO.Path.GetFileName(System.Reflection.Assembly.GetEntryAssembly().Location)
    End Function

    ''' <summary>
    ''' 文字列をBase64に変換する
    ''' </summary>
    Public Function pBase64Encord(ByVal strValue As String, ByVal strEncoding As String) As String
        pBase64Encord = ""
        Try
            ' Any exception, such as an unknown encoding name or a Nothing value, leaves "" as the
            ' result, so callers cannot tell a failure from empty input. For example, "abc" gives
            ' "YWJj" in any ASCII-compatible encoding.
            pBase64Encord = Convert.ToBase64String(System.Text.Encoding.GetEncoding(strEncoding).GetBytes(strValue))
        Catch ex As Exception
            Console.WriteLine("pBase64Encord.エラーがありました.")
            Console.WriteLine(" " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Base64を文字列に戻す
    ''' </summary>
    Public Function pBase64Decord(ByVal strValue As String, ByVal strEncoding As String) As String
        pBase64Decord = ""
        Try
            ' FromBase64String throws FormatException on text that is not Base64, such as a plain
            ' password, and the result then stays "".
            pBase64Decord = System.Text.Encoding.GetEncoding(strEncoding).GetString(Convert.FromBase64String(strValue))
        Catch ex As Exception
            Console.WriteLine("pBase64Decord.エラーがありました.")
            Console.WriteLine(" " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 数値に変換する(数値でないときは 0)
    ''' </summary>
    Public Function pIn2Number(ByVal objValue As Object) As Double
        pIn2Number = 0
        ' IsNumeric accepts numeric types and numeric strings such as " 12 ", so CDbl gives 12.
        ' Nothing and "abc" give 0.
        If IsNumeric(objValue) Then pIn2Number = CDbl(objValue)
    End Function

    ''' <summary>
    ''' 文字列に変換する(Nothing のときは strDefault)
    ''' </summary>
    ''' <param name="bolTrim">前後の空白を削除する=True</param>
    ''' <param name="bolEmpty2Default">空文字のときも strDefault とする=True</param>
    Public Function pIn2String(ByVal objValue As Object, ByVal bolTrim As Boolean, _
                               ByVal strDefault As String, ByVal bolEmpty2Default As Boolean) As String
        If objValue Is Nothing Then
            pIn2String = strDefault
        Else
            pIn2String = objValue.ToString()
            ' Trimming runs before the empty check, so "   " with both flags set becomes
            ' strDefault, but with bolTrim False it is returned as three spaces.
            If bolTrim Then pIn2String = pIn2String.Trim()
            If bolEmpty2Default AndAlso pIn2String.Length = 0 Then pIn2String = strDefault
        End If
    End Function

End Module
