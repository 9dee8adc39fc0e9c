Option Explicit On

''' <summary>weldeRix's comparison, settings and logs, through the built program.</summary>
Public Class tstCompFolder

    ''' <summary>
    ''' Gives A and B three identical files, one of them named with &amp; and %, which cmd treats
    ''' specially. sub/diff.txt differs only in its second line, "b" against "B".
    ''' </summary>
    Private Shared Function pMakeFolders(ByVal r As clsTestRun) As clsTestRun
        r.pWrite("A/same.txt", "hello" & vbLf)
        r.pWrite("B/same.txt", "hello" & vbLf)
        r.pWrite("A/a&b%c.txt", "1" & vbLf)
        r.pWrite("B/a&b%c.txt", "1" & vbLf)
        r.pWrite("A/AB.txt", "2" & vbLf)
        r.pWrite("B/AB.txt", "2" & vbLf)
        r.pWrite("A/sub/diff.txt", "a" & vbLf & "b" & vbLf & "c" & vbLf)
        r.pWrite("B/sub/diff.txt", "a" & vbLf & "B" & vbLf & "c" & vbLf)
        Return r
    End Function

    <Fact>
    Public Sub FC_EqualFilesMatchAndADifferingFileIsAnError()
        Dim r As clsTestRun = pMakeFolders(New clsTestRun())
        r.pRun("A", "B")
        Dim strLog As String = r.pLog()
        Assert.Contains(" FC による比較を開始しました.", strLog)
        ' Assert.Matches takes a regex, so dots are escaped. Each line holds the A path, ⇒, the
        ' path relative to the folder, padding, and then the result.
        Assert.Matches("A/same\.txt ⇒ /same\.txt\s+: 一致", strLog)
        Assert.Matches("A/a&b%c\.txt ⇒ /a&b%c\.txt\s+: 一致", strLog)
        Assert.Matches("A/AB\.txt ⇒ /AB\.txt\s+: 一致", strLog)
        ' For the differing file, the result column holds the section header of FC's output
        ' ("***** A/sub/diff.txt") instead of 一致.
        Assert.Matches("A/sub/diff\.txt ⇒ /sub/diff\.txt\s+: \*\*\*\*\* A/sub/diff\.txt", strLog)
        Assert.DoesNotMatch("diff\.txt\s+: 一致", strLog)
        Assert.Contains("エラーメール送信.準備中です.", strLog)
    End Sub

    <Fact>
    Public Sub COMP_ComparesByteByByte()
        Dim r As clsTestRun = pMakeFolders(New clsTestRun())
        r.pIni("CHK_COMP_APP:1")
        r.pRun("A", "B")
        Dim strLog As String = r.pLog()
        Assert.Contains(" COMP による比較を開始しました.", strLog)
        Assert.Matches("A/same\.txt ⇒ /same\.txt\s+: 一致", strLog)
        ' "a" and its line feed take bytes 0 and 1, so the second line, "b" against "B", starts at
        ' byte offset 2.
        Assert.Matches("A/sub/diff\.txt ⇒ /sub/diff\.txt\s+: オフセット 2 で比較エラーです", strLog)
        ' The line written before the run is still in the settings file after the program rewrites
        ' it.
        Assert.Contains("CHK_COMP_APP:1", r.pReadSJis("Setting/infCompFolder.ini"))
    End Sub

    <Fact>
    Public Sub AFileMissingUnderBIsAnErrorAndNotCompared()
        Dim r As New clsTestRun()
        r.pWrite("A/only.txt", "x")
        Directory.CreateDirectory(Path.Combine(r.strWork, "B"))
        r.pRun("A", "B")
        Dim strLog As String = r.pLog()
        Assert.Contains("確認先にファイルが存在しません.[ B/only.txt ]", strLog)
        ' A file that exists only under A is reported as missing in B and gets no comparison line.
        ' The error still reaches the mail step.
        Assert.DoesNotContain("only.txt ⇒", strLog)
        Assert.Contains("エラーメール送信.準備中です.", strLog)
    End Sub

    <Fact>
    Public Sub SettingsAreWrittenAndAPlainPasswordIsEncoded()
        Dim r As New clsTestRun()
        ' Folders A and B do not exist here. This run only shows that the defaults are written to
        ' a settings file that was absent.
        r.pRun("A", "B")
        Dim strIni As String = r.pReadSJis("Setting/infCompFolder.ini")
        For Each strLine As String In {"LOG_FILE:logCompFolder", "LOG_FILE_FORMAT:1", "SMTP_SERVER:", "SMTP_SSL:0", "FILE_DELETE:1", "CHK_COMP_APP:0", "LOG_RETAIN_DAY_NUM:90"}
            Assert.Contains(strLine & vbLf, strIni)
        Next
        ' Prefixing vbLf checks that no line, apart from a possible first line, starts with
        ' ENCRYPT:.
        Assert.DoesNotContain(vbLf & "ENCRYPT:", strIni)

        r.pIni("SMTP_PASSWORD:abc", "ENCRYPT:")
        r.pRun("A", "B")
        strIni = r.pReadSJis("Setting/infCompFolder.ini")
        ' "abc" becomes "YWJj", and the ENCRYPT line records that the password is encoded.
        Assert.Contains("SMTP_PASSWORD:YWJj" & vbLf, strIni)
        Assert.Contains("ENCRYPT:暗号化済み", strIni)

        ' Encoded already: left as it is.
        r.pRun("A", "B")
        ' The value was not encoded again, which would have given "WVdKag==".
        Assert.Contains("SMTP_PASSWORD:YWJj" & vbLf, r.pReadSJis("Setting/infCompFolder.ini"))
    End Sub

    <Fact>
    Public Sub LogFileNameHeaderAndAppend()
        Dim r As New clsTestRun()
        r.pIni("LOG_FILE:mylog", "LOG_FILE_FORMAT:0")
        r.pRun("A", "B")
        r.pRun("A", "B")
        ' With LOG_FILE_FORMAT:0 the name has no date, so both runs append to the single file
        ' mylog.txt.
        Assert.Equal({"mylog.txt"}, Directory.GetFiles(Path.Combine(r.strApp, "Log")).Select(AddressOf Path.GetFileName))
        Dim strLog() As String = r.pReadSJis("Log/mylog.txt").Split(vbLf)
        Assert.StartsWith("-----", strLog(0))
        Assert.StartsWith("# Start    : ", strLog(1))
        Assert.Equal("# App Ver  : 1.0.0.0", strLog(2))
        ' LastIndexOf finds the second run's separator line. The lines just before it show that
        ' the first run ended with a tab and End, followed by a blank line.
        Dim intSecond As Integer = Array.LastIndexOf(strLog, strLog(0))
        Assert.True(intSecond > 3)
        Assert.Equal("", strLog(intSecond - 1))
        Assert.EndsWith(vbTab & "End", strLog(intSecond - 2))
    End Sub

    <Fact>
    Public Sub OldDatedLogsAreDeleted()
        Dim r As New clsTestRun()
        r.pIni("LOG_RETAIN_DAY_NUM:30")
        r.pWrite("app/Log/logCompFolder_" & Now.AddDays(-31).ToString("yyyyMMdd") & ".txt", "old")
        ' With 30 days kept, only the log dated 31 days ago is deleted, and the one from 29 days
        ' ago stays.
        r.pWrite("app/Log/logCompFolder_" & Now.AddDays(-29).ToString("yyyyMMdd") & ".txt", "new")
        r.pRun("A", "B")
        Assert.False(File.Exists(Path.Combine(r.strApp, "Log", "logCompFolder_" & Now.AddDays(-31).ToString("yyyyMMdd") & ".txt")))
        Assert.True(File.Exists(Path.Combine(r.strApp, "Log", "logCompFolder_" & Now.AddDays(-29).ToString("yyyyMMdd") & ".txt")))
    End Sub

    <Fact>
    Public Sub TheBatchFileIsDeletedOnlyWithFileDelete1()
        Dim r As clsTestRun = pMakeFolders(New clsTestRun())
        r.pRun("A", "B")
        Assert.False(File.Exists(Path.Combine(r.strTemp, "weldeRix.bat")))
        ' With the default FILE_DELETE:1 the batch is removed, but exactly one text file of its
        ' output stays in temp.
        Assert.Single(Directory.GetFiles(r.strTemp, "logCompFileBat*.txt"))

        r.pIni("FILE_DELETE:0")
        r.pRun("A", "B")
        Assert.True(File.Exists(Path.Combine(r.strTemp, "weldeRix.bat")))
    End Sub

    <Fact>
    Public Sub MissingFoldersAreLoggedAndNothingCompared()
        Dim r As New clsTestRun()
        r.pRun("noA", "noB")
        Dim strLog As String = r.pLog()
        Assert.Contains("確認元フォルダが存在しない : noA", strLog)
        Assert.Contains("確認先フォルダが存在しない : noB", strLog)
        Assert.DoesNotContain("ファイルが対象です", strLog)
        ' When a folder is missing, no batch or output file is written to temp.
        Assert.Empty(Directory.GetFiles(r.strTemp))
    End Sub

    <Fact>
    Public Sub AWrongArgumentCountShowsUsageAndWritesNoLog()
        Dim r As New clsTestRun()
        r.pRun()
        Assert.Contains("引数がありません.", r.strOut)
        Assert.Contains("weldeRix.dll <半角スペース> FOLDER_A <半角スペース> FOLDER_B", r.strOut)
        r.pRun("a", "b", "c")
        Assert.Contains("引数が正しくない.設定された引数= a b c", r.strOut)
        ' Directory.GetFiles throws if Log is absent, and the constructor deletes Log, so this
        ' also requires the bad-argument runs to leave an empty Log folder.
        Assert.Empty(Directory.GetFiles(Path.Combine(r.strApp, "Log")))
        Assert.False(Directory.Exists(Path.Combine(r.strApp, "Setting")))
    End Sub

End Class
