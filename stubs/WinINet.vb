Option Compare Text
' Stand-in for WinINet's FTP functions (wininet.dll can't be had here), as FitsFTP calls them.
' It does real FTP through the framework's FtpWebRequest: a handle stands for a session, a
' connection (server, login, passive or active mode, current folder) or a find (names left).
Imports System.IO
Imports System.Net

Public Module WinINet
    Public Const INTERNET_DEFAULT_FTP_PORT As Integer = 21
    Public Const INTERNET_SERVICE_FTP As Integer = 1
    Public Const INTERNET_FLAG_PASSIVE As Integer = &H8000000
    Public Const INTERNET_FLAG_RELOAD As Integer = &H80000000
    Public Const FTP_TRANSFER_TYPE_BINARY As Integer = 2
    Public Const FILE_ATTRIBUTE_NORMAL As Integer = &H80
    Public Const MAX_PATH As Integer = 260

    Public Structure WIN32_FIND_DATA
        Public cFileName As String
    End Structure

    Private Class FtpConnection
        Public Server As String
        Public Login As NetworkCredential
        Public Passive As Boolean
        Public Folder As String = "/"
    End Class

    Private ReadOnly moHandles As New Dictionary(Of Integer, Object)
    Private miLastHandle As Integer
    <ThreadStatic> Private msLastResponse As String

    Private Function NewHandle(ByVal poItem As Object) As Integer
        SyncLock moHandles
            miLastHandle += 1
            moHandles(miLastHandle) = poItem
            Return miLastHandle
        End SyncLock
    End Function

    Private Function Item(ByVal phHandle As Integer) As Object
        SyncLock moHandles
            Item = Nothing
            moHandles.TryGetValue(phHandle, Item)
        End SyncLock
    End Function

    ''' <summary>
    ''' Runs one FTP command on psPath (see RemotePath) and
    ''' returns the text the server sent, or Nothing when it failed. psLocal is the file that an
    ''' upload sends or a download writes.
    ''' </summary>
    Private Function Ask(ByVal phConnect As Integer, ByVal psPath As String, ByVal psMethod As String,
                         Optional ByVal psLocal As String = Nothing, Optional ByVal psRenameTo As String = Nothing) As String
        Dim loConn As FtpConnection = TryCast(Item(phConnect), FtpConnection)
        If loConn Is Nothing Then Return Nothing
        Try
            Dim loReq As FtpWebRequest = CType(WebRequest.Create(loConn.Server & RemotePath(loConn, psPath)), FtpWebRequest)
            loReq.Method = psMethod
            loReq.Credentials = loConn.Login
            loReq.UsePassive = loConn.Passive
            ' Transfers are always binary: the flags of FtpPutFile and FtpGetFile are ignored,
            ' whereas WinINet honours an ASCII transfer type.
            loReq.UseBinary = True
            ' Each command opens and closes its own FTP connection and logs in again, whereas
            ' WinINet keeps one session open per connection handle.
            loReq.KeepAlive = False
            If psRenameTo IsNot Nothing Then loReq.RenameTo = psRenameTo
            If psMethod = WebRequestMethods.Ftp.UploadFile Then
                Dim lbData As Byte() = File.ReadAllBytes(psLocal)
                Using loOut As Stream = loReq.GetRequestStream()
                    loOut.Write(lbData, 0, lbData.Length)
                End Using
            End If
            Dim lsText As String = ""
            Using loResp As FtpWebResponse = CType(loReq.GetResponse(), FtpWebResponse)
                Using loIn As Stream = loResp.GetResponseStream()
                    If psMethod = WebRequestMethods.Ftp.DownloadFile Then
                        Using loFile As FileStream = File.Create(psLocal)
                            loIn.CopyTo(loFile)
                        End Using
                    Else
                        lsText = New StreamReader(loIn).ReadToEnd()
                    End If
                End Using
                msLastResponse = loResp.StatusDescription
            End Using
            Return lsText
        Catch ex As WebException
            Dim loResp As FtpWebResponse = TryCast(ex.Response, FtpWebResponse)
            msLastResponse = If(loResp Is Nothing, ex.Message, loResp.StatusDescription)
            Return Nothing
        End Try
    End Function

    ''' <summary>psPath from the connection's folder, unless it starts with /.</summary>
    Private Function RemotePath(ByVal poConn As FtpConnection, ByVal psPath As String) As String
        If psPath.StartsWith("/") Then Return psPath
        Return poConn.Folder.TrimEnd("/"c) & "/" & psPath
    End Function

    Public Function InternetOpen(ByVal psAgent As String, ByVal piAccessType As Integer, ByVal psProxyName As String,
                                 ByVal psProxyBypass As String, ByVal piFlags As Integer) As Integer
        ' Access type, proxy settings and flags are ignored and this never fails, unlike WinINet's
        ' InternetOpen, which can return 0.
        Return NewHandle(psAgent)
    End Function

    ''' <summary>Logs in to the server; 0 when it can't be reached or refuses the login.</summary>
    Public Function InternetConnect(ByVal phInternet As Integer, ByVal psServer As String, ByVal piPort As Integer,
                                    ByVal psUser As String, ByVal psPassword As String, ByVal piService As Integer,
                                    ByVal piFlags As Integer, ByVal piContext As Integer) As Integer
        If Item(phInternet) Is Nothing Then Return 0
        Dim loConn As New FtpConnection With {
            .Server = "ftp://" & psServer & ":" & piPort,
            .Login = New NetworkCredential(psUser, psPassword),
            .Passive = (piFlags And INTERNET_FLAG_PASSIVE) <> 0}
        Dim lhConnect As Integer = NewHandle(loConn)
        If Ask(lhConnect, "/", WebRequestMethods.Ftp.ListDirectory) Is Nothing Then
            InternetCloseHandle(lhConnect)
            Return 0
        End If
        Return lhConnect
    End Function

    Public Function InternetCloseHandle(ByVal phHandle As Integer) As Boolean
        SyncLock moHandles
            ' Only this handle is dropped; WinINet also closes the handles opened under it, but
            ' here a connection or find handle stays usable after its session handle is closed.
            Return moHandles.Remove(phHandle)
        End SyncLock
    End Function

    ''' <summary>The server's last reply on this thread; a short buffer gets the length it needs.</summary>
    Public Function InternetGetLastResponseInfo(ByRef piError As Integer, ByRef psBuffer As String, ByRef piBufferLength As Integer) As Boolean
        Dim lsReply As String = msLastResponse & ""
        piError = 0
        If piBufferLength <= lsReply.Length Then
            piBufferLength = lsReply.Length + 1
            Return False
        End If
        psBuffer = lsReply
        piBufferLength = lsReply.Length
        Return True
    End Function

    Public Function FtpSetCurrentDirectory(ByVal phConnect As Integer, ByVal psDir As String) As Boolean
        Dim loConn As FtpConnection = TryCast(Item(phConnect), FtpConnection)
        If loConn Is Nothing Then Return False
        Dim lsFolder As String = New Uri("ftp://host" & RemotePath(loConn, psDir).TrimEnd("/"c) & "/").AbsolutePath
        If Ask(phConnect, lsFolder, WebRequestMethods.Ftp.ListDirectory) Is Nothing Then Return False
        ' The folder is only remembered on this side after a listing shows it exists; nothing like
        ' a CWD stays on the server, since each later command starts a new connection.
        loConn.Folder = lsFolder
        Return True
    End Function

    Public Function FtpCreateDirectory(ByVal phConnect As Integer, ByVal psDir As String) As Boolean
        Return Ask(phConnect, psDir, WebRequestMethods.Ftp.MakeDirectory) IsNot Nothing
    End Function

    Public Function FtpRenameFile(ByVal phConnect As Integer, ByVal psExisting As String, ByVal psNew As String) As Boolean
        Return Ask(phConnect, psExisting, WebRequestMethods.Ftp.Rename, Nothing, psNew) IsNot Nothing
    End Function

    Public Function FtpPutFile(ByVal phConnect As Integer, ByVal psLocalFile As String, ByVal psRemoteFile As String,
                               ByVal piFlags As Integer, ByVal piContext As Integer) As Boolean
        Return Ask(phConnect, psRemoteFile, WebRequestMethods.Ftp.UploadFile, psLocalFile) IsNot Nothing
    End Function

    Public Function FtpGetFile(ByVal phConnect As Integer, ByVal psRemoteFile As String, ByVal psNewFile As String,
                               ByVal pbFailIfExists As Boolean, ByVal piAttributes As Integer, ByVal piFlags As Integer,
                               ByVal piContext As Integer) As Boolean
        If pbFailIfExists AndAlso File.Exists(psNewFile) Then Return False
        Return Ask(phConnect, psRemoteFile, WebRequestMethods.Ftp.DownloadFile, psNewFile) IsNot Nothing
    End Function

    ''' <summary>
    ''' Lists the folder of psSearch and keeps the names that match its last part (* and ?);
    ''' 0 when none does.
    ''' </summary>
    Public Function FtpFindFirstFile(ByVal phConnect As Integer, ByVal psSearch As String, ByRef poFindData As WIN32_FIND_DATA,
                                     ByVal piFlags As Integer, ByVal piContext As Integer) As Integer
        Dim liSlash As Integer = InStrRev(psSearch, "/")
        Dim lsMask As String = Mid(psSearch, liSlash + 1).Replace("[", "[[]").Replace("#", "[#]")
        Dim lsList As String = Ask(phConnect, Strings.Left(psSearch, liSlash), WebRequestMethods.Ftp.ListDirectory)
        If lsList Is Nothing Then Return 0
        Dim loNames As New Queue(Of String)
        For Each lsName As String In lsList.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            lsName = Mid(lsName, InStrRev(lsName, "/") + 1)
            If lsName Like lsMask Then loNames.Enqueue(lsName)
        Next
        If loNames.Count = 0 Then Return 0
        ' Only the file name is filled, from a plain name listing; WinINet's find data also
        ' carries attributes, size and times.
        poFindData.cFileName = loNames.Dequeue()
        Return NewHandle(loNames)
    End Function

    ''' <summary>The next name of the find; with none left, False and cFileName "".</summary>
    Public Function InternetFindNextFile(ByVal phFind As Integer, ByRef poFindData As WIN32_FIND_DATA) As Boolean
        Dim loNames As Queue(Of String) = TryCast(Item(phFind), Queue(Of String))
        If loNames Is Nothing OrElse loNames.Count = 0 Then
            poFindData.cFileName = ""
            Return False
        End If
        poFindData.cFileName = loNames.Dequeue()
        Return True
    End Function
End Module
