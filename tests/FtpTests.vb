Imports PayServ2

''' <summary>A real FTP server (Debian's python3-pyftpdlib) on 127.0.0.1:2121, user pos, password secret.</summary>
Public Class FtpServer
    Implements IDisposable

    ''' <summary>
    ''' The folder is deleted and recreated when the server starts, so tests can read server-side
    ''' files directly and find only what they put there.
    ''' </summary>
    Public Shared ReadOnly Root As String = Path.Combine(ProgramFixture.Folder, "ftproot")
    Private ReadOnly moServer As Process

    Public Sub New()
        If Directory.Exists(Root) Then Directory.Delete(Root, True)
        Directory.CreateDirectory(Root)
        ' The -w switch gives the user write access. Standard error is redirected and drained by
        ' BeginErrorReadLine so the server's log does not block the server.
        moServer = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p 2121 -u pos -P secret -w -d " & Root) With {.UseShellExecute = False, .RedirectStandardError = True})
        moServer.BeginErrorReadLine()
        ' The constructor returns only once port 2121 accepts connections.
        WaitFor(Function() ProgramFixture.CanConnect(2121))
    End Sub

    ''' <summary>
    ''' Put writes the file straight into the server folder, bypassing FTP, and returns the text so
    ''' callers can compare it.
    ''' </summary>
    Public Shared Function Put(ByVal psFolder As String, ByVal psName As String, ByVal psText As String) As String
        Directory.CreateDirectory(Path.Combine(Root, psFolder))
        File.WriteAllText(Path.Combine(Root, psFolder, psName), psText)
        Return psText
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        moServer.Kill()
    End Sub
End Class

<Collection("program")>
Public Class FtpTests
    Implements IClassFixture(Of FtpServer)

    Private ReadOnly P As ProgramFixture
    ''' <summary>
    ''' xUnit builds a new test-class instance for each test, so the constructor empties this folder
    ''' before every test and old downloads cannot satisfy the assertions.
    ''' </summary>
    Private Shared ReadOnly Local As String = Path.Combine(ProgramFixture.Folder, "ftplocal")

    Public Sub New(ByVal poFixture As ProgramFixture, ByVal poServer As FtpServer)
        P = poFixture
        If Directory.Exists(Local) Then Directory.Delete(Local, True)
        Directory.CreateDirectory(Local)
    End Sub

    <Fact>
    Public Sub FitsFTP_Open_MKDir_ChDir_PutFile_ListFile_ReNameFile()
        ' A wrong password must make Open return False. This test passes "Y" as the fourth
        ' argument, and the next one passes "N" in the test it calls ActiveMode.
        Assert.False(New FitsFTP("127.0.0.1", "pos", "wrong", "Y", "2121").Open())
        Dim loFtp As New FitsFTP("127.0.0.1", "pos", "secret", "Y", "2121")
        Assert.True(loFtp.Open())
        Assert.True(loFtp.MKDir("send"))
        ' A failed ChDir into a missing folder still lets the following ChDir("send") succeed.
        Assert.False(loFtp.ChDir("nosuch"))
        Assert.True(loFtp.ChDir("send"))
        For Each lsName As String In {"A1.TXT", "A2.TXT", "B.DAT"}
            File.WriteAllText(Path.Combine(Local, lsName), "data " & lsName)
            Assert.True(loFtp.PutFile(Path.Combine(Local, lsName), lsName))
        Next
        Assert.Equal("data A1.TXT", File.ReadAllText(Path.Combine(FtpServer.Root, "send", "A1.TXT")))
        ' PutFile of a missing local file returns False.
        Assert.False(loFtp.PutFile(Path.Combine(Local, "NOSUCH.TXT"), "NOSUCH.TXT"))
        Dim loList As New List(Of String)
        Assert.True(loFtp.ListFile("*.TXT", loList))
        loList.Sort()
        ' The pattern *.TXT leaves out B.DAT, and the list is sorted first because the listing
        ' order is not fixed.
        Assert.Equal({"A1.TXT", "A2.TXT"}, loList)
        ' ChDir("send") succeeding again shows the session is back at the root after the listing,
        ' so the rename below works inside send.
        Assert.True(loFtp.ChDir("send"))
        Assert.True(loFtp.ReNameFile("B.DAT", "C.DAT"))
        Assert.True(File.Exists(Path.Combine(FtpServer.Root, "send", "C.DAT")))
        loFtp.Close()
    End Sub

    <Fact>
    Public Sub FitsFTP_GetFile_GetRenameFile_ActiveMode()
        FtpServer.Put("get", "X1.TXT", "one")
        FtpServer.Put("get", "X2.TXT", "two")
        FtpServer.Put("get", "Y.DAT", "why")
        Dim loFtp As New FitsFTP("127.0.0.1", "pos", "secret", "N", "2121")
        Assert.True(loFtp.Open())
        Assert.True(loFtp.ChDir("get"))
        Dim loList As New List(Of String)
        ' GetFile fills loList with the downloaded names; X*.TXT matches 2 of the 3 files.
        Assert.True(loFtp.GetFile(Local, "X*.TXT", loList))
        Assert.Equal(2, loList.Count)
        Assert.Equal("two", File.ReadAllText(Path.Combine(Local, "X2.TXT")))
        Assert.True(loFtp.ChDir("get"))
        ' A pattern that matches nothing makes GetFile return False.
        Assert.False(loFtp.GetFile(Local, "*.ZIP"))
        ' GetRenameFile downloads Y.DAT and renames the server copy to Y.OK, as the server listing
        ' below shows; the .TXT files stay as they were.
        Assert.True(loFtp.GetRenameFile(Local, "*.DAT"))
        Assert.Equal("why", File.ReadAllText(Path.Combine(Local, "Y.DAT")))
        Assert.Equal({"X1.TXT", "X2.TXT", "Y.OK"}, Directory.GetFiles(Path.Combine(FtpServer.Root, "get")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        loFtp.Close()
    End Sub

    <Fact>
    Public Sub UpdateButton_FetchesTheProgram_KeepsTheOldOne_AndPutsItBackWhenMissing()
        ' These are the settings the update button reads to reach the test server and its prog
        ' folder.
        SaveSetting("BKSendBHQ", "FTP", "FtpHostIP", "127.0.0.1")
        SaveSetting("BKSendBHQ", "FTP", "FtpPort", "2121")
        SaveSetting("BKSendBHQ", "FTP", "FtpUserName", "pos")
        SaveSetting("BKSendBHQ", "FTP", "FtpPassword", "secret")
        SaveSetting("BKSendBHQ", "FTP", "GetDir", "prog")
        SaveSetting("BK3", "BKSendBHQ", "chkPassiveMode", "Y")
        Dim lsProg As String = Path.Combine(ProgramFixture.Folder, "PayServ2.exe")
        ' The current program bytes are kept so the .OLD copy can be compared with them.
        Dim lbOld As Byte() = File.ReadAllBytes(lsProg)
        FtpServer.Put("prog", "PayServ2.EXE", "NEW PROGRAM")
        ' The Finally puts the original program back even when an assertion fails.
        Try
            Assert.Contains("程式更新完成", Update())
            Assert.Equal("NEW PROGRAM", File.ReadAllText(lsProg))
            Assert.Equal(lbOld, File.ReadAllBytes(lsProg & ".OLD"))
        Finally
            File.Delete(lsProg)
            File.Move(lsProg & ".OLD", lsProg)
        End Try
        ' Without the server copy the second update fails, names the missing file, and leaves the
        ' local program unchanged.
        File.Delete(Path.Combine(FtpServer.Root, "prog", "PayServ2.EXE"))
        Assert.Contains("程式更新失敗:PayServ2.EXE", Update())
        Assert.Equal(lbOld, File.ReadAllBytes(lsProg))
        Assert.True(OnUi(P.Main, Function() Find(P.Main, "cmdUpdateProg").Visible))
    End Sub

    ''' <summary>Clicks 更新版本 and returns the outcome that the message window shows, closing it.</summary>
    Private Function Update() As String
        ' Clicks the update button, waits for frmMsg, reads its text, closes it, and waits until
        ' it hides so the next lookup does not find it again.
        Click(P.Main, P.Main, "cmdUpdateProg")
        Dim loMsg As Form = Dialog(P.Main, "frmMsg")
        Dim lsText As String = TextOf(loMsg, "txtMsg")
        Click(P.Main, loMsg, "cmdExit")
        WaitFor(Function() Not OnUi(P.Main, Function() loMsg.Visible))
        Return lsText
    End Function
End Class
