' Stand-in for Windows' cmd.exe, FC and COMP, which this machine lacks.
' `cmd.exe /c "<batch>"` reads the batch as Shift-JIS and carries out the lines that
' weldeRix's CreateCompBatFile writes: ECHO OFF, CLS, REM, ECHO text, ECHO., %DATE%, %TIME%,
' %%, the caret escapes, > and >> redirection (Shift-JIS, CRLF), FC "a" "b" /A /L,
' COMP "a" "b" /M and exit N. FC compares text lines, COMP bytes, for real.
Option Explicit On

Module basCmd

    Private mEnc As Encoding

    Function Main(ByVal args() As String) As Integer
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        mEnc = Encoding.GetEncoding("Shift-JIS")
        Main = 0
        If args.Length < 2 OrElse args(0).ToUpper() <> "/C" Then
            Console.WriteLine("使い方: cmd.exe /c ""<バッチファイル>""")
            Return 1
        End If
        Try
            For Each strLine As String In File.ReadAllLines(String.Join(" ", args, 1, args.Length - 1).Trim(""""c), mEnc)
                strLine = pExpand(strLine).Trim()
                ' Only one command per line is run. An unquoted & is not treated as a command
                ' separator here, unlike cmd.exe.
                Dim strCmd As String = strLine.Split(" "c, "."c)(0).ToUpper()
                If strCmd = "" OrElse strCmd = "REM" OrElse strCmd = "CLS" OrElse strLine.ToUpper() = "ECHO OFF" Then Continue For

                Dim strFile As String = ""
                Dim bolAppend As Boolean = False
                Dim strText As String = pSplitRedirect(strLine.Substring(strCmd.Length), strFile, bolAppend)
                Dim w As TextWriter = Console.Out
                If strFile.Length > 0 Then w = New StreamWriter(strFile, bolAppend, mEnc) With {.NewLine = vbCrLf}
                Dim strArg() As String = RegularExpressions.Regex.Matches(strText, """([^""]*)""|(\S+)").Select(Function(m) If(m.Groups(1).Success, m.Groups(1).Value, m.Value)).ToArray()

                Select Case strCmd
                    Case "ECHO"
                        w.WriteLine(strText.Substring(1))
                    Case "FC"
                        ' No ERRORLEVEL is kept after FC or COMP, unlike cmd.exe, where FC sets 1
                        ' when the files differ.
                        pFC(strArg(0), strArg(1), w)
                    Case "COMP"
                        pComp(strArg(0), strArg(1), w)
                    Case "EXIT"
                        Main = CInt(Val(strText))
                    Case Else
                        Console.Error.WriteLine("'" & strCmd & "' は、内部コマンドまたは外部コマンドとして認識されていません。")
                End Select
                If w IsNot Console.Out Then w.Close()
                If strCmd = "EXIT" Then Exit For
            Next
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Main = 1
        End Try
    End Function

    ''' <summary>%% と %DATE% %TIME% を展開する</summary>
    Private Function pExpand(ByVal strLine As String) As String
        pExpand = strLine.Replace("%%", vbNullChar).Replace("%DATE%", Now.ToString("yyyy/MM/dd")).Replace("%TIME%", Now.ToString("H:mm:ss.ff").PadLeft(11))
        pExpand = pExpand.Replace(vbNullChar, "%")
    End Function

    ''' <summary>^ の解除と、引用符の外の &gt; または &gt;&gt; によるリダイレクト先の取り出し</summary>
    Private Function pSplitRedirect(ByVal strLine As String, ByRef rFile As String, ByRef rAppend As Boolean) As String
        Dim sb As New StringBuilder()
        Dim bolQuote As Boolean = False
        Dim ix As Integer = 0
        Do While ix < strLine.Length
            Dim c As Char = strLine(ix)
            If c = """"c Then
                bolQuote = Not bolQuote
            ElseIf c = "^"c AndAlso Not bolQuote AndAlso ix + 1 < strLine.Length Then
                ix += 1
                c = strLine(ix)
            ElseIf c = ">"c AndAlso Not bolQuote Then
                rAppend = ix + 1 < strLine.Length AndAlso strLine(ix + 1) = ">"c
                rFile = strLine.Substring(ix + If(rAppend, 2, 1)).Trim().Trim(""""c)
                Exit Do
            End If
            sb.Append(c)
            ix += 1
        Loop
        pSplitRedirect = sb.ToString()
    End Function

    ''' <summary>FC /A /L: 行単位で比較し、相違の最初と最後の行を出力する</summary>
    Private Sub pFC(ByVal strA As String, ByVal strB As String, ByVal w As TextWriter)
        w.WriteLine("ファイル " & strA & " と " & strB & " を比較しています")
        Try
            Dim a() As String = File.ReadAllLines(strA, mEnc)
            Dim b() As String = File.ReadAllLines(strB, mEnc)
            Dim intTop As Integer = 0
            Dim intTail As Integer = 0
            ' All differences are merged into one section from the first to the last differing
            ' line. The real FC resynchronizes and reports each differing block on its own.
            Do While intTop < a.Length AndAlso intTop < b.Length AndAlso a(intTop) = b(intTop)
                intTop += 1
            Loop
            Do While intTail < a.Length - intTop AndAlso intTail < b.Length - intTop AndAlso a(a.Length - 1 - intTail) = b(b.Length - 1 - intTail)
                intTail += 1
            Loop
            If intTop = a.Length AndAlso intTop = b.Length Then
                w.WriteLine("FC: 相違点は検出されませんでした")
            Else
                pFCSection(strA, a, intTop, a.Length - intTail, w)
                pFCSection(strB, b, intTop, b.Length - intTail, w)
                w.WriteLine("*****")
            End If
        Catch ex As Exception
            w.WriteLine("FC: " & ex.Message)
        End Try
        w.WriteLine("")
    End Sub

    ''' <summary>相違部分の最初と最後の行(前後の一致行を付ける)</summary>
    Private Sub pFCSection(ByVal strName As String, ByVal strLines() As String, ByVal intFrom As Integer, ByVal intTo As Integer, ByVal w As TextWriter)
        w.WriteLine("***** " & strName)
        If intFrom > 0 Then w.WriteLine(strLines(intFrom - 1))
        If intTo > intFrom Then w.WriteLine(strLines(intFrom))
        If intTo - intFrom > 2 Then w.WriteLine("...")
        If intTo - intFrom > 1 Then w.WriteLine(strLines(intTo - 1))
        If intTo < strLines.Length Then w.WriteLine(strLines(intTo))
    End Sub

    ''' <summary>COMP /M: バイト単位で比較する(最大 10 件)</summary>
    Private Sub pComp(ByVal strA As String, ByVal strB As String, ByVal w As TextWriter)
        w.WriteLine(strA & " と " & strB & " を比較しています...")
        Try
            Dim a() As Byte = File.ReadAllBytes(strA)
            Dim b() As Byte = File.ReadAllBytes(strB)
            Dim intErr As Integer = 0
            If a.Length <> b.Length Then
                w.WriteLine("ファイルのサイズが異なります.")
            Else
                For ix As Integer = 0 To a.Length - 1
                    If a(ix) <> b(ix) AndAlso intErr < 10 Then
                        w.WriteLine("オフセット " & Hex(ix) & " で比較エラーです")
                        w.WriteLine("ファイル1 = " & Hex(a(ix)))
                        w.WriteLine("ファイル2 = " & Hex(b(ix)))
                        intErr += 1
                    End If
                Next
                If intErr = 0 Then w.WriteLine("ファイルの比較: 違いはありません")
            End If
        Catch ex As Exception
            w.WriteLine("COMP: " & ex.Message)
        End Try
        w.WriteLine("")
    End Sub

End Module
