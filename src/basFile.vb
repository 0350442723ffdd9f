Imports System.IO

''' <summary>
''' Wraps System.IO helpers that locate the program's own folder, join a folder with a file name,
''' make a name usable as a file name and check that a folder exists; the folder check reports its
''' result through basComm's eRetCode.
''' </summary>
Module basFile
    ''' <summary>
    ''' プログラムのフォルダ
    ''' </summary>
    Public Function pGetAppPath() As String
        Return Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
    End Function

    ''' <summary>
    ''' ファイル名に使えない文字を "_" に置換
    ''' </summary>
    Public Function pReplaceInvalidCharA(strName As String) As String
        ' Each invalid character becomes "_"; on Linux "/" is invalid, so "My/Audit" turns into
        ' "My_Audit".
        For Each chrInvalid As Char In Path.GetInvalidFileNameChars()
            strName = strName.Replace(chrInvalid, "_"c)
        Next
        Return strName
    End Function

    ''' <summary>
    ''' フォルダとファイル名の結合
    ''' </summary>
    Public Function pAdd_PathFileNet(strFolder As String, strFile As String) As String
        Return Path.Combine(strFolder, strFile)
    End Function

    ''' <summary>
    ''' フォルダの存在チェック
    ''' </summary>
    Public Function pChk_Folder(strFolder As String) As basComm.eRetCode
        If Directory.Exists(strFolder) Then Return basComm.eRetCode.success
        Return basComm.eRetCode.failed
    End Function
End Module
