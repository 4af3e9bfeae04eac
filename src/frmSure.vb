' Asks the user a question in a modal form whose two buttons default to captions passed through
' _T, and turns the dialog result into a Boolean. Sure always shows cmdOK, while the ShowMsg
' overloads can hide it and then count any close as True. Unlike frmMsg, it has no timer, no
' handle reset and no error handlers in its show methods, so exceptions reach the caller.
Option Compare Text
Public Class frmSure
    ''' <summary>
    ''' Returns True only on an OK result. Empty caption arguments fall back to the default
    ''' captions.
    ''' </summary>
    Function Sure(ByVal psMsg As String, Optional ByVal psTitle As String = "", Optional ByVal psOKButtonText As String = "", Optional ByVal psCancelButtonText As String = "") As Boolean
        txtMsg.Text = psMsg
        If psTitle = "" Then
            Me.Text = _T("訊息視窗")
        Else
            Me.Text = psTitle
        End If
        cmdOK.Visible = True
        If psOKButtonText = "" Then
            cmdOK.Text = _T("是")
        Else
            cmdOK.Text = psOKButtonText
        End If
        If psCancelButtonText = "" Then
            cmdExit.Text = _T("否")
        Else
            cmdExit.Text = psCancelButtonText
        End If

        If Me.ShowDialog = DialogResult.OK Then
            Sure = True
        Else
            Sure = False
        End If
    End Function
    ''' <summary>
    ''' pbReturn defaults to True here, so by default the user must pick. False hides cmdOK, and the
    ''' call then returns True on any close.
    ''' </summary>
    Function ShowMsg(ByVal psMsg As String, _
                     Optional ByVal psTitle As String = "", _
                     Optional ByVal pbReturn As Boolean = True) As Boolean
        txtMsg.Text = psMsg
        If psTitle = "" Then
            Me.Text = _T("訊息視窗")
        Else
            Me.Text = psTitle
        End If
        cmdOK.Text = _T("是")
        cmdExit.Text = _T("否")
        cmdOK.Visible = pbReturn
        ' Selects cmdOK when it is shown, otherwise cmdExit, before the dialog opens.
        If pbReturn Then
            cmdOK.Select()
        Else
            cmdExit.Select()
        End If
        If Me.ShowDialog = DialogResult.OK Then
            Return True
        Else
            If Not pbReturn Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' Captions are reset to the defaults on each call and then replaced by non-empty arguments, so
    ''' captions from an earlier call on this instance do not carry over. psReturn works as in
    ''' frmMsg.
    ''' </summary>
    Function ShowMsg(ByVal psMsg As String, ByVal psTitle As String, ByVal psReturn As String, Optional ByVal psButtonOKTitle As String = "", Optional ByVal psButtonCancelTitle As String = "") As Boolean
        txtMsg.Text = psMsg
        Me.Text = psTitle
        If UCase(psReturn) = "Y" Then '需要讓人家選有兩個選項
            cmdOK.Visible = True
        Else
            cmdOK.Visible = False
        End If
        cmdOK.Text = _T("是")
        cmdExit.Text = _T("否")
        If psButtonOKTitle <> "" Then
            cmdOK.Text = psButtonOKTitle
        End If
        If psButtonCancelTitle <> "" Then
            cmdExit.Text = psButtonCancelTitle
        End If
        If Me.ShowDialog = DialogResult.OK Then
            Return True
        Else
            If UCase(psReturn) <> "Y" Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
    Private Sub frmSure_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error Resume Next

    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

    End Sub

    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click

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
        ' Hands the form to CCenterForm. A failure is logged through ErrorSave and ignored.
        On Error GoTo L1

        Dim ls動作 As String = ""
        Dim ls異常 As String = ""

        CCenterForm(Me)

L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorSave("frmSure.initForm", ls動作)
        Resume L0
    End Sub
#End Region

End Class
