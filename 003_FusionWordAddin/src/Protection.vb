' Guards tag text in Word documents against the Delete, Backspace, Cut and Paste keys by checking
' whether the selection, or the character next to an empty one, carries one of seven protected
' styles. A module-wide flag, ProtectionOn, records the state; Protect, Unprotect and the toggles
' set it through SetProtect, which also reports it in the status bar. Each key handler calls
' IsProtected, which widens a copy of the selection and tests it through IsStyleProtectedInRange
' and FindStyleInRange; on a hit it beeps via ProtectError. If the key is not blocked but the
' reviewing pane is active, the user is offered a switch to the comment pane. Each GetCurSelection
' or GetCurWindow call here is paired with its release in a Finally block.
Option Explicit On
Option Strict On

Imports Word = Microsoft.Office.Interop.Word
Imports AddinExpress.MSO

Public Module Protection

    ''' <summary>
    ''' Starts False, so protection is off until Protect or a toggle runs; within this module only
    ''' SetProtect writes it.
    ''' </summary>
    Public ProtectionOn As Boolean = False
    Public CurrentActiveWindow As IntPtr

    ''' <summary>
    ''' Shown by each key handler when the key is not blocked and IsInReviewingPane is True; a Yes
    ''' answer calls SwitchToCommentPane.
    ''' </summary>
    Public Const msgSwitchToCommentPane As String = "You are trying to use a keyboard command that is covered by Fusion's Tag Protection." & vbNewLine & _
                                         "This command cannot be handled properly in the Reviewing Pane, but can be in the Comment Pane." & vbNewLine & vbNewLine & _
                                         "Do you want Fusion to switch to the Comment Pane?"

    Public Sub ToggleProtection()
        ' Toggles on the raw flag, so the extra check inside ProtectionActive plays no part here.
        If ProtectionOn Then
            Unprotect()
        Else
            Protect()
        End If
    End Sub

    Public Function ProtectionActive() As Boolean
        ' And does not short-circuit, so the second call runs even when ProtectionOn is False.
        ProtectionActive = ProtectionOn And (Not TradosInstalled())
    End Function

    Public Sub InitProtection()
        ' Branches on ProtectionActive, not ProtectionOn: with the flag True and TradosInstalled()
        ' True, ProtectionActive is False, so Protect runs and the flag stays True.
        If ProtectionActive() Then
            Unprotect()
        Else
            Protect()
        End If
    End Sub

    Public Sub Protect()
        SetProtect(True)
    End Sub


    Public Sub Unprotect()
        SetProtect(False)
    End Sub


    Public Sub SetProtect(ByVal ProtectOn As Boolean)
        ' The flag is set before the status bar write, so the new state holds even if that write
        ' throws.
        ProtectionOn = ProtectOn
        If ProtectOn Then
            CurApp.StatusBar = "Tag Delimiter Protection Activated! (Use Ctrl+Alt+F12 to toggle protection on/off)"
        Else
            CurApp.Application.StatusBar = "Tag Delimiter Protection Deactivated! (Use Ctrl+Alt+F12 to toggle protection on/off)"
        End If
    End Sub

    Public Sub ProtectError()
        ' Errors from Beep or the status bar are ignored, so reporting a blocked key never raises.
        On Error Resume Next
        Beep()
        CurApp.StatusBar = "Protected Tag Delimiter! (Use Ctrl+Alt+F12 to toggle protection on/off)"
    End Sub

    ''' <summary>
    ''' Returns True only when the key is blocked; otherwise it returns False and leaves the text
    ''' untouched.
    ''' </summary>
    Public Function ProtectDelete() As Boolean
        ProtectDelete = False
        CurApp.System.Cursor = Word.WdCursorType.wdCursorNormal
        Try
            ' Forward is True, so an empty selection is tested against the character after the
            ' caret.
            ProtectDelete = IsProtected(True)
            If ProtectDelete Then
                ProtectError()
            ElseIf IsInReviewingPane() Then
                If MsgBox(msgSwitchToCommentPane, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Fusion Information") = MsgBoxResult.Yes Then
                    SwitchToCommentPane()
                End If
            End If
        Finally
            ' Do nothing...
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other handlers, when the key is neither blocked nor in the reviewing pane it
    ''' performs the backspace itself and still returns False.
    ''' </summary>
    Public Function ProtectBackSpace() As Boolean
        ProtectBackSpace = False
        CurApp.System.Cursor = Word.WdCursorType.wdCursorNormal
        Try
            ' Forward is False, so an empty selection is tested against the character before the
            ' caret.
            ProtectBackSpace = IsProtected(False)
            If ProtectBackSpace Then
                ProtectError()
            ElseIf IsInReviewingPane() Then
                If MsgBox(msgSwitchToCommentPane, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Fusion Information") = MsgBoxResult.Yes Then
                    SwitchToCommentPane()
                End If
            Else
                GetCurSelection()
                Try

                    If CurSelection.Start = CurSelection.End Then
                        ' Caret at 10: MoveStart widens the selection to 9..10 and returns -1, so
                        ' one character is deleted; at the start of the story it returns 0 and
                        ' nothing is deleted.
                        If CurSelection.MoveStart(Word.WdUnits.wdCharacter, -1) <> 0 Then
                            CurSelection.Delete()
                        End If
                    Else
                        ' A non-empty selection is removed whole, as Backspace does.
                        CurSelection.Delete()
                    End If
                Finally
                    ReleaseSelection()
                End Try
            End If

        Finally
            ' Do nothing...
        End Try
    End Function

    Public Function ProtectPaste() As Boolean
        ProtectPaste = False
        CurApp.System.Cursor = Word.WdCursorType.wdCursorNormal
        Try
            ' Paste over an empty selection is tested like Delete, against the character after the
            ' caret.
            ProtectPaste = IsProtected(True)
            If ProtectPaste Then
                ProtectError()
            ElseIf IsInReviewingPane() Then
                If MsgBox(msgSwitchToCommentPane, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Fusion Information") = MsgBoxResult.Yes Then
                    SwitchToCommentPane()
                End If
            End If
        Finally
            ' Do nothing...
        End Try
    End Function

    Public Function ProtectCut() As Boolean
        ProtectCut = False
        CurApp.System.Cursor = Word.WdCursorType.wdCursorNormal
        Try
            ProtectCut = IsProtected(True)
            If ProtectCut Then
                ProtectError()
            ElseIf IsInReviewingPane() Then
                If MsgBox(msgSwitchToCommentPane, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Fusion Information") = MsgBoxResult.Yes Then
                    SwitchToCommentPane()
                End If
            End If
        Finally
            ' Do nothing...
        End Try
    End Function


    Public Function IsProtectionOn() As Boolean
        IsProtectionOn = ProtectionOn
    End Function

    Public Function IsStyleProtected(ByVal aStyle As String) As Boolean
        ' Or does not short-circuit, so all seven names are compared before the result is known.
        IsStyleProtected = (aStyle = "fusionSegment" Or _
                            aStyle = "fusionTerm" Or _
                            aStyle = "tw4winExternal" Or _
                            aStyle = "tw4winMark" Or _
                            aStyle = "tw4winFrom" Or _
                            aStyle = "fusionSegmentGuarded" Or _
                            aStyle = "fusionSegmentForReview")
    End Function

    Public Function IsStyleProtected(ByVal aStyle As Word.Style) As Boolean
        ' Compares NameLocal, the style name as the document shows it, against the same seven
        ' names as the String overload.
        If aStyle.NameLocal = "fusionSegment" Or _
            aStyle.NameLocal = "fusionTerm" Or _
            aStyle.NameLocal = "tw4winExternal" Or _
            aStyle.NameLocal = "tw4winMark" Or _
            aStyle.NameLocal = "tw4winFrom" Or _
            aStyle.NameLocal = "fusionSegmentGuarded" Or _
            aStyle.NameLocal = "fusionSegmentForReview" Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function IsStyleProtectedInRange(ByVal aRange As Word.Range) As Boolean
        ' The empty Then branches fall through to Return True; False comes back only when all
        ' seven searches fail. Each search works on its own duplicate, so aRange is not changed
        ' between them.
        If FindStyleInRange("tw4winMark", aRange) Then
        ElseIf FindStyleInRange("tw4winFrom", aRange) Then
        ElseIf FindStyleInRange("tw4winExternal", aRange) Then
        ElseIf FindStyleInRange("fusionSegmentGuarded", aRange) Then
        ElseIf FindStyleInRange("fusionSegmentForReview", aRange) Then
        ElseIf FindStyleInRange("fusionSegment", aRange) Then
        ElseIf FindStyleInRange("fusionTerm", aRange) Then
        Else
            Return False
        End If
        Return True
    End Function

    Public Function IsInReviewingPane() As Boolean
        GetCurWindow()
        Try
            ' True only when the window is split with the revisions pane and the pane with index 2
            ' is the active one.
            If CurWindow.View.SplitSpecial = Word.WdSpecialPane.wdPaneRevisions And _
                CurWindow.ActivePane.Index = 2 Then
                Return True
            Else
                Return False
            End If
        Finally
            ReleaseWindow()
        End Try
    End Function

    Public Sub SwitchToCommentPane()
        GetCurWindow()
        Try
            ' Replaces the revisions split with the comments split in the same window.
            CurWindow.View.SplitSpecial = Word.WdSpecialPane.wdPaneComments
        Finally
            ReleaseWindow()
        End Try
    End Sub

    ''' <summary>
    ''' True when the key would touch tag text: the selection, or with an empty selection the
    ''' character after the caret (Forward) or before it, holds text in a protected tag style. A
    ''' paragraph mark goes with the character beyond it, as OpenBox puts them around the tags.
    ''' </summary>
    Public Function IsProtected(ByVal Forward As Boolean) As Boolean
        Dim aRange As Word.Range
        GetCurSelection()
        Try
            ' A duplicate, so widening it below never moves the user's selection.
            aRange = CurSelection.Range.Duplicate
            If aRange.Start = aRange.End Then
                If Forward Then
                    ' Caret at 5 going forward: the range becomes 5..6; if that character is vbCr
                    ' it grows to 5..7, so the style test also covers the character beyond the
                    ' mark.
                    aRange.MoveEnd(Word.WdUnits.wdCharacter, 1)
                    If aRange.Text = vbCr Then aRange.MoveEnd(Word.WdUnits.wdCharacter, 1)
                Else
                    aRange.MoveStart(Word.WdUnits.wdCharacter, -1)
                    If aRange.Text = vbCr Then aRange.MoveStart(Word.WdUnits.wdCharacter, -1)
                End If
                ' At the edge of the story there is nothing to delete.
                If aRange.Start = aRange.End Then Return False
            End If
            Return IsStyleProtectedInRange(aRange)
        Finally
            ReleaseSelection()
        End Try
    End Function

    ''' <summary>
    ''' True when some text of r is in the style StyleName. A style the document does not have
    ''' cannot be found (Word raises an error for it).
    ''' </summary>
    Public Function FindStyleInRange(ByVal StyleName As String, ByVal r As Word.Range) As Boolean
        ' Duplicate because a successful Execute redefines the searched range to the match, which
        ' would change the caller's range.
        Dim aRange As Word.Range = r.Duplicate
        Try
            ClearRangeFind(aRange)
            With aRange.Find
                ' Empty text with Format True searches on formatting alone, so any run in
                ' StyleName counts as a match.
                .Text = ""
                .Style = StyleName
                .Format = True
                .Execute()
            End With
            Return aRange.Find.Found
        Catch
            Return False
        End Try
    End Function

End Module
