' Runs the built program under mono, as its users do, with a TcpListener playing the terminal.
Public Class ProgramTests
    ''' <summary>
    ''' Climbs four directories from the test output folder to the program's Debug build, so the
    ''' program must be built before these tests run.
    ''' </summary>
    Private Shared ReadOnly sExe As String = Path.Combine(AppContext.BaseDirectory, "../../../../src/bin/Debug/net48/UserInfoBatch.exe")

    Private Shared Function Start(ByVal sArgs As String) As Process
        ' The program path is quoted so spaces in it survive, while the arguments are passed as
        ' they stand.
        Dim oInfo As New ProcessStartInfo("mono", """" & sExe & """ " & sArgs)
        oInfo.RedirectStandardOutput = True
        Return Process.Start(oInfo)
    End Function

    Private Shared Function Output(ByVal sArgs As String) As String
        Dim oProcess As Process = Start(sArgs)
        ' Reading all output before WaitForExit keeps the child from blocking on a full output
        ' pipe.
        Dim sOut As String = oProcess.StandardOutput.ReadToEnd()
        oProcess.WaitForExit()
        Return sOut
    End Function

    ' Runs the program on a file of these lines and returns what the terminal received.
    Private Shared Function Upload(ByVal aLines() As String) As String
        Dim sFile As String = Path.GetTempFileName()
        File.WriteAllLines(sFile, aLines)
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint.
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        Dim oProcess As Process = Start("127.0.0.1:" & CType(oListener.LocalEndpoint, IPEndPoint).Port & " " & sFile)
        Dim oAccept = oListener.AcceptTcpClientAsync()
        Assert.True(oAccept.Wait(30000), "the program never connected")
        ' ReadToEnd returns only once the program closes its connection.
        Dim sReceived As String = New StreamReader(oAccept.Result.GetStream()).ReadToEnd()
        oProcess.WaitForExit()
        oListener.Stop()
        File.Delete(sFile)
        ' Tabs become bars so the expected lines stay readable.
        Return sReceived.Replace(vbTab, "|")
    End Function

    <Fact>
    Public Sub SendsAcceptedUsersAndTheirTemplatesInOneBatch()
        ' Bob's privilege 9 is outside 0 to 3, so his user line and his CCC template never arrive,
        ' and the blank line adds nothing; "007" keeps its leading zeros, and the final empty
        ' string stands for the trailing newline.
        Assert.Equal(String.Join(vbLf, {"EnableDevice|1|False", "SSR_SetUserInfo|1|007|Ann Lee|12|0|True",
            "SetUserTmpExStr|1|007|0|1|AAA", "SetUserTmpExStr|1|007|6|1|BBB", "SSR_SetUserInfo|1|9|Cy||3|False",
            "RefreshData|1", "EnableDevice|1|True", ""}), Upload({
            "<user enroll_number=""007"" name=""Ann Lee"" password=""12"" privilege=""0"" enabled=""True""><row finger_index=""0"" flag=""1"" tmp_data=""AAA""/><row finger_index=""6"" flag=""1"" tmp_data=""BBB""/></user>",
            "",
            "<user enroll_number=""8"" name=""Bob"" password="""" privilege=""9"" enabled=""true""><row finger_index=""1"" flag=""1"" tmp_data=""CCC""/></user>",
            "<user enroll_number=""9"" name=""Cy"" password="""" privilege=""3"" enabled=""False""/>"}))
        ' A line that fails sends nothing of the batch, but the terminal is still re-enabled.
        Assert.Equal("EnableDevice|1|False" & vbLf & "EnableDevice|1|True" & vbLf, Upload({
            "<user enroll_number=""9"" name=""Cy"" password="""" privilege=""admin"" enabled=""False""/>"}))
    End Sub

    <Fact>
    Public Sub ReportsAMissingAddressAndAFailedConnection()
        Assert.Equal("No IP", Output("").Trim())
        ' Opening and then closing a listener yields a port nothing listens on, so the connection
        ' is refused with a positive error code.
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        Dim nPort As Integer = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
        Assert.Matches("^Unable to connect the device, ErrorCode=[1-9][0-9]*$", Output("127.0.0.1:" & nPort & " users.txt").Trim())
    End Sub
End Class
