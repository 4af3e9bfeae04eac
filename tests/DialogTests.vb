Imports PayServ2

<Collection("program")>
Public Class DialogTests
    ''' <summary>
    ''' Shared fixture of the "program" collection; every UI call in these tests is marshalled to
    ''' its Main window.
    ''' </summary>
    Private ReadOnly P As ProgramFixture

    Public Sub New(ByVal poFixture As ProgramFixture)
        P = poFixture
    End Sub

    ''' <summary>Runs Driver in a second program run; returns what it printed.</summary>
    Private Function RunDriver(ByVal psScenario As String) As String
        ' The scenario runs in a separate mono process of the test assembly because both scenarios
        ' end the program, which would end this test run too. Standard output is redirected as
        ' UTF-8 so the Chinese text the child prints survives. The working folder is the program
        ' folder, so the child reads the same PayServ2.ini.
        Dim loRun As Process = Process.Start(New ProcessStartInfo("mono", "PayServ2.Tests.exe " & psScenario) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Encoding.UTF8, .WorkingDirectory = ProgramFixture.Folder})
        ' The child gets at most 60 s; a hung child is killed so it does not outlive the test, and
        ' the assertion below then reports it.
        Dim lbEnded As Boolean = loRun.WaitForExit(60000)
        If Not lbEnded Then loRun.Kill()
        ' For the "password" scenario this output holds the message text the child printed.
        Dim lsOut As String = loRun.StandardOutput.ReadToEnd()
        Assert.True(lbEnded, "the program did not end")
        ' Exit code 0 is required, so a scenario that throws inside the child fails here.
        Assert.Equal(0, loRun.ExitCode)
        Return lsOut
    End Function

    <Fact>
    Public Sub SetPassword_KeyboardWritesTheIni_ShowsTheMessage_AndEnds_CancelChangesNothing_ExitEnds()
        ' The Finally puts TCPPWD back to 1111 whatever fails, because other tests expect the line
        ' TCPPWD:1111 among the start-up lines.
        Try
            Assert.Contains("新密碼設定完成, 程式需重新啟動", RunDriver("password"))
            ' The child pressed A, 1, 2, 3 and then OK, so the ini must now hold A123.
            Assert.Equal("A123", bmBase.getIni(ProgramFixture.IniFile, "PARAM", "TCPPWD"))
            ' The ini is reset before the cancel run, so any change made by cancelling would show
            ' as a value other than 1111.
            bmBase.putIni(ProgramFixture.IniFile, "PARAM", "TCPPWD", "1111")
            RunDriver("cancel")
            Assert.Equal("1111", bmBase.getIni(ProgramFixture.IniFile, "PARAM", "TCPPWD"))
        Finally
            bmBase.putIni(ProgramFixture.IniFile, "PARAM", "TCPPWD", "1111")
        End Try
    End Sub

    ''' <summary>Double-clicks psLabel; returns the title and text of the window it opens, closing it.</summary>
    Private Function ViewFile(ByVal psLabel As String) As String
        DoubleClick(P.Main, psLabel)
        Dim loMsg As Form = Dialog(P.Main, "frmMsg")
        Dim lsText As String = TextOf(loMsg, "txtMsg")
        Dim lsTitle As String = OnUi(P.Main, Function() loMsg.Text)
        Click(P.Main, loMsg, "cmdExit")
        ' Waiting until the window hides keeps a later Dialog lookup from finding this same
        ' frmMsg.
        WaitFor(Function() Not OnUi(P.Main, Function() loMsg.Visible))
        ' Title and text are joined by a line feed, so callers can check the title with
        ' StartsWith(title & vbLf).
        Return lsTitle & vbLf & lsText
    End Function

    <Fact>
    Public Sub ViewLogAndErrorFile_ByDoubleClick_AMissingFileIsNamed()
        ' Double-clicking the date label opens the log file, and the window title must be the log
        ' path.
        Dim lsLog As String = ViewFile("lblDate")
        Assert.StartsWith(bmBase.gLOGFile & vbLf, lsLog)
        ' The log must hold the start-up parameter line that was written when the window opened.
        Assert.Contains("啟動參數:TCPPWD:1111", lsLog)
        ' With the error file deleted, double-clicking lblMode opens no window; the status label
        ' names the missing file instead.
        File.Delete(bmBase.gERRFile)
        DoubleClick(P.Main, "lblMode")
        Assert.True(WaitFor(Function() TextOf(P.Main, "lblMsg") = "沒找到檔案:" & bmBase.gERRFile))
        ' Writing an error recreates the file, and the viewer shows the entry as the method name,
        ' the exception type and its message.
        bmBase.WriteErr(New IOException("disk full"), "Save")
        Assert.Contains("Save IOException:disk full", ViewFile("lblMode"))
    End Sub

    <Fact>
    Public Sub MemoryLine_RefreshedByDoubleClick()
        ' The label is cleared first, so the wait below can only pass once the double-click has
        ' rewritten it.
        OnUi(P.Main, Function() Find(P.Main, "lblMsg").Text = "")
        DoubleClick(P.Main, "lblMsg")
        ' The Like pattern's * lets any figures stand for the total and free memory.
        Assert.True(WaitFor(Function() TextOf(P.Main, "lblMsg") Like "總記憶體: *K, 可用量: *K"))
    End Sub

    ''' <summary>
    ''' Calls a dialog of poForm on the window's thread, runs poWhileShown once it shows, presses
    ''' psButton (Nothing: it closes by itself) and returns what the call returned.
    ''' </summary>
    Private Function Answer(ByVal poForm As Form, ByVal poCall As Func(Of Object), ByVal psButton As String, Optional ByVal poWhileShown As Action = Nothing) As Object
        ' BeginInvoke queues the dialog call on the UI thread and returns at once. This thread can
        ' then press buttons while the modal dialog holds the UI thread inside poCall.
        Dim loCall As IAsyncResult = P.Main.BeginInvoke(poCall)
        ' The form is polled until it is visible, so poWhileShown and the button press act on the
        ' shown dialog.
        Assert.True(WaitFor(Function() OnUi(P.Main, Function() poForm.Visible)))
        If poWhileShown IsNot Nothing Then poWhileShown()
        If psButton IsNot Nothing Then Click(P.Main, poForm, psButton)
        ' The dialog gets at most 20 s to close; EndInvoke then hands back whatever poCall
        ' returned.
        Assert.True(loCall.AsyncWaitHandle.WaitOne(20000), "the dialog did not close")
        Return P.Main.EndInvoke(loCall)
    End Function

    Private Function Shows(ByVal poForm As Form, ByVal psName As String) As Boolean
        ' Find and Visible run on the UI thread because the controls belong to it.
        Return OnUi(P.Main, Function() Find(poForm, psName).Visible)
    End Function

    <Fact>
    Public Sub FrmMsg_SureShowMsgShowMsgLFShowGO()
        ' The frmMsg is built on the UI thread and reused for every call below.
        Dim loMsg As frmMsg = OnUi(P.Main, Function() New frmMsg())
        ' Sure with the captions "好" and "不要" must show "好" on cmdOK while it is open, and
        ' pressing OK returns True.
        Assert.True(Answer(loMsg, Function() loMsg.Sure("付款?", "", "好", "不要"), "cmdOK", Sub() Assert.Equal("好", TextOf(loMsg, "cmdOK"))))
        ' Closing Sure with cmdExit returns False.
        Assert.False(Answer(loMsg, Function() loMsg.Sure("付款?"), "cmdExit"))
        Assert.False(Answer(loMsg, Function() loMsg.ShowMsg("再試?", "", True), "cmdExit"))
        ' The one-argument ShowMsg hides cmdOK and returns True even when it is closed with
        ' cmdExit.
        Assert.True(Answer(loMsg, Function() loMsg.ShowMsg("完成"), "cmdExit", Sub() Assert.False(Shows(loMsg, "cmdOK"))))
        ' The "y" flag makes cmdExit return False, and the second argument becomes the window
        ' title.
        Assert.False(Answer(loMsg, Function() loMsg.ShowMsg("再試?", "標題", "y"), "cmdExit", Sub() Assert.Equal("標題", OnUi(P.Main, Function() loMsg.Text))))
        ' With a number as its second argument and no button pressed, the dialog must close by
        ' itself, with cmdExit hidden meanwhile.
        Assert.True(Answer(loMsg, Function() loMsg.ShowMsg("等一下", 1, True), Nothing, Sub() Assert.False(Shows(loMsg, "cmdExit"))))
        Answer(loMsg, Function()
                          loMsg.ShowMsgLF("大字", 1)
                          Return True
                      End Function, Nothing, Sub() Assert.True(Shows(loMsg, "cmdExit")))
        ' ShowGO returns without waiting for an answer, so it is called directly on the UI thread
        ' rather than through Answer. The window is visible right after the call and must hide on
        ' its own within the wait below.
        OnUi(P.Main, Function()
                         loMsg.ShowGO("通知", "", 1)
                         Return True
                     End Function)
        Assert.True(OnUi(P.Main, Function() loMsg.Visible))
        Assert.True(WaitFor(Function() Not OnUi(P.Main, Function() loMsg.Visible), 5))
        ' A ShowGO window still open, whose timer would hide it within a second, is followed by a dialog that waits for its answer.
        Dim loStillShown As Action = Sub()
                                         Thread.Sleep(1500)
                                         Assert.True(OnUi(P.Main, Function() loMsg.Visible))
                                     End Sub
        ' Both Sure and ShowMsg with "Y" must return True when OK is pressed after an open ShowGO.
        Assert.True(Answer(loMsg, Function()
                                      loMsg.ShowGO("通知", "", 0)
                                      Return loMsg.Sure("付款?")
                                  End Function, "cmdOK", loStillShown))
        Assert.True(Answer(loMsg, Function()
                                      loMsg.ShowGO("通知", "", 0)
                                      Return loMsg.ShowMsg("再試?", "標題", "Y")
                                  End Function, "cmdOK", loStillShown))
    End Sub

    <Fact>
    Public Sub FrmSure_SureAndShowMsg()
        ' Without caption arguments, frmSure labels cmdOK "是".
        Dim loSure As frmSure = OnUi(P.Main, Function() New frmSure())
        Assert.True(Answer(loSure, Function() loSure.Sure("刪除?"), "cmdOK", Sub() Assert.Equal("是", TextOf(loSure, "cmdOK"))))
        Assert.True(Answer(loSure, Function() loSure.ShowMsg("完成", "", False), "cmdExit", Sub() Assert.False(Shows(loSure, "cmdOK"))))
        ' The fourth and fifth arguments caption the buttons ("留" on cmdExit), and "Y" makes
        ' cmdExit return False.
        Assert.False(Answer(loSure, Function() loSure.ShowMsg("刪除?", "", "Y", "刪", "留"), "cmdExit", Sub() Assert.Equal("留", TextOf(loSure, "cmdExit"))))
    End Sub

    <Fact>
    Public Sub FrmANumKey_ShowInputEnterPWDShowInput2()
        Dim loKeys As frmANumKey = OnUi(P.Main, Function() New frmANumKey())
        Dim lsText As String = ""
        ' ShowInput starts from "12" and writes its result back into lsText. Pressing 3, back, Q
        ' and then OK goes 12 → 123 → 12 → 12Q. All presses happen inside the action, so no button
        ' is passed.
        Assert.True(Answer(loKeys, Function() loKeys.ShowInput(lsText, "12"), Nothing,
                           Sub()
                               For Each lsKey As String In {"cmdNum3", "cmdBack", "cmdKeyQ", "cmdOK"}
                                   Click(P.Main, loKeys, lsKey)
                               Next
                           End Sub))
        Assert.Equal("12Q", lsText)
        ' EnterPWD opens with an empty field even though "12" is passed. Pressing 9 and then OK
        ' leaves "9".
        Assert.True(Answer(loKeys, Function() loKeys.EnterPWD(lsText, "12"), "cmdOK",
                           Sub()
                               Assert.Equal("", TextOf(loKeys, "txtKey"))
                               Click(P.Main, loKeys, "cmdNum9")
                           End Sub))
        Assert.Equal("9", lsText)
        ' Closing the form without a button makes ShowInput return False. Close is queued through
        ' BeginInvoke because the action runs off the UI thread.
        Assert.False(Answer(loKeys, Function() loKeys.ShowInput(lsText), Nothing, Sub() P.Main.BeginInvoke(New Action(AddressOf loKeys.Close))))
        ' ShowInput2 shows its second argument in lblMsg. Closed with cmdExit it returns False,
        ' yet lsText becomes "77", its third argument.
        Assert.False(Answer(loKeys, Function() loKeys.ShowInput2(lsText, "新密碼", "77"), "cmdExit", Sub() Assert.Equal("新密碼", TextOf(loKeys, "lblMsg"))))
        Assert.Equal("77", lsText)
    End Sub
End Class
