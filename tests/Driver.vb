''' <summary>
''' A second program run for the jobs that end the program (End): mono PayServ2.Tests.exe
''' password|cancel. It opens fmMain as the program does and uses 設定連線密碼.
''' </summary>
Public Module Driver
    Public Sub Main(ByVal args As String())
        Console.OutputEncoding = New UTF8Encoding(False)
        Dim loMain As New PayServ2.fmMain()
        AddHandler loMain.Shown, Sub() ThreadPool.QueueUserWorkItem(Sub() Script(loMain, args(0)))
        Application.Run(loMain)
    End Sub

    Private Sub Script(ByVal poMain As Form, ByVal psScenario As String)
        Click(poMain, poMain, "cmdSetTCPPWD")
        Dim loKeys As Form = Dialog(poMain, "frmANumKey")
        If psScenario = "password" Then
            For Each lsKey As String In {"cmdKeyA", "cmdNum1", "cmdNum2", "cmdNum3", "cmdOK"}
                Click(poMain, loKeys, lsKey)
            Next
            Dim loMsg As Form = Dialog(poMain, "frmMsg")
            Console.WriteLine(TextOf(loMsg, "txtMsg"))
            Click(poMain, loMsg, "cmdExit")
        Else
            Click(poMain, loKeys, "cmdExit")
            WaitFor(Function() Not OnUi(poMain, Function() loKeys.Visible))
            Click(poMain, poMain, "cmdExit")
        End If
    End Sub
End Module
