Imports PayServ2

<Collection("program")>
Public Class ServiceTests
    Private ReadOnly P As ProgramFixture

    Public Sub New(ByVal poFixture As ProgramFixture)
        P = poFixture
    End Sub

    <Fact>
    Public Sub Start_ShowsTheStartUpLinesDateClockAndMemory()
        Dim lsGrid As String = P.Grid()
        ' The start-up lines come from the shipped ini, which sets TCPPWD 1111, UTF8MODE Y, port
        ' 3710 and 3 threads.
        For Each lsLine As String In {"TCPPWD:1111", "LLID:", "UTF8MODE:Y", "PortNO:3710", "ThreadCount:3", "本機 IP ", "程式日期", "執行路徑"}
            Assert.Contains(lsLine, lsGrid)
        Next
        Assert.Contains("PayServ2.exe", lsGrid)
        Assert.Equal(Format(Today, "yyyy-MM-dd"), TextOf(P.Main, "lblDate"))
        Assert.StartsWith("總記憶體: ", TextOf(P.Main, "lblMsg"))
        Dim lsClock As String = TextOf(P.Main, "lblMode")
        Assert.Matches("^\d\d:\d\d:\d\d$", lsClock)
        ' lblMode must change within the wait, so the clock is running.
        Assert.True(WaitFor(Function() TextOf(P.Main, "lblMode") <> lsClock, 3))
    End Sub

    <Fact>
    Public Sub StartService_ByItselfAfter70Seconds_ConnectionsReachGridAndLog()
        P.WaitForService()
        ' The check uses 69 rather than 70 to leave slack around the start delay.
        Assert.True((Now - P.Shown).TotalSeconds >= 69)
        Dim lsReply As String = ProgramFixture.Pos("LPAYNOSUCH01")
        ' Even an unknown command yields a reply, and both the accepted connection and the Send=>
        ' line reach the grid.
        Assert.True(WaitFor(Function() P.Grid().Contains("接受連線:127.0.0.1") AndAlso P.Grid().Contains("Send=>" & lsReply), 2))
        Assert.Contains("Send=>" & lsReply, P.Log())
    End Sub

    <Fact>
    Public Sub StopService_RefusesConnections_StartAgainByButtonServes()
        P.WaitForService()
        ' Stopping refuses new connections, writes "Service stop." and shows the password button
        ' again.
        Click(P.Main, P.Main, "cmdStop")
        Assert.True(WaitFor(Function() Not ProgramFixture.CanConnect(ProgramFixture.Port)))
        Assert.True(WaitFor(Function() P.Grid().Contains("Service stop.")))
        Assert.True(OnUi(P.Main, Function() Find(P.Main, "cmdSetTCPPWD").Visible))
        ' Holding port 3710 makes the start fail. The error window text begins with
        ' cmdExec_Click:, and the buttons stay in the stopped state.
        Dim loBusy As New Net.Sockets.TcpListener(Net.IPAddress.Any, ProgramFixture.Port)
        loBusy.Start()
        Try
            Click(P.Main, P.Main, "cmdExec")
            Dim loErr As Form = Dialog(P.Main, "frmMsg")
            Assert.StartsWith("cmdExec_Click:", TextOf(loErr, "txtMsg"))
            Click(P.Main, loErr, "cmdExit")
            Assert.True(OnUi(P.Main, Function() Find(P.Main, "cmdExec").Visible AndAlso Not Find(P.Main, "cmdStop").Visible))
        Finally
            loBusy.Stop()
        End Try
        ' Once the port is free, the start succeeds, and the password button is hidden while the
        ' service runs.
        Click(P.Main, P.Main, "cmdExec")
        P.WaitForService()
        Assert.StartsWith("LPAYECHOSV0000", ProgramFixture.Pos("LPAYECHOSV01"))
        Assert.False(OnUi(P.Main, Function() Find(P.Main, "cmdSetTCPPWD").Visible))
    End Sub

    <Fact>
    Public Sub Echo_AnswersTheClientsPort()
        P.WaitForService()
        Using loClient As New Net.Sockets.TcpClient("127.0.0.1", ProgramFixture.Port)
            Dim lbMsg As Byte() = Encoding.UTF8.GetBytes("LPAYECHOSV01" & ChrW(3))
            loClient.GetStream().Write(lbMsg, 0, lbMsg.Length)
            Dim lbReply(100) As Byte
            Dim liLen As Integer = loClient.GetStream().Read(lbReply, 0, lbReply.Length)
            Dim liPort As Integer = CType(loClient.Client.LocalEndPoint, Net.IPEndPoint).Port
            ' The echo reply ends with the client's own local port number and keeps the end byte.
            Assert.Equal("LPAYECHOSV0000" & liPort & ChrW(3), Encoding.UTF8.GetString(lbReply, 0, liLen))
        End Using
    End Sub

    <Fact>
    Public Sub ConnectionCheck_Answers0000_AndGBForLLIDGB()
        P.WaitForService()
        Assert.Equal("BK35TCPCNT0000", ProgramFixture.Pos("BK35TCPCNT01"))
        Try
            ' With LLID set to GB and the settings reloaded by InitGlobal, the connection check
            ' reply gets GB appended. The Finally empties LLID and reloads again.
            bmBase.putIni(ProgramFixture.IniFile, "PARAM", "LLID", "GB")
            bmBase.InitGlobal("PayServ2.ini", ".")
            Assert.Equal("BK35TCPCNT0000GB", ProgramFixture.Pos("BK35TCPCNT01"))
        Finally
            bmBase.putIni(ProgramFixture.IniFile, "PARAM", "LLID", "")
            bmBase.InitGlobal("PayServ2.ini", ".")
        End Try
    End Sub

    <Fact>
    Public Sub ErrorReplies_ShortMessage_UnknownCommand_UnsupportedApid()
        P.WaitForService()
        ' A message holding only APID and command, without "01", gets the Unknown_Message reply
        ' that quotes it.
        Assert.Equal("APIDMSG_T_E0Unknown_Message:LPAYECHO", ProgramFixture.Pos("LPAYECHO"))
        ' An unknown command gives E000. A command the APID does not support (PAYAMT for ABCD,
        ' CANCEL for LPAY) gives E001.
        Assert.Equal("LPAYXXXXXXE000不支援的交易別", ProgramFixture.Pos("LPAYXXXXXX01"))
        Assert.Equal("ABCDPAYAMTE001不支援的系統交易", ProgramFixture.Pos("ABCDPAYAMT01x,1,2"))
        Assert.Equal("LPAYCANCELE001不支援的系統交易", ProgramFixture.Pos("LPAYCANCEL01x,1,2"))
    End Sub

    <Fact>
    Public Sub Framing_AMessageInSeveralReads_IsJoinedBeforeTheEndByte()
        P.WaitForService()
        ' The three parts arrive in separate writes and must be joined before the end byte is
        ' handled.
        Assert.StartsWith("JKOSECHOSV0000", ProgramFixture.PosParts({"JKOS", "ECHO", "SV01" & ChrW(3)}))
    End Sub

    <Fact>
    Public Sub Settings_ThreadCountIsClamped_EmptyKeysFallBack()
        Dim lsIni As String = File.ReadAllText(ProgramFixture.IniFile)
        Try
            ' Each pair is the value written and the value expected: 50 becomes 20, while -2 and x
            ' both become 3. Empty TCPPWD and PortNo must fall back to 1111 and 3710.
            For Each lsCase As String() In {New String() {"50", "20"}, New String() {"-2", "3"}, New String() {"x", "3"}}
                bmBase.putIni(ProgramFixture.IniFile, "PARAM", "ThreadCount", lsCase(0))
                bmBase.putIni(ProgramFixture.IniFile, "PARAM", "TCPPWD", "")
                bmBase.putIni(ProgramFixture.IniFile, "PARAM", "PortNo", "")
                ' A second fmMain is built and shown on the UI thread so it reads the changed ini.
                ' Its grid is read and the form closed before the asserts.
                Dim loOther As fmMain = OnUi(P.Main, Function()
                                                         Dim loForm As New fmMain()
                                                         loForm.Show()
                                                         Return loForm
                                                     End Function)
                Dim lsGrid As String = P.Grid(loOther)
                OnUi(P.Main, Function() CloseForm(loOther))
                Assert.Contains("ThreadCount:" & lsCase(1) & vbTab, lsGrid)
                Assert.Contains("TCPPWD:1111" & vbTab, lsGrid)
                Assert.Contains("PortNO:3710" & vbTab, lsGrid)
            Next
        Finally
            ' The whole ini text is restored, undoing all three cases at once.
            File.WriteAllText(ProgramFixture.IniFile, lsIni)
        End Try
    End Sub

    Private Shared Function CloseForm(ByVal poForm As Form) As Boolean
        poForm.Close()
        Return True
    End Function

    <Fact>
    Public Sub CServMO_RunsAndStopsTheServiceWithoutTheWindow()
        ' CServMO serves on its own port 3720 with 2 threads, apart from the window's service on
        ' 3710, and StopServ must close that port.
        Dim loServ As New CServMO()
        loServ.RunServ("3720", 2, "", "", "Y")
        Assert.StartsWith("LPAYECHOSV0000", ProgramFixture.Pos("LPAYECHOSV01", 3720))
        Assert.Equal("BK35TCPCNT0000", ProgramFixture.Pos("BK35TCPCNT01", 3720))
        loServ.StopServ()
        Assert.True(WaitFor(Function() Not ProgramFixture.CanConnect(3720)))
    End Sub
End Class
