Option Compare Text
Imports System
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' Each instance is one worker for a shared TcpListener. RunHandle accepts a client, reads one
''' request that ends in byte 3, and routes it by its 4-character system code and 6-character
''' command to the LINE Pay or JKOS handlers. It then writes back one reply framed the same way. All
''' settings are read once in the constructor from the INI through bmBase, so an INI change takes
''' effect only in a new instance.
''' </summary>
Public Class CClientHandle
    Implements IDisposable

    Private Const Version As String = "1.0"
    Private msURL As String = ""
    Private miPortNo As Integer
    ''' <summary>
    ''' When set to "Y", requests are decoded and replies encoded as UTF-8. Any other value uses the
    ''' system default code page in both directions.
    ''' </summary>
    Private msUTF8MODE As String
    Private sockServer As System.Net.Sockets.TcpListener
    Private sockClient As System.Net.Sockets.TcpClient
    ''' <summary>
    ''' Frame terminator in both directions: requests are read until this byte appears, and
    ''' SendMessage appends it to every reply.
    ''' </summary>
    Private Const ENDCHAR As Byte = &H3
    ''' <summary>
    ''' Names the log and error files and prefixes every log line. MsgLPAY_PAYAMT also turns it into
    ''' a default device ID.
    ''' </summary>
    Private msThreadID As String
    Private msLogFile As String
    Private msErrFile As String
    Private mbHoldOrder As Boolean '有傳出單號就要先持有
    Private Const RECORD_END As String = ";" '筆數結束字元
    Private msTCPPWD As String = ""
    ''' <summary>
    ''' msChannelID and msChannelSecret are the default LINE Pay credentials. msLPAY_CUST equal to
    ''' "SE" makes LPAY_Post pick from the per-branch pairs declared below instead.
    ''' </summary>
    Private msChannelID As String, msChannelSecret As String, msLPAY_CUST As String
    ''' <summary>
    ''' Per-branch LINE Pay channel IDs, with their secrets on the next line, chosen in LPAY_Post by
    ''' the first two characters of the device ID.
    ''' </summary>
    Private msChannel05 As String, msChannel02 As String, msChannel12 As String, msChannel19 As String
    Private msSecret05 As String, msSecret02 As String, msSecret12 As String, msSecret19 As String
    ''' <summary>
    ''' JKOS settings: the merchant ID sent in every request, the base URL that endpoint names are
    ''' appended to, the key appended before hashing in SPAY_GetSHA, and the folder that receives
    ''' the .out notice files.
    ''' </summary>
    Private msMerchantID As String = ""
    Private msSPAY_URL As String = ""
    Private msMerchantKey As String = ""
    Private msJKOSPath As String = ""

    ''' <summary>
    ''' Raised synchronously on the RunHandle thread when a client connects and when a reply's
    ''' result code does not start with "00", so a slow handler delays that client's reply.
    ''' </summary>
    Public Event Notify(ByVal psMessage As String)

    ''' <summary>
    ''' Only stores the listener and reads settings; no socket is used until RunHandle runs. The log
    ''' and error file names come from psID, so two workers given the same ID write to the same
    ''' files.
    ''' </summary>
    Public Sub New(ByVal psockServer As System.Net.Sockets.TcpListener,
         ByVal piPortNo As Integer,
         ByVal psID As String,
         ByVal psUTF8MODE As String)
        miPortNo = piPortNo
        sockServer = psockServer
        msThreadID = psID
        Me.msUTF8MODE = psUTF8MODE
        '設定LOG路徑
        Dim lsPath As String
        ' Log and error files sit next to the executable, one pair per thread ID.
        lsPath = Application.StartupPath
        msLogFile = lsPath & "\" & msThreadID & "_Log.txt"
        msErrFile = lsPath & "\" & msThreadID & "_Err.txt"
        bmBase.ClearFile(msLogFile, 512)
        bmBase.ClearFile(msErrFile, 512)

        '傳票加密用
        Dim lsPWD As String
        ' An empty INI value falls back to the built-in default below.
        lsPWD = bmBase.getIni(bmBase.gINIFile, "PARAM", "TCPPWD")
        If lsPWD = "" Then
            msTCPPWD = "1111"
        Else
            msTCPPWD = lsPWD
        End If

        '取連線網址
        msURL = bmBase.getIni("WEBURL")
        ' The LINE Pay base URL is looked up with the one-argument getIni first, then in the LPAY
        ' section, then set to the sandbox address. MsgLPAY_PAYAMT's endpoint paths are appended
        ' directly to it.
        If msURL = "" Then
            '同時也可在LPAY區段設定
            msURL = bmBase.getIni("LPAY", "WEBURL")
        End If
        If msURL = "" Then
            'SandBox
            msURL = "https://sandbox-api-pay.line.me/v2/payments"
        End If
        bmBase.WriteLog(msThreadID & "WEBURL: " & msURL, msLogFile)
        ' Channel ID and secret use the same two-step lookup as the URL before falling back to
        ' built-in values.
        msChannelID = bmBase.getIni("ChannelID")
        If msChannelID = "" Then msChannelID = bmBase.getIni("LPAY", "ChannelID")
        msChannelSecret = bmBase.getIni("ChannelSecret")
        If msChannelSecret = "" Then msChannelSecret = bmBase.getIni("LPAY", "ChannelSecret")
        '預設Sandbox
        If msChannelID = "" Then msChannelID = "YOUR_CHANNEL_ID"
        If msChannelSecret = "" Then msChannelSecret = "YOUR_CHANNEL_SECRET"
        '2018-12-04
        msLPAY_CUST = bmBase.getIni("LPAY_CUST")
        bmBase.WriteLog(msThreadID & "LPAY_CUST: " & msLPAY_CUST, msLogFile)
        If msLPAY_CUST = "SE" Then
            msChannel02 = bmBase.getIni("Channel02")
            msChannel05 = bmBase.getIni("Channel05")
            msChannel12 = bmBase.getIni("Channel12")
            msChannel19 = bmBase.getIni("Channel19")
            msSecret02 = bmBase.getIni("Secret02")
            msSecret05 = bmBase.getIni("Secret05")
            msSecret12 = bmBase.getIni("Secret12")
            msSecret19 = bmBase.getIni("Secret19")
            bmBase.WriteLog(msThreadID & "Channel02: " & msChannel02, msLogFile)
            bmBase.WriteLog(msThreadID & "Channel05: " & msChannel05, msLogFile)
            bmBase.WriteLog(msThreadID & "Channel12: " & msChannel12, msLogFile)
            bmBase.WriteLog(msThreadID & "Channel19: " & msChannel19, msLogFile)
            ' A secret is logged as "****" when set and as empty when not, so the log shows
            ' whether each is configured without its value.
            bmBase.WriteLog(msThreadID & "Secret02: " & If(msSecret02 = "", "", "****"), msLogFile)
            bmBase.WriteLog(msThreadID & "Secret05: " & If(msSecret05 = "", "", "****"), msLogFile)
            bmBase.WriteLog(msThreadID & "Secret12: " & If(msSecret12 = "", "", "****"), msLogFile)
            bmBase.WriteLog(msThreadID & "Secret19: " & If(msSecret19 = "", "", "****"), msLogFile)
        Else
            bmBase.WriteLog(msThreadID & "LPAY_ChannelID: " & msChannelID, msLogFile)
            bmBase.WriteLog(msThreadID & "LPAY_ChannelSecret: " & If(msChannelSecret = "", "", "****"), msLogFile)
        End If

        '街口支付
        msSPAY_URL = bmBase.getIni("JKOS", "WEBURL")
        ' The JKOS URL and key come only from the JKOS section. The URL needs its trailing slash,
        ' because MsgJKOS_PAYAMT appends "Payment", "Cancel" or "Refund" to it directly.
        msMerchantKey = bmBase.getIni("JKOS", "MerchantKey")
        If msSPAY_URL = "" Then
            'SandBox
            msSPAY_URL = "https://uat.jkopay.com/ThirdPartyWebApi/FenraRen/"
        End If
        If msMerchantKey = "" Then
            msMerchantKey = "YOUR_MERCHANT_KEY"
        End If

        '一定要手動設定DataPath
        msJKOSPath = bmBase.getIni("JKOS", "DataPath")
        bmBase.WriteLog(msThreadID & "DataPath : " & msJKOSPath, msLogFile)
        ' An unset or missing DataPath falls back to a JKOS folder under the application path.
        ' Nothing in this class creates that folder, and File.Move in WriteJKOS_File throws if the
        ' destination folder does not exist.
        If msJKOSPath = "" OrElse Not (bmBase.DirExists(msJKOSPath)) Then
            msJKOSPath = App.Path
            msJKOSPath = bmBase.AddBackslash(msJKOSPath, "\") & "JKOS"
            bmBase.WriteLog(msThreadID & "DataPath =>" & msJKOSPath, msLogFile)
        End If
        msMerchantID = bmBase.getIni("JKOS", "MerchantID")
    End Sub

    ''' <summary>
    ''' Runs until Dispose sets disposedValue and must run on its own thread, because
    ''' AcceptTcpClient and Read block. Each accepted connection gets one complete request answered,
    ''' after which the client is closed. A request shorter than 12 bytes instead gets an error
    ''' reply, and the same connection is read again.
    ''' </summary>
    Public Sub RunHandle()
        '1.清空
        '2.設定參數
        '3.AcceptTcpClient
        '4.讀取TCP資料
        '   >傳送的資料最後一碼應該要是END:&H03(3)
        '   >若沒有讀到END:&H03，表示還未傳送完，必須持續讀取資料直到結束或逾時
        '5.開始執行
        '6.回傳結果


        Dim b(1024) As Byte, i As Integer
        ' b has upper bound 1024, so it holds 1025 bytes and one Read returns at most that many.
        ' bBuffer collects a request across reads, and iLen counts the bytes kept in it.
        Dim sock As System.Net.Sockets.NetworkStream

        Dim sSockGet As String = ""
        Dim iLen As Integer = 0
        Dim bBuffer As Byte()

        Try
            If Me.msUTF8MODE = "Y" Then
                bmBase.WriteLog(msThreadID & "-UTF8 =>", Me.msLogFile)
            Else
                bmBase.WriteLog(msThreadID & "-ANSI =>", Me.msLogFile)
            End If
        Catch ex As Exception
            WriteErr(ex, msThreadID & ":RunHandle_Init", msErrFile)
        End Try

        Do
            '4.讀取TCP資料
            '   >傳送的資料最後一碼應該要是END:&H03(3)
            '   >若沒有讀到END:&H03，表示還未傳送完，必須持續讀取資料直到結束或逾時'
            Try
                If disposedValue Then Exit Do
                ' The lock makes workers that share one listener take turns in AcceptTcpClient.
                ' disposedValue is checked again inside because this worker may have been disposed
                ' while it waited for the lock.
                SyncLock sockServer
                    If disposedValue Then Exit Do
                    sockClient = sockServer.AcceptTcpClient
                    bmBase.WriteLog(msThreadID & " => Connected.", msLogFile)
                End SyncLock

            Catch ex As Exception
                WriteErr(ex, msThreadID & ":RunHandle.Accept" & _T("連線錯誤", ""), msErrFile)
                ' An accept failure is logged and the loop goes straight back to accepting; only
                ' disposedValue ends the outer loop.
                Continue Do    '找不到就繼續執行
            End Try
            sSockGet = ""

            Try
                sock = sockClient.GetStream()
                ' With the 60-second timeout, a silent client makes Read throw an IOException,
                ' which the inner Catch logs before the connection is closed.
                sock.ReadTimeout = 60000

            Catch ex As Exception
                WriteErr(ex, msThreadID & ":Get ClientStream Error", msErrFile)
                Continue Do
            End Try

            Dim lsIP As String = ""
            Dim lsMsg As String
            Try
                lsIP = sockClient.Client.RemoteEndPoint.ToString
                ' Keeps the text before the first colon, so "host:port" becomes "host".
                If lsIP.IndexOf(":") > 0 Then lsIP = lsIP.Substring(0, lsIP.IndexOf(":"))
            Catch ex As Exception
                WriteErr(ex, msThreadID & "Get Client IP Error.", msErrFile)
            End Try

            Try
                lsMsg = msThreadID & _T("接受連線", "") & ":" & lsIP
                RaiseEvent Notify(lsMsg)
            Catch ex As Exception
                WriteErr(ex, msThreadID & "Connect DB Error", msErrFile)
                ' A Notify handler that throws makes the loop skip reading from this client and go
                ' back to accepting.
                Continue Do
            End Try
            ' b is cleared at the start of each pass because Array.IndexOf scans the whole
            ' 1025-byte buffer, and a byte 3 left over from an earlier read would otherwise be
            ' taken as the end of this one.
            Do
                '20201020 限制字數為1024個字
                System.Array.Clear(b, 0, b.Length)
                i = 0
                Try
                    i = sock.Read(b, 0, b.Length) 'Read是阻斷式的,長度為1025
                    '--傳送長度為0--
                    If i <= 0 Then
                        ' Read returns 0 when the client has closed its side; the inner loop then
                        ' ends and the connection is closed.
                        bmBase.WriteLog(msThreadID & ":StreamSock Read Null, Exit DO/Close Socket i=" & i, msLogFile)
                        Exit Do
                    End If
                    '---組合訊息----
                    Dim index As Integer = Array.IndexOf(b, ENDCHAR)
                    ' index is where the terminator sits in this chunk, and any bytes after it in
                    ' the same chunk are not kept. Without a terminator, the whole chunk is
                    ' appended and the loop reads again. ReDim to bound i (or iLen + i) leaves one
                    ' spare element after the copied bytes, which the next copy overwrites. For
                    ' example, a first chunk of 1025 bytes gives a 1026-element buffer with iLen
                    ' 1025.
                    If index = -1 Then
                        If iLen = 0 Then
                            ReDim bBuffer(i)
                            Buffer.BlockCopy(b, 0, bBuffer, 0, i)
                        Else
                            ReDim Preserve bBuffer(iLen + i)
                            Buffer.BlockCopy(b, 0, bBuffer, iLen, i)
                        End If
                        iLen = iLen + i
                        WriteLog(msThreadID & ": Buffer Full, continue read.=>" & iLen, msLogFile)
                        Continue Do
                    End If
                    ' Only the index bytes before the terminator are copied. A single read of
                    ' "LPAYECHOSV01" plus byte 3 gives index 12, a 13-element bBuffer, and a
                    ' decode of 12 bytes that drops the spare zero. After an earlier 1025-byte
                    ' chunk, a terminator at index 5 gives 1031 elements, of which 1030 are
                    ' decoded.
                    If iLen = 0 Then
                        ReDim bBuffer(index)
                        Buffer.BlockCopy(b, 0, bBuffer, 0, index)
                    Else
                        ReDim Preserve bBuffer(iLen + index)
                        Buffer.BlockCopy(b, 0, bBuffer, iLen, index)
                    End If
                    iLen = iLen + index

                    ' Length - 1 leaves out the spare element that ReDim added.
                    If Me.msUTF8MODE = "Y" Then
                        sSockGet = System.Text.Encoding.UTF8.GetString(bBuffer, 0, bBuffer.Length - 1)
                    Else
                        sSockGet = System.Text.Encoding.Default.GetString(bBuffer, 0, bBuffer.Length - 1)
                    End If

                    '--->處理電文 測試可否使用MIS交易--
                    Dim lsSendmsg As String = ""
                    ' The first 12 bytes are the fixed header: a 4-byte system code, a 6-byte
                    ' command and a 2-byte version. A shorter request is answered with an
                    ' unknown-message error, and Continue Do reads the same connection again for a
                    ' new request.
                    If iLen < 12 Then
                        lsSendmsg = "APIDMSG_T_E0Unknown_Message:" & sSockGet
                        SendMessage(lsSendmsg, sock)
                        iLen = 0 : i = 0  '20201020
                        Continue Do
                    End If

                    ' The header is cut from the raw bytes as ASCII while the body comes from the
                    ' decoded string, so Mid(sSockGet, 13) lines up with byte 12 only when the
                    ' header characters are single-byte. For example,
                    ' "JKOSPAYAMT01015,Shop,02,100,code" gives system "JKOS", command "PAYAMT",
                    ' version "01" and body "015,Shop,02,100,code".
                    Dim lsAPID As String = System.Text.Encoding.ASCII.GetString(bBuffer, 0, 4)
                    Dim lsCmdType As String = System.Text.Encoding.ASCII.GetString(bBuffer, 4, 6)
                    Dim lsCmdVer As String = System.Text.Encoding.ASCII.GetString(bBuffer, 10, 2)
                    lsMsg = Mid(sSockGet, 13)
                    ' Matching ignores case through both ToUpper and Option Compare Text. Every
                    ' reply starts with the system code and command as received, so the client can
                    ' match it. E000 means an unknown command, and E001 means the command is not
                    ' offered for that system.
                    Select Case lsCmdType.ToUpper
                        Case "ECHOSV"  '1.測試
                            ' The echo reply carries "0000" followed by the client's own remote
                            ' port number.
                            lsSendmsg = lsAPID & lsCmdType & "0000" & CType(sockClient.Client.RemoteEndPoint, System.Net.IPEndPoint).Port.ToString
                        Case "TCPCNT" '傳票連線--暫用機台檢查碼
                            lsSendmsg = MsgTCPCNT(lsAPID, lsCmdType, lsCmdVer, lsMsg)
                        Case "PAYAMT"
                            Select Case lsAPID.ToUpper
                                Case "LPAY"
                                    lsSendmsg = MsgLPAY_PAYAMT(lsAPID, lsCmdType, lsCmdVer, lsMsg)
                                Case "JKOS"
                                    lsSendmsg = MsgJKOS_PAYAMT(lsAPID, lsCmdType, lsCmdVer, lsMsg)
                                Case Else
                                    lsSendmsg = lsAPID & lsCmdType & "E001不支援的系統交易"
                            End Select

                        ' REFUND goes to the same handlers as PAYAMT; each handler branches on
                        ' psCmdType itself.
                        Case "REFUND"
                            Select Case lsAPID.ToUpper
                                Case "LPAY"
                                    lsSendmsg = MsgLPAY_PAYAMT(lsAPID, lsCmdType, lsCmdVer, lsMsg)
                                Case "JKOS"
                                    lsSendmsg = MsgJKOS_PAYAMT(lsAPID, lsCmdType, lsCmdVer, lsMsg)
                                Case Else
                                    lsSendmsg = lsAPID & lsCmdType & "E001不支援的系統交易"
                            End Select
                        ' Only JKOS offers CANCEL; a LINE Pay cancel gets E001.
                        Case "CANCEL"
                            Select Case lsAPID.ToUpper
                                Case "JKOS"
                                    lsSendmsg = MsgJKOS_PAYAMT(lsAPID, lsCmdType, lsCmdVer, lsMsg)
                                Case Else
                                    lsSendmsg = lsAPID & lsCmdType & "E001不支援的系統交易"
                            End Select
                        Case Else
                            '不支持的指令應回傳
                            lsSendmsg = lsAPID & lsCmdType & "E000不支援的交易別"
                    End Select

                    If lsSendmsg = "" Then
                        '自行處理留單
                    Else
                        '---傳出資料-----
                        SendMessage(lsSendmsg, sock)

                        '---------有傳出單號就顯示及刷新UI
                        If Mid(lsSendmsg, 11, 2) <> "00" Then
                            ' Reached only when characters 11 and 12, the first two of the result
                            ' code, are not "00". Successful ECHOSV, TCPCNT, LINE Pay "0000" and
                            ' JKOS "0000" replies are therefore neither logged here nor raised,
                            ' while every other code is logged and raised through Notify.
                            lsMsg = msThreadID & ":Get=>" & sSockGet
                            bmBase.WriteLog(lsMsg, Me.msLogFile)
                            RaiseEvent Notify(lsMsg)
                            lsMsg = msThreadID & ":Send=>" & lsSendmsg
                            RaiseEvent Notify(lsMsg)
                        End If
                    End If
                    ' Resetting i here lets the check after the loop tell a normal finish (0)
                    ' apart from an exception after a successful read.
                    iLen = 0 : i = 0  '20201020
                Catch ex As Exception
                    WriteErr(ex, msThreadID & "DoLoop=>Client Data Error.", msErrFile)
                    ' A whole message was read (iLen is reset once it is answered): the client
                    ' still waits for a reply.
                    If iLen >= 12 Then
                        Try
                            SendMessage(bmBase.LeftFS(sSockGet, 10) & "E002" & ex.Message, sock)
                        Catch exSend As Exception
                            WriteErr(exSend, msThreadID & ":SendError", msErrFile)
                        End Try
                    End If
                    iLen = 0
                End Try
                ' One request per connection: after a reply, or after an exception, the inner loop
                ' ends and the client is closed below. Only the short-message and partial-frame
                ' paths loop back to read again.
                Exit Do
            Loop
            ' i is nonzero here only when an exception happened after Read returned data. A normal
            ' reply resets it, and an empty or failed Read leaves it at 0.
            iLen = 0
            If i <> 0 Then bmBase.WriteLog(msThreadID & ":stream Read loop error, Restart sockClient, i = " & i, Me.msLogFile)
            Try
                sockClient.Close()
            Catch ex As Exception
                WriteErr(ex, msThreadID & ":RunHandle.Close", msErrFile)
            End Try
        Loop
    End Sub

    Public Function ProcessMsg(ByVal psMsgType As String, ByVal pbaGet As Byte()) As Byte()
        Dim b(1024) As Byte
        Try
            Return b
        Catch ex As Exception
            WriteErr(ex, "ProcessMsg", msErrFile)
            Return b
        End Try
    End Function

    ''' <summary>
    ''' Encodes the reply and appends the terminator, so a 14-byte encoded reply goes out as 15
    ''' bytes. In UTF-8 mode the text is encoded with the default code page and then converted to
    ''' UTF-8. In the other mode the conversion is from and to the same encoding. A write failure
    ''' throws to the caller.
    ''' </summary>
    Private Sub SendMessage(ByVal psSendData As String, ByRef pSock As Net.Sockets.NetworkStream)
        Dim lsSendMsg As String = Chr(ENDCHAR)
        Dim bSendData As Byte(), bData As Byte()

        If Me.msUTF8MODE = "Y" Then
            bData = Text.Encoding.Convert(Text.Encoding.Default, Text.Encoding.UTF8, Text.Encoding.Default.GetBytes(psSendData))
        Else
            bData = Text.Encoding.Convert(Text.Encoding.Default, Text.Encoding.Default, Text.Encoding.Default.GetBytes(psSendData))
        End If
        ReDim bSendData(bData.Length)   '多一碼ENDCHR
        System.Buffer.BlockCopy(bData, 0, bSendData, 0, bData.Length)
        bSendData(bData.Length) = ENDCHAR
        pSock.Write(bSendData, 0, bSendData.Length)
    End Sub

    ''' <summary>
    ''' Wraps a value in double quotes for the hand-built JSON after trimming it. Quotes inside the
    ''' value are removed rather than escaped, so ' Shop "A" ' becomes "Shop A". Backslashes and
    ''' other characters pass through unchanged.
    ''' </summary>
    Private Function DQuotStr(ByVal pvStr As String) As String
        Const lsQuot As String = ControlChars.Quote
        If InStr(1, pvStr, lsQuot, vbTextCompare) > 0 Then
            Return lsQuot & Trim(Replace(pvStr, lsQuot, "")) & lsQuot
        Else
            Return lsQuot & Trim(pvStr) & lsQuot
        End If
    End Function

    ''' <summary>
    ''' The body holds comma-separated fields: store ID, store name, POS ID and amount. PAYAMT and
    ''' CANCEL add the user barcode and an optional merchant trade number; REFUND adds the pay order
    ''' ID and the trade number. Too few fields raise IndexOutOfRangeException, which RunHandle
    ''' turns into an E002 reply. The JSON is built by hand, signed, posted and parsed, and on
    ''' success PAYAMT and REFUND also write a notice file.
    ''' </summary>
    Private Function MsgJKOS_PAYAMT(ByVal psAPID As String, ByVal psCmdType As String, ByVal psCmdVer As String, ByVal psCmd As String) As String
        '街口支付
        Dim lsEndPoint As String = ""

        '門市代號,門市名稱,PosID,金額
        '付款需多一個參數user_barcode
        '退貨用最後一碼是OrderNo
        Dim pArr() As String = Split(psCmd, ",")

        ' Because the body is split on commas, no field, including the store name, may contain
        ' one.
        Dim lsMerchantID As String = msMerchantID   '前段代號--以街口支的
        Dim lsStoreId As String = pArr(0)       '門市ID 最後3碼
        Dim lsStoreName As String = pArr(1)   '門市名
        Dim lsPosID As String = pArr(2)
        Dim lsTotalAmount As String = pArr(3)     '金額

        Const lsGatewayTradeNo As String = ""  '跳過--街口交易序號(全域號碼)
        Dim lsPayOrderID As String = ""
        Dim lsOrderNo As String = ""
        Const lsExtra1 As String = ""         '條碼或儲能碼
        Const lsExtra2 As String = ""         '傳原KEY
        Const lsExtra3 As String = ""
        '自動將時間帶入,因用mySequenceNo+PosID組成
        Dim lsMerchantTradeNo As String = bmBase.FormatFS(Now, "yyMMddHHmmss") & lsStoreId & lsPosID

        ' lsMerchantTradeNo, built just above, is 12 timestamp digits followed by the store ID and
        ' POS ID, so store "015" with POS "02" gives a number ending in "01502". Two requests from
        ' the same store and POS within one second get the same number.
        Const lsMerchantAction As String = ""
        Dim lsPostData As String = ""
        ' Keys are appended in alphabetical order, and Sign is added only after the hash is taken.
        ' The signature therefore covers exactly the text built before it, so adding, reordering
        ' or re-spacing a field changes the signature.
        Select Case psCmdType.ToUpper
            Case "PAYAMT"   '付款
                Dim lsUserBarCode As String = pArr(4)
                If pArr.Length > 5 Then
                    lsOrderNo = pArr(5)
                End If
                ' An empty or absent sixth field falls back to the generated number.
                If lsOrderNo = "" Then
                    lsOrderNo = lsMerchantTradeNo
                End If
                lsPostData = DQuotStr("CardToken") & ":" & DQuotStr(lsUserBarCode)
                lsPostData = lsPostData & "," & DQuotStr("Extra1") & ":" & DQuotStr(lsExtra1)
                lsPostData = lsPostData & "," & DQuotStr("Extra2") & ":" & DQuotStr(lsExtra2)
                lsPostData = lsPostData & "," & DQuotStr("Extra3") & ":" & DQuotStr(lsExtra3)
                '讀取交易序號
                lsPostData = lsPostData & "," & DQuotStr("GatewayTradeNo") & ":" & DQuotStr(lsGatewayTradeNo)
                lsPostData = lsPostData & "," & DQuotStr("MerchantID") & ":" & DQuotStr(lsMerchantID)
                lsPostData = lsPostData & "," & DQuotStr("MerchantTradeNo") & ":" & DQuotStr(lsOrderNo)
                lsPostData = lsPostData & "," & DQuotStr("PosID") & ":" & DQuotStr(lsPosID)
                lsPostData = lsPostData & "," & DQuotStr("PosTradeTime") & ":" & DQuotStr(bmBase.FormatFS(Now, "yyyy/MM/dd HH:mm:ss"))
                lsPostData = lsPostData & "," & DQuotStr("Remark") & ":" & DQuotStr(lsMerchantAction)
                lsPostData = lsPostData & "," & DQuotStr("SendTime") & ":" & DQuotStr(bmBase.FormatFS(Now, "yyyyMMddHHmmss"))
                lsPostData = lsPostData & "," & DQuotStr("StoreID") & ":" & DQuotStr(lsStoreId)
                lsPostData = lsPostData & "," & DQuotStr("StoreName") & ":" & DQuotStr(lsStoreName)
                ' TradeAmount and UnRedeem are written without quotes, so the amount field must
                ' already be a valid JSON number such as 100.
                lsPostData = lsPostData & "," & DQuotStr("TradeAmount") & ":" & lsTotalAmount
                lsPostData = lsPostData & "," & DQuotStr("UnRedeem") & ":0"
                Dim sSha As String = SPAY_GetSHA(lsPostData)
                lsPostData = lsPostData & "," & DQuotStr("Sign") & ":" & DQuotStr(sSha)
                lsPostData = "{" & lsPostData & "}"
                lsEndPoint = msSPAY_URL & "Payment"
                bmBase.WriteLog("sEndPoint = " & lsEndPoint, msLogFile)
            ' CANCEL sends the same fields as PAYAMT; only the endpoint differs, and this branch
            ' does not log it.
            Case "CANCEL"
                Dim lsUserBarCode As String = pArr(4)
                If pArr.Length > 5 Then
                    lsOrderNo = pArr(5)
                End If
                If lsOrderNo = "" Then
                    lsOrderNo = lsMerchantTradeNo
                End If
                lsPostData = DQuotStr("CardToken") & ":" & DQuotStr(lsUserBarCode)
                lsPostData = lsPostData & "," & DQuotStr("Extra1") & ":" & DQuotStr(lsExtra1)
                lsPostData = lsPostData & "," & DQuotStr("Extra2") & ":" & DQuotStr(lsExtra2)
                lsPostData = lsPostData & "," & DQuotStr("Extra3") & ":" & DQuotStr(lsExtra3)
                '讀取交易序號
                lsPostData = lsPostData & "," & DQuotStr("GatewayTradeNo") & ":" & DQuotStr(lsGatewayTradeNo)
                lsPostData = lsPostData & "," & DQuotStr("MerchantID") & ":" & DQuotStr(lsMerchantID)
                lsPostData = lsPostData & "," & DQuotStr("MerchantTradeNo") & ":" & DQuotStr(lsOrderNo)
                lsPostData = lsPostData & "," & DQuotStr("PosID") & ":" & DQuotStr(lsPosID)
                lsPostData = lsPostData & "," & DQuotStr("PosTradeTime") & ":" & DQuotStr(bmBase.FormatFS(Now, "yyyy/MM/dd HH:mm:ss"))
                lsPostData = lsPostData & "," & DQuotStr("Remark") & ":" & DQuotStr(lsMerchantAction)
                lsPostData = lsPostData & "," & DQuotStr("SendTime") & ":" & DQuotStr(bmBase.FormatFS(Now, "yyyyMMddHHmmss"))
                lsPostData = lsPostData & "," & DQuotStr("StoreID") & ":" & DQuotStr(lsStoreId)
                lsPostData = lsPostData & "," & DQuotStr("StoreName") & ":" & DQuotStr(lsStoreName)
                lsPostData = lsPostData & "," & DQuotStr("TradeAmount") & ":" & lsTotalAmount
                lsPostData = lsPostData & "," & DQuotStr("UnRedeem") & ":0"
                Dim sSha As String = SPAY_GetSHA(lsPostData)
                lsPostData = lsPostData & "," & DQuotStr("Sign") & ":" & DQuotStr(sSha)
                lsPostData = "{" & lsPostData & "}"
                lsEndPoint = msSPAY_URL & "Cancel"
            ' REFUND sends the generated number as MerchantTradeNo and the sixth field as TradeNo,
            ' with no CardToken or UnRedeem. The fifth field is kept only for the notice file.
            Case "REFUND"
                lsPayOrderID = pArr(4)      '退貨序號
                Dim lsTradeNo = pArr(5)   '退審公式
                lsPostData = DQuotStr("Extra1") & ":" & DQuotStr(lsExtra1)
                lsPostData = lsPostData & "," & DQuotStr("Extra2") & ":" & DQuotStr(lsExtra2)
                lsPostData = lsPostData & "," & DQuotStr("Extra3") & ":" & DQuotStr(lsExtra3)
                lsPostData = lsPostData & "," & DQuotStr("GatewayTradeNo") & ":" & DQuotStr(lsGatewayTradeNo)
                lsPostData = lsPostData & "," & DQuotStr("MerchantID") & ":" & DQuotStr(lsMerchantID)
                lsPostData = lsPostData & "," & DQuotStr("MerchantTradeNo") & ":" & DQuotStr(lsMerchantTradeNo)
                lsPostData = lsPostData & "," & DQuotStr("PosID") & ":" & DQuotStr(lsPosID)
                lsPostData = lsPostData & "," & DQuotStr("PosTradeTime") & ":" & DQuotStr(bmBase.FormatFS(Now, "yyyy/MM/dd HH:mm:ss"))
                lsPostData = lsPostData & "," & DQuotStr("Remark") & ":" & DQuotStr(lsMerchantAction)
                lsPostData = lsPostData & "," & DQuotStr("SendTime") & ":" & DQuotStr(bmBase.FormatFS(Now, "yyyyMMddHHmmss"))
                lsPostData = lsPostData & "," & DQuotStr("StoreID") & ":" & DQuotStr(lsStoreId)
                lsPostData = lsPostData & "," & DQuotStr("StoreName") & ":" & DQuotStr(lsStoreName)
                lsPostData = lsPostData & "," & DQuotStr("TradeAmount") & ":" & lsTotalAmount
                lsPostData = lsPostData & "," & DQuotStr("TradeNo") & ":" & DQuotStr(lsTradeNo)
                Dim sSha As String = SPAY_GetSHA(lsPostData)
                lsPostData = lsPostData & "," & DQuotStr("Sign") & ":" & DQuotStr(sSha)
                lsPostData = "{" & lsPostData & "}"
                lsEndPoint = msSPAY_URL & "Refund"
                bmBase.WriteLog("sEndPoint = " & lsEndPoint, msLogFile)
            ' RunHandle calls this method only with PAYAMT, REFUND or CANCEL, so this branch is
            ' not reached from there.
            Case Else
                '自行處理
        End Select

        Dim lsRtnMsg As String = ""
        bmBase.WriteLog(lsPostData, msLogFile)
        ' GetResponse raises a WebException for a non-success HTTP status, and JKOS_Post lets that
        ' and other request failures through. This method then ends and RunHandle's Catch replies
        ' with E002.
        lsRtnMsg = JKOS_Post(lsEndPoint, lsPostData)
        bmBase.WriteLog(lsRtnMsg, msLogFile)
        Dim laData As New UDT_JKOS
        JKOS_Parse(lsRtnMsg, laData)

        Dim lsSendMsg = ""
        ' When parsing failed before StatusCode was set, it stays Nothing, which VB compares as an
        ' empty string. This branch is then taken with an empty StatusDesc.
        If laData.StatusCode <> "000" Then
            lsSendMsg = laData.StatusDesc
        Else
            ' On success the reply lists the merchant trade number, the JKOS trade number and the
            ' invoice vehicle. lsPayOrderID is empty for PAYAMT, so the notice records a payment;
            ' for REFUND it is set, so the notice records a refund.
            lsSendMsg = laData.MerchantTradeNo & "," & laData.TradeNo & "," & laData.InvoiceVehicle
            If psCmdType.ToUpper = "PAYAMT" Or
                            psCmdType.ToUpper = "REFUND" Then
                '寫入街口通知單
                WriteJKOS_File(lsPayOrderID, laData)

            End If
        End If
        ' "0" is put before the 3-character status, so status "000" becomes result code "0000",
        ' which RunHandle's "00" check treats as success. A success reply therefore looks like
        ' "JKOSPAYAMT0000" followed by the three values.
        Return psAPID & psCmdType & "0" & laData.StatusCode & lsSendMsg
    End Function

    ''' <summary>
    ''' Returns 64 lowercase hex characters, two for each of the 32 hash bytes. The text is hashed
    ''' as UTF-8, the same encoding JKOS_Post uses to send the body, so Chinese store names hash as
    ''' they are posted.
    ''' </summary>
    Private Function SHA256(ByVal Content As String) As String
        Dim sha As New SHA256CryptoServiceProvider
        Dim ByteContent As Byte()
        ByteContent = Encoding.UTF8.GetBytes(Content)
        ByteContent = sha.ComputeHash(ByteContent)
        Dim SHA256Str As String = Nothing
        For Each b As Byte In ByteContent
            SHA256Str += b.ToString("x2")   '表示轉成16進制，取2位數，不足的在前面補0
        Next
        Return SHA256Str
    End Function

    ''' <summary>
    ''' The key is appended after the closing brace, so a body a:1 hashes as "{a:1}" followed by the
    ''' key. MsgJKOS_PAYAMT wraps the posted body in the same braces, so the hashed text is the
    ''' posted JSON without its Sign field, plus the key.
    ''' </summary>
    Private Function SPAY_GetSHA(ByVal psData As String) As String
        '請勿更動次序
        '若有回傳則須順遊["data":{...}]改為[{...}+key]
        '無回傳則須改為[{...}+key]
        psData = "{" & psData & "}" & msMerchantKey

        Return SHA256(psData)
    End Function


    ''' <summary>
    ''' Builds one comma-separated line with these fields in order: today's date, the trade or
    ''' refund date and time, the merchant, store and POS IDs, and P or R. Then come the order
    ''' numbers, trade numbers, amounts, payment type, available amount, redeem name and IsRep. The
    ''' line is written to a .temp file under the application path and then moved into the DataPath
    ''' folder, so the .out name appears only after the line has been written.
    ''' </summary>
    Private Sub WriteJKOS_File(ByVal psPayOrderID As String, ByVal puData As UDT_JKOS)
        '街口通知單
        '<交易日期>,<交易時間>,<店號>,<機台>,<交易類別(PayOrderID則為電子發票交易,沒有為一班交易)>,<商店交易序號>,<交易序號>,<交易金額>,
        '<支付來源>,<來源單號>,<發票別>
        Dim lsLine As String = ""
        lsLine = bmBase.QuotStr(bmBase.FormatFS(Now, "yyyyMMdd"), False)
        Dim ldDate As DateTime = Now
        If psPayOrderID <> "" Then
            ldDate = bmBase.CVDate(puData.RefundTradeTime)
        Else
            ldDate = bmBase.CVDate(puData.TradeTime)
        End If
        lsLine = lsLine & "," & bmBase.QuotStr(Format(ldDate, "yyyyMMdd"), False)
        lsLine = lsLine & "," & bmBase.QuotStr(bmBase.FormatFS(ldDate, "HHmmss"), False)
        lsLine = lsLine & "," & bmBase.QuotStr(puData.MerchantID, False)
        lsLine = lsLine & "," & bmBase.QuotStr(puData.StoreID, False)
        lsLine = lsLine & "," & bmBase.QuotStr(puData.PosID, False)
        If psPayOrderID <> "" Then
            lsLine = lsLine & "," & bmBase.QuotStr("R", False)
        Else
            lsLine = lsLine & "," & bmBase.QuotStr("P", False)
        End If
        ' A refund puts the pay order ID in the first number column and the merchant trade number
        ' in the second. A payment puts the merchant trade number first and leaves the second
        ' empty.
        If psPayOrderID <> "" Then
            lsLine = lsLine & "," & bmBase.QuotStr(psPayOrderID, False)
            lsLine = lsLine & "," & bmBase.QuotStr(puData.MerchantTradeNo, False)
        Else
            lsLine = lsLine & "," & bmBase.QuotStr(puData.MerchantTradeNo, False)
            lsLine = lsLine & "," & bmBase.QuotStr("", False)
        End If

        lsLine = lsLine & "," & bmBase.QuotStr(puData.TradeNo, False)
        lsLine = lsLine & "," & bmBase.QuotStr(puData.RefundTradeNo, False)
        lsLine = lsLine & "," & bmBase.ValFS(puData.TradeAmount)
        lsLine = lsLine & "," & bmBase.ValFS(puData.DebitAmount)
        lsLine = lsLine & "," & bmBase.ValFS(puData.RedeemAmount)
        lsLine = lsLine & "," & bmBase.QuotStr(puData.PaymentType, False)
        lsLine = lsLine & "," & bmBase.ValFS(puData.AvailableAmount)
        lsLine = lsLine & "," & bmBase.QuotStr(puData.RedeemName, False)
        lsLine = lsLine & "," & bmBase.QuotStr(puData.IsRep, False)

        ' Files are named by merchant trade number, so a second notice with the same number makes
        ' File.Move throw because that .out file already exists. The exception reaches RunHandle
        ' after the JKOS call has already succeeded.
        Dim lsFileTmp As String = bmBase.AddBackslash(App.Path, "\") _
                & puData.MerchantTradeNo & ".temp"
        bmBase.WriteText(lsLine, lsFileTmp, Nothing)
        IO.File.Move(lsFileTmp, bmBase.AddBackslash(msJKOSPath, "\") & bmBase.GetFileNameNoExt(lsFileTmp) & ".out")
    End Sub

    ''' <summary>
    ''' Every field is a string, kept as JKOS_Parse read it from the JSON reply; amounts are
    ''' converted only when written to the notice file.
    ''' </summary>
    Public Structure UDT_JKOS
        Dim MerchantID As String
        Dim StoreID As String
        Dim GatewayTradeNo As String
        Dim MerchantTradeNo As String
        Dim PosID As String
        Dim TradeNo As String
        Dim TradeTime As String
        Dim StatusCode As String
        Dim StatusDesc As String
        Dim IsRep As String
        Dim ActionCode As String
        Dim PaymentType As String
        Dim TradeAmount As String
        Dim DebitAmount As String
        Dim RedeemName As String
        Dim RedeemAmount As String
        Dim AvailableAmount As String
        Dim InvoiceVehicle As String
        Dim MerMemToken As String
        Dim Remark As String
        Dim Extra1 As String
        Dim Extra2 As String
        Dim Extra3 As String
        Dim RefundTradeTime As String
        Dim RefundTradeNo As String
    End Structure

    ''' <summary>
    ''' Copies the named properties of the reply object into puData. Any exception, such as invalid
    ''' or empty JSON, is logged through ErrorSave, and the method returns with only the fields
    ''' assigned before the failure. An early failure therefore leaves StatusCode unset.
    ''' </summary>
    Private Sub JKOS_Parse(ByVal psMsg As String, ByRef puData As UDT_JKOS)
        On Error GoTo L1
        Dim data As JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Newtonsoft.Json.Linq.JObject)(psMsg)
        puData.ActionCode = data("ActionCode")
        puData.AvailableAmount = data("AvailableAmount")
        puData.DebitAmount = data("DebitAmount")
        puData.Extra1 = data("Extra1")
        puData.Extra2 = data("Extra2")
        puData.Extra3 = data("Extra3")
        puData.GatewayTradeNo = data("GatewayTradeNo")
        puData.InvoiceVehicle = data("InvoiceVehicle")
        ' JKOS_Post URL-decodes the whole reply, which turns every "+" into a space. Putting "+"
        ' back restores invoice vehicle codes that contain it, but also turns any genuine space
        ' there into "+".
        puData.InvoiceVehicle = Replace(puData.InvoiceVehicle, " ", "+")
        puData.IsRep = data("IsRep")
        puData.MerchantID = data("MerchantID")
        puData.MerchantTradeNo = data("MerchantTradeNo")
        puData.MerMemToken = data("MerMemToken")
        puData.PaymentType = data("PaymentType")
        puData.PosID = data("PosID")
        puData.RedeemAmount = data("RedeemAmount")
        puData.RedeemName = data("RedeemName")
        puData.Remark = data("Remark")
        puData.StatusCode = data("StatusCode")
        puData.StatusDesc = data("StatusDesc")
        puData.StoreID = data("StoreID")
        puData.TradeAmount = data("TradeAmount")
        puData.TradeNo = data("TradeNo")
        puData.TradeTime = data("TradeTime")
        puData.RefundTradeTime = data("RefundTradeTime")
        puData.RefundTradeNo = data("RefundTradeNo")
L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorSave("JKOS_Parse", "")
        Resume L0
    End Sub

    ''' <summary>
    ''' Sets process-wide ServicePointManager values, the certificate callback and TLS 1.2 only,
    ''' which apply to every later request in the process. It posts the body as UTF-8 JSON with a
    ''' 60-second timeout, reads the reply as UTF-8 and URL-decodes it. Only a GetRequestStream
    ''' failure is logged here, and it is rethrown; other request errors go straight to the caller.
    ''' </summary>
    Private Function JKOS_Post(ByVal psEndPoint As String, ByVal psSendMsg As String) As String
        Dim lsResult As String = ""
        Try
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf AcceptValidCertifications
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        Catch ex As Exception
            WriteErr(ex)
        End Try

        Dim sReq As System.Net.WebRequest = System.Net.WebRequest.Create(psEndPoint)
        sReq.Method = "POST"
        sReq.Timeout = 60000
        Dim PostData As Byte() = New Text.UTF8Encoding().GetBytes(psSendMsg)
        sReq.ContentType = "application/json"
        sReq.ContentLength = PostData.Length
        Dim outstream As System.IO.Stream = Nothing
        Try
            outstream = sReq.GetRequestStream
        Catch ex As Exception
            WriteErr(ex, "GetRequest", msErrFile)
            Throw
        End Try
        outstream.Write(PostData, 0, PostData.Length)
        outstream.Flush()
        outstream.Close()
        Dim sResponse As System.Net.WebResponse = sReq.GetResponse()
        ' A non-success HTTP status has already made GetResponse throw, so this line is reached
        ' only after a successful status. The status text goes to the console only.
        Console.WriteLine(CType(sResponse, System.Net.HttpWebResponse).StatusDescription())
        Dim sDataStream As System.IO.Stream = sResponse.GetResponseStream()
        Dim reader As New System.IO.StreamReader(sDataStream, Text.Encoding.UTF8)
        lsResult = reader.ReadToEnd()
        sResponse.Close()
        ' URL decoding turns "%xx" sequences into characters and "+" into spaces. JKOS_Parse
        ' reverses the latter for InvoiceVehicle.
        lsResult = System.Web.HttpUtility.UrlDecode(lsResult, System.Text.Encoding.UTF8)
        Return lsResult
    End Function

    ''' <summary>
    ''' For PAYAMT the body holds product name, amount, one-time key and an optional device ID. For
    ''' REFUND it holds the original order ID, the refund amount and an optional device ID. A
    ''' payment's order ID is 12 timestamp digits plus the device ID, so device "0502" gives an ID
    ''' ending in "0502". On success that ID is returned to the client for use in a later refund.
    ''' </summary>
    Private Function MsgLPAY_PAYAMT(ByVal psAPID As String, ByVal psCmdType As String, ByVal psCmdVer As String, ByVal psCmd As String) As String
        'Line Pay
        Dim lsTransID As String = bmBase.FormatFS(Now, "yyMMddHHmmss")
        Dim pArr() As String = Split(psCmd, ",")
        ' Without a device field, the default is the numeric value of the thread ID formatted to
        ' two digits through bmBase.ValFS and FormatFS.
        Dim lsDeviceID As String = bmBase.FormatFS(bmBase.ValFS(msThreadID), "00") 'Now 用店、機台來判斷?
        Dim lsPostData As String = ""
        Dim lsEndPoint As String = ""
        Dim data As UDT_LinePAY
        '<文字型態 2><逗號 1><文字型 1><逗號 1><文字型 n>
        '付款:品名,金額,付款碼,機台號碼
        '找零:原單號,退貨金額,機台號碼
        Select Case psCmdType.ToUpper
            Case "PAYAMT"   '付款
                lsEndPoint = "/oneTimeKeys/pay"
                If UBound(pArr) >= 3 Then
                    lsDeviceID = pArr(3)
                End If
                lsTransID = lsTransID & lsDeviceID
                ' The amount is written unquoted, so the second field must be a valid JSON number.
                lsPostData = "{" & DQuotStr("productName") & ": " & DQuotStr(pArr(0)) & "," & DQuotStr("amount") & ":" & pArr(1) _
                    & "," & DQuotStr("currency") & ":" & DQuotStr("TWD") & "," & DQuotStr("orderId") & ":" & DQuotStr(lsTransID) _
                    & "," & DQuotStr("oneTimeKey") & ":" & DQuotStr(pArr(2)) _
                    & "}"

            Case "REFUND"   '退貨
                lsTransID = pArr(0)
                lsEndPoint = "/orders/" & lsTransID & "/refund"
                ' Unlike the payment amount, the refund amount goes out as a quoted string.
                lsPostData = "{" & DQuotStr("refundAmount") & ": " & DQuotStr(pArr(1)) & "}"
                If UBound(pArr) >= 2 Then lsDeviceID = pArr(2)
            Case Else
                '自行處理
        End Select

        Dim lsRtnMsg As String
        bmBase.WriteLog(lsPostData, msLogFile)
        ' An empty device ID, such as an empty fourth field, becomes "POS" for the request header
        ' only. lsTransID was built earlier and keeps no device suffix.
        If lsDeviceID = "" Then
            lsDeviceID = "POS"
        End If
        ' LPAY_Post rethrows its failures, so a network or HTTP error ends this method and reaches
        ' RunHandle's Catch.
        lsRtnMsg = LPAY_Post(lsEndPoint, lsPostData, lsDeviceID)
        bmBase.WriteLog(lsRtnMsg, msLogFile)
        LinePay_Parse(lsRtnMsg, data)
        ' The result code is LINE Pay's own returnCode, with "0000" as success. A successful
        ' payment returns the order ID, PayType, the masked card number, then the point, balance
        ' and discount amounts; the credit card amount is parsed but not sent. Other successful
        ' commands return only the order ID, and failures return ReturnMsg.
        Dim lsSendMsg As String = ""
        '--成功時
        If data.ReturnCode = "0000" Then
            Select Case psCmdType.ToUpper
                Case "PAYAMT"   '付款
                    lsSendMsg = lsTransID & "," & data.PayType & "," & data.refNo
                    lsSendMsg = lsSendMsg & "," & data.PointAmt & "," & data.OneCardAmt & "," & data.DiscountAmt
                Case Else
                    lsSendMsg = lsTransID
            End Select
        Else
            lsSendMsg = data.ReturnMsg  '回傳錯誤訊息
        End If

        ' With no returnCode in the reply, ReturnCode is Nothing, so the header is followed
        ' directly by the "未知的錯誤:" message. That message does not start with "00", so RunHandle
        ' also raises it through Notify.
        Return psAPID & psCmdType & data.ReturnCode & lsSendMsg

    End Function

    ''' <summary>
    ''' Filled by LinePay_Parse. ReturnData keeps the raw reply, and the Decimal fields are
    ''' per-method totals from getPayItemAmt.
    ''' </summary>
    Public Structure UDT_LinePAY
        Dim ChannelID As String
        Dim ChannelSecret As String
        Dim ReturnCode As String
        Dim ReturnMsg As String
        Dim OrderID As String
        Dim PayAmt As String
        Dim ReturnData As String
        Dim PayType As String
        Dim refNo As String
        Dim CCardAmt As Decimal
        Dim PointAmt As Decimal
        Dim OneCardAmt As Decimal
        Dim DiscountAmt As Decimal

    End Structure

    ''' <summary>
    ''' Reads returnCode, returnMessage and orderId by flattening the text instead of parsing JSON.
    ''' Braces, brackets and spaces are removed, the text is split on commas, quotes are dropped,
    ''' and each piece is split on colons. Messages therefore lose their spaces, a value containing
    ''' a comma or colon is cut there, and a key that appears again in a nested object overwrites
    ''' the earlier value. An exception is logged through ErrorSave and the function returns Nothing
    ''' instead of the code.
    ''' </summary>
    Private Function LinePay_Parse(ByVal psMsg As String, ByRef puData As UDT_LinePAY) As String
        On Error GoTo L1
        Dim sStr As String
        Dim pArr As String(), vArr As String()
        puData.ReturnData = psMsg
        Dim cCardNO As String = ""
        Dim cCCardAmt As Decimal, cPointAmt As Decimal, cOneCardAmt As Decimal, cDiscountAmt As Decimal
        sStr = Replace(psMsg, "{", "")
        sStr = Replace(sStr, "}", "")
        sStr = Replace(sStr, " ", "")
        sStr = Replace(sStr, "[", "")
        sStr = Replace(sStr, "]", "")

        pArr = Split(sStr, ",")
        For Each sStr In pArr
            sStr = Replace(sStr, ControlChars.Quote, "")
            vArr = Split(sStr, ":")
            If vArr(0) = "returnCode" Then
                puData.ReturnCode = vArr(1)
            ElseIf vArr(0) = "returnMessage" Then
                puData.ReturnMsg = vArr(1)
            ElseIf vArr(0) = "orderId" Then
                puData.OrderID = vArr(1)
            End If
        Next

        Select Case puData.ReturnCode
            '相關錯誤代碼，參考
            ' https://pay.line.me/tw/developers/techsupport/result?locale=zh_TW
            Case "0000"
                ' Only success goes on to the amounts. getPayInfo cuts the payInfo array out of
                ' the original reply, and getPayItemAmt splits it into per-method amounts.
                sStr = getPayInfo(psMsg)
                WriteLog("PayInfo:" & sStr)
                getPayItemAmt(sStr, cCardNO, cCCardAmt, cPointAmt, cOneCardAmt, cDiscountAmt)
                puData.refNo = cCardNO  '付款號碼
                puData.CCardAmt = cCCardAmt   '信用卡金額
                puData.PointAmt = cPointAmt   '點數
                puData.OneCardAmt = cOneCardAmt   '餘額
                puData.DiscountAmt = cDiscountAmt  '折扣
            Case "1101"
                puData.ReturnMsg = "買家不是 LINE Pay 會員"
            Case "1102"
                puData.ReturnMsg = "買方被停止交易"
            Case "1104"
                puData.ReturnMsg = "找不到商家"
            Case "1105"
                puData.ReturnMsg = "此商家無法使用Line Pay"
            Case "1106"
                puData.ReturnMsg = "標頭資訊錯誤"
            Case "1110"
                puData.ReturnMsg = "無法使用的信用卡"
            Case "1124"
                puData.ReturnMsg = "金額錯誤(scale)"
            Case "1133"
                puData.ReturnMsg = "非有效的條碼"
            Case "1141"
                puData.ReturnMsg = "付款帳戶錯誤"
            Case "1145"
                puData.ReturnMsg = "正在進行付款"
            Case "1150"
                puData.ReturnMsg = "找不到交易記錄"
            Case "1152"
                puData.ReturnMsg = "已有既存付款"
            Case "1153"
                puData.ReturnMsg = "付款時的金額與申請的金額不一致"
            Case "1155"
                puData.ReturnMsg = "交易編號不符合退款資格"
                '-------上  已過濾-----
            Case "1159"
                puData.ReturnMsg = "無付款申請資訊"
            Case "1163"
                puData.ReturnMsg = "可退款日期已過 無法退款"
            Case "1164"
                puData.ReturnMsg = "超過退款額度"
            Case "1165"
                puData.ReturnMsg = "交易已進行退款"
            Case "1169"
                puData.ReturnMsg = "付款所需要的資訊錯誤"
            Case "1170"
                puData.ReturnMsg = "使用者帳戶的餘額有變動"
            Case "1172"
                puData.ReturnMsg = "已有同一訂單編號的交易資料"
            Case "1177"
                puData.ReturnMsg = "超過允許擷取的交易數目"
            Case "1178"
                puData.ReturnMsg = "不支援的貨幣"
            Case "1179"
                puData.ReturnMsg = "無法處理狀態"
            Case "1183"
                puData.ReturnMsg = "付款金額必須大於0"
            Case "1184"
                puData.ReturnMsg = "付款金額比付款申請的金額還大"
            Case "1198"
                puData.ReturnMsg = "正在處理請求.."
            Case "1199"
                puData.ReturnMsg = "內部請求錯誤 請與技術支援(pay_tech@linecorp.com) 聯絡"
            Case "1280"
                puData.ReturnMsg = "信用卡付款時候發生了臨時錯誤"
            Case "1281"
                puData.ReturnMsg = "信用卡付款錯誤"
            Case "1282"
                puData.ReturnMsg = "信用卡授權錯誤"
            Case "1283"
                puData.ReturnMsg = "因疑似詐騙 拒絕付款"
            Case "1284"
                puData.ReturnMsg = "暫時無法以信用卡付款"
            Case "1285"
                puData.ReturnMsg = "信用卡資訊不完整"
            Case "1286"
                puData.ReturnMsg = "信用卡付款資訊錯誤"
            Case "1287"
                puData.ReturnMsg = "信用卡已過期"
            Case "1288"
                puData.ReturnMsg = "信用卡的額度不足"
            Case "1289"
                puData.ReturnMsg = "超過信用卡付款金額上限"
            Case "1290"
                puData.ReturnMsg = "超過一次性付款的額度"
            Case "1291"
                puData.ReturnMsg = "此信用卡已被掛失"
            Case "1292"
                puData.ReturnMsg = "此信用卡已被停卡"
            Case "1293"
                puData.ReturnMsg = "信用卡驗證碼無效"
            Case "1294"
                puData.ReturnMsg = "信用卡已被列入黑名單"
            Case "1295"
                puData.ReturnMsg = "信用卡號無效"
            Case "1296"
                puData.ReturnMsg = "無效的金額"
            Case "1298"
                puData.ReturnMsg = "信用卡付款遭拒"
            Case "1900", "1901", "1902", "1903"
                puData.ReturnMsg = "暫時錯誤 請稍候再試"
            Case "1999"
                puData.ReturnMsg = "嘗試呼叫的資訊與前一次呼叫的資訊不符"
            Case "2101"
                puData.ReturnMsg = "參數錯誤"
            Case "2012"
                puData.ReturnMsg = "JSON資料格式錯誤"
            Case "2013", "2104"
                ' For these two codes the server's own message is kept after the prefix, already
                ' stripped of spaces by the split above.
                puData.ReturnMsg = "錯誤請求:" & puData.ReturnMsg
            Case "9000"
                puData.ReturnMsg = "內部錯誤"
            ' Unknown codes, and a reply with no returnCode at all (Nothing, compared as empty),
            ' give "未知的錯誤:" followed by the code.
            Case Else
                puData.ReturnMsg = "未知的錯誤:" & puData.ReturnCode
        End Select
        Return puData.ReturnCode
L0:
        On Error Resume Next
        Exit Function
L1:
        ErrorSave("LinePay_Parse", "")
        Resume L0
    End Function

    ''' <summary>
    ''' Accepts a server certificate only when .NET reported no SSL policy errors, the same outcome
    ''' as the default validation. Both Post methods register it process-wide.
    ''' </summary>
    Function AcceptValidCertifications(ByVal sender As Object,
         ByVal certification As System.Security.Cryptography.X509Certificates.X509Certificate,
         ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain,
         ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Appends the endpoint path to the base URL and posts the body with the LINE Pay credential
    ''' headers. When LPAY_CUST is "SE", the first two characters of the device ID pick the channel:
    ''' device "0502" uses Channel05 and Secret05. Any prefix other than 02, 05, 12 or 19 keeps the
    ''' default pair. Failures are logged and rethrown.
    ''' </summary>
    Private Function LPAY_Post(ByVal psEndPoint As String, ByVal psSendMsg As String, ByVal psDevID As String) As String
        On Error GoTo L1
        Dim lsURL As String = msURL
        lsURL = lsURL & psEndPoint
        Dim lsResult As String = ""

        Dim lsChannelID As String
        Dim lsChannelSecret As String
        Dim lsBranchID As String = ""
        Dim lsLogMsg As String = ""
        '2018-12-04 用dev id 及barch_id來決定要使用的Channelid及secret
        lsChannelID = msChannelID
        lsChannelSecret = msChannelSecret
        If msLPAY_CUST = "SE" Then
            lsBranchID = Mid(psDevID, 1, 2)
            Select Case lsBranchID
                Case "02"
                    lsChannelID = msChannel02
                    lsChannelSecret = msSecret02
                Case "05"
                    lsChannelID = msChannel05
                    lsChannelSecret = msSecret05
                Case "12"
                    lsChannelID = msChannel12
                    lsChannelSecret = msSecret12
                Case "19"
                    lsChannelID = msChannel19
                    lsChannelSecret = msSecret19
            End Select
        End If
        ' Only the channel ID is logged; the secret goes into the request header but never into
        ' the log.
        WriteLog("BrancdID=" & lsBranchID & ", ChannelID=" & lsChannelID, msLogFile)
        ' lsLogMsg records how far the request got ("request ok", "write ok", then the reply
        ' text), so the ErrorSave entry shows the stage where an error happened.
        lsLogMsg = "ChannelID:" & lsChannelID
        System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf AcceptValidCertifications
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        Dim sReq As System.Net.WebRequest = System.Net.WebRequest.Create(lsURL)
        lsLogMsg = "request ok"
        sReq.Method = "POST"
        sReq.Timeout = 60000
        Dim PostData As Byte() = New Text.UTF8Encoding().GetBytes(psSendMsg)
        sReq.ContentType = "application/json"
        sReq.Headers.Add("X-LINE-ChannelId", lsChannelID)
        sReq.Headers.Add("X-LINE-ChannelSecret", lsChannelSecret)
        sReq.Headers.Add("X-LINE-MerchantDeviceType", "POS")
        sReq.Headers.Add("X-LINE-MerchantDeviceProfileId", psDevID)   'POSID
        sReq.ContentLength = PostData.Length
        Dim outstream As System.IO.Stream = sReq.GetRequestStream
        outstream.Write(PostData, 0, PostData.Length)
        outstream.Flush()
        outstream.Close()
        lsLogMsg = "write ok"
        Dim sResponse As System.Net.WebResponse = sReq.GetResponse()
        Console.WriteLine(CType(sResponse, System.Net.HttpWebResponse).StatusDescription())
        Dim sDataStream As System.IO.Stream = sResponse.GetResponseStream()
        Dim reader As New System.IO.StreamReader(sDataStream, System.Text.Encoding.UTF8)
        lsResult = reader.ReadToEnd()
        sResponse.Close()
        lsLogMsg = "Return:" & lsResult
        lsResult = System.Web.HttpUtility.UrlDecode(lsResult, System.Text.Encoding.UTF8)
        Return lsResult
L0:
        On Error Resume Next
        Exit Function
L1:
        ErrorSave("LPAY_Post" & lsLogMsg, msErrFile)
        ' Passed on, so that RunHandle answers the client with an error code.
        Throw Err.GetException()

    End Function
    ''' <summary>
    ''' Always replies with code "0000" and ignores the body. "GB" follows the code only when
    ''' bmBase.LLID is "GB".
    ''' </summary>
    Private Function MsgTCPCNT(ByVal psAPID As String, ByVal psCmdType As String, ByVal psCmdVer As String, ByVal psCmd As String) As String

        Dim lsMsg As String = ""
        Dim lsPath As String = ""
        Dim lsData As String = ""  '選單資料

        'PC工具-須強制用
        If bmBase.LLID = "GB" Then
            Return psAPID & psCmdType & "0000" & "GB" & lsMsg
        Else
            Return psAPID & psCmdType & "0000" & lsMsg
        End If
    End Function

    ''' <summary>
    ''' After spaces and quotes are removed, the key "payInfo" is followed by ":[". Skipping 9
    ''' characters (7 for the key plus those 2) lands on the first array element, and the result
    ''' ends before the first "]". For "...payInfo:[{method:POINT,amount:47}]..." it returns
    ''' "{method:POINT,amount:47}". If the key is absent, InStr gives 0 and the cut starts at
    ''' character 9 of the whole reply. If no "]" follows, Mid gets length -1 and raises an error,
    ''' which ErrorSave logs before an empty string is returned.
    ''' </summary>
    Private Function getPayInfo(ByVal psMsg As String) As String
        '成功時,getPayInfo:
        'payInfo":[{"method":"CREDIT_CARD","amount":347,"maskedCreditCardNumber":"4050-56XX-XXXX-6325","issuerName":"\u4e2d\u570b\u4fe1\u8a17\u5546\u696d\u9280\u884c"}]},"userFeeAmount":0,"fullPayOnCreditCard":true}
        On Error GoTo L1
        Dim lsMsg As String = ""
        Dim sMsg As String
        sMsg = Replace(psMsg, " ", "")
        sMsg = Replace(sMsg, ControlChars.Quote, "")
        Dim liPos As Integer
        liPos = InStr(sMsg, "payInfo", vbTextCompare)
        sMsg = Mid(sMsg, liPos + 9)
        liPos = InStr(sMsg, "]", vbTextCompare)
        sMsg = Mid(sMsg, 1, liPos - 1)
        lsMsg = sMsg
L0:
        On Error Resume Next
        Return lsMsg
L1:
        ErrorSave("getPayInfo:" & sMsg, "")
        Resume L0
    End Function
    ''' <summary>
    ''' Reads method, amount and maskedCreditCardNumber from each payment item.
    ''' "{method:CREDIT_CARD,amount:300},{method:POINT,amount:47}" sets the card amount to 300 and
    ''' the point amount to 47. Methods that do not appear stay 0, and a second item with the same
    ''' method replaces the first amount rather than adding to it. Returns True when every item was
    ''' read and False when an error stopped it, keeping any amounts already set.
    ''' </summary>
    Private Function getPayItemAmt(ByVal psPayInfo As String, ByRef psCardNo As String, ByRef pdCCardAmt As Decimal, ByRef pdPointAmt As Decimal, ByRef pdOneCardAmt As Decimal, ByRef pdDiscountAmt As Decimal) As Boolean
        'method":"CREDIT_CARD","amount":347,"maskedCreditCardNumber":"4050-56XX-XXXX-6325","issuerName":"\u4e2d\u570b\u4fe1\u8a17\u5546\u696d\u9280\u884c"}]},"userFeeAmount":0,"fullPayOnCreditCard":true}
        On Error GoTo L1
        pdCCardAmt = 0
        pdPointAmt = 0
        pdOneCardAmt = 0
        pdDiscountAmt = 0
        psCardNo = ""
        getPayItemAmt = False
        Dim pArr As String()
        Dim sItem As String
        ' Splitting on ",{" instead of "," keeps each item's own commas for the inner split.
        pArr = Split(psPayInfo, ",{")
        For Each sItem In pArr
            sItem = sItem.Replace("}", "")
            sItem = sItem.Replace("{", "")
            WriteLog("sItem:" & sItem)
            '取出付款方式及金額'
            Dim vArr() As String
            vArr = Split(sItem, ",")

            Dim lsMethod As String = ""
            Dim lsAmount As String = ""
            Dim lsCardNo As String = ""
            Dim i As Integer
            Dim vSplit() As String
            For i = 0 To vArr.Length - 1
                ' A value that contains a colon keeps only its text up to that colon.
                vSplit = Split(vArr(i), ":")
                Select Case vSplit(0)
                    Case "method"
                        lsMethod = vSplit(1)
                    Case "amount"
                        lsAmount = vSplit(1)
                    Case "maskedCreditCardNumber"
                        lsCardNo = vSplit(1)
                    Case Else

                End Select
            Next
            Select Case UCase(lsMethod)
                Case "CREDIT_CARD"
                    psCardNo = lsCardNo
                    pdCCardAmt = bmBase.ValFS(lsAmount)
                Case "POINT"
                    pdPointAmt = bmBase.ValFS(lsAmount)
                Case "BALANCE"
                    pdOneCardAmt = bmBase.ValFS(lsAmount)
                Case "DISCOUNT"
                    pdDiscountAmt = bmBase.ValFS(lsAmount)
                Case Else
            End Select
        Next
        getPayItemAmt = True
L0:
        On Error Resume Next
        Return getPayItemAmt
L1:
        ErrorSave("getPayItemAmt", "")
        Resume L0
    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Set by Dispose. RunHandle checks it only before each accept, so a worker already blocked in
    ''' AcceptTcpClient leaves its loop only at the next check after that call returns or throws.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Closes only the current client connection. The listener passed to the constructor is not
        ' closed here.
        If Not Me.disposedValue Then
            If disposing Then
                If Not IsNothing(sockClient) Then
                    sockClient.Close()
                End If
            End If
            Try

            Catch ex As Exception

            End Try
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
