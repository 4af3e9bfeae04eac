''' <summary>
''' The program's own facts, as fmMain and CClientHandle ask for them.
''' </summary>
Public NotInheritable Class App
    ''' <summary>The program folder.</summary>
    Public Shared ReadOnly Property Path As String
        Get
            Return Application.StartupPath
        End Get
    End Property

    ''' <summary>The program's name without its extension: PayServ2.</summary>
    Public Shared ReadOnly Property EXEName As String
        Get
            Return GetType(App).Assembly.GetName().Name
        End Get
    End Property

    ''' <summary>The program file's last write time.</summary>
    Public Shared ReadOnly Property UpdateDate As String
        Get
            Return CStr(System.IO.File.GetLastWriteTime(GetType(App).Assembly.Location))
        End Get
    End Property
End Class
