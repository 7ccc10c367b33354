Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core



Public Module Util

#Region "Global Variables"

    Public HasGuardedRanges As Boolean


#End Region

#Region "Private Variables"

    ''' <summary>
    ''' Each Save* field holds a Word setting as it was when its nesting counter went from zero to
    ''' one. The matching Restore routine writes it back when that counter drops back to zero.
    ''' </summary>
    Private SavePaginationOptions As Boolean
    Private SaveShowHiddenTextOptions As Boolean
    Private SaveShowAllOptions As Boolean
    Private SaveFieldCodesOptions As Boolean
    Private SaveSmartCutPaste As Boolean
    Private SaveTabIndent As Boolean
    Private SaveSmartParaSelection As Boolean
    Private SavePasteAdjustParagraphSpacing As Boolean
    Private SavePasteSmartCutPaste As Boolean
    ''' <summary>
    ''' The array has indexes 0 to 15. SaveSelection increments the count before writing, so only
    ''' slots 1 to 15 are ever used, and SelectionStackCount is the index of the top entry.
    ''' </summary>
    Private SelectionStackStart(15) As Integer
    Private SelectionStackEnd(15) As Integer
    Private SelectionStackCount As Integer
    Private SaveCheckGrammar As Boolean
    Private SaveCheckGrammarSpelling As Boolean
    Private SaveCheckSpelling As Boolean
    Private SaveTrackChangesOptions As Boolean
    Private SaveShowRevisions As Boolean
    ''' <summary>
    ''' Nesting depth of each Save/Restore pair. A value above zero means the setting is currently
    ''' overridden.
    ''' </summary>
    Private TrackChangesCounter As Integer
    Private PaginationCounter As Integer
    Private HiddenTextCounter As Integer
    Private FieldCodesCounter As Integer
    Private ShowAllCounter As Integer
    Private SpellingCounter As Integer
    Private CopyPasteCounter As Integer
    Private Path As String = ""

#End Region


    ''' <summary>
    ''' Nothing is cached here; every use reads the Word application from the add-in's current
    ''' instance again.
    ''' </summary>
    Public ReadOnly Property CurApp As Word._Application
        Get
            Return AddinModule.CurrentInstance.WordApp
        End Get
    End Property

#Region " Global Variables access "

    ''' <summary>
    ''' One window object is shared by all callers. WindowCtr counts GetCurWindow calls that have
    ''' not yet been released.
    ''' </summary>
    Public CurWindow As Word.Window
    Dim WindowCtr As Integer = 0
    ''' <summary>
    ''' ActiveWindow is fetched only when no window is held, so nested callers share the outer
    ''' caller's object. A failure is swallowed and leaves CurWindow as Nothing.
    ''' </summary>
    Public Sub GetCurWindow()
        Try
            If CurWindow Is Nothing Then
                CurWindow = CurApp.ActiveWindow
            End If
        Catch ex As Exception
        End Try

        ' The counter is incremented even when fetching the window failed, so the caller's
        ' ReleaseWindow stays balanced.
        WindowCtr += 1
    End Sub

    ''' <summary>
    ''' Get, Get, Release leaves the counter at 1 and keeps the window; the second Release brings it
    ''' to 0, frees the COM object and clears CurWindow.
    ''' </summary>
    Public Sub ReleaseWindow()
        WindowCtr -= 1
        If WindowCtr = 0 Then
            If Not CurWindow Is Nothing Then
                ReleaseObject(CurWindow)
                CurWindow = Nothing
            End If
        End If
    End Sub


    Public CurSelection As Word.Selection
    Public SelectionRange As Word.Range
    Dim SelectionCtr As Integer = 0
    ''' <summary>
    ''' Unlike the window and document helpers, this always drops any held selection and range and
    ''' fetches fresh ones. A nested call therefore replaces the objects an outer caller is using.
    ''' The counter only decides when the final release happens.
    ''' </summary>
    Public Sub GetCurSelection()

        ' ReleaseObject takes its argument ByRef, so this also sets SelectionRange to Nothing
        ' before it is reassigned.
        ReleaseObject(SelectionRange)

        ReleaseObject(CurSelection)

        CurSelection = CurApp.Selection
        SelectionRange = CurSelection.Range

        SelectionCtr += 1
    End Sub

    Public Sub ReleaseSelection()
        SelectionCtr -= 1
        If SelectionCtr = 0 Then
            If Not SelectionRange Is Nothing Then
                ReleaseObject(SelectionRange)
                SelectionRange = Nothing
            End If

            If Not CurSelection Is Nothing Then
                ReleaseObject(CurSelection)
                CurSelection = Nothing
            End If
        End If
    End Sub


    Public CurDocument As Word.Document
    Public DocumentRange As Word.Range
    Dim DocumentCtr As Integer = 0
    ''' <summary>
    ''' The document and its whole-document range are fetched only while no document is held. If the
    ''' active document changes during nesting, inner callers still see the first one.
    ''' </summary>
    Public Sub GetCurDocument()
        If CurDocument Is Nothing Then
            CurDocument = CurApp.ActiveDocument
            DocumentRange = CurDocument.Range()
        End If

        DocumentCtr += 1
    End Sub

    Public Sub ReleaseDocument()
        DocumentCtr -= 1
        If DocumentCtr = 0 Then
            If Not DocumentRange Is Nothing Then
                ReleaseObject(DocumentRange)
                DocumentRange = Nothing
            End If

            If Not CurDocument Is Nothing Then
                ReleaseObject(CurDocument)
                CurDocument = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Frees the COM reference held in Main.SegmentRange and clears the field so later code sees no
    ''' segment.
    ''' </summary>
    Public Sub ReleaseSegmentRange()
        If Not Main.SegmentRange Is Nothing Then
            ReleaseObject(Main.SegmentRange)
            Main.SegmentRange = Nothing
        End If
    End Sub

    ''' <summary>
    ''' ReleaseComObject lowers the runtime wrapper's reference count, so other variables holding
    ''' the same wrapper may stop working. Objects that are not COM are simply dropped. Because the
    ''' parameter is ByRef, the caller's variable ends up as Nothing.
    ''' </summary>
    Public Sub ReleaseObject(ByRef myObj As Object)
        If myObj Is Nothing Then Exit Sub
        If System.Runtime.InteropServices.Marshal.IsComObject(myObj) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(myObj)
        myObj = Nothing
    End Sub

#End Region


    ''' <summary>
    ''' Any protection type other than none counts as protected.
    ''' </summary>
    Public Function ProtectedDocument(ByVal aDoc As Word.Document) As Boolean
        If aDoc.ProtectionType = Word.WdProtectionType.wdNoProtection Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' A section counts as protected only when the document is protected and the section itself is
    ''' marked ProtectedForForms.
    ''' </summary>
    Public Function ProtectedSection(ByVal aDocument As Word.Document, ByVal aSection As Word.Section) As Boolean
        If ProtectedDocument(aDocument) Then
            Return aSection.ProtectedForForms
        Else
            Return False
        End If
    End Function


    Public Function GetIniFileName() As String
        Return ""
    End Function


    ''' <summary>
    ''' VB's Or does not short-circuit, so Main.IsBusy is evaluated even when the server check
    ''' already failed. HandleError then turns screen updating back on and reports any pending VB
    ''' error.
    ''' </summary>
    Public Function IsDocumentReady() As Boolean
        Dim Result As Boolean
        'Check to see if Fusion is running
        ' Make sure no Thread is active
        If Not Server.IsFusionRunning(False) Or Main.IsBusy() Then
            Result = False
        Else
            Result = True
        End If

        HandleError()

        Return Result
    End Function


    'Strips Extras Line Returns in Drange
    Public Sub StripCRinRange(ByRef aRange As Word.Range)
        ' Works on a duplicate. Trailing paragraph marks are only excluded from the search span,
        ' not deleted. Every other vbCr inside the span is then deleted one match at a time.
        Dim tmpRange As Word.Range
        Dim First As Word.Range
        Dim Find As Word.Find

        tmpRange = aRange.Duplicate

        Do While ((tmpRange.End > 0) And (tmpRange.End > tmpRange.Start) And (tmpRange.Characters.Last.Text = vbCr Or tmpRange.Characters.Last.Text = vbCrLf))
            tmpRange.End -= 1
        Loop

        ' A fresh duplicate is taken on each pass because a successful Execute moves First onto
        ' the match, which Delete then removes. The loop ends once a search finds nothing.
        Do
            'Remove returns
            First = tmpRange.Duplicate

            ' An empty span means nothing is left to search.
            If First.End = First.Start Then Exit Do
            Find = First.Find
            Find.Text = vbCr
            Find.Execute()

            Find = Nothing

            If First.Find.Found Then First.Delete()

        Loop While First.Find.Found

    End Sub

    ''' <summary>
    ''' Trims paragraph marks from both ends of a copy and returns its text. For example, vbCr &amp;
    ''' "abc" &amp; vbCr &amp; vbCr gives "abc". The caller's range is not changed.
    ''' </summary>
    Public Function TextTrimReturns(ByVal aRng As Word.Range) As String
        Dim TempRange As Word.Range
        TempRange = aRng.Duplicate

        Do While TempRange.End > 0 And TempRange.End > TempRange.Start And (TempRange.Characters.Last.Text = vbCr Or TempRange.Characters.Last.Text = vbCrLf)
            TempRange.End -= 1
        Loop

        Do While TempRange.Start < TempRange.End And (TempRange.Characters.First.Text = vbCr Or TempRange.Characters.First.Text = vbCrLf)
            TempRange.Start += 1
        Loop

        ' A Nothing text is turned into an empty string so callers always get a String.
        If Not TempRange.Text Is Nothing Then
            Return TempRange.Text
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' A bookmark with no table, or an empty bookmark, may always be moved. One spanning several
    ''' cells is movable only when its collapsed start lies outside any table. A bookmark inside a
    ''' single cell returns True.
    ''' </summary>
    Public Function CanMoveBkmkStart(ByVal aBkmk As Word.Bookmark) As Boolean
        Dim TmpRng As Word.Range
        Dim Result As Boolean = True
        ' If No Table, Move Ok!

        If aBkmk.Range.Tables.Count = 0 Or aBkmk.Empty Then
            Return Result
        End If

        If aBkmk.Range.Cells.Count > 1 Then
            TmpRng = aBkmk.Range.Duplicate
            TmpRng.Collapse(Word.WdCollapseDirection.wdCollapseStart)
            If TmpRng.Tables.Count <> 0 Then
                Result = False
            End If
            Return Result
        Else
            Return Result
        End If
    End Function

    ''' <summary>
    ''' Mirror of CanMoveBkmkStart that tests the collapsed end point instead of the start.
    ''' </summary>
    Public Function CanMoveBkmkEnd(ByVal aBkmk As Word.Bookmark) As Boolean
        Dim TmpRng As Word.Range
        Dim Result As Boolean = True
        ' If No Table, Move Ok!
        If aBkmk.Range.Tables.Count = 0 Or aBkmk.Empty Then
            Return Result
        End If

        If aBkmk.Range.Cells.Count > 1 Then
            TmpRng = aBkmk.Range.Duplicate
            TmpRng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
            If TmpRng.Tables.Count <> 0 Then
                Result = False
            End If
            Return Result
        Else
            Return Result
        End If
    End Function

    ''' <summary>
    ''' True when the range touches more than one table or more than one cell. It is also True when
    ''' the range is in one table but its start or end point lies outside that table. False means
    ''' the range sits inside one cell.
    ''' </summary>
    Public Function IsRangeMultiCell(ByVal aRng As Word.Range) As Boolean
        Dim TmpRng As Word.Range
        Dim Result As Boolean = False

        If aRng.Tables.Count = 0 Then
            Return Result
        End If

        If aRng.Tables.Count > 1 Then Return True

        If aRng.Cells.Count > 1 Then Return True

        TmpRng = aRng.Duplicate
        TmpRng.Collapse(Word.WdCollapseDirection.wdCollapseStart)
        ' The start point is outside any table, so the range begins before the table and runs into
        ' it.
        If TmpRng.Tables.Count = 0 Then
            Result = True
        Else
            TmpRng = aRng.Duplicate
            TmpRng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
            ' The end point is outside any table, so the range runs out of the table.
            If TmpRng.Tables.Count = 0 Then
                Result = True
            Else

            End If
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Only the outermost call records the current ShowAll value and turns it on. Nested calls just
    ''' raise the counter.
    ''' </summary>
    Public Sub SaveShowAll()
        GetCurWindow()
        Try
            If ShowAllCounter = 0 Then
                SaveShowAllOptions = CurApp.ActiveWindow.View.ShowAll
                CurApp.ActiveWindow.View.ShowAll = True
            End If

            ShowAllCounter += 1
        Finally
            ReleaseWindow()
        End Try
    End Sub

    ''' <summary>
    ''' Must be paired with SaveShowAll. The recorded value is written back only when the counter
    ''' reaches zero.
    ''' </summary>
    Public Sub RestoreShowAll()
        GetCurWindow()
        Try
            ShowAllCounter -= 1
            If ShowAllCounter = 0 Then
                CurApp.ActiveWindow.View.ShowAll = SaveShowAllOptions
            End If
        Finally
            ReleaseWindow()
        End Try
    End Sub

    ''' <summary>
    ''' Example: Save, Save, Restore, Restore gives counter values 1, 2, 1, 0. Only the first call
    ''' reads and disables background pagination, and only the last call writes the recorded value
    ''' back.
    ''' </summary>
    Public Sub SavePagination()
        If PaginationCounter = 0 Then
            SavePaginationOptions = CurApp.Options.Pagination
            CurApp.Options.Pagination = False
        End If

        PaginationCounter += 1
    End Sub

    Public Sub RestorePagination()
        PaginationCounter -= 1
        If PaginationCounter = 0 Then
            CurApp.Options.Pagination = SavePaginationOptions
        End If
    End Sub

    ''' <summary>
    ''' The current value is read through CurWindow but set through CurApp.ActiveWindow. Both refer
    ''' to the active window while it is held.
    ''' </summary>
    Public Sub SaveShowHiddenText()
        GetCurWindow()
        Try

            If HiddenTextCounter = 0 Then
                SaveShowHiddenTextOptions = CurWindow.View.ShowHiddenText
                CurApp.ActiveWindow.View.ShowHiddenText = True
            End If

            HiddenTextCounter += 1
        Finally
            ReleaseWindow()
        End Try
    End Sub

    Public Sub RestoreShowHiddenText()
        GetCurWindow()
        Try
            HiddenTextCounter -= 1
            If HiddenTextCounter = 0 Then
                CurApp.ActiveWindow.View.ShowHiddenText = SaveShowHiddenTextOptions
            End If
        Finally
            ReleaseWindow()
        End Try
    End Sub

    ''' <summary>
    ''' While the counter is above zero, revision tracking and revision display are both off, so
    ''' edits are not recorded as tracked changes. Both document and window are held for the
    ''' duration and released in reverse order.
    ''' </summary>
    Public Sub SaveTrackChanges()
        GetCurDocument()
        Try
            GetCurWindow()
            Try

                If TrackChangesCounter = 0 Then
                    SaveTrackChangesOptions = CurDocument.TrackRevisions
                    SaveShowRevisions = CurDocument.ShowRevisions
                    CurDocument.TrackRevisions = False
                    CurDocument.ShowRevisions = False
                End If

                TrackChangesCounter += 1
            Finally
                ReleaseWindow()
            End Try
        Finally
            ReleaseDocument()
        End Try
    End Sub

    ''' <summary>
    ''' The counter is decremented first. The document is fetched only when it actually has to be
    ''' written back.
    ''' </summary>
    Public Sub RestoreTrackChanges()
        TrackChangesCounter -= 1

        If TrackChangesCounter = 0 Then
            GetCurDocument()
            Try
                GetCurWindow()
                Try
                    CurDocument.TrackRevisions = SaveTrackChangesOptions
                    CurDocument.ShowRevisions = SaveShowRevisions
                Finally
                    ReleaseDocument()
                End Try
            Finally
                ReleaseWindow()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Outermost call records the field-code view setting and switches the view to show codes
    ''' instead of results.
    ''' </summary>
    Public Sub SaveShowFieldCodes()
        GetCurWindow()
        Try
            If FieldCodesCounter = 0 Then
                SaveFieldCodesOptions = CurApp.ActiveWindow.View.ShowFieldCodes
                CurApp.ActiveWindow.View.ShowFieldCodes = True
            End If
            FieldCodesCounter += 1
        Finally
            ReleaseWindow()
        End Try
    End Sub

    Public Sub RestoreShowFieldCodes()
        GetCurWindow()
        Try
            FieldCodesCounter -= 1
            If FieldCodesCounter = 0 Then
                CurApp.ActiveWindow.View.ShowFieldCodes = SaveFieldCodesOptions
            End If
        Finally
            ReleaseWindow()
        End Try
    End Sub

    '--------------------------------------------------------------
    '  Available Options under Tools menu, Options dialog, Edit
    '
    Public Sub SaveCopyPasteOptions()
        ' The outermost call disables smart cut-and-paste and the tab-indent key. On Word version
        ' 10 or later it also calls WordXP.SaveXPPaste for that version's paste options.
        If CopyPasteCounter = 0 Then
            SaveSmartCutPaste = CurApp.Options.SmartCutPaste
            CurApp.Options.SmartCutPaste = False
            SaveTabIndent = CurApp.Options.TabIndentKey
            CurApp.Options.TabIndentKey = False

            If RunningXP() Then
                WordXP.SaveXPPaste()
            End If
        End If

        CopyPasteCounter += 1
    End Sub

    ''' <summary>
    ''' The test is &lt;= 0 and the counter is then reset to 0. An unmatched restore still writes
    ''' the recorded values back and never leaves the counter negative.
    ''' </summary>
    Public Sub RestoreCopyPasteOptions()
        CopyPasteCounter -= 1
        If CopyPasteCounter <= 0 Then
            CurApp.Options.SmartCutPaste = SaveSmartCutPaste
            CurApp.Options.TabIndentKey = SaveTabIndent
            If RunningXP() Then
                WordXP.RestoreXPPaste()
            End If
            CopyPasteCounter = 0
        End If
    End Sub

    ''' <summary>
    ''' Outermost call records and then turns off grammar-with-spelling and both as-you-type checks.
    ''' </summary>
    Public Sub SaveSpellingGrammar()
        If SpellingCounter = 0 Then
            SaveCheckGrammarSpelling = CurApp.Options.CheckGrammarWithSpelling
            SaveCheckGrammar = CurApp.Options.CheckGrammarAsYouType
            SaveCheckSpelling = CurApp.Options.CheckSpellingAsYouType
            CurApp.Options.CheckGrammarWithSpelling = False
            CurApp.Options.CheckGrammarAsYouType = False
            CurApp.Options.CheckSpellingAsYouType = False
        End If

        SpellingCounter += 1
    End Sub

    Public Sub RestoreSpellingGrammar()
        SpellingCounter -= 1
        If SpellingCounter = 0 Then
            CurApp.Options.CheckGrammarWithSpelling = SaveCheckGrammarSpelling
            CurApp.Options.CheckGrammarAsYouType = SaveCheckGrammar
            CurApp.Options.CheckSpellingAsYouType = SaveCheckSpelling
        End If
    End Sub

    'RefreshCaret
    '-------------------------
    'This refreshes the text cursor, when it gets lost
    '
    Public Sub RefreshCaret()
        ' The current cursor type is read and written back unchanged; the assignment makes Word
        ' apply it again.
        Dim wdCursor As Word.WdCursorType
        wdCursor = CurApp.System.Cursor
        CurApp.System.Cursor = wdCursor
    End Sub

    'InSet
    '-------------------------
    'This function is used to verify that a given
    'character (aStr) is within a given set (aSet)
    '
    Public Function InSet(ByVal aStr As String, ByVal aSet As String) As Boolean
        ' True only when every character of aStr occurs somewhere in aSet. InSet("ab", "abc") is
        ' True; InSet("ad", "abc") stops at "d" with False. An empty aStr skips the loop and
        ' returns the default False.
        Dim X As Integer
        Dim Last2 As Integer
        Dim Other As Integer
        Dim Last As Integer
        Last2 = Len(aStr)
        For X = 1 To Last2
            InSet = False
            Last = Len(aSet)
            For Other = 1 To Last
                If Mid(aSet, Other, 1) = Mid(aStr, X, 1) Then
                    InSet = True
                    Exit For
                End If
            Next
            ' The first character not found in aSet decides the result, so the remaining
            ' characters are not checked.
            If Not InSet Then Exit For
        Next X
    End Function

    'MoveEndWhile
    '-------------------------
    ' This function is used to continously
    ' skip back on a given range as long as the
    ' character I find is in a given set (aSet)
    'aRange is ByRef so it is an input and an output
    ' parameter.  It gets modified so the caller sees
    ' the new value, the value can be used in the caller
    ' the same way an function output is used.
    '
    Public Sub MoveEndWhile(ByRef aRange As Word.Range, _
                            ByVal aSet As String, _
                            ByVal aDirection As Integer)
        ' Moves the end one character at a time while the range's last character is in aSet.
        ' Backward with aSet " " turns "abc  " into "abc". Forward, the end keeps advancing while
        ' the new last character is in the set, so "a " followed by " c" grows to "a  c". Any
        ' error ends the routine silently.
        Dim Start As Integer
        On Error GoTo ErrorHandler
        While (InSet(aRange.Characters.Last.Text, aSet))
            Start = aRange.End
            ' Only wdBackward moves back; any other direction value moves forward.
            If aDirection = Word.WdConstants.wdBackward Then
                aRange.MoveEnd(Word.WdUnits.wdCharacter, -1)
            Else
                aRange.MoveEnd(Word.WdUnits.wdCharacter, 1)
            End If
            ' An end that did not move means a story boundary was reached, which would otherwise
            ' loop forever.
            If Start = aRange.End Then
                Exit Sub
            End If
        End While
        Exit Sub
ErrorHandler:
    End Sub

    ''' <summary>
    ''' Same walk applied to the start. Forward with aSet " " turns " abc" into "abc"; backward, the
    ''' start moves left while the first character is in the set.
    ''' </summary>
    Public Sub MoveStartWhile(ByRef aRange As Word.Range, _
                       ByVal aSet As String, _
                       ByVal aDirection As Integer)
        Dim Start As Integer
        On Error GoTo ErrorHandler
        While (InSet(aRange.Characters.First.Text, aSet))
            Start = aRange.Start
            If aDirection = Word.WdConstants.wdBackward Then
                aRange.MoveStart(Word.WdUnits.wdCharacter, -1)
            Else
                aRange.MoveStart(Word.WdUnits.wdCharacter, 1)
            End If
            If Start = aRange.Start Then
                Exit Sub
            End If
        End While
        Exit Sub
ErrorHandler:
    End Sub

    ''' <summary>
    ''' Opposite test to MoveEndWhile: the end moves while the last character is not in aSet.
    ''' Backward with aSet "," turns "abc, def" into "abc,". A failure jumps to the empty handler at
    ''' the end.
    ''' </summary>
    Public Sub MoveEndUntil(ByRef aRange As Word.Range, _
                            ByVal aSet As String, _
                            ByVal aDirection As Integer)
        Dim Start As Integer
        On Error GoTo ohoh
        While Not (InSet(aRange.Characters.Last.Text, aSet))
            Start = aRange.End
            If aDirection = Word.WdConstants.wdBackward Then
                aRange.MoveEnd(Word.WdUnits.wdCharacter, -1)
            Else
                aRange.MoveEnd(Word.WdUnits.wdCharacter, 1)
            End If
            If Start = aRange.End Then
                Exit Sub
            End If
        End While
        Exit Sub
ohoh:
    End Sub

    ''' <summary>
    ''' Backward MoveEndWhile, so trailing characters from cSet are dropped from the range end.
    ''' </summary>
    Public Sub RemoveTrailing(ByRef aRange As Word.Range, ByVal cSet As String)
        On Error Resume Next
        MoveEndWhile(aRange, cSet, Word.WdConstants.wdBackward)
    End Sub

    ''' <summary>
    ''' When A equals B, B is returned, which is the same value.
    ''' </summary>
    Function MaxLong(ByVal A As Integer, ByVal B As Integer) As Integer
        If A > B Then
            MaxLong = A
        Else
            MaxLong = B
        End If
    End Function

    Function MinLong(ByVal A As Integer, ByVal B As Integer) As Integer
        If A > B Then
            MinLong = B
        Else
            MinLong = A
        End If
    End Function


    ''' <summary>
    ''' Resets the find options to a plain, forward, case-insensitive search with no wildcards, no
    ''' formatting, an empty replacement and Wrap 0, which is wdFindStop. Find.Text is left as it
    ''' was.
    ''' </summary>
    Public Sub ClearSelectionFind(ByRef Sel As Word.Selection)
        With Sel.Find
            .ClearFormatting()
            .Replacement.ClearFormatting()
            .Wrap = 0
            .Format = False
            .Forward = True
            .MatchCase = False
            .MatchWholeWord = False
            .MatchWildcards = False
            .Replacement.Text = ""
        End With
    End Sub

    ''' <summary>
    ''' Same reset as ClearSelectionFind, applied to a range's Find. FindGuardTag calls it before
    ''' setting its own options.
    ''' </summary>
    Public Sub ClearRangeFind(ByRef Range As Word.Range)
        With Range.Find
            .ClearFormatting()
            .Replacement.ClearFormatting()
            .Wrap = 0
            .Format = False
            .Forward = True
            .MatchCase = False
            .MatchWholeWord = False
            .MatchWildcards = False
            .Replacement.Text = ""
        End With
    End Sub

    ''' <summary>
    ''' Clears the Hidden font attribute on each shape's anchor. Errors are ignored for each shape.
    ''' It reads CurDocument directly and does not acquire the document itself.
    ''' </summary>
    Public Sub UnHideAllShapes()
        On Error Resume Next
        Dim aShape As Word.Shape

        For Each aShape In CurDocument.Shapes
            aShape.Anchor.Font.Hidden = False
        Next aShape

    End Sub

    'CleanedStr
    '-------------------------
    'Removes all Control characters
    '
    Public Function CleanedStr(ByVal aString As String) As String
        ' Keeps only characters with a code above 31, so tab, CR and LF are dropped too. "a" &
        ' vbTab & "b" & vbCr becomes "ab".
        Dim Last As Integer
        Dim X As Integer
        Dim AscCode As Integer
        Last = Len(aString)
        CleanedStr = ""
        For X = 1 To Last
            AscCode = AscW(Mid(aString, X, 1))
            If AscCode > 31 Then
                CleanedStr = CleanedStr & ChrW(AscCode)
            End If
        Next X

    End Function

    ' InBetween
    ' ----------------------------------------------
    ' The purpose of this function is to determine if a value
    ' is between two other values, inclusive.
    '
    Public Function InBetween(ByVal Value As Integer, ByVal Min As Integer, ByVal Max As Integer) As Boolean
        ' Both bounds are inclusive: InBetween(5, 5, 10) is True. When Min is greater than Max,
        ' nothing can satisfy both tests and the result is False.
        If (Value >= Min) And (Value <= Max) Then
            InBetween = True
        Else
            InBetween = False
        End If
    End Function

    ' FindSpecial
    ' ------------------------------------------------------------------
    ' This will see if a special character (bookmark,picture,field) can be found
    ' within the Etext within the range.  FindRange is an output.  It returns the
    ' first found special character found.
    '
    Public Function FindSpecial(ByVal aSpecialChar As String, _
       ByVal aRange As Word.Range, ByRef FindRange As Word.Range) As Boolean
        ' Pass FindRange as Nothing for the first search, then pass the previous result back to
        ' continue after it. When nothing is found, FindRange still becomes the remaining search
        ' span, so callers must check the return value.
        Dim LRange As Word.Range

        LRange = aRange.Duplicate
        If Not (FindRange Is Nothing) Then
            ' The previous match starts at or after the end of aRange, so nothing is left to
            ' search.
            If aRange.End <= FindRange.Start Then
                FindSpecial = False
                Exit Function
            End If
            LRange.Start = FindRange.End
        End If

        ' A span holding exactly the special character counts as a match without running Find.
        If LRange.Text = aSpecialChar Then
            FindSpecial = True
            FindRange = LRange.Duplicate
        Else
            With LRange.Find
                .Text = aSpecialChar
                .Execute()
            End With
            FindSpecial = LRange.Find.Found
            FindRange = LRange.Duplicate
        End If

    End Function

    ' SetRangeToHidden
    ' ----------------------------------------------
    ' The purpose of this function is set the hidden property of
    ' a range to True or False.  This operates differently from
    ' just setting the range.hidden property.  When you just set the range
    ' hidden property, MSWord will only modify the part of the range which
    ' is already marked as hidden.  This allows you to set the whole range
    ' to hidden or unhidden.
    '
    Public Sub SetRangeToHidden(ByRef aRange As Word.Range, ByVal aHidden As Boolean)
        ' A uniform range is set in one assignment. When Hidden is mixed (wdUndefined), the
        ' routine repeatedly finds the next run whose Hidden value is the opposite of the target,
        ' sets it, and resumes just after that run. The caller's range is left moved to the last
        ' searched span.
        Dim RunFind As Word.Find
        Dim OldEnd As Integer
        If (aRange.Font.Hidden = Word.WdConstants.wdUndefined) Then
            OldEnd = aRange.End
            Do
                RunFind = aRange.Find
                RunFind.Font.Hidden = Not aHidden
                RunFind.Execute()
                RunFind = Nothing
                If (aRange.Find.Found) Then
                    aRange.Font.Hidden = aHidden
                    aRange.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                    ' Execute shrank aRange onto the run it found, so the search span is
                    ' re-extended to the original end. Changing Hidden does not shift positions,
                    ' so OldEnd stays valid.
                    aRange.End = OldEnd
                End If
            Loop While aRange.Find.Found And (aRange.Start < OldEnd)
        Else
            aRange.Font.Hidden = aHidden
        End If
    End Sub

    ' NoteInRange
    ' ----------------------------------------------
    ' This function's purpose to scan an etext which is begin
    ' formatted.  It makes sure that there are no notes to be
    ' converted.  A note to be converted is something within the
    ' range which uses the news footnote or endnote style.
    '
    Public Function NoteInRange(ByVal aRange As Word.Range) As Boolean
        ' True when the range holds any footnote or endnote reference. Any error gives False.
        On Error GoTo ErrorHandler
        NoteInRange = (aRange.Footnotes.Count > 0) Or (aRange.Endnotes.Count > 0)
        Exit Function
ErrorHandler:
        NoteInRange = False
        Exit Function
    End Function

    ''' <summary>
    ''' True for footnote and endnote text stories and their separator and continuation stories.
    ''' Text in the main story that holds a note reference returns False.
    ''' </summary>
    Public Function IsRangeInFootNote(ByVal aRange As Word.Range) As Boolean
        If (aRange.StoryType = Word.WdStoryType.wdFootnotesStory) Or _
            (aRange.StoryType = Word.WdStoryType.wdFootnoteSeparatorStory) Or _
            (aRange.StoryType = Word.WdStoryType.wdFootnoteContinuationNoticeStory) Or _
            (aRange.StoryType = Word.WdStoryType.wdFootnoteContinuationSeparatorStory) Or _
            (aRange.StoryType = Word.WdStoryType.wdEndnotesStory) Or _
            (aRange.StoryType = Word.WdStoryType.wdEndnoteSeparatorStory) Or _
            (aRange.StoryType = Word.WdStoryType.wdEndnoteContinuationNoticeStory) Or _
            (aRange.StoryType = Word.WdStoryType.wdEndnoteContinuationSeparatorStory) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Pops the top saved start and end positions into the current selection. An empty stack raises
    ''' an error before anything is touched.
    ''' </summary>
    Public Sub RestoreSelection()
        If SelectionStackCount = 0 Then
            Err.Raise("Selection Stack Error")
        End If

        GetCurSelection()
        Try
            CurSelection.Start = SelectionStackStart(SelectionStackCount)
            CurSelection.End = SelectionStackEnd(SelectionStackCount)
            SelectionStackCount -= 1
        Finally
            ReleaseSelection()
        End Try
    End Sub

    ''' <summary>
    ''' Pushes the selection's start and end positions. With 15 entries already stored, the push
    ''' raises an error, which keeps the index inside the array.
    ''' </summary>
    Public Sub SaveSelection()
        If SelectionStackCount = 15 Then
            Err.Raise("Selection Stack Error")
        End If
        SelectionStackCount = SelectionStackCount + 1
        GetCurSelection()
        Try
            SelectionStackStart(SelectionStackCount) = CurSelection.Start
            SelectionStackEnd(SelectionStackCount) = CurSelection.End
        Finally
            ReleaseSelection()
        End Try
    End Sub


    ''' <summary>
    ''' Screen updating is always turned back on. The return value tells whether a VB error was
    ''' pending. Errors 5170 and 5834 get the styles message and 429 gets the not-running message.
    ''' Any other code is raised again, so the reset below is not reached for it.
    ''' </summary>
    Public Function HandleError(Optional ByVal aTitle As String = "") As Boolean
        CurApp.ScreenUpdating = True

        HandleError = (Err.Number <> 0)
        If aTitle = "" Then aTitle = "Fusion"
        If Err.Number <> 0 Then
            Select Case Err.Number
                Case 5170, 5834 ' could not open source file being accessed by another task / could not read style sheet from file
                    MsgBox("Error trying to access the document's styles." & _
                    vbCrLf + vbCrLf + "To try and fix this problem, select the entire document and copy / paste it into a new document.", MsgBoxStyle.Critical, aTitle)

                Case 429
                    MsgBox("Fusion Translate not runnning!" & _
                    vbCrLf + vbCrLf + "To launch Fusion Translate, click on the Activate button in the toolbar or " & _
                    vbCrLf + "select Activate from the Fusion menu under Translate.", MsgBoxStyle.Information)

                Case Else
                    Err.Raise(Err.Number)
            End Select
            ' Clears the handled error so the next call does not report it again.
            Err.Number = 0
        End If
    End Function

    'RemoveParagraphs
    '-------------------------------
    'Removes all paragraphs in the range
    'remoces one paragraph even if there is only one in the Range
    '
    Public Sub RemoveParagraphs(ByRef aRange As Word.Range)
        ' Joins paragraphs by removing each paragraph mark ("^p") found in the range. Word version
        ' is read with Val, so "11.0" gives 11. Depending on the case, a mark is deleted directly,
        ' or the caret is collapsed after it and a backspace is typed as a user would.
        Dim LastParagraphEnd As Integer
        Dim FindRange As Word.Range
        Dim Find As Word.Find

        FindRange = aRange.Duplicate

        If Val(CurApp.Version) < 11 Then
            LastParagraphEnd = -1
            Find = FindRange.Find
            Find.ClearFormatting()
            Find.Text = "^p"
            Find.Forward = True
            Find.Execute()
            While Find.Found
                FindRange.Select()
                ' Before version 11, a mark whose end equals the previous match's end is deleted
                ' directly; otherwise the backspace path is used.
                If FindRange.End = LastParagraphEnd Then
                    FindRange.Delete()
                Else
                    'try and find something to handle the singleparagraph
                    ' that has page break before it.
                    GetCurSelection()
                    Try
                        CurSelection.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                        CurSelection.TypeBackspace()
                    Finally
                        ReleaseSelection()
                    End Try

                End If

                ' Stops once a match reaches the end of aRange, so marks beyond it are never
                ' touched.
                If FindRange.End >= aRange.End Then Exit Sub

                LastParagraphEnd = FindRange.End
                ' Execute moved FindRange onto the match, so its end is pushed back out to
                ' aRange's end before searching again.
                FindRange.End = aRange.End
                Find.Execute()
            End While
            Find = Nothing
        Else
            Dim Find12 As Microsoft.Office.Interop.Word.Find

            Find12 = FindRange.Find
            With Find12
                .ClearFormatting()
                .Text = "^p"
                .Forward = True
                .Execute()
            End With
            While Find12.Found
                FindRange.Select()
                ' From version 11 on, a paragraph with a page break before it has its mark deleted
                ' directly; all others go through the backspace path.
                If FindRange.ParagraphFormat.PageBreakBefore = True Then
                    FindRange.Delete()
                Else
                    'try and find something to handle the single paragraph
                    ' that has page break before it.
                    GetCurSelection()
                    Try
                        CurSelection.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                        CurSelection.TypeBackspace()
                    Finally
                        ReleaseSelection()
                    End Try
                End If

                If FindRange.End >= aRange.End Then Exit Sub

                FindRange.End = aRange.End
                Find12.Execute()
            End While
            Find12 = Nothing
        End If
    End Sub

    'RangeIsFirstParagraph
    '-----------------------------------------------
    'Return true if the start of the aRange class is the same as the start of the
    'paragraph
    '
    Public Function RangeIsFirstParagraph(ByVal aRange As Word.Range) As Boolean
        ' Expanding the duplicate to wdParagraph grows it to the whole enclosing paragraph.
        ' Comparing starts tells whether aRange begins exactly at that paragraph's start.
        Dim TempRange As Word.Range

        TempRange = aRange.Duplicate
        TempRange.Expand(Word.WdUnits.wdParagraph)

        Return (aRange.Start = TempRange.Start)

    End Function

    Public Sub ResetError()
        Err.Clear()
        Err.Number = 0
    End Sub

    ''' <summary>
    ''' True when aRange lies wholly within any table of contents. Each table's range is released
    ''' after its check; on an early exit, the Finally block releases the matched one.
    ''' </summary>
    Public Function InTableOfContent(ByVal aRange As Word.Range) As Boolean
        Dim I As Integer, L As Integer, aToc As Word.Range
        InTableOfContent = False
        aToc = Nothing
        GetCurDocument()
        Try
            L = CurDocument.TablesOfContents.Count
            If L > 0 Then
                For I = 1 To L
                    aToc = CurDocument.TablesOfContents(I).Range
                    If aRange.InRange(aToc) Then
                        InTableOfContent = True
                        Exit For
                    End If
                    ReleaseObject(aToc)
                Next
            End If
        Finally
            ReleaseObject(aToc)
            ReleaseDocument()
        End Try
    End Function

    ''' <summary>
    ''' When aRange lies inside a table of contents, it is replaced by a collapsed point just after
    ''' the table (Forward) or just before it. The loop goes on over the remaining tables with the
    ''' moved range. It returns True if any move happened.
    ''' </summary>
    Public Function CheckAndSkipTableOfContent(ByRef aRange As Word.Range, ByVal Forward As Boolean) As Boolean
        Dim I As Integer, L As Integer, aToc As Word.Range
        CheckAndSkipTableOfContent = False
        GetCurDocument()
        Try
            L = CurDocument.TablesOfContents.Count
            If L > 0 Then
                For I = 1 To L
                    aToc = CurDocument.TablesOfContents(I).Range
                    Try
                        If aRange.InRange(aToc) Then
                            If Forward Then
                                aToc.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                            Else
                                aToc.Collapse(Word.WdCollapseDirection.wdCollapseStart)
                            End If
                            aRange = aToc.Duplicate
                            CheckAndSkipTableOfContent = True
                        End If
                    Finally
                        ReleaseObject(aToc)
                    End Try
                Next
            End If
        Finally
            ReleaseDocument()
        End Try
    End Function

    ''' <summary>
    ''' Only runs on Word version 12 or later. It matches when aRange is in the same story as a
    ''' table of contents and ends between two characters before the table's start and the table's
    ''' end. Example: with a table at 100 to 500, a range ending at 98 matches, and Forward
    ''' collapses it to 500.
    ''' </summary>
    Public Function CheckToCTitle(ByRef aRange As Word.Range, ByVal Forward As Boolean) As Boolean
        Dim I As Integer, L As Integer, aToc As Word.Range, StoreStart As Integer
        CheckToCTitle = False
        If Val(CurApp.Version) < 12 Then Exit Function
        GetCurDocument()
        Try
            L = CurDocument.TablesOfContents.Count
            If L > 0 Then
                For I = 1 To L
                    aToc = CurDocument.TablesOfContents(I).Range
                    Try
                        If aRange.StoryType = aToc.StoryType AndAlso aRange.End < aToc.End AndAlso aRange.End >= aToc.Start - 2 Then
                            If Forward Then
                                aRange.SetRange(aToc.End, aToc.End)
                            Else
                                ' Backward, the range collapses at Main.Min of two characters
                                ' before the table start and the range's own start.
                                StoreStart = Main.Min(aToc.Start - 2, aRange.Start)
                                aRange.SetRange(StoreStart, StoreStart)
                            End If
                            CheckToCTitle = True
                        End If
                    Finally
                        ReleaseObject(aToc)
                    End Try
                Next
            End If
        Finally
            ReleaseDocument()
        End Try
    End Function


#Region "Window Handle Access Utilities"


    ''' <summary>
    ''' Produces lowercase "true" or "false" rather than VB's "True" or "False".
    ''' </summary>
    Public Function BoolToStr(ByVal aBool As Boolean)
        If aBool Then
            Return "true"
        Else
            Return "false"
        End If
    End Function

    ''' <summary>
    ''' Start is an absolute document position, not an offset into aRange. Start 10 and LenRange 5
    ''' on a range ending at 30 gives the characters from position 10 to 14. Mid returns less when
    ''' fewer characters exist.
    ''' </summary>
    Public Function GetRangeText(ByVal aRange As Word.Range, ByVal Start As Integer, ByVal LenRange As Integer) As String
        Dim tmpRange As Word.Range

        tmpRange = aRange.Duplicate
        tmpRange.Start = Start
        GetRangeText = Mid(tmpRange.Text, 1, LenRange)
        ReleaseObject(tmpRange)
    End Function

    ''' <summary>
    ''' Picks the built-in footnote reference style name for Word's UI language: French variants,
    ''' German variants, otherwise the English name.
    ''' </summary>
    Public Function GetFootnoteStyle()
        Dim aNumb As MsoLanguageID
        aNumb = CurApp.Language
        If (aNumb = MsoLanguageID.msoLanguageIDFrench) Or _
            (aNumb = MsoLanguageID.msoLanguageIDFrenchCameroon) Or _
            (aNumb = MsoLanguageID.msoLanguageIDCanadianFrench) Or _
            (aNumb = MsoLanguageID.msoLanguageIDFrenchCotedIvoire) Or _
            (aNumb = MsoLanguageID.msoLanguageIDFrenchLuxembourg) Or _
            (aNumb = MsoLanguageID.msoLanguageIDFrenchMali) Or _
            (aNumb = MsoLanguageID.msoLanguageIDFrenchMonaco) Or _
            (aNumb = MsoLanguageID.msoLanguageIDFrenchReunion) Or _
            (aNumb = MsoLanguageID.msoLanguageIDFrenchSenegal) Or _
            (aNumb = MsoLanguageID.msoLanguageIDFrenchWestIndies) Or _
            (aNumb = MsoLanguageID.msoLanguageIDFrenchCongoDRC) Then
            Return "Appel note de bas de p."
        ElseIf (aNumb = MsoLanguageID.msoLanguageIDGerman) Or _
        (aNumb = MsoLanguageID.msoLanguageIDGermanAustria) Or _
        (aNumb = MsoLanguageID.msoLanguageIDGermanLiechtenstein) Or _
        (aNumb = MsoLanguageID.msoLanguageIDGermanLuxembourg) Then
            Return "Fussnoten-Bezug"
        Else
            Return "Footnote Reference"
        End If
    End Function


    ''' <summary>
    ''' Same language test as GetFootnoteStyle, returning the endnote reference style name.
    ''' </summary>
    Public Function GetEndnoteStyle()
        Dim aNumb As MsoLanguageID
        aNumb = CurApp.Language
        If (aNumb = MsoLanguageID.msoLanguageIDFrench) Or _
            (aNumb = MsoLanguageID.msoLanguageIDFrenchCameroon) Or _
            (aNumb = MsoLanguageID.msoLanguageIDCanadianFrench) Or _
            (aNumb = MsoLanguageID.msoLanguageIDFrenchCotedIvoire) Or _
            (aNumb = MsoLanguageID.msoLanguageIDFrenchLuxembourg) Or _
            (aNumb = MsoLanguageID.msoLanguageIDFrenchMali) Or _
            (aNumb = MsoLanguageID.msoLanguageIDFrenchMonaco) Or _
            (aNumb = MsoLanguageID.msoLanguageIDFrenchReunion) Or _
            (aNumb = MsoLanguageID.msoLanguageIDFrenchSenegal) Or _
            (aNumb = MsoLanguageID.msoLanguageIDFrenchWestIndies) Or _
            (aNumb = MsoLanguageID.msoLanguageIDFrenchCongoDRC) Then
            Return "Appel de note de fin"
        ElseIf (aNumb = MsoLanguageID.msoLanguageIDGerman) Or _
        (aNumb = MsoLanguageID.msoLanguageIDGermanAustria) Or _
        (aNumb = MsoLanguageID.msoLanguageIDGermanLiechtenstein) Or _
        (aNumb = MsoLanguageID.msoLanguageIDGermanLuxembourg) Then
            Return "Querverweis-Bezug"
        Else
            Return "Endnote Reference"
        End If
    End Function

    ''' <summary>
    ''' The result includes the dot: "report.final.doc" gives ".doc". With no dot InStrRev returns
    ''' 0, which is False, so "" is returned.
    ''' </summary>
    Public Function GetFileExtension(ByVal aFileName As String) As String
        Dim I As Integer
        I = InStrRev(aFileName, ".", , CompareMethod.Text)
        If I Then
            Return Microsoft.VisualBasic.Right(aFileName, Len(aFileName) - I + 1)
        Else
            Return ""
        End If
    End Function


#End Region


    ''' <summary>
    ''' Does nothing when the server check fails. Styles.AddTagStyles runs on the active document,
    ''' and the document is released before DoGuardSelection takes the selection.
    ''' </summary>
    Public Sub GuardSelection()
        If Not Server.IsFusionRunning(False) Then
            Exit Sub
        End If
        GetCurDocument()
        Try
            Styles.AddTagStyles(CurDocument)
        Finally
            ReleaseDocument()
        End Try

        DoGuardSelection()
    End Sub

    ''' <summary>
    ''' Same preparation as GuardSelection before DoUnGuardSelection removes a guard.
    ''' </summary>
    Public Sub UnGuardSelection()

        If Not Server.IsFusionRunning(False) Then
            Exit Sub
        End If
        GetCurDocument()
        Try
            Styles.AddTagStyles(CurDocument)
        Finally
            ReleaseDocument()
        End Try
        DoUnGuardSelection()
    End Sub

    ''' <summary>
    ''' ShrinkDiscontiguousSelection reduces a multi-part selection to one span. When that span
    ''' overlaps a guarded part, both of its tags are deleted and the text between them stays.
    ''' </summary>
    Public Sub DoUnGuardSelection()

        Dim Result As Boolean
        Dim StartRange As Word.Range
        Dim EndRange As Word.Range

        StartRange = Nothing
        EndRange = Nothing
        GetCurSelection()
        Try
            CurSelection.ShrinkDiscontiguousSelection()

            If IsRangeGuarded(CurSelection.Range, Result, StartRange, EndRange) Then
                If Result Then
                    ' The opening tag is deleted first. Word shifts the separate EndRange object
                    ' to follow, so the closing tag is still found.
                    StartRange.Delete()
                    EndRange.Delete()
                Else
                    CurApp.StatusBar = "The current selection is not guarded, nothing to unguard!"
                End If
            Else
                MsgBox("Some of the tags used to guard parts of the document have been damaged." & vbCrLf & _
                       vbCrLf & _
                       "Guarded parts should follow the following pattern:" & vbCrLf & _
                       "{0> ...Guarded part of the document... <0}" & _
                        vbCrLf & vbCrLf & _
                        "To fix the problem, try removing the existing damaged tags, then re-apply the guard.", _
                        MsgBoxStyle.Critical, "Fusion Warning!")
            End If

        Finally
            ReleaseSelection()
        End Try

    End Sub

    ''' <summary>
    ''' Does nothing when the server check fails. Otherwise it calls Styles.GetTagStyles before
    ''' removing every tag.
    ''' </summary>
    Public Sub UnGuardAll()
        If Not Server.IsFusionRunning(False) Then
            Exit Sub
        End If

        Styles.GetTagStyles()
        DoUnGuardAll()
    End Sub

    ''' <summary>
    ''' Wraps the selection in guard tags, {0&gt; before it and &lt;0} after it, in the guarded tag
    ''' style, so the segment search skips it.
    ''' </summary>
    Public Sub DoGuardSelection()
        Dim IsGuarded As Boolean
        Dim OpenTag As Word.Range = Nothing
        Dim CloseTag As Word.Range = Nothing
        Dim aRange As Word.Range

        GetCurSelection()
        Try
            CurSelection.ShrinkDiscontiguousSelection()
            aRange = CurSelection.Range.Duplicate
            If aRange.Start = aRange.End Then
                ' A collapsed selection has nothing to wrap, so only a status-bar message is
                ' shown.
                CurApp.StatusBar = msgNothingToGuard
            ElseIf Not IsRangeGuarded(aRange, IsGuarded, OpenTag, CloseTag) Then
                MsgBox(msgGuardTagsDamaged, MsgBoxStyle.Critical, titleFusionExclamation)
            ElseIf IsGuarded Then
                CurApp.StatusBar = msgAlreadyGuarded
            Else
                ' The closing tag goes in first, so the start of the selection stays where it was.
                Dim StartPos As Integer = aRange.Start
                ' StartPos is taken before any insertion because InsertGuardTag moves aRange
                ' itself. Example: guarding 10 to 20 puts "<0}" at 20 to 23, then "{0>" at 10 to
                ' 13, which shifts the text to 13 to 23 and the closing tag to 23 to 26.
                InsertGuardTag(aRange, aRange.End, "<0}")
                InsertGuardTag(aRange, StartPos, "{0>")
            End If
        Finally
            ReleaseSelection()
        End Try
    End Sub

    ''' <summary>
    ''' Collapses the passed range to Pos, inserts the tag text, then re-spans exactly the inserted
    ''' characters to apply the guarded style. The Range is the caller's own object, so the caller's
    ''' range ends up on the tag.
    ''' </summary>
    Private Sub InsertGuardTag(ByVal aRange As Word.Range, ByVal Pos As Integer, ByVal aTag As String)
        aRange.SetRange(Pos, Pos)
        aRange.Text = aTag
        aRange.SetRange(Pos, Pos + Len(aTag))
        aRange.Style = Styles.TagStyleGuarded
    End Sub

    ''' <summary>
    ''' Deletes every guard tag, in every story of the document; the guarded text stays.
    ''' </summary>
    Public Sub DoUnGuardAll()
        ' The outer loop yields the first story of each type; NextStoryRange follows the linked
        ' stories of the same type. For each pattern, the search restarts at the story start after
        ' each deletion until FindGuardTag returns Nothing.
        Dim aStory As Word.Range
        Dim aTag As Word.Range

        GetCurDocument()
        Try
            For Each aStory In CurDocument.StoryRanges
                Do While aStory IsNot Nothing
                    For Each aPattern As String In New String() {Segment.OpenTag, Segment.CloseTag}
                        aTag = FindGuardTag(aPattern, aStory, aStory.Start)
                        Do While aTag IsNot Nothing
                            aTag.Delete()
                            aTag = FindGuardTag(aPattern, aStory, aStory.Start)
                        Loop
                    Next
                    aStory = aStory.NextStoryRange
                Loop
            Next
        Finally
            ReleaseDocument()
        End Try
    End Sub

    ''' <summary>
    ''' Walks the guard tags of r's story from its start, pairing each opening tag with the next
    ''' closing one. Returns False when the tags are damaged: a closing tag with no opening one
    ''' before it, an opening tag with no closing one, or two opening tags in a row. Otherwise
    ''' IsGuarded tells whether r overlaps a guarded part (an empty r: lies in it), and OpenTag and
    ''' CloseTag are that part's tags.
    ''' </summary>
    Public Function IsRangeGuarded(ByVal r As Word.Range, ByRef IsGuarded As Boolean, ByRef OpenTag As Word.Range, ByRef CloseTag As Word.Range) As Boolean
        Dim aOpen As Word.Range, aClose As Word.Range, aNext As Word.Range
        Dim Pos As Integer = 0
        ' An empty range at position p gets a limit of p + 1, so a guard whose opening tag starts
        ' at p is still checked.
        Dim Limit As Integer = MaxLong(r.End, r.Start + 1)

        IsGuarded = False
        OpenTag = Nothing
        CloseTag = Nothing
        Do
            ' r only supplies the story; both searches run from Pos to the story's end. Example:
            ' tags at 10 to 13 and 20 to 23 with r at 15 to 15 finds a guard, because 23 > 15.
            ' With r at 30 to 35, Pos moves to 23, no opening tag remains, and the function
            ' returns True with IsGuarded False.
            aOpen = FindGuardTag(Segment.OpenTag, r, Pos)
            aClose = FindGuardTag(Segment.CloseTag, r, Pos)
            If aOpen Is Nothing OrElse aOpen.Start >= Limit Then
                ' No guard starts before the end of r: a closing tag before the next opening one
                ' has lost its opening tag.
                Return aClose Is Nothing OrElse (aOpen IsNot Nothing AndAlso aClose.Start > aOpen.Start)
            End If
            ' A closing tag before this opening tag's end has no opening tag of its own.
            If aClose Is Nothing OrElse aClose.Start < aOpen.End Then Return False
            aNext = FindGuardTag(Segment.OpenTag, r, aOpen.End)
            ' A second opening tag before the closing one is two openings in a row.
            If aNext IsNot Nothing AndAlso aNext.Start < aClose.Start Then Return False
            ' This pair ends after r begins, so r overlaps the guarded part, or lies in it when r
            ' is empty.
            If aClose.End > r.Start Then
                IsGuarded = True
                OpenTag = aOpen
                CloseTag = aClose
                Return True
            End If
            ' The pair ends before r, so the scan resumes after its closing tag.
            Pos = aClose.End
        Loop
    End Function

    ''' <summary>
    ''' The first tag matching Pattern in the guarded tag style, from Pos to the end of aRange's
    ''' story, or Nothing. A document without the guarded style has no guard tags.
    ''' </summary>
    Private Function FindGuardTag(ByVal Pattern As String, ByVal aRange As Word.Range, ByVal Pos As Integer) As Word.Range
        Dim aTag As Word.Range = aRange.Duplicate
        Try
            ' The search span runs from Pos to the end of the story. On success, Execute moves
            ' aTag onto the match.
            aTag.SetRange(Pos, aTag.StoryLength)
            ClearRangeFind(aTag)
            With aTag.Find
                .Text = Pattern
                ' Wildcards are on, so Pattern is read as a wildcard expression. Only text in the
                ' guarded tag style matches, and a missing style makes the assignment throw, which
                ' the Catch turns into Nothing.
                .MatchWildcards = True
                .Style = Styles.TagStyleGuarded
                .Format = True
                .Execute()
            End With
            If aTag.Find.Found Then Return aTag
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' True for any Word version from 10 upward, not only version 10.
    ''' </summary>
    Public Function RunningXP() As Boolean
        RunningXP = False
        If Val(CurApp.Version) >= 10 Then
            RunningXP = True
        End If
    End Function


    ''' <summary>
    ''' Case-insensitive name match over the loaded templates; Nothing when the template is not
    ''' loaded.
    ''' </summary>
    Public Function CurrentTemplate() As Word.Template
        Dim DotTemp As Word.Template

        For Each DotTemp In CurApp.Templates
            If StrComp(DotTemp.Name, "fusionoffice.dot", CompareMethod.Text) = 0 Then
                Return DotTemp
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Decides whether a header or footer story appears on at least one page of the story's first
    ''' section, from the section's page span and its header/footer settings. Other story types
    ''' always count as in use. A story linked to the previous section counts only in section 1.
    ''' </summary>
    Public Function StoryInUse(ByVal aStory As Word.Range) As Boolean
        Dim aSection As Word.Section
        Dim PageCount As Integer
        Dim SectionStart As Word.Range
        Dim OddStart As Boolean
        Dim Result As Boolean

        GetCurDocument()
        Try
            aSection = aStory.Sections(1)
            SectionStart = aSection.Range
            Try
                SectionStart.Collapse(Word.WdCollapseDirection.wdCollapseStart)
                ' Page count of the section: a section from page 3 to page 5 gives 5 - 3 + 1 = 3.
                ' OddStart records whether the section starts on an odd page.
                PageCount = aSection.Range.Information(Word.WdInformation.wdActiveEndPageNumber) - SectionStart.Information(Word.WdInformation.wdActiveEndPageNumber) + 1
                OddStart = (SectionStart.Information(Word.WdInformation.wdActiveEndPageNumber) Mod 2 = 1)

                Select Case aStory.StoryType
                    Case Word.WdStoryType.wdFirstPageHeaderStory, Word.WdStoryType.wdFirstPageFooterStory
                        ' A first-page story is used only when the section has a different first
                        ' page and at least one page.
                        Result = (aSection.PageSetup.DifferentFirstPageHeaderFooter = True) And _
                                 (Not If(aStory.StoryType = Word.WdStoryType.wdFirstPageHeaderStory, aSection.Headers(Word.WdHeaderFooterIndex.wdHeaderFooterFirstPage), aSection.Footers(Word.WdHeaderFooterIndex.wdHeaderFooterFirstPage)).LinkToPrevious Or aSection.Index = 1) And _
                                 PageCount > 0
                    Case Word.WdStoryType.wdEvenPagesHeaderStory, Word.WdStoryType.wdEvenPagesFooterStory
                        ' An even-page story needs at least one even page that is not a separate
                        ' first page. If the section starts odd, that means two or more pages; if
                        ' it starts even, there must be no distinct first page or more than two
                        ' pages. Example: a section on page 3 only gives PageCount 1 with
                        ' OddStart, so the result is False.
                        Result = (aSection.PageSetup.OddAndEvenPagesHeaderFooter = True) And _
                                 (Not If(aStory.StoryType = Word.WdStoryType.wdEvenPagesHeaderStory, aSection.Headers(Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages), aSection.Footers(Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages)).LinkToPrevious Or aSection.Index = 1) And _
                                 ((OddStart And PageCount > 1) Or (Not OddStart And (aSection.PageSetup.DifferentFirstPageHeaderFooter = False Or PageCount > 2)))
                    Case Word.WdStoryType.wdPrimaryHeaderStory, Word.WdStoryType.wdPrimaryFooterStory
                        ' Example: a section starting on page 1 with two pages, a different first
                        ' page and odd/even headers gives False. Page 1 uses the first-page story
                        ' and page 2 the even-page story, so no page shows the primary one.
                        Result = (Not If(aStory.StoryType = Word.WdStoryType.wdPrimaryHeaderStory, aSection.Headers(Word.WdHeaderFooterIndex.wdHeaderFooterPrimary), aSection.Footers(Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)).LinkToPrevious Or aSection.Index = 1) And _
                                 ((OddStart And (aSection.PageSetup.DifferentFirstPageHeaderFooter = False And PageCount > 0)) Or _
                                  (aSection.PageSetup.OddAndEvenPagesHeaderFooter = False And PageCount > 1) Or _
                                  PageCount > 2 Or _
                                  (Not OddStart And PageCount > 1))
                    Case Else
                        Result = True
                End Select
            Finally
                ReleaseObject(SectionStart)
            End Try
        Finally
            ReleaseDocument()
        End Try

        Return Result
    End Function

#Region " Constants "

    ''' <summary>
    ''' Format codes kept as plain Integers. Several names share a value: 0 for both document
    ''' formats, 1 for both template formats and 7 for the encoded and Unicode text formats.
    ''' </summary>
    Public Const wdFormatDocument As Integer = 0

    Public Const wdFormatDocument97 As Integer = 0
    Public Const wdFormatDocumentDefault As Integer = 16
    Public Const wdFormatDOSText As Integer = 4
    Public Const wdFormatDOSTextLineBreaks As Integer = 5
    Public Const wdFormatEncodedText As Integer = 7
    Public Const wdFormatFilteredHTML As Integer = 10
    Public Const wdFormatFlatXML As Integer = 19
    Public Const wdFormatFlatXMLMacroEnabled As Integer = 20
    Public Const wdFormatFlatXMLTemplate As Integer = 21
    Public Const wdFormatFlatXMLTemplateMacroEnabled As Integer = 22
    Public Const wdFormatHTML As Integer = 8
    Public Const wdFormatPDF As Integer = 17
    Public Const wdFormatRTF As Integer = 6
    Public Const wdFormatTemplate As Integer = 1
    Public Const wdFormatTemplate97 As Integer = 1
    Public Const wdFormatText As Integer = 2
    Public Const wdFormatTextLineBreaks As Integer = 3
    Public Const wdFormatUnicodeText As Integer = 7
    Public Const wdFormatWebArchive As Integer = 9
    Public Const wdFormatXML As Integer = 11
    Public Const wdFormatXMLDocument As Integer = 12
    Public Const wdFormatXMLDocumentMacroEnabled As Integer = 13
    Public Const wdFormatXMLTemplate As Integer = 14
    Public Const wdFormatXMLTemplateMacroEnabled As Integer = 15
    Public Const wdFormatXPS As Integer = 18
    Public Const wdFormatOfficeDocumentTemplate As Integer = 23
    Public Const wdFormatMediaWiki As Integer = 24

#End Region

End Module
