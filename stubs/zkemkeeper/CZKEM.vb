' Stand-in for the fingerprint terminal's SDK, a Windows-only COM library that can't be had here.
' It talks plain text lines over TCP: each call that reaches the terminal is one line, the call's
' name and its arguments separated by tabs. Whatever listens on the port plays the terminal.
Public Class CZKEM
    Private oClient As TcpClient
    Private oWriter As StreamWriter
    Private nLastError As Integer
    ' Nothing until BeginBatchUpdate; then user and template lines wait here for BatchUpdate.
    Private oQueue As List(Of String)

    Public Function Connect_Net(ByVal sIp As String, ByVal nPort As Integer) As Boolean
        Try
            oClient = New TcpClient(sIp, nPort)
        Catch ex As SocketException
            nLastError = ex.ErrorCode
            Return False
        End Try
        oWriter = New StreamWriter(oClient.GetStream())
        oWriter.AutoFlush = True
        Return True
    End Function

    Public Function GetLastError(ByRef nErrorCode As Integer) As Boolean
        nErrorCode = nLastError
        Return True
    End Function

    Public Function EnableDevice(ByVal nMachine As Integer, ByVal bFlag As Boolean) As Boolean
        Return Send(False, "EnableDevice", nMachine, bFlag)
    End Function

    Public Function RefreshData(ByVal nMachine As Integer) As Boolean
        Return Send(False, "RefreshData", nMachine)
    End Function

    Public Function BeginBatchUpdate(ByVal nMachine As Integer, ByVal nUpdateFlag As Integer) As Boolean
        oQueue = New List(Of String)
        Return True
    End Function

    Public Function SSR_SetUserInfo(ByVal nMachine As Integer, ByVal sEnrollNumber As String, ByVal sName As String,
                                    ByVal sPassword As String, ByVal nPrivilege As Integer, ByVal bEnabled As Boolean) As Boolean
        ' The terminal knows privilege levels 0 to 3 only.
        If nPrivilege < 0 OrElse nPrivilege > 3 Then Return False
        Return Send(True, "SSR_SetUserInfo", nMachine, sEnrollNumber, sName, sPassword, nPrivilege, bEnabled)
    End Function

    Public Function SetUserTmpExStr(ByVal nMachine As Integer, ByVal sEnrollNumber As String, ByVal nFingerIndex As Integer,
                                    ByVal nFlag As Integer, ByVal sTemplate As String) As Boolean
        Return Send(True, "SetUserTmpExStr", nMachine, sEnrollNumber, nFingerIndex, nFlag, sTemplate)
    End Function

    Public Function BatchUpdate(ByVal nMachine As Integer) As Boolean
        For Each sLine As String In oQueue
            oWriter.WriteLine(sLine)
        Next
        oQueue = Nothing
        Return True
    End Function

    Public Sub Disconnect()
        oClient.Close()
    End Sub

    ' Writes one line at once, or, for a user or template call while a batch is open, queues it.
    Private Function Send(ByVal bBatched As Boolean, ByVal sCall As String, ByVal ParamArray aArgs() As Object) As Boolean
        Dim sLine As String = sCall & vbTab & String.Join(vbTab, aArgs)
        If bBatched AndAlso oQueue IsNot Nothing Then oQueue.Add(sLine) Else oWriter.WriteLine(sLine)
        Return True
    End Function
End Class
