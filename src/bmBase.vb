Imports System.IO
Imports System.Text

''' <summary>
''' Shared settings, log files and helpers of the forms, CClientHandle and FitsFTP.
''' </summary>
Public Module bmBase
    Public gINIFile As String = App.Path & "\" & App.EXEName & ".ini"
    Public gLOGFile As String = App.Path & "\" & App.EXEName & ".log"
    Public gERRFile As String = App.Path & "\" & App.EXEName & ".err"
    ''' <summary>[PARAM] LLID of the shared settings; GB marks the PC tool in TCPCNT.</summary>
    Public LLID As String = ""

    ''' <summary>Several handler threads write the logs at once.</summary>
    Private ReadOnly moFileLock As New Object

    ''' <summary>Reads the shared settings from psIniName in psPath (taken from the program folder).</summary>
    Public Sub InitGlobal(ByVal psIniName As String, ByVal psPath As String)
        LLID = getIni(Path.Combine(App.Path, psPath, psIniName), "PARAM", "LLID")
    End Sub

#Region "INI"
    ''' <summary>A key of [PARAM] in gINIFile.</summary>
    Public Function getIni(ByVal psKey As String) As String
        Return getIni(gINIFile, "PARAM", psKey)
    End Function

    Public Function getIni(ByVal psSection As String, ByVal psKey As String) As String
        Return getIni(gINIFile, psSection, psKey)
    End Function

    ''' <summary>The trimmed value of psKey in [psSection] of psFile; "" when any of them is missing.</summary>
    Public Function getIni(ByVal psFile As String, ByVal psSection As String, ByVal psKey As String) As String
        If Not FileExists(psFile) Then Return ""
        Dim lsSection As String = Nothing
        For Each lsLine As String In File.ReadAllLines(psFile)
            Dim lsName As String = IniSection(lsLine)
            If lsName IsNot Nothing Then
                lsSection = lsName
            ElseIf SameText(lsSection, psSection) AndAlso SameText(IniKey(lsLine), psKey) Then
                Return Trim(Mid(lsLine, InStr(lsLine, "=") + 1))
            End If
        Next
        Return ""
    End Function

    ''' <summary>Sets psKey in [psSection] of psFile, adding the key, the section or the file as needed.</summary>
    Public Sub putIni(ByVal psFile As String, ByVal psSection As String, ByVal psKey As String, ByVal psValue As String)
        Dim loLines As New List(Of String)
        If FileExists(psFile) Then loLines.AddRange(File.ReadAllLines(psFile))
        Dim liAt As Integer = -1
        Dim lbIn As Boolean = False
        For i As Integer = 0 To loLines.Count - 1
            Dim lsName As String = IniSection(loLines(i))
            If lsName IsNot Nothing Then
                If lbIn Then Exit For
                lbIn = SameText(lsName, psSection)
                If lbIn Then liAt = i + 1
            ElseIf lbIn AndAlso SameText(IniKey(loLines(i)), psKey) Then
                loLines(i) = psKey & "=" & psValue
                File.WriteAllLines(psFile, loLines)
                Exit Sub
            ElseIf lbIn AndAlso Trim(loLines(i)) <> "" Then
                liAt = i + 1
            End If
        Next
        If liAt < 0 Then
            loLines.Add("[" & psSection & "]")
            liAt = loLines.Count
        End If
        loLines.Insert(liAt, psKey & "=" & psValue)
        File.WriteAllLines(psFile, loLines)
    End Sub

    Private Function IniSection(ByVal psLine As String) As String
        psLine = Trim(psLine)
        If psLine.StartsWith("[") AndAlso psLine.EndsWith("]") Then Return Trim(Mid(psLine, 2, Len(psLine) - 2))
        Return Nothing
    End Function

    Private Function IniKey(ByVal psLine As String) As String
        If InStr(psLine, "=") < 2 Then Return Nothing
        Return Trim(Strings.Left(psLine, InStr(psLine, "=") - 1))
    End Function

    Private Function SameText(ByVal psA As String, ByVal psB As String) As Boolean
        Return psA IsNot Nothing AndAlso String.Equals(psA, psB, StringComparison.OrdinalIgnoreCase)
    End Function
#End Region

#Region "Logs"
    ''' <summary>Appends a time-stamped line to psFile, or to gLOGFile.</summary>
    Public Sub WriteLog(ByVal psMsg As String, Optional ByVal psFile As String = "")
        If psFile = "" Then psFile = gLOGFile
        SyncLock moFileLock
            File.AppendAllText(psFile, Format(Now, "yyyy-MM-dd HH:mm:ss") & " " & psMsg & vbCrLf)
        End SyncLock
    End Sub

    ''' <summary>Appends the exception to psFile, or to gERRFile.</summary>
    Public Sub WriteErr(ByVal ex As Exception, Optional ByVal psMsg As String = "", Optional ByVal psFile As String = "")
        If psFile = "" Then psFile = gERRFile
        WriteLog(psMsg & " " & ex.GetType().Name & ":" & ex.Message, psFile)
    End Sub

    ''' <summary>Records the current Err of psProc in gERRFile.</summary>
    Public Sub ErrorSave(ByVal psProc As String, ByVal psMsg As String)
        WriteLog(psProc & " Err " & Err.Number & ":" & Err.Description & " " & psMsg, gERRFile)
    End Sub

    ''' <summary>Records the current Err of psProc and shows it to the operator for a few seconds.</summary>
    Public Sub ErrorProc(ByVal psProc As String)
        Dim lsMsg As String = psProc & ":" & Err.Description
        ErrorSave(psProc, "")
        frmMsg.ShowGO(lsMsg)
    End Sub

    ''' <summary>Empties psFile once it is larger than piKB kilobytes.</summary>
    Public Sub ClearFile(ByVal psFile As String, ByVal piKB As Integer)
        If FileExists(psFile) AndAlso New FileInfo(psFile).Length > piKB * 1024L Then File.WriteAllText(psFile, "")
    End Sub

    ''' <summary>Shows the text of psFile to the operator.</summary>
    Public Sub OpenTxtFile(ByVal psFile As String)
        Dim lsText As String
        SyncLock moFileLock
            lsText = File.ReadAllText(psFile)
        End SyncLock
        frmMsg.ShowMsg(lsText, psFile, False)
    End Sub
#End Region

#Region "Files and values"
    Public Function DirExists(ByVal psPath As String) As Boolean
        Return Directory.Exists(psPath)
    End Function

    Public Function FileExists(ByVal psFile As String) As Boolean
        Return File.Exists(psFile)
    End Function

    Public Function AddBackslash(ByVal psPath As String, ByVal psSep As String) As String
        If psPath.EndsWith(psSep) Then Return psPath
        Return psPath & psSep
    End Function

    ''' <summary>The file name without folder and extension; "\" and "/" both end a folder.</summary>
    Public Function GetFileNameNoExt(ByVal psPath As String) As String
        Dim lsName As String = Mid(psPath, InStrRev(Replace(psPath, "/", "\"), "\") + 1)
        If InStrRev(lsName, ".") > 0 Then lsName = Strings.Left(lsName, InStrRev(lsName, ".") - 1)
        Return lsName
    End Function

    ''' <summary>Writes psText to psFile in poEncoding, or the system's encoding when Nothing.</summary>
    Public Sub WriteText(ByVal psText As String, ByVal psFile As String, ByVal poEncoding As Encoding)
        File.WriteAllBytes(psFile, If(poEncoding, Encoding.Default).GetBytes(psText))
    End Sub

    Public Function FormatFS(ByVal pvValue As Object, ByVal psFormat As String) As String
        Return Format(pvValue, psFormat)
    End Function

    ''' <summary>Val that takes Nothing as 0.</summary>
    Public Function ValFS(ByVal pvValue As Object) As Double
        Return Val(pvValue & "")
    End Function

    Public Function LeftFS(ByVal psText As String, ByVal piLen As Integer) As String
        Return Strings.Left(psText, piLen)
    End Function

    ''' <summary>psText in double quotes, or single quotes when pbSingle; a quote inside is doubled.</summary>
    Public Function QuotStr(ByVal psText As String, ByVal pbSingle As Boolean) As String
        Dim lsQuot As String = If(pbSingle, "'", ControlChars.Quote)
        Return lsQuot & Replace(psText & "", lsQuot, lsQuot & lsQuot) & lsQuot
    End Function

    Public Function CVDate(ByVal pvValue As Object) As Date
        Return CDate(pvValue)
    End Function

    Public Sub DoEvents()
        Application.DoEvents()
    End Sub
#End Region

#Region "Screen"
    ''' <summary>The caption or message in the operator's language; no translation table ships, so it is psText.</summary>
    Public Function _T(ByVal psText As String, Optional ByVal psKey As String = "") As String
        Return psText
    End Function

    ''' <summary>Passes the captions of poControl and all its controls through _T.</summary>
    Public Sub initCaption(ByVal poControl As Control)
        poControl.Text = _T(poControl.Text, poControl.Name)
        For Each loChild As Control In poControl.Controls
            initCaption(loChild)
        Next
    End Sub

    Public Sub CCenterForm(ByVal poForm As Form)
        poForm.StartPosition = FormStartPosition.CenterScreen
    End Sub

    ''' <summary>Shows psMsg in the message bar; the callers use mode 0 only.</summary>
    Public Sub DisplblMsg(ByVal poLabel As Label, ByVal psMsg As String, ByVal piMode As Integer)
        poLabel.Text = psMsg
    End Sub
#End Region

    ''' <summary>
    ''' Fetches psProgName over FTP (FitsFTP's registry settings, GetDir when set) into the program
    ''' folder. The old file is kept aside as .OLD and put back when the download fails.
    ''' </summary>
    Public Function FTPUpdateProg(ByVal psProgName As String, ByVal pbShowMsg As Boolean) As Boolean
        Dim loFTP As New FitsFTP()
        Dim lsGot As String = AddBackslash(App.Path, "\") & psProgName
        ' Windows file names ignore case: the program file may stand as PayServ2.exe for PayServ2.EXE.
        Dim lsProg As String = Directory.GetFiles(App.Path).FirstOrDefault(Function(f) String.Equals(Path.GetFileName(f), psProgName, StringComparison.OrdinalIgnoreCase))
        If lsProg Is Nothing Then lsProg = lsGot
        Dim lsOld As String = lsProg & ".OLD"
        Dim lsMsg As String
        If Not loFTP.Open() Then
            lsMsg = loFTP.ErrorMesssage
        ElseIf loFTP.GetDir <> "" AndAlso Not loFTP.ChDir(loFTP.GetDir) Then
            lsMsg = loFTP.ErrorMesssage
        Else
            If FileExists(lsOld) Then File.Delete(lsOld)
            If FileExists(lsProg) Then File.Move(lsProg, lsOld)
            FTPUpdateProg = loFTP.GetFile(App.Path, psProgName)
            If FTPUpdateProg Then
                If Path.GetFileName(lsProg) <> psProgName Then File.Move(lsGot, lsProg)
                lsMsg = _T("程式更新完成, 請重新啟動", "") & ":" & psProgName
            Else
                If FileExists(lsGot) Then File.Delete(lsGot)
                If FileExists(lsOld) Then File.Move(lsOld, lsProg)
                lsMsg = _T("程式更新失敗", "") & ":" & psProgName
            End If
        End If
        loFTP.Close()
        WriteLog(lsMsg)
        If pbShowMsg Then frmMsg.ShowMsg(lsMsg, "", False)
        Return FTPUpdateProg
    End Function
End Module
