' Exports the machine's shared folders, and the access rules on each shared folder, into two
' tab-separated text files in the folder returned by basFile.pGetAppPath. Main gets the share list
' once, through WMI in GetSharedResources, and reads an optional file: argument that sets the
' middle part of both output names. It then makes two passes over that one dictionary. The first
' writes share names and paths. The second writes one row per access rule, with True/False columns
' built by inNumZeroStringFalse.
Imports System.IO
Imports System.Management
Imports System.Security.AccessControl

Module basNetShareCSV
    <STAThread>
    Public Sub Main()
        ' **
        ' **     Main()
        ' **
        Dim strArgs As String()

        Dim strCommand As String = ""
        ' The shares are listed before the command line is read. An empty dictionary here makes
        ' the first file hold only a failure message and the second file hold only its header.
        Dim dicShared As Dictionary(Of String, String) = GetSharedResources()
        Dim strErrMsg As String = ""
        Dim strAppPath As String = basFile.pGetAppPath()

        Dim strBaseFILE As String = "ShareInfo"
        Dim strShareFolderFile As String = "ShareFolder.csv"
        Dim strAccessRulesFile As String = "AccessRules.csv"
        Dim strShareSave As String = ""

        Dim strShareName As String = ""
        Dim strShareFolder As String = ""
        Dim strAccessRules As String = ""
        Dim strLine As String = ""
        Dim srtWrite As StreamWriter = Nothing

        Console.WriteLine("Start..." & Now.ToString("yyyy/MM/dd HH:mm:ss"))
        strArgs = Environment.GetCommandLineArgs
        ' Element 0 is the executable path, so a length of 1 means no argument was given and the
        ' default base name stays.
        If strArgs.Length = 1 Then
        Else
            strCommand = strArgs(1).Trim.ToLower
            ' The argument must begin with file:. Any other argument only prints an error, and the
            ' run goes on with "ShareInfo". Because the text was lowercased first, "FILE:Daily"
            ' becomes the base name "daily".
            If strCommand.IndexOf("file:") <> 0 Then
                strErrMsg = "ERROR : 引数は無効 : " & strCommand
                Console.WriteLine(strErrMsg)
            Else
                strBaseFILE = strCommand.Replace("file:", "").Trim
                strBaseFILE = basFile.pReplaceInvalidCharA(strBaseFILE)
            End If
        End If

        Try
            ' The output name is the computer name, the base name and the suffix, such as
            ' PC01_ShareInfo_ShareFolder.csv. The append argument is False, so a previous file of
            ' the same name is overwritten. The columns are tab-separated despite the .csv
            ' extension.
            strShareSave = basFile.pAdd_PathFileNet(strAppPath, basComm.pGetComputerName() & "_" & strBaseFILE & "_" & strShareFolderFile)
            srtWrite = New StreamWriter(strShareSave, False, System.Text.Encoding.GetEncoding("Shift-JIS"))
            If dicShared.Count = 0 Then
                srtWrite.WriteLine("共有フォルダの取得に失敗しました.")
            Else
                strLine = "ShareName" & vbTab & "Folder"
                srtWrite.WriteLine(strLine)
                For Each strItm As KeyValuePair(Of String, String) In dicShared
                    strLine = strItm.Key & vbTab & strItm.Value
                    srtWrite.WriteLine(strLine)
                Next
            End If
            ' The first writer is closed before the same variable is reused for the second file,
            ' so the first file is flushed and released.
            srtWrite.Close()

            strShareSave = basFile.pAdd_PathFileNet(strAppPath, basComm.pGetComputerName() & "_" & strBaseFILE & "_" & strAccessRulesFile)
            srtWrite = New StreamWriter(strShareSave, False, System.Text.Encoding.GetEncoding("Shift-JIS"))
            strLine = "ShareName"
            strLine = strLine & vbTab & "Folder"
            strLine = strLine & vbTab & "IdentityReference"
            strLine = strLine & vbTab & "AccessControlType"
            strLine = strLine & vbTab & "AppendData"
            strLine = strLine & vbTab & "ChangePermissions"
            strLine = strLine & vbTab & "CreateDirectories"
            strLine = strLine & vbTab & "CreateFiles"
            strLine = strLine & vbTab & "Delete"
            strLine = strLine & vbTab & "DeleteSubdirectoriesAndFiles"
            strLine = strLine & vbTab & "ExecuteFile"
            strLine = strLine & vbTab & "ListDirectory"
            strLine = strLine & vbTab & "Read"
            srtWrite.WriteLine(strLine)
            For Each strItm As KeyValuePair(Of String, String) In dicShared
                ' A share with an empty path gets no row. Only strErrMsg is cleared.
                strShareFolder = basComm.pIn2String(strItm.Value, False, "", False)
                If strShareFolder.Length = 0 Then
                    strErrMsg = ""
                Else
                    strShareName = basComm.pIn2String(strItm.Key, False, "", False)

                    Dim directoryInfo As New DirectoryInfo(strShareFolder)
                    ' When the folder check fails, the message stays in strErrMsg and nothing is
                    ' written for that share.
                    basComm.pRetVal = basFile.pChk_Folder(strShareFolder)
                    If basComm.pRetVal = basComm.eRetCode.failed Then
                        strErrMsg = "フォルダが存在しない." & strShareFolder
                    Else
                        ' This inner handler keeps a failure on one folder, such as denied access
                        ' to its security descriptor, from ending the whole pass. Two error lines
                        ' go into the rules file and the loop moves to the next share.
                        Try
                            Dim directorySecurity As DirectorySecurity = directoryInfo.GetAccessControl()
                            ' Both explicit and inherited rules are returned, with identities
                            ' translated to account names. A folder therefore gives one row per
                            ' rule, and the same account can appear on several rows, for example
                            ' once for Allow and once for Deny.
                            For Each fileSystemAccessRule As FileSystemAccessRule In directorySecurity.GetAccessRules(True, True, GetType(System.Security.Principal.NTAccount))
                                Dim FileSystemRights As System.Security.AccessControl.FileSystemRights = fileSystemAccessRule.FileSystemRights

                                strAccessRules = strShareName
                                strAccessRules = strAccessRules & vbTab & strShareFolder
                                strAccessRules = strAccessRules & vbTab & fileSystemAccessRule.IdentityReference.Value
                                ' Concatenating the enum gives its numeric value, so this column
                                ' holds 0 for Allow and 1 for Deny.
                                strAccessRules = strAccessRules & vbTab & fileSystemAccessRule.AccessControlType
                                ' Each column masks the rule's rights with one flag. Any remaining
                                ' bit counts as True. With ReadAndExecute (131241), the Read mask
                                ' (131209) gives 131209, which is True. The AppendData mask gives
                                ' 0, which is False. AppendData and CreateDirectories share the
                                ' same bit, and so do ListDirectory and ReadData, so those column
                                ' pairs always match.
                                strAccessRules = strAccessRules & vbTab & inNumZeroStringFalse(FileSystemRights And System.Security.AccessControl.FileSystemRights.AppendData)
                                strAccessRules = strAccessRules & vbTab & inNumZeroStringFalse(FileSystemRights And System.Security.AccessControl.FileSystemRights.ChangePermissions)
                                strAccessRules = strAccessRules & vbTab & inNumZeroStringFalse(FileSystemRights And System.Security.AccessControl.FileSystemRights.CreateDirectories)
                                strAccessRules = strAccessRules & vbTab & inNumZeroStringFalse(FileSystemRights And System.Security.AccessControl.FileSystemRights.CreateFiles)
                                strAccessRules = strAccessRules & vbTab & inNumZeroStringFalse(FileSystemRights And System.Security.AccessControl.FileSystemRights.Delete)
                                strAccessRules = strAccessRules & vbTab & inNumZeroStringFalse(FileSystemRights And System.Security.AccessControl.FileSystemRights.DeleteSubdirectoriesAndFiles)
                                strAccessRules = strAccessRules & vbTab & inNumZeroStringFalse(FileSystemRights And System.Security.AccessControl.FileSystemRights.ExecuteFile)
                                strAccessRules = strAccessRules & vbTab & inNumZeroStringFalse(FileSystemRights And System.Security.AccessControl.FileSystemRights.ListDirectory)
                                strAccessRules = strAccessRules & vbTab & inNumZeroStringFalse(FileSystemRights And System.Security.AccessControl.FileSystemRights.Read)
                                srtWrite.WriteLine(strAccessRules)
                            Next
                        Catch ex As System.Exception
                            strErrMsg = "ERROR : : FODER : " & strShareFolder
                            srtWrite.WriteLine(strErrMsg)
                            strErrMsg = "ERROR : : NetShareCSV : " & ex.Message
                            srtWrite.WriteLine(strErrMsg)
                        End Try
                    End If
                End If
            Next
            srtWrite.Close()

        Catch ex As Exception
            strErrMsg = "ERROR : : NetShareCSV : " & ex.Message
            ' A file that could not be created leaves no open writer, so the line goes to the console.
            If srtWrite Is Nothing OrElse srtWrite.BaseStream Is Nothing Then
                Console.WriteLine(strErrMsg)
            Else
                srtWrite.WriteLine(strErrMsg)
            End If

        End Try
        Console.WriteLine("End..." & Now.ToString("yyyy/MM/dd HH:mm:ss"))

    End Sub

    ''' <summary>
    ''' 共有リソースの列挙
    ''' </summary>
    ''' <returns>共有リソース</returns>
    Private Function GetSharedResources() As Dictionary(Of String, String)
        Dim dicResult As New Dictionary(Of String, String)

        Try
            ' Any exception, including a duplicate key thrown by Add, ends the enumeration
            ' quietly. The caller still gets the shares added so far, or an empty dictionary.
            For Each mngObject As ManagementObject In New ManagementClass("Win32_Share").GetInstances
                dicResult.Add(mngObject("Name"), mngObject("Path"))
            Next
        Catch ex As Exception
        End Try
        Return dicResult
    End Function

    Private Function inNumZeroStringFalse(intNum As Integer) As String
        Dim strAns As String = "False"
        ' Only a positive masked value gives "True". Zero, or a negative result, gives "False".
        If intNum > 0 Then strAns = "True"
        Return strAns
    End Function

End Module
