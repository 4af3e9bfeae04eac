' Opens one TCP listener on all local addresses and gives that same listener to each CClientHandle
' worker, each run on its own background thread. RunServ must run first, because StopServ uses the
' worker count and listener it sets.
Imports System.Net
Imports System.Threading


Public Class CServMO
    Private sockServer As System.Net.Sockets.TcpListener

    Private miPortNo As Integer
    Private msUTF8MODE As String
    Private msCntStr As String

    Private Const ENDCHAR As Byte = 3
    Private Const MAX_THREAD As Integer = 20
    Private tHandle(MAX_THREAD) As System.Threading.Thread
    Private oHandle(MAX_THREAD) As CClientHandle
    Private msCntStrMenu As String

    Private miThreadCount As Integer

    Public Sub RunServ(ByVal psPortNo As String, ByVal piServCount As Integer, ByVal psCntStr As String, ByVal psCntStrMenu As String, ByVal psUTF8MODE As String)
        Dim liIndex As Integer

        Try
            ' CInt throws on a non-numeric port, which falls into the catch below.
            miPortNo = CInt(psPortNo)
            msCntStr = psCntStr
            msUTF8MODE = psUTF8MODE
            msCntStrMenu = psCntStrMenu

            sockServer = New System.Net.Sockets.TcpListener(IPAddress.Any, miPortNo)
            sockServer.Start()
        Catch ex As Exception
            bmBase.WriteErr(ex, "RunServ. sockServ.Start")
            ' Without a listening socket, no workers are started; the caller gets the error.
            Throw
        End Try

        ' For example, a request for 50 workers starts 20, and zero or a negative count starts
        ' none.
        If piServCount > MAX_THREAD Then
            miThreadCount = MAX_THREAD
        Else
            miThreadCount = piServCount
        End If

        Try
            For liIndex = 0 To miThreadCount - 1
                Dim lsID As String
                ' IDs run ID_0, ID_1 and so on, matching the array slot.
                lsID = "ID_" & liIndex
                oHandle(liIndex) = New CClientHandle(Me.sockServer, miPortNo, lsID, msUTF8MODE)
                tHandle(liIndex) = New System.Threading.Thread(AddressOf oHandle(liIndex).RunHandle)
                tHandle(liIndex).IsBackground = True
                tHandle(liIndex).Start()
            Next
        Catch ex As Exception
            ' Workers started before a failure keep running, and the error is only logged.
            bmBase.WriteErr(ex, "RunServ. starthandle")
        End Try
    End Sub

    Public Sub StopServ()
        Try

            ' Only slots 0 to miThreadCount - 1 are touched, and threads are not joined.
            For liIndex As Integer = 0 To miThreadCount - 1
                oHandle(liIndex).Dispose()

                tHandle(liIndex) = Nothing
            Next
            sockServer.Stop()
        Catch ex As Exception
            ' Errors are logged and swallowed, so StopServ never throws.
            bmBase.ErrorSave("StopServer", "")
        End Try

    End Sub
End Class
