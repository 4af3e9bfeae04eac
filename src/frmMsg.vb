' Shows a message in one reusable form and, for modal calls, turns the way it closed into a
' Boolean. ShowGO opens it modeless with Timer1 closing it after a number of seconds, while Sure
' and the ShowMsg overloads open it with ShowDialog. ShowMsgLF and the timed ShowMsg also run
' Timer1. miTick and miWaitTime are shared between the show methods and Timer1_Tick, so the timed
' methods reset miTick before starting the timer. Every modal call hides the form and drops its
' handle first, so a window that ShowGO left open can be reused.
Option Compare Text
Public Class frmMsg
    ''' <summary>
    ''' Limit for Timer1_Tick: the form closes on the first tick at which miTick is greater than
    ''' this value.
    ''' </summary>
    Dim miWaitTime As Integer = 0
    ''' <summary>
    ''' Ticks counted since the last show. ShowGO, ShowMsgLF and the ShowMsg overloads that take a
    ''' timeout or pbReturn reset it to 0.
    ''' </summary>
    Dim miTick As Integer = 0

    '2012/10/5
    Public Sub ShowGO(ByVal psMsg As String, Optional ByVal psTitle As String = "", Optional ByVal piWaitTime As Integer = 7)
        ' Opens the form modeless without cmdOK and returns at once. With piWaitTime 7 and a 1000
        ' ms interval, the eighth tick makes miTick 8 > 7, so the message stays about eight
        ' seconds. Errors go to ErrorProc and the sub returns without raising them.
        On Error GoTo L1

        Dim ls動作 As String = ""
        Dim ls異常 As String = ""

        txtMsg.Text = psMsg
        If psTitle = "" Then
            Me.Text = _T("訊息視窗")
        Else
            Me.Text = psTitle
        End If
        cmdOK.Visible = False
        miTick = 0
        miWaitTime = piWaitTime
        Timer1.Interval = 1000
        Timer1.Enabled = True
        Me.Show()

L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorProc("ShowGO")
        Resume L0
    End Sub
    ''' <summary>
    ''' Opens a modal question with cmdOK shown and returns True only when ShowDialog reports OK. It
    ''' has no error handler, so failures reach the caller.
    ''' </summary>
    Public Function Sure(ByVal psMsg As String, Optional ByVal psTitle As String = "", Optional ByVal psOKButtonText As String = "", Optional ByVal psCancelButtonText As String = "") As Boolean
        txtMsg.Text = psMsg
        If psTitle = "" Then
            Me.Text = _T("訊息視窗")
        Else
            Me.Text = psTitle
        End If
        cmdOK.Visible = True
        If psOKButtonText = "" Then
            cmdOK.Text = _T("確定")
        Else
            cmdOK.Text = psOKButtonText
        End If
        If psCancelButtonText = "" Then
            cmdExit.Text = _T("取消")
        Else
            cmdExit.Text = psCancelButtonText
        End If
        ' As in ShowMsg: a window that ShowGO showed is hidden, loses its handle, and its timer stops.
        If Me.Visible Then Me.Hide()
        Me.DestroyHandle()
        Timer1.Enabled = False

        If Me.ShowDialog = DialogResult.OK Then
            Sure = True
        Else
            Sure = False
        End If
    End Function
    ''' <summary>
    ''' Opens a modal message with Timer1 off, so only the user closes it. With pbReturn False only
    ''' cmdExit shows and any close returns True. With pbReturn True the result is True only on OK.
    ''' </summary>
    Public Function ShowMsg(ByVal psMsg As String, _
                            Optional ByVal psTitle As String = "", _
                            Optional ByVal pbReturn As Boolean = False) As Boolean

        On Error GoTo L2

        Dim ls動作 As String = ""
        Dim ls異常 As String = ""

        ShowMsg = False

        If Me.Visible Then
            Me.Hide()
        End If
        ' Mono's ShowDialog disables every open form, and one that ShowGO showed stays open until its
        ' handle goes: without this the dialog would take no click.
        Me.DestroyHandle()

        txtMsg.Text = psMsg
        If psTitle = "" Then
            Me.Text = _T("訊息視窗")
        Else
            Me.Text = psTitle
        End If
        cmdOK.Visible = pbReturn '20130402
        miTick = 0
        miWaitTime = 0
        Timer1.Enabled = False

        If ShowDialog = DialogResult.OK Then
            Return True
        Else
            Timer1.Enabled = False
            If pbReturn = False Then
                Return True
            Else
                Return False
            End If
        End If

        ShowMsg = True
L1:
        On Error Resume Next
        Exit Function
L2:
        ' ShowMsg is still False here, so an error before the dialog returns reports False.
        ErrorSave("ShowMsg", ls動作)
        Resume L1
        Exit Function
    End Function
    ''' <summary>
    ''' Works like the timed ShowMsg below, but first gives txtMsg a 28 point bold font, which stays
    ''' on this form instance for later calls.
    ''' </summary>
    Sub ShowMsgLF(ByVal psMsg As String, ByVal piTimeOut As Integer, Optional ByVal pbMustWait As Boolean = False)
        On Error GoTo L1

        Dim ls動作 As String = ""
        Dim ls異常 As String = ""

        txtMsg.Font = New System.Drawing.Font("新細明體", 28, System.Drawing.FontStyle.Bold)

        txtMsg.Text = psMsg
        cmdOK.Visible = False

        miTick = 0
        miWaitTime = piTimeOut
        Timer1.Interval = 1000
        Timer1.Enabled = True

        ' With pbMustWait there is no cancel button. Because cmdOK is also hidden, the dialog ends
        ' on the timer or on a click on the message text.
        If pbMustWait Then
            cmdExit.Visible = False
        End If

        If Me.Visible Then Me.Hide()
        Me.DestroyHandle()
        Me.ShowDialog()

L0:
        On Error Resume Next
        ' This point is reached on success and after ErrorProc, so on both paths the cancel button
        ' comes back and the timer stops.
        cmdExit.Visible = True
        Timer1.Enabled = False
        Exit Sub
L1:
        ErrorProc("ShowMsgLF")
        Resume L0
    End Sub

    ''' <summary>
    ''' Opens a timed modal message. It returns True once the dialog has closed, or False when an
    ''' error stops it earlier, because ShowMsg is set True only after ShowDialog.
    ''' </summary>
    Function ShowMsg(ByVal psMsg As String, ByVal piTimeOut As Integer, Optional ByVal pbMustWait As Boolean = False) As Boolean
        On Error GoTo L1

        Dim ls動作 As String = ""
        Dim ls異常 As String = ""

        ShowMsg = False

        txtMsg.Text = psMsg
        cmdOK.Visible = False

        miTick = 0
        miWaitTime = piTimeOut
        Timer1.Interval = 1000
        Timer1.Enabled = True

        If pbMustWait Then
            cmdExit.Visible = False
        End If

        If Me.Visible Then Me.Hide()
        Me.DestroyHandle()
        Me.ShowDialog()
        ShowMsg = True

L0:
        On Error Resume Next
        cmdExit.Visible = True
        Timer1.Enabled = False
        Exit Function
L1:
        ErrorProc("ShowMsg")
        Resume L0
        Exit Function
    End Function

    ''' <summary>
    ''' Has no error handler and no default title, so an empty psTitle leaves the caption empty.
    ''' psReturn "Y" in any case asks for a choice. Any other value shows only cmdExit and returns
    ''' True however the dialog closes.
    ''' </summary>
    Function ShowMsg(ByVal psMsg As String, ByVal psTitle As String, ByVal psReturn As String) As Boolean
        txtMsg.Text = psMsg
        Me.Text = psTitle
        If UCase(psReturn) = "Y" Then '需要讓人家選有兩個選項
            cmdOK.Visible = True
        Else
            cmdOK.Visible = False
        End If
        If Me.Visible Then Me.Hide()
        Me.DestroyHandle()
        Timer1.Enabled = False

        If Me.ShowDialog() = DialogResult.OK Then
            Return True
        Else
            If UCase(psReturn) <> "Y" Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
    Private Sub fmMsg_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error Resume Next
        ' Keeps the form above other windows.
        Me.TopMost = True
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

    End Sub

    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        On Error Resume Next
        ' Hiding ends a modal ShowDialog, or takes away a window that ShowGO opened.
        Me.Hide()
    End Sub

    Private Sub txtMsg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMsg.Click
        On Error Resume Next
        ' Only a notice, with no cmdOK shown, is dismissed by clicking its text. When a choice is
        ' asked, the click just moves focus to cmdExit.
        cmdExit.Focus()
        If cmdOK.Visible = False Then
            ' A dialog result ends ShowDialog with its owner enabled again also under Mono, where Hide alone leaves it disabled.
            Me.DialogResult = DialogResult.Cancel
            Me.Hide()
        End If
    End Sub

    Private Sub txtMsg_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMsg.TextChanged

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        On Error Resume Next
        ' Fires every 1000 ms as set by the timed methods. With miWaitTime 3, ticks 1 to 3 pass
        ' and tick 4 closes the form with a Cancel result.
        miTick = miTick + 1
        If miTick > miWaitTime Then
            Me.DialogResult = DialogResult.Cancel
            Me.Hide()
        End If
    End Sub

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        initForm()
    End Sub

    Public Sub initForm()
        ' Hands the form to CCenterForm. A failure is logged through ErrorSave and construction
        ' goes on.
        On Error GoTo L1

        Dim ls動作 As String = ""
        Dim ls異常 As String = ""

        CCenterForm(Me)

L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorSave("frmMsg.initForm", ls動作)
        Resume L0
    End Sub
#End Region

End Class
