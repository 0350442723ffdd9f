Imports System.IO
Imports System.Text
Imports Xunit

' Each test starts the built elveVo.exe, which writes beside itself: the tests must not run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class NetShareCSVTests
    Private ReadOnly strAppPath As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly encSJIS As Encoding = Encoding.GetEncoding("Shift-JIS")

    ' Runs elveVo.exe as a user does, with SMB_CONF_PATH set, and returns what it prints.
    Private Function RunProgram(strArg As String, strConf As String) As String
        Dim psiStart As New ProcessStartInfo(Path.Combine(strAppPath, "elveVo.exe"), strArg)
        psiStart.UseShellExecute = False
        psiStart.RedirectStandardOutput = True
        psiStart.StandardOutputEncoding = Encoding.UTF8
        psiStart.EnvironmentVariables("LANG") = "C.UTF-8"
        psiStart.EnvironmentVariables("SMB_CONF_PATH") = strConf
        Using prcRun As Process = Process.Start(psiStart)
            Dim strOut As String = prcRun.StandardOutput.ReadToEnd()
            prcRun.WaitForExit()
            Return strOut
        End Using
    End Function

    ' Writes a Samba configuration for the stand-in and returns its path.
    Private Function WriteConf(ParamArray strLines As String()) As String
        Dim strConf As String = Path.Combine(strAppPath, "test_smb.conf")
        File.WriteAllLines(strConf, strLines)
        Return strConf
    End Function

    ' The path of one of the two files that the program writes beside itself.
    Private Function OutputPath(strBase As String, strSuffix As String) As String
        Return Path.Combine(strAppPath, Environment.MachineName & "_" & strBase & "_" & strSuffix)
    End Function

    ' Reads one of the two files and deletes it, so that the next run must write it again.
    Private Function ReadOutput(strBase As String, strSuffix As String) As String()
        Dim strFile As String = OutputPath(strBase, strSuffix)
        Dim strLines As String() = File.ReadAllLines(strFile, encSJIS)
        File.Delete(strFile)
        Return strLines
    End Function

    <Fact>
    Public Sub SharesFileListsEachShareOrTheFailureLine()
        Dim strConf As String = WriteConf("# comment", "[global]", "   path = /srv", "[data]", "; path = /x", "   path = /tmp", "[docs]", "   PATH = /srv/elvevo-missing", "[empty]", "   comment = no path")
        Dim strOut As String = RunProgram("", strConf)
        Assert.StartsWith("Start...", strOut)
        Assert.Contains("End...", strOut)
        Assert.Equal({"ShareName" & vbTab & "Folder", "data" & vbTab & "/tmp", "docs" & vbTab & "/srv/elvevo-missing", "empty" & vbTab}, ReadOutput("ShareInfo", "ShareFolder.csv"))

        RunProgram("", Path.Combine(strAppPath, "no_such_smb.conf"))
        Assert.Equal({"共有フォルダの取得に失敗しました."}, ReadOutput("ShareInfo", "ShareFolder.csv"))
        Assert.Single(ReadOutput("ShareInfo", "AccessRules.csv"))

        ' A folder standing where the file must go: the error is printed and the run still ends.
        Dim strBlocked As String = Directory.CreateDirectory(OutputPath("blocked", "ShareFolder.csv")).FullName
        strOut = RunProgram("file:blocked", strConf)
        Directory.Delete(strBlocked)
        Assert.Contains("ERROR : : NetShareCSV : ", strOut)
        Assert.Contains("End...", strOut)
    End Sub

    <Fact>
    Public Sub AccessRulesFileHasRowsOnlyForExistingFolders()
        Dim strFolder As String = Directory.CreateDirectory(Path.Combine(strAppPath, "share_data")).FullName
        Dim strConf As String = WriteConf("[global]", "[data]", "path = " & strFolder, "[docs]", "path = /srv/elvevo-missing", "[empty]")
        RunProgram("", strConf)
        Dim strLines As String() = ReadOutput("ShareInfo", "AccessRules.csv")
        Assert.Equal(13, strLines(0).Split(vbTab(0)).Length)
        Assert.StartsWith("ShareName" & vbTab & "Folder" & vbTab & "IdentityReference" & vbTab & "AccessControlType", strLines(0))
        ' On Linux the folder's rules can't be read, so the program's catch writes its two lines.
        Assert.Equal(3, strLines.Length)
        Assert.Equal("ERROR : : FODER : " & strFolder, strLines(1))
        Assert.StartsWith("ERROR : : NetShareCSV : ", strLines(2))

        ' The first file is written and closed before the second can't be created.
        Dim strBlocked As String = Directory.CreateDirectory(OutputPath("ShareInfo", "AccessRules.csv")).FullName
        Dim strOut As String = RunProgram("", strConf)
        Directory.Delete(strBlocked)
        Assert.Contains("ERROR : : NetShareCSV : ", strOut)
        Assert.Contains("End...", strOut)
        Assert.Equal(4, ReadOutput("ShareInfo", "ShareFolder.csv").Length)
    End Sub

    <Fact>
    Public Sub FileArgumentNamesTheFilesAndOtherArgumentsAreReported()
        Dim strConf As String = WriteConf("[data]", "path = /tmp")
        Dim strOut As String = RunProgram("FILE:My/Audit", strConf)
        Assert.DoesNotContain("ERROR", strOut)
        Assert.Equal("data" & vbTab & "/tmp", ReadOutput("my_audit", "ShareFolder.csv")(1))
        Assert.Equal(3, ReadOutput("my_audit", "AccessRules.csv").Length)

        strOut = RunProgram("Audit", strConf)
        Assert.Contains("ERROR : 引数は無効 : audit", strOut)
        Assert.Equal("data" & vbTab & "/tmp", ReadOutput("ShareInfo", "ShareFolder.csv")(1))
    End Sub
End Class
