Option Explicit On

''' <summary>
''' Runs the built weldeRix as a user does: a fresh copy of its build output (empty Setting/ and
''' Log/), its own TMPDIR, and stubs/bin first on PATH.
''' </summary>
Public Class clsTestRun
    Public strWork As String
    Public strApp As String
    Public strTemp As String
    Public strStubs As String
    Public strOut As String = ""

    Public Sub New()
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
        Dim strBin As New DirectoryInfo(AppContext.BaseDirectory.TrimEnd("/"c))
        Dim strRoot As String = strBin.Parent.Parent.Parent.Parent.FullName
        strWork = Directory.CreateTempSubdirectory("weldeRix").FullName
        strApp = Path.Combine(strWork, "app")
        strTemp = Path.Combine(strWork, "tmp")
        Directory.CreateDirectory(strTemp)
        Microsoft.VisualBasic.FileIO.FileSystem.CopyDirectory(Path.Combine(strRoot, "src", "bin", strBin.Parent.Name, strBin.Name), strApp)
        For Each strDir As String In {"Setting", "Log"}
            If Directory.Exists(Path.Combine(strApp, strDir)) Then Directory.Delete(Path.Combine(strApp, strDir), True)
        Next
        strStubs = Path.Combine(strRoot, "stubs", "bin")
    End Sub

    ''' <summary>A file under the work folder, with its folders made.</summary>
    Public Sub pWrite(ByVal strRel As String, ByVal strText As String)
        Dim strPath As String = Path.Combine(strWork, strRel)
        Directory.CreateDirectory(Path.GetDirectoryName(strPath))
        File.WriteAllText(strPath, strText)
    End Sub

    ''' <summary>Setting/infCompFolder.ini with these lines, before the run.</summary>
    Public Sub pIni(ParamArray strLines() As String)
        Directory.CreateDirectory(Path.Combine(strApp, "Setting"))
        File.WriteAllLines(Path.Combine(strApp, "Setting", "infCompFolder.ini"), strLines, System.Text.Encoding.GetEncoding("Shift-JIS"))
    End Sub

    Public Function pReadSJis(ByVal strRel As String) As String
        pReadSJis = File.ReadAllText(Path.Combine(strApp, strRel), System.Text.Encoding.GetEncoding("Shift-JIS"))
    End Function

    Public Function pLog() As String
        pLog = pReadSJis(Path.Combine("Log", "logCompFolder_" & Now.ToString("yyyyMMdd") & ".txt"))
    End Function

    ''' <summary>weldeRix with these arguments, in the work folder; the console output is kept.</summary>
    Public Sub pRun(ParamArray strArgs() As String)
        Dim psi As New ProcessStartInfo(Path.Combine(strApp, "weldeRix"))
        For Each strArg As String In strArgs
            psi.ArgumentList.Add(strArg)
        Next
        psi.WorkingDirectory = strWork
        psi.RedirectStandardOutput = True
        psi.Environment("TMPDIR") = strTemp
        psi.Environment("PATH") = strStubs & ":" & Environment.GetEnvironmentVariable("PATH")
        Using prc As Process = Process.Start(psi)
            strOut = prc.StandardOutput.ReadToEnd()
            prc.WaitForExit()
        End Using
    End Sub
End Class
