' Stand-in for System.Management's WMI class Win32_Share, which Mono does not implement.
' Compiled only where the OS is not Windows. It lists the shares of Samba's configuration: the file
' named by SMB_CONF_PATH, else /etc/samba/smb.conf. Each section but [global] is a share, its Path the
' section's "path =" value ("" where there is none). A missing file throws, as a failed WMI query does.
Imports System.IO

Namespace Global.System.Management
    Public Class ManagementClass
        Public Sub New(strPath As String)
        End Sub

        Public Function GetInstances() As List(Of ManagementObject)
            Dim lstShares As New List(Of ManagementObject)
            Dim strConf As String = Environment.GetEnvironmentVariable("SMB_CONF_PATH")
            If String.IsNullOrEmpty(strConf) Then strConf = "/etc/samba/smb.conf"
            Dim mngShare As ManagementObject = Nothing
            For Each strLine As String In File.ReadAllLines(strConf)
                strLine = strLine.Trim
                If strLine.StartsWith("[") AndAlso strLine.EndsWith("]") Then
                    Dim strName As String = strLine.Substring(1, strLine.Length - 2).Trim
                    mngShare = Nothing
                    If Not strName.Equals("global", StringComparison.OrdinalIgnoreCase) Then
                        mngShare = New ManagementObject(strName)
                        lstShares.Add(mngShare)
                    End If
                ElseIf mngShare IsNot Nothing AndAlso strLine.Contains("=") AndAlso Not strLine.StartsWith("#") AndAlso Not strLine.StartsWith(";") Then
                    Dim intPos As Integer = strLine.IndexOf("="c)
                    If strLine.Substring(0, intPos).Trim.Equals("path", StringComparison.OrdinalIgnoreCase) Then
                        mngShare.dicProperties("Path") = strLine.Substring(intPos + 1).Trim
                    End If
                End If
            Next
            Return lstShares
        End Function
    End Class

    Public Class ManagementObject
        Friend dicProperties As New Dictionary(Of String, Object)

        Friend Sub New(strName As String)
            dicProperties("Name") = strName
            dicProperties("Path") = ""
        End Sub

        Default Public ReadOnly Property Item(strPropertyName As String) As Object
            Get
                Return dicProperties(strPropertyName)
            End Get
        End Property
    End Class
End Namespace
