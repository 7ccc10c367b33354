' Runs three batch jobs on a Word document for a server object: analysis, pretranslation and
' cleanup. Each public entry first pulls its options from the server into module fields and sets
' its running flag. It then finds or opens the document and walks every story, passing each
' segment and a progress position to the server. Each job ends by calling ProcessComplete with
' success or an error text. Pretranslation wraps matched segments in tags that carry a score, and
' cleanup finds those tags again and strips them according to its options. All working state is
' held in private module fields shared by the routines, so the options call must come first and
' two jobs running together would overwrite each other's state.
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports AddinExpress.MSO

Public Module Tools

    Public Const ExpWildCard As String = "++*++"

    ''' <summary>
    ''' Shown by ConfirmSave before the document is changed; answering Yes saves the pending changes
    ''' first.
    ''' </summary>
    Public Const msgCleanupConfirmSave As String = _
        "The document has been modified. Cleanup will discard any" _
        & " modification unless you save the document." _
        & vbCrLf & _
        "Would you like to save the document?"

    Public Const msgTranslateConfirmSave As String = _
        "The document has been modified. Pre-translation will discard any" _
        & " modification unless you save the document." _
        & vbCrLf & _
        "Would you like to save the document?"

    ''' <summary>
    ''' Each flag is True only while its public job runs, and is cleared in that job's Finally
    ''' block, so a failure also resets it.
    ''' </summary>
    Public PreTranslateRunning As Boolean
    Public AnalyseRunning As Boolean
    Public CleanupRunning As Boolean

    ''' <summary>
    ''' Filled by reference by the server's option calls.
    ''' </summary>
    Private FileName As String = ""
    Private SaveAsFileName As String = ""
    Private LCID As Integer
    Private Translation As String = ""
    ''' <summary>
    ''' Filled by GetTranslateOptions; TagSegment treats -1 as "leave the font colour as it is".
    ''' </summary>
    Private ExactColor As Integer
    Private Fuzzycolor As Integer
    Private ExpColor As Integer
    Private SourceColor As Integer
    Private TargetColor As Integer
    Private Status As String = ""
    Private ErrDesc As String = ""
    Private Doc As Word.Document
    Private SourceRange As Word.Range
    Private TargetRange As Word.Range
    ''' <summary>
    ''' Passed by reference to ProcessSegment so the server can stop the walk; reset to False before
    ''' each walk.
    ''' </summary>
    Private Cancel As Boolean
    ''' <summary>
    ''' CurrentBefore is the summed length of stories already finished, and Current adds the
    ''' position inside the current story. For example, with stories of 1000 and 500 characters, a
    ''' segment ending at 200 in the second gives Current 1200 of Total 1500.
    ''' </summary>
    Private CurrentBefore As Integer
    Private Current As Integer
    Private Total As Integer
    Private Percent As Integer
    ''' <summary>
    ''' Set by the server for each segment; written into the middle tag and used to pick the target
    ''' colour.
    ''' </summary>
    Private MatchScore As Integer
    Private ExpRange As Word.Range
    Private SaveSegmentRange As Word.Range
    Private openRange As Word.Range
    Private MiddleRange As Word.Range
    Private CloseRange As Word.Range
    Private OldScore As Integer
    Private ScoreRange As Word.Range
    Private ErrNumber As Integer
    ''' <summary>
    ''' The server's answer, by reference, during cleanup: whether this segment may be stripped.
    ''' </summary>
    Private CanClean As Boolean
    Private ShowVisible As Boolean
    Private UseColors As Boolean
    Private ActiveWin As Word.Window
    Private ProgressCounter As Integer
    Private KeepSource As Boolean
    Private TargetBreak As Boolean
    Private SourceBreak As Boolean


    Public Sub GetTranslateOptions()
        ' The server reference is fetched again for each option call, and the call fills FileName,
        ' SaveAsFileName and LCID by reference.
        Server.FusionServer = Server.GetFusionServerNoCreate
        Server.FusionServer.GetTranslateOptions(FileName, SaveAsFileName, LCID)

        ExactColor = Server.FusionServer.GetColorOption("ttTargetSegment100Match")
        Fuzzycolor = Server.FusionServer.GetColorOption("ttTargetSegmentFuzzyMatch")
        ExpColor = Server.FusionServer.GetColorOption("ttTargetSegmentExpMatch")
        SourceColor = Server.FusionServer.GetColorOption("ttSourceSegment")
        TargetColor = Server.FusionServer.GetColorOption("ttTargetSegmentNoMatch")

    End Sub
    Public Sub GetAnalyseOptions()
        Server.FusionServer = Server.GetFusionServerNoCreate
        Server.FusionServer.GetAnalyseOptions(FileName, LCID)
    End Sub

    Public Sub GetCleanUpOptions()
        Server.FusionServer = Server.GetFusionServerNoCreate
        Server.FusionServer.GetCleanUpOptions(FileName, SaveAsFileName, LCID, UseColors, KeepSource, SourceBreak, TargetBreak)
    End Sub

    ''' <summary>
    ''' Sends every segment of the document to Fusion for analysis (ProcessSegment 1), without
    ''' changing the document, then reports completion.
    ''' </summary>
    Public Sub FusionAnalyse()
        Dim Opened As Boolean
        Try
            ' If the options cannot be fetched, the failure is reported and the running flag is
            ' never set.
            GetAnalyseOptions()
        Catch ex As Exception
            Server.FusionServer.ProcessComplete(ptAnalyse, False, 123453, "Cannot retrieve Analyse Options from Fusion Translate: " + ex.Message)
            Exit Sub
        End Try

        AnalyseRunning = True
        Try
            ' Opened becomes True only when GetDocument had to open the file itself, so only such
            ' a document is closed afterwards, here without saving.
            Doc = GetDocument(FileName, Opened)
            ' The segment walk moves the selection. Saving and restoring it around the walk puts
            ' the user's selection back even if the walk throws.
            Util.SaveSelection()
            Try
                ProcessSegments(ptAnalyse)
            Finally
                Util.RestoreSelection()
            End Try
            ' Success is reported before a document opened for the job is closed.
            Server.FusionServer.ProcessComplete(ptAnalyse, True, 0, "")
            If Opened Then Doc.Close(False)
        Catch ex As Exception
            Server.FusionServer.ProcessComplete(ptAnalyse, False, 123455, ex.Message)
        Finally
            AnalyseRunning = False
            ' Clearing Doc keeps the module from holding the document between jobs.
            Doc = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Pretranslates the document: each segment Fusion has a translation for (ProcessSegment 2)
    ''' is tagged {0&gt;source&lt;}score{&gt;translation&lt;0}, then the document is saved under the
    ''' save-as name. Without a save-as name (quick pretranslation) the document is left unsaved.
    ''' </summary>
    Public Sub FusionTranslate()
        Dim Opened As Boolean
        Try
            GetTranslateOptions()
        Catch ex As Exception
            Server.FusionServer.ProcessComplete(ptTranslate, False, 123451, "Cannot retrieve Translation Options from Fusion Translate: " + ex.Message)
            Exit Sub
        End Try

        PreTranslateRunning = True
        Try
            Doc = GetDocument(FileName, Opened)
            ' The user is asked only when a save-as name exists. Otherwise the tagged result stays
            ' in the open, unsaved document.
            If SaveAsFileName <> "" Then ConfirmSave(msgTranslateConfirmSave)
            ProcessSegments(ptTranslate)
            Server.FusionServer.ProcessComplete(ptTranslate, True, 0, "")
            If SaveAsFileName <> "" Then
                SaveDocumentAs(SaveAsFileName)
                ' A document opened only for this job is closed after it is saved under the new
                ' name. With no save-as name it stays open.
                If Opened Then Doc.Close()
            End If
        Catch ex As Exception
            Server.FusionServer.ProcessComplete(ptTranslate, False, 123452, ex.Message)
        Finally
            PreTranslateRunning = False
            Doc = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Cleans up a translated document: each tagged segment goes to Fusion with its target
    ''' (ProcessSegment 3); when Fusion allows it, the tags, score and source are removed and the
    ''' target stays (KeepSource keeps the source before it, SourceBreak / TargetBreak end source /
    ''' target with a paragraph mark, UseColors keeps the colours). Guard tags are removed too. The
    ''' document is then saved under the save-as name.
    ''' </summary>
    Public Sub FusionCleanUp()
        Dim Opened As Boolean
        Dim aStory As Word.Range
        Try
            GetCleanUpOptions()
        Catch ex As Exception
            Server.FusionServer.ProcessComplete(ptCleanup, False, 123456, "Cannot retrieve Cleanup Options from Fusion Translate: " + ex.Message)
            Exit Sub
        End Try

        CleanupRunning = True
        Try
            Doc = GetDocument(FileName, Opened)
            ' Cleanup always asks, because without a save-as name it saves its result over the
            ' document itself.
            ConfirmSave(msgCleanupConfirmSave)
            ' CountTotal also resets CurrentBefore, so progress starts from zero.
            CountTotal()
            Cancel = False
            Main.PrepareSegment(False)
            Try
                ' StoryRanges gives the first story of each kind, and NextStoryRange follows the
                ' linked stories of that kind until it returns Nothing.
                For Each aStory In Doc.StoryRanges
                    Do While aStory IsNot Nothing And Not Cancel
                        CleanStory(aStory)
                        ' Advancing by each story's length keeps positions cumulative across
                        ' stories.
                        CurrentBefore += aStory.StoryLength
                        aStory = aStory.NextStoryRange
                    Loop
                Next
            Finally
                Main.PrepareSegment(True)
            End Try
            Server.FusionServer.ProcessComplete(ptCleanup, True, 0, "")
            ' Without a save-as name, the cleaned content replaces the document's current file.
            If SaveAsFileName <> "" Then SaveDocumentAs(SaveAsFileName) Else Doc.Save()
            If Opened Then Doc.Close()
        Catch ex As Exception
            Server.FusionServer.ProcessComplete(ptCleanup, False, 123457, ex.Message)
        Finally
            CleanupRunning = False
            Doc = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' The open document of that full name, else the document opened from the file (Opened).
    ''' </summary>
    Private Function GetDocument(ByVal aFileName As String, ByRef Opened As Boolean) As Word.Document
        ' Full paths are compared without regard to case. When a match is found, Opened is left
        ' untouched, so callers depend on its False default.
        Dim aDoc As Word.Document
        For Each aDoc In CurApp.Documents
            If StrComp(aDoc.FullName, aFileName, CompareMethod.Text) = 0 Then Return aDoc
        Next
        Opened = True
        Return CurApp.Documents.Open(aFileName)
    End Function

    ''' <summary>
    ''' A modified document is saved first if the user wants, since the result goes to another file.
    ''' </summary>
    Private Sub ConfirmSave(ByVal aMessage As String)
        ' Saved is False when there are unsaved changes.
        If Not Doc.Saved Then
            If MsgBox(aMessage, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, titleFusionInformation) = MsgBoxResult.Yes Then Doc.Save()
        End If
    End Sub

    ''' <summary>
    ''' Saves in the format of the file name's extension (Word document when unknown).
    ''' </summary>
    Private Sub SaveDocumentAs(ByVal aFileName As String)
        ' The extension is lower-cased first, so "Out.DOCX" saves as an XML document. Any other
        ' extension, or none, uses wdFormatDocument.
        Select Case LCase(Util.GetFileExtension(aFileName))
            Case ".docx"
                Doc.SaveAs(aFileName, Util.wdFormatXMLDocument)
            Case ".docm"
                Doc.SaveAs(aFileName, Util.wdFormatXMLDocumentMacroEnabled)
            Case ".rtf"
                Doc.SaveAs(aFileName, Util.wdFormatRTF)
            Case Else
                Doc.SaveAs(aFileName, Util.wdFormatDocument)
        End Select
    End Sub

    ''' <summary>
    ''' Progress runs over the characters of all stories: Current is the position reached, counted
    ''' from the start of the first story.
    ''' </summary>
    Private Sub CountTotal()
        Dim aStory As Word.Range
        ' Total sums StoryLength over the ranges that StoryRanges enumerates.
        Total = 0
        CurrentBefore = 0
        For Each aStory In Doc.StoryRanges
            Total += aStory.StoryLength
        Next
    End Sub

    ''' <summary>
    ''' Walks the segments of every story with the add-in's own segment search (guarded parts are
    ''' skipped, segments already tagged are left as they are) and sends each to Fusion.
    ''' PrepareSegment, around the walk, also makes the tag styles.
    ''' </summary>
    Private Sub ProcessSegments(ByVal Process As Integer)
        Dim aStory As Word.Range
        CountTotal()
        Cancel = False
        Main.PrepareSegment(False)
        Try
            For Each aStory In Doc.StoryRanges
                Do While aStory IsNot Nothing And Not Cancel
                    ' Selecting the story and collapsing the selection to its start gives the
                    ' segment search its starting point at the top of the story.
                    aStory.Select()
                    Util.GetCurSelection()
                    Util.CurSelection.Collapse(Word.WdCollapseDirection.wdCollapseStart)
                    Util.ReleaseSelection()
                    Do While Not Cancel AndAlso Main.FindNextSegment(True)
                        ' This is the cumulative progress position passed to the server.
                        Current = CurrentBefore + SegmentRange.End
                        ' Segments already inside tags are not sent again.
                        If Not SegmentInTags Then
                            ' Cleared before each call, so a segment the server gives no
                            ' translation for keeps an empty Translation and is not tagged.
                            Translation = ""
                            MatchScore = 0
                            Server.FusionServer.ProcessSegment(Process, Current, Total, Segment.RangeToFusion(SegmentRange), Translation, MatchScore, LCID, Cancel, CanClean)
                            ' Tagging happens only in the translate job and only for a non-empty
                            ' translation. TagSegment widens SegmentRange to end after the closing
                            ' tag.
                            If Process = ptTranslate And Translation <> "" Then TagSegment(SegmentRange)
                        End If
                        ' Collapsing to the end and selecting it moves the search past the segment
                        ' and any inserted tags, so the same text is not found again.
                        SegmentRange.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                        SegmentRange.Select()
                    Loop
                    CurrentBefore += aStory.StoryLength
                    aStory = aStory.NextStoryRange
                Loop
            Next
        Finally
            Main.PrepareSegment(True)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the segment into {0&gt;source&lt;}score{&gt;translation&lt;0}: tags in the tag style,
    ''' source hidden, translation coloured by its score. aRange ends after the closing tag.
    ''' </summary>
    Private Sub TagSegment(ByVal aRange As Word.Range)
        Dim StartPos As Integer = aRange.Start
        Dim EndPos As Integer = aRange.End
        Dim Middle As String = "<}" & CStr(MatchScore) & "{>"
        Dim aColor As Integer

        ' The text after the segment is inserted first so StartPos stays valid. Then "{0>" is
        ' inserted at the start, which shifts everything by 3, hence EndPos += 3. For example, a
        ' segment at 100..120 with score 85 and translation "Hallo" gives an open tag at 100..103,
        ' source 103..123, middle "<}85{>" 123..129, target 129..134 and close 134..137.
        SourceRange = aRange.Duplicate
        SourceRange.SetRange(EndPos, EndPos)
        SourceRange.Text = Middle & Translation & "<0}"
        SourceRange.SetRange(StartPos, StartPos)
        SourceRange.Text = "{0>"
        EndPos += 3

        openRange = aRange.Duplicate
        openRange.SetRange(StartPos, StartPos + 3)
        MiddleRange = aRange.Duplicate
        MiddleRange.SetRange(EndPos, EndPos + Len(Middle))
        TargetRange = aRange.Duplicate
        TargetRange.SetRange(MiddleRange.End, MiddleRange.End + Len(Translation))
        CloseRange = aRange.Duplicate
        CloseRange.SetRange(TargetRange.End, TargetRange.End + 3)
        SourceRange.SetRange(StartPos + 3, EndPos)
        Segment.FusionToRange(SourceRange, TargetRange, False)

        openRange.Style = Styles.TagStyle
        MiddleRange.Style = Styles.TagStyle
        CloseRange.Style = Styles.TagStyle
        ' Inserted text takes on the formatting next to it, so the target is explicitly unhidden
        ' while the source is hidden.
        TargetRange.Font.Hidden = False
        SourceRange.Font.Hidden = True
        If SourceColor <> -1 Then SourceRange.Font.Color = SourceColor
        ' A score of exactly 100 uses the exact-match colour; any other score uses the fuzzy
        ' colour, and -1 leaves the colour unchanged.
        If MatchScore = 100 Then aColor = ExactColor Else aColor = Fuzzycolor
        If aColor <> -1 Then TargetRange.Font.Color = aColor
        ' The caller collapses to this end, so all inserted text is skipped.
        aRange.SetRange(StartPos, CloseRange.End)
    End Sub

    ''' <summary>
    ''' Cleans the tagged segments and guards of one story, from its start. Each edit is made
    ''' from the end of the segment backwards, at the positions taken before it.
    ''' </summary>
    Private Sub CleanStory(ByVal aStory As Word.Range)
        Dim aRange As Word.Range = aStory.Duplicate
        Dim StartPos As Integer, EndPos As Integer, MiddleStart As Integer, MiddleEnd As Integer
        Dim Separator As String
        ' FindTags narrows aRange to the next tagged segment, from the open tag through the close
        ' tag, and the loop ends when it returns False.
        Do While Not Cancel AndAlso Segment.FindTags(aRange)
            StartPos = aRange.Start
            EndPos = aRange.End
            openRange = aRange.Duplicate
            openRange.SetRange(StartPos, StartPos + 3)
            CloseRange = aRange.Duplicate
            CloseRange.SetRange(EndPos - 3, EndPos)
            ' A segment whose open tag is in the guarded style loses only its two 3-character
            ' tags. The close tag is deleted first so the open tag's positions still hold, and the
            ' end moves back by 6.
            If StrComp(openRange.Style.NameLocal, Styles.TagStyleGuarded, vbTextCompare) = 0 Then
                CloseRange.Delete()
                openRange.Delete()
                EndPos -= 6
            Else
                MiddleRange = aRange.Duplicate
                ' A wildcard search inside the segment finds the "<}score{>" part between source
                ' and target.
                ClearRangeFind(MiddleRange)
                MiddleRange.Find.Text = Segment.MiddleTag
                MiddleRange.Find.MatchWildcards = True
                MiddleRange.Find.Execute()
                MiddleStart = MiddleRange.Start
                MiddleEnd = MiddleRange.End
                SourceRange = aRange.Duplicate
                SourceRange.SetRange(StartPos + 3, MiddleStart)
                TargetRange = aRange.Duplicate
                TargetRange.SetRange(MiddleEnd, EndPos - 3)
                ' Mid from the third character skips "<}", and Val reads up to the first
                ' non-digit, so "<}85{>" gives 85.
                OldScore = Val(Mid(MiddleRange.Text, 3))
                Current = CurrentBefore + EndPos
                Translation = Segment.RangeToFusion(TargetRange)
                ' The server receives the source and the current target, and answers by reference
                ' in Translation, OldScore, Cancel and CanClean.
                Server.FusionServer.ProcessSegment(ptCleanup, Current, Total, Segment.RangeToFusion(SourceRange), Translation, OldScore, LCID, Cancel, CanClean)
                If CanClean Then
                    Segment.RemoveObjectTags(SourceRange)
                    Segment.RemoveObjectTags(TargetRange)
                    ' Removing object tags can shift text, so positions are read again from the
                    ' ranges, which Word keeps up to date.
                    MiddleStart = MiddleRange.Start : MiddleEnd = MiddleRange.End : EndPos = CloseRange.End
                    If Not UseColors Then
                        TargetRange.Font.Color = Word.WdColor.wdColorAutomatic
                        SourceRange.Font.Color = Word.WdColor.wdColorAutomatic
                    End If
                    If KeepSource Then SourceRange.Font.Hidden = False
                    ' A paragraph mark (1 character) replacing the 3-character close tag moves the
                    ' end back 2; deleting the tag moves it back 3.
                    If TargetBreak Then
                        CloseRange.Text = vbCr
                        EndPos -= 2
                    Else
                        CloseRange.Delete()
                        EndPos -= 3
                    End If
                    ' Edits run from the close tag back to the open tag, so StartPos and
                    ' MiddleStart stay valid. With a 6-character middle and a space separator, the
                    ' end moves back 6 - 1 + 3 = 8.
                    If KeepSource Then
                        If SourceBreak Then Separator = vbCr Else Separator = " "
                        MiddleRange.SetRange(MiddleStart, MiddleEnd)
                        MiddleRange.Text = Separator
                        openRange.SetRange(StartPos, StartPos + 3)
                        openRange.Delete()
                        EndPos -= MiddleEnd - MiddleStart - Len(Separator) + 3
                    Else
                        ' The open tag, the hidden source and the middle are deleted together. For
                        ' example, 100..129 shortens the segment by 29.
                        openRange.SetRange(StartPos, MiddleEnd)
                        openRange.Delete()
                        EndPos -= MiddleEnd - StartPos
                    End If
                End If
            End If
            ' The next search starts at the cleaned segment's new end. When CanClean is False,
            ' EndPos is unchanged, so the tagged segment is skipped as it is.
            aRange = aStory.Duplicate
            aRange.SetRange(EndPos, aStory.StoryLength)
        Loop
    End Sub

End Module
