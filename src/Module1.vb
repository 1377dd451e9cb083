' Reads a terminal address and a file path from the command line, connects to the terminal through
' the zkemkeeper SDK, and writes users and their fingerprint templates to it. The terminal is
' disabled and a batch update is opened before any writes. Each line of the file is parsed as its
' own XML element holding one user. The batch is then committed and refreshed, and the finally
' block re-enables and disconnects the terminal.
Imports zkemkeeper
Imports System.Xml

Module Module1

    Public Sub Main()
        ' Argument 1 is the address with an optional ":port", so "host:4371" gives port 4371 and a
        ' bare "host" keeps 4370; argument 2 is read only after connecting.
        If (System.Environment.GetCommandLineArgs().Length > 1) Then
            Dim nPort As Integer = 4370
            Dim axCZKEM1 As zkemkeeper.CZKEM = New CZKEM
            Dim sDeviceIp As String = System.Environment.GetCommandLineArgs()(1)
            Dim nColonIndex As Integer = sDeviceIp.IndexOf(":")
            If (nColonIndex > -1) Then
                ' A trailing colon with no digits makes Convert.ToInt32 throw before any
                ' connection is tried.
                nPort = Convert.ToInt32(sDeviceIp.Substring(nColonIndex + 1))
                sDeviceIp = sDeviceIp.Substring(0, nColonIndex)
            End If
            Dim bIsConnected As Boolean = axCZKEM1.Connect_Net(sDeviceIp, nPort)
            If (bIsConnected = True) Then
                Dim nUpdateFlag As Integer = 1
                Dim nDevice As Integer = 1
                ' The terminal stays disabled during the writes, and the finally block turns it
                ' back on.
                axCZKEM1.EnableDevice(nDevice, False)
                Dim bIsStarted As Boolean = axCZKEM1.BeginBatchUpdate(nDevice, nUpdateFlag)
                Dim x_reader As System.IO.StreamReader = Nothing
                Try
                    If (bIsStarted = True) Then

                        Dim xmlDoc As XmlDocument
                        xmlDoc = New XmlDocument
                        ' Clearing the resolver stops external DTDs and entities from being
                        ' fetched while each line is parsed.
                        xmlDoc.XmlResolver = Nothing
                        x_reader = My.Computer.FileSystem.OpenTextFileReader(System.Environment.GetCommandLineArgs()(2))
                        Do
                            Dim sXmlEntry As String = x_reader.ReadLine()
                            ' Blank lines, and an empty file, queue nothing.
                            If String.IsNullOrWhiteSpace(sXmlEntry) Then Continue Do
                            xmlDoc.LoadXml(sXmlEntry)
                            Dim xmlUserInfo As XmlElement
                            xmlUserInfo = xmlDoc.DocumentElement

                            Dim sEnrollNumber As String = xmlUserInfo.GetAttribute("enroll_number")
                            Dim sName As String = xmlUserInfo.GetAttribute("name")
                            Dim sPassword As String = xmlUserInfo.GetAttribute("password")
                            ' A missing attribute comes back as an empty string, which Convert
                            ' rejects, so the exception ends the whole run; "enabled" must read
                            ' "True" or "False".
                            Dim nPrivilege As Integer = Convert.ToInt32(xmlUserInfo.GetAttribute("privilege"))
                            Dim bEnabled As Boolean = Convert.ToBoolean(xmlUserInfo.GetAttribute("enabled"))

                            Dim bIsUserSet As Boolean
                            bIsUserSet = axCZKEM1.SSR_SetUserInfo(nDevice, sEnrollNumber, sName, sPassword, nPrivilege, bEnabled)
                            ' Templates are written only when the user record was accepted, and
                            ' the result of each template write is not checked.
                            If (bIsUserSet = True) Then
                                ' This matches "row" elements at any depth under the user element.
                                For Each el As XmlElement In xmlUserInfo.GetElementsByTagName("row")
                                    Dim nFinger_Index As Integer = Convert.ToInt32(el.GetAttribute("finger_index"))
                                    Dim nFlag As Integer = Convert.ToInt32(el.GetAttribute("flag"))
                                    Dim sTemplate As String = el.GetAttribute("tmp_data")

                                    axCZKEM1.SetUserTmpExStr(nDevice, sEnrollNumber, nFinger_Index, nFlag, sTemplate)
                                Next
                            End If
                        Loop Until x_reader.EndOfStream
                        axCZKEM1.BatchUpdate(nDevice)
                        axCZKEM1.RefreshData(nDevice)
                    End If
                Finally
                    ' Even when the batch fails to start or a line fails, the terminal is re-enabled and released.
                    If x_reader IsNot Nothing Then x_reader.Close()
                    axCZKEM1.EnableDevice(nDevice, True)
                    axCZKEM1.Disconnect()
                End Try
            Else
                Dim nErrorCode As Integer
                axCZKEM1.GetLastError(nErrorCode)
                System.Console.WriteLine("Unable to connect the device, ErrorCode=" & nErrorCode)
            End If
        Else
            System.Console.WriteLine("No IP")
        End If
    End Sub

End Module
