''' <summary>
''' Holds a shared success/failure return code and small helpers that report the machine name and
''' turn any value into a string, with optional trimming and a fallback value.
''' </summary>
Module basComm
    Public Enum eRetCode
        success = 0
        failed = -1
    End Enum

    Public pRetVal As eRetCode = eRetCode.success

    ''' <summary>
    ''' コンピュータ名
    ''' </summary>
    Public Function pGetComputerName() As String
        Return Environment.MachineName
    End Function

    ''' <summary>
    ''' 値を文字列に変換。Nothing の時は strNothing
    ''' </summary>
    Public Function pIn2String(objValue As Object, blnTrim As Boolean, strNothing As String, blnEmptyToNothing As Boolean) As String
        Dim strRet As String = strNothing
        If objValue IsNot Nothing Then strRet = objValue.ToString
        If blnTrim Then strRet = strRet.Trim
        ' This runs after trimming, so with both flags set a whitespace-only value also yields
        ' strNothing.
        If blnEmptyToNothing AndAlso strRet.Length = 0 Then strRet = strNothing
        Return strRet
    End Function
End Module
