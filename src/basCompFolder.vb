' Checks that every file under folder A has an identical copy at the same relative path under
' folder B, and emails the list of problems when any copy is missing or differs. Main reads the
' settings, opens the run's log file, lists folder A, maps each file to its folder B path, writes
' a batch file that runs FC or COMP on each pair, runs it, then reads the batch's output log.
' Module-level state carries the result between steps: PutLog writes through the shared log
' writer, and AddMessageErr builds the error text and count that decide whether SendMail runs. The
' steps must run in this order, because each one fills fields of the shared minfFiles array that
' the next one reads. Afterwards, old dated log files are pruned and the ini file is rewritten,
' which stores a plain password in Base64.
Option Explicit On
Imports System.IO

''' <summary>
''' フォルダのファイルを比較する
''' </summary>
''' <remarks></remarks>
Module basCompFolder

#Region "モジュール変数　定数"

    ''' <summary>ini ファイル名(相対パス)</summary>
    Const mFILE_INI = "infCompFolder.ini"

    ''' <summary>形式=yyyy/MM/dd HH:mm:ss</summary>
    Const mFORMAT_YMDHMS = "yyyy/MM/dd HH:mm:ss"

    ''' <summary>YMD数字8桁(20171209)</summary>
    Const mFORMAT_YMD_NUM = "yyyyMMdd"

    ''' <summary>ｷｰ区切り</summary>
    Const mKEY_KUGI = ":"

    ''' <summary>LOG_FILE</summary>
    Const mKEY_LOG_FILE = "LOG_FILE:"

    ''' <summary>LOG_FILE_FORMAT</summary>
    Const mKEY_LOG_FILE_FORMAT = "LOG_FILE_FORMAT:"

    ''' <summary>SMTP_SERVER:</summary>
    Const mKEY_SMTP_SERVER = "SMTP_SERVER:"

    ''' <summary>SMTP_USER</summary>
    Const mKEY_SMTP_USER_ID = "SMTP_USER:"

    ''' <summary>SMTP_PASSWORD</summary>
    Const mKEY_SMTP_PW = "SMTP_PASSWORD:"

    ''' <summary>SMTP_PORT:</summary>
    Const mKEY_SMTP_PORT = "SMTP_PORT:"

    ''' <summary>SMTP_SSL:</summary>
    Const mKEY_SMTP_SSL = "SMTP_SSL:"

    ''' <summary>MAIL_FROM:</summary>
    Const mKEY_MAIL_FROM = "MAIL_FROM:"

    ''' <summary>MAIL_TO:</summary>
    Const mKEY_MAIL_TO = "MAIL_TO:"

    ''' <summary>LOG_RETAIN_DAY_NUM:</summary>
    Const mKEY_LOG_RETAIN_DAY_NUM = "LOG_RETAIN_DAY_NUM:"

    ''' <summary>FILE_DELETE:</summary>
    Const mKEY_FILE_DELETE = "FILE_DELETE:"

    ''' <summary>CHK_COMP_APP:</summary>
    Const mKEY_CHK_COMP_APP = "CHK_COMP_APP:"

    ''' <summary>ENCRYPT:</summary>
    Const mKEY_ENCRYPT = "ENCRYPT:"

    ''' <summary>#START_FILE:</summary>
    Const mKEY_MSG_START_FILE = "#START_FILE:"

    ''' <summary>#END:</summary>
    Const mKEY_MSG_END = "#END:"

    ''' <summary>ログファイル書き込みエラーの時=True</summary>
    Private mbolLogFileWriteErr As Boolean = False

    ''' <summary>ログファイルのstreamwriter</summary>
    Private mSw As System.IO.StreamWriter = Nothing

    '''' <summary>エラーメールに追加するエラーメッセージ</summary>
    Private mstrErrMsg As String = ""

    ''' <summary>エラー件数</summary>
    Private mintErrCount As Integer = 0

#End Region

#Region "構造体"

    ''' <summary>
    ''' Settings for one run. SetDefaultSetting fills them first, then GetIniSetting overrides them
    ''' from the ini file. The structure is passed ByVal to most routines, so only GetIniSetting
    ''' (ByRef) and Main's own assignments change Main's copy. strFolderA and strFolderB come from
    ''' the command line and are used only in the mail body.
    ''' </summary>
    Private Structure minfSetting
        Dim strLogFileOrg As String         ' ログファイル名(aaa.txt)
        Dim strLogFileSaveNm As String      ' 保存するログファイル名
        ''' <summary>
        ''' 0 keeps the log name as given; any other value makes Main append "_yyyyMMdd", giving one
        ''' log file per day.
        ''' </summary>
        Dim intLogFormatNum As String       ' ログファイルのログ形式番号
        Dim strSMTPServer As String         ' メールのSMTP.サーバー名
        Dim strSMTPUser As String           ' USER
        Dim strSMTPPw As String             ' PW
        Dim strSMTPPort As String           ' PORT
        Dim bolSMTPSSL As Boolean           ' SSL=True
        Dim strMailFrom As String           ' 送信元
        Dim strMailTo As String             ' 送信先
        ''' <summary>
        ''' Retention used by DelFileLogFolder. GetIniSetting turns an ini value of 0 or less into
        ''' 90.
        ''' </summary>
        Dim intLogDays As Integer           ' ログの保存日
        Dim bolFileDelete As Boolean        ' 作業用のファイルを削除する場合=True
        ''' <summary>
        ''' True when the ini ENCRYPT line has any text. GetIniSetting then Base64-decodes the
        ''' stored password, and Main skips rewriting the ini file.
        ''' </summary>
        Dim bolEncpypt As Boolean
        ''' <summary>
        ''' True selects COMP /M, False selects FC /A /L. The same flag picks the success text that
        ''' ChkBatFileLog looks for, so the two must stay in step.
        ''' </summary>
        Dim bolCheckComp As Boolean

        Dim strFolderA As String
        Dim strFolderB As String
    End Structure

    ''' <summary>
    ''' One entry per file found under folder A. GetFileList fills the A side and sets the found
    ''' flag to True; ChkFileTo then fills the B side and clears the flag when the copy is missing.
    ''' </summary>
    Private Structure minfFiles
        Dim strFolderA As String
        Dim strFolderB As String
        Dim strFileFullA As String
        Dim strFileFullB As String
        ''' <summary>
        ''' When False, CreateCompBatFile writes only a console notice for the pair. The missing
        ''' file was already counted as an error by ChkFileTo.
        ''' </summary>
        Dim bolChkFindFileSaki As Boolean
        ''' <summary>
        ''' Size in bytes as reported by pGetFileInfo. GetFileList divides it by 1024 twice to log
        ''' it in MB.
        ''' </summary>
        Dim sgnFileSize As Single
    End Structure

#End Region

#Region "Main()"

    ''' <summary>
    ''' フォルダ内のファイルを比較する
    ''' </summary>
    ''' <remarks></remarks>
    Sub Main()
        ' .NET Core and later ship without the legacy code pages, so every
        ' GetEncoding("Shift-JIS") call in this module would throw unless this provider is
        ' registered first.
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)

        Dim astr() As String = Nothing

        ' Only the executable's file name is kept, for the usage text printed on argument errors.
        Dim strAppExeName As String = System.IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        Dim strHowToUse As String = ""

        Dim strError As String = ""
        Dim strMessage As String = ""

        Dim infS As minfSetting

        Dim strArgFolderA As String = ""
        Dim strArgFolderB As String = ""
        Dim strTempFile As String = ""
        Dim strTempFileLogFile As String = ""
        Dim strLogFile As String = ""
        ' GetPathLog also creates the Log folder beside the executable if it is missing.
        Dim strPathLog As String = GetPathLog()
        Dim bolFirst As Boolean = False
        Dim bolFileOK As Boolean = False
        Dim bolChkFolderNotExist As Boolean = False

        Dim inf() As minfFiles = Nothing


        '#################################################### 初期設定 ########################################

        '使い方.
        strHowToUse = strAppExeName & " <半角スペース> FOLDER_A <半角スペース> FOLDER_B"

        ' Error text shared with AddMessageErr and SendMail; it starts empty for each run.
        mstrErrMsg = ""

        '######################################################################################################
        '## コマンド引数を確認する
        '######################################################################################################
        astr = System.Environment.GetCommandLineArgs()

        '########################################
        '# 引数が正しくない
        If astr.Length = 1 Then
            ' GetCommandLineArgs puts the executable path at index 0, so a length of 1 means no
            ' arguments were given and exactly 3 means two folders were given.
            strError = "引数がありません."
        ElseIf astr.Length <> 3 Then
            ' Any other count lists the given arguments. Because strError is still empty here, the
            ' resulting text starts with a line break.
            strMessage = "引数が正しくない.設定された引数="
            For ix As Integer = 1 To astr.Length - 1
                strMessage = strMessage & " " & astr(ix)
            Next ix
            strError = strError & vbCrLf & strMessage

        Else
            '########################################
            'ログファイルの初期化
            '# ログを初期化する
            PutLog("Start", 0)

            ' The settings must be loaded before the log name can be built. mSw is still Nothing
            ' at this point, so the "Start" line above reaches only the console, and PutLog's
            ' Catch absorbs the failed file write. When no ini file exists, GetIniSetting writes
            ' one with default values.
            pRetVal = GetIniSetting(infS)

            Try
                'ログファイル名を作成(LOG_FILE:のよみ込みが行われている前提)

                ''保存するログファイル名を設定する
                infS.strLogFileSaveNm = infS.strLogFileOrg

                '日付別で、保存するときは、ログファイル名に日付を追加する。
                If infS.intLogFormatNum = 0 Then
                    ' そのまま
                Else
                    '# 日付別.aaa_yyyyMMdd.txt 形式に変更する
                    infS.strLogFileSaveNm &= "_" & Now.ToString(mFORMAT_YMD_NUM)
                End If
                ' The ".txt" extension is always appended. For example, LOG_FILE "logCompFolder"
                ' with format 1, run on 2017-12-09, gives "logCompFolder_20171209.txt"; with
                ' format 0 it gives "logCompFolder.txt".
                infS.strLogFileSaveNm &= ".txt"

                'ログファイルのパスを設定する.
                strLogFile = basFile.pAdd_PathFileNet(strPathLog, infS.strLogFileSaveNm)

                '##########################
                '# すでに存在するときは、
                '# 先頭に改行は付加しない
                pRetVal = basFile.pChk_File(strLogFile)
                ' If the file does not exist (failed), this run creates it and no blank separator
                ' line is needed. An existing log gets a blank line before the new run's header.
                If pRetVal = basComm.eRetCode.failed Then
                    bolFirst = True
                Else
                    bolFirst = False
                End If

                'ログファイルのハンドル設定
                mSw = New StreamWriter(strLogFile, True, System.Text.Encoding.GetEncoding("Shift-JIS"))

                If bolFirst Then
                Else
                    mSw.WriteLine("")
                End If
                mSw.WriteLine("-------------------------------------------------------------------------")
                mSw.WriteLine("# Start    : " & Now().ToString(mFORMAT_YMDHMS))
                mSw.WriteLine("# App Ver  : " & basComm.pGetAppVersion(True))
                mSw.WriteLine("")
                ' The header is flushed now, so it is on disk even if a later step fails.
                mSw.Flush()

                bolFileOK = True
                ' False lets PutLog mirror every message into the file.
                mbolLogFileWriteErr = False

            Catch ex As Exception
                Console.WriteLine(" ログファイルの初期化に失敗しました." & ex.Message)
                Console.WriteLine(" ログは保存できません.")
                ' True makes PutLog write to the console only for the rest of the run, instead of
                ' trying a writer that never opened.
                mbolLogFileWriteErr = True
            End Try

            '###################################################################
            '# 処理開始
            '###################################################################

            strArgFolderA = astr(1)
            ' Indexes 1 and 2 exist here, because this branch runs only when the argument count is
            ' exactly 3.
            strArgFolderB = astr(2)

            'あらかじめログに出力
            PutLog("確認元 : [ " & strArgFolderA & " ]", 2)
            PutLog("確認先 : [ " & strArgFolderB & " ]", 2)

            ' These are kept only so that SendMail can name the folder pair in the mail body.
            infS.strFolderA = strArgFolderA
            infS.strFolderB = strArgFolderB

            'chk
            '#############################
            '# フォルダの存在チェック
            pRetVal = basFile.pChk_Folder(strArgFolderA)
            ' pChk_Folder returns ok when the folder exists.
            If pRetVal = basComm.eRetCode.ok Then
                'true
            Else
                PutLog("確認元フォルダが存在しない : " & strArgFolderA, 2)
                ' bolChkFolderNotExist is True when either folder is missing. Both folders are
                ' checked first so both can be logged.
                bolChkFolderNotExist = True
            End If

            pRetVal = basFile.pChk_Folder(strArgFolderB)
            If pRetVal = basComm.eRetCode.ok Then
                'true
            Else
                PutLog("確認先フォルダが存在しない : " & strArgFolderB, 2)
                bolChkFolderNotExist = True
            End If
            ' If either folder is missing, listing and comparison are skipped. Log pruning and the
            ' ini rewrite below still run.
            If bolChkFolderNotExist Then
                'False
            Else

                'chk
                '#############################
                '# 対象ファイル一覧を取得
                '#  inf.Count = 0 ならば、
                pRetVal = GetFileList(strArgFolderA, inf)
                ' A failed listing skips comparison and mail, but the batch-file cleanup below
                ' this block is skipped too.
                If pRetVal = basComm.eRetCode.failed Then
                    'false
                Else


                    '############################
                    '#
                    '# strArgFolderA のファイルが、strArgFolderB にあるか確認する
                    pRetVal = ChkFileTo(strArgFolderB, inf)

                    '#########################################
                    '# Comp 処理するためのバッチファイルを作成する
                    pRetVal = CreateCompBatFile(infS, inf, strTempFile, strTempFileLogFile)
                    ' If the batch file cannot be built, nothing is compared and no mail is sent,
                    ' even when ChkFileTo has already recorded missing files.
                    If pRetVal = basComm.eRetCode.failed Then
                        'ファイルが無い.バッチファイル作成ができない.
                    Else

                        '#########################################
                        '# COMP 
                        If infS.bolCheckComp = False Then
                            PutLog(" FC による比較を開始しました.", 2)
                        Else
                            PutLog(" COMP による比較を開始しました.", 2)
                        End If
                        ' The batch writes its results to strTempFileLogFile, which ChkBatFileLog
                        ' opens next.
                        pExecuteFileBatHidden(strTempFile, False)

                        ' Pauses 500 ms before the batch log is opened.
                        pSleepDoEvents(500)

                        ' mintErrCount now counts both missing copies (from ChkFileTo) and
                        ' mismatches (from ChkBatFileLog). Any nonzero count sends one mail that
                        ' lists them all.
                        pRetVal = ChkBatFileLog(infS, strTempFileLogFile)
                        If mintErrCount = 0 Then
                            'エラーはなし.メール通知しない.
                        Else
                            '#########################################
                            '# メール通知する.
                            SendMail(infS)
                        End If

                    End If

                    '########################################
                    '# 作業用ファイルを削除する.
                    If infS.bolFileDelete Then
                        ' Only the batch file is deleted here; the timestamped batch log stays in
                        ' the temp folder.
                        pFileDelete(strTempFile, "")
                    End If

                End If

            End If

            '###################################################################################
            'フォルダの古いファイルを削除する
            DelFileLogFolder(infS)

            '###################################################################################
            '# 設定を保存する
            '# パスワード変更ありの時は、本処理を行わない.
            '# Encrypt行が未設定の時は、本処理を行わない.
            If infS.bolEncpypt Then
                'False
            Else
                ' Rewriting the ini file turns a plain password into Base64 and adds an ENCRYPT
                ' line. The next run then decodes it and, because bolEncpypt is True, no longer
                ' rewrites the file.
                SaveIniSetting(infS, False)
            End If

            ' This closing marker is written before the writer is closed below.
            PutLog("End", 0)

        End If
        ' strError is set only by the argument checks, so the usage text appears only for a wrong
        ' argument count.
        If strError.Length > 0 Then
            Console.WriteLine(strError)
            Console.WriteLine(strHowToUse)
        End If
        '#################################################################################
        'ログファイルのImageを閉じる
        If bolFileOK Then
            Try
                ' This is reached only when the writer was opened, so mSw is not Nothing here.
                mSw.Close()
                mSw.Dispose()
            Catch ex As Exception
                Console.WriteLine("Main().エラーがありました.")
                Console.WriteLine(" " & ex.Message)
                Console.WriteLine(" のエラーがありました.")
            End Try
        End If

    End Sub

#End Region

#Region "MainでSUBROUTIN"

    ''' <summary>
    ''' infF is passed ByVal, but arrays are reference types and the elements are changed in place
    ''' through infF(ix). The B paths and flags set here are therefore visible in Main's array and
    ''' used by CreateCompBatFile.
    ''' </summary>
    Private Function ChkFileTo(ByVal strFolderB As String, _
                               ByVal infF() As minfFiles) As basComm.eRetCode

        ' The result is ok unless an exception stops the loop; missing files do not make it fail.
        ChkFileTo = basComm.eRetCode.ok
        Dim ix As Integer = 0
        Dim strMessage As String = ""
        Dim strPath As String = ""

        Try
            For ix = 0 To infF.Length - 1
                ' The target path is folder B followed by the path below folder A. For example,
                ' folder A "C:\src" and file "C:\src\sub\a.txt" with folder B "D:\dst" give
                ' "D:\dst\sub\a.txt". This relies on the listed paths starting with folder A exactly
                ' as it was given on the command line.
                strPath = strFolderB & infF(ix).strFileFullA.Substring(infF(ix).strFolderA.Length)
                ' Entries whose copy exists keep the True flag that GetFileList set.
                pRetVal = basFile.pChk_File(strPath)
                If pRetVal = basComm.eRetCode.failed Then
                    infF(ix).bolChkFindFileSaki = False
                    strMessage = "確認先にファイルが存在しません.[ " & strPath & " ]"
                    AddMessageErr(strMessage)
                Else
                End If

                ' strFileFullB is set even for missing copies, so the batch file can name them in
                ' its REM and ECHO lines.
                infF(ix).strFolderB = strFolderB
                infF(ix).strFileFullB = strPath
            Next ix

        Catch ex As Exception
            Console.WriteLine("ChkFileTo.エラーがありました.")
            Console.WriteLine(" " & ex.Message)
            Console.WriteLine(" のエラーがありました.")
            ' Entries after the failing one keep empty B fields.
            ChkFileTo = basComm.eRetCode.failed
        End Try
    End Function

    ''' <summary>
    ''' Reads the batch output as a small state machine. intReadLine is -1 outside a block. A
    ''' "#START_FILE:" line opens a block and records the pair's name; each later non-blank line
    ''' increments the counter; the 2nd line is tested for the success text; "#END:" closes the
    ''' block. Always returns ok, and read errors are only logged.
    ''' </summary>
    Private Function ChkBatFileLog(ByVal infS As minfSetting, ByVal strFileBatLog As String) As basComm.eRetCode
        ChkBatFileLog = basComm.eRetCode.ok

        Dim strMessage As String = ""
        Dim intReadLine As Integer = -1
        Dim strFileName As String = ""
        ' FC reports no differences with text containing "相違点は検出", and COMP /M with text
        ' containing "違いはありません"; the chosen string must match the tool that CreateCompBatFile
        ' used.
        Dim strMatchText As String = "相違点は検出"

        If infS.bolCheckComp = False Then
            strMatchText = "相違点は検出"
        Else
            strMatchText = "違いはありません"
        End If

        Try
            Dim rStreamReader As New StreamReader(strFileBatLog, System.Text.Encoding.GetEncoding("Shift-JIS"))

            Do
                strMessage = rStreamReader.ReadLine()

                ' In VB, Nothing = "" is True, so the end-of-file Nothing also lands here without
                ' being used; the Loop Until test then stops the loop. Blank lines are never
                ' counted as block lines.
                If strMessage = "" Then
                Else
                    If strMessage.IndexOf(mKEY_MSG_START_FILE) > -1 Then
                        intReadLine = 0
                        ' strFileName is what remains after removing the marker, for example
                        ' "C:\src\a.txt ⇒ \a.txt", and it prefixes the result line.
                        strFileName = strMessage.Replace(mKEY_MSG_START_FILE, "")
                    Else
                        If strMessage.IndexOf(mKEY_MSG_END) > -1 Then
                            intReadLine = -1
                        Else
                            If intReadLine = -1 Then
                                '継続読み込み
                            Else
                                intReadLine = intReadLine + 1
                                Select Case intReadLine
                                    Case 1
                                    Case 2
                                        ' Example: the block "#START_FILE:C:\src\a.txt ⇒ \a.txt",
                                        ' then a first tool line, then a line containing the
                                        ' success text, gives "C:\src\a.txt ⇒ \a.txt : 一致". Any
                                        ' other 2nd line is recorded as an error with that line's
                                        ' text.
                                        If strMessage.IndexOf(strMatchText) > -1 Then
                                            strMessage = strFileName & " : 一致"
                                            PutLog(strMessage, 2)
                                        Else
                                            strMessage = strFileName & " : " & strMessage
                                            AddMessageErr(strMessage)
                                        End If
                                        ' Resetting to -1 ignores the rest of the tool's output
                                        ' until the next start marker.
                                        intReadLine = -1
                                    Case Else
                                End Select

                            End If
                        End If
                    End If

                End If

            Loop Until (strMessage Is Nothing)

            rStreamReader.Close()

        Catch ex As Exception
            ' A read failure is only logged. The result stays ok, and whatever errors were counted
            ' before the failure still decide whether mail is sent.
            PutLog("ChkFileTo.エラーがありました." & ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' バッチファイルに書き込む文字列をエスケープする
    ''' </summary>
    ''' <param name="strValue"></param>
    ''' <param name="bolEcho">ECHO 行(引用符なし)の場合=True</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function EscapeBatText(ByVal strValue As String, ByVal bolEcho As Boolean) As String
        ' Nothing becomes "", so the callers can concatenate the result without checks.
        If strValue Is Nothing Then Return ""
        ' cmd expands %name% in batch files even inside quotes, so every % is doubled. For
        ' example, "50%off" becomes "50%%off".
        EscapeBatText = strValue.Replace("%", "%%")
        If bolEcho Then
            ' Unquoted ECHO text also needs cmd's special characters prefixed with ^. The caret is
            ' doubled first, so the carets added afterwards are not doubled again. For example,
            ' "a&b" becomes "a^&b".
            EscapeBatText = EscapeBatText.Replace("^", "^^").Replace("&", "^&").Replace("<", "^<").Replace(">", "^>").Replace("|", "^|")
        End If
    End Function

    ''' <summary>
    ''' Comp処理するためのバッチファイルを作成する
    ''' </summary>
    ''' <param name="infS"></param>
    ''' <param name="inf"></param>
    ''' <param name="rBatFile"></param>
    ''' <param name="rLogFile">ログファイル(完全パス)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateCompBatFile(ByVal infS As minfSetting, _
                                       ByVal inf() As minfFiles, _
                                       ByRef rBatFile As String, _
                                       ByRef rLogFile As String) As basComm.eRetCode

        ' The result stays failed unless the whole batch file is written.
        CreateCompBatFile = basComm.eRetCode.failed


        Dim strPath As String = pGetPath2Temp()
        Dim strCommand As String = ""
        Dim strPgm As String = ""
        Dim strOption As String = ""
        Dim strLogOut As String = ""

        ' The trailing and leading spaces let the program, the quoted paths and the options be
        ' joined directly below.
        If infS.bolCheckComp = False Then
            strPgm = "FC "
            strOption = " /A /L"
        Else
            strPgm = "COMP "
            strOption = " /M"
        End If

        '処理で作成するファイル名はメソッドの処理で決定するので
        '予め存在するならば、削除する
        rBatFile = pAdd_PathFileNet(strPath, "weldeRix.bat")
        ' A leftover batch file from an earlier run is removed first; if it still exists
        ' afterwards, the method fails rather than overwriting it.
        pFileDelete(rBatFile, "")

        pRetVal = pChk_File(rBatFile)
        If pRetVal = basComm.eRetCode.ok Then
            Console.WriteLine("CreateCompBatFile.エラーがありました.")
            Console.WriteLine(" 作業用のバッチファイルを削除できませんでした.")
            CreateCompBatFile = basComm.eRetCode.failed

        Else

            ' A per-run name such as "logCompFileBat20171209153000.txt" in the temp folder. Main
            ' passes it to ChkBatFileLog.
            rLogFile = "logCompFileBat" & Now.ToString("yyyyMMddHHmmss") & ".txt"
            rLogFile = pAdd_PathFileNet(strPath, rLogFile)
            ' The path is quoted, so only % needs escaping (bolEcho False).
            strLogOut = """" & EscapeBatText(rLogFile, False) & """"

            Try
                ' The batch file is written in Shift-JIS, the encoding used for every file in this
                ' module.
                Dim rSw As New StreamWriter(rBatFile, False, System.Text.Encoding.GetEncoding("Shift-JIS"))

                rSw.WriteLine("ECHO OFF")
                rSw.WriteLine("CLS")
                rSw.WriteLine("")
                rSw.WriteLine("ECHO 処理開始 %DATE% %TIME%")
                rSw.WriteLine("ECHO.")

                ' This single ">" creates or empties the log; every later line appends with ">>".
                rSw.WriteLine("ECHO 処理開始 %DATE% %TIME%  > " & strLogOut)
                rSw.WriteLine("ECHO. >> " & strLogOut)
                rSw.WriteLine("")

                For ix As Integer = 0 To inf.Length - 1

                    '先にファイルの存在チェックの結果をエラーメッセージに追加しておく
                    rSw.WriteLine("REM " & EscapeBatText(inf(ix).strFileFullA, False))
                    rSw.WriteLine("REM ↓")
                    rSw.WriteLine("REM " & EscapeBatText(inf(ix).strFileFullB, False))

                    ' A missing copy gets a console line only, so the log has no block for it and
                    ' ChkBatFileLog does not count it twice.
                    If inf(ix).bolChkFindFileSaki = False Then
                        rSw.WriteLine("ECHO " & EscapeBatText(inf(ix).strFileFullB, True) & " が存在しないので処理しない.")
                    Else

                        rSw.WriteLine("ECHO " & EscapeBatText(inf(ix).strFileFullB, True))
                        ' The start marker goes into the log with A's full path and B's path below
                        ' folder B, for example "C:\src\sub\a.txt ⇒ \sub\a.txt". The whole text is
                        ' escaped for unquoted ECHO.
                        rSw.WriteLine("ECHO " & mKEY_MSG_START_FILE & EscapeBatText(inf(ix).strFileFullA & " ⇒ " & _
                                      inf(ix).strFileFullB.Substring(inf(ix).strFolderB.Length), True) & " >> " & strLogOut)


                        ' Builds, for example, FC "C:\src\a.txt" "D:\dst\a.txt" /A /L >>
                        ' "…\logCompFileBat….txt", with each path quoted so spaces are kept.
                        strCommand = strPgm

                        strCommand = strCommand & """" & EscapeBatText(inf(ix).strFileFullA, False) & """"
                        strCommand = strCommand & " """ & EscapeBatText(inf(ix).strFileFullB, False) & """"
                        strCommand = strCommand & strOption
                        strCommand = strCommand & " >> " & strLogOut

                        rSw.WriteLine(strCommand)
                        ' The end marker lets ChkBatFileLog ignore the rest of this pair's output.
                        rSw.WriteLine("ECHO " & mKEY_MSG_END & " >> " & strLogOut)
                        rSw.WriteLine("ECHO. >> " & strLogOut)
                        rSw.WriteLine("")

                    End If
                Next ix

                rSw.WriteLine("ECHO 処理終了 %DATE% %TIME%")
                rSw.WriteLine("ECHO 処理終了 %DATE% %TIME% >> " & strLogOut)
                rSw.WriteLine("")
                ' "exit 0" ends the cmd session that runs the batch.
                rSw.WriteLine("exit 0")
                rSw.Close()

                CreateCompBatFile = basComm.eRetCode.ok

            Catch ex As Exception
                Console.WriteLine("CreateCompBatFile.エラーがありました.")
                Console.WriteLine(" " & ex.Message)
                Console.WriteLine(" のエラーがありました.")
                CreateCompBatFile = basComm.eRetCode.failed
            End Try
        End If

    End Function

    ''' <summary>
    ''' Settingフォルダを取得する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetPathSetting() As String

        ' Returns the "Setting" folder beside the executable and creates it on each call if it is
        ' missing.
        Dim strPath2App As String = pGetPath2Exe()
        GetPathSetting = basFile.pAdd_PathFileNet(strPath2App, "Setting")
        pCreateFolder(GetPathSetting)

    End Function

    ''' <summary>
    ''' Same pattern as GetPathSetting, for the "Log" folder that holds the run logs and is pruned
    ''' by DelFileLogFolder.
    ''' </summary>
    Private Function GetPathLog() As String

        Dim strPath2App As String = pGetPath2Exe()
        GetPathLog = basFile.pAdd_PathFileNet(strPath2App, "Log")

        pCreateFolder(GetPathLog)

    End Function

    ''' <summary>
    ''' 設定をよみ込む.
    ''' </summary>
    ''' <param name="rinfS"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetIniSetting(ByRef rinfS As minfSetting) As basComm.eRetCode

        ' Defaults are applied first, so any key that is absent from the ini file keeps its
        ' default value.
        GetIniSetting = basComm.eRetCode.failed

        Dim strPathIni As String = pAdd_PathFileNet(GetPathSetting(), mFILE_INI)
        Dim intCols As Integer = 0

        Dim strLine As String = ""
        Dim strKey As String
        Dim strLine_Value As String = ""
        Dim dblNumber As Double = 0

        ''# --- 初期値設定
        SetDefaultSetting(rinfS)

        ' False = ない.
        pRetVal = pChk_File(strPathIni)
        ' With no ini file, a default one is written, and the defaults count as a successful load.
        If pRetVal = basComm.eRetCode.failed Then
            '##############################
            'ファイルがない.初期値を設定する
            '########################
            '# デフォルト値を設定する
            '# ini ファイル作成
            SaveIniSetting(rinfS, True)

            GetIniSetting = basComm.eRetCode.ok

        Else

            '########################
            '# ini ファイルから構造体へ設定

            Try

                Dim sR As New StreamReader(strPathIni, System.Text.Encoding.GetEncoding("Shift-JIS"))

                Do
                    strLine = sR.ReadLine()
                    ' As in ChkBatFileLog, this test also catches the end-of-file Nothing, and
                    ' Loop Until then ends the loop.
                    If strLine = "" Then '何もしない.
                    Else
                        ' InStr is 1-based, and the key keeps the colon to match the mKEY_
                        ' constants. For example, "SMTP_PORT:587" gives intCols 10, key
                        ' "SMTP_PORT:" and value "587". Later colons stay in the value, and
                        ' comment lines such as "# App Name : x" yield keys that match no case.
                        intCols = InStr(strLine, mKEY_KUGI)

                        If intCols > 0 Then '":" あり
                            strKey = Mid(strLine, 1, intCols)
                            strLine_Value = Mid(strLine, intCols + 1)

                            ' Each value is converted once here; only the numeric and flag keys
                            ' use dblNumber.
                            dblNumber = pIn2Number(strLine_Value)

                            Select Case strKey
                                Case mKEY_LOG_FILE
                                    If strLine_Value.Length = 0 Then
                                        ' An empty LOG_FILE value falls back to the default base
                                        ' name.
                                        rinfS.strLogFileOrg = "logCompFolder"
                                    Else
                                        rinfS.strLogFileOrg = strLine_Value
                                    End If


                                Case mKEY_LOG_FILE_FORMAT
                                    rinfS.intLogFormatNum = dblNumber

                                Case mKEY_SMTP_SERVER
                                    rinfS.strSMTPServer = strLine_Value

                                Case mKEY_SMTP_USER_ID
                                    rinfS.strSMTPUser = strLine_Value

                                Case mKEY_SMTP_PW
                                    rinfS.strSMTPPw = strLine_Value

                                Case mKEY_SMTP_PORT
                                    rinfS.strSMTPPort = strLine_Value

                                Case mKEY_SMTP_SSL
                                    ' Only exactly 1 turns SSL on; any other value, or text, turns
                                    ' it off.
                                    If dblNumber = 1 Then
                                        rinfS.bolSMTPSSL = True
                                    Else
                                        rinfS.bolSMTPSSL = False
                                    End If

                                Case mKEY_MAIL_FROM
                                    rinfS.strMailFrom = strLine_Value

                                Case mKEY_MAIL_TO
                                    rinfS.strMailTo = strLine_Value

                                Case mKEY_CHK_COMP_APP
                                    If dblNumber = 1 Then
                                        rinfS.bolCheckComp = True
                                    Else
                                        rinfS.bolCheckComp = False
                                    End If

                                Case mKEY_FILE_DELETE
                                    If dblNumber = 1 Then
                                        rinfS.bolFileDelete = True
                                    Else
                                        rinfS.bolFileDelete = False
                                    End If
                                Case mKEY_LOG_RETAIN_DAY_NUM
                                    ' Zero or negative retention becomes 90 days.
                                    If dblNumber <= 0 Then
                                        dblNumber = 90
                                    End If
                                    rinfS.intLogDays = dblNumber

                                Case mKEY_ENCRYPT
                                    ' Any non-empty ENCRYPT value, such as "暗号化済み", marks the
                                    ' password as Base64.
                                    If strLine_Value.Length = 0 Then
                                        rinfS.bolEncpypt = False
                                    Else
                                        rinfS.bolEncpypt = True
                                    End If
                                Case Else
                                    '失敗ケース
                            End Select
                        End If
                    End If

                Loop Until (strLine Is Nothing)

                '#########################
                '# よみ込み終わり
                If rinfS.bolEncpypt Then
                    'パスワード暗号化済みならば...
                    If rinfS.strSMTPPw.Length = 0 Then
                        'False
                    Else
                        ' Decoding waits until the whole file has been read, because
                        ' SaveIniSetting writes the ENCRYPT line after SMTP_PASSWORD.
                        rinfS.strSMTPPw = basComm.pBase64Decord(rinfS.strSMTPPw, "UTF-8")
                    End If
                End If

                sR.Close()

                ' On an exception the result stays failed, but rinfS keeps the defaults plus the
                ' keys read before the error.
                GetIniSetting = basComm.eRetCode.ok

            Catch ex As Exception
                Console.WriteLine("GetIniSetting.エラーがありました.")
                Console.WriteLine(" " & ex.Message)
                Console.WriteLine(" のエラーがありました.")

            End Try

        End If

    End Function

    ''' <summary>
    ''' Disp.Ini ファイル を作成する
    ''' </summary>
    ''' <param name="infS">collection</param>
    ''' <remarks></remarks>
    Private Function SaveIniSetting(ByVal infS As minfSetting, _
                                    ByVal bolDefault As Boolean) As basComm.eRetCode

        ' infS is a ByVal copy, so resetting it to defaults here does not change the caller's
        ' settings.
        SaveIniSetting = basComm.eRetCode.failed


        Dim strPathIni As String = pAdd_PathFileNet(GetPathSetting(), mFILE_INI)

        ''# --- 初期値設定
        If bolDefault Then
            SetDefaultSetting(infS)
        Else
            'False
        End If
        ' Zero retention is saved as 90 days.
        If infS.intLogDays = 0 Then infS.intLogDays = 90

        Try

            'ini ファイルは存在するならば、削除する
            pRetVal = pChk_File(strPathIni)
            If pRetVal = basComm.eRetCode.failed Then
                'False
            Else
                ' The file is deleted and rewritten in full, so comment lines added by hand are
                ' lost.
                pFileDelete(strPathIni, "")
            End If

            '書き込みストリームを開く
            Dim sW As StreamWriter
            sW = New StreamWriter(strPathIni, False, System.Text.Encoding.GetEncoding("Shift-JIS"))

            '#######
            '# コメント書き込み
            sW.WriteLine("####+####+####+####+####+####+####+####+")
            sW.WriteLine("# App Name : " & pGetAppExeName())
            sW.WriteLine("# Version  : " & pGetAppVersion(True))
            sW.WriteLine("#")

            sW.WriteLine("# Date     : " & Now.ToString(mFORMAT_YMDHMS))
            sW.WriteLine("####+####+####+####+####+####+####+####+")

            '#######
            '# コメント書き込み
            sW.WriteLine("")
            sW.WriteLine("")

            sW.WriteLine("#　ログファイル名(未設定のときは、アプリがあるフォルダに.logCompFolder.txtで作成されます.")
            sW.WriteLine("#　拡張子は、txtに固定です。(拡張子指定があるときは削除されます)")
            sW.WriteLine(mKEY_LOG_FILE & pIn2String(infS.strLogFileOrg, False, "", False))
            sW.WriteLine("")
            sW.WriteLine("# ログファイルの出力パターン")
            sW.WriteLine("# 0(未設定):履歴なし、1:日付毎")
            sW.WriteLine("# <ログファイル名>_yyyyMMdd.txt")
            sW.WriteLine(mKEY_LOG_FILE_FORMAT & pIn2Number(infS.intLogFormatNum).ToString())
            sW.WriteLine("")

            sW.WriteLine("# SMTP Serverの設定")
            sW.WriteLine(mKEY_SMTP_SERVER & pIn2String(infS.strSMTPServer, False, "", False))
            sW.WriteLine("# USER/PASSWORD")
            sW.WriteLine(mKEY_SMTP_USER_ID & pIn2String(infS.strSMTPUser, False, "", False))

            sW.WriteLine("# パスワードを変更したときは、ENCRYPT: の値をクリアしてください.")
            ' An empty password is written as a bare key with no ENCRYPT line, so the next read
            ' leaves bolEncpypt False.
            If pIn2String(infS.strSMTPPw, False, "", False).Length = 0 Then
                sW.WriteLine(mKEY_SMTP_PW)
            Else
                If infS.bolEncpypt Then
                    sW.WriteLine(mKEY_SMTP_PW & pIn2String(infS.strSMTPPw, False, "", False))
                Else
                    ' The plain password is stored in Base64, and the ENCRYPT line that follows
                    ' makes GetIniSetting decode it on the next run.
                    sW.WriteLine(mKEY_SMTP_PW & pBase64Encord(pIn2String(infS.strSMTPPw, False, "", False), "UTF-8"))
                End If
                sW.WriteLine("# パスワードが暗号化されています.")
                sW.WriteLine("ENCRYPT:暗号化済み")
            End If

            sW.WriteLine("# ポート設定")
            sW.WriteLine(mKEY_SMTP_PORT & pIn2String(infS.strSMTPPort, False, "", False))
            sW.WriteLine("")

            sW.WriteLine("# SSL 設定あり=1,設定なし=0")
            If infS.bolSMTPSSL Then
                ' Written as 1 or 0, matching GetIniSetting, which treats only 1 as True.
                sW.WriteLine("SMTP_SSL:1")
            Else
                sW.WriteLine("SMTP_SSL:0")
            End If

            sW.WriteLine("# 送信元メールアドレス")
            sW.WriteLine(mKEY_MAIL_FROM & pIn2String(infS.strMailFrom, False, "", False))
            sW.WriteLine("# 複数先に送付するときは、,(カンマ)区切りをしてください.")
            sW.WriteLine(mKEY_MAIL_TO & pIn2String(infS.strMailTo, False, "", False))
            sW.WriteLine("")
            sW.WriteLine("# 作業用ファイルを削除するか.(テスト時以外は 1 としてください)")
            sW.WriteLine("# 1:削除する,0以外:削除しない")
            If infS.bolFileDelete = False Then
                sW.WriteLine("FILE_DELETE:0")
            Else
                sW.WriteLine("FILE_DELETE:1")
            End If

            sW.WriteLine("")
            sW.WriteLine("# COMP.exeで、比較処理を実行するか?(comp /Mが利用できる、OSのみが対象(WindowsServer2012R2はダメでした)")
            sW.WriteLine("# 1:COMPで比較,0(1以外):FCで比較")
            If infS.bolCheckComp = False Then
                sW.WriteLine("CHK_COMP_APP:0")
            Else
                sW.WriteLine("CHK_COMP_APP:1")
            End If

            sW.WriteLine("")
            sW.WriteLine("# ログ保持期間(日).")
            ' intLogDays is saved as a plain integer for LOG_RETAIN_DAY_NUM.
            sW.WriteLine(mKEY_LOG_RETAIN_DAY_NUM & infS.intLogDays.ToString)
            sW.Close()
            sW.Dispose()

            Console.WriteLine(" 設定ファイルを作成しました.")

            SaveIniSetting = basComm.eRetCode.ok


        Catch ex As Exception
            Console.WriteLine("SaveIniSetting.エラーがありました.")
            Console.WriteLine(" " & ex.Message)
            Console.WriteLine(" のエラーがありました.")
        End Try


    End Function

    ''' <summary>
    ''' 対象ファイル一覧を取得し、構造体へ設定する
    ''' </summary>
    ''' <param name="strFolder">フォルダA</param>
    ''' <param name="rFiles">構造体へ設定する</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetFileList(ByVal strFolder As String, _
                                 ByRef rFiles() As minfFiles) As basComm.eRetCode

        ' The result stays failed unless the whole list is built.
        GetFileList = basComm.eRetCode.failed

        Dim ix As Integer = -1
        Dim strList() As String = Nothing

        Dim strMsg As String = ""
        Dim Pinf As pinfFile

        ' rFiles first holds one empty element, so the caller never gets Nothing; on failure it
        ' keeps this element, and Main skips the comparison.
        ReDim rFiles(0)

        Try

            ' Lists the full paths of the files under strFolder into strList.
            pRetVal = pGetPath2FileFullNameListNet(strFolder, strList, 0, True, "", False, True, Nothing, DateTime.MinValue)

            If pRetVal = basComm.eRetCode.failed Then
                'true だが、ファイルは０件
                strMsg = "ファイル一覧の取得に失敗しました."
            Else
                strMsg = strList.Length.ToString("#,0") & " ファイルが対象です."
                PutLog(strMsg, 2)
                PutLog("", 0)

                ' Resized to one entry per listed path.
                ReDim rFiles(strList.Length - 1)

                For ix = 0 To strList.Length - 1
                    'フォルダ
                    rFiles(ix).strFolderA = strFolder
                    rFiles(ix).strFolderB = ""
                    'ファイル
                    rFiles(ix).strFileFullA = strList(ix)
                    rFiles(ix).strFileFullB = ""

                    ' Every file starts as found; ChkFileTo clears this for missing copies.
                    rFiles(ix).bolChkFindFileSaki = True


                    Pinf = pGetFileInfo(strList(ix), False, False)

                    rFiles(ix).sgnFileSize = Pinf.Size

                    ' Example: entry 7 of 5,242,880 bytes logs "File : 007 : <path> Size : 5 MB";
                    ' "#,0" rounds to whole megabytes.
                    strMsg = "File : " & (ix + 1).ToString("000") & " : " & strList(ix) & _
                                " Size : " & (Pinf.Size / 1024 / 1024).ToString("#,0") & " MB"

                    PutLog(strMsg, 4)


                Next ix

                GetFileList = basComm.eRetCode.ok

            End If
            PutLog("", 0)

        Catch ex As Exception
            strMsg = "GetFileList.メール送信に失敗しました."
            strMsg = strMsg & vbCrLf & " " & ex.Message

            ' Any exception is logged, and the result stays failed.
            PutLog(strMsg, 2)
        End Try


    End Function

    ''' <summary>
    ''' メール通知する.
    ''' </summary>
    ''' <param name="infS"></param>
    Private Sub SendMail(ByVal infS As minfSetting)

        ' Checks the settings one at a time and reports only the first missing one. Only when all
        ' are present does it send one mail with the error count and the collected error text.
        Dim bolError As Boolean = False
        Dim strMessage As String = ""

        '###################################################################################################
        '## メール設定
        '###################################################################################################

        Dim mSmtp As New System.Net.Mail.SmtpClient()
        Dim strName As String = System.Environment.MachineName
        ' The port text is converted to a number; an empty port therefore fails the check below
        ' with the port message.
        Dim lngPort As Long = pIn2Number(infS.strSMTPPort)
        Dim intTimeout As Integer = 120000

        Dim strSubject As String = ""
        Dim strBody As String = ""


        '###################################################################################################
        '## 送信メッセージ作成
        '###################################################################################################
        'エラーあり
        strMessage = "エラーメール送信.準備中です."

        PutLog(strMessage, 2)

        '###########################
        '# エラーチェック.
        If infS.strSMTPServer.Length = 0 Then
            bolError = True
            strMessage = "SMTP.サーバーアドレスが未設定です."
        ElseIf infS.strSMTPUser.Length = 0 Then
            bolError = True
            strMessage = "SMTP.ユーザーが未設定です."

        ElseIf infS.strSMTPPw.Length = 0 Then
            bolError = True
            strMessage = "SMTP.パスワードが未設定です."

        ElseIf lngPort = 0 Then
            bolError = True
            strMessage = "SMTP.Portが未設定です."

        ElseIf infS.strMailFrom.Length = 0 Then
            bolError = True
            strMessage = "送信元メールアドレスが未設定です."

        ElseIf infS.strMailTo.Length = 0 Then
            bolError = True
            strMessage = "送信先メールアドレスが未設定です."

        Else
        End If


        'まだエラーならば、
        If bolError Then
            ' A settings problem is only logged, and no mail is attempted.
            PutLog(strMessage)

        Else


            strSubject = "※案内※.【CompFolder】.不一致がありました."
            strBody = "担当者様"
            strBody &= vbCrLf
            strBody &= vbCrLf & infS.strFolderA & " ⇒ " & infS.strFolderB & " のチェックで"
            strBody &= vbCrLf & "下記のエラーがありました. "
            strBody &= vbCrLf & "エラー件数 = " & mintErrCount.ToString & " 件"
            strBody &= vbCrLf
            ' mstrErrMsg holds one line per missing file or mismatch, in the order they were
            ' found.
            strBody &= vbCrLf & mstrErrMsg
            strBody &= vbCrLf
            If infS.bolCheckComp = False Then
                strBody &= vbCrLf & "※ FC.exeによる不一致チェックをしました."
            Else
                strBody &= vbCrLf & "※ COMP.exeによる不一致チェックをしました."
            End If
            strBody &= vbCrLf
            strBody &= vbCrLf & "--------------------------------------------------------"
            strBody &= vbCrLf & "送信コンピュータ:" & strName
            strBody &= vbCrLf & "送信日時        :" & Format(Now, mFORMAT_YMDHMS)
            strBody &= vbCrLf & "Application     :" & pGetAppExeName()
            strBody &= vbCrLf & "Version         :" & pGetAppVersion(True)
            strBody &= vbCrLf & "--------------------------------------------------------"

            Try

                '#####################################
                '# 認証用.  
                mSmtp.Host = infS.strSMTPServer
                mSmtp.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
                mSmtp.Credentials = New System.Net.NetworkCredential(infS.strSMTPUser, infS.strSMTPPw)

                ' The timeout is 120000 ms, which is two minutes.
                mSmtp.Timeout = intTimeout
                mSmtp.EnableSsl = infS.bolSMTPSSL

                '###########
                '# port設定
                If lngPort = 0 Then
                    '設定しない (デフォルトの場合)
                Else
                    mSmtp.Port = lngPort
                End If

                ' Passed as a plain string, MAIL_TO may hold several addresses separated by
                ' commas.
                mSmtp.Send(infS.strMailFrom, infS.strMailTo, strSubject, strBody)


                strMessage = "エラーメールを送信しました."
                PutLog(strMessage, 2)


            Catch ex As Exception
                strMessage = "SendMail.メール送信に失敗しました."
                strMessage = strMessage & vbCrLf & " " & ex.Message

                ' A send failure is logged, and the run continues normally.
                PutLog(strMessage, 2)
            End Try

            mSmtp = Nothing

        End If


    End Sub

    ''' <summary>
    ''' デフォルト値を設定する
    ''' </summary>
    ''' <param name="rinfS"></param>
    ''' <remarks></remarks>
    Private Sub SetDefaultSetting(ByRef rinfS As minfSetting)
        ' bolCheckComp and the two folder fields are not touched here. A fresh structure keeps
        ' False (FC) and Nothing for them.
        rinfS.strLogFileOrg = "logCompFolder"
        rinfS.intLogFormatNum = 1
        rinfS.strSMTPServer = ""
        rinfS.strSMTPUser = ""
        rinfS.strSMTPPw = ""
        rinfS.strSMTPPort = ""
        rinfS.bolSMTPSSL = False
        rinfS.strMailFrom = ""
        rinfS.strMailTo = ""
        rinfS.bolFileDelete = True
        rinfS.intLogDays = 90
        rinfS.bolEncpypt = False
    End Sub

    ''' <summary>
    ''' Writes one line to the console and, unless the log file failed to open, to the log file.
    ''' intHeaderSpace indents the text (at most 10 spaces) and bolPutDateTime adds a timestamp and
    ''' tab. For example, ("x", 2) gives "2017/12/09 10:00:00&lt;TAB&gt;  x".
    ''' </summary>
    Private Sub PutLog(ByVal strMessage As String, _
                       Optional ByVal intHeaderSpace As Integer = 0, _
                       Optional ByVal bolPutDateTime As Boolean = True)


        '########################################
        'ヘッダ追加
        If intHeaderSpace = 0 Then
        Else
            ' Indentation is capped at 10 spaces.
            If intHeaderSpace > 10 Then intHeaderSpace = 10
            strMessage = Space(intHeaderSpace) & strMessage
        End If

        '########################################
        '#日時を追加
        If bolPutDateTime Then
            strMessage = Now().ToString(mFORMAT_YMDHMS) & vbTab & strMessage
        Else
            'False
        End If

        ' The console is written first, so the message is shown even when the file write throws;
        ' the Catch then discards the error.
        Try
            ''######
            ''# 書き込み
            System.Console.WriteLine(strMessage)
            '# ファイル書き込み
            If mbolLogFileWriteErr Then
            Else
                mSw.WriteLine(strMessage)
                mSw.Flush()
            End If


        Catch ex As Exception
            '# ログファイルに書き込めない

        End Try

    End Sub

    ''' <summary>
    ''' エラー時
    ''' </summary>
    ''' <param name="strMsgAdd"></param>
    ''' <remarks></remarks>
    Private Sub AddMessageErr(ByVal strMsgAdd As String)
        ' Every call counts one error, and Main sends mail only when this count is nonzero.
        mintErrCount = mintErrCount + 1
        ' Messages are joined with CRLF, so the mail body shows one per line.
        If mstrErrMsg.Length = 0 Then
            mstrErrMsg = strMsgAdd
        Else
            mstrErrMsg = mstrErrMsg & vbCrLf & strMsgAdd
        End If
        ' Each error is also logged, indented by 2.
        PutLog(strMsgAdd, 2)
    End Sub

    ''' <summary>
    ''' ログフォルダの中で古いファイルを削除する
    ''' </summary>
    ''' <param name="infS"></param>
    ''' <remarks></remarks>
    Private Sub DelFileLogFolder(ByVal infS As minfSetting)
        ' Deletes log files whose date part is older than the retention period. For example, a run
        ' on 2017-12-09 with 90 days gives the cutoff 20170910, so "logCompFolder_20170909.txt" is
        ' deleted and "logCompFolder_20170910.txt" is kept.
        Dim strPath_Log As String = GetPathLog()
        Dim intLogDays As Integer = infS.intLogDays
        Dim lngYmdDel As Long = 0
        Dim lngYmd As Long = 0
        Dim strFiles() As String = Nothing
        Dim strFilesFileOnly As String = ""
        Dim ix As Integer = 0

        ''#############################################
        '保存日数が0という値はない、となっているので、
        '# 0:99日をセット
        If intLogDays = 0 Then
            ' Unlike the 90-day default elsewhere, 0 becomes 99 here, and the period is capped at
            ' 365 days.
            intLogDays = 99
        ElseIf intLogDays > 365 Then
            intLogDays = 365
        Else
            'OK
        End If

        '### n日前のYYYYMMDDは？
        lngYmdDel = pIn2Number(Format(DateAdd(DateInterval.Day, -intLogDays, Now()), mFORMAT_YMD_NUM))

        '# 削除対象の日付(8桁の数字)を調べる

        Try
            'dir指定で検索
            strFiles = Directory.GetFiles(strPath_Log)

            ' An empty Log folder needs no work.
            If strFiles.Length = 0 Then
                'なにもしない
            Else

                For ix = 0 To strFiles.Length - 1
                    'ファイル名だけ(フルパスからはずす)
                    strFilesFileOnly = pGetFilePathName2FileNameNet(strFiles(ix))
                    strFilesFileOnly = strFilesFileOnly.Replace(infS.strLogFileOrg, "")
                    strFilesFileOnly = strFilesFileOnly.Replace(".txt", "")
                    strFilesFileOnly = strFilesFileOnly.Replace("_", "")


                    'integer 化
                    lngYmd = pIn2Number(strFilesFileOnly)
                    ' A name whose remainder converts to 0 is never deleted.
                    If lngYmd = 0 Then
                        'なにもしない
                    Else
                        ' Only dates strictly before the cutoff are deleted. Any exception during
                        ' the scan stops the pruning silently.
                        If lngYmd < lngYmdDel Then
                            '削除する
                            pFileDelete(strFiles(ix), "")
                        End If
                    End If
                Next ix
            End If

        Catch ex As Exception
        End Try

    End Sub
#End Region

End Module
