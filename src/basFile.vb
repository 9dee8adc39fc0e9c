Option Explicit On

Module basFile

    ''' <summary>ファイル情報</summary>
    Public Structure pinfFile
        ''' <summary>サイズ(バイト)</summary>
        Dim Size As Long
    End Structure

    ''' <summary>
    ''' アプリのあるフォルダ
    ''' </summary>
    Public Function pGetAppPath() As String
        ' This is the folder the app was loaded from. Callers join names to it through
        ' pAdd_PathFileNet, so it does not matter whether it ends with a separator.
        pGetAppPath = AppContext.BaseDirectory
    End Function

    ''' <summary>
    ''' アプリのあるフォルダ(pGetAppPath と同じ)
    ''' </summary>
    Public Function pGetPath2Exe() As String
        pGetPath2Exe = pGetAppPath()
    End Function

    ''' <summary>
    ''' Tempフォルダ
    ''' </summary>
    Public Function pGetPath2Temp() As String
        ' On Unix, GetTempPath follows the TMPDIR variable, which is how the test runner points
        ' each run at its own temp folder.
        pGetPath2Temp = Path.GetTempPath()
    End Function

    ''' <summary>
    ''' フォルダとファイル名を結合する
    ''' </summary>
    Public Function pAdd_PathFileNet(ByVal strFolder As String, ByVal strFileName As String) As String
        ' If strFileName is rooted, Path.Combine drops the folder, so Combine("A", "/x") gives
        ' "/x".
        pAdd_PathFileNet = Path.Combine(strFolder, strFileName)
    End Function

    ''' <summary>
    ''' ファイルの存在チェック(ある=ok)
    ''' </summary>
    Public Function pChk_File(ByVal strPathFile As String) As basComm.eRetCode
        pChk_File = basComm.eRetCode.failed
        ' File.Exists never throws. It returns False for Nothing, for a folder path or for a path
        ' it cannot access, so each of those reads as failed.
        If File.Exists(strPathFile) Then pChk_File = basComm.eRetCode.ok
    End Function

    ''' <summary>
    ''' フォルダの存在チェック(ある=ok)
    ''' </summary>
    Public Function pChk_Folder(ByVal strPath As String) As basComm.eRetCode
        pChk_Folder = basComm.eRetCode.failed
        If Directory.Exists(strPath) Then pChk_Folder = basComm.eRetCode.ok
    End Function

    ''' <summary>
    ''' フォルダを作成する(あるときは何もしない)
    ''' </summary>
    Public Function pCreateFolder(ByVal strPath As String) As basComm.eRetCode
        pCreateFolder = basComm.eRetCode.failed
        Try
            ' CreateDirectory makes every missing parent and returns normally when the folder
            ' already exists, so ok means the folder is there, not that it was created now.
            Directory.CreateDirectory(strPath)
            pCreateFolder = basComm.eRetCode.ok
        Catch ex As Exception
            Console.WriteLine("pCreateFolder.エラーがありました.")
            Console.WriteLine(" " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' ファイルを削除する
    ''' </summary>
    ''' <param name="strPath">ファイル(完全パス)またはフォルダ</param>
    ''' <param name="strFileName">フォルダのときのファイル名(完全パスのときは "")</param>
    Public Function pFileDelete(ByVal strPath As String, ByVal strFileName As String) As basComm.eRetCode
        pFileDelete = basComm.eRetCode.failed
        Try
            ' A Nothing strFileName throws here and gives failed. A missing file still gives ok,
            ' because File.Delete does not throw when there is nothing to delete.
            If strFileName.Length > 0 Then strPath = pAdd_PathFileNet(strPath, strFileName)
            File.Delete(strPath)
            pFileDelete = basComm.eRetCode.ok
        Catch ex As Exception
            Console.WriteLine("pFileDelete.エラーがありました.")
            Console.WriteLine(" " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' ファイル情報を取得する
    ''' </summary>
    ''' <param name="bolErrMsg">エラーをコンソールに出力する=True</param>
    ''' <param name="bolErrThrow">エラーを呼び出し元に返す=True</param>
    Public Function pGetFileInfo(ByVal strPathFile As String, ByVal bolErrMsg As Boolean, _
                                 ByVal bolErrThrow As Boolean) As pinfFile
        pGetFileInfo.Size = 0
        Try
            ' FileInfo.Length throws FileNotFoundException for a missing file. Without bolErrThrow
            ' the Size stays 0, the same as for an empty file. Throw rethrows the original
            ' exception with its stack.
            pGetFileInfo.Size = New FileInfo(strPathFile).Length
        Catch ex As Exception
            If bolErrMsg Then Console.WriteLine("pGetFileInfo.エラーがありました." & ex.Message)
            If bolErrThrow Then Throw
        End Try
    End Function

    ''' <summary>
    ''' フルパスからファイル名だけを取り出す
    ''' </summary>
    Public Function pGetFilePathName2FileNameNet(ByVal strPathFile As String) As String
        ' Returns the part after the last separator, so "A/sub/x.txt" gives "x.txt" and a path
        ' ending in a separator gives "".
        pGetFilePathName2FileNameNet = Path.GetFileName(strPathFile)
    End Function

    ''' <summary>
    ''' フォルダのファイル一覧(完全パス)を取得する
    ''' </summary>
    ''' <param name="rList">ファイル一覧</param>
    ''' <param name="intMaxCount">最大件数(0:すべて)</param>
    ''' <param name="bolSubFolder">サブフォルダも対象=True</param>
    ''' <param name="strPattern">検索パターン("":すべて)</param>
    ''' <param name="bolFolder">フォルダも一覧に入れる=True</param>
    ''' <param name="bolSort">名前順にする=True</param>
    ''' <param name="strExcludeName">対象外のファイル名(Nothing:なし)</param>
    ''' <param name="dtFrom">この日時以降に更新されたものが対象</param>
    Public Function pGetPath2FileFullNameListNet(ByVal strFolder As String, ByRef rList() As String, _
                                                 ByVal intMaxCount As Integer, ByVal bolSubFolder As Boolean, _
                                                 ByVal strPattern As String, ByVal bolFolder As Boolean, _
                                                 ByVal bolSort As Boolean, ByVal strExcludeName() As String, _
                                                 ByVal dtFrom As DateTime) As basComm.eRetCode
        pGetPath2FileFullNameListNet = basComm.eRetCode.failed
        Try
            Dim opt As SearchOption = If(bolSubFolder, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)
            ' A Nothing pattern throws on .Length and the function returns failed, leaving rList
            ' as it was.
            If strPattern.Length = 0 Then strPattern = "*"
            Dim lst As New List(Of String)
            For Each strPath As String In If(bolFolder, Directory.GetFileSystemEntries(strFolder, strPattern, opt), Directory.GetFiles(strFolder, strPattern, opt))
                ' DateTime.MinValue turns the date filter off. Otherwise, entries last written
                ' before dtFrom are skipped.
                If dtFrom > DateTime.MinValue AndAlso File.GetLastWriteTime(strPath) < dtFrom Then Continue For
                ' The exclusion compares the bare file name exactly and case-sensitively, and it
                ' also applies to entries found in subfolders.
                If strExcludeName IsNot Nothing AndAlso Array.IndexOf(strExcludeName, pGetFilePathName2FileNameNet(strPath)) >= 0 Then Continue For
                lst.Add(strPath)
            Next
            ' Filtering runs first, then sorting, then truncation, so with a maximum the kept
            ' entries are the first N in ordinal order. Ordinal puts ".../AB.txt" (0x41) before
            ' ".../a&b%c.txt" (0x61).
            If bolSort Then lst.Sort(StringComparer.Ordinal)
            If intMaxCount > 0 AndAlso lst.Count > intMaxCount Then lst.RemoveRange(intMaxCount, lst.Count - intMaxCount)
            ' rList is only assigned on success, so after a failure the caller's array is
            ' unchanged.
            rList = lst.ToArray()
            pGetPath2FileFullNameListNet = basComm.eRetCode.ok
        Catch ex As Exception
            Console.WriteLine("pGetPath2FileFullNameListNet.エラーがありました.")
            Console.WriteLine(" " & ex.Message)
        End Try
    End Function

End Module
