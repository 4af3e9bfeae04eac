Imports System.Net.Sockets
Imports C1.Win.C1FlexGrid.Classic

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One PayServ2 window for all the tests, made and run as the program makes and runs it, in the
''' program folder (the tests' folder) with the shipped PayServ2.ini, and the payment stand-in.
''' </summary>
Public Class ProgramFixture
    Implements IDisposable

    ''' <summary>
    ''' The test output folder is also the program folder, so the program finds the shipped ini
    ''' there.
    ''' </summary>
    Public Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Public Shared ReadOnly IniFile As String = Path.Combine(Folder, "PayServ2.ini")
    ''' <summary>
    ''' This is the service port the start-up lines show as PortNO:3710.
    ''' </summary>
    Public Const Port As Integer = 3710
    Public Main As PayServ2.fmMain
    ''' <summary>
    ''' This is when Shown fired; a test checks that the service started at least 69 s after it.
    ''' </summary>
    Public Shown As Date
    Private moStandIn As Process

    Public Sub New()
        ' Old log and error files are deleted, so log assertions see only this run.
        For Each lsOld As String In {"PayServ2.log", "PayServ2.err"}
            File.Delete(Path.Combine(Folder, lsOld))
        Next
        StartStandIn("LOCALKEY")
        Dim loReady As New ManualResetEvent(False)
        ' The window gets its own STA thread with its own message loop, as WinForms needs. The
        ' thread is a background thread so it does not keep the test process alive.
        Dim loUi As New Thread(Sub()
                                   Main = New PayServ2.fmMain()
                                   AddHandler Main.Shown, Sub()
                                                              Shown = Now
                                                              loReady.Set()
                                                          End Sub
                                   Application.Run(Main)
                               End Sub)
        loUi.SetApartmentState(ApartmentState.STA)
        loUi.IsBackground = True
        loUi.Start()
        ' Waits up to 60 s for Shown but does not fail if it never comes.
        loReady.WaitOne(60000)
    End Sub

    ''' <summary>(Re)starts the payment stand-in on 3711 with the JKOS merchant key psKey.</summary>
    Public Sub StartStandIn(ByVal psKey As String)
        StopStandIn()
        moStandIn = Process.Start(New ProcessStartInfo("mono", "PayStandIn.exe 3711 " & psKey) With {.UseShellExecute = False, .WorkingDirectory = Folder})
        WaitFor(Function() CanConnect(3711))
    End Sub

    Public Sub StopStandIn()
        ' moStandIn is Nothing before the first start; an exited process needs no kill.
        If moStandIn Is Nothing OrElse moStandIn.HasExited Then Exit Sub
        moStandIn.Kill()
        ' Waiting for exit lets the port free up before a restart.
        moStandIn.WaitForExit()
    End Sub

    ''' <summary>
    ''' Returns True if a connection opens; a refused connection raises SocketException and gives
    ''' False.
    ''' </summary>
    Public Shared Function CanConnect(ByVal piPort As Integer) As Boolean
        Try
            Using loClient As New TcpClient("127.0.0.1", piPort)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>Waits for the service, which starts by itself 70 s after the window opens.</summary>
    Public Sub WaitForService()
        Assert.True(WaitFor(Function() CanConnect(Port), 100), "the service did not start")
    End Sub

    ''' <summary>Sends one POS message and returns the reply without its end byte.</summary>
    Public Shared Function Pos(ByVal psMessage As String, Optional ByVal piPort As Integer = Port) As String
        ' ChrW(3) is the end byte that closes every POS message.
        Return PosParts({psMessage & ChrW(3)}, piPort)
    End Function

    ''' <summary>
    ''' Each part is written separately with a 300 ms pause, so the service can receive a message in
    ''' several reads. The reply is then read byte by byte until byte 3 or the end of the stream,
    ''' with a 90 s read timeout.
    ''' </summary>
    Public Shared Function PosParts(ByVal psParts As String(), Optional ByVal piPort As Integer = Port) As String
        Using loClient As New TcpClient("127.0.0.1", piPort)
            Dim loStream As NetworkStream = loClient.GetStream()
            loStream.ReadTimeout = 90000
            For Each lsPart As String In psParts
                Dim lbPart As Byte() = Encoding.UTF8.GetBytes(lsPart)
                loStream.Write(lbPart, 0, lbPart.Length)
                Thread.Sleep(300)
            Next
            Dim loReply As New List(Of Byte)
            Do
                Dim liByte As Integer = loStream.ReadByte()
                ' ReadByte returns -1 at the end of the stream.
                If liByte < 0 OrElse liByte = 3 Then Exit Do
                loReply.Add(CByte(liByte))
            Loop
            ' Bytes are decoded only after they are all collected, because one Chinese character
            ' spans several UTF-8 bytes.
            Return Encoding.UTF8.GetString(loReply.ToArray())
        End Using
    End Function

    ''' <summary>The grid's rows, cells tab-separated.</summary>
    Public Function Grid(Optional ByVal poForm As Form = Nothing) As String
        ' Defaults to the main window; the settings test passes a second fmMain instead.
        If poForm Is Nothing Then poForm = Main
        Return OnUi(Main, Function()
                              Dim loGrid As C1FlexGridClassic = CType(Find(poForm, "fgList"), C1FlexGridClassic)
                              Dim loText As New StringBuilder
                              ' Row 0 is skipped as the header, and each row ends with a tab after
                              ' its last cell.
                              For r As Integer = 1 To loGrid.Rows - 1
                                  For c As Integer = 0 To loGrid.Cols - 1
                                      loText.Append(loGrid.TextMatrix(r, c)).Append(vbTab)
                                  Next
                                  loText.AppendLine()
                              Next
                              Return loText.ToString()
                          End Function)
    End Function

    Public Function Log() As String
        Return File.ReadAllText(Path.Combine(Folder, "PayServ2.log"))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        StopStandIn()
    End Sub
End Class

''' <summary>
''' Every class marked Collection("program") shares one ProgramFixture. With parallel runs disabled
''' for the assembly, these classes run one after another against the same window.
''' </summary>
<CollectionDefinition("program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class
