' Drives the add-in's segment workflow in Word. It finds the next or previous segment from the
' selection, opens it as a boxed unit marked by the bookmarks otTU, otSource and otTarget, and
' exchanges source and target text with Server.FusionServer. Closing turns the unit back into
' {0>source<}NN{>target<0} form or into plain source text. Module fields SegmentRange,
' SegmentInTags, Score, markForReview, PrepareCounter and NotReady carry state between the search,
' open and close steps. Most public commands check Util.IsDocumentReady, mark the module busy, and
' wrap their Do worker in PrepareSegment(False)/PrepareSegment(True). A segment counts as open
' exactly while the otTU bookmark exists.
Imports Microsoft.Office.Interop

Partial Public Module Main

    ''' <summary>
    ''' The segment being worked on. The search functions position it and DoOpenSegment consumes it.
    ''' After an open it is reset to a copy of the otSource bookmark range.
    ''' </summary>
    Public SegmentRange As Word.Range
    ''' <summary>
    ''' Passed to Segment.Parse together with SegmentRange and read by DoOpenSegment. When False,
    ''' the range is a bare sentence and DoOpenSegment inserts the tags itself.
    ''' DoOpenSegmentOnExpandReduce forces it to False.
    ''' </summary>
    Public SegmentInTags As Boolean
    ''' <summary>
    ''' Match score of the open segment. 0 selects the no-match colours, 100 the full-match colours
    ''' and 1 to 99 the fuzzy colours. A result call leaving -1 means no result, and DoOpenSegment
    ''' then falls back to the score read from the tag. DoTranslateToFuzzy keeps looping only while
    ''' this is 100.
    ''' </summary>
    Public Score As Integer
    ''' <summary>
    ''' Busy flag behind IsBusy/IsReady. While it is set, GetTranslation sends the request to
    ''' GetResultOnBusy instead of touching the document.
    ''' </summary>
    Public NotReady As Boolean
    Private SaveTime As Integer
    Private bmSource As Word.Bookmark
    Private bmTarget As Word.Bookmark
    Private bmTU As Word.Bookmark
    Dim prSource As Word.Range
    Dim prTarget As Word.Range
    Private TempDoc As Word.Document
    Dim SaveHidden As Boolean
    Dim SaveFieldCodes As Boolean
    ''' <summary>
    ''' Nesting depth of PrepareSegment. Only the transition from 0 to 1 saves the Word settings,
    ''' and only the return to 0 restores them.
    ''' </summary>
    Private PrepareCounter As Integer
    ''' <summary>
    ''' Passed to Server.FusionServer.OpenSegment and to BoxParagraph, where a value above 1
    ''' switches the box borders from single to double lines.
    ''' </summary>
    Private FullCount As Integer
    ''' <summary>
    ''' Set by the ForReview command wrappers around a close or move. RemoveSegmentTags reads it to
    ''' give the closed tags the for-review style. DoCloseSegmentAndCollapse and DoRestoreSource
    ''' clear it in their Finally blocks, so it applies to a single close.
    ''' </summary>
    Private markForReview As Boolean
    Private markProtected As Boolean
    Private isTranslateToFuzzy As Boolean

    Public Const MissingGeneric As String = "Each segment should follow the following pattern:" & vbCrLf & _
                                vbCrLf & "{0>" & vbCrLf & "Original Segment" & vbCrLf & "<}0{>" & vbCrLf & _
                                "Translated Segment" & vbCrLf & "<0}" & vbCrLf & vbCrLf & _
                                "To fix the problem, try inserting the appropriate tag in the document."

    ''' <summary>
    ''' The three Missing*Tag texts are shown by ParseSegmentTags, each for whichever of the open,
    ''' middle or close tag could not be found.
    ''' </summary>
    Public Const MissingOpenTag As String = "Missing or damaged {0> tag in opened segment." & _
                                "  Each segment should follow the following pattern:" & vbCrLf & _
                                vbCrLf & "{0>" & vbCrLf & "Original Segment" & vbCrLf & "<}0{>" & vbCrLf & _
                                "Translated Segment" & vbCrLf & "<0}" & vbCrLf & vbCrLf & _
                                "To fix the problem, try inserting the appropriate tag in the document."

    ''' <summary>
    ''' ChrW(125) is "}" and ChrW(123) is "{", so the tag shown reads "&lt;}n{&gt;".
    ''' </summary>
    Public Const MissingMiddleTag As String = "Missing or damaged <" & ChrW(125) & "n" & ChrW(123) & ">" & _
                                " tag in opened segment.  Each segment should follow the following pattern:" & vbCrLf & _
                                vbCrLf & "{0>" & vbCrLf & "Original Segment" & vbCrLf & "<}0{>" & vbCrLf & _
                                "Translated Segment" & vbCrLf & "<0}" & vbCrLf & vbCrLf & _
                                "To fix the problem, try inserting the appropriate tag in the document."

    Public Const MissingCloseTag As String = "Missing or damaged <0" & ChrW(125) & " tag in opened segment." & _
                                "  Each segment should follow the following pattern:" & vbCrLf & _
                                vbCrLf & "{0>" & vbCrLf & "Original Segment" & vbCrLf & "<}0{>" & vbCrLf & _
                                "Translated Segment" & vbCrLf & "<0}" & vbCrLf & vbCrLf & _
                                "To fix the problem, try inserting the appropriate tag in the document."

    Public Const msgNoSegmentForReview As String = "There are no more segments marked for review!"
    Public Const msgNothingToGuard As String = "Nothing selected to guard!"
    Public Const msgNothingToUnGuard As String = "Nothing selected to unguard!"
    Public Const msgAlreadyGuarded As String = "The current selection is already guarded!"
    Public Const msgSelectionNotGuarded As String = "The current selection is not guarded, nothing to unguard!"
    Public Const msgGuardTagsDamaged As String = "Some of the tags used to guard parts of the document have been damaged." & vbCrLf & vbCrLf _
                                & "Guarded parts should follow the following pattern:" & vbCrLf _
                                & "{0> ...Guarded part of the document... <0}" & vbCrLf & vbCrLf _
                                & "To fix the problem, try removing the existing damaged tags, then re-apply the guard."

    ''' <summary>
    ''' Shown by OpenNextForReview when a segment's tags cannot be parsed or its close tag lacks the
    ''' for-review style.
    ''' </summary>
    Public Const msgReviewTagsDamaged As String = "Some of the tags used to mark a segment for review have been damaged." & vbCrLf & vbCrLf _
                                & "Guarded parts should follow the following pattern:" & vbCrLf _
                                & "{0>" & vbCrLf & "Original Segment" & vbCrLf & "<}0{>" & vbCrLf & "Translated Segment" & vbCrLf & "<0}" & vbCrLf & vbCrLf _
                                & "To fix the problem, try restoring the damaged tags, then re-open the segment."

    Public Const msgCloseOpenSegment As String = "There is a segment open. Please close the current segment first!"
    ''' <summary>
    ''' The offending bookmark name is appended after this text when ArrangeBookmarks shows it.
    ''' </summary>
    Public Const msgBkmkNameNotValid As String = "One of the bookmarks in the current segment has an invalid name!" & vbCrLf & vbCrLf & _
                                                 "The following bookmark will not be transfered to the target: "
    Public Const msgRestoreBkmkNameNotValid As String = "One of the bookmarks in the target has an invalid name!" & vbCrLf & vbCrLf & _
                                                 "The following bookmark will not be restored to the source: "
    Public Const msgOtherPreTranActive As String = "Another Pretranslation is ongoing." & vbCrLf & vbCrLf & _
                                                   "Please wait until the current Pretranslation is completed before launching a new one."
    Public Const msgPropagatingTranslation As String = "Please wait while Fusion propagates the translation through the document."

    Public Const titleFusionExclamation As String = "Fusion Warning!"
    Public Const titleFusionInformation As String = "Fusion Information"

    Private TempName As String = ""
    ''' <summary>
    ''' Passed as the origin argument to CountWords, SetCountWord and Preferences on
    ''' Server.FusionServer.
    ''' </summary>
    Public Const FROM_WORD As Integer = 0
    Public Const ptAnalyse As Integer = 1
    Public Const ptTranslate As Integer = 2
    Public Const ptCleanup As Integer = 3
    ''' <summary>
    ''' Handle of the active WinForms form of this process, or IntPtr.Zero when none is active.
    ''' Callers pass it as an Int32 owner window to Server.FusionServer calls.
    ''' </summary>
    Public Function GetActiveWindow() As IntPtr
        Return If(Form.ActiveForm Is Nothing, IntPtr.Zero, Form.ActiveForm.Handle)
    End Function

    Public Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)

    ' The GetClassName function takes a handle to a window and
    ' returns the window class name.
    Public Function GetClassName(ByVal hwnd As IntPtr, <System.Runtime.InteropServices.Out()> ByVal lpClassName As System.Text.StringBuilder, ByVal nMaxCount As Integer) As Integer
        Dim c As Control = Control.FromHandle(hwnd)
        If c Is Nothing Then Return 0
        lpClassName.Append(Left(c.GetType().Name, nMaxCount - 1))
        Return lpClassName.Length
    End Function

    ' The GetFocus function returns a handle to the control having
    ' the focus.
    Public Function GetFocus() As IntPtr
        ' Returns IntPtr.Zero when there is no active form or the form has no active control.
        Return If(Form.ActiveForm Is Nothing OrElse Form.ActiveForm.ActiveControl Is Nothing, IntPtr.Zero, Form.ActiveForm.ActiveControl.Handle)
    End Function

    ''' <summary>
    ''' Formats whole paragraphs, not just the characters of aRange. It removes any shading texture
    ''' and sets the background to aColor unless aColor is -1. It then draws 0.25 pt grey borders on
    ''' all four sides, single lines normally and double when aFullCount is above 1, with 1 point of
    ''' padding and no shadow.
    ''' </summary>
    Public Sub BoxParagraph(ByRef aRange As Word.Range, ByVal aColor As Integer, ByVal aFullCount As Integer)
        Dim LineStyle As Integer = Word.WdLineStyle.wdLineStyleSingle
        Dim LineWidth As Integer = Word.WdLineWidth.wdLineWidth025pt
        Dim shading As Word.Shading
        If aFullCount > 1 Then LineStyle = Word.WdLineStyle.wdLineStyleDouble
        With aRange.ParagraphFormat
            shading = .Shading
            shading.Texture = Word.WdTextureIndex.wdTextureNone
            If aColor <> -1 Then shading.BackgroundPatternColor = aColor
            ' Drops the local COM reference to the Shading object once the background is set.
            shading = Nothing
            With .Borders(Word.WdBorderType.wdBorderLeft)
                .Color = Word.WdColor.wdColorGray25
                .LineStyle = LineStyle
                .LineWidth = LineWidth
            End With
            With .Borders(Word.WdBorderType.wdBorderRight)
                .Color = Word.WdColor.wdColorGray25
                .LineStyle = LineStyle
                .LineWidth = LineWidth
            End With
            With .Borders(Word.WdBorderType.wdBorderTop)
                .Color = Word.WdColor.wdColorGray25
                .LineStyle = LineStyle
                .LineWidth = LineWidth
            End With
            With .Borders(Word.WdBorderType.wdBorderBottom)
                .Color = Word.WdColor.wdColorGray25
                .LineStyle = LineStyle
                .LineWidth = LineWidth
            End With
            With .Borders
                .DistanceFromTop = 1
                .DistanceFromLeft = 1
                .DistanceFromBottom = 1
                .DistanceFromRight = 1
                .Shadow = False
            End With
        End With
    End Sub

    ''' <summary>
    ''' On equal inputs Min and Max both return A. ArrangeBookmarks and RestoreBookmarks use Min to
    ''' clamp shifted bookmark positions to the end of the target or source.
    ''' </summary>
    Public Function Min(ByVal A As Integer, ByVal B As Integer) As Integer
        If A > B Then
            Return B
        Else
            Return A
        End If
    End Function

    Public Function Max(ByVal A As Integer, ByVal B As Integer) As Integer
        If A < B Then
            Return B
        Else
            Return A
        End If
    End Function

    ''' <summary>
    ''' With Forward, parsing starts from a fresh copy of the selection. Without it, SegmentRange is
    ''' parsed where the caller left it, as FindPreviousSegment does after stepping back a word. The
    ''' selection is released even if Segment.Parse throws.
    ''' </summary>
    Public Function CurrentSegment(ByVal Forward As Boolean) As Boolean

        Util.GetCurSelection()
        Try
            If Forward Then
                SegmentRange = CurSelection.Range.Duplicate
            End If
            Return Segment.Parse(SegmentRange, SegmentInTags, Forward, True)
        Finally
            Util.ReleaseSelection()
        End Try
    End Function

    ''' <summary>
    ''' Walks forward from the selection until Segment.Parse accepts a range, then lets
    ''' Util.IsRangeGuarded decide. A False result ends the search with False. True with NextFound
    ''' False accepts SegmentRange. True with NextFound True moves the search past myGuard. Falling
    ''' out of the loop returns False and, unless aSilent, reports the end of the document.
    ''' </summary>
    Public Function FindNextSegment(Optional ByVal aSilent As Boolean = False) As Boolean
        Dim Found As Boolean
        Dim NextFound As Boolean
        Dim InGuard As Boolean
        Dim myGuard As Word.Range
        Dim NextGuard As Word.Range
        Dim wasStart As Integer

        Dim strChars = ""
        myGuard = Nothing
        NextGuard = Nothing
        FindNextSegment = False
        wasStart = -1

        Util.GetCurSelection()
        SegmentRange = CurSelection.Range.Duplicate
        Try

            While True
                ' Non-breaking spaces are always skipped before a segment. Inside a footnote,
                ' character code 2 is skipped as well.
                strChars = "" & Chr(160)
                If Util.IsRangeInFootNote(SegmentRange) Then
                    strChars = strChars & ChrW(2)
                End If

                Util.MoveStartWhile(SegmentRange, strChars, Word.WdConstants.wdForward)
                ' StoryLength - 1 is the position before the story's final paragraph mark, so
                ' nothing is left to parse.
                If SegmentRange.Start = SegmentRange.StoryLength - 1 Then Exit While
                ' wasStart holds the start of the previous pass. A pass that did not advance ends
                ' the loop instead of spinning.
                If SegmentRange.Start = wasStart Then Exit While
                wasStart = SegmentRange.Start

                Found = Segment.Parse(SegmentRange, SegmentInTags, True, True)

                If Not Found Then
                    SegmentRange.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                    ' If collapsing the failed range did not move past the previous start, step
                    ' one sentence. Example: a pass starting at 120 that collapses back to 120
                    ' moves to the next sentence; if Move leaves it at 120 as well, the search
                    ' stops.
                    If SegmentRange.Start <= wasStart Then
                        SegmentRange.Move(Word.WdUnits.wdSentence, 1)
                        If SegmentRange.Start = wasStart Then
                            Exit While
                        End If
                    End If
                    Continue While
                End If

                'Check Guard
                InGuard = Util.IsRangeGuarded(SegmentRange, NextFound, NextGuard, myGuard)

                If Not InGuard Then Return False

                If Not NextFound Then Return True

                ' Example: segment 100-150 with myGuard ending at 180 is stretched to 180 and then
                ' collapsed, so the next pass starts at 180. With myGuard ending at 120, the range
                ' restarts at 120 and is parsed again from there. An equal end simply collapses.
                If myGuard.End > SegmentRange.End Then
                    SegmentRange.End = myGuard.End
                ElseIf myGuard.End < SegmentRange.End Then
                    SegmentRange.Start = myGuard.End
                    SegmentRange.Collapse(Word.WdCollapseDirection.wdCollapseStart)
                    Continue While
                End If

                SegmentRange.Collapse(Word.WdCollapseDirection.wdCollapseEnd)

                If SegmentRange.Start <= wasStart Then
                    SegmentRange.Move(Word.WdUnits.wdSentence, 1)
                    If SegmentRange.Start = wasStart Then
                        Exit While
                    End If
                End If

            End While

            If Not aSilent Then
                CurApp.StatusBar = "Reached the end of the document."
            End If
        Finally
            Util.ReleaseSelection()
        End Try
    End Function

    ''' <summary>
    ''' Steps backward one word at a time from the selection start, calling CurrentSegment(False) at
    ''' each position until a segment parses. Reaching the start of the story returns False with a
    ''' status message. The result is then checked with Util.IsRangeGuarded. When NextFound is set,
    ''' the range's start is pulled back to NextGuard and the search repeats from there.
    ''' </summary>
    Public Function FindPreviousSegment()
        Dim NextFound As Boolean
        Dim wasStart As Integer
        Dim myGuard As Word.Range = Nothing
        Dim NextGuard As Word.Range = Nothing
        Dim InGuard As Boolean
        FindPreviousSegment = False

        Util.GetCurSelection()
        SegmentRange = SelectionRange.Duplicate
        Try

            While True

                While True
                    SegmentRange.Collapse(Word.WdCollapseDirection.wdCollapseStart)
                    wasStart = SegmentRange.Start
                    ' Move returns the number of words actually moved, which is 0 at the start of
                    ' the story.
                    Dim retVal As Integer = SegmentRange.Move(Word.WdUnits.wdWord, -1)
                    If retVal = 0 Or wasStart = SegmentRange.Start Then
                        'Hum. Cant figure out where I am, or i'm 1st segment. Get out.
                        CurApp.StatusBar = "Reached the beginning of the document."
                        Return False
                    End If
                    wasStart = SegmentRange.Start

                    Dim Result = CurrentSegment(False)

                    If Not Result Then
                        ' Segment.Parse may have moved SegmentRange. Resetting it to the point one
                        ' word back makes the next inner pass step back from there.
                        SegmentRange.SetRange(wasStart, wasStart)
                    End If
                    If Result Then Exit While

                End While

                InGuard = Util.IsRangeGuarded(SegmentRange, NextFound, NextGuard, myGuard)

                If Not InGuard Then Return False
                If Not NextFound Then Exit While

                ' Only ever moves the start earlier, so the next outer pass collapses to the
                ' guard's start and keeps searching before it.
                If NextGuard.Start < SegmentRange.Start Then SegmentRange.Start = NextGuard.Start
                NextGuard.Select()

            End While

            Return True

        Finally
            Util.ReleaseSelection()
        End Try
    End Function

    ''' <summary>
    ''' Turns a tagged unit {0&gt;source&lt;}NN{&gt;target&lt;0} in BoxRange into the open-segment
    ''' layout. It reads the score from the middle tag and gives each tag its own paragraph. It then
    ''' bookmarks the whole unit, the source and the target, colours the text and boxes for the
    ''' score, and reports the opened source to Server.FusionServer. FirstPara suppresses the
    ''' paragraph break before the open tag.
    ''' </summary>
    Public Sub OpenBox(ByVal BoxRange As Word.Range, ByVal FirstPara As Boolean)
        Dim openRange As Word.Range = Nothing
        Dim middle As Word.Range = Nothing
        Dim closeRange As Word.Range = Nothing
        Dim sourceRange As Word.Range = Nothing
        Dim sourceColor As Integer
        Dim targetColor As Integer
        Dim TranslatorCompany As String = ""
        Dim tuRange As Word.Range
        Dim translationRange As Word.Range = Nothing
        tuRange = BoxRange.Duplicate

        CurApp.ScreenUpdating = False
        Util.GetCurDocument()
        'do the formatting of the box
        Try
            ' Wildcard patterns with backslash-escaped brackets. The middle pattern "<}" * "{>"
            ' matches the middle tag together with whatever score it holds.
            openRange = FindRange("\{0\>", "", tuRange)
            middle = FindRange("\<\}*\{\>", "", tuRange)
            closeRange = FindRange("\<0\}", "", tuRange)

            ' Example: a middle tag "<}85{>" shrunk by two characters on each side leaves "85",
            ' and Val gives 85. An empty score gives 0.
            middle.Start = middle.Start + 2
            middle.End = middle.End - 2
            Score = Val(middle.Text)
            ' Searched again because the range above was shrunk to the score digits.
            middle = FindRange("\<\}*\{\>", "", tuRange)

            ' Word widens each range to take in the paragraph mark it inserts. The First and Last
            ' characters reset below are therefore these new marks, which lose any manual
            ' character formatting.
            If Not FirstPara Then openRange.InsertParagraphBefore()
            openRange.InsertParagraphAfter()
            middle.InsertParagraphBefore()
            middle.InsertParagraphAfter()
            closeRange.InsertParagraphBefore()
            closeRange.InsertParagraphAfter()

            If Not FirstPara Then openRange.Characters.First.Font.Reset()
            openRange.Characters.Last.Font.Reset()
            middle.Characters.First.Font.Reset()
            middle.Characters.Last.Font.Reset()
            closeRange.Characters.First.Font.Reset()
            closeRange.Characters.Last.Font.Reset()

            ' The unit now runs from the paragraph before the open tag to the mark after the close
            ' tag.
            tuRange.Start = openRange.Start
            tuRange.End = closeRange.End

            ' The tags are found again inside the widened unit, because the insertions shifted
            ' every position and the old ranges now include the marks.
            openRange = FindRange("\{0\>", "", tuRange)
            middle = FindRange("\<\}*\{\>", "", tuRange)
            closeRange = FindRange("\<0\}", "", tuRange)
            sourceRange = openRange.Duplicate
            ' The +1 skips the mark after the open tag. Ending at middle.Start keeps the source's
            ' own paragraph mark inside otSource, so code that needs only the text trims one
            ' character. The target range is laid out the same way before the close tag.
            sourceRange.Start = sourceRange.End + 1
            sourceRange.End = middle.Start
            translationRange = middle.Duplicate
            translationRange.Start = translationRange.End + 1
            translationRange.End = closeRange.Start
            ' The existence of otTU is what SegmentAlreadyOpen tests, so from here on the segment
            ' counts as open.
            bmTU = CurDocument.Bookmarks.Add("otTU", tuRange)
            bmSource = CurDocument.Bookmarks.Add("otSource", sourceRange)
            bmTarget = CurDocument.Bookmarks.Add("otTarget", translationRange)
            ' Closed segments keep their source hidden (see RemoveSegmentTags), so opening shows
            ' it again.
            sourceRange.Font.Hidden = 0
            ' Colour options returning -1 leave the current colour unchanged. The first pair
            ' colours the text, and the second pair, read below, shades the box.
            sourceColor = Server.FusionServer.GetColorOption("ttSourceSegment")
            If Score = 0 Then targetColor = Server.FusionServer.GetColorOption("ttTargetSegmentNoMatch")
            If Score = 100 Then targetColor = Server.FusionServer.GetColorOption("ttTargetSegment100Match")
            If Score > 0 And Score < 100 Then targetColor = Server.FusionServer.GetColorOption("ttTargetSegmentFuzzyMatch")

            If sourceColor <> -1 Then bmSource.Range.Font.Color = sourceColor
            If targetColor <> -1 Then bmTarget.Range.Font.Color = targetColor

            sourceColor = Server.FusionServer.GetColorOption("boxSourceSegment")
            If Score = 0 Then targetColor = Server.FusionServer.GetColorOption("boxTargetSegmentNoMatch")
            If Score = 100 Then targetColor = Server.FusionServer.GetColorOption("boxTargetSegment100Match")
            If Score > 0 And Score < 100 Then targetColor = Server.FusionServer.GetColorOption("boxTargetSegmentFuzzyMatch")
            ' Server.FusionServer receives the source text as converted by Segment.RangeToFusion,
            ' together with Score, FullCount and the owner window handle.
            Server.FusionServer.OpenSegment(Segment.RangeToFusion(bmSource.Range), TranslatorCompany, Score, FullCount, False, GetActiveWindow.ToInt32)
            BoxParagraph(sourceRange, sourceColor, FullCount)
            BoxParagraph(translationRange, targetColor, FullCount)
            ' With the ProtectTags option, the undo history is cleared so Undo cannot step back
            ' through the tag and paragraph insertions.
            If Server.FusionServer.GetBoolOption("ProtectTags") Then CurDocument.UndoClear()
        Finally
            ' Screen updating is switched back on here even when OpenBox runs inside a
            ' PrepareSegment bracket.
            CurApp.ScreenUpdating = True
            Util.ReleaseObject(tuRange)
            Util.ReleaseObject(sourceRange)
            Util.ReleaseObject(translationRange)
            Util.ReleaseObject(openRange)
            Util.ReleaseObject(middle)
            Util.ReleaseObject(closeRange)
            Util.ReleaseObject(bmSource)
            Util.ReleaseObject(bmTarget)
            Util.ReleaseObject(bmTU)
            Util.ReleaseDocument()
        End Try
    End Sub

    ''' <summary>
    ''' Scans TU one character at a time and returns the tag ranges including the paragraph marks
    ''' around them, which RemoveSegmentTags later deletes. A mark followed by "{0&gt;" and a mark
    ''' gives openRange as five characters, and a later match replaces an earlier one. A mark
    ''' followed by "&lt;}" is remembered in r, and the next "{" followed by "{&gt;" and a mark
    ''' closes MiddleRange, e.g. mark "&lt;}85{&gt;" mark. A mark followed by "&lt;0}" and a mark
    ''' gives CloseRange. Tags not found stay Nothing.
    ''' </summary>
    Public Sub ParseOpenMiddleClose(ByVal TU As Word.Range, ByRef openRange As Word.Range, ByRef MiddleRange As Word.Range, ByRef CloseRange As Word.Range, ByVal DeleteFirst As Boolean)
        Dim TULength As Integer
        Dim i As Integer
        Dim c As String = ""
        Dim iPos As Integer
        Dim r As Word.Range = Nothing

        TULength = TU.Characters.Count
        i = 1

        openRange = Nothing
        MiddleRange = Nothing
        CloseRange = Nothing

        ' TU.Characters(i) is queried on every pass, so the scan costs one COM call per character
        ' and grows with the length of the unit.
        For i = 1 To TULength
            With TU.Characters(i)
                c = .Text
                iPos = .Start
            End With

            If c = "<" And openRange Is Nothing Then
                'J'ai trouvé un début de TU
                If GetRangeText(TU, TU.Start, 4) = "{0>" & vbCr Then
                    'J'ai trouve le debut de TU
                    openRange = TU.Characters(1).Duplicate
                    openRange.End = openRange.End + 3
                    DeleteFirst = False
                End If
            ElseIf c = "{" And r IsNot Nothing Then

                If GetRangeText(TU, iPos, 3) = "{>" & vbCr Then
                    MiddleRange = r.Duplicate
                    ' Start + 3 takes in "{", ">" and the following mark.
                    MiddleRange.End = TU.Characters(i).Start + 3
                End If
            ElseIf Asc(c) = 13 Then
                If GetRangeText(TU, iPos, 5) = vbCr & "{0>" & vbCr Then
                    'Deuxieme de la serie
                    openRange = TU.Characters(i).Duplicate
                    openRange.End = openRange.End + 4
                    DeleteFirst = True
                ElseIf GetRangeText(TU, iPos, 3) = vbCr & "<" & ChrW(125) Then
                    r = TU.Characters(i).Duplicate
                ElseIf GetRangeText(TU, iPos, 5) = vbCr & "<0" & ChrW(125) & vbCr Then
                    CloseRange = TU.Characters(i).Duplicate
                    ' End + 4 gives five characters: the leading mark, "<0}" and the trailing
                    ' mark.
                    CloseRange.End = CloseRange.End + 4
                End If

            End If

        Next

        Util.ReleaseObject(r)

    End Sub

    ''' <summary>
    ''' Closes the open segment without moving on. The caret ends after it, and SaveTranslation
    ''' decides whether the pair reaches Server.FusionServer. Errors go to Util.HandleError, and the
    ''' PrepareSegment bracket is undone first.
    ''' </summary>
    Public Sub DoCloseSegment(ByVal SaveTranslation As Boolean)
        Util.GetCurSelection()
        Try
            PrepareSegment(False)
            Try
                If SegmentAlreadyOpen() Then
                    DoCloseSegmentAndCollapse(False, SaveTranslation)
                Else
                    CurApp.StatusBar = "No segment currently opened!"
                End If
            Finally
                PrepareSegment(True)
            End Try

        Catch
            Util.HandleError("")
        Finally
            Util.ReleaseSelection()
        End Try
    End Sub

    Public Function SegmentAlreadyOpen() As Boolean
        Util.GetCurDocument()
        Try
            ' The otTU bookmark is the only marker of an open segment, so any code deleting it
            ' also ends the open state.
            Return CurDocument.Bookmarks.Exists("otTU")
        Finally
            Util.ReleaseDocument()
        End Try
    End Function


    ''' <summary>
    ''' The open segment is closed with the caret at its start, so the backward search begins before
    ''' it rather than inside it.
    ''' </summary>
    Public Sub DoPreviousSegment(ByVal SaveTranslation As Boolean, ByVal GetTranslation As Boolean)
        Try
            PrepareSegment(False)
            Try
                Dim Found As Boolean
                If SegmentAlreadyOpen() Then DoCloseSegmentAndCollapse(True, SaveTranslation)
                Found = FindPreviousSegment()
                If Found Then DoOpenSegment(GetTranslation)
            Finally
                PrepareSegment(True)
            End Try
        Catch
            Util.HandleError("")
        End Try
    End Sub

    Public Function DoNextSegment(ByVal SaveTranslation As Boolean, ByVal GetTranslation As Boolean) As Boolean
        DoNextSegment = False
        Try
            PrepareSegment(False)
            Try
                Dim Found As Boolean
                ' Closing collapses to the end here, so FindNextSegment starts after the segment
                ' just closed.
                If SegmentAlreadyOpen() Then DoCloseSegmentAndCollapse(False, SaveTranslation)
                Found = FindNextSegment()
                If Found Then
                    DoOpenSegment(GetTranslation)
                    DoNextSegment = True
                End If
            Finally
                PrepareSegment(True)
            End Try

        Catch
            Util.HandleError("")
        End Try

    End Function

    Public Sub DoExpandSegment()
        Try
            PrepareSegment(False)
            Try
                ' Segment.Expand and Segment.Reduce resize the segment. A False result leaves the
                ' document alone and just beeps.
                If Segment.Expand() Then
                    DoOpenSegmentOnExpandReduce()
                Else
                    Beep()
                End If
            Finally
                PrepareSegment(True)
            End Try

        Catch
            Util.HandleError("")
        End Try
    End Sub

    Public Sub DoReduceSegment()
        Try
            PrepareSegment(False)
            Try
                If Segment.Reduce() Then
                    DoOpenSegmentOnExpandReduce()
                Else
                    Beep()
                End If
            Finally
                PrepareSegment(True)
            End Try

        Catch
            Util.HandleError("")
        End Try
    End Sub

    Public Sub MoveObject1()
        ' Each MoveObject1 to MoveObject9 passes its fixed number to MoveObject.
        MoveObject(1)
    End Sub
    Public Sub MoveObject2()
        MoveObject(2)
    End Sub
    Public Sub MoveObject3()
        MoveObject(3)
    End Sub
    Public Sub MoveObject4()
        MoveObject(4)
    End Sub
    Public Sub MoveObject5()
        MoveObject(5)
    End Sub
    Public Sub MoveObject6()
        MoveObject(6)
    End Sub
    Public Sub MoveObject7()
        MoveObject(7)
    End Sub
    Public Sub MoveObject8()
        MoveObject(8)
    End Sub
    Public Sub MoveObject9()
        MoveObject(9)
    End Sub
    ''' <summary>
    ''' Needs an open segment. When Segment.DoMoveObject cannot place the numbered object, only the
    ''' status bar reports it.
    ''' </summary>
    Public Sub MoveObject(ByVal ObjectNo As Integer)
        Try
            If SegmentAlreadyOpen() Then
                If Not Segment.DoMoveObject(ObjectNo) Then
                    CurApp.StatusBar = "Cannot find object " & Str(ObjectNo) & " in the source segment!"
                End If
            Else
                CurApp.StatusBar = "No segment currently opened!"
            End If
        Catch
            Util.HandleError("")
        End Try
    End Sub

    ''' <summary>
    ''' Asks Server.FusionServer for its next result. A score left at -1 means there is none and the
    ''' target is untouched. Execution reaches ErrorHandler on both the normal and the error path,
    ''' so Util.HandleError runs in either case. The early Exit Sub skips it.
    ''' </summary>
    Public Sub DoGetNextResult()
        Dim resultScore As Integer = -1
        Dim strResult As String = ""

        On Error GoTo ErrorHandler

        If Not SegmentAlreadyOpen() Then
            CurApp.StatusBar = "No segment currently opened!"
            Exit Sub
        End If

        Server.FusionServer = Server.GetFusionServer

        Server.FusionServer.GetNextResult(strResult, resultScore)

        If resultScore <> -1 Then DoSetTarget(strResult, resultScore)
ErrorHandler:
        Util.HandleError("")
    End Sub

    ''' <summary>
    ''' Mirror of DoGetNextResult, stepping to the previous result.
    ''' </summary>
    Public Sub DoGetPreviousResult()
        Dim resultScore As Integer = -1
        Dim strResult As String = ""

        On Error GoTo ErrorHandler

        If Not SegmentAlreadyOpen() Then
            CurApp.StatusBar = "No segment currently opened!"
            Exit Sub
        End If

        Server.FusionServer = Server.GetFusionServer

        Server.FusionServer.GetPreviousResult(strResult, resultScore)

        If resultScore <> -1 Then DoSetTarget(strResult, resultScore)
ErrorHandler:
        Util.HandleError("")
    End Sub

    ''' <summary>
    ''' Only forwards the result number to Server.FusionServer. Nothing in this method writes to the
    ''' target.
    ''' </summary>
    Public Sub DoSelectResult(ByVal aResultNo As Integer)
        Try
            If Not SegmentAlreadyOpen() Then
                CurApp.StatusBar = "No segment currently opened!"
                Exit Sub
            End If
            Server.FusionServer = Server.GetFusionServer

            Server.FusionServer.SelectResult(aResultNo)

        Catch
            Util.HandleError("")
        End Try
    End Sub

    Public Sub DoGetResult()
        Dim Result As String = ""
        Try
            If Not SegmentAlreadyOpen() Then
                CurApp.StatusBar = "No segment currently opened!"
                Exit Sub
            End If

            ' The module-level Score is passed straight to GetResult. When it comes back -1, the
            ' target keeps its text, and DoOpenSegment restores the tag's score afterwards.
            Server.FusionServer.GetResult(Result, Score)
            If Score <> -1 Then
                DoSetTarget(Result, Score)
            End If

        Catch
            Util.HandleError("")
        End Try
    End Sub

    ''' <summary>
    ''' IsReady, IsBusy, SetBusy and SetReady all work on the single NotReady flag. Commands set it
    ''' around their work and clear it in Finally blocks.
    ''' </summary>
    Public Function IsReady() As Boolean
        Return Not NotReady
    End Function

    Public Function IsBusy() As Boolean
        Return NotReady
    End Function

    Public Sub SetBusy()
        NotReady = True
    End Sub

    Public Sub SetReady()
        NotReady = False
    End Sub

    ''' <summary>
    ''' Puts the open segment back to its plain source, with the busy flag and the PrepareSegment
    ''' bracket around DoRestoreSource.
    ''' </summary>
    Public Sub RestoreSegment()
        If Util.IsDocumentReady() Then
            SetBusy()
            Try
                PrepareSegment(False)
                Try
                    DoRestoreSource()
                Finally
                    PrepareSegment(True)
                End Try
            Catch
                Util.HandleError("")
            Finally
                SetReady()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Copies the source into the target. This one runs DoCopySource without a PrepareSegment
    ''' bracket.
    ''' </summary>
    Public Sub CopySource()
        If Util.IsDocumentReady() Then
            SetBusy()
            Try
                DoCopySource()
            Finally
                SetReady()
            End Try
        End If
    End Sub

    Public Sub CloseSegment()
        'Close Segment and invoke getResult
        If Util.IsDocumentReady() Then
            SetBusy()
            Try
                DoCloseSegment(True)
            Finally
                SetReady()
            End Try
        End If
    End Sub

    Public Sub CloseSegmentNoSave()
        'Close Segment without invoking GetResult
        If Util.IsDocumentReady() Then
            SetBusy()
            Try
                DoCloseSegment(False)
            Finally
                SetReady()
            End Try
        End If
    End Sub

    Public Sub CloseSegmentForReview()
        'Close Segment and invoke getResult
        markForReview = True
        ' markForReview is set only for the duration of this close. DoCloseSegmentAndCollapse also
        ' clears it in its Finally block.
        CloseSegment()
        markForReview = False
    End Sub

    Public Sub CloseSegmentNoSaveForReview()
        'Close Segment without invoking GetResult
        markForReview = True
        CloseSegmentNoSave()
        markForReview = False
    End Sub

    ''' <summary>
    ''' With a segment already open, this only moves the caret into its target. Otherwise it
    ''' searches forward from the selection and opens the first segment found, fetching a
    ''' translation when its target is empty.
    ''' </summary>
    Public Sub OpenSegment()
        If Not Util.IsDocumentReady() Then Exit Sub
        SetBusy()
        Try
            If SegmentAlreadyOpen() Then
                CurApp.StatusBar = "Segment already opened : close it before opening a new one!"
                JumpToTarget()
                SetReady()
                Exit Sub
            End If
            PrepareSegment(False)
            Try
                Dim Found As Boolean
                Found = FindNextSegment()
                If Found Then DoOpenSegment(True)
            Finally
                PrepareSegment(True)
            End Try
        Catch
            Util.HandleError("")
        Finally
            SetReady()
        End Try
    End Sub

    ''' <summary>
    ''' Same as OpenSegment, but opens with GetTranslation False, so the target is left as found.
    ''' </summary>
    Public Sub OpenSegmentNoGet()
        If Not Util.IsDocumentReady() Then Exit Sub
        SetBusy()
        Try
            If SegmentAlreadyOpen() Then
                CurApp.StatusBar = "Segment already opened : close it before opening a new one!"
                JumpToTarget()
                SetReady()
                Exit Sub
            End If
            PrepareSegment(False)
            Try
                Dim Found As Boolean
                Found = FindNextSegment()
                If Found Then DoOpenSegment(False)
            Finally
                PrepareSegment(True)
            End Try
        Catch
            Util.HandleError("")
        Finally
            SetReady()
        End Try
    End Sub

    ''' <summary>
    ''' Opens segment after segment, saving each and fetching translations, as long as each opened
    ''' segment ends with a score of exactly 100. Score is reset to 0 before every step, so reaching
    ''' the end of the document also stops the loop. Example: segments scoring 100, 100 and 72 are
    ''' opened in turn, and the loop stops with the 72 segment left open. Pagination and spelling
    ''' settings are restored on both the normal and the error path.
    ''' </summary>
    Public Sub DoTranslateToFuzzy()
        On Error GoTo ErrorHandler

        Util.SavePagination()
        Util.SaveSpellingGrammar()

        isTranslateToFuzzy = True

        While 1
            Score = 0
            DoNextSegment(True, True)
            ' Lets Word process pending messages between segments.
            System.Windows.Forms.Application.DoEvents()
            If Score <> 100 Then Exit While
            CurApp.ScreenRefresh()
        End While

ErrorHandler:
        Util.HandleError("")

        Util.RestorePagination()
        Util.RestoreSpellingGrammar()

        isTranslateToFuzzy = False

    End Sub

    Public Sub DoSearchFusionTranslate()
        Dim myWord As String = ""

        If Not Util.IsDocumentReady() Then Exit Sub
        Util.GetCurSelection()

        SetBusy()
        Try


            ' A collapsed selection is widened to the word around the caret, which also changes
            ' the selection the user sees.
            If CurSelection.Start = CurSelection.End Then CurSelection.Expand(Word.WdUnits.wdWord)
            myWord = Trim(CurSelection.Text)
            ' Only a non-blank selection is sent to SearchInCompanion, after conversion by
            ' Segment.RangeToFusion.
            If myWord <> "" Then
                Server.FusionServer = Server.GetFusionServerNoCreate

                Server.FusionServer.SearchInCompanion(Segment.RangeToFusion(CurSelection.Range))
            End If

        Catch
            Util.HandleError("")
        Finally
            SetReady()
            Util.ReleaseSelection()
        End Try
    End Sub

    Public Sub SearchFusionTranslate()
        If Not Util.IsDocumentReady() Then Exit Sub
        DoSearchFusionTranslate()
        ' Companion is called even when the search sent nothing.
        Companion()
    End Sub

    Public Sub ExpandSegment()
        If Util.IsDocumentReady() Then
            SetBusy()
            Try
                DoExpandSegment()
            Finally
                SetReady()
            End Try
        End If
    End Sub

    Public Sub ReduceSegment()
        If Util.IsDocumentReady() Then
            SetBusy()
            Try
                DoReduceSegment()
            Finally
                SetReady()
            End Try
        End If
    End Sub

    Public Sub NextSegment()
        If Util.IsDocumentReady() Then
            SetBusy()
            Try
                DoNextSegment(True, True)
            Finally
                SetReady()
            End Try
        End If
    End Sub

    Public Sub PreviousSegment()
        If Util.IsDocumentReady() Then
            SetBusy()
            Try
                DoPreviousSegment(True, True)
            Finally
                SetReady()
            End Try
        End If
    End Sub

    Public Sub NextSegmentNoGet()
        If Util.IsDocumentReady() Then
            SetBusy()
            Try
                DoNextSegment(True, False)
            Finally
                SetReady()
            End Try
        End If
    End Sub

    Public Sub NextSegmentNoSave()
        If Util.IsDocumentReady() Then
            SetBusy()
            Try
                DoNextSegment(False, True)
            Finally
                SetReady()
            End Try
        End If
    End Sub

    Public Sub PreviousSegmentNoSave()
        If Util.IsDocumentReady() Then
            SetBusy()
            Try
                DoPreviousSegment(False, True)
            Finally
                SetReady()
            End Try
        End If
    End Sub

    Public Sub NextSegmentNoSaveNoGet()
        If Util.IsDocumentReady() Then
            SetBusy()
            Try
                DoNextSegment(False, False)
            Finally
                SetReady()
            End Try
        End If
    End Sub

    Public Sub PreviousSegmentNoSaveNoGet()
        If Util.IsDocumentReady() Then
            SetBusy()
            Try
                DoPreviousSegment(False, False)
            Finally
                SetReady()
            End Try
        End If
    End Sub

    Public Sub PreviousSegmentNoGet()
        If Util.IsDocumentReady() Then
            SetBusy()
            Try
                DoPreviousSegment(True, False)
            Finally
                SetReady()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sets markForReview so the segment closed on the way to the next one gets the for-review
    ''' style. Unlike this wrapper, the NoGet and NoSave variants below do not clear the flag
    ''' themselves and rely on the close clearing it.
    ''' </summary>
    Public Sub NextSegmentForReview()
        'Close Segment and invoke getResult
        markForReview = True
        NextSegment()
        markForReview = False
    End Sub

    Public Sub NextSegmentNoGetForReview()
        markForReview = True
        NextSegmentNoGet()
    End Sub

    Public Sub NextSegmentNoSaveForReview()
        'Close Segment and invoke getResult
        markForReview = True
        NextSegmentNoSave()
    End Sub

    Public Sub NextSegmentNosaveNoGetForReview()
        markForReview = True
        NextSegmentNoSaveNoGet()
    End Sub

    Public Sub PreviousSegmentForReview()
        'Close Segment and invoke getResult
        markForReview = True
        PreviousSegment()
        markForReview = False
    End Sub

    Public Sub PreviousSegmentNoGetForReview()
        markForReview = True
        PreviousSegmentNoGet()
    End Sub

    Public Sub PreviousSegmentNoSaveForReview()
        'Close Segment and invoke getResult
        markForReview = True
        PreviousSegmentNoSave()
    End Sub

    Public Sub PreviousSegmentNosaveNoGetForReview()
        markForReview = True
        PreviousSegmentNoSaveNoGet()
    End Sub

    Public Sub GetTranslation()
        If IsBusy() Then
            ' While another command runs, the request goes to GetResultOnBusy instead of writing
            ' into the document.
            Server.FusionServer.GetResultOnBusy()
        Else
            Try
                DoGetResult()
            Finally
            End Try
        End If
    End Sub

    Public Sub GetNextResult()
        SetBusy()
        Try
            DoGetNextResult()
        Finally
            SetReady()
        End Try
    End Sub

    Public Sub GetPreviousResult()
        SetBusy()
        Try
            DoGetPreviousResult()
        Finally
            SetReady()
        End Try
    End Sub

    Public Sub CompanionResult1()
        ' CompanionResult1 to CompanionResult10 each pass their fixed number to DoSelectResult
        ' inside the busy flag.
        SetBusy()
        Try
            DoSelectResult(1)
        Finally
            SetReady()
        End Try
    End Sub
    Public Sub CompanionResult2()
        SetBusy()
        Try
            DoSelectResult(2)
        Finally
            SetReady()
        End Try
    End Sub
    Public Sub CompanionResult3()
        SetBusy()
        Try
            DoSelectResult(3)
        Finally
            SetReady()
        End Try
    End Sub
    Public Sub CompanionResult4()
        SetBusy()
        Try
            DoSelectResult(4)
        Finally
            SetReady()
        End Try
    End Sub
    Public Sub CompanionResult5()
        SetBusy()
        Try
            DoSelectResult(5)
        Finally
            SetReady()
        End Try
    End Sub
    Public Sub CompanionResult6()
        SetBusy()
        Try
            DoSelectResult(6)
        Finally
            SetReady()
        End Try
    End Sub
    Public Sub CompanionResult7()
        SetBusy()
        Try
            DoSelectResult(7)
        Finally
            SetReady()
        End Try
    End Sub
    Public Sub CompanionResult8()
        SetBusy()
        Try
            DoSelectResult(8)
        Finally
            SetReady()
        End Try
    End Sub
    Public Sub CompanionResult9()
        SetBusy()
        Try
            DoSelectResult(9)
        Finally
            SetReady()
        End Try
    End Sub
    Public Sub CompanionResult10()
        SetBusy()
        Try
            DoSelectResult(10)
        Finally
            SetReady()
        End Try
    End Sub

    Public Sub TranslateToFuzzy()
        If Util.IsDocumentReady() Then
            SetBusy()
            Try
                DoTranslateToFuzzy()
            Finally
                SetReady()
            End Try
        End If
    End Sub

    Public Sub AddAsNewTranslation()
        If Util.IsDocumentReady() Then
            SetBusy()
            Try
                DoAddAsNewTranslation()
            Finally
                SetReady()
            End Try
        End If
    End Sub


    Public Sub Reset()
        ' Only turns screen updating back on. PrepareCounter and the saved settings are left as
        ' they are.
        CurApp.ScreenUpdating = True
    End Sub

    Public Sub Activate()
        On Error GoTo ErrorHandler
        ' Server.FusionServer is refreshed from Server.GetFusionServer and activated.
        ' Util.HandleError runs after the label on either path.
        Server.FusionServer = Server.GetFusionServer
        Server.FusionServer.Activate()

ErrorHandler:
        Util.HandleError("")
    End Sub


    ''' <summary>
    ''' Sends Server.FusionServer a word count for each kind of story: main text, text boxes,
    ''' comments, footnotes, endnotes, footers and headers, each with its label, and then their sum
    ''' as "Total". Each kind is counted in its own Try whose empty Catch skips that kind. Word
    ''' raises an error when the document has no story of the requested type, so that kind is simply
    ''' not reported.
    ''' </summary>
    Public Sub CountWords()
        Dim PageCount As Integer
        Dim OddStart As Boolean

        If Not Server.IsFusionRunning(False) Then Exit Sub
        Util.GetCurDocument()

        Try
            Dim currentStoryRange As Word.Range
            Dim word_docstats As Integer
            Dim total_docstats As Integer
            Dim oSect As Word.Section
            ' Declared without a type, so offsetStart is late-bound.
            Dim offsetStart

            total_docstats = 0
            Server.FusionServer.CountWords(CurDocument.Name, FROM_WORD)
            'MAIN
            Try
                word_docstats = 0
                currentStoryRange = CurDocument.StoryRanges(Word.WdStoryType.wdMainTextStory)
                ' NextStoryRange follows the chain of linked stories of the same type and returns
                ' Nothing after the last one.
                Do Until currentStoryRange Is Nothing
                    word_docstats = word_docstats + currentStoryRange.ComputeStatistics(Word.WdStatistic.wdStatisticWords)
                    currentStoryRange = currentStoryRange.NextStoryRange
                Loop
                total_docstats = total_docstats + word_docstats
                Server.FusionServer.SetCountWord("Main Text", word_docstats, FROM_WORD)
            Catch
            End Try
            'TEXTBOX
            Try
                word_docstats = 0
                currentStoryRange = CurDocument.StoryRanges(Word.WdStoryType.wdTextFrameStory)
                Do Until currentStoryRange Is Nothing
                    word_docstats = word_docstats + currentStoryRange.ComputeStatistics(Word.WdStatistic.wdStatisticWords)
                    currentStoryRange = currentStoryRange.NextStoryRange
                Loop
                total_docstats = total_docstats + word_docstats
                Server.FusionServer.SetCountWord("Textboxes", word_docstats, FROM_WORD)
            Catch
            End Try
            'COMMENTS
            Try
                word_docstats = 0
                currentStoryRange = CurDocument.StoryRanges(Word.WdStoryType.wdCommentsStory)
                Do Until currentStoryRange Is Nothing
                    word_docstats = word_docstats + currentStoryRange.ComputeStatistics(Word.WdStatistic.wdStatisticWords)
                    currentStoryRange = currentStoryRange.NextStoryRange
                Loop
                total_docstats = total_docstats + word_docstats
                Server.FusionServer.SetCountWord("Comments", word_docstats, FROM_WORD)
            Catch
            End Try
            'FOOTNOTE
            Try
                word_docstats = 0
                currentStoryRange = CurDocument.StoryRanges(Word.WdStoryType.wdFootnotesStory)
                Do Until currentStoryRange Is Nothing
                    word_docstats = word_docstats + currentStoryRange.ComputeStatistics(Word.WdStatistic.wdStatisticWords)
                    currentStoryRange = currentStoryRange.NextStoryRange
                Loop
                total_docstats = total_docstats + word_docstats
                Server.FusionServer.SetCountWord("Footnotes", word_docstats, FROM_WORD)
            Catch
            End Try
            'ENDNOTES
            Try
                word_docstats = 0
                currentStoryRange = CurDocument.StoryRanges(Word.WdStoryType.wdEndnotesStory)
                Do Until currentStoryRange Is Nothing
                    word_docstats = word_docstats + currentStoryRange.ComputeStatistics(Word.WdStatistic.wdStatisticWords)
                    currentStoryRange = currentStoryRange.NextStoryRange
                Loop
                total_docstats = total_docstats + word_docstats
                Server.FusionServer.SetCountWord("Endnotes", word_docstats, FROM_WORD)
            Catch
            End Try
            'FOOTERS
            Try
                word_docstats = 0
                ' Footers are counted per section, and a footer linked to the previous section is
                ' counted only in the first section, so shared text is not counted twice. Each
                ' footer type is also counted only when the section's page count and start parity
                ' leave a page that shows it.
                For Each oSect In CurDocument.Sections
                    With oSect
                        offsetStart = oSect.Range
                        offsetStart.Collapse(Word.WdCollapseDirection.wdCollapseStart)
                        ' Page span of the section from the page numbers of its end and of its
                        ' collapsed start. Example: a section on pages 3 to 5 gives PageCount 3
                        ' and OddStart True.
                        PageCount = oSect.Range.Information(Word.WdInformation.wdActiveEndPageNumber) - offsetStart.Information(Word.WdInformation.wdActiveEndPageNumber) + 1
                        OddStart = ((offsetStart.Information(Word.WdInformation.wdActiveEndPageNumber) Mod 2) = 1)
                        '1) free footer on the opening page (or any other page depending on "DifferentFirstPageHeaderFooter" property)
                        If ((.PageSetup.DifferentFirstPageHeaderFooter = True) And ((.Footers(Word.WdHeaderFooterIndex.wdHeaderFooterFirstPage).LinkToPrevious = False) Or (.Index = 1)) And (PageCount > 0)) Then
                            word_docstats = word_docstats + .Footers(Word.WdHeaderFooterIndex.wdHeaderFooterFirstPage).Range.ComputeStatistics(Word.WdStatistic.wdStatisticWords)
                        End If
                        '2) all footer on the even pages (or any other page depending on "OddAndEvenPagesHeaderFooter" property)
                        If ((.PageSetup.OddAndEvenPagesHeaderFooter = True) And ((.Footers(Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages).LinkToPrevious = False) Or (.Index = 1)) And ((OddStart And PageCount > 1) Or (Not OddStart And ((.PageSetup.DifferentFirstPageHeaderFooter = False) Or (PageCount > 2))))) Then
                            word_docstats = word_docstats + .Footers(Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages).Range.ComputeStatistics(Word.WdStatistic.wdStatisticWords)
                        End If
                        '3) some footer on the odd pages (or any other page depending on "DifferentFirstPageHeaderFooter" and  "OddAndEvenPagesHeaderFooter" properties)
                        If ((.Footers(Word.WdHeaderFooterIndex.wdHeaderFooterPrimary).LinkToPrevious = False) Or (.Index = 1)) And (((OddStart) And ((.PageSetup.DifferentFirstPageHeaderFooter = False) And PageCount > 0)) Or ((.PageSetup.OddAndEvenPagesHeaderFooter = False) And PageCount > 1) Or (PageCount > 2) Or ((Not OddStart) And (PageCount > 1))) Then
                            word_docstats = word_docstats + .Footers(Word.WdHeaderFooterIndex.wdHeaderFooterPrimary).Range.ComputeStatistics(Word.WdStatistic.wdStatisticWords)
                        End If
                    End With
                Next
                total_docstats = total_docstats + word_docstats
                Server.FusionServer.SetCountWord("Footers", word_docstats, FROM_WORD)
            Catch
            End Try
            'HEADERS
            Try
                word_docstats = 0
                ' Headers follow the footer rules, except that the even-page header only needs
                ' more than one page and start parity is not considered.
                For Each oSect In CurDocument.Sections
                    With oSect
                        offsetStart = oSect.Range
                        offsetStart.Collapse(Word.WdCollapseDirection.wdCollapseStart)
                        PageCount = oSect.Range.Information(Word.WdInformation.wdActiveEndPageNumber) - offsetStart.Information(Word.WdInformation.wdActiveEndPageNumber) + 1
                        '1) free header on the opening page (or any other page depending on "DifferentFirstPageHeaderFooter" property)
                        If ((.PageSetup.DifferentFirstPageHeaderFooter = True) And ((.Headers(Word.WdHeaderFooterIndex.wdHeaderFooterFirstPage).LinkToPrevious = False) Or (.Index = 1)) And (PageCount > 0)) Then
                            word_docstats = word_docstats + .Headers(Word.WdHeaderFooterIndex.wdHeaderFooterFirstPage).Range.ComputeStatistics(Word.WdStatistic.wdStatisticWords)
                        End If
                        '2) some header on the even pages (or any other page depending on "OddAndEvenPagesHeaderFooter" property)
                        If ((.PageSetup.OddAndEvenPagesHeaderFooter = True) And ((.Headers(Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages).LinkToPrevious = False) Or (.Index = 1)) And (PageCount > 1)) Then
                            word_docstats = word_docstats + .Headers(Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages).Range.ComputeStatistics(Word.WdStatistic.wdStatisticWords)
                        End If
                        '3) all headers on the odd pages (or any other page depending on "DifferentFirstPageHeaderFooter" and  "OddAndEvenPagesHeaderFooter" properties)
                        If ((.Headers(Word.WdHeaderFooterIndex.wdHeaderFooterPrimary).LinkToPrevious = False) Or (.Index = 1)) And ((.PageSetup.DifferentFirstPageHeaderFooter = False) And (PageCount > 0) Or ((.PageSetup.OddAndEvenPagesHeaderFooter = False) And (PageCount > 1)) Or (PageCount > 2)) Then
                            word_docstats = word_docstats + .Headers(Word.WdHeaderFooterIndex.wdHeaderFooterPrimary).Range.ComputeStatistics(Word.WdStatistic.wdStatisticWords)
                        End If
                    End With
                Next
                Server.FusionServer.SetCountWord("Headers", word_docstats, FROM_WORD)
            Catch
            End Try
            total_docstats = total_docstats + word_docstats
            ' "Total" is the running sum of the category counts.
            Server.FusionServer.SetCountWord("Total", total_docstats, FROM_WORD)
        Finally
            Util.ReleaseDocument()
        End Try
    End Sub

    Public Sub Extract()
        ' Sends the document's full path, unlike Analyse, PreTranslate and CleanUp below, which
        ' pass the Document object itself with the owner window handle.
        Server.FusionServer = Server.GetFusionServerNoCreate
        Util.GetCurDocument()
        Try
            Server.FusionServer.Extract(CurDocument.FullName)
        Catch
            Util.HandleError("")
        Finally
            Util.ReleaseDocument()
        End Try
    End Sub

    Public Sub Companion()
        Try
            If Not Server.IsFusionRunning(False) Then Exit Sub
            Server.FusionServer = Server.GetFusionServerNoCreate
            Server.FusionServer.Companion()
        Catch
            Util.HandleError("")
        End Try
    End Sub

    Public Sub Assistant()
        Try
            If Not Server.IsFusionRunning(False) Then Exit Sub
            ' Opens the next segment from the selection, as the OpenSegment command does, once the
            ' server is running and the document is ready.
            If Util.IsDocumentReady() Then OpenSegment()
        Catch
            Util.HandleError("")
        End Try
    End Sub

    Public Sub ProjectOptions()
        Try
            Server.FusionServer = Server.GetFusionServerNoCreate
            Server.FusionServer.Preferences(FROM_WORD)
        Catch
            Util.HandleError("")
        End Try
    End Sub

    Public Sub Analyse()
        Server.FusionServer = Server.GetFusionServerNoCreate
        Util.GetCurDocument()

        Try
            Server.FusionServer.Analyse(CurDocument, GetActiveWindow().ToInt32)
        Catch
            Util.HandleError("")
        Finally
            Util.ReleaseDocument()
        End Try

        Util.HandleError("")
    End Sub


    Public Sub PreTranslate()
        Server.FusionServer = Server.GetFusionServerNoCreate
        Util.GetCurDocument()

        Try
            Server.FusionServer.PreTranslate(CurDocument, GetActiveWindow().ToInt32)
        Catch
            Util.HandleError("")
        Finally
            Util.ReleaseDocument()
        End Try

        Util.HandleError("")
    End Sub

    Public Sub CleanUp()
        Server.FusionServer = Server.GetFusionServerNoCreate
        Util.GetCurDocument()

        Try
            Server.FusionServer.CleanUp(CurDocument, GetActiveWindow().ToInt32)
        Catch
            Util.HandleError("")
        Finally
            Util.ReleaseDocument()
        End Try

        Util.HandleError("")
    End Sub

    ''' <summary>
    ''' Runs FixDocument.DoFixDocument inside the busy flag and a PrepareSegment bracket, then
    ''' reports on the status bar how many fixes it counted. When DoFixDocument fails, FixCount
    ''' stays 0 and the no-fixes message is shown.
    ''' </summary>
    Public Sub FixDocument()
        If Not Util.IsDocumentReady() Then Exit Sub
        Dim FixCount As Integer

        SetBusy()
        CurApp.StatusBar = "Searching documents for possible problems..."

        Util.GetCurSelection()

        Try
            PrepareSegment(False)
            Try
                ' Global.FusionWordAddin is needed because the name FixDocument, unqualified,
                ' would resolve to this Sub.
                FixCount = Global.FusionWordAddin.FixDocument.DoFixDocument()
            Finally
                PrepareSegment(True)
            End Try
        Catch
            Util.HandleError("")
        Finally
            Util.ReleaseSelection()
            SetReady()
        End Try

        If FixCount = 0 Then
            CurApp.StatusBar = "Fix document complete.  No fixes were applied to the document."
        Else
            CurApp.StatusBar = "Fix document complete.  Applied " & CStr(FixCount) & " fix(es) to the document."
        End If
    End Sub

    ''' <summary>
    ''' Runs right after OpenBox while the caller holds CurDocument. User bookmarks in the source
    ''' are shifted by the offset from source start to target start, so they follow the text into
    ''' the target, clamped to the target's end. The add-in's own three bookmarks, column bookmarks
    ''' and bookmarks spanning several cells are skipped. Bookmarks with invalid names are reported
    ''' and left where they are.
    ''' </summary>
    Public Sub ArrangeBookmarks(ByVal bkmkTU As Word.Bookmark, ByVal bkmkSource As Word.Bookmark, ByVal bkmkTarget As Word.Bookmark)
        Dim bkmk As Word.Bookmark
        Dim newBkmk As Word.Bookmark
        Dim pos As Integer
        Dim bName As String = ""
        Dim sourceRange As Word.Range = bkmkSource.Range

        'Restore all the bookmarks in the Source to the original position
        Try
            For Each bkmk In sourceRange.Bookmarks
                If Not StrComp(bkmk.Name, "otTU", CompareMethod.Text) = 0 And Not StrComp(bkmk.Name, "otSource", CompareMethod.Text) = 0 And Not StrComp(bkmk.Name, "otTarget", CompareMethod.Text) = 0 And Not (bkmk.Column Or Util.IsRangeMultiCell(bkmk.Range)) Then
                    If Not IsBkmkNameValid(bkmk.Name) Then
                        MsgBox(msgBkmkNameNotValid & bkmk.Name, MsgBoxStyle.Exclamation, titleFusionExclamation)
                    Else
                        ' Example: source at 100 and target at 160 give an offset of 60. A
                        ' bookmark 110-120 gets its end moved to 180 here and its start moved to
                        ' 170 below.
                        If bkmk.End >= bkmkSource.Start And bkmk.End <= bkmkTarget.Start Then
                            ' An empty bookmark is deleted and added again at the shifted point.
                            ' The existing comment explains what a failure there means.
                            If bkmk.Empty Then

                                Try
                                    bName = bkmk.Name
                                    pos = bkmk.Start

                                    bkmk.Delete()
                                    newBkmk = CurDocument.Bookmarks.Add(bName, bkmkTarget.Range)
                                    newBkmk.Start = Min(pos + (bkmkTarget.Start - bkmkSource.Start), bkmkTarget.End)
                                    newBkmk.End = newBkmk.Start
                                Catch
                                    'This catches the case where two bookmarks have the same name and position.
                                End Try
                                ' bkmk is deleted now; the new one already stands in the target.
                                Continue For

                            Else
                                bkmk.End = Min(bkmk.End + (bkmkTarget.Start - bkmkSource.Start), bkmkTarget.End)
                            End If
                        End If
                        ' A bookmark starting with the unit itself is given the target's start.
                        If bkmk.Start = bkmkTU.Start Then
                            'This is the TU bookmark- dont need to restore, just sync up :
                            bkmk.Start = bkmkTarget.Start
                        ElseIf bkmk.Start > bkmkSource.Start And bkmk.Start <= bkmkTarget.Start Then
                            bkmk.Start = Min(bkmk.Start + (bkmkTarget.Start - bkmkSource.Start), bkmk.End)
                        End If

                    End If
                End If

            Next
        Finally
            Util.ReleaseObject(sourceRange)
        End Try
    End Sub

    ''' <summary>
    ''' Reverse of ArrangeBookmarks, used before the tags are removed. User bookmarks lying in the
    ''' target are moved back by the same offset, clamped to the source's end. Example: with source
    ''' at 100 and target at 160, a bookmark 170-180 returns to 110-120. An error while an empty
    ''' bookmark is being recreated ends the loop without being raised; any other error is rethrown.
    ''' </summary>
    Public Sub RestoreBookmarks(ByVal bkmkTU As Word.Bookmark, ByVal bkmkSource As Word.Bookmark, ByVal bkmkTarget As Word.Bookmark)
        Dim bkmk As Word.Bookmark
        Dim newBkmk As Word.Bookmark
        Dim pos As Integer
        Dim bName As String = ""
        Dim isDeleteBkmk As Boolean = False

        Util.GetCurDocument()
        Try
            'Restore all the bookmarks in the target to the original position
            For Each bkmk In bkmkTarget.Range.Bookmarks
                If Not StrComp(bkmk.Name, "otTU", CompareMethod.Text) = 0 And Not StrComp(bkmk.Name, "otSource", CompareMethod.Text) = 0 And Not StrComp(bkmk.Name, "otTarget", CompareMethod.Text) = 0 And Not (bkmk.Column Or Util.IsRangeMultiCell(bkmk.Range)) Then
                    If bkmk.Start >= bkmkTarget.Start And bkmk.Start <= bkmkTarget.End Then
                        If bkmk.Empty Then

                            ' Only empty bookmarks are checked for a valid name before being
                            ' recreated. Non-empty ones are moved whatever their name.
                            If Not IsBkmkNameValid(bkmk.Name) Then
                                MsgBox(msgRestoreBkmkNameNotValid & bkmk.Name, MsgBoxStyle.Exclamation, titleFusionExclamation)
                                Continue For
                            End If

                            isDeleteBkmk = True
                            bName = bkmk.Name
                            pos = bkmk.Start

                            bkmk.Delete()
                            newBkmk = CurDocument.Bookmarks.Add(bName, bkmkTarget.Range)
                            newBkmk.Start = Min(pos - (bkmkTarget.Start - bkmkSource.Start), bkmkSource.End)
                            newBkmk.End = newBkmk.Start
                            ' bkmk is deleted now; the new one already stands in the source.
                            isDeleteBkmk = False
                            Continue For

                        Else
                            bkmk.Start = Min(bkmk.Start - (bkmkTarget.Start - bkmkSource.Start), bkmkSource.End)
                        End If
                    End If

                    isDeleteBkmk = False
                    ' Ends are moved only when they lie after the target start and within the
                    ' target.
                    If bkmk.End > bkmkTarget.Start And bkmk.End <= bkmkTarget.End Then
                        bkmk.End = Min(bkmk.End - (bkmkTarget.Start - bkmkSource.Start), bkmkSource.End)
                    End If
                End If
            Next
        Catch
            If Not isDeleteBkmk Then
                Throw
            End If
        Finally
            Util.ReleaseDocument()
        End Try

    End Sub

    ''' <summary>
    ''' A valid name starts with an ASCII letter, continues with letters, digits or underscores, and
    ''' has at most 40 characters. Example: "Ref_1" passes, while "1Ref", "Ref-1", an empty name and
    ''' a 41-letter name fail.
    ''' </summary>
    Public Function IsBkmkNameValid(ByVal bName As String) As Boolean
        Dim i As Integer
        Dim c As String = ""

        IsBkmkNameValid = True

        ' first character must be a letter
        c = Left$(bName, 1)
        ' Both letter ranges are tested, so the result does not depend on Option Compare.
        If Not (c Like "[A-Z]" Or c Like "[a-z]") Then
            IsBkmkNameValid = False                     ' first character invalid
        Else
            For i = 2 To Len(bName)
                c = Mid$(bName, i, 1)

                ' subsequent characters must be a letter, digit, or underscore
                If Not (c Like "[A-Z]" Or c Like "[a-z]" Or c Like "[0-9]" Or c = "_") Then
                    IsBkmkNameValid = False             ' invalid character
                    Exit For
                End If
            Next

            If Len(bName) > 40 Then IsBkmkNameValid = False
        End If
    End Function

    Public Sub QuickPreTranslate()
        Dim success As Boolean

        If Not Server.IsFusionRunning(False) Then
            Exit Sub
        End If

        Util.GetCurDocument()

        Try
            ' success comes back False when another pretranslation is running, and the user is
            ' told to wait.
            Server.FusionServer.QuickPreTranslate(CurDocument, success)
            If Not success Then
                MsgBox(msgOtherPreTranActive, MsgBoxStyle.Exclamation, titleFusionInformation)
            End If
        Finally
            Util.ReleaseDocument()
        End Try
    End Sub

    ''' <summary>
    ''' Brackets every segment edit: False switches off screen updating and the Word settings that
    ''' get in the way (hidden text shown, revisions off, smart cut and paste off) and makes sure the
    ''' tag styles exist; True puts them back. Calls nest; only the outermost pair acts.
    ''' </summary>
    Public Sub PrepareSegment(ByVal Restore As Boolean)
        If Not Restore Then
            PrepareCounter += 1
            ' Example: two nested False calls take the counter to 1 and then 2; only the first one
            ' changes settings.
            If PrepareCounter > 1 Then Exit Sub
            CurApp.ScreenUpdating = False
            Util.SaveShowHiddenText()
            Util.SaveTrackChanges()
            Util.SaveCopyPasteOptions()
            Util.GetCurDocument()
            Try
                Styles.AddTagStyles(CurDocument)
            Finally
                Util.ReleaseDocument()
            End Try
        Else
            ' A Restore without a matching prepare does nothing, so the counter never goes below
            ' 0.
            If PrepareCounter = 0 Then Exit Sub
            PrepareCounter -= 1
            If PrepareCounter > 0 Then Exit Sub
            ' Settings are restored in the reverse order of saving, and screen updating comes back
            ' last.
            Util.RestoreCopyPasteOptions()
            Util.RestoreTrackChanges()
            Util.RestoreShowHiddenText()
            CurApp.ScreenUpdating = True
        End If
    End Sub

    Public Sub DeleteBookmarks()
        Util.GetCurDocument()
        Try
            For Each bName As String In New String() {"otTU", "otSource", "otTarget"}
                ' Missing bookmarks are skipped, so this can run on a half-built or already
                ' cleaned-up segment.
                If CurDocument.Bookmarks.Exists(bName) Then CurDocument.Bookmarks.Item(bName).Delete()
            Next
        Finally
            Util.ReleaseDocument()
        End Try
    End Sub

    ''' <summary>The range of one of the open segment's bookmarks (GetCurDocument held).</summary>
    Public Function BookmarkRange(ByVal bName As String) As Word.Range
        ' Duplicate gives a separate range that callers can resize without moving the bookmark. A
        ' missing bookmark makes Item raise.
        Return CurDocument.Bookmarks.Item(bName).Range.Duplicate
    End Function

    ''' <summary>
    ''' The target of the open segment, without its paragraph marks: the text between the middle
    ''' and the close tag, wherever the caret typed it (GetCurDocument held).
    ''' </summary>
    Public Function TargetTextRange() As Word.Range
        Dim r As Word.Range = BookmarkRange("otTU")
        ' The +1 skips the paragraph mark after the middle tag and the -1 skips the mark before
        ' the close tag. Example: middle tag ending at 200 and close tag at 260 give 201-259.
        r.SetRange(FindRange(Segment.MiddleTag, "", r).End + 1, FindRange(Segment.CloseTag, "", r).Start - 1)
        Return r
    End Function

    Public Sub JumpToTarget()
        Util.GetCurDocument()
        Try
            Dim r As Word.Range = TargetTextRange()
            ' The caret lands at the start of the target text, after the middle tag's paragraph
            ' mark.
            r.Collapse(Word.WdCollapseDirection.wdCollapseStart)
            r.Select()
        Finally
            Util.ReleaseDocument()
        End Try
    End Sub

    ''' <summary>
    ''' Wildcard search of Pattern in InRange; the match (replaced by Replace when that is not
    ''' empty). Raises when nothing matches, which callers such as FindTags rely on.
    ''' </summary>
    Public Function FindRange(ByVal Pattern As String, ByVal Replace As String, ByVal InRange As Word.Range) As Word.Range
        Dim r As Word.Range = InRange.Duplicate
        ' Find settings are cleared first so options left over from an earlier search do not
        ' change the match.
        Util.ClearRangeFind(r)
        With r.Find
            .Text = Pattern
            .MatchWildcards = True
            .Execute()
        End With
        ' Error 5941 is raised when there is no match. OpenNextForReview uses it to detect that no
        ' open tag follows.
        If Not r.Find.Found Then Err.Raise(5941, "FindRange", Pattern & " not found")
        If Replace <> "" Then
            Dim rStart As Integer = r.Start
            ' Assigning Text does not leave r on the new text, so the range is set to span exactly
            ' the replacement. An empty Replace means search only, so this cannot delete a match.
            r.Text = Replace
            r.SetRange(rStart, rStart + Len(Replace))
        End If
        Return r
    End Function

    ''' <summary>
    ''' Opens the segment at SegmentRange: a plain sentence is put in tags first, with an empty
    ''' target; then the box, the bookmarks, and with GetTranslation Fusion's translation when the
    ''' target is empty. The caret ends in the target.
    ''' </summary>
    Public Sub DoOpenSegment(ByVal GetTranslation As Boolean)
        Dim FirstPara As Boolean
        Dim tagScore As Integer
        Dim tuRange As Word.Range
        ' The bounds are read before any tag is inserted, because the insertions shift every later
        ' position.
        Dim segStart As Integer = SegmentRange.Start
        Dim segEnd As Integer = SegmentRange.End

        ' A segment left open (its tags damaged) stays the open one.
        If SegmentAlreadyOpen() Then Exit Sub
        Util.GetCurDocument()
        Try
            tuRange = SegmentRange.Duplicate
            FirstPara = Util.RangeIsFirstParagraph(SegmentRange)
            If Not SegmentInTags Then
                ' The end tags go in first so segStart is still valid for the open tag. Example: a
                ' sentence at 100-150 gets "<}0{><0}" at 150; "{0>" at 100 then shifts everything
                ' by 3, so the unit spans 100 to 150 + 11 = 161.
                tuRange.SetRange(segEnd, segEnd)
                tuRange.Text = "<}0{><0}"
                tuRange.SetRange(segStart, segStart)
                tuRange.Text = "{0>"
                tuRange.SetRange(segStart, segEnd + 11)
                tagScore = 0
            Else
                ' Mid from position 3 drops "<}" and Val reads the leading digits: "<}85{>" gives
                ' 85.
                tagScore = Val(Mid(FindRange(Segment.MiddleTag, "", tuRange).Text, 3))
            End If
            Segment.ChangeStyleRange(tuRange, Styles.TagStyle, Styles.TagStyle)

            OpenBox(tuRange, FirstPara)
            ' Score is set back to the tag's value after OpenBox, so the checks below start from
            ' the score written in the tag.
            Score = tagScore
            ArrangeBookmarks(CurDocument.Bookmarks.Item("otTU"), CurDocument.Bookmarks.Item("otSource"), CurDocument.Bookmarks.Item("otTarget"))

            ' A translation is fetched only when asked for and when the target is blank after
            ' conversion and trimming. An existing translation is kept.
            If GetTranslation AndAlso Trim(Segment.RangeToFusion(TargetTextRange())) = "" Then DoGetResult()
            ' DoGetResult leaves Score at -1 when there was no result, so the tag's score is used
            ' again.
            If Score < 0 Then Score = tagScore
            SegmentRange = BookmarkRange("otSource")
            JumpToTarget()
        Finally
            Util.ReleaseDocument()
        End Try
    End Sub

    ''' <summary>
    ''' Takes the open segment out of its box: bookmarks back to the source, borders and shading
    ''' off, the tag paragraphs joined again, bookmarks otTU/otSource/otTarget deleted. With
    ''' KeepTarget the segment stays as a closed one, {0>source<}NN{>target<0} with the source
    ''' hidden and the tags in the tag style (or the for-review style); otherwise the tags and the
    ''' target go and the source stays as plain text. Returns what is left, or Nothing when a tag
    ''' is damaged (reported).
    ''' </summary>
    Public Function RemoveSegmentTags(ByVal KeepTarget As Boolean) As Word.Range
        Dim openRange As Word.Range = Nothing, middleRange As Word.Range = Nothing, closeRange As Word.Range = Nothing
        Dim r As Word.Range
        Dim i As Integer

        If Not ParseSegmentTags(openRange, middleRange, closeRange) Then Return Nothing

        ' Bookmarks are moved back while otTU, otSource and otTarget still exist to measure
        ' against.
        RestoreBookmarks(CurDocument.Bookmarks.Item("otTU"), CurDocument.Bookmarks.Item("otSource"), CurDocument.Bookmarks.Item("otTarget"))
        r = BookmarkRange("otSource")
        ' From the source start to the close tag, covering the source, middle tag and target
        ' paragraphs, whose borders and shading are cleared.
        r.End = closeRange.Start
        For Each aBorder As Integer In New Integer() {Word.WdBorderType.wdBorderLeft, Word.WdBorderType.wdBorderRight, Word.WdBorderType.wdBorderTop, Word.WdBorderType.wdBorderBottom}
            r.ParagraphFormat.Borders(aBorder).LineStyle = Word.WdLineStyle.wdLineStyleNone
        Next
        r.ParagraphFormat.Shading.BackgroundPatternColor = Word.WdColor.wdColorAutomatic
        DeleteBookmarks()

        ' Kept because the open tag is deleted below while the unit's start is still needed.
        Dim tuStart As Integer = openRange.Start
        If Not KeepTarget Then
            ' Footnotes moved into the target go back to their places in the source.
            r = middleRange.Duplicate
            r.SetRange(middleRange.End, closeRange.Start)
            If Segment.FindFootNoteTagRange(r.Duplicate) IsNot Nothing Then
                Dim aSource As Word.Range = openRange.Duplicate
                aSource.SetRange(openRange.End, middleRange.Start)
                Segment.RestoreFootNoteTags(aSource, r)
            End If
            ' Measured before any deletion. The tag ranges include their paragraph marks, so this
            ' is the source text alone. Example: open tag 100-105 and source 105-135 give 30, and
            ' after both deletions the source sits at 100-130.
            Dim sourceLength As Integer = middleRange.Start - openRange.End
            r = middleRange.Duplicate
            r.End = closeRange.End
            r.Delete()
            r = openRange.Duplicate
            r.Delete()
            r.SetRange(tuStart, tuStart + sourceLength)
            Return r
        End If

        ' The paragraph marks OpenBox put around the tags go, from the last one back.
        For Each tagRange As Word.Range In New Word.Range() {closeRange, middleRange, openRange}
            ' Marks are deleted from the last character back so earlier indexes stay valid. The
            ' tags go close, middle, open, so each deletion only shifts text after the ranges
            ' still to be processed.
            For i = tagRange.Characters.Count To 1 Step -1
                If tagRange.Characters(i).Text = vbCr Then tagRange.Characters(i).Delete()
            Next
        Next
        r = openRange.Duplicate
        r.End = closeRange.End
        r = FindRange(Segment.CloseTag, "", r)
        r.Start = tuStart
        Dim sourceRange As Word.Range = r.Duplicate
        ' tuStart + 3 is just past "{0>". The source up to the middle tag is hidden, as closed
        ' segments keep it.
        sourceRange.SetRange(tuStart + 3, FindRange(Segment.MiddleTag, "", r).Start)
        sourceRange.Font.Hidden = True
        If markForReview Then
            ' The arguments swap the tag style with the for-review style in one direction or the
            ' other, according to markForReview.
            Segment.ChangeStyleRange(r, Styles.TagStyle, Styles.TagStyleForReview)
        Else
            Segment.ChangeStyleRange(r, Styles.TagStyleForReview, Styles.TagStyle)
        End If
        Return r
    End Function

    ''' <summary>The open, middle and close tags of the open segment; False when one is damaged (reported).</summary>
    Public Function ParseSegmentTags(ByRef openRange As Word.Range, ByRef middleRange As Word.Range, ByRef closeRange As Word.Range) As Boolean
        ParseOpenMiddleClose(BookmarkRange("otTU"), openRange, middleRange, closeRange, False)
        ' Only the first missing tag is reported, in the order open, middle, close.
        If openRange Is Nothing Then
            MsgBox(MissingOpenTag, MsgBoxStyle.Critical, titleFusionExclamation)
        ElseIf middleRange Is Nothing Then
            MsgBox(MissingMiddleTag, MsgBoxStyle.Critical, titleFusionExclamation)
        ElseIf closeRange Is Nothing Then
            MsgBox(MissingCloseTag, MsgBoxStyle.Critical, titleFusionExclamation)
        Else
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Closes the open segment: with SaveTranslation its pair goes to Fusion's memory; a segment
    ''' with a translation stays as {0>source<}NN{>target<0}, one without goes back to its source.
    ''' The caret ends at its start (CollapseStart) or end.
    ''' </summary>
    Public Sub DoCloseSegmentAndCollapse(ByVal CollapseStart As Boolean, ByVal SaveTranslation As Boolean)
        Dim sourceText As String, targetText As String
        Dim r As Word.Range = Nothing, middleRange As Word.Range = Nothing, closeRange As Word.Range = Nothing
        Util.GetCurDocument()
        Try
            If Not ParseSegmentTags(r, middleRange, closeRange) Then Exit Sub
            ' The tag styles are made sure to exist before RemoveSegmentTags applies them.
            Styles.AddTagStyles(CurDocument)
            sourceText = Segment.RangeToFusion(BookmarkRange("otSource"))
            targetText = Segment.RangeToFusion(TargetTextRange())
            ' The pair goes to Server.FusionServer only when saving is asked for and the target is
            ' not blank.
            If SaveTranslation And Trim(targetText) <> "" Then
                Server.FusionServer = Server.GetFusionServerNoCreate()
                Server.FusionServer.CloseSegment(sourceText, targetText, CurDocument.Name, False)
            End If
            ' A blank target means the tags and target are removed and only the source text stays.
            r = RemoveSegmentTags(Trim(targetText) <> "")
            ' Tags damaged since the parse above leave Nothing, and the caret is not moved.
            If r Is Nothing Then Exit Sub
            If CollapseStart Then
                r.Collapse(Word.WdCollapseDirection.wdCollapseStart)
            Else
                r.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
            End If
            r.Select()
        Finally
            markForReview = False
            Util.ReleaseDocument()
        End Try
    End Sub

    ''' <summary>
    ''' Writes Fusion's translation into the target of the open segment and its score into the
    ''' middle tag, puts the source's objects, fields and footnotes back in place of their
    ''' placeholders, and shades the box for the score.
    ''' </summary>
    Public Sub DoSetTarget(ByVal Text As String, ByVal Score As Integer)
        Dim sourceRange As Word.Range, targetRange As Word.Range
        Dim boxColor As Integer
        Util.GetCurDocument()
        Try
            Dim middle As Word.Range = FindRange(Segment.MiddleTag, "", BookmarkRange("otTU"))
            ' Only the score between "<}" and "{>" is replaced. Example: "<}72{>" with Score 100
            ' becomes "<}100{>". This shifts later positions, so the source and target ranges are
            ' read after this edit.
            middle.SetRange(middle.Start + 2, middle.End - 2)
            middle.Text = CStr(Score)
            sourceRange = BookmarkRange("otSource")
            ' Drops the source's paragraph mark that otSource includes.
            sourceRange.End = sourceRange.End - 1
            targetRange = TargetTextRange()
            Dim tStart As Integer = targetRange.Start
            targetRange.Text = Text
            ' After Text is assigned, the range is reset to span exactly the new text.
            targetRange.SetRange(tStart, tStart + Len(Text))
            Dim bRange As Word.Range = targetRange.Duplicate
            ' One extra character takes in the paragraph mark before the close tag, matching the
            ' otTarget layout that OpenBox creates. Adding a bookmark with an existing name
            ' redefines that bookmark.
            bRange.End = bRange.End + 1
            CurDocument.Bookmarks.Add("otTarget", bRange)
            ' Passes the source range, whose placeholders the new target text refers to.
            Segment.FusionToRange(sourceRange, targetRange, False)
            ' Main.Score is needed because the Score parameter hides the module field.
            Main.Score = Score
            If Score = 100 Then
                boxColor = Server.FusionServer.GetColorOption("boxTargetSegment100Match")
            ElseIf Score > 0 Then
                boxColor = Server.FusionServer.GetColorOption("boxTargetSegmentFuzzyMatch")
            Else
                boxColor = Server.FusionServer.GetColorOption("boxTargetSegmentNoMatch")
            End If
            BoxParagraph(BookmarkRange("otTarget"), boxColor, FullCount)
        Finally
            Util.ReleaseDocument()
        End Try
    End Sub

    ''' <summary>The open segment goes back to its source text: tags and target removed.</summary>
    Public Sub DoRestoreSource()
        If Not SegmentAlreadyOpen() Then
            CurApp.StatusBar = "No segment currently opened!"
            Exit Sub
        End If
        Util.GetCurDocument()
        Try
            ' Unlike a close, this neither sends anything to Server.FusionServer nor keeps the
            ' target.
            Dim r As Word.Range = RemoveSegmentTags(False)
            If r Is Nothing Then Exit Sub
            r.Collapse(Word.WdCollapseDirection.wdCollapseStart)
            r.Select()
        Finally
            markForReview = False
            Util.ReleaseDocument()
        End Try
    End Sub

    ''' <summary>The source of the open segment replaces its target (a copy, with its formatting).</summary>
    Public Sub DoCopySource()
        If Not SegmentAlreadyOpen() Then
            CurApp.StatusBar = "No segment currently opened!"
            Exit Sub
        End If
        Util.GetCurDocument()
        Try
            Dim sourceRange As Word.Range = BookmarkRange("otSource")
            ' Drops the source's own paragraph mark so it is not pasted into the target.
            sourceRange.End = sourceRange.End - 1
            Dim targetRange As Word.Range = TargetTextRange()
            Dim tStart As Integer = targetRange.Start
            sourceRange.Copy()
            targetRange.Paste()
            Dim bRange As Word.Range = targetRange.Duplicate
            ' Example: a 30-character source pasted at 200 gives otTarget 200-231, including the
            ' mark before the close tag, and the caret is set at 230.
            bRange.SetRange(tStart, tStart + sourceRange.End - sourceRange.Start + 1)
            CurDocument.Bookmarks.Add("otTarget", bRange)
            bRange.SetRange(bRange.End - 1, bRange.End - 1)
            bRange.Select()
        Finally
            Util.ReleaseDocument()
        End Try
    End Sub

    ''' <summary>
    ''' Stores the open segment's pair in Fusion's memory as a new translation (Fusion propagates
    ''' it through the document), and reopens it there; the segment stays open.
    ''' </summary>
    Public Sub DoAddAsNewTranslation()
        Dim sourceText As String, targetText As String
        Dim TranslatorCompany As String = ""
        If Not SegmentAlreadyOpen() Then
            CurApp.StatusBar = "No segment currently opened!"
            Exit Sub
        End If
        Util.GetCurDocument()
        Try
            sourceText = Segment.RangeToFusion(BookmarkRange("otSource"))
            targetText = Segment.RangeToFusion(TargetTextRange())
            If Trim(targetText) = "" Then
                CurApp.StatusBar = "The target is empty: nothing to add!"
                Exit Sub
            End If
            CurApp.StatusBar = msgPropagatingTranslation
            Server.FusionServer = Server.GetFusionServerNoCreate()
            ' Same call as a close but with True as the last argument. The document keeps the
            ' segment open.
            Server.FusionServer.CloseSegment(sourceText, targetText, CurDocument.Name, True)
            ' The segment is reopened on the server with score 100, since its translation has just
            ' been stored.
            Score = 100
            Server.FusionServer.OpenSegment(sourceText, TranslatorCompany, Score, FullCount, False, GetActiveWindow.ToInt32)
            CurApp.StatusBar = ""
        Catch
            Util.HandleError("")
        Finally
            Util.ReleaseDocument()
        End Try
    End Sub

    ''' <summary>Fusion's result picked in the Companion replaces the target.</summary>
    Public Sub ReplaceFromCompanion()
        Dim Result As String = ""
        Dim resultScore As Integer = -1
        Try
            If Not SegmentAlreadyOpen() Then
                CurApp.StatusBar = "No segment currently opened!"
                Exit Sub
            End If
            Server.FusionServer = Server.GetFusionServerNoCreate()
            ' Uses a local score, so the module Score changes only through DoSetTarget when a
            ' result exists.
            Server.FusionServer.GetResult(Result, resultScore)
            If resultScore <> -1 Then DoSetTarget(Result, resultScore)
        Catch
            Util.HandleError("")
        End Try
    End Sub

    ''' <summary>After Segment.Expand or Reduce left SegmentRange resized, opens it again.</summary>
    Public Sub DoOpenSegmentOnExpandReduce()
        ' False makes DoOpenSegment put fresh tags around the resized SegmentRange.
        SegmentInTags = False
        DoOpenSegment(True)
    End Sub

    Public Sub DoCopyField()
        ' DoCopyField, DoCopyHyperlink and DoCopyImage select kinds 0, 1 and 2 of CopyFromSource.
        CopyFromSource(0)
    End Sub

    Public Sub DoCopyHyperlink()
        CopyFromSource(1)
    End Sub

    Public Sub DoCopyImage()
        CopyFromSource(2)
    End Sub

    ''' <summary>
    ''' Copies the next field (Kind 0), hyperlink (1) or inline object (2) of the source to the
    ''' caret in the target: the first one the target does not hold yet.
    ''' </summary>
    Private Sub CopyFromSource(ByVal Kind As Integer)
        ' Kind indexes this array directly, so only 0, 1 and 2 are accepted.
        Dim itemName As String = New String() {"field", "hyperlink", "object"}(Kind)
        Try
            If Not SegmentAlreadyOpen() Then
                CurApp.StatusBar = "No segment currently opened!"
                Exit Sub
            End If
            Util.GetCurDocument()
            Util.GetCurSelection()
            Try
                Dim sourceRange As Word.Range = BookmarkRange("otSource")
                Dim targetRange As Word.Range = TargetTextRange()
                Dim caret As Word.Range = SelectionRange.Duplicate
                ' A caret outside the target is moved to the end of the target text.
                If Not caret.InRange(targetRange) Then
                    caret = targetRange.Duplicate
                    caret.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                End If
                Dim sourceItems As List(Of Word.Range) = SourceItemRanges(sourceRange, Kind)
                ' The count of items of this kind already in the target picks the next source
                ' item. Example: a source with three fields and a target with one copies the
                ' source's second field.
                Dim n As Integer = SourceItemRanges(targetRange, Kind).Count
                If n >= sourceItems.Count Then
                    CurApp.StatusBar = "No more " & itemName & "s to copy in the source segment!"
                    Exit Sub
                End If
                sourceItems(n).Copy()
                caret.Paste()
                caret.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                caret.Select()
            Finally
                Util.ReleaseSelection()
                Util.ReleaseDocument()
            End Try
        Catch
            Util.HandleError("")
        End Try
    End Sub

    ''' <summary>
    ''' Kind 2 collects inline shapes. Otherwise fields are split by whether their code contains
    ''' HYPERLINK in any letter case: Kind 1 takes those, Kind 0 takes all others.
    ''' </summary>
    Private Function SourceItemRanges(ByVal aRange As Word.Range, ByVal Kind As Integer) As List(Of Word.Range)
        Dim items As New List(Of Word.Range)
        Dim i As Integer
        If Kind = 2 Then
            For i = 1 To aRange.InlineShapes.Count
                items.Add(aRange.InlineShapes(i).Range)
            Next
        Else
            For i = 1 To aRange.Fields.Count
                Dim aField As Word.Field = aRange.Fields(i)
                If (InStr(1, aField.Code.Text, "HYPERLINK", vbTextCompare) > 0) = (Kind = 1) Then
                    Dim fRange As Word.Range = aField.Code.Duplicate
                    ' The range runs from one character before the field code to one after the
                    ' result, so the copy takes in the field's start and end marks. Example: code
                    ' starting at 50 and result ending at 80 give 49-81.
                    fRange.SetRange(aField.Code.Start - 1, aField.Result.End + 1)
                    items.Add(fRange)
                End If
            Next
        End If
        Return items
    End Function

    ''' <summary>
    ''' Opens the next segment after the caret whose tags are in the for-review style; tells when
    ''' there is none, or when its tags are damaged.
    ''' </summary>
    Public Sub OpenNextForReview()
        Dim r As Word.Range
        If Not Util.IsDocumentReady() Then Exit Sub
        If SegmentAlreadyOpen() Then
            MsgBox(msgCloseOpenSegment, MsgBoxStyle.Exclamation, titleFusionExclamation)
            Exit Sub
        End If
        Util.GetCurDocument()
        Util.GetCurSelection()
        Try
            Styles.GetTagStyles()
            r = SelectionRange.Duplicate
            ' The search range runs from the selection to the end of the document.
            r.End = DocumentRange.End
            Do
                Try
                    ' FindRange raises when no further open tag exists, which means no segment
                    ' marked for review is left.
                    r = FindRange(Segment.OpenTag, "", r)
                Catch
                    MsgBox(msgNoSegmentForReview, MsgBoxStyle.Information, titleFusionInformation)
                    Exit Sub
                End Try
                If StrComp(r.Style.NameLocal, Styles.TagStyleForReview, vbTextCompare) = 0 Then Exit Do
                ' The next search starts just past the open tag that lacked the for-review style.
                r.SetRange(r.End, DocumentRange.End)
            Loop
            Dim groupRange As Word.Range = r.Duplicate
            groupRange.End = DocumentRange.End
            ' The close tag must carry the for-review style too; otherwise the tags count as
            ' damaged.
            If Not Segment.FindTags(groupRange) OrElse StrComp(FindRange(Segment.CloseTag, "", groupRange).Style.NameLocal, Styles.TagStyleForReview, vbTextCompare) <> 0 Then
                MsgBox(msgReviewTagsDamaged, MsgBoxStyle.Critical, titleFusionExclamation)
                Exit Sub
            End If
            r.Collapse(Word.WdCollapseDirection.wdCollapseStart)
            r.Select()
        Finally
            Util.ReleaseSelection()
            Util.ReleaseDocument()
        End Try
        ' Runs after the Finally has released the document and selection, since OpenSegmentNoGet
        ' acquires its own. The segment opens without fetching a translation.
        OpenSegmentNoGet()
    End Sub

    Public Sub Test()
    End Sub

End Module
