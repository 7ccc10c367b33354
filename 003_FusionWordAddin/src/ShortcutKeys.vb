Imports Microsoft.Office.Interop

Public Module ShortcutKeys

    ''' <summary>
    ''' Only the first TemplateCount entries are used. Each entry is a full template path.
    ''' </summary>
    Dim TemplateList() As String
    Dim TemplateCount As Integer

    ''' <summary>
    ''' Takes a snapshot of the current context's bindings, then lists each template that shares a
    ''' key pair with it. Each template is recorded once, and the whole list is written to the ini
    ''' file.
    ''' </summary>
    Public Sub SaveConflictToIni()

        ' this function saves the list of templates for which fusion shortcut keys conflict in the system.ini file.
        ' Then when fusion is starting or the shortcut keys come up again, if the templates are in the list, there will be a conditional error message.

        ' since we don't save the templates if they open the dialog and reset a shortcut, we have to check all templates whenever the dialog is opened

        Dim aTemplate As Word.Template
        Dim aBinding As Word.KeyBinding

        TemplateList = Nothing
        TemplateCount = 0

        ' When KeyBindings.Count is 0 these arrays are empty, and no template can match.
        Dim ShortcutKeyList1(CurApp.KeyBindings.Count - 1) As Integer
        Dim ShortcutKeyList2(CurApp.KeyBindings.Count - 1) As Integer
        Dim ShortcutKeyCount As Integer = 0

        ' The snapshot must be taken before CustomizationContext changes below, because
        ' KeyBindings follows the current context.
        For Each aBinding In CurApp.KeyBindings
            ShortcutKeyList1(ShortcutKeyCount) = aBinding.KeyCode
            ShortcutKeyList2(ShortcutKeyCount) = aBinding.KeyCode2
            ShortcutKeyCount += 1
        Next

        ' scan through every template, see if any keybindings make a confliciting loop
        ' CustomizationContext is set back after the scan.
        Dim SaveContext As Object = CurApp.CustomizationContext
        For Each aTemplate In CurApp.Templates
            CurApp.CustomizationContext = aTemplate
            For Each aBinding In CurApp.KeyBindings
                ' check the key bindings for every template
                For i = 0 To ShortcutKeyCount - 1
                    ' A binding counts only when both KeyCode and KeyCode2 are equal.
                    If ShortcutKeyList1(i) = aBinding.KeyCode And ShortcutKeyList2(i) = aBinding.KeyCode2 Then
                        ' add this template to the ini file
                        If FindTemplateList(aTemplate.FullName) = False Then
                            TemplateCount += 1
                            ReDim Preserve TemplateList(TemplateCount - 1)
                            TemplateList(TemplateCount - 1) = aTemplate.FullName
                        End If
                        ' Leaves both inner loops, so each template is checked only until its
                        ' first match.
                        GoTo nextTemplate ' save this template name only once
                    End If
                Next
            Next
nextTemplate:
        Next
        CurApp.CustomizationContext = SaveContext
        ' save the template list to the list
        SaveTemplateList()
    End Sub

    ''' <summary>
    ''' Reports, by display name, every loaded template whose full name is absent from TemplateList.
    ''' If any are found, sets DisableFusion to "1".
    ''' </summary>
    Public Sub CheckConflict()

        ' see if one of the templates opened fused with a word shortcut key
        ' first check to see if the template is in the list built when fusion is opened.  If not, let the user know

        Dim FoundTemplateList As String = ""
        Dim aTemplate As Word.Template
        FoundTemplateList = ""
        For Each aTemplate In CurApp.Templates
            If FindTemplateList(aTemplate.FullName) = False Then
                FoundTemplateList &= aTemplate.Name & ", "
            End If
        Next
        If FoundTemplateList <> "" Then
            ' Drops the trailing ", ", for example "a.dot, b.dot, " becomes "a.dot, b.dot".
            FoundTemplateList = Mid(FoundTemplateList, 1, Len(FoundTemplateList) - 2)
            MsgBox("The following addins are using some of the same shortcut keys as Fusion : " & FoundTemplateList & "." & vbCr & _
                   vbCr & "This can result in unpredictable behavior for each addin.  To avoid this problem, the Fusion shortcut keys" & vbCr & _
                    "will be disabled." & vbCr & _
                    vbCr & "To use Fusion shortcut keys again, go to the Fusion Menu and select 'Enable Shortcut Keys' under the " & vbCr & _
                    "Advanced sub menu.", vbInformation, "Fusion")
            DeleteKeyShortcuts()
            ' VerifyShortcutKeys reads this flag, and "1" selects the DeleteKeyShortcuts branch.
            CurApp.System.PrivateProfileString(GetIniFileName(), "ShortcutKeys", "DisableFusion") = "1"
        End If

    End Sub

    Public Sub ShowDialog()
        Try
            ' When no server object is returned, this late-bound call throws and the Catch handles
            ' it.
            If GetFusionServerNoCreate.ShortCutKeysDialog Then
                VerifyShortcutKeys()
            End If
        Catch ex As Exception
            HandleError("")
        End Try

    End Sub
    Public Sub DeleteKeyShortcuts()

        'Don't remove keystrokes now, just quit working
        Exit Sub

    End Sub
    Public Sub EnableFusionShortCutKeys()

        Exit Sub

    End Sub
    ''' <summary>
    ''' For each template that shares any key pair, ClearAll removes all of that template's
    ''' bindings, not only the shared ones.
    ''' </summary>
    Public Sub DisableOtherShortCutKeys()

        ' this routine removes bindings for other addins if they have existing shortcuts using loops

        Dim aTemplate As Word.Template
        ' get the list of what is going to be used by fusion, for the entire template
        Dim ShortcutKeyList1(CurApp.KeyBindings.Count - 1) As Integer
        Dim ShortcutKeyList2(CurApp.KeyBindings.Count - 1) As Integer
        Dim ShortcutKeyCount As Integer = 0
        Dim i As Integer
        Dim aBinding As Word.KeyBinding

        For Each aBinding In CurApp.KeyBindings
            ShortcutKeyList1(ShortcutKeyCount) = aBinding.KeyCode
            ShortcutKeyList2(ShortcutKeyCount) = aBinding.KeyCode2
            ShortcutKeyCount += 1
        Next

        Dim SaveContext As Object = CurApp.CustomizationContext
        For Each aTemplate In CurApp.Templates
            ' Restored below, so clearing bindings does not leave the template marked as modified.
            Dim SaveState As Boolean = aTemplate.Saved

            CurApp.CustomizationContext = aTemplate
            For Each aBinding In CurApp.KeyBindings
                ' this should clear all the bindings
                ' check the key bindings for every template
                For i = 0 To ShortcutKeyCount - 1
                    If ShortcutKeyList1(i) = aBinding.KeyCode And ShortcutKeyList2(i) = aBinding.KeyCode2 Then
                        ' clear the binding and exit
                        CurApp.KeyBindings.ClearAll()
                        ' Leaves the enumeration of the collection that was just cleared.
                        GoTo nextTemplate
                    End If
                Next
            Next
nextTemplate:
            aTemplate.Saved = SaveState
        Next
        CurApp.CustomizationContext = SaveContext

    End Sub

    Public Sub VerifyShortcutKeys()

        ' enable or disable the shortcut keys from the ini file
        Dim FusionDisabled As String = ""

        ' Any value other than "1", including a missing key, takes the enable branch.
        FusionDisabled = CurApp.System.PrivateProfileString(GetIniFileName(), "ShortcutKeys", "DisableFusion")
        CurApp.StatusBar = "Please wait while Fusion makes the necessary changes to shortcut keys..."
        If FusionDisabled = "1" Then
            ' fusion's shortcuts have been disabled.
            ' delete any remaining fusion shortcut keys
            DeleteKeyShortcuts()
        Else
            ' Fusion's wrong keys have been disabled, but right ones have been enabled. 
            ' add fusion's correct shortcut keys
            EnableFusionShortCutKeys()
            ' disable bad fusion shortcuys
            DisableOtherShortCutKeys()
        End If
        CurApp.StatusBar = ""
    End Sub

    Public Sub CheckShortCutKeys()

        ' make sure we have the file saved before switching documents so we can get the shortcut key setting back
        If CurApp.Documents.Count > 1 Then
            If (Len(CurApp.ActiveWindow.Caption)) = 0 Then
                DeleteKeyShortcuts()
                Exit Sub
            End If
        End If

    End Sub
    ''' <summary>
    ''' Compares full paths without regard to case, over the first TemplateCount entries. Returns
    ''' False when the count is 0.
    ''' </summary>
    Public Function FindTemplateList(ByVal aTemplateFullName As String) As Boolean

        If TemplateCount > 0 Then
            For i = 0 To TemplateCount - 1
                If LCase(TemplateList(i)) = LCase(aTemplateFullName) Then
                    ' found it
                    Return True
                End If
            Next
        End If
        Return False
    End Function
    Public Sub GetTemplateList()
        ' read the list of troublesome templates into the array
        Dim IniFileName As String = ""
        IniFileName = GetIniFileName()

        ' Val gives 0 for a missing or non-numeric Count. In that case the old array is kept, but
        ' FindTemplateList ignores it.
        TemplateCount = CInt(Val(CurApp.System.PrivateProfileString(IniFileName, "Conflict", "Count")))
        If TemplateCount > 0 Then
            ReDim TemplateList(TemplateCount - 1)
            For i = 0 To TemplateCount - 1
                ' Keys are Template0, Template1 and so on, the same names SaveTemplateList writes.
                TemplateList(i) = CurApp.System.PrivateProfileString(IniFileName, "Conflict", "Template" & Format(i, ""))
            Next
        End If

    End Sub

    Public Sub SaveTemplateList()

        Dim IniFileName As String = ""
        ' save every time a new template name is found
        IniFileName = GetIniFileName()
        ' Only Count and Template0 through Count-1 are written. Entries left from a longer earlier
        ' list stay in the file but are never read.
        CurApp.System.PrivateProfileString(IniFileName, "Conflict", "Count") = Format(TemplateCount, "")

        For i = 0 To TemplateCount - 1
            CurApp.System.PrivateProfileString(IniFileName, "Conflict", "Template" & Format(i, "")) = TemplateList(i)
        Next

    End Sub
    Public Sub ShowKeyCodes()

        ' list every shortcut key combination in the Debug window
        Dim aBinding As Word.KeyBinding

        For Each aBinding In CurApp.KeyBindings
            If aBinding.KeyCode2 <> 255 Then
                Debug.Print(aBinding.KeyString & vbCr & "KeyCode1 = " & aBinding.KeyCode & vbCr & "KeyCode2 = " & aBinding.KeyCode2)
            Else
                Debug.Print(aBinding.KeyString & vbCr & "KeyCode1 = " & aBinding.KeyCode)
            End If
        Next

    End Sub

End Module
