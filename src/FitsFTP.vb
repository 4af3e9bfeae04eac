' Wraps the WinINet FTP API to connect to one server, change directory, upload, list, download,
' create directories and rename remote files. Connection settings come from the registry through
' GetSetting or from constructor arguments. Open must run first: it creates the two handles held
' in the private fields, and every other method passes the connection handle to WinINet. The
' listing and download methods walk FtpFindFirstFile and InternetFindNextFile results, then Close
' and reopen the session. Failures return False and leave text in ErrorMesssage, which is also
' passed to WriteLog. Option Compare Text makes every = and InStr comparison in this file
' case-insensitive, so "y" matches "Y".
Option Compare Text
Imports System.Runtime.InteropServices
Imports System.IO
Public Class FitsFTP
    Property RemoteHost As String = ""
    Property RemoteUser As String = ""
    Property RemotePwd As String = ""
    Property PassiveMode As Boolean = False
    ''' <summary>
    ''' Zero means no port was configured; Open then uses INTERNET_DEFAULT_FTP_PORT.
    ''' </summary>
    Property RemotePort As Integer = 0
    ''' <summary>
    ''' Holds the text of the most recent failure. Each failing call overwrites it, and a successful
    ''' call does not clear it, so read it only after a method has returned False.
    ''' </summary>
    Property ErrorMesssage As String = ""
    Property SendDir As String = ""
    Property GetDir As String = ""
    ''' <summary>
    ''' Set by Open and passed to every FTP call, so no other method works until Open has succeeded.
    ''' </summary>
    Private mhConnection As Integer    'Handle of the FTP Connection
    Private mhInternet As Long        'Handle of the Internet Connection, released by Close
    ''' <summary>
    ''' Loads the host, user, password, directories and port from the "FTP" section of the
    ''' "BKSendBHQ" registry settings. The passive flag is read from a different application and
    ''' section.
    ''' </summary>
    Sub New()
        RemoteHost = GetSetting("BKSendBHQ", "FTP", "FtpHostIP", "")
        RemoteUser = GetSetting("BKSendBHQ", "FTP", "FtpUserName", "")
        RemotePwd = GetSetting("BKSendBHQ", "FTP", "FtpPassword", "")
        SendDir = GetSetting("BKSendBHQ", "FTP", "SendDir", "")
        GetDir = GetSetting("BKSendBHQ", "FTP", "GetDir", "")
        ' An empty setting leaves RemotePort at 0. Any other value is converted implicitly to
        ' Integer.
        Dim ls = GetSetting("BKSendBHQ", "FTP", "FtpPort", "")
        If ls <> "" Then
            RemotePort = ls
        End If
        ls = GetSetting("BK3", "BKSendBHQ", "chkPassiveMode", "")
        If ls = "Y" Then
            PassiveMode = True
        Else
            PassiveMode = False
        End If
    End Sub
    ''' <summary>
    ''' Uses explicit host and credentials, and SendDir and GetDir stay empty. The passive mode is
    ''' "Y" or "N", and any other value falls back to the registry flag. The port is applied only
    ''' when it is non-empty and BMBase.ValFS gives a positive value.
    ''' </summary>
    Sub New(psHost As String, psUser As String, psPwd As String, Optional psPassiveMode As String = "", Optional psPort As String = "")
        RemoteHost = psHost
        RemoteUser = psUser
        RemotePwd = psPwd
        If psPassiveMode = "Y" Then
            PassiveMode = True
        ElseIf psPassiveMode = "N" Then
            PassiveMode = False
        Else
            If GetSetting("BK3", "BKSendBHQ", "chkPassiveMode", "") = "Y" Then
                PassiveMode = True
            Else
                PassiveMode = False
            End If
        End If
        If psPort <> "" And BMBase.ValFS(psPort) > 0 Then
            RemotePort = psPort
        End If
    End Sub
    ''' <summary>
    ''' Opens the WinINet session, validates the host and user, then logs in. It returns True only
    ''' when execution reaches the final assignment, so any early Return reports failure.
    ''' </summary>
    Function Open() As Boolean
        On Error GoTo ErrorHandler
        Open = False
        Dim Retval As Boolean        'Return Value from functions
        Dim port As Integer
        Dim nAccessType As Integer = 1

        'Open the Internet
        mhInternet = InternetOpen("WININET",
                                  nAccessType,
                                  vbNullString,
                                  vbNullString,
                                  0)

        ' The internet handle is created before the host and user checks. If a check fails, that
        ' handle stays open until Close is called.
        If mhInternet = 0 Then  'Couldn't Open Connection
            ErrorMesssage = BMBase._T("無法開啟連線", "")
            WriteLog(ErrorMesssage)
            Return Open
        End If

        If RemoteHost = "" Then
            ErrorMesssage = BMBase._T("沒有設定FTP主機", "")
            WriteLog(ErrorMesssage)
            Return Open
        End If
        If RemoteUser = "" Then
            ErrorMesssage = BMBase._T("沒有設定FTP登入帳號", "")
            WriteLog(ErrorMesssage)
            Return Open
        End If

        ' For example, RemotePort 0 connects on the default FTP port, while RemotePort 2121
        ' connects on 2121.
        If RemotePort = 0 Then
            port = INTERNET_DEFAULT_FTP_PORT
        Else
            port = RemotePort
        End If
        ' INTERNET_FLAG_PASSIVE makes the client open the data connections, which is the mode the
        ' registry or constructor chose. Passing 0 uses active mode.
        If PassiveMode Then
            mhConnection = InternetConnect(mhInternet,
                                           RemoteHost,
                                           port,
                                           RemoteUser,
                                           RemotePwd,
                                           INTERNET_SERVICE_FTP,
                                           INTERNET_FLAG_PASSIVE,
                                           0)
        Else
            mhConnection = InternetConnect(mhInternet,
                                           RemoteHost,
                                           port,
                                           RemoteUser,
                                           RemotePwd,
                                           INTERNET_SERVICE_FTP,
                                           0,
                                           0)
        End If

        ' A zero handle means the login or connection failed. The message names the host and user
        ' for the log.
        If mhConnection = 0 Then  'Couldn't make Connection
            ErrorMesssage = BMBase._T("無法登入FTP", "") & ":" & RemoteHost & "/" & RemoteUser
            WriteLog(ErrorMesssage)
            Return Open
        End If
        Open = True
        Exit Function
' Records the error and resumes at the statement after the failing one, so the function keeps
' running.
ErrorHandler:
        ErrorSave("FitsFTP.Open", "")
        Resume Next
    End Function
    ''' <summary>
    ''' Closes the FTP connection before its parent internet handle. Errors are ignored so it can be
    ''' called even if Open never succeeded.
    ''' </summary>
    Sub Close()
        On Error Resume Next
        If mhConnection <> 0 Then
            InternetCloseHandle(mhConnection)
        End If
        If mhInternet <> 0 Then
            InternetCloseHandle(mhInternet)
        End If
    End Sub
    ''' <summary>
    ''' Changes the remote working directory on the current connection. The path is relative to the
    ''' session's current directory on the server.
    ''' </summary>
    Function ChDir(ByVal psDir As String) As Boolean
        On Error GoTo ErrorHandler
        ChDir = False
        Dim Retval As Boolean        'Return Value from functions
        'Chage the FTP directory
        Retval = FtpSetCurrentDirectory(mhConnection, psDir)
        If Retval = False Then   'Couldn't change Directory
            ErrorMesssage = BMBase._T("無法CD到下載目錄", "") & ":" & psDir
            WriteLog(ErrorMesssage)
            Return ChDir
        End If
        ChDir = True
        Exit Function
ErrorHandler:
        ErrorSave("FitsFTP.ChDir", "")
        Resume Next
    End Function
    ''' <summary>
    ''' Uploads one local file in binary mode. It treats the transfer as successful only when the
    ''' server's last reply contains 226, the FTP "transfer complete" code, and not merely when
    ''' FtpPutFile returns nonzero.
    ''' </summary>
    Function PutFile(psLocalFile As String, psRemoteFile As String, Optional ByRef psErrMsg As String = "") As Boolean
        On Error GoTo ErrorHandler
        PutFile = False
        Dim Retval As Boolean
        Dim Ret As Integer
        ' The local file is checked first, so a missing file fails without contacting the server.
        If FileExists(psLocalFile) = False Then
            ErrorMesssage = BMBase._T("檔案找不到", "") & ":" & psLocalFile
            psErrMsg = ErrorMesssage
            WriteLog(ErrorMesssage)
            Return PutFile
        End If

        Ret = FtpPutFile(mhConnection, psLocalFile, psRemoteFile,
                    FTP_TRANSFER_TYPE_BINARY Or INTERNET_FLAG_RELOAD, 0)
        Dim lpdwLastResponseInfo As Integer
        Dim lpszLastResponseBuffer As String = ""
        Dim lpdwLastResponseBufferLength As Integer = 0
        ' The first call, with a zero length, only reports the buffer size needed. The string is
        ' then filled with that many null characters and the call is repeated to receive the reply
        ' text.
        InternetGetLastResponseInfo(lpdwLastResponseInfo, lpszLastResponseBuffer, lpdwLastResponseBufferLength)
        lpszLastResponseBuffer = New String(ControlChars.NullChar, lpdwLastResponseBufferLength)
        InternetGetLastResponseInfo(lpdwLastResponseInfo, lpszLastResponseBuffer, lpdwLastResponseBufferLength)
        ' For example, a nonzero Ret with a reply lacking "226" is forced to 0 and reported as an
        ' upload failure.
        If InStr(lpszLastResponseBuffer, "226") < 1 Then
            Ret = 0
        End If
        If Ret = 0 Then
            ErrorMesssage = BMBase._T("上傳失敗", "") & ":" & Ret
            psErrMsg = ErrorMesssage
            WriteLog(ErrorMesssage)
            Return PutFile
        End If
        PutFile = True
        Exit Function
ErrorHandler:
        ErrorSave("FitsFTP.PutFile", "")
        ErrorMesssage = Err.Description
        Resume Next
    End Function
    ''' <summary>
    ''' Appends the remote names that match the pattern to a list the caller supplies. Existing
    ''' entries are kept.
    ''' </summary>
    Function ListFile(ByVal psPattern As String, ByRef pFileList As List(Of String), Optional ByRef psErrMsg As String = "") As Boolean
        On Error GoTo ErrorHandler
        Dim Retval As Boolean        'Return Value from functions
        Dim qfind As Boolean
        Dim qfile As String = ""
        Dim qrelease As String = ""
        ListFile = False
        Dim hWinInet As Integer
        Dim Ret As Integer

        Dim dirInfo As WIN32_FIND_DATA
        dirInfo = New WIN32_FIND_DATA
        ' The name field is pre-filled to MAX_PATH characters so the API has room to write a full
        ' file name.
        dirInfo.cFileName = New String(ControlChars.NullChar, MAX_PATH)

        hWinInet = FtpFindFirstFile(mhConnection, psPattern, _
                dirInfo, 0, 0)
        ' A zero find handle covers both "no match" and an error. Both return True with the list
        ' unchanged.
        If hWinInet = 0 Then
            ListFile = True
            Exit Function
        End If

        Dim i As Long = 0
        Dim lsRet As String = dirInfo.cFileName
        ' The loop ends on an empty name, not on the return value of InternetFindNextFile. The
        ' name field is therefore blanked before each call, so a failed call cannot repeat the
        ' previous entry.
        Do While Not lsRet = ""
            pFileList.Add(lsRet)
            dirInfo.cFileName = New String(ControlChars.NullChar, MAX_PATH)
            Ret = InternetFindNextFile(hWinInet, dirInfo)
            lsRet = dirInfo.cFileName
        Loop
        ListFile = True
        ' WinINet allows only one find enumeration per FTP session. Reopening releases it, but the
        ' new session starts in the login directory, so an earlier ChDir no longer applies.
        Close()
        Open()
        Exit Function
ErrorHandler:
        ErrorProc("ListFile")
        Resume Next
    End Function
    ''' <summary>
    ''' Returns the FtpCreateDirectory result directly. It sets no ErrorMesssage on failure.
    ''' </summary>
    Function MKDir(psDirName As String) As Boolean
        On Error GoTo ErrorHandler
        Dim Retval As Boolean        'Return Value from functions
        Dim qfind As Boolean
        Dim qfile As String = ""
        Dim qrelease As String = ""
        MKDir = FtpCreateDirectory(mhConnection, psDirName)
        Exit Function
ErrorHandler:
        ErrorSave("FitsFTP.MKDir", "")
        Resume Next
    End Function
    ''' <summary>
    ''' Renames or moves a remote file on the current connection and returns the API result
    ''' unchanged.
    ''' </summary>
    Function ReNameFile(psFileName As String, psNewName As String) As Boolean
        On Error GoTo ErrorHandler
        Dim Retval As Boolean        'Return Value from functions
        Dim qfind As Boolean
        Dim qfile As String = ""
        Dim qrelease As String = ""
        ReNameFile = FtpRenameFile(mhConnection, psFileName, psNewName)
        Exit Function
ErrorHandler:
        ErrorSave("FitsFTP.ReNameFile", "")
        Resume Next
    End Function
    ''' <summary>
    ''' Downloads files in binary mode into psLocalDir, overwriting existing local files because
    ''' fFailIfExists is False.
    ''' </summary>
    Function GetFile(psLocalDir As String, ByVal psPattern As String, Optional ByRef pFileList As List(Of String) = Nothing, Optional ByRef psErrMsg As String = "") As Boolean
        On Error GoTo ErrorHandler
        GetFile = False
        Dim qfind As Boolean
        Dim Ret As Integer
        Dim hWinInet As Integer
        Dim lsLocalFile As String
        Dim lsRemoteFile As String
        ' A pattern without * or ? is fetched as one named file. This path skips the IsPathInDir
        ' check, the list, and the Close and Open.
        If InStr(psPattern, "*") < 1 And InStr(psPattern, "?") < 1 Then
            lsRemoteFile = psPattern
            lsLocalFile = psLocalDir & "\" & lsRemoteFile
            Ret = FtpGetFile(mhConnection, lsRemoteFile,
                        lsLocalFile, False, FILE_ATTRIBUTE_NORMAL,
                        FTP_TRANSFER_TYPE_BINARY Or INTERNET_FLAG_RELOAD, 0)
            GetFile = Ret <> 0
            Exit Function
        End If

        Dim dirInfo As WIN32_FIND_DATA
        dirInfo = New WIN32_FIND_DATA
        dirInfo.cFileName = New String(ControlChars.NullChar, MAX_PATH)

        hWinInet = FtpFindFirstFile(mhConnection, psPattern, dirInfo, 0, 0)
        ' No match returns False with a message, unlike ListFile, which treats no match as
        ' success.
        If hWinInet = 0 Then
            ErrorMesssage = BMBase._T("沒有下載檔案", "") & ".."
            psErrMsg = ErrorMesssage
            WriteLog(ErrorMesssage)
            Exit Function
        End If

        Dim i As Long = 0
        Dim lsName As String = ""
        Dim lsRet As String = dirInfo.cFileName
        Do While Not lsRet = ""
            lsLocalFile = psLocalDir & "\" & lsRet
            ' Server-supplied names could contain "..". A name that would land outside psLocalDir
            ' is skipped and logged instead of written.
            If IsPathInDir(psLocalDir, lsLocalFile) Then
                ' The local path is added before the download is attempted. It is added even if
                ' FtpGetFile then fails, because Ret is not checked.
                If pFileList Is Nothing Then
                Else
                    pFileList.Add(lsLocalFile)
                End If
                Ret = FtpGetFile(mhConnection, lsRet,
                            lsLocalFile, False, FILE_ATTRIBUTE_NORMAL,
                            FTP_TRANSFER_TYPE_BINARY Or INTERNET_FLAG_RELOAD, 0)
            Else
                ErrorMesssage = BMBase._T("無法下載檔案", "") & lsRet
                WriteLog(ErrorMesssage)
            End If
            dirInfo.cFileName = New String(ControlChars.NullChar, MAX_PATH)
            qfind = InternetFindNextFile(hWinInet, dirInfo)
            lsRet = dirInfo.cFileName
        Loop
        ' The session is reset for the same reason as in ListFile. The function returns True even
        ' if some individual downloads failed.
        Close()
        Open()
        GetFile = True
        Exit Function
ErrorHandler:
        ErrorSave("FitsFTP.GetFile:" & psPattern, "")
        ErrorMesssage = Err.Description
        Resume Next
    End Function
    ''' <summary>
    ''' Works like GetFile, but each file that downloads successfully is renamed on the server. This
    ''' lets a later call with the same pattern skip files already fetched.
    ''' </summary>
    Function GetRenameFile(psLocalDir As String, ByVal psPattern As String, Optional ByRef pFileList As List(Of String) = Nothing, Optional ByRef psErrMsg As String = "") As Boolean
        On Error GoTo ErrorHandler
        GetRenameFile = False
        Dim qfind As Boolean
        Dim Ret As Integer
        Dim hWinInet As Integer
        Dim lsLocalFile As String
        Dim lsRemoteFile As String
        If InStr(psPattern, "*") < 1 And InStr(psPattern, "?") < 1 Then
            lsRemoteFile = psPattern
            lsLocalFile = psLocalDir & "\" & lsRemoteFile
            Ret = FtpGetFile(mhConnection, lsRemoteFile,
                        lsLocalFile, False, FILE_ATTRIBUTE_NORMAL,
                        FTP_TRANSFER_TYPE_BINARY Or INTERNET_FLAG_RELOAD, 0)
            GetRenameFile = Ret <> 0
            Exit Function
        End If

        Dim dirInfo As WIN32_FIND_DATA
        dirInfo = New WIN32_FIND_DATA
        dirInfo.cFileName = New String(ControlChars.NullChar, MAX_PATH)

        hWinInet = FtpFindFirstFile(mhConnection, psPattern, dirInfo, 0, 0)
        If hWinInet = 0 Then
            ErrorMesssage = BMBase._T("沒有下載檔案", "") & ".."
            psErrMsg = ErrorMesssage
            WriteLog(ErrorMesssage)
            Exit Function
        End If

        Dim i As Long = 0
        Dim lsName As String = ""
        Dim lsRet As String = dirInfo.cFileName
        Do While Not lsRet = ""
            Dim bRet As Boolean
            Dim lsOld = lsRet
            lsLocalFile = psLocalDir & "\" & lsRet
            If IsPathInDir(psLocalDir, lsLocalFile) Then
                bRet = FtpGetFile(mhConnection, lsRet,
                            lsLocalFile, False, FILE_ATTRIBUTE_NORMAL,
                            FTP_TRANSFER_TYPE_BINARY Or INTERNET_FLAG_RELOAD, 0)
            Else
                bRet = False
            End If
            ' Only successful downloads reach the list and the rename. A skipped or failed file
            ' stays on the server under its old name.
            If bRet = False Then
                ErrorMesssage = BMBase._T("無法下載檔案", "") & lsRet
                WriteLog(ErrorMesssage)
            Else
                If pFileList Is Nothing Then
                Else
                    pFileList.Add(lsLocalFile)
                End If
                ' The new remote name is the original name with its extension, as returned by
                ' BMBase.GetFileNameNoExt, followed by ".OK".
                Dim lsNew As String = BMBase.GetFileNameNoExt(lsOld) & ".OK"
                bRet = FtpRenameFile(mhConnection, lsOld, lsNew)
                If bRet = False Then
                    ErrorMesssage = BMBase._T("檔案Rename失敗", "") & lsOld
                    WriteLog(ErrorMesssage)
                End If
            End If
            dirInfo.cFileName = New String(ControlChars.NullChar, MAX_PATH)
            qfind = InternetFindNextFile(hWinInet, dirInfo)
            lsRet = dirInfo.cFileName
        Loop
        ' After the loop the session is closed and reopened so the next find can run, then the
        ' function returns True.
        Close()
        Open()
        GetRenameFile = True
        Exit Function
ErrorHandler:
        ErrorSave("FitsFTP.GetRenameFile:" & psPattern, "")
        ErrorMesssage = Err.Description
        Resume Next
    End Function
    ''' <summary>
    ''' Resolves both paths and accepts the file only when it lies strictly below the directory. For
    ''' example, with psDir "C:\in", the name "a.txt" gives "C:\in\a.txt" and passes. The name
    ''' "..\x.txt" gives "C:\x.txt" and fails. The name "." resolves to "C:\in", which is shorter
    ''' than "C:\in\" and fails.
    ''' </summary>
    Private Function IsPathInDir(psDir As String, psFile As String) As Boolean
        Try
            ' The trailing separator stops a sibling such as "C:\inbox" from matching the prefix
            ' "C:\in".
            Dim lsBase As String = Path.GetFullPath(psDir & "\")
            Dim lsFull As String = Path.GetFullPath(psFile)
            ' Invalid path characters make GetFullPath throw, and the Catch turns that into a
            ' rejection.
            Return lsFull.Length > lsBase.Length AndAlso lsFull.StartsWith(lsBase, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function
End Class
