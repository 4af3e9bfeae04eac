' Runs a TCP listening service behind a Windows form. initForm reads the port, password, text mode
' and thread count from the program's ini file and shows them in the grid. StartService then opens
' one listener and starts that many CClientHandle objects on background threads, all sharing it.
' Handlers report through their Notify event into a locked message list, which Timer1_Tick drains
' into the grid and log once a second. The service starts from the Exec button, or by itself when
' TimerStart fires after 70 seconds, so initForm must have run first.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System
Imports System.Drawing.Printing
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Newtonsoft.Json
Imports System.Windows.Forms

Public Class fmMain
    Private Const ENDCHAR As Byte = &H3

    ''' <summary>
    ''' Version text shown in lblProgID by initForm.
    ''' </summary>
    Private msVerID As String = "R.191022"
    Private msPrintPO As String   'Purchase Order print port
    Private msPrintOrderCopy As String = ""
    Private mbAreaPrinter As Boolean = False
    ''' <summary>
    ''' Queue shared between the handler threads, which add to it, and the form's thread, which
    ''' empties it; every access takes a lock on the list itself.
    ''' </summary>
    Private mMsgList As New List(Of String)
    'initGlobal 變數 ------------------------
    Private msPortNo As String
    ''' <summary>
    ''' Read once in initForm, so a new value saved by cmdSetTCPPWD_Click only takes effect after a
    ''' restart.
    ''' </summary>
    Private msTCPPWD As String
    Private msUTF8MODE As String   'UTF8/BIG5 判斷, 沒有設定值視為 BIG5, Y 則 為 UTF8, N 則為 BIG5
    Private msAPID As String
    '-----------------------------------------

    Private moServ As CServMO
    Private msCntStrMenu As String = ""

    'socket
    Private sockServer As TcpListener
    ''' <summary>
    ''' Parsed from msPortNo when the service starts, not when the form loads, so a bad PortNo value
    ''' only fails at start.
    ''' </summary>
    Private miPortNo As Integer

    ' Handle thread object
    Private Const MAX_THREAD As Integer = 20

    'Server Handle
    Private tHandle(MAX_THREAD) As Threading.Thread
    ''' <summary>
    ''' Both arrays hold MAX_THREAD + 1 slots because VB array bounds are upper bounds, but only
    ''' indexes 0 to miThreadCount - 1 are filled.
    ''' </summary>
    Private oHandle(MAX_THREAD) As CClientHandle
    ''' <summary>
    ''' Clamped in initForm: a value above MAX_THREAD becomes MAX_THREAD, and zero, negative, empty
    ''' or non-numeric text becomes 3.
    ''' </summary>
    Private miThreadCount As Integer
    '-----------------------------------------

    Private Sub StopService()
        Dim idx As Integer
        Try
            ' Only the slots StartService filled are disposed; it relies on miThreadCount being
            ' unchanged since the start.
            For idx = 0 To miThreadCount - 1
                ' Handlers are disposed before the listener is stopped, and the thread references
                ' are just dropped, since the threads are background threads.
                oHandle(idx).Dispose()
                tHandle(idx) = Nothing
            Next

            ' Any exception in the loop skips this line, so the listener can stay open; the error
            ' is only saved, and cmdStop_Click still swaps the buttons.
            sockServer.Stop()

        Catch ex As Exception
            ErrorSave("StopService", "")
        End Try
    End Sub

    Private Sub StartService()

        Dim idx As Integer
        Dim strID As String
        Try
            ' A non-numeric PortNo, or a port in use, throws here: the error is logged and passed
            ' on to cmdExec_Click before any handler thread is created, so the service stays stopped.
            miPortNo = CInt(msPortNo)
            sockServer = New TcpListener(IPAddress.Any, miPortNo)
            sockServer.Start()
        Catch ex As Exception
            WriteErr(ex, "RunServ. sockServ.Start")
            Throw
        End Try

        Try
            ' Every handler gets the same listener and its own ID, such as ID_0, ID_1 and ID_2 for
            ' the default count of 3.
            For idx = 0 To miThreadCount - 1
                strID = "ID_" & idx
                oHandle(idx) = New CClientHandle(sockServer, miPortNo, strID, msUTF8MODE)
                ' The handler must be wired before its thread starts, or early Notify messages
                ' would be lost.
                AddHandler oHandle(idx).Notify, AddressOf NotifyEventHandler
                tHandle(idx) = New Threading.Thread(AddressOf oHandle(idx).RunHandle)
                tHandle(idx).SetApartmentState(Threading.ApartmentState.STA)
                ' Background threads do not keep the process alive, so End in cmdExit_Click or
                ' cmdSetTCPPWD_Click ends them too.
                tHandle(idx).IsBackground = True
                tHandle(idx).Start()
            Next
        Catch ex As Exception
            ' Not rethrown: handlers already started keep running, and cmdExec_Click still treats
            ' the service as started.
            WriteErr(ex, "RunServ. starthandle")
        End Try
    End Sub

    Private Sub initForm()

        ' With Resume Next at L1, any failing step is logged by ErrorProc and the rest of the
        ' setup still runs.
        On Error GoTo L1
        Dim ls As String = ""
        Dim lsMsg As String = ""
        gINIFile = App.Path & "\" & App.EXEName & ".ini"
        gERRFile = App.Path & "\" & App.EXEName & ".err"
        gLOGFile = App.Path & "\" & App.EXEName & ".log"

        Dim lsData As String = getIni("JKOS", "DataPath")
        ' If DataPath is empty or names a missing folder, a JKOS folder under the program's path
        ' is used and created if needed.
        If lsData = "" OrElse Not DirExists(lsData) Then
            lsData = App.Path
            lsData = AddBackslash(lsData, "\") & "JKOS"
        End If
        If Not DirExists(lsData) Then System.IO.Directory.CreateDirectory(lsData)

        Dim ToolTip1 As New ToolTip()
        ToolTip1.SetToolTip(lblProgID, App.UpdateDate)

        lblDate.Text = Format(System.DateTime.Today, "yyyy-MM-dd")
        lblProgID.Text = msVerID

        InitGlobal("PayServ2.ini", ".")

        Me.Top = 0
        Me.Left = 0

        ls = getIni(gINIFile, "PARAM", "TCPPWD")
        If ls = "" Then
            msTCPPWD = "1111"
        Else
            msTCPPWD = ls
        End If

        msUTF8MODE = getIni(gINIFile, "PARAM", "UTF8MODE")
        If msUTF8MODE <> "" Then msUTF8MODE = UCase(msUTF8MODE)

        msPortNo = getIni(gINIFile, "PARAM", "PortNo")
        If msPortNo = "" Then msPortNo = "3710"

        msAPID = getIni(gINIFile, "PARAM", "APID")
        If msAPID = "" Then msAPID = "BK35"

        ls = getIni(gINIFile, "PARAM", "ThreadCount")
        ' Val returns 0 for empty or non-numeric text, which the next check turns into 3; for
        ' example, 25 becomes 20.
        miThreadCount = Val(ls)
        If miThreadCount > MAX_THREAD Then
            miThreadCount = MAX_THREAD
        ElseIf miThreadCount < 1 Then
            miThreadCount = 3
        End If

        Me.Cursor = Cursors.WaitCursor

        fgList.Rows = 1
        fgList.Cols = 3
        fgList.TextMatrix(0, 0) = " Time"
        fgList.TextMatrix(0, 1) = " Type"
        fgList.TextMatrix(0, 2) = " Message"
        fgList.ColWidth(0) = 180
        fgList.ColWidth(1) = 120
        fgList.ColWidth(2) = 420

        lsMsg = _T("啟動參數", "")
        writeFG(lsMsg, "TCPPWD:" & msTCPPWD)
        writeFG(lsMsg, "LLID:" & LLID)
        writeFG(lsMsg, "UTF8MODE:" & msUTF8MODE)
        writeFG(lsMsg, "PortNO:" & msPortNo)
        writeFG(lsMsg, "ThreadCount:" & miThreadCount)

        Dim lsPath As String = System.Windows.Forms.Application.StartupPath
        Dim lsFilePath As String
        Dim lsName As String
        lsFilePath = System.Reflection.Assembly.GetExecutingAssembly.Location
        lsName = System.IO.Path.GetFileName(lsFilePath)
        Dim fileInfo As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(lsPath & "\" & lsName)
        '顯示IP
        Dim IP As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName)
        Dim sIPAddr As String
        Dim actualIP As IPAddress
        ' Only IPv4 addresses are listed; IPv6 entries of the host are skipped.
        For Each actualIP In IP.AddressList
            If actualIP.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                sIPAddr = actualIP.ToString()
                writeFG(_T("本機 IP ", ""), sIPAddr)
            End If
        Next
        writeFG(_T("程式日期", ""), CStr(fileInfo.LastWriteTime))
        writeFG(_T("執行路徑", ""), lsPath & "\" & lsName)
        cmdStop.Visible = False
        cmdExec.Visible = True
        ' 70000 ms, so the service starts by itself about 70 seconds after loading unless cmdExec
        ' is clicked first.
        TimerStart.Interval = 70000
        TimerStart.Enabled = True
        Timer1.Interval = 1000
        Timer1.Enabled = True


        showMemUsage()
        initCaption(Me)


        pag1.Text = _T("作業", "")
        pag2.Text = _T("設定", "")

        Me.Cursor = Cursors.Default
L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorProc("initForm")
        Resume Next
    End Sub

    Private Sub writeFG(ByVal psType As String, ByVal psMessage As String)

        On Error GoTo L1

        Dim ls As String
        '清除

        If psType = "-" And psMessage = "-" Then
            fgList.Rows = 1
            Exit Sub
        End If

        ' Time, type and message are tab-separated to fill the three columns set up in initForm.
        ls = Format(Now(), "yyyy-MM-dd HH:mm:ss") & vbTab & psType & vbTab & psMessage
        fgList.AddItem(ls)

        WriteLog(psType & ":" & psMessage)

L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorProc("writeFG")
        Resume Next
    End Sub


    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click

        End
    End Sub

    Private Sub fmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        initForm()

    End Sub

    Private Sub cmdExec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExec.Click

        On Error GoTo L1

        ' Stops the automatic start so a manual click does not lead to a second StartService call.
        TimerStart.Enabled = False
        ' If StartService throws, control jumps through L1 to L0, so the buttons keep their
        ' stopped state.
        StartService()
        cmdStop.Visible = True
        cmdExec.Visible = False
        cmdSetTCPPWD.Visible = False
        Me.WindowState = FormWindowState.Minimized

L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorProc("cmdExec_Click")
        Resume L0
    End Sub

    Private Sub cmdStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdStop.Click

        On Error GoTo L1

        StopService()
        cmdStop.Visible = False
        cmdExec.Visible = True
        cmdSetTCPPWD.Visible = True
        ' Lets the button changes repaint before the log line is written.
        System.Windows.Forms.Application.DoEvents()
        writeFG("", "Service stop.")
L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorProc("cmdStop_Click")
        Resume Next
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        Dim sTime As String = Format(Now, "HH:mm:ss")
        lblMode.Text = sTime

        ' The grid is cleared once it passes 1000 rows, so older lines stay only in the log file.
        If fgList.Rows > 1000 Then fgList.Rows = 1
        Dim ls As String
        ' The lock is held while writeFG writes to the grid and log, so handler threads calling
        ' NotifyEventHandler wait until the queue is empty.
        SyncLock mMsgList
            Do While mMsgList.Count <> 0
                ls = mMsgList.Item(0)
                writeFG(_T("連線", ""), ls)
                mMsgList.RemoveAt(0)
            Loop
        End SyncLock

    End Sub

    Private Sub lblMsg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblMsg.Click
    End Sub

    Private Sub lblMsg_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblMsg.DoubleClick
        showMemUsage()
    End Sub

    Private Sub showMemUsage()
        Dim lnFreeMem As Integer   '空閒記憶體
        Dim lnAllMem As Integer    'RAM大小
        ' Byte counts are divided by 1024 and stored as whole kilobytes.
        lnFreeMem = My.Computer.Info.AvailablePhysicalMemory / 1024  '空閒記憶體 
        lnAllMem = My.Computer.Info.TotalPhysicalMemory / 1024       'RAM大小

        lblMsg.Text = _T("總記憶體", "") + ": " + Format(lnAllMem, "#,##0") + "K, " + _T("可用量", "") + ": " + Format(lnFreeMem, "#,##0") + "K"
    End Sub


    Private Sub cmdSetTCPPWD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSetTCPPWD.Click

        On Error GoTo L1
        Dim lsNewPWD As String = ""
        Dim lsMsg As String
        ' If the input box is cancelled, nothing is written and the old password stays.
        If frmANumKey.ShowInput2(lsNewPWD, _T("請輸入新密碼(4碼英數字)", ""), "") = False Then
            Exit Sub
        End If
        putIni(gINIFile, "PARAM", "TCPPWD", lsNewPWD)
        lsMsg = _T("新密碼設定完成, 程式需重新啟動", "")

        frmMsg.ShowMsg(lsMsg, "", False)
        End
L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorProc("cmdSetTCPPWD_Click")
        Resume Next
    End Sub

    Private Sub lblProgID_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblProgID.Click

        On Error GoTo L1

        Dim lsPath As String = System.Windows.Forms.Application.StartupPath
        Dim lsFilePath As String
        Dim lsName As String
        lsFilePath = System.Reflection.Assembly.GetExecutingAssembly.Location
        lsName = System.IO.Path.GetFileName(lsFilePath)
        Dim fileInfo As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(lsPath & "\" & lsName)
        Dim ToolTip1 As New ToolTip()
        ' Replaces the tooltip that initForm set from App.UpdateDate with the file's creation
        ' time.
        ToolTip1.SetToolTip(lblProgID, CStr(fileInfo.CreationTime))

L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorProc("ProcessName")
        Resume Next
    End Sub

    Private Sub fmMain_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        Try
        Catch ex As Exception
            ErrorProc("ProcessName")
        End Try
    End Sub


    Private Sub pag1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pag1.Click

    End Sub

    Private Sub fmMain_MaximizedBoundsChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MaximizedBoundsChanged

    End Sub

    Private Sub TimerStart_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerStart.Tick
        Try
            TimerStart.Enabled = False
            ' Runs the same path as a manual click, including the error handling in cmdExec_Click.
            cmdExec.PerformClick()
        Catch ex As Exception
            ErrorProc("TimerStart")
        End Try
    End Sub

    ''' <summary>
    ''' Only queues the text and never touches controls, so messages reach the grid within about a
    ''' second, on the next Timer1 tick.
    ''' </summary>
    Sub NotifyEventHandler(ByVal psMessage As String)
        '自訂事件Notify
        On Error GoTo L1
        Dim lsErrMsg As String = ""
        Dim lsUserID As String = ""
        ' Raised on the handler threads while Timer1_Tick empties the list on the window's thread.
        SyncLock mMsgList
            mMsgList.Add(psMessage)
        End SyncLock
L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorSave("NotifyEventHandler", "")
        Resume Next
    End Sub

    Private Sub lblDate_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblDate.DoubleClick
        On Error GoTo L1
        Dim lsErrMsg As String = ""
        Dim lsUserID As String = ""
        ' Opens the log file that writeFG appends to, or shows its expected path in lblMsg if it
        ' does not exist yet.
        If FileExists(gLOGFile) Then
            Call OpenTxtFile(gLOGFile)
        Else
            lsErrMsg = _T("沒找到檔案:", "") & gLOGFile
            DisplblMsg(lblMsg, lsErrMsg, 0)
        End If

L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorProc("lblDate_DoubleClick")
        Resume Next
    End Sub

    Private Sub lblMode_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblMode.DoubleClick
        On Error GoTo L1
        Dim lsErrMsg As String = ""
        Dim lsUserID As String = ""
        ' Same as lblDate_DoubleClick, but for the error file.
        If FileExists(gERRFile) Then
            Call OpenTxtFile(gERRFile)
        Else
            lsErrMsg = _T("沒找到檔案:", "") & gERRFile
            DisplblMsg(lblMsg, lsErrMsg, 0)
        End If

L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorProc("lblMode_DoubleClick")
        Resume Next
    End Sub

    Private Sub cmdUpdateProg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdateProg.Click
        On Error GoTo L1
        ' Hidden during the update and shown again at L0, which runs whether FTPUpdateProg
        ' succeeds or fails.
        cmdUpdateProg.Visible = False
        DoEvents()
        Dim lsProgName As String = App.EXEName & ".EXE"

        FTPUpdateProg(lsProgName, True)
L0:
        On Error Resume Next
        cmdUpdateProg.Visible = True
        Exit Sub
L1:
        ErrorProc("cmdUpdateProg_Click")
        Resume Next
    End Sub

End Class
