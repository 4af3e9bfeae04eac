' Provides a modal on-screen keypad of digits, upper-case letters and a few symbols that collects
' one line of text and reports whether it was confirmed. Callers use ShowInput, ShowInput2 or
' EnterPWD. Each resets the text box and the mbInputOK flag, blocks in ShowDialog, then copies the
' box text into a ByRef argument and returns True only when OK ended the dialog. Every key button
' goes through KeyIn, which appends at the end of the box and respects its MaxLength, while Back
' and Clear edit the same box. OK and Exit hide the form instead of closing it, so one instance
' can be shown again, and each showing must undo settings left by the previous one.
Option Compare Text

Public Class frmANumKey
    ''' <summary>
    ''' Default text last passed to a Show or Enter method. initForm copies it into the box, but at
    ''' construction it is still empty; ShowInput and ShowInput2 put psDefault into the box
    ''' directly.
    ''' </summary>
    Private msDefault As String = ""
    ''' <summary>
    ''' Set True only by the OK button and False by Exit and before each showing; the Show and
    ''' Enter methods turn it into their return value.
    ''' </summary>
    Private mbInputOK As Boolean = False

    ''' <summary>
    ''' Win32 keyboard-layout functions with handles declared as Int32; GetKeyboardLayoutName is
    ''' bound to its ANSI entry point, so the name is marshalled as an ANSI string.
    ''' </summary>
    Private Declare Function ActivateKeyboardLayout Lib "user32" (ByVal HKL As Int32, ByVal flags As Int32) As Int32
    Private Declare Function GetKeyboardLayout Lib "user32" (ByVal dwLayout As Int32) As Int32
    Private Declare Function GetKeyboardLayoutName Lib "user32" Alias "GetKeyboardLayoutNameA" (ByVal pwszKLID As String) As Int32
    Const KL_NAMELENGTH As Int32 = 9
    Const HKL_NEXT As Int32 = 1
    Const HKL_PREV As Int32 = 0

    ''' <summary>
    ''' Reads the layout of the calling thread (thread id 0 means the current one) and its name,
    ''' then compares the name's first four characters with "0000", case-insensitively under Option
    ''' Compare Text. A runtime error is passed to ErrorProc with this method's tag, and the method
    ''' exits through L0.
    ''' </summary>
    Private Sub SwitchKB()
        On Error GoTo L1
        
        Dim strLayout As String = ""
        Dim llData As Int32

        llData = GetKeyboardLayout(0)
        GetKeyboardLayoutName(strLayout)
        If LeftFS(strLayout, 4) <> "0000" Then
        End If

L0:
        On Error GoTo 0
        Exit Sub
L1:
        ErrorProc("frmANumKey_SwitchKB")
        Resume L0
    End Sub

    Public Sub New()

        ' 此為設計工具所需的呼叫。
        InitializeComponent()

        ' 在 InitializeComponent() 呼叫之後加入任何初始設定。
        initForm()

    End Sub

    ''' <summary>
    ''' Prepares the box at construction: text from msDefault with the caret after it, result flag
    ''' cleared, form centred by CCenterForm and caption blanked. An error is recorded by ErrorSave,
    ''' and the method exits through L0.
    ''' </summary>
    Private Sub initForm()
        On Error GoTo L1

        Me.Cursor = Cursors.WaitCursor
        txtKey.Text = msDefault
        txtKey.SelectionStart = Len(txtKey.Text)
        mbInputOK = False
        CCenterForm(Me)
        Me.Text = ""

        Me.Cursor = Cursors.Default

L0:
        On Error GoTo 0
        Exit Sub
L1:
        ErrorSave("initForm", "")
        Resume L0
    End Sub

    ''' <summary>
    ''' Enter reaching the form's KeyDown acts like a click on OK, so it confirms the current text
    ''' through cmdOK_Click.
    ''' </summary>
    Private Sub frmANumKey_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Enter Then cmdOK.PerformClick()
    End Sub

    ''' <summary>
    ''' The numbered cmdKey buttons type punctuation (: _ + % / . -), not digits; the digits come
    ''' from the cmdNum buttons.
    ''' </summary>
    Private Sub cmdKey5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKey5.Click
        KeyIn(":")
    End Sub

    Private Sub cmdKey6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKey6.Click
        KeyIn("_")
    End Sub

    Private Sub cmdKey7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKey7.Click
        KeyIn("+")
    End Sub

    Private Sub frmANumKey_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        ' Clearing the flag makes the Show and Enter methods return False, though they still hand
        ' back whatever was typed.
        mbInputOK = False
        ' A dialog result ends ShowDialog with its owner enabled again also under Mono, where Hide alone leaves it disabled.
        Me.DialogResult = DialogResult.Cancel
        Me.Hide()
    End Sub

    Private Sub cmdClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClear.Click
        txtKey.Text = ""
        ' Focus goes back to the box so that physical typing continues there.
        txtKey.Focus()
    End Sub

    ''' <summary>
    ''' Removes the last character with Mid(text, 1, length - 1); for example, "AB12" becomes "AB1",
    ''' and an empty box is left unchanged. Focus and caret then return to the end, so the next key
    ''' follows the remaining text.
    ''' </summary>
    Private Sub cmdBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBack.Click
        Dim sTemp As String = txtKey.Text
        Dim llLen As Integer = txtKey.TextLength

        If llLen > 0 Then
            sTemp = Mid(sTemp, 1, llLen - 1)
            txtKey.Text = sTemp
        End If
        txtKey.Focus()
        txtKey.SelectionStart = txtKey.Text.Length
    End Sub

    ''' <summary>
    ''' Appends psKey only if the result still fits MaxLength. With MaxLength 10, "123456789" plus
    ''' "A" gives length 10 and is kept, while one more key would make 11 and is dropped silently.
    ''' Characters always go at the end, whatever the caret position was, and the caret is put back
    ''' there afterwards.
    ''' </summary>
    Private Sub KeyIn(ByVal psKey As String)
        Dim sTemp As String = ""

        sTemp = txtKey.Text & psKey

        If Len(sTemp) <= txtKey.MaxLength Then
            txtKey.Text = sTemp
        End If
        txtKey.Focus()
        txtKey.SelectionStart = txtKey.Text.Length
    End Sub

    Private Sub cmdNum0_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum0.Click
        KeyIn("0")
    End Sub

    Private Sub cmdNum1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum1.Click
        KeyIn("1")
    End Sub

    Private Sub cmdNum2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum2.Click
        KeyIn("2")
    End Sub

    Private Sub cmdNum3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum3.Click
        KeyIn("3")
    End Sub

    Private Sub cmdNum4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum4.Click
        KeyIn("4")
    End Sub

    Private Sub cmdNum5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum5.Click
        KeyIn("5")
    End Sub

    Private Sub cmdNum6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum6.Click
        KeyIn("6")
    End Sub

    Private Sub cmdNum7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum7.Click
        KeyIn("7")
    End Sub

    Private Sub cmdNum8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum8.Click
        KeyIn("8")
    End Sub

    Private Sub cmdNum9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum9.Click
        KeyIn("9")
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ' OK is the only place that sets the flag to True. Setting DialogResult ends ShowDialog's
        ' modal loop, and Hide keeps the instance for reuse.
        mbInputOK = True
        Me.DialogResult = DialogResult.OK
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Shows the keypad with no label or caption and psDefault preselected, and blocks until OK,
    ''' Exit or Enter. psInputText receives the box text in every case, even after Exit. The Object
    ''' result holds True only when OK was pressed, otherwise False.
    ''' </summary>
    Public Function ShowInput(ByRef psInputText As String, Optional ByVal psDefault As String = "") As Object
        Dim boResult As Object = False

        msDefault = psDefault
        lblMsg.Text = ""
        Me.Text = ""

        txtKey.Text = psDefault

        txtKey.Focus()
        txtKey.SelectionStart = Len(txtKey.Text)

        ' An exception from showing the dialog is swallowed. The flag is then still False, so the
        ' call returns False along with the text as it stood.
        Try
            ' Turns off the * masking that EnterPWD may have left on this reused instance.
            txtKey.PasswordChar = ControlChars.NullChar
            mbInputOK = False
            Me.ShowDialog()
        Catch ex As Exception

        End Try

        psInputText = txtKey.Text

        If mbInputOK = True Then
            boResult = True
        End If

        Return boResult
    End Function

    ''' <summary>
    ''' Same flow as ShowInput, except that psLabel is shown both in lblMsg and as the form caption.
    ''' </summary>
    Public Function ShowInput2(ByRef psInputText As String, ByVal psLabel As String, Optional ByVal psDefault As String = "") As Object
        Dim boResult As Object = False

        msDefault = psDefault
        lblMsg.Text = psLabel
        txtKey.Text = psDefault
        Me.Text = psLabel

        txtKey.Focus()
        txtKey.SelectionStart = Len(txtKey.Text)

        Try
            txtKey.PasswordChar = ControlChars.NullChar
            mbInputOK = False
            Me.ShowDialog()
        Catch ex As Exception

        End Try

        psInputText = txtKey.Text

        If mbInputOK = True Then
            boResult = True
        End If

        Return boResult
    End Function

    ''' <summary>
    ''' Password entry starts from an empty, masked box; psDefault is only stored in msDefault and
    ''' never shown. lblMsg and the caption are not reset here, so they keep whatever the previous
    ''' showing set. With no As clause the function returns Object: False unless OK was pressed. On
    ''' a runtime error ErrorProc is called, and the function exits with the value reached so far.
    ''' </summary>
    Function EnterPWD(ByRef psInputText As String, Optional ByVal psDefault As String = "")
        On Error GoTo L1

        Dim sNow As String = ""
        Dim sSql As String = ""
        EnterPWD = False

        txtKey.Text = ""
        msDefault = psDefault
        ' Masking stays on after this call until ShowInput or ShowInput2 clears it before their
        ' next showing.
        txtKey.PasswordChar = "*"
        mbInputOK = False
        Me.ShowDialog()

        psInputText = txtKey.Text

        If mbInputOK = True Then
            EnterPWD = True
        End If

L0:
        On Error GoTo 0
        Exit Function
L1:
        ErrorProc("EnterPWD")
        Resume L0
    End Function

    ''' <summary>
    ''' Each letter button appends its upper-case letter through KeyIn, so letters share the same
    ''' MaxLength limit and end-of-text insertion as digits.
    ''' </summary>
    Private Sub cmdKeyA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyA.Click
        KeyIn("A")
    End Sub

    Private Sub pnlKey_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlKey.Paint

    End Sub

    Private Sub cmdKeyQ_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyQ.Click
        KeyIn("Q")
    End Sub

    Private Sub cmdKeyZ_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyZ.Click
        KeyIn("Z")
    End Sub

    Private Sub cmdKeyW_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyW.Click
        KeyIn("W")
    End Sub

    Private Sub cmdKeyE_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyE.Click
        KeyIn("E")
    End Sub

    Private Sub cmdKeyR_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyR.Click
        KeyIn("R")
    End Sub

    Private Sub cmdKeyT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyT.Click
        KeyIn("T")
    End Sub

    Private Sub cmdKeyY_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyY.Click
        KeyIn("Y")
    End Sub

    Private Sub cmdKeyU_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyU.Click
        KeyIn("U")
    End Sub

    Private Sub cmdKeyI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyI.Click
        KeyIn("I")
    End Sub

    Private Sub cmdKeyO_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyO.Click
        KeyIn("O")
    End Sub

    Private Sub cmdKeyP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyP.Click
        KeyIn("P")
    End Sub

    Private Sub cmdKey1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKey1.Click
        KeyIn("%")
    End Sub

    Private Sub cmdKeyS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyS.Click
        KeyIn("S")
    End Sub

    Private Sub cmdKeyD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyD.Click
        KeyIn("D")
    End Sub

    Private Sub cmdKeyF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyF.Click
        KeyIn("F")
    End Sub

    Private Sub cmdKeyG_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyG.Click
        KeyIn("G")
    End Sub

    Private Sub cmdKeyH_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyH.Click
        KeyIn("H")
    End Sub

    Private Sub cmdKeyJ_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyJ.Click
        KeyIn("J")
    End Sub

    Private Sub cmdKeyK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyK.Click
        KeyIn("K")
    End Sub

    Private Sub cmdKeyL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyL.Click
        KeyIn("L")
    End Sub

    Private Sub cmdKeyX_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyX.Click
        KeyIn("X")
    End Sub

    Private Sub cmdKeyC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyC.Click
        KeyIn("C")
    End Sub

    Private Sub cmdKeyV_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyV.Click
        KeyIn("V")
    End Sub

    Private Sub cmdKeyB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyB.Click
        KeyIn("B")
    End Sub

    Private Sub cmdKeyN_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyN.Click
        KeyIn("N")
    End Sub

    Private Sub cmdKeyM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyM.Click
        KeyIn("M")
    End Sub

    Private Sub cmdKey3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKey3.Click
        KeyIn(".")
    End Sub

    Private Sub cmdKey2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKey2.Click
        KeyIn("/")
    End Sub

    Private Sub cmdKey4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKey4.Click
        KeyIn("-")
    End Sub
End Class
