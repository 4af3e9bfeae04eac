''' <summary>Drives the program's windows as the operator does, from a thread of the test's own.</summary>
Public Module Ui
    Public Function Find(ByVal poForm As Form, ByVal psName As String) As Control
        Return poForm.Controls.Find(psName, True)(0)
    End Function

    Public Function OnUi(Of T)(ByVal poOwner As Form, ByVal poFn As Func(Of T)) As T
        Return CType(poOwner.Invoke(poFn), T)
    End Function

    ''' <summary>Clicks a button; a dialog that the click opens does not hold up the caller.</summary>
    Public Sub Click(ByVal poOwner As Form, ByVal poForm As Form, ByVal psName As String)
        poOwner.BeginInvoke(New Action(Sub() CType(Find(poForm, psName), Button).PerformClick()))
    End Sub

    ''' <summary>Raises a control's DoubleClick as the mouse does.</summary>
    Public Sub DoubleClick(ByVal poForm As Form, ByVal psName As String)
        poForm.BeginInvoke(New Action(Sub() GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Find(poForm, psName), {EventArgs.Empty})))
    End Sub

    Public Function WaitFor(ByVal poCondition As Func(Of Boolean), Optional ByVal piSeconds As Integer = 20) As Boolean
        Dim ldEnd As Date = Now.AddSeconds(piSeconds)
        Do Until poCondition()
            If Now > ldEnd Then Return False
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    ''' <summary>The shown window of class psClass, once it is there.</summary>
    Public Function Dialog(ByVal poOwner As Form, ByVal psClass As String) As Form
        Dim loForm As Form = Nothing
        WaitFor(Function()
                    loForm = OnUi(poOwner, Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = psClass AndAlso f.Visible))
                    Return loForm IsNot Nothing
                End Function)
        Return loForm
    End Function

    Public Function TextOf(ByVal poForm As Form, ByVal psName As String) As String
        Return OnUi(poForm, Function() Find(poForm, psName).Text)
    End Function
End Module
