Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

Module Main
    ''' <summary>
    ''' Presentation being translated. It is found or opened by OpenPPFusion, passed to
    ''' IdentifyAllShapes and saved before its file is copied to make the target, and read again
    ''' whenever a segment's source span is fetched or written back.
    ''' </summary>
    Public sourcePP As PowerPoint.Presentation
    Public targetPP As PowerPoint.Presentation
    ''' <summary>
    ''' Raised once OpenPPFusion or OpenNewPresentation has both presentations in hand; the command
    ''' entry points call SetDocs while it is False and stop if that fails.
    ''' </summary>
    Public isSet As Boolean
    ''' <summary>
    ''' Busy flag set by SetBusy and cleared by SetReady around OpenShape, ExpandSegment,
    ''' ShrinkSegment and DoSearchFusionTranslate; IsBusy and IsReady report it.
    ''' </summary>
    Public NotReady As Boolean
    ''' <summary>
    ''' Score of the open segment. OpenSegmentPP fills it, DoOpenShape replaces it with the stored
    ''' score when the sentence group already has a translation, and it is written into the middle
    ''' marker and into tagTransScore.
    ''' </summary>
    Public score As Integer
    Public openType As Integer
    Public isCancel As Boolean
    ''' <summary>
    ''' Handed to the server's OpenSegmentPP and OpenSegment calls; nothing in this module reads or
    ''' assigns it directly.
    ''' </summary>
    Public FullCount As Integer
    ''' <summary>
    ''' True while the search position or the open segment is on a notes page. The searches switch
    ''' both windows to Notes Page or Normal view in step with it, and the closing, restoring,
    ''' expanding and shrinking routines reload it from tagCurInNotes.
    ''' </summary>
    Public isNotes As Boolean
    ''' <summary>
    ''' True when the position found by the last search is a table cell. The shape searches set it
    ''' before probing a table and clear it again when no cell of that table qualifies.
    ''' </summary>
    Public isTable As Boolean
    Public curSenIdx As Integer   ' Current sentence index inside the shape
    ''' <summary>
    ''' False during OpenSelection and True during OpenPrevious. GetTableShapeIndex reads it to push
    ''' the reported row down past selected cells below, and SetCurInfoInTags forces it False for
    ''' its own lookup so the tagged row is the top one.
    ''' </summary>
    Public DirectionReverse As Boolean
    ''' <summary>
    ''' Refreshed from the server through GetPPTSkipNotes at the start of each forward or backward
    ''' search; while True, notes pages are neither searched nor opened.
    ''' </summary>
    Public skipNotes As Boolean

    ''' <summary>
    ''' Returns the handle of the active Windows Forms form of this process as an Integer, or 0 when
    ''' none is active; every server call in this module receives this value.
    ''' </summary>
    Public Function GetActiveWindow() As Integer
        Return If(System.Windows.Forms.Form.ActiveForm Is Nothing, 0, System.Windows.Forms.Form.ActiveForm.Handle.ToInt32())
    End Function
    ''' <summary>
    ''' Blocks the calling thread for dwMilliseconds through the kernel32 Sleep export.
    ''' </summary>
    Public Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)

    ''' <summary>
    ''' Inserted just before the extension to name the target copy, so deck.pptx pairs with
    ''' deck_(FusionTranslation).pptx, and removed again to get back from a target name to its
    ''' source.
    ''' </summary>
    Public Const FusionSuffix As String = "_(FusionTranslation)"
    ''' <summary>
    ''' Colon-separated form of the three extensions that the open dialog filter also lists.
    ''' </summary>
    Public Const PowerpointSuffixes As String = ".ppt:.pptx:.pptm"
    Public SuffixesList As String()

    ' Constants for Xml Tags
    Public Const tagCurSlide = "{FusionTagCurrentSlide}"        ' Current Slide Index
    Public Const tagCurShape = "{FusionTagCurrentShape}"        ' Current Shape ID
    Public Const tagCurSubShape = "{FusionTagCurrentSubShape}"  ' Current SubShape ID (for shapes nested within graphic groups)
    Public Const tagCurParagraph = "{FusionTagCurrentParagraph}" ' DEPRECATED: Current Paragraph Index within the shape
    Public Const tagCurSentence = "{FusionTagCurrentSentence}"  ' Current Sentence Index within the shape
    Public Const tagCurNbrSentences = "{FusionTagCurrentNbrSentences}"  ' DEPRECATED: Number of sentences in the paragraph
    Public Const tagCurTGroupStart = "{FusionTagCurrentTGroupStart}"  ' Index of the first sentence in the bundle of translation
    ''' <summary>
    ''' ReplaceRefs copies tagCurTGroupStart into this tag when a segment closes.
    ''' </summary>
    Public Const tagPrevTGroupStart = "{FusionTagPreviousTGroupStart}"  ' Index of the first sentence in the bundle of translation
    Public Const tagCurInNotes = "{FusionTagCurrentIsNotes}"  ' Notes boolean
    Public Const tagCurRow = "{FusionTagCurrentRow}"  ' Row
    Public Const tagCurCol = "{FusionTagCurrentColumn}"  ' Column
    ''' <summary>
    ''' Each tagPrev* value is filled by ReplaceRefs from the matching tagCur* value just before the
    ''' current ones are deleted.
    ''' </summary>
    Public Const tagPrevSlide = "{FusionTagPreviousSlide}"      ' Previous Slide Index
    Public Const tagPrevShape = "{FusionTagPreviousShape}"      ' Previous Shape ID
    Public Const tagPrevSubShape = "{FusionTagPreviousSubShape}" ' Previous SubShape ID
    Public Const tagPrevParagraph = "{FusionTagPreviousParagraph}" ' DEPRECATED: Previous Paragraph Index within the shape
    Public Const tagPrevSentence = "{FusionTagPreviousSentence}"  ' Previous Sentence Index within the shape
    Public Const tagPrevInNotes = "{FusionTagPreviousIsNotes}"  ' Notes boolean
    Public Const tagLineBreaks = "{FusionTagLineBreaks}"        ' Line Breaks
    ''' <summary>
    ''' Removed from a slide by RestoreSlide and ClearSlideTags.
    ''' </summary>
    Public Const tagSlideMappingInfo = "{FusionTagSlideMappingInfo}" ' Slide Default Mapping Info
    Public Const tagSourceLang = "{FusionTagSourceLanguage}"    ' Source Language
    Public Const tagTargetLang = "{FusionTagTargetLanguage}"    ' Target Language
    Public Const tagBackColour = "{FusionTagBackgroundColour}"  ' Background
    Public Const tagWordWrap = "{FusionTagWordWrap}"            ' NoWrap
    Public Const tagObjType = "{FusionTagObjectType}"           ' Type of Office Object (shape, note shape, textbox shape, WordArt...)
    Public Const tagCurItem = "{FusionTagCurrentItem}"           ' Current Object Index inside the presentation
    Public Const tagTotItems = "{FusionTagTotalItems}"           ' Number of translatable objects inside the presentation
    Public Const tagTransScore = "{FusionTagTransScore}"           ' Translation Memory Score
    ''' <summary>
    ''' Used on every shape, group item and, before version 12, every table cell as the key that
    ''' pairs a source shape with its target counterpart and locates the selection within the slide.
    ''' </summary>
    Public Const tagShapeID = "{FusionTagShapeID}"              ' Team Cache Candidate Index

    Public Const slideShapeMarker As String = "SlideShape_"
    Public Const notesShapeMarker As String = "NotesShape_"

    ''' <summary>
    ''' Name given to the rectangle BoxParagraph draws, so UnBoxParagraph can find and delete it by
    ''' name.
    ''' </summary>
    Public Const hlBox As String = "FusionTextHighLightBox"
    ''' <summary>
    ''' Markers of an open segment. In the target text it reads openBalise, source, "&lt;}", score,
    ''' "{&gt;", translation, closeBalise, for example {0&gt;Hello.&lt;}85{&gt;Bonjour.&lt;0}.
    ''' GetSegmentRanges-based routines rely on this order.
    ''' </summary>
    Public Const openBalise As String = "{0>"
    Public Const closeBalise As String = "<0}"
    Public Const middleBalise As String = "<}*{>"
    ''' <summary>
    ''' Every marker is written in bold Courier New, coloured RGB(153,0,153), at this size in
    ''' points, so markers differ from the text around them.
    ''' </summary>
    Public Const sizeBalise As Integer = 12
    ''' <summary>
    ''' Values stored under tagCurInNotes; readers compare CInt of the tag with isInNotes, so any
    ''' other value counts as not in notes.
    ''' </summary>
    Public Const isInNotes As Integer = 1
    Public Const notInNotes As Integer = -1

    Public Const CleanPP = 3
    Public Const PreTrPP = 2
    Public Const AnalyPP = 1
    Public Const ManTranPP = 0

    ' Openning methods
    Public Const FROM_POWERPOINT As Integer = 2

    ' Type of objects addressed
    Public Const typePP = "PowerpointShape"
    Public Const typeXLChart = "EmbeddedChart"

    Public Const shapeFixSuffix = "_$FusSh"

    ' Error Messages
    Public Const msgTitleInformation As String = "Fusion Information Message"
    Public Const msgTitleError As String = "Fusion Error Message"
    Public Const msgTitleConfirmation As String = "Fusion Confirmation Message"

    Public Const msgTitleOpen = "Open Presentation For Translation"

    Public Const msgErrorOpeningPP = "Could not open the specified file." + vbCrLf + _
                                         "Please make sure the file is not damaged."
    Public Const msgErrorFindingOriginal = "Fusion could not find the original file." + vbCrLf + _
                                         "Please make sure the original and translated copy are located in the same folder."
    Public Const msgNoSlidesInPP = "The current presentation does not contain any slides!"
    Public Const msgErrorInSlideTags = "Some of the slide's tags used by Fusion have been damaged!" + vbCrLf + _
                                        "Please restore the slide using the 'RestoreSlide' method then translate the slide again."
    Public Const msgErrorInShapeTags = "Some of the shape's tags used by Fusion have been damaged!" + vbCrLf + _
                                        "Please restore the shape using the 'RestoreShape' method then translate the shape again."
    Public Const msgErrorGettingSentence = "There was a problem trying to retrieve the source or target sentences." + vbCrLf + _
                                            "Try restoring the slide using the 'RestoreSlide' function, then translate the slide again."
    Public Const msgConfirmRestoreShape = "'RestoreShape' cannot be undone, are you sure you want to proceed?"
    Public Const msgConfirmRestoreGroup = "The shape you have chosen to restore is part of a group." + vbCrLf + _
                                            "All the other shapes belonging to this group will be restored." + vbCrLf + _
                                            "Are you sure you want to proceed?"
    Public Const msgConfirmRestoreTable = "The shape you have chosen to restore is part of a table." + vbCrLf + _
                                            "The entire table will be restored." + vbCrLf + _
                                            "Are you sure you want to proceed?"

    Public Const msgErrorRestoreShapeNotFound = "Fusion was unable to find the target shape to restore." + vbCrLf + _
                                                "Please revert to an earlier ve4rsion of the document or try 'RestoreSlide'."

    Public Const msgConfirmRestoreSlide = "'RestoreSlide' cannot be undone, are you sure you want to proceed?"
    Public Const msgSelectShapeToRestore = "Please bring up the source document and select the shape you wish to restore."
    Public Const msgSelectSlideToRestore = "Please bring up the source document and select the slide you wish to restore."

    Public Const msgSegmentAlreadyOpen = "A segment is already open! Please close the segment first."
    Public Const msgNoSegmentOpen = "No segment is open!"
    Public Const msgNoSegmentToCopy = "No segment is open! Cannot copy source to target."
    Public Const msgCannotExpandEnd = "There are no further sentences in the shape." + vbCrLf + _
                                            "The segment cannot be expanded."
    Public Const msgCannotExpandTranslated = "The next segment already contains a translation." + vbCrLf + _
                                            "The segment cannot be expanded."
    Public Const msgCannotShrink = "The source does not contain multiple sentences." + vbCrLf + _
                                    "The segment cannot be shrunk."
    Public Const msgWrongViewType = "Fusion cannot work in this view." + vbCrLf + _
        "Please select either 'Normal View' to translate the presentation or 'Notes View' to translate the notes."
    Public Const msgNoDelimiterSource = "The last sentence in the source segment does not contain a sentence delimiter." + _
        "If you do not include a delimiter, the last sentence will effectively be merged with the following one." + _
        "To proceed click 'OK', or click 'Cancel' to modify the source"
    Public Const msgNoDelimiterTarget = "The last sentence in the target segment does not contain a sentence delimiter." + _
    "If you do not include a delimiter, the last sentence will effectively be merged with the following one." + _
    "To proceed click 'OK', or click 'Cancel' to modify the target"

    Public Const msgTargetPPClosed As String = "The target presentation seems to have been closed." + vbCrLf + _
                                                "Please reopen the presentation using the 'Open for Fusion' method."
    Public Const msgFusionNotRunning As String = "Fusion is not runnning!" + vbCrLf + _
                                                "Launch Fusion from your start menu or the desktop shortcut."
    Public Const msgContactSupport As String = "Please contact Fusion Support for more information."
    Public Const msgCannotCloseEmptySource As String = "The source text is empty! Please restore the source text " + _
                                                    "so that it contains at least one word."
    Public Const msgTextCannotBeFound As String = "Fusion could not find the text to be replaced." + vbCrLf + _
                                            "The translation has not been modified."

    Public Const msgExpandNotOpen As String = "No segment is open. Nothing to expand!"
    Public Const msgShrinkNotOpen As String = "No segment is open. Nothing to shrink!"
    Public Const msgShrinkNoSourceSentence As String = "Shrinking the segment will result in the sentence being shrunk and " + _
    "the following one being grouped together. This is due to the shrunk sentence and the following SOURCE sentence not being separated by a valid delimiter." & vbCrLf & vbCrLf & _
    "Click OK to proceed, or cancel and modify the segment before caliing 'Shrink'"
    Public Const msgShrinkNoTargetSentence As String = "Shrinking the segment will result in the sentence being shrunk and " + _
    "the following one being grouped together. This is due to the shrunk sentence and the following TARGET sentence not being separated by a valid delimiter." & vbCrLf & vbCrLf & _
    "Click OK to proceed, or cancel and modify the segment before caliing 'Shrink'"

    Public Const msgAnalyseSegmentOpen As String = "A segment is currently open for translation." & vbCrLf & _
        "Please close the segment before launching the Analyse function."
    Public Const msgPreTranSegmentOpen As String = "A segment is currently open for translation." & vbCrLf & _
        "Please close the segment before launching the Pretranslate function."
    Public Const msgCleanupSegmentOpen As String = "A segment is currently open for translation." & vbCrLf & _
        "Please close the segment before launching the Cleanup function."
    Public Const msgCleanUpTargetNotFound As String = "The translated presentation could not be found!" & vbCrLf & _
        "The presentation was not cleaned."
    Public Const msgCleanUpSourceNotFound As String = "The source presentation could not be found!" & vbCrLf & _
        "The presentation was not cleaned."
    Public Const msgPreTranOverwrite As String = "A translated document already exists for the file. " & _
        "If you proceed, the translated document will be overwritten." & vbCrLf & vbCrLf & _
        "Are you sure you want to proceed with the Pretranslation?"
    Public Const msgProcessFusionFile As String = "The file you are trying to process appears to be a non-cleaned translation file." & vbCrLf & vbCrLf & _
        "Please select another file."
    Public Const msgProcessNoFile As String = "This command is not available because no workbook is open!"

    Public Const msgCannotAddEmptySource = "Source text is empty! Cannot proceed with 'AddAsNewTranslation'."
    Public Const msgCannotAddEmptyTarget = "Target text is empty! Cannot proceed with 'AddAsNewTranslation'."

    ''' <summary>
    ''' Lets the user pick a single presentation through the Office open dialog and passes its path
    ''' to OpenPPFusion. It returns quietly when IsFusionRunning(False) fails or the dialog is
    ''' cancelled, because SelectedItems is then empty and strFile keeps its initial value.
    ''' </summary>
    Public Sub OpenPPFusionManual()
        Dim strFile As String = ""
        Dim fdFusFile As Microsoft.Office.Core.FileDialog

        If Not IsFusionRunning(False) Then Exit Sub

        fdFusFile = curApp.FileDialog(MsoFileDialogType.msoFileDialogOpen)
        fdFusFile.Title = msgTitleOpen
        fdFusFile.AllowMultiSelect = False
        fdFusFile.Filters.Clear()
        ' One filter at position 1 limits the dialog to presentation files; with AllowMultiSelect
        ' False, SelectedItems holds at most one path.
        fdFusFile.Filters.Add("Presentations", "*.ppt; *.pptx; *.pptm", 1)
        fdFusFile.Show()

        If fdFusFile.SelectedItems.Count = 1 Then strFile = fdFusFile.SelectedItems.Item(1)
        fdFusFile = Nothing

        If strFile = "" Then Exit Sub
        OpenPPFusion(strFile)
    End Sub

    ' This code is called during the openning of a presentation kickstarted from the menu in Powerpoint
    Public Sub OpenPPFusion(ByVal strName As String)
        Dim strPacName As String
        Dim strFileType As String
        Dim isFusFile As Boolean
        Dim oPresentations As Microsoft.Office.Interop.PowerPoint.Presentations

        'Set the strPacName depending on whether the strName parameter corrsponds to the source or target lanG. file
        strPacName = strName

        ' The extension returned here is the text the suffix is inserted in front of, or removed
        ' from in front of, to derive the other file name of the pair.
        strFileType = GetFileExtension(strPacName)

        ' Both branches below end with strPacName holding the source path and strName the target
        ' path, whichever of the two the user chose.
        isFusFile = IsFileFusion(strPacName)

        ' Replace with start 1 and count 1 changes only the first case-insensitive match. Given
        ' deck_(FusionTranslation).pptx the first branch yields deck.pptx as source; given
        ' deck.pptx the second branch yields deck_(FusionTranslation).pptx as target.
        If isFusFile Then
            'strName is the translated presentation, so we extract the source file
            strName = strPacName
            strPacName = Replace(strName, FusionSuffix + strFileType, strFileType, 1, 1, CompareMethod.Text)
        Else
            'strName is the source presentation, so we add the Fusion suffix to get the translated file
            strName = Replace(strPacName, strFileType, FusionSuffix + strFileType, 1, 1, CompareMethod.Text)
        End If

        ' The source file must exist in every case; a missing target is created from it further
        ' down instead of being reported.
        If Not System.IO.File.Exists(strPacName) Then
            MsgBox(msgErrorFindingOriginal, MsgBoxStyle.Critical, msgTitleError)
            Exit Sub
        End If

        ' The Presentations collection is released in the Finally block whichever Exit Sub ends
        ' the nested tries.
        oPresentations = curApp.Presentations
        Try
            ' When the target file exists, both files are reused: GetPresentation returns an
            ' already open presentation or Nothing, and only on Nothing is the file opened
            ' read-write, titled and with a window.
            If System.IO.File.Exists(strName) Then
                Try
                    sourcePP = GetPresentation(strPacName)
                    If sourcePP Is Nothing Then sourcePP = oPresentations.Open(strPacName, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
                Catch e As Exception
                    MsgBox(msgErrorFindingOriginal, MsgBoxStyle.Critical, msgTitleError)
                    Exit Sub
                End Try

                Try
                    targetPP = GetPresentation(strName)
                    If targetPP Is Nothing Then targetPP = oPresentations.Open(strName, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
                    ' isSet is raised only after the source and target are both available.
                    isSet = True
                Catch e As Exception
                    MsgBox(msgErrorOpeningPP, MsgBoxStyle.Critical, msgTitleError)
                    Exit Sub
                End Try
            Else
                Try
                    sourcePP = GetPresentation(strPacName)
                    If sourcePP Is Nothing Then sourcePP = oPresentations.Open(strPacName, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
                Catch e As Exception
                    MsgBox(msgErrorFindingOriginal, MsgBoxStyle.Critical, msgTitleError)
                    Exit Sub
                End Try

                Try
                    ' With no target on disk, OpenNewPresentation builds it from the source file
                    ' and sets targetPP and isSet itself.
                    Call OpenNewPresentation(strPacName, strName)
                Catch ex As Exception
                    MsgBox(msgErrorOpeningPP, MsgBoxStyle.Critical, msgTitleError)
                    Exit Sub
                End Try
            End If
        Finally
            ReleaseObject(oPresentations)
        End Try

        ' Runs after the pair is set because the resulting SourceLang is written into targetPP's
        ' tags; GetSegmentationOptions then receives the same language.
        Call GetSourceLanguage()
        targetPP.Tags.Add(tagSourceLang, SourceLang)
        targetPP.Tags.Add(tagTargetLang, -1)

        Call GetSegmentationOptions(SourceLang)
        ' Saving writes the language tags into the target file.
        targetPP.Save()

        ' Val reads the leading number of the version string, so "16.0" gives 16 and passes the
        ' test.
        If Val(curApp.Version) >= 12 Then AddinModule.CurrentInstance.rtFusion.Activate()
    End Sub

    ''' <summary>
    ''' Creates the target as a file copy of the source. IdentifyAllShapes runs and the source is
    ''' saved before File.Copy, so whatever it changed in the source is also in the copy, which the
    ''' tagShapeID comparisons between the two presentations rely on. The copy overwrites any file
    ''' already at pairName, and the row and column tags start at -1.
    ''' </summary>
    Public Sub OpenNewPresentation(ByVal fileName As String, ByVal pairName As String)
        Dim oPresentations As Microsoft.Office.Interop.PowerPoint.Presentations

        IdentifyAllShapes(sourcePP)
        sourcePP.Save()

        System.IO.File.Copy(fileName, pairName, True)

        oPresentations = curApp.Presentations
        Try
            targetPP = oPresentations.Open(pairName, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
        Finally
            ReleaseObject(oPresentations)
        End Try
        targetPP.Tags.Add(tagCurRow, -1)
        targetPP.Tags.Add(tagCurCol, -1)
        isSet = True
    End Sub

    ''' <summary>
    ''' Moves back to the previous valid sentence and opens it as a segment. Depending on the
    ''' selection type it either searches earlier shapes with GetPreviousShape or, when the caret is
    ''' inside text, works within that text; it then steps the sentence index down until
    ''' isSegmentValid accepts one, jumping back to findSegment to search earlier shapes when
    ''' sentence 1 fails. getTranslation is passed on to OpenShape.
    ''' </summary>
    Public Sub OpenPrevious(ByVal getTranslation As Boolean)
        Dim sentenceRng As Microsoft.Office.Interop.PowerPoint.TextRange
        Dim tableTextRng As Microsoft.Office.Interop.PowerPoint.TextRange
        Dim shapeRow As Integer
        Dim shapeCol As Integer

        Dim curTable As Microsoft.Office.Interop.PowerPoint.Table

        Dim slideIndex As Integer
        Dim shapeIndex As Integer
        Dim subShapeIndex As Integer

        If Not DisplayTargetPP() Then Exit Sub

        ' SetNotes runs before any search so isNotes matches the active view; it may switch both
        ' windows to Notes Page view.
        Call SetNotes()

        ' Get whether the presentation can skip notes or not
        FusionServer = GetFusionServerNoCreate()
        ' skipNotes is taken from the server on every call, so a changed setting applies to the
        ' next search.
        FusionServer.GetPPTSkipNotes(skipNotes)

        ' Makes GetTableShapeIndex report the lowest matching row, since the backward search
        ' continues upward from there.
        DirectionReverse = True

        Call GetCurWindow()
        Call GetCurSelection()

        Try

            ' Slide and shape positions of the current selection are the starting point;
            ' GetShapeIndex leaves both shape outputs at -1 when it cannot match the selection.
            slideIndex = curSel.SlideRange(1).SlideIndex

            Call GetShapeIndex(shapeIndex, subShapeIndex)

' Re-entered from the sentence loop below once the caret has been put at character 1, so the
' start-of-text tests then send the search to earlier shapes.
findSegment:
            Select Case curSel.Type
                Case PowerPoint.PpSelectionType.ppSelectionNone
                    If Not GetPreviousShape(slideIndex, shapeIndex, subShapeIndex) Then
                        ShowInStatusBar("Reached beginning of the presentation!")
                        Exit Sub
                    End If

                Case PowerPoint.PpSelectionType.ppSelectionShapes
                    If Not GetPreviousShape(slideIndex, shapeIndex, subShapeIndex) Then
                        ShowInStatusBar("Reached beginning of the presentation!")
                        Exit Sub
                    End If

                Case PowerPoint.PpSelectionType.ppSelectionSlides
                    If Not GetPreviousShape(slideIndex, shapeIndex, subShapeIndex) Then
                        ShowInStatusBar("Reached beginning of the presentation!")
                        Exit Sub
                    End If

                Case PowerPoint.PpSelectionType.ppSelectionText
                    ' Text in the notes pane is ignored while notes are skipped, and the search
                    ' moves on to earlier shapes.
                    If skipNotes And isNotes Then
                        If Not GetPreviousShape(slideIndex, shapeIndex, subShapeIndex) Then
                            ShowInStatusBar("Reached beginning of the presentation!")
                            Exit Sub
                        End If
                    Else
                        If (curSel.ShapeRange(1).Type = MsoShapeType.msoGroup) Or curSel.ShapeRange(1).HasTextFrame Then
                            isTable = False

                            ' Caret at the first character means nothing earlier remains in this
                            ' text, so the position moves to the previous group item, or to the
                            ' previous main shape when the text is not grouped (-1) or is the
                            ' first item. Example: group item 3 becomes item 2; item 1 becomes
                            ' shape index minus one with subShapeIndex -1.
                            If curSel.TextRange.Start <= 1 Then
                                If subShapeIndex = -1 Then
                                    shapeIndex = shapeIndex - 1
                                ElseIf subShapeIndex <= 1 Then
                                    subShapeIndex = -1
                                    shapeIndex = shapeIndex - 1
                                Else
                                    subShapeIndex = subShapeIndex - 1
                                End If

                                If Not GetPreviousShape(slideIndex, shapeIndex, subShapeIndex) Then
                                    ShowInStatusBar("Reached beginning of the presentation!")
                                    Exit Sub
                                End If
                            Else
                                ' Otherwise the selection is collapsed to its start so the
                                ' sentence index below is measured from the caret, and curSel is
                                ' read again from the window after the new selection.
                                curSel.TextRange.Characters(1, 0).Select()
                                curSel = curWindow.Selection
                            End If
                        ElseIf curSel.ShapeRange(1).HasTable Then
                            isTable = True

                            ' Row and column of the selected cell; before version 12 the cell's
                            ' text is reached through the selection's parent instead of through
                            ' Table.Cell.
                            Call GetTableShapeIndex(shapeRow, shapeCol)

                            If Val(curApp.Version) >= 12 Then
                                tableTextRng = curSel.ShapeRange(1).Table.Cell(shapeRow, shapeCol).Shape.TextFrame.TextRange
                            Else
                                tableTextRng = curSel.TextRange.Parent.TextRange
                            End If

                            ' At the start of a cell, earlier cells of the same table are tried
                            ' first. Passing the current cell as both start and lastRow/lastCol
                            ' makes GetTablePrevValidShape skip that cell, because its first visit
                            ' compares the cell with itself; only when no earlier cell qualifies
                            ' does the search leave the table.
                            If curSel.TextRange.Start <= 1 Then
                                curTable = curSel.ShapeRange(1).Table

                                ' First, check to find if there are previous cells inside the current shape
                                If Not GetTablePrevValidShape(curTable, shapeRow, shapeCol, shapeRow, shapeCol) Then
                                    ' No valid shape found inside the table, so we move up one shape
                                    isTable = False
                                    shapeIndex = shapeIndex - 1

                                    ' shapeRow and shapeCol are 0 here, as GetTablePrevValidShape
                                    ' leaves them on failure, which GetTablePrevValidShape reads
                                    ' as the last row and column for the next table met.
                                    If Not GetPreviousShape(slideIndex, shapeIndex, subShapeIndex, shapeRow, shapeCol) Then
                                        ShowInStatusBar("Reached beginning of the presentation!")
                                        Exit Sub
                                    End If
                                End If
                            Else
                                curSel.TextRange.Characters(1, 0).Select()
                                curSel = curWindow.Selection
                            End If
                        End If
                    End If
            End Select

            ' The text to measure is the selected cell's text from version 12 onward, and
            ' otherwise the whole text of the frame that owns the selection.
            If (Val(curApp.Version) >= 12) And (curSel.ShapeRange(1).HasTable) Then
                Call GetTableShapeIndex(shapeRow, shapeCol)
                tableTextRng = curSel.ShapeRange(1).Table.Cell(shapeRow, shapeCol).Shape.TextFrame.TextRange
            Else
                tableTextRng = curSel.TextRange.Parent.TextRange
            End If

            ' GetSentenceIndex derives the index from the text before the caret, and GetSentence
            ' returns that sentence of the shape or cell text.
            curSenIdx = GetSentenceIndex()
            sentenceRng = GetSentence(tableTextRng, curSenIdx)

            ' Walks backward while the sentence fails isSegmentValid, moving the caret to each
            ' sentence start. Example: caret in sentence 3 with sentences 3 and 2 invalid: the
            ' index drops to 2, then 1, and sentence 1 is opened if valid; if sentence 1 also
            ' fails, the caret goes to character 1 and findSegment searches the shapes before.
            Do Until isSegmentValid(sentenceRng.Text)
                If curSenIdx > 1 Then
                    curSenIdx = curSenIdx - 1
                    sentenceRng = GetSentence(tableTextRng, curSenIdx)
                    tableTextRng.Characters(sentenceRng.Start, 0).Select()
                Else
                    tableTextRng.Characters(1, 0).Select()
                    GoTo findSegment
                End If
            Loop

            ' OpenShape reads the position from the selection, so it runs while the caret sits at
            ' the chosen sentence; Finally releases the selection and window on every exit.
            Call OpenShape(getTranslation)
        Finally
            Call ReleaseSelection()
            Call ReleaseWindow()
        End Try
    End Sub

    ''' <summary>
    ''' Forward counterpart of OpenPrevious. From the caret or selection it finds the next valid
    ''' sentence, calling GetNextShape to move through later shapes, group items, table cells and
    ''' notes when the current text is used up, and opens it with OpenShape. getTranslation decides
    ''' whether the server's suggestion is inserted.
    ''' </summary>
    Public Sub OpenSelection(ByVal getTranslation As Boolean)
        Dim nbrSentences As Integer
        Dim hasOneSentence As Boolean
        Dim sentenceRng As Microsoft.Office.Interop.PowerPoint.TextRange
        Dim shapeIndex As Integer
        Dim subShapeIndex As Integer
        Dim curTable As Microsoft.Office.Interop.PowerPoint.Table
        Dim shapeRow As Integer
        Dim shapeCol As Integer
        Dim tableTextRng As Microsoft.Office.Interop.PowerPoint.TextRange
        Dim slideIndex As Integer

        If Not DisplayTargetPP() Then Exit Sub

        Call GetCurWindow()
        Call GetCurSelection()

        Try
            ' Only Normal and Notes Page views are searched; any other view ends the call with a
            ' message before anything changes.
            If (curWindow.ViewType <> PowerPoint.PpViewType.ppViewNormal) And (curWindow.ViewType <> PowerPoint.PpViewType.ppViewNotesPage) Then
                MsgBox(msgWrongViewType, MsgBoxStyle.Exclamation, msgTitleInformation)
                Exit Sub
            End If

            Call SetNotes()

            ' Get whether the presentation can skip notes or not
            FusionServer = GetFusionServerNoCreate()
            FusionServer.GetPPTSkipNotes(skipNotes)

            DirectionReverse = False

            slideIndex = curSel.SlideRange(1).SlideIndex

            Call GetShapeIndex(shapeIndex, subShapeIndex)

findSegment:
            ' This Select reads the live window selection, so after the jump from the loop below
            ' it sees the caret placed past the end of the text.
            Select Case curWindow.Selection.Type
                Case PowerPoint.PpSelectionType.ppSelectionNone
                    If Not GetNextShape(slideIndex, shapeIndex, subShapeIndex) Then
                        ShowInStatusBar("Reached bottom of the document!")
                        Exit Sub
                    End If

                Case PowerPoint.PpSelectionType.ppSelectionShapes
                    If Not GetNextShape(slideIndex, shapeIndex, subShapeIndex) Then
                        ShowInStatusBar("Reached bottom of the document!")
                        Exit Sub
                    End If

                Case PowerPoint.PpSelectionType.ppSelectionSlides
                    If Not GetNextShape(slideIndex, shapeIndex, subShapeIndex) Then
                        ShowInStatusBar("Reached bottom of the document!")
                        Exit Sub
                    End If

                Case PowerPoint.PpSelectionType.ppSelectionText
                    If skipNotes And isNotes Then
                        If Not GetNextShape(slideIndex, shapeIndex, subShapeIndex) Then
                            ShowInStatusBar("Reached bottom of the document!")
                            Exit Sub
                        End If
                    Else
                        If (curSel.ShapeRange(1).Type = MsoShapeType.msoGroup) Or curSel.ShapeRange(1).HasTextFrame Then
                            isTable = False

                            tableTextRng = curSel.TextRange.Parent.TextRange

                            ' The text is used up when the selection lies past the last paragraph
                            ' (GetParagraphIndex returns Count + 1 then) or the sentence index
                            ' exceeds the sentence count. The count is lowered by one when
                            ' NbrOfSentencesInRange sets its flag, the same adjustment applied
                            ' wherever sentences are counted here.
                            nbrSentences = NbrOfSentencesInRange(tableTextRng, hasOneSentence)
                            If hasOneSentence Then nbrSentences = nbrSentences - 1
                            If (tableTextRng.Paragraphs(-1, -1).Count < GetParagraphIndex()) Or (GetSentenceIndex() > nbrSentences) Then
                                ' A used-up text moves the position to the next main shape when it
                                ' is not grouped (-1), otherwise to the next group item; an item
                                ' index past the group's end makes GetNextShapeOnSlide skip the
                                ' group and continue with the following shape.
                                If subShapeIndex = -1 Then
                                    shapeIndex = shapeIndex + 1
                                Else
                                    subShapeIndex = subShapeIndex + 1
                                End If

                                If Not GetNextShape(slideIndex, shapeIndex, subShapeIndex) Then
                                    ShowInStatusBar("Reached bottom of the document!")
                                    Exit Sub
                                End If
                            Else
                                ' Collapses a non-empty selection to its first character so the
                                ' sentence index comes from the caret.
                                If curSel.TextRange.Length >= 1 Then
                                    curSel.TextRange.Characters(1, 0).Select()
                                    curSel = curWindow.Selection
                                End If
                            End If
                        ElseIf (curSel.ShapeRange(1).Type = MsoShapeType.msoTable) Or curSel.ShapeRange(1).HasTable Then
                            isTable = True

                            Call GetTableShapeIndex(shapeRow, shapeCol)

                            If Val(curApp.Version) >= 12 Then
                                tableTextRng = curSel.ShapeRange(1).Table.Cell(shapeRow, shapeCol).Shape.TextFrame.TextRange
                            Else
                                tableTextRng = curSel.TextRange.Parent.TextRange
                            End If

                            nbrSentences = NbrOfSentencesInRange(tableTextRng, hasOneSentence)
                            If hasOneSentence Then nbrSentences = nbrSentences - 1
                            ' For a used-up cell, later cells of this table are tried first, with
                            ' the current cell passed as lastRow/lastCol so it is skipped on the
                            ' first comparison.
                            If (tableTextRng.Paragraphs(-1, -1).Count < GetParagraphIndex()) Or (GetSentenceIndex() > nbrSentences) Then

                                ' There is no more text in the Table, so we check to find next text inside other cells
                                curTable = curSel.ShapeRange(1).Table
                                ' When no later cell qualifies, GetTableNextValidShape leaves
                                ' shapeRow and shapeCol at 1 and the search moves to the next main
                                ' shape. When one is found, GetNextShape is still called with the
                                ' same shape index and the found cell, which selects that cell
                                ' again.
                                If Not GetTableNextValidShape(curTable, shapeRow, shapeCol, shapeRow, shapeCol) Then
                                    isTable = False
                                    ' No valid shape found inside the table, so we move down one shape
                                    shapeIndex = shapeIndex + 1
                                End If

                                If Not GetNextShape(slideIndex, shapeIndex, subShapeIndex, shapeRow, shapeCol) Then
                                    ShowInStatusBar("Reached bottom of the document!")
                                    Exit Sub
                                End If
                            Else
                                If curSel.TextRange.Length >= 1 Then
                                    curSel.TextRange.Characters(1, 0).Select()
                                    curSel = curWindow.Selection
                                End If
                            End If
                        End If
                    End If
            End Select

            If (Val(curApp.Version) >= 12) And (curSel.ShapeRange(1).HasTable) Then
                Call GetTableShapeIndex(shapeRow, shapeCol)
                tableTextRng = curSel.ShapeRange(1).Table.Cell(shapeRow, shapeCol).Shape.TextFrame.TextRange
            Else
                tableTextRng = curSel.TextRange.Parent.TextRange
            End If

            ' nbrSentences bounds the forward walk below.
            nbrSentences = NbrOfSentencesInRange(tableTextRng, hasOneSentence)
            If hasOneSentence Then nbrSentences = nbrSentences - 1
            curSenIdx = GetSentenceIndex()
            sentenceRng = GetSentence(tableTextRng, curSenIdx)

            ' Steps forward until a sentence passes isSegmentValid. After the last sentence the
            ' caret goes past the end of the text and the search restarts at findSegment, which
            ' then moves on past this text.
            Do Until isSegmentValid(sentenceRng.Text)
                If curSenIdx < nbrSentences Then
                    curSenIdx = curSenIdx + 1
                    sentenceRng = GetSentence(tableTextRng, curSenIdx)
                    tableTextRng.Characters(sentenceRng.Start, 0).Select()
                Else
                    tableTextRng.Characters(tableTextRng.Length + 1, 0).Select()
                    GoTo findSegment
                End If
            Loop

            Call OpenShape(getTranslation)
        Finally
            Call ReleaseSelection()
            Call ReleaseWindow()
        End Try
    End Sub

    ' Gets next non-empty, valid shape. in case notes are not being skipped, each visited shape is shown
    Public Function GetNextShape(ByRef slIdx As Integer, ByRef mainShIdx As Integer, ByRef subShIdx As Integer, Optional iRow As Integer = 1, Optional iCol As Integer = 1) As Boolean
        ' Tries slides in order from slIdx. After each attempt slIdx is incremented and the shape
        ' index, group item and cell are reset to 1, -1 and 1,1, so only the first slide searched
        ' uses the caller's position. slIdx is ByRef and is also incremented after the successful
        ' attempt, so on return it is one past the slide where the hit was found.
        Dim isFound As Boolean = False

        While (Not isFound) And slIdx <= targetPP.Slides.Count
            ' The target window shows each slide before it is searched.
            targetPP.Windows(1).View.GotoSlide(slIdx)

            ' The main search is not over yet, looking for non-notes shapes
            isFound = GetNextShapeOnSlide(slIdx, mainShIdx, subShIdx, iRow, iCol)
            ' A failed search that began on the notes page means this slide's notes are done, so
            ' both windows go back to Normal view and the next slide starts with its main shapes.
            If Not isFound And isNotes Then
                ' The main shape considered the notes after the shape, so we start searching from the next slide
                isNotes = False
                sourcePP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNormal
                targetPP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNormal
            End If
            slIdx = slIdx + 1
            mainShIdx = 1
            subShIdx = -1
            iRow = 1
            iCol = 1
        End While

        Return isFound
    End Function

    ''' <summary>
    ''' Walks slides backward from slIdx; the arguments are ByVal, so the caller's indexes are not
    ''' changed. When a search that started in the notes fails, the same slide is searched again
    ''' from its last main shape in Normal view; otherwise the previous slide is tried from its last
    ''' shape, e.g. a miss on slide 4 continues on slide 3 at Shapes.Count of slide 3. It stops
    ''' below slide 1.
    ''' </summary>
    Public Function GetPreviousShape(ByVal slIdx As Integer, ByVal mainShIdx As Integer, ByVal subShIdx As Integer, Optional iRow As Integer = 0, Optional iCol As Integer = 0) As Boolean
        Dim isFound As Boolean = False

        While (Not isFound) And slIdx > 0
            targetPP.Windows(1).View.GotoSlide(slIdx)

            ' The main search is not over yet, looking for non-notes shapes
            isFound = GetPrevShapeOnSlide(slIdx, mainShIdx, subShIdx, iRow, iCol)
            If Not isFound And isNotes Then
                ' The notes were searched without success, so we continue with the shapes of the slide
                isNotes = False
                sourcePP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNormal
                targetPP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNormal
                mainShIdx = targetPP.Slides(slIdx).Shapes.Count
            Else
                slIdx = slIdx - 1
                If slIdx > 0 Then mainShIdx = targetPP.Slides(slIdx).Shapes.Count
                subShIdx = -1
            End If
        End While

        Return isFound
    End Function

    ''' <summary>
    ''' Searches one slide forward from mainShIdx. A table at the start index is resumed from
    ''' iRow/iCol; then each main shape is checked in turn, groups from subShIdx, text frames by
    ''' their text and tables cell by cell; finally, when the search is on the slide and notes are
    ''' not skipped, the notes page shapes are scanned from the first. A hit selects the text with
    ''' the caret at its start; notes hits switch both windows to Notes Page view and set isNotes.
    ''' </summary>
    Public Function GetNextShapeOnSlide(ByRef slIdx As Integer, ByRef mainShIdx As Integer, ByRef subShIdx As Integer, Optional iRow As Integer = 1, Optional iCol As Integer = 1) As Boolean
        Dim isFound As Boolean = False
        Dim shpCount As Integer
        Dim curShapeRng As PowerPoint.Shape
        Dim slCount As Integer
        Dim groupItemIdx As Integer
        Dim curTable As Microsoft.Office.Interop.PowerPoint.Table

        FusionServer = GetFusionServerNoCreate()

        ' When the search is already on the notes page, the same loop below scans the notes
        ' shapes, or nothing at all when skipNotes is set.
        If isNotes Then
            If skipNotes Then GoTo returnGetShapeType
            shpCount = targetPP.Slides(slIdx).NotesPage(1).Shapes.Count
        Else
            shpCount = targetPP.Slides(slIdx).Shapes.Count
        End If

        ' The start shape is probed for a table separately because the search may resume inside a
        ' table at iRow/iCol; a start index beyond the shape count means the main shapes of this
        ' slide are done.
        If mainShIdx <= shpCount Then
            If isNotes Then
                If (targetPP.Slides(slIdx).NotesPage(1).Shapes(mainShIdx).Type = MsoShapeType.msoTable) Or targetPP.Slides(slIdx).NotesPage(1).Shapes(mainShIdx).HasTable Then
                    isTable = True
                Else
                    isTable = False
                End If
            Else
                If (targetPP.Slides(slIdx).Shapes(mainShIdx).Type = MsoShapeType.msoTable) Or targetPP.Slides(slIdx).Shapes(mainShIdx).HasTable Then
                    isTable = True
                Else
                    isTable = False
                End If
            End If
        Else
            isTable = False
        End If

        If isTable Then
            If isNotes Then
                curTable = targetPP.Slides(slIdx).NotesPage(1).Shapes(mainShIdx).Table
            Else
                curTable = targetPP.Slides(slIdx).Shapes(mainShIdx).Table
            End If

            ' No lastRow/lastCol is passed, so the cell at iRow/iCol itself is eligible.
            If GetTableNextValidShape(curTable, iRow, iCol) Then
                isFound = True
                Call SetNotes()
                GoTo returnGetShapeType
            Else
                isTable = False
            End If
        End If

        For slCount = mainShIdx To shpCount
            If isNotes Then
                curShapeRng = targetPP.Slides(slIdx).NotesPage(1).Shapes(slCount)
            Else
                curShapeRng = targetPP.Slides(slIdx).Shapes(slCount)
            End If

            If curShapeRng.Type = MsoShapeType.msoGroup Then
                ' A group is entered at subShIdx, or at its first item when subShIdx is -1; after
                ' each shape subShIdx goes back to -1, so later groups start at item 1.
                If subShIdx < 1 Then subShIdx = 1
                For groupItemIdx = subShIdx To curShapeRng.GroupItems.Count
                    If curShapeRng.GroupItems(groupItemIdx).HasTextFrame = MsoTriState.msoTrue Then
                        If curShapeRng.GroupItems(groupItemIdx).TextFrame.HasText = MsoTriState.msoTrue Then
                            If isSegmentValid(curShapeRng.GroupItems(groupItemIdx).TextFrame.TextRange.Text) Then
                                sourcePP.Windows(1).View.GotoSlide(slIdx)
                                targetPP.Windows(1).View.GotoSlide(slIdx)

                                ' Selecting the item and then an empty range at character 1 leaves
                                ' the caret at the start of its text, where GetSentenceIndex
                                ' counts zero sentences before it.
                                curShapeRng.GroupItems(groupItemIdx).Select(MsoTriState.msoTrue)
                                curShapeRng.GroupItems(groupItemIdx).TextFrame.TextRange.Characters(1, 0).Select()

                                isFound = True
                                Call SetNotes()
                                GoTo returnGetShapeType
                            End If
                        End If
                    End If
                Next groupItemIdx
            Else
                If curShapeRng.HasTextFrame = MsoTriState.msoTrue Then
                    If curShapeRng.TextFrame.HasText = MsoTriState.msoTrue Then
                        If isSegmentValid(curShapeRng.TextFrame.TextRange.Text) Then
                            sourcePP.Windows(1).View.GotoSlide(slIdx)
                            targetPP.Windows(1).View.GotoSlide(slIdx)

                            curShapeRng.Select(MsoTriState.msoTrue)
                            curShapeRng.TextFrame.TextRange.Characters(1, 0).Select()

                            isFound = True
                            Call SetNotes()
                            GoTo returnGetShapeType
                        End If
                    End If
                Else
                    ' A table met later on the slide starts at iRow/iCol as passed in, which is
                    ' 1,1 unless the caller supplied a cell.
                    If (curShapeRng.Type = MsoShapeType.msoTable) Or curShapeRng.HasTable Then
                        curTable = curShapeRng.Table
                        If GetTableNextValidShape(curTable, iRow, iCol) Then
                            isTable = True
                            isFound = True
                            sourcePP.Windows(1).View.GotoSlide(slIdx)
                            targetPP.Windows(1).View.GotoSlide(slIdx)
                            Call SetNotes()
                            GoTo returnGetShapeType
                        Else
                            isTable = False
                        End If
                    End If
                End If
            End If

            subShIdx = -1
        Next slCount

        ' Notes are reached only after every main shape of the slide, and only when this search
        ' did not itself start in the notes; their shapes are scanned from the first.
        If Not skipNotes And Not isNotes Then
            shpCount = targetPP.Slides(slIdx).NotesPage(1).Shapes.Count
            For slCount = 1 To shpCount
                curShapeRng = targetPP.Slides(slIdx).NotesPage(1).Shapes(slCount)

                If curShapeRng.HasTextFrame = MsoTriState.msoTrue Then
                    If curShapeRng.TextFrame.HasText = MsoTriState.msoTrue Then
                        If isSegmentValid(curShapeRng.TextFrame.TextRange.Text) Then
                            ' Show the rest normally and stop search
                            sourcePP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNotesPage
                            targetPP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNotesPage
                            sourcePP.Windows(1).View.GotoSlide(slIdx)
                            targetPP.Windows(1).View.GotoSlide(slIdx)

                            curShapeRng.Select(MsoTriState.msoTrue)
                            curShapeRng.TextFrame.TextRange.Characters(1, 0).Select()

                            ' isNotes marks the new position, so SetCurInfoInTags stores isInNotes
                            ' and the next forward search continues in the notes.
                            isNotes = True
                            isFound = True
                            GoTo exitNotesTestAndStop
                        End If
                    End If
                Else
                    If curShapeRng.Type = MsoShapeType.msoGroup Then
                        If subShIdx < 1 Then subShIdx = 1
                        For groupItemIdx = subShIdx To curShapeRng.GroupItems.Count
                            If curShapeRng.GroupItems(groupItemIdx).HasTextFrame = MsoTriState.msoTrue Then
                                If curShapeRng.GroupItems(groupItemIdx).TextFrame.HasText = MsoTriState.msoTrue Then
                                    If isSegmentValid(curShapeRng.GroupItems(groupItemIdx).TextFrame.TextRange.Text) Then
                                        ' Show the rest normally and stop search
                                        sourcePP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNotesPage
                                        targetPP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNotesPage
                                        sourcePP.Windows(1).View.GotoSlide(slIdx)
                                        targetPP.Windows(1).View.GotoSlide(slIdx)

                                        curShapeRng.GroupItems(groupItemIdx).Select(MsoTriState.msoTrue)
                                        curShapeRng.GroupItems(groupItemIdx).TextFrame.TextRange.Characters(1, 0).Select()

                                        isNotes = True
                                        isFound = True

                                        GoTo returnGetShapeType
                                    End If
                                End If
                            End If
                        Next groupItemIdx
                    Else
                        If (curShapeRng.Type = MsoShapeType.msoTable) Or curShapeRng.HasTable Then
                            curTable = curShapeRng.Table
                            If GetTableNextValidShape(curTable, iRow, iCol) Then
                                isTable = True
                                isFound = True
                                isNotes = True

                                ' Show the rest normally and stop search
                                sourcePP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNotesPage
                                targetPP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNotesPage
                                sourcePP.Windows(1).View.GotoSlide(slIdx)
                                targetPP.Windows(1).View.GotoSlide(slIdx)

                                GoTo returnGetShapeType
                            Else
                                isTable = False
                            End If
                        End If
                    End If
                End If
            Next slCount
        End If

' Both labels share one return, so isFound alone carries the outcome.
exitNotesTestAndStop:
returnGetShapeType:
        Return (isFound)
    End Function

    ''' <summary>
    ''' Backward mirror of GetNextShapeOnSlide. A table at the start index is resumed from
    ''' iRow/iCol, then main shapes run from mainShIdx down to 1 with groups read from subShIdx
    ''' down, and finally, when on the slide with notes not skipped, the notes of the previous slide
    ''' are read from their last shape down. A hit puts the caret at the start of the last sentence
    ''' of the text found, so the segment opened is the one nearest before the old position.
    ''' </summary>
    Public Function GetPrevShapeOnSlide(ByRef slIdx As Integer, ByRef mainShIdx As Integer, ByRef subShIdx As Integer, Optional iRow As Integer = 1, Optional iCol As Integer = 1) As Boolean
        Dim isFound As Boolean
        Dim slCount As Integer
        Dim curShapeRng As PowerPoint.Shape
        Dim nbrSentences As Integer
        Dim hasOneSentence As Boolean
        Dim sentenceRng As PowerPoint.TextRange
        Dim groupItemIdx As Integer
        Dim curTable As PowerPoint.Table

        ' On the notes page with notes skipped nothing is searched; GetPreviousShape then switches
        ' to the main shapes of the same slide.
        If isNotes And skipNotes Then
            Return False
        End If

        ' A start index of 0 or less means no main shape is left at this position, so no table is
        ' probed.
        If mainShIdx >= 1 Then
            If isNotes Then
                If (targetPP.Slides(slIdx).NotesPage(1).Shapes(mainShIdx).Type = MsoShapeType.msoTable) Or targetPP.Slides(slIdx).NotesPage(1).Shapes(mainShIdx).HasTable Then
                    isTable = True
                Else
                    isTable = False
                End If
            Else
                If (targetPP.Slides(slIdx).Shapes(mainShIdx).Type = MsoShapeType.msoTable) Or targetPP.Slides(slIdx).Shapes(mainShIdx).HasTable Then
                    isTable = True
                Else
                    isTable = False
                End If
            End If
        Else
            isTable = False
        End If

        If isTable Then
            If isNotes Then
                curTable = targetPP.Slides(slIdx).NotesPage(1).Shapes(mainShIdx).Table
            Else
                curTable = targetPP.Slides(slIdx).Shapes(mainShIdx).Table
            End If

            If GetTablePrevValidShape(curTable, iRow, iCol) Then
                Call SetNotes()
                ' Table and group hits leave isFound False and exit through returnFound, which
                ' returns True. Only plain text frames and notes text set isFound.
                GoTo returnFound
            Else
                isTable = False
            End If
        End If

        isFound = False
        FusionServer = GetFusionServerNoCreate()

        For slCount = mainShIdx To (1) Step -1
            If isNotes Then
                curShapeRng = targetPP.Slides(slIdx).NotesPage.Shapes(slCount)
            Else
                curShapeRng = targetPP.Slides(slIdx).Shapes(slCount)
            End If

            If curShapeRng.Type = MsoShapeType.msoGroup Then
                ' subShIdx -1 enters a group at its last item, so groups are read from their end
                ' backward.
                If subShIdx < 1 Then subShIdx = curShapeRng.GroupItems.Count

                For groupItemIdx = subShIdx To (1) Step -1
                    If curShapeRng.GroupItems(groupItemIdx).HasTextFrame = MsoTriState.msoTrue Then
                        If curShapeRng.GroupItems(groupItemIdx).TextFrame.HasText = MsoTriState.msoTrue Then
                            If isSegmentValid(curShapeRng.GroupItems(groupItemIdx).TextFrame.TextRange.Text) Then
                                sourcePP.Windows(1).View.GotoSlide(slIdx)
                                targetPP.Windows(1).View.GotoSlide(slIdx)

                                curShapeRng.GroupItems(groupItemIdx).Select(MsoTriState.msoTrue)

                                ' The caret goes to the start of the item's last sentence: a count
                                ' of 4 with the flag set becomes 3, and sentence 3 is selected.
                                nbrSentences = NbrOfSentencesInRange(curShapeRng.GroupItems(groupItemIdx).TextFrame.TextRange, hasOneSentence)
                                If hasOneSentence Then nbrSentences = nbrSentences - 1
                                sentenceRng = GetSentence(curShapeRng.GroupItems(groupItemIdx).TextFrame.TextRange, nbrSentences)
                                sentenceRng.Characters(1, 0).Select()

                                Call SetNotes()
                                GoTo returnFound
                            End If
                        End If
                    End If
                Next groupItemIdx
            ElseIf curShapeRng.HasTextFrame Then
                If curShapeRng.TextFrame.HasText = MsoTriState.msoTrue Then
                    If isSegmentValid(curShapeRng.TextFrame.TextRange.Text) Then
                        sourcePP.Windows(1).View.GotoSlide(slIdx)
                        targetPP.Windows(1).View.GotoSlide(slIdx)

                        nbrSentences = NbrOfSentencesInRange(curShapeRng.TextFrame.TextRange, hasOneSentence)
                        If hasOneSentence Then nbrSentences = nbrSentences - 1
                        sentenceRng = GetSentence(curShapeRng.TextFrame.TextRange, nbrSentences)
                        curShapeRng.Select(MsoTriState.msoTrue)
                        sentenceRng.Characters(1, 0).Select()

                        isFound = True

                        Call SetNotes()
                        GoTo exitNotesTest
                    End If
                End If
            ElseIf curShapeRng.HasTable = MsoTriState.msoTrue Then
                curTable = curShapeRng.Table
                If GetTablePrevValidShape(curTable, iRow, iCol) Then
                    isTable = True
                    Call SetNotes()
                    sourcePP.Windows(1).View.GotoSlide(slIdx)
                    targetPP.Windows(1).View.GotoSlide(slIdx)
                    GoTo returnFound
                Else
                    isTable = False
                End If
            End If

            subShIdx = -1
        Next slCount

        ' After this slide's main shapes, the backward order continues with the notes of the
        ' previous slide, which the forward order visits before this slide. slIdx > 1 prevents a
        ' lookup before slide 1, and HasNotes skips notes pages without text.
        If Not skipNotes And Not isNotes And slIdx > 1 Then
            If HasNotes(targetPP.Slides(slIdx - 1)) Then
                For slCount = (targetPP.Slides(slIdx - 1).NotesPage(1).Shapes.Count) To (1) Step -1
                    curShapeRng = targetPP.Slides(slIdx - 1).NotesPage(1).Shapes(slCount)

                    If curShapeRng.HasTextFrame = MsoTriState.msoTrue Then
                        If curShapeRng.TextFrame.HasText = MsoTriState.msoTrue Then
                            If isSegmentValid(curShapeRng.TextFrame.TextRange.Text) Then
                                ' Show the rest normally and stop search
                                sourcePP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNotesPage
                                targetPP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNotesPage
                                sourcePP.Windows(1).View.GotoSlide(slIdx - 1)
                                targetPP.Windows(1).View.GotoSlide(slIdx - 1)

                                nbrSentences = NbrOfSentencesInRange(curShapeRng.TextFrame.TextRange, hasOneSentence)
                                If hasOneSentence Then nbrSentences = nbrSentences - 1
                                curShapeRng.Select(MsoTriState.msoTrue)
                                sentenceRng = GetSentence(curShapeRng.TextFrame.TextRange, nbrSentences)
                                curShapeRng.TextFrame.TextRange.Characters(sentenceRng.Start, 0).Select()

                                ' Activate End of search parameters
                                isNotes = True
                                isFound = True
                                GoTo exitNotesTest
                            End If
                        End If

                        If curShapeRng.Type = MsoShapeType.msoGroup Then
                            If subShIdx < 1 Then subShIdx = curShapeRng.GroupItems.Count

                            For groupItemIdx = subShIdx To (1) Step -1
                                If curShapeRng.GroupItems(groupItemIdx).HasTextFrame = MsoTriState.msoTrue Then
                                    If curShapeRng.GroupItems(groupItemIdx).TextFrame.HasText = MsoTriState.msoTrue Then
                                        If isSegmentValid(curShapeRng.GroupItems(groupItemIdx).TextFrame.TextRange.Text) Then
                                            ' Show the rest normally and stop search
                                            sourcePP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNotesPage
                                            targetPP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNotesPage
                                            sourcePP.Windows(1).View.GotoSlide(slIdx - 1)
                                            targetPP.Windows(1).View.GotoSlide(slIdx - 1)

                                            curShapeRng.GroupItems(groupItemIdx).Select(MsoTriState.msoTrue)

                                            nbrSentences = NbrOfSentencesInRange(curShapeRng.TextFrame.TextRange, hasOneSentence)
                                            If hasOneSentence Then nbrSentences = nbrSentences - 1
                                            sentenceRng = GetSentence(curShapeRng.GroupItems(groupItemIdx).TextFrame.TextRange, nbrSentences)
                                            sentenceRng.Characters(1, 0).Select()

                                            Call SetNotes()
                                            GoTo returnFound
                                        End If
                                    End If
                                End If
                            Next groupItemIdx
                        End If
                    Else
                        If (curShapeRng.Type = MsoShapeType.msoTable) Or curShapeRng.HasTable Then
                            curTable = curShapeRng.Table
                            If GetTablePrevValidShape(curTable, iRow, iCol) Then
                                isTable = True
                                ' Show the rest normally and stop search
                                sourcePP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNotesPage
                                targetPP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNotesPage
                                sourcePP.Windows(1).View.GotoSlide(slIdx - 1)
                                targetPP.Windows(1).View.GotoSlide(slIdx - 1)
                                Call SetNotes()
                                GoTo returnFound
                            Else
                                isTable = False
                            End If
                        End If
                    End If
                Next slCount
            End If
        End If
exitNotesTest:
        Return (isFound)

returnFound:
        Return True
    End Function

    ' Retrieves the index of the current slide if text is open, first slide if nothing is open
    Public Function GetSlideIndex() As Integer
        ' Returns the slide of the current selection, or of slide 1 of the target when the
        ' selection has no slide range. When either lookup raises, the no-slides message is shown
        ' and -1 is returned.
        Dim curSlideRng As PowerPoint.Slide
        Dim slIdx As Integer = -1

        Call GetCurWindow()
        Call GetCurSelection()

        Try
            If curSel.SlideRange.Count <> 0 Then
                curSlideRng = curSel.SlideRange(1)
            Else
                curSlideRng = targetPP.Slides(1)
            End If
            slIdx = curSlideRng.SlideIndex
        Catch
            MsgBox(msgNoSlidesInPP, MsgBoxStyle.Exclamation, msgTitleInformation)
        Finally
            Call ReleaseSelection()
            Call ReleaseWindow()
        End Try

        Return slIdx
    End Function

    ' Retrieves the index of the current main shape and subshape if any
    Public Sub GetShapeIndex(ByRef mainShapeIdx As Integer, ByRef subShapeIdx As Integer)
        ' Finds which main shape, and which item of a group, holds the selection on its slide by
        ' comparing tagShapeID values. Both outputs start at -1; a plain shape or table sets only
        ' mainShapeIdx, a group item sets both, and no match leaves both at -1.
        Dim curShapeRng As PowerPoint.Shape = Nothing
        Dim curSlideRng As PowerPoint.Slide
        Dim shapeFound As Boolean = False
        Dim tableFound As Boolean = False
        Dim useShape As Boolean = True
        Dim slCount As Integer
        Dim groupItemsCount As Integer
        Dim groupItemIdx As Integer
        Dim itemIdx As Integer
        Dim curTable As Microsoft.Office.Interop.PowerPoint.Table
        Dim colIdx As Integer
        Dim rowIdx As Integer

        mainShapeIdx = -1
        subShapeIdx = -1

        Call GetCurWindow()
        Call GetCurSelection()

        curSlideRng = curSel.SlideRange(1)
        Try
            Try
                ' For a text selection the owning shape is TextRange.Parent.Parent, the shape that
                ' holds the text frame.
                If curSel.Type = PowerPoint.PpSelectionType.ppSelectionText Then
                    useShape = False
                    curShapeRng = curSel.TextRange.Parent.Parent
                Else
                    ' A selection inside a group exposes ChildShapeRange; the first child with a
                    ' text frame is used, and until one is found the top-level shape at the same
                    ' position is kept.
                    If curSel.HasChildShapeRange Then
                        useShape = False
                        For itemIdx = 1 To curSel.ChildShapeRange.Count
                            If curSel.ChildShapeRange(itemIdx).HasTextFrame Then
                                curShapeRng = curSel.ChildShapeRange(itemIdx)
                                Exit For
                            Else
                                curShapeRng = curSel.ShapeRange(itemIdx)
                            End If
                        Next itemIdx
                    End If
                End If
            Catch
                ' If reading the text or child range raises, the first selected shape is used, or
                ' the first item when that shape is a group.
                curShapeRng = curSel.ShapeRange(1)
                If curShapeRng.Type = MsoShapeType.msoGroup Then curShapeRng = curShapeRng.GroupItems(1)
            End Try

            ' Reached when neither a text nor a child selection gave the shape. A shape selection
            ' uses its first shape; anything else, such as a slide selection, uses the slide's
            ' first shape, and for a table either its first cell's shape before version 12 or,
            ' from version 12, selects the first cell so the Selected test below matches it.
            If useShape Then
                Try
                    If curSel.Type = PowerPoint.PpSelectionType.ppSelectionShapes AndAlso (curSel.ShapeRange.Count <> 0) Then
                        curShapeRng = curSel.ShapeRange(1)
                        If curShapeRng.Type = MsoShapeType.msoGroup Then curShapeRng = curShapeRng.GroupItems(1)
                    Else
                        curShapeRng = curSlideRng.Shapes(1)
                        If curShapeRng.Type = MsoShapeType.msoGroup Then
                            curShapeRng = curShapeRng.GroupItems(1)
                        ElseIf curShapeRng.Type = MsoShapeType.msoTable Then
                            If Val(curApp.Version) < 12 Then
                                curShapeRng = curShapeRng.Table.Cell(1, 1).Shape
                            Else
                                curShapeRng.Table.Cell(1, 1).Select()
                            End If
                        End If
                    End If
                Catch
                    ' If even that fails, the outputs stay at -1 and Finally releases what was
                    ' acquired.
                    Exit Sub
                End Try
            End If

            ' Each main shape is compared in order: group items by tag, tables by cell (tag before
            ' version 12, Selected from version 12) and then by the table shape's own tag, other
            ' shapes by their tag.
            For slCount = 1 To (curSlideRng.Shapes.Count)
                If curSlideRng.Shapes(slCount).Type = MsoShapeType.msoGroup Then
                    groupItemsCount = curSlideRng.Shapes(slCount).GroupItems.Count
                    For groupItemIdx = 1 To groupItemsCount
                        If curSlideRng.Shapes(slCount).GroupItems(groupItemIdx).Tags(tagShapeID) = curShapeRng.Tags(tagShapeID) Then
                            mainShapeIdx = slCount
                            subShapeIdx = groupItemIdx
                            Exit Sub
                        End If
                    Next groupItemIdx
                ElseIf (curSlideRng.Shapes(slCount).Type = MsoShapeType.msoTable) Or curSlideRng.Shapes(slCount).HasTable Then
                    curTable = curSlideRng.Shapes(slCount).Table

                    For rowIdx = 1 To curTable.Rows.Count
                        For colIdx = 1 To curTable.Columns.Count
                            If Val(curApp.Version) < 12 Then
                                If curTable.Cell(rowIdx, colIdx).Shape.Tags(tagShapeID) = curShapeRng.Tags(tagShapeID) Then
                                    mainShapeIdx = slCount
                                    GoTo exitGetShapeIndex
                                End If

                            Else
                                ' From version 12 the cell is identified by its Selected state
                                ' rather than by a tag.
                                If curTable.Cell(rowIdx, colIdx).Selected Then
                                    mainShapeIdx = slCount
                                    GoTo exitGetShapeIndex
                                End If
                            End If
                        Next colIdx
                    Next rowIdx

                    If curSlideRng.Shapes(slCount).Tags(tagShapeID) = curShapeRng.Tags(tagShapeID) Then
                        mainShapeIdx = slCount
                        GoTo exitGetShapeIndex
                    End If
                Else
                    If curSlideRng.Shapes(slCount).Tags(tagShapeID) = curShapeRng.Tags(tagShapeID) Then
                        mainShapeIdx = slCount
                        GoTo exitGetShapeIndex
                    End If
                End If
            Next slCount

exitGetShapeIndex:
        Finally
            Call ReleaseSelection()
            Call ReleaseWindow()

            If Not (curShapeRng Is Nothing) Then ReleaseObject(curShapeRng)
            If Not (curSlideRng Is Nothing) Then ReleaseObject(curSlideRng)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the row and column of the selected cell in the table of the first selected shape,
    ''' scanning row by row; both stay 0 when no cell matches or the scan raises. Before version 12
    ''' the selection's owning shape tag is compared with each cell shape's tag, from version 12
    ''' Cell.Selected is tested.
    ''' </summary>
    Public Sub GetTableShapeIndex(ByRef iRow As Integer, ByRef iCol As Integer)
        Dim curTable As Microsoft.Office.Interop.PowerPoint.Table = Nothing
        Dim isDone As Boolean
        Dim colIdx As Integer
        Dim rowIdx As Integer

        iRow = 0
        iCol = 0
        Call GetCurWindow()
        Call GetCurSelection()

        Try
            curTable = curSel.ShapeRange(1).Table
            isDone = False

            For rowIdx = 1 To curTable.Rows.Count
                For colIdx = 1 To curTable.Columns.Count
                    If Val(curApp.Version) < 12 Then
                        If StrComp(CStr(curSel.TextRange.Parent.Parent.Tags(tagShapeID)), curTable.Cell(rowIdx, colIdx).Shape.Tags(tagShapeID), CompareMethod.Text) = 0 Then
                            iRow = rowIdx
                            iCol = colIdx

                            ' For a backward search the row moves down while the cell below in the
                            ' same column also matches, so rows 2 and 3 both matching give iRow 3.
                            If DirectionReverse Then
                                While (StrComp(CStr(curSel.TextRange.Parent.Parent.Tags(tagShapeID)), curTable.Cell(iRow + 1, iCol).Shape.Tags(tagShapeID), CompareMethod.Text) = 0)
                                    iRow = iRow + 1
                                End While
                            End If

                            isDone = True
                            ' Exit For leaves only the column loop; isDone then stops the row
                            ' loop.
                            Exit For
                        End If
                    Else
                        If curTable.Cell(rowIdx, colIdx).Selected Then
                            iRow = rowIdx
                            iCol = colIdx

                            If DirectionReverse Then
                                While (curTable.Cell(iRow + 1, iCol).Selected)
                                    iRow = iRow + 1
                                End While
                            End If

                            isDone = True
                            Exit For
                        End If
                    End If
                Next colIdx
                If isDone Then Exit For
            Next rowIdx

            Exit Sub
        Catch
            Exit Sub
        Finally
            If Not (curTable Is Nothing) Then ReleaseObject(curTable)
            Call ReleaseSelection()
            Call ReleaseWindow()
        End Try
    End Sub

    ''' <summary>
    ''' Scans cells row by row from (iRow, iCol) to the end of the table; the start column applies
    ''' to the first row only and later rows start at column 1. The first cell whose text passes
    ''' isSegmentValid is selected with the caret at its start, iRow/iCol are set to it and True is
    ''' returned; otherwise iRow/iCol become 1,1 and False is returned.
    ''' </summary>
    Public Function GetTableNextValidShape(ByVal tTable As Microsoft.Office.Interop.PowerPoint.Table, ByRef iRow As Integer, ByRef iCol As Integer, Optional ByVal lastRow As Integer = 0, Optional ByVal lastCol As Integer = 0) As Boolean
        Dim shapeFound As Boolean
        Dim rowIdx As Integer
        Dim colIdx As Integer
        Dim cellRng As PowerPoint.Cell = Nothing
        Dim oldCellRng As PowerPoint.Cell = Nothing
        Dim skipCell As Boolean

        Try
            For rowIdx = iRow To tTable.Rows.Count
                For colIdx = iCol To tTable.Columns.Count
                    ' Without lastRow/lastCol no cell is skipped. With them, a cell is skipped
                    ' when its Shape is the same object (Is) as that of the cell visited just
                    ' before or of the cell above, so one shape is not offered twice;
                    ' lastRow/lastCol then follow the cell just visited. Starting at (2,3) with
                    ' last (2,3), the start cell matches itself and is skipped.
                    If (lastRow = 0) Or (lastCol = 0) Then
                        skipCell = False
                    Else
                        cellRng = tTable.Cell(rowIdx, colIdx)
                        oldCellRng = tTable.Cell(lastRow, lastCol)

                        If cellRng.Shape Is oldCellRng.Shape Then
                            skipCell = True
                        Else
                            If rowIdx > 1 Then
                                oldCellRng = tTable.Cell(rowIdx - 1, colIdx)

                                If cellRng.Shape Is oldCellRng.Shape Then
                                    skipCell = True
                                Else
                                    skipCell = False
                                End If
                            Else
                                skipCell = False
                            End If
                        End If
                    End If

                    lastRow = rowIdx
                    lastCol = colIdx

                    ' Need to investigate why there is an issue with colspan, where one cell is wrongly used twice
                    If skipCell Then
                        GoTo nextCell
                    End If

                    If tTable.Cell(rowIdx, colIdx).Shape.TextFrame.HasText Then
                        FusionServer = GetFusionServerNoCreate()
                        If isSegmentValid(tTable.Cell(rowIdx, colIdx).Shape.TextFrame.TextRange.Text) Then
                            ' Selecting the table shape and then an empty range at the start of
                            ' the cell leaves the caret inside that cell.
                            tTable.Parent.Select()
                            tTable.Cell(rowIdx, colIdx).Shape.TextFrame.TextRange.Characters(1, 0).Select()
                            isTable = True
                            shapeFound = True
                            iRow = rowIdx
                            iCol = colIdx
                            GoTo returnTableValue
                        End If
                    End If
nextCell:
                Next colIdx
                ' Every row after the first starts at column 1.
                iCol = 1
            Next rowIdx
            iRow = 1
            iCol = 1

            shapeFound = False
        Finally
            If Not (cellRng Is Nothing) Then ReleaseObject(cellRng)
            If Not (oldCellRng Is Nothing) Then ReleaseObject(oldCellRng)
        End Try

' A hit jumps here past the reset to 1,1; the Finally block still releases the cells on the way
' out.
returnTableValue:
        Return (shapeFound)
    End Function

    ''' <summary>
    ''' Backward mirror of GetTableNextValidShape: an iRow or iCol of 0 means the last row or
    ''' column, later rows restart at the last column, the skip test looks at the cell below instead
    ''' of above, and a hit puts the caret at the start of the cell's last sentence. On failure
    ''' iRow/iCol become 0,0, so the next table searched starts from its end.
    ''' </summary>
    Public Function GetTablePrevValidShape(ByVal tTable As Microsoft.Office.Interop.PowerPoint.Table, ByRef iRow As Integer, ByRef iCol As Integer, Optional ByVal lastRow As Integer = 0, Optional ByVal lastCol As Integer = 0) As Boolean
        Dim shapeFound As Boolean
        Dim rowIdx As Integer
        Dim colIdx As Integer
        Dim cellRng As PowerPoint.Cell = Nothing
        Dim oldCellRng As PowerPoint.Cell = Nothing
        Dim skipCell As Boolean
        Dim nbrSentences As Integer
        Dim hasOneSentence As Boolean
        Dim sentenceRng As PowerPoint.TextRange

        Try
            If iRow = 0 Then iRow = tTable.Rows.Count
            If iCol = 0 Then iCol = tTable.Columns.Count

            For rowIdx = iRow To (1) Step -1
                For colIdx = iCol To (1) Step -1
                    If (lastRow = 0) Or (lastCol = 0) Then
                        skipCell = False
                    Else
                        cellRng = tTable.Cell(rowIdx, colIdx)
                        oldCellRng = tTable.Cell(lastRow, lastCol)

                        If cellRng.Shape Is oldCellRng.Shape Then
                            skipCell = True
                        Else
                            If rowIdx < tTable.Rows.Count Then
                                oldCellRng = tTable.Cell(rowIdx + 1, colIdx)

                                If cellRng.Shape Is oldCellRng.Shape Then
                                    skipCell = True
                                Else
                                    skipCell = False
                                End If
                            Else
                                skipCell = False
                            End If
                        End If
                    End If

                    lastRow = rowIdx
                    lastCol = colIdx

                    If skipCell Then
                        GoTo nextCell
                    End If

                    If tTable.Cell(rowIdx, colIdx).Shape.TextFrame.HasText Then
                        FusionServer = GetFusionServerNoCreate()
                        If isSegmentValid(tTable.Cell(rowIdx, colIdx).Shape.TextFrame.TextRange.Text) Then
                            nbrSentences = NbrOfSentencesInRange(tTable.Cell(rowIdx, colIdx).Shape.TextFrame.TextRange, hasOneSentence)
                            If hasOneSentence Then nbrSentences = nbrSentences - 1
                            sentenceRng = GetSentence(tTable.Cell(rowIdx, colIdx).Shape.TextFrame.TextRange, nbrSentences)
                            tTable.Parent.Select()
                            tTable.Cell(rowIdx, colIdx).Shape.TextFrame.TextRange.Characters(sentenceRng.Start, 0).Select()

                            isTable = True
                            shapeFound = True
                            iRow = rowIdx
                            iCol = colIdx
                            GoTo returnGetPrevValidTableShape
                        End If
                    End If
nextCell:
                Next colIdx
                iCol = tTable.Columns.Count
            Next rowIdx

            iRow = 0
            iCol = 0
            shapeFound = False
        Finally
            If Not (cellRng Is Nothing) Then ReleaseObject(cellRng)
            If Not (oldCellRng Is Nothing) Then ReleaseObject(oldCellRng)
        End Try

returnGetPrevValidTableShape:
        Return (shapeFound)
    End Function

    ' Retrieves the index of the current paragraph if text is selected, -1 if nothing is selected
    Public Function GetParagraphIndex() As Integer
        ' Returns the 1-based paragraph that holds the selection within GetParentTextRange,
        ' advancing while firstPAr is at or past the end (start plus character count) of paragraph
        ' parIdx. Example: paragraphs of 10 and 8 characters starting at 1 and 11 with firstPAr
        ' 11: 11 >= 11 gives 2, and 11 < 19 stops, so 2 is returned. A start past every paragraph
        ' gives Count + 1; any exception leaves -1.
        Dim parIdx As Integer
        Dim firstPAr As Integer
        Dim parentRng As PowerPoint.TextRange
        Dim parIndex As Integer = -1

        Call GetCurWindow()
        Call GetCurSelection()

        Try
            firstPAr = curSel.TextRange.Paragraphs(1, -1).Start

            parIdx = 1
            parentRng = GetParentTextRange()
            While (parIdx <= parentRng.Paragraphs(-1, -1).Count) And (firstPAr >= (parentRng.Paragraphs(parIdx, -1).Start + parentRng.Paragraphs(parIdx, -1).Characters(-1, -1).Count))
                parIdx = parIdx + 1
            End While
            parIndex = parIdx

        Catch e As Exception
        Finally
            Call ReleaseSelection()
            Call ReleaseWindow()
        End Try

        Return parIndex
    End Function

    ' Retrieves the index of the current sentence if text is selected, -1 if nothing is selected
    Public Function GetSentenceIndex() As Integer
        ' Counts sentences in characters 1 to Start-1 of GetParentTextRange, the text before the
        ' caret, with NbrOfSentencesInRange; unlike other callers it does not apply the one-less
        ' adjustment for the flag. A caret at character 1 measures an empty range, and any
        ' exception leaves -1.
        Dim firstSen As Integer
        Dim headRng As PowerPoint.TextRange
        Dim hasOneSen As Boolean
        Dim senIndex As Integer = -1

        Call GetCurWindow()
        Call GetCurSelection()

        Try
            firstSen = curSel.TextRange.Start
            headRng = GetParentTextRange.Characters(1, firstSen - 1)
            senIndex = NbrOfSentencesInRange(headRng, hasOneSen)
        Catch e As Exception
        Finally
            Call ReleaseSelection()
            Call ReleaseWindow()
        End Try

        Return senIndex
    End Function

    ''' <summary>
    ''' True when any shape on the slide's notes page has a text frame holding text;
    ''' GetPrevShapeOnSlide uses it to pass over notes pages without text.
    ''' </summary>
    Public Function HasNotes(ByVal slRng As Microsoft.Office.Interop.PowerPoint.Slide) As Boolean
        Dim idx As Integer
        Dim isTrue As Boolean = False
        Dim nbrShape As Integer

        nbrShape = slRng.NotesPage.Shapes.Count
        For idx = 1 To nbrShape
            If slRng.NotesPage.Shapes(idx).HasTextFrame Then
                If slRng.NotesPage.Shapes(idx).TextFrame.HasText Then
                    isTrue = True
                    Exit For
                End If
            End If
        Next

        Return (isTrue)
    End Function

    ''' <summary>
    ''' Opens the sentence at the caret as a segment in the target. SetCurInfoInTags must run before
    ''' DoOpenShape, because DoOpenShape reads the slide, shape and sentence back from those tags.
    ''' </summary>
    Public Sub OpenShape(ByVal getTranslation As Boolean)
        ' If the target presentation has not yet been set, we try to set them both
        If Not isSet Then
            If Not SetDocs() Then Exit Sub
        End If

        ' A form, macro, or another shape is selected
        If Not IsDocumentReady() Then
            Exit Sub
        End If

        ' NotReady stays True from here until SetReady on either exit below.
        Call SetBusy()
        ' A non-empty tagCurShape means a segment was opened and not yet closed, since
        ' ClearCurInfoInTags deletes it on close; only one segment may be open at a time.
        If StrComp(targetPP.Tags(tagCurShape), "", CompareMethod.Text) <> 0 Then
            MsgBox("Another object is already open for translation with Fusion." & vbCrLf & _
                                                    "Please close the object before opening a new one.")
            Call SetReady()
            Exit Sub
        End If

        ' Get the source and Target text ranges and set the current shape information in the presentation tags
        Call SetCurInfoInTags()

        ' Perform the insertion of delimiters and adding of information in the current
        Call DoOpenShape(getTranslation)
        Call SetReady()
    End Sub

    ''' <summary>
    ''' Opens the segment described by the tagCur* values: GetSourceIndexes maps the tagged sentence
    ''' to the source and target sentence span of its group, both spans are fetched, the server is
    ''' asked for a suggestion, and HighlightParagraph writes the markers. The local curSenIdx
    ''' declared below hides the module field, so the index here comes only from tagCurSentence.
    ''' </summary>
    Public Sub DoOpenShape(ByVal getTranslation As Boolean)
        ' Called from the 'OpenShape' that is accessible in the USERFORM or similar, initiated from keyboard or ribbon
        Dim curSenIdx As Integer
        Dim fullText As String
        Dim curSlideIdx As Integer
        Dim curShapeID As String
        Dim firstSenSource As Integer
        Dim lastSenSource As Integer
        Dim firstSenTarget As Integer
        Dim lastSenTarget As Integer
        Dim isUpdate As Integer
        Dim endSenSource As Integer
        Dim endSenTarget As Integer
        Dim sourceTextRng As PowerPoint.TextRange
        Dim targetTextRng As PowerPoint.TextRange
        Dim tResult As String = ""

        ' Get the values of the hidden Current tags
        curSlideIdx = CInt(targetPP.Tags(tagCurSlide))
        curShapeID = targetPP.Tags(tagCurShape)
        curSenIdx = CInt(targetPP.Tags(tagCurSentence))

        ' isUpdate comes back -1 for a group without a stored translation; any other value is its
        ' stored score, and then the existing target text and that score are kept instead of a new
        ' suggestion.
        Call GetSourceIndexes(curSenIdx, firstSenSource, lastSenSource, firstSenTarget, lastSenTarget, isUpdate, endSenSource, endSenTarget)
        If (isUpdate <> -1) And getTranslation Then getTranslation = False

        ' The group does not contain the sentence, continue
        If (firstSenSource = -1) Or (lastSenSource = -1) Or (firstSenTarget = -1) Or (lastSenTarget = -1) Then
            MsgBox(msgErrorInSlideTags, MsgBoxStyle.Critical, msgTitleError)
            Exit Sub
        End If

        ' We add the tag that gives the sentence index from which CURGROUP starts to the document
        targetPP.Tags.Add(tagCurTGroupStart, CStr(firstSenTarget))

        ' Get the range that will be translated
        sourceTextRng = GetSourceRange(curSlideIdx, curShapeID, firstSenSource, lastSenSource)
        ' Both lookups use the same slide index and shape tag, with the source span for the first
        ' range and the target span for the second.
        targetTextRng = GetTargetRange(curSlideIdx, curShapeID, firstSenTarget, lastSenTarget)

        Try
            ' Verify that the selection exists
            If (String.IsNullOrEmpty(sourceTextRng.Text)) Or (String.IsNullOrEmpty(targetTextRng.Text)) Then
                MsgBox(msgErrorGettingSentence, MsgBoxStyle.Critical, msgTitleError)
                Exit Sub
            End If

            Call GetCurWindow()
            Call GetCurSelection()
            Try
                ' Case word wrap is ON
                Try
                    ' Word wrap is switched on for the selected shape; a shape that rejects the
                    ' setting raises and is left as it is.
                    curSel.ShapeRange(1).TextFrame.WordWrap = MsoTriState.msoTrue
                Catch
                End Try

                fullText = StripBreaksInRange(sourceTextRng)

                FusionServer = GetFusionServerNoCreate()

                ' The server is asked even for a group that already has a translation; tResult and
                ' score are then overwritten just below.
                FusionServer.OpenSegmentPP(fullText, tResult, score, FullCount, getTranslation, GetActiveWindow)
                If (isUpdate <> -1) Then
                    tResult = targetTextRng.Text
                    score = isUpdate
                End If
                ' With getTranslation False, whether from the caller or because a stored
                ' translation exists, the translation part starts empty.
                If Not getTranslation Then tResult = ""

                Call HighlightParagraph(sourceTextRng, targetTextRng, tResult, score, (isUpdate <> -1))

                ' The score is kept in tagTransScore so DoCloseShape can read it back for a
                ' translated segment.
                targetPP.Tags.Add(tagTransScore, score)

            Finally
                Call ReleaseSelection()
                Call ReleaseWindow()
            End Try
        Finally
            If Not (sourceTextRng Is Nothing) Then ReleaseObject(sourceTextRng)
            If Not (targetTextRng Is Nothing) Then ReleaseObject(targetTextRng)
        End Try
    End Sub

    ''' <summary>
    ''' Checks that the document is ready and that a segment is open before handing over to
    ''' DoCloseShape.
    ''' </summary>
    Public Sub CloseShape(ByVal saveTranslation As Boolean)
        If Not IsDocumentReady() Then Exit Sub

        If Not IsSegmentOpen() Then
            MsgBox("No segment is open in the presentation!")
            Exit Sub
        End If

        Call DoCloseShape(saveTranslation)
    End Sub

    ''' <summary>
    ''' Closes the open segment. It compares the source part between the markers with the source
    ''' presentation and writes edits back, counts the new source and target sentences, sends a
    ''' non-empty translation to the server when saveTranslation is True, updates the indexes with
    ''' UpdateSourceIndexes, deletes the markers together with either the source copy or the empty
    ''' target, and calls ReplaceRefs. Cancelling a delimiter prompt ends the call with the segment
    ''' still open.
    ''' </summary>
    Public Sub DoCloseShape(ByVal saveTranslation As Boolean)
        Dim nbrSentences As Integer
        Dim nbrSent As Integer
        Dim hasOneSentence As Boolean
        Dim openTagRng As PowerPoint.TextRange = Nothing
        Dim midTagRng As PowerPoint.TextRange = Nothing
        Dim closeTagRng As PowerPoint.TextRange = Nothing
        Dim sourceTextRng As PowerPoint.TextRange = Nothing
        Dim targetTextRng As PowerPoint.TextRange = Nothing
        Dim tempTextRng As PowerPoint.TextRange
        Dim textRng As PowerPoint.TextRange
        Dim endRng As PowerPoint.TextRange
        Dim curSlideTargetRng As PowerPoint.Slide
        Dim curSlideSourceRng As PowerPoint.Slide
        Dim curShapeTargetRng As PowerPoint.Shape
        Dim curSlideIdx As Integer
        Dim curShapeID As String
        Dim curSenIdx As Integer
        Dim firstSenSource As Integer
        Dim lastSenSource As Integer
        Dim firstSenTarget As Integer
        Dim lastSenTarget As Integer
        Dim senScore As Integer
        Dim endSenSource As Integer
        Dim endSenTarget As Integer
        Dim hasTranslation As Boolean
        Dim pastNbrSen As Boolean
        Dim tempStr As String
        Dim startOffset As Integer
        Dim endOffset As Integer
        Dim leftMargin As Integer
        Dim reply As Integer
        Dim endRngIndex As Integer

        ' The target window is activated because the caret selections below are made in it.
        targetPP.Windows(1).Activate()

        ' Get the values of the hidden Current tags
        curSlideIdx = CInt(targetPP.Tags(tagCurSlide))
        curShapeID = targetPP.Tags(tagCurShape)
        curSenIdx = CInt(targetPP.Tags(tagCurSentence))
        isNotes = CInt(targetPP.Tags(tagCurInNotes)) = isInNotes

        ' GetSegmentRanges fills the five ranges from the markers; on False the call ends before
        ' anything is changed.
        If Not GetSegmentRanges(openTagRng, midTagRng, closeTagRng, sourceTextRng, targetTextRng) Then Exit Sub

        ' Get the range that will be translated
        Call GetSourceIndexes(curSenIdx, firstSenSource, lastSenSource, firstSenTarget, lastSenTarget, senScore, endSenSource, endSenTarget)
        tempTextRng = GetSourceRange(curSlideIdx, curShapeID, firstSenSource, lastSenSource)

        If StrComp(Trim(sourceTextRng.Text), "", CompareMethod.Text) = 0 Then
            MsgBox(msgCannotCloseEmptySource, MsgBoxStyle.Exclamation, msgTitleInformation)
            Exit Sub
        End If

        ' If the source text in the Shape does not comform with the values recorded, we fix it.
        ' An earlier group than the shape's last is fixed below, where its new sentence count is
        ' taken, so it is not pasted twice.
        If lastSenSource >= endSenSource And StrComp(Trim(sourceTextRng.Text), Trim(tempTextRng.Text), CompareMethod.Text) <> 0 Then
            ' When the group is the last one in the shape, the edited source is written back to
            ' the source presentation with Copy and Paste, which keeps its formatting, and the
            ' span is fetched again so the comparison below uses the new text.
            sourceTextRng.Copy()
            tempTextRng.Paste()
            tempTextRng = GetSourceRange(curSlideIdx, curShapeID, firstSenSource, lastSenSource)
        End If

        ' AdvanceTrim decides whether a translation was typed; an empty one gets score -1, the
        ' value DoOpenShape and ExpandSegment treat as no stored translation.
        If StrComp(AdvanceTrim(targetTextRng.Text), "", CompareMethod.Text) = 0 Then
            hasTranslation = False
            senScore = -1
        Else
            hasTranslation = True
            senScore = CInt(targetPP.Tags(tagTransScore))
        End If

        If isNotes Then
            curSlideSourceRng = sourcePP.Slides(curSlideIdx).NotesPage(1)
            curSlideTargetRng = targetPP.Slides(curSlideIdx).NotesPage(1)
        Else
            curSlideSourceRng = sourcePP.Slides(curSlideIdx)
            curSlideTargetRng = targetPP.Slides(curSlideIdx)
        End If
        curShapeTargetRng = GetTargetShapeByID(curSlideIdx, curShapeID)

        ' When later sentences follow in the shape, an edited source is written back with Text and
        ' re-measured up to the start of the next source sentence to learn how many sentences it
        ' now holds.
        If lastSenSource < endSenSource Then
            If StrComp(sourceTextRng.Text, tempTextRng.Text, CompareMethod.Text) <> 0 Then
                ' Example: old span at characters 40-59 (startOffset 40, endOffset 60), next
                ' sentence starting at 60, new source of 25 characters: the range re-read is
                ' Characters(40, 25 + 60 - 60), i.e. 40-64. A gap between the old end and the next
                ' sentence is added to the length.
                startOffset = tempTextRng.Start
                endOffset = startOffset + tempTextRng.Length
                textRng = GetSourceRange(curSlideIdx, curShapeID, lastSenSource + 1, lastSenSource + 1)
                leftMargin = textRng.Start
                tempStr = tempTextRng.Text
                tempTextRng.Text = sourceTextRng.Text

                tempTextRng = GetSourceShapeByID(curSlideIdx, curShapeID).TextFrame.TextRange.Characters(startOffset, sourceTextRng.Length + leftMargin - endOffset)
                nbrSent = NbrOfSentencesInRange(tempTextRng, hasOneSentence)
                ' Without the flag the re-measured text has no sentence end before the next
                ' sentence; cancelling puts the old text back with Replace and leaves the segment
                ' open.
                If Not hasOneSentence Then
                    reply = MsgBox(msgNoDelimiterSource, MsgBoxStyle.OkCancel, msgTitleConfirmation)
                    If reply = MsgBoxResult.Cancel Then
                        tempTextRng.Replace(sourceTextRng.Text, tempStr)
                        Exit Sub
                    End If
                Else
                    nbrSent = nbrSent - 1
                End If
            Else
                ' An unchanged source keeps the recorded count, e.g. sentences 3 to 5 give 3.
                nbrSent = lastSenSource - firstSenSource + 1
            End If

            ' For a translated segment the target is measured from its start to the beginning of
            ' the first sentence after the close marker, with the marker deleted first; cancelling
            ' inserts the close marker again with its usual formatting.
            If hasTranslation Then
                endRng = curShapeTargetRng.TextFrame.TextRange.Characters(closeTagRng.Start + closeTagRng.Length, curShapeTargetRng.TextFrame.TextRange.Length - (closeTagRng.Start + closeTagRng.Length - 1))
                endRng = GetSentence(endRng, 1)
                ' Example: target starting at 30, a 3-character close marker, the next sentence at
                ' 54 and 80 characters in all: endRngIndex is 51 and startOffset 77; if the delete
                ' also leaves 77, the difference is 0 and Characters(30, 21) covers 30-50, the
                ' translation up to that sentence.
                endRngIndex = endRng.Start - closeTagRng.Length
                startOffset = curShapeTargetRng.TextFrame.TextRange.Length - closeTagRng.Length
                closeTagRng.Delete()
                endOffset = curShapeTargetRng.TextFrame.TextRange.Length
                endRng = curShapeTargetRng.TextFrame.TextRange.Characters(targetTextRng.Start, endRngIndex - targetTextRng.Start - (startOffset - endOffset))
                nbrSentences = NbrOfSentencesInRange(endRng, hasOneSentence)

                If Not hasOneSentence Then
                    reply = MsgBox(msgNoDelimiterTarget, MsgBoxStyle.OkCancel, msgTitleConfirmation)
                    If reply = MsgBoxResult.Cancel Then
                        closeTagRng = targetTextRng.InsertAfter(closeBalise)
                        With closeTagRng.Font
                            .Name = "Courier New"
                            .Size = sizeBalise
                            .Bold = True
                            .Color.RGB = RGB(153, 0, 153)
                        End With
                        Exit Sub
                    End If
                Else
                    nbrSentences = nbrSentences - 1
                End If
            End If
        Else
            nbrSent = NbrOfSentencesInRange(sourceTextRng, pastNbrSen)
            If pastNbrSen Then nbrSent = nbrSent - 1
            nbrSentences = NbrOfSentencesInRange(targetTextRng, pastNbrSen)
            If pastNbrSen Then nbrSentences = nbrSentences - 1
        End If

        ' Only a non-empty translation is sent, with both sides passed through StripBreaksInRange.
        If hasTranslation And saveTranslation Then
            FusionServer.CloseSegment(StripBreaksInRange(sourceTextRng), StripBreaksInRange(targetTextRng), sourcePP.Name, False)
        End If

        ' Case there is no translation, the target keeps the number of sentences of the source
        If Not hasTranslation Then nbrSentences = nbrSent

        ' UpdateSourceIndexes receives the new source and target counts and the score, -1 when
        ' there is no translation, while tagCurSentence still names the group.
        Call UpdateSourceIndexes(curSenIdx, nbrSent, nbrSentences, senScore, False)

        targetPP.Windows(1).View.GotoSlide(curSlideTargetRng.SlideIndex)
        curShapeTargetRng.Select(MsoTriState.msoTrue)

        ' Deletions run right to left, close marker, target or source text, middle marker, open
        ' marker, so each range still points at its own text when its turn comes.
        If (Not (closeTagRng.Length = 0)) Then closeTagRng.Delete()
        curShapeTargetRng.TextFrame.TextRange.Characters(targetTextRng.Start + targetTextRng.Length + 1, 0).Select()

        ' An untranslated segment keeps the original text, which sits in the source part, and
        ' drops the empty target; a translated one keeps the target and drops the source copy.
        If (Not hasTranslation) And (Not (targetTextRng.Length = 0)) Then targetTextRng.Delete()
        midTagRng.Delete()
        If hasTranslation Then sourceTextRng.Delete()
        openTagRng.Delete()

        Call GetCurWindow()
        Call GetCurSelection()
        Try
            ' Collapses the caret to the end of the current selection.
            curSel.TextRange.Characters(curSel.TextRange.Length, 0).Select()
        Finally
            Call ReleaseSelection()
            Call ReleaseWindow()
        End Try

        Call ReplaceRefs()
    End Sub

    Public Sub RestoreSource()
        If Not IsDocumentReady() Then Exit Sub
        If Not isSet Then
            If Not SetDocs() Then Exit Sub
        End If

        If Not IsSegmentOpen() Then
            MsgBox("No segment is open in the presentation! Cannot restore source!")
            Exit Sub
        End If

        Call DoRestoreSource()
    End Sub

    ''' <summary>
    ''' Discards the open segment's translation. It shows the tagged slide, on the notes page when
    ''' tagged so, counts the sentences of the source part, records them with 0 target sentences and
    ''' score -1, then removes the close marker, the translation and the middle and open markers,
    ''' leaving the source part as the shape's text.
    ''' </summary>
    Public Sub DoRestoreSource()
        Dim closeTagRng As PowerPoint.TextRange = Nothing
        Dim midTagRng As PowerPoint.TextRange = Nothing
        Dim openTagRng As PowerPoint.TextRange = Nothing
        Dim curSlideIdx As Integer
        Dim curShapeID As String
        Dim curSenIdx As Integer
        Dim nbrSenSource As Integer
        Dim targetTextRng As PowerPoint.TextRange = Nothing
        Dim sourceTextRng As PowerPoint.TextRange = Nothing
        Dim curSlide As Microsoft.Office.Interop.PowerPoint.Slide
        Dim pastNbrSen As Boolean
        Dim curShapeRng As PowerPoint.Shape

        ' Get the values of the hidden Current tags
        curSlideIdx = CInt(targetPP.Tags(tagCurSlide))
        curShapeID = targetPP.Tags(tagCurShape)
        curSenIdx = CInt(targetPP.Tags(tagCurSentence))
        isNotes = CInt(targetPP.Tags(tagCurInNotes)) = isInNotes

        ' The result of DisplayTargetPP is not checked; the slide is then shown in the target
        ' window and the shape selected.
        Call DisplayTargetPP()

        If isNotes Then
            targetPP.Windows(1).View.GotoSlide(targetPP.Slides(curSlideIdx).SlideIndex)
            targetPP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNotesPage
        Else
            targetPP.Windows(1).View.GotoSlide(targetPP.Slides(curSlideIdx).SlideIndex)
        End If

        curShapeRng = GetTargetShapeByID(curSlideIdx, curShapeID)
        curShapeRng.Select(MsoTriState.msoTrue)

        If isNotes Then
            curSlide = sourcePP.Slides(curSlideIdx).NotesPage(1)
        Else
            curSlide = sourcePP.Slides(curSlideIdx)
        End If

        If Not GetSegmentRanges(openTagRng, midTagRng, closeTagRng, sourceTextRng, targetTextRng) Then Exit Sub
        If StrComp(Trim(sourceTextRng.Text), "", CompareMethod.Text) = 0 Then GoTo exitSubBecauseOfEmptySentence

        ' The number of source sentences goes to UpdateSourceIndexes with 0 target sentences and
        ' score -1.
        nbrSenSource = NbrOfSentencesInRange(sourceTextRng, pastNbrSen)
        If pastNbrSen Then nbrSenSource = nbrSenSource - 1

        ' Update the source indexes to account for removal of translations
        Call UpdateSourceIndexes(curSenIdx, nbrSenSource, 0, -1, True)

        ' Remove the translation text and the tag texts from the target text
        curShapeRng.TextFrame.TextRange.Characters(closeTagRng.Start + Len(closeBalise) + 1, 0).Select()

        ' As in DoCloseShape, deletion runs right to left; the caret was placed just past the
        ' close marker beforehand.
        closeTagRng.Delete()
        If Not String.IsNullOrEmpty(targetTextRng.Text) Then targetTextRng.Delete()
        midTagRng.Delete()
        openTagRng.Delete()

        Call ReplaceRefs()

        Exit Sub

' Reached only for a blank source part, before anything has been changed.
exitSubBecauseOfEmptySentence:
        MsgBox(msgCannotCloseEmptySource, MsgBoxStyle.OkOnly, Nothing)
    End Sub

    ''' <summary>
    ''' Writes the current position into targetPP's tags: slide index, the tagShapeID of the owning
    ''' shape (group item, table or plain shape), for tables from version 12 also the row and
    ''' column, the module's curSenIdx, and isInNotes or notInNotes. OpenShape calls it before
    ''' DoOpenShape.
    ''' </summary>
    Public Sub SetCurInfoInTags()
        Dim curSlideIdx As Integer

        Call GetCurWindow()
        Call GetCurSelection()
        Try
            curSlideIdx = curSel.SlideRange(1).SlideIndex
            targetPP.Tags.Add(tagCurSlide, curSlideIdx)

            ' Before version 12 the tag of the cell's own shape is stored; from version 12 the
            ' table shape's tag is stored together with the cell's row and column.
            If (curSel.ShapeRange(1).Type = MsoShapeType.msoTable) Or curSel.ShapeRange(1).HasTable Then
                If Val(curApp.Version) < 12 Then
                    targetPP.Tags.Add(tagCurShape, curSel.TextRange.Parent.Parent.Tags(tagShapeID))
                Else
                    Dim iRow As Integer
                    Dim iCol As Integer
                    Dim tempDirect As Boolean = DirectionReverse

                    ' GetTableShapeIndex runs with DirectionReverse False so the top row of the
                    ' selection is stored, and the flag is then restored for the search in
                    ' progress.
                    DirectionReverse = False
                    Call GetTableShapeIndex(iRow, iCol)
                    DirectionReverse = tempDirect

                    targetPP.Tags.Add(tagCurShape, curSel.ShapeRange(1).Tags(tagShapeID))
                    targetPP.Tags.Add(tagCurRow, CStr(iRow))
                    targetPP.Tags.Add(tagCurCol, CStr(iCol))
                End If
            ElseIf (curSel.ShapeRange(1).Type = MsoShapeType.msoGroup) Then
                targetPP.Tags.Add(tagCurShape, curSel.TextRange.Parent.Parent.Tags(tagShapeID))
            Else
                targetPP.Tags.Add(tagCurShape, curSel.ShapeRange(1).Tags(tagShapeID))
            End If

            ' curSenIdx is the module field last set by OpenSelection or OpenPrevious.
            targetPP.Tags.Add(tagCurSentence, curSenIdx)

            If isNotes Then
                targetPP.Tags.Add(tagCurInNotes, isInNotes)
            Else
                targetPP.Tags.Add(tagCurInNotes, notInNotes)
            End If
        Finally
            Call ReleaseSelection()
            Call ReleaseWindow()
        End Try
    End Sub

    ''' <summary>
    ''' OpenShape treats an empty tagCurShape as no open segment, so deleting it ends the open
    ''' state; tagCurRow, tagCurCol and tagTransScore are not deleted here.
    ''' </summary>
    Public Sub ClearCurInfoInTags()
        targetPP.Tags.Delete(tagCurSlide)
        targetPP.Tags.Delete(tagCurShape)
        targetPP.Tags.Delete(tagWordWrap)
        targetPP.Tags.Delete(tagCurSentence)
        targetPP.Tags.Delete(tagCurTGroupStart)
        targetPP.Tags.Delete(tagCurInNotes)
    End Sub

    ''' <summary>
    ''' Copies each current-segment tag to its tagPrev* counterpart and then deletes the current
    ''' ones, so it must come after every closing step that still reads tagCur*.
    ''' </summary>
    Public Sub ReplaceRefs()
        targetPP.Tags.Add(tagPrevSlide, targetPP.Tags(tagCurSlide))
        targetPP.Tags.Add(tagPrevShape, targetPP.Tags(tagCurShape))
        targetPP.Tags.Add(tagPrevSentence, targetPP.Tags(tagCurSentence))
        targetPP.Tags.Add(tagPrevTGroupStart, targetPP.Tags(tagCurTGroupStart))
        targetPP.Tags.Add(tagPrevInNotes, targetPP.Tags(tagCurInNotes))

        Call ClearCurInfoInTags()
    End Sub

    ''' <summary>
    ''' Writes the markers into the target text. With hasTranslation the existing target text stays
    ''' as the translation: close and open markers go around it, the source is pasted right after
    ''' the open marker and the middle marker follows it. Otherwise the target text becomes the
    ''' source part, and the middle marker, transText and close marker go after it and the open
    ''' marker before it. The caret ends at the translation part.
    ''' </summary>
    Public Sub HighlightParagraph(ByVal sourceDocRng As PowerPoint.TextRange, ByVal targetDocRng As PowerPoint.TextRange, ByVal transText As String, ByVal transScore As Integer, ByVal hasTranslation As Boolean)

        Dim prevLength As Integer
        Dim nFont As String
        Dim nSize As Integer
        Dim nBold As Boolean
        Dim nColor As Integer
        Dim openTagRng As PowerPoint.TextRange
        Dim translatedTextRng As PowerPoint.TextRange
        Dim closeTagRng As PowerPoint.TextRange
        Dim midTagRng As PowerPoint.TextRange
        Dim copyTrans As Boolean = False

        ' Retrieving properties of the source paragraph
        nFont = sourceDocRng.Font.Name
        nSize = CInt(sourceDocRng.Font.Size)
        nBold = sourceDocRng.Font.Bold
        nColor = sourceDocRng.Font.Color.RGB


        ' test for case that segment has length 0
        If (String.IsNullOrEmpty(nFont)) Or (nSize <= 1) Then
            nFont = sourceDocRng.Characters(sourceDocRng.Length - 1, 1).Font.Name
            nSize = sourceDocRng.Characters(sourceDocRng.Length - 1, 1).Font.Size
            nBold = sourceDocRng.Characters(sourceDocRng.Length - 1, 1).Font.Bold
            nColor = sourceDocRng.Characters(sourceDocRng.Length - 1, 1).Font.Color.RGB
        End If

        ' Case the targetLanguage has not yet been set, we use English (Canada)
        If targetPP.Tags(tagTargetLang) = "" Then
            targetPP.Tags.Add(tagTargetLang, CStr(MsoLanguageID.msoLanguageIDEnglishCanadian))
        End If
        ' The language stored in tagTargetLang is applied to the whole target range.
        targetDocRng.LanguageID = targetPP.Tags(tagTargetLang)

        If hasTranslation Then
            ' The translation exists
            ' Insert the Close Balise
            closeTagRng = targetDocRng.InsertAfter(closeBalise)
            ' On slides any click hyperlink on each inserted piece is removed; in notes this call
            ' is skipped.
            If Not isNotes Then closeTagRng.ActionSettings(PowerPoint.PpMouseActivation.ppMouseClick).Hyperlink.Delete()
            With closeTagRng.Font
                .Name = "Courier New"
                .Size = sizeBalise
                .Bold = True
                .Color.RGB = RGB(153, 0, 153)
            End With

            ' Insert the Open Balise
            openTagRng = targetDocRng.InsertBefore(openBalise)
            With openTagRng.Font
                .Name = "Courier New"
                .Size = sizeBalise
                .Bold = True
                .Color.RGB = RGB(153, 0, 153)
            End With
            ' The caret is put right after the open marker so the clipboard source is pasted
            ' there.
            openTagRng.Characters(openTagRng.Length + 1, 0).Select()

            sourceDocRng.Copy()
            Call GetCurWindow()
            Call GetCurSelection()
            Try
                ' Pasting the Source in target
                If Val(curApp.Version) < 12 Then
                    curSel.TextRange.Paste()
                    translatedTextRng = curWindow.Selection.TextRange
                Else
                    translatedTextRng = curSel.TextRange.Paste()
                End If
            Finally
                Call ReleaseSelection()
                Call ReleaseWindow()
            End Try

            If Not isNotes Then openTagRng.ActionSettings(PowerPoint.PpMouseActivation.ppMouseClick).Hyperlink.Delete()

            ' The pasted range is cut to the source length plus 2, then a trailing and a leading
            ' space are removed; when Delete did not shorten the range object, it is shortened by
            ' hand. Example: a 20-character source gives 22 characters, and a deleted trailing
            ' space leaves 21.
            translatedTextRng = translatedTextRng.Characters(1, sourceDocRng.Length + 2)

            If StrComp(translatedTextRng.Characters(translatedTextRng.Length, 1).Text, " ", CompareMethod.Text) = 0 Then
                prevLength = translatedTextRng.Length
                translatedTextRng.Characters(translatedTextRng.Length, 1).Delete()
                If translatedTextRng.Length = prevLength Then translatedTextRng = translatedTextRng.Characters(1, prevLength - 1)
            End If

            If StrComp(translatedTextRng.Characters(1, 1).Text, " ", CompareMethod.Text) = 0 Then
                prevLength = translatedTextRng.Length
                translatedTextRng.Characters(1, 1).Delete()
                If translatedTextRng.Length = prevLength Then translatedTextRng = translatedTextRng.Characters(1, prevLength - 1)
            End If

            ' Inserting the Score
            midTagRng = translatedTextRng.InsertAfter("<}" & CStr(transScore) & "{>")
            If Not isNotes Then midTagRng.ActionSettings(PowerPoint.PpMouseActivation.ppMouseClick).Hyperlink.Delete()
            With midTagRng.Font
                .Name = "Courier New"
                .Size = sizeBalise
                .Bold = True
                .Color.RGB = RGB(153, 0, 153)
            End With

            midTagRng.Characters(midTagRng.Length + 1, 0).Select()
        Else
            midTagRng = targetDocRng.InsertAfter("<}" & CStr(transScore) & "{>")
            If Not isNotes Then midTagRng.ActionSettings(PowerPoint.PpMouseActivation.ppMouseClick).Hyperlink.Delete()
            With midTagRng.Font
                .Name = "Courier New"
                .Size = sizeBalise
                .Bold = True
                .Color.RGB = RGB(153, 0, 153)
            End With

            ' An empty suggestion becomes one space, so the translation range exists to carry
            ' formatting and language, and copyTrans later selects that space so typing replaces
            ' it.
            If StrComp(transText, "", CompareMethod.Text) = 0 Then
                transText = " "
                copyTrans = True
            End If

            translatedTextRng = midTagRng.InsertAfter(transText)
            If Not isNotes Then translatedTextRng.ActionSettings(PowerPoint.PpMouseActivation.ppMouseClick).Hyperlink.Delete()

            ' The translation takes the font name, size, bold and colour read from the source at
            ' the start.
            With translatedTextRng.Font
                .Name = nFont
                .Size = nSize
                .Bold = nBold
                .Color.RGB = nColor
            End With

            translatedTextRng.LanguageID = targetPP.Tags(tagTargetLang)

            closeTagRng = translatedTextRng.InsertAfter(closeBalise)

            If Not isNotes Then closeTagRng.ActionSettings(PowerPoint.PpMouseActivation.ppMouseClick).Hyperlink.Delete()

            With closeTagRng.Font
                .Name = "Courier New"
                .Size = sizeBalise
                .Bold = True
                .Color.RGB = RGB(153, 0, 153)
            End With

            openTagRng = targetDocRng.InsertBefore(openBalise)
            If Not isNotes Then openTagRng.ActionSettings(PowerPoint.PpMouseActivation.ppMouseClick).Hyperlink.Delete()

            With openTagRng.Font
                .Name = "Courier New"
                .Size = sizeBalise
                .Bold = True
                .Color.RGB = RGB(153, 0, 153)
            End With

            If copyTrans Then
                If Val(curApp.Version) < 12 Then
                    translatedTextRng.Characters(openTagRng.Length + 1, 1).Select()
                Else
                    translatedTextRng.Characters(1, 1).Select()
                End If
            Else
                If Val(curApp.Version) < 12 Then
                    translatedTextRng.Characters(translatedTextRng.Length + 1, 0).Select()
                Else
                    translatedTextRng.Characters(translatedTextRng.Length - (closeTagRng.Length) + 1, 0).Select()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws a filled rectangle named hlBox behind textRng on its slide. It starts at the text
    ''' bounds padded by 2 points, widens line by line to cover each line's left and right bounds
    ''' plus the margin, takes its height from the last line's bottom, and is sent backward until it
    ''' is no higher in the z-order than the slide's first shape.
    ''' </summary>
    Public Sub BoxParagraph(ByVal textRng As PowerPoint.TextRange)
        Dim lineIndex As Integer
        Dim margin As Integer
        Dim curShapeRng As PowerPoint.Shape
        Dim curSlideRng As PowerPoint.Slide

        margin = 2
        curSlideRng = textRng.Parent.Parent.Parent

        curShapeRng = curSlideRng.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, textRng.BoundLeft - margin, textRng.BoundTop - margin, textRng.BoundWidth + margin, textRng.BoundHeight + margin)
        For lineIndex = 1 To textRng.Lines(-1, -1).Count
            With textRng.Lines(lineIndex, -1)
                ' Example: box at Left 98, Width 104 (right edge 202) and a line from 90 to 210:
                ' Width becomes max(202, 212) - min(98, 88) = 124, then Left becomes 88. Width is
                ' computed first because it needs the old Left.
                curShapeRng.Width = Max(curShapeRng.Left + curShapeRng.Width, .BoundLeft + .BoundWidth + margin) - Min(curShapeRng.Left, .BoundLeft - margin)
                curShapeRng.Left = Min(curShapeRng.Left, .BoundLeft - margin)
                curShapeRng.Height = .BoundTop + .BoundHeight + margin - curShapeRng.Top
            End With
        Next lineIndex

        With curShapeRng
            .Fill.Visible = MsoTriState.msoTrue
            .Fill.Solid()
            .Fill.ForeColor.RGB = RGB(255, 204, 153)
            .Fill.Transparency = 0.0#
            .Line.Visible = MsoTriState.msoTrue
            .Line.ForeColor.RGB = RGB(255, 102, 0)
            .Name = hlBox
            ' Send Box Backwards
            Do While .ZOrderPosition > curSlideRng.Shapes(1).ZOrderPosition
                .ZOrder(MsoZOrderCmd.msoSendBackward)
            Loop
        End With
    End Sub

    Public Sub UnHighlight()
    End Sub

    Public Sub UnBoxParagraph(ByVal slRange As Microsoft.Office.Interop.PowerPoint.Slide)
        ' Resume Next makes the call do nothing when the slide has no shape named hlBox.
        On Error Resume Next
        slRange.Shapes(hlBox).Delete()
    End Sub

    ''' <summary>
    ''' Copies the selected source shape's text back over its target counterpart after confirmation.
    ''' The source window must be active; the target shape is found by tagShapeID, text is pasted
    ''' item by item, cell by cell or as a whole, SetDefaultShapeMapping is called for each piece,
    ''' and position, size and z-order are copied. Open-segment tags for that shape are then
    ''' cleared.
    ''' </summary>
    Public Sub RestoreShape()
        Dim curSlideIdx As Integer
        Dim curShapeID As String
        Dim slideIdx As Integer
        Dim shapeID As String
        Dim cShapeCount As Integer
        Dim subShapeIdx As Integer
        Dim rowIdx As Integer
        Dim colIdx As Integer
        Dim rowCount As Integer
        Dim colCount As Integer
        Dim tgtSlideOrder As Integer
        Dim reply As Integer
        Dim tgtShapeRng As PowerPoint.Shape = Nothing
        Dim srcShapeRng As PowerPoint.Shape = Nothing
        Dim selShapeName As String
        Dim ourShapeLst() As String = Nothing
        Dim idx As Integer
        Dim curSlide As Microsoft.Office.Interop.PowerPoint.Slide

        ' Confirm that we wish to go ahead because the translation might be lost
        reply = MsgBox(msgConfirmRestoreShape, MsgBoxStyle.OkCancel, msgTitleConfirmation)
        If reply = MsgBoxResult.Cancel Then Exit Sub

        If Not isSet Then
            If Not SetDocs() Then Exit Sub
        End If

        If Not sourcePP.Windows(1).Active Then
            MsgBox(msgSelectShapeToRestore, MsgBoxStyle.Exclamation, msgTitleInformation)
            Exit Sub
        End If

        ' The source window's view type decides whether a notes shape is being restored.
        isNotes = sourcePP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNotesPage
        isTable = False
        curSlideIdx = sourcePP.Windows(1).Selection.SlideRange(1).SlideIndex

        curShapeID = sourcePP.Windows(1).Selection.ShapeRange(1).Tags(tagShapeID)
        ' The source shape's z-order position is kept so the target's stacking can be matched
        ' below.
        tgtSlideOrder = sourcePP.Windows(1).Selection.ShapeRange(1).ZOrderPosition

        srcShapeRng = sourcePP.Windows(1).Selection.ShapeRange(1)
        Try
            If srcShapeRng.Type = MsoShapeType.msoGroup Then
                reply = MsgBox(msgConfirmRestoreGroup, MsgBoxStyle.OkCancel, msgTitleConfirmation)
                If reply = MsgBoxResult.Cancel Then Exit Sub

                ' The target slide is the one at the index of the current selection's slide.
                Call GetCurWindow()
                Call GetCurSelection()

                Try
                    curSlide = (targetPP.Slides(curSel.SlideRange(1).SlideIndex))
                Finally
                    Call ReleaseSelection()
                    Call ReleaseWindow()
                End Try

                For cShapeCount = 1 To curSlide.Shapes.Count
                    If curSlide.Shapes(cShapeCount).Tags(tagShapeID) = srcShapeRng.Tags(tagShapeID) Then
                        tgtShapeRng = curSlide.Shapes(cShapeCount)
                        GoTo LoopOutside1
                    End If
                Next cShapeCount
            ElseIf (srcShapeRng.Type = MsoShapeType.msoTable) Or srcShapeRng.HasTable Then
                reply = MsgBox(msgConfirmRestoreTable, MsgBoxStyle.OkCancel, msgTitleConfirmation)
                If reply = MsgBoxResult.Cancel Then Exit Sub

                Call GetCurWindow()
                Call GetCurSelection()

                Try
                    curSlide = (targetPP.Slides(curSel.SlideRange(1).SlideIndex))
                Finally
                    Call ReleaseSelection()
                    Call ReleaseWindow()
                End Try

                For cShapeCount = 1 To curSlide.Shapes.Count
                    If curSlide.Shapes(cShapeCount).Tags(tagShapeID) = srcShapeRng.Tags(tagShapeID) Then
                        tgtShapeRng = curSlide.Shapes(cShapeCount)
                        GoTo LoopOutside1
                    End If
                Next cShapeCount
            ElseIf srcShapeRng.HasTextFrame Then
                tgtShapeRng = GetTargetShapeByID(curSlideIdx, curShapeID)
            End If
        Catch
        End Try

LoopOutside1:
        ' Any failure in the lookup above leaves tgtShapeRng as Nothing and ends here.
        If tgtShapeRng Is Nothing Then
            MsgBox(msgErrorRestoreShapeNotFound, MsgBoxStyle.OkOnly, Nothing)
            Exit Sub
        End If

        targetPP.Windows(1).Activate()

        If srcShapeRng.Type = MsoShapeType.msoGroup Then
            ' Replace group items
            For subShapeIdx = 1 To srcShapeRng.GroupItems.Count
                If srcShapeRng.GroupItems(subShapeIdx).HasTextFrame Then
                    srcShapeRng.GroupItems(subShapeIdx).TextFrame.TextRange.Copy()
                    tgtShapeRng.GroupItems(subShapeIdx).TextFrame.TextRange.Paste()

                    selShapeName = srcShapeRng.GroupItems(subShapeIdx).Tags(tagShapeID)
                    Call SetDefaultShapeMapping(curSlideIdx, selShapeName, selShapeName, rowIdx, colIdx)
                End If
            Next subShapeIdx

        ElseIf (srcShapeRng.Type = MsoShapeType.msoTable) Or srcShapeRng.HasTable Then
            For rowCount = 1 To srcShapeRng.Table.Rows.Count
                For colCount = 1 To srcShapeRng.Table.Columns.Count
                    ' Cells are paired by row and column, and each cell is copied whether or not
                    ' it holds text.
                    srcShapeRng.Table.Cell(rowCount, colCount).Shape.TextFrame.TextRange.Copy()
                    tgtShapeRng.Table.Cell(rowCount, colCount).Shape.TextFrame.TextRange.Paste()

                    If Val(curApp.Version) >= 12 Then
                        ' From version 12 the mapping name is the table's tag, "_r", the row number,
                        ' "_c" and the column number, as TranslateShape writes it; the cell is
                        ' found through the current row and column tags.
                        ReDim ourShapeLst(4)
                        ourShapeLst(0) = curShapeID
                        ourShapeLst(1) = "_r"
                        ourShapeLst(2) = CStr(rowCount)
                        ourShapeLst(3) = "_c"
                        ourShapeLst(4) = CStr(colCount)
                        selShapeName = String.Concat(ourShapeLst)
                        targetPP.Tags.Add(tagCurRow, rowCount)
                        targetPP.Tags.Add(tagCurCol, colCount)
                        isTable = True
                    Else
                        selShapeName = srcShapeRng.Table.Cell(rowCount, colCount).Shape.Tags(tagShapeID)
                    End If

                    Call SetDefaultShapeMapping(curSlideIdx, curShapeID, selShapeName, rowIdx, colIdx)
                Next colCount
            Next rowCount
        Else
            srcShapeRng.TextFrame.TextRange.Copy()
            tgtShapeRng.TextFrame.TextRange.Paste()

            selShapeName = curShapeID

            Call SetDefaultShapeMapping(curSlideIdx, curShapeID, selShapeName, rowIdx, colIdx)
        End If

        tgtShapeRng.Top = srcShapeRng.Top
        tgtShapeRng.Left = srcShapeRng.Left
        tgtShapeRng.Height = srcShapeRng.Height
        tgtShapeRng.Width = srcShapeRng.Width
        idx = 0
        ' The target is sent back one step at a time while it is above the source's position, with
        ' at most 100 steps so the loop ends even if the position stops changing.
        While (tgtShapeRng.ZOrderPosition > tgtSlideOrder) And idx < 100
            tgtShapeRng.ZOrder(MsoZOrderCmd.msoSendBackward)
            idx = idx + 1
        End While
        tgtShapeRng.Select(MsoTriState.msoTrue)

        ' When the restored shape is the one tagged as open, its tagCur* values are cleared so no
        ' open segment remains; a slide tag CInt cannot read is ignored.
        If targetPP.Tags(tagCurSlide) <> "" Then
            Try
                slideIdx = CInt(targetPP.Tags(tagCurSlide))
                shapeID = targetPP.Tags(tagCurShape)
                If (slideIdx = curSlideIdx And curShapeID = shapeID) Then
                    Call ClearCurInfoInTags()
                End If
            Catch
            End Try
        End If
    End Sub

    Public Sub OpenSegment()
        ' A form, macro, or another shape is selected
        If Not IsDocumentReady() Then Exit Sub

        If Not isSet Then
            If Not SetDocs() Then Exit Sub
        End If

        If IsSegmentOpen() Then
            MsgBox(msgSegmentAlreadyOpen, MsgBoxStyle.Exclamation, msgTitleInformation)
            Exit Sub
        End If

        ' True asks the server for a suggestion for the new segment.
        OpenSelection(True)
    End Sub

    Public Sub OpenSegmentNoGet()
        ' A form, macro, or another shape is selected
        If Not IsDocumentReady() Then Exit Sub

        If Not isSet Then
            If Not SetDocs() Then Exit Sub
        End If

        If IsSegmentOpen() Then
            MsgBox(msgSegmentAlreadyOpen, MsgBoxStyle.Exclamation, msgTitleInformation)
            Exit Sub
        End If

        ' False opens the segment with an empty translation part.
        OpenSelection(False)
    End Sub

    Public Sub CloseSegment()
        ' A form, macro, or another shape is selected
        If Not IsDocumentReady() Then Exit Sub

        If Not isSet Then
            If Not SetDocs() Then Exit Sub
        End If

        If Not IsSegmentOpen() Then
            MsgBox(msgNoSegmentOpen, MsgBoxStyle.Exclamation, msgTitleInformation)
            Exit Sub
        End If

        ' True sends the translation to the server on close.
        CloseShape(True)
    End Sub

    Public Sub CloseSegmentNoSave()
        ' A form, macro, or another shape is selected
        If Not IsDocumentReady() Then Exit Sub

        If Not isSet Then
            If Not SetDocs() Then Exit Sub
        End If

        If Not IsSegmentOpen() Then
            MsgBox(msgNoSegmentOpen, MsgBoxStyle.Exclamation, msgTitleInformation)
            Exit Sub
        End If

        CloseShape(False)
    End Sub

    Public Sub NextSegment()
        ' A form, macro, or another shape is selected
        If Not IsDocumentReady() Then Exit Sub

        If Not isSet Then
            If Not SetDocs() Then Exit Sub
        End If

        ' An open segment is saved and closed first; only a text selection then calls
        ' MoveCaretToNextsentence before OpenSelection.
        If IsSegmentOpen() Then CloseShape(True)

        Call GetCurWindow()
        Call GetCurSelection()
        Try
            If curSel.Type = PowerPoint.PpSelectionType.ppSelectionText Then Call MoveCaretToNextsentence()
        Finally
            Call ReleaseSelection()
            Call ReleaseWindow()
        End Try

        OpenSelection(True)
    End Sub

    Public Sub NextSegmentNoSave()
        ' A form, macro, or another shape is selected
        If Not IsDocumentReady() Then Exit Sub

        If Not isSet Then
            If Not SetDocs() Then Exit Sub
        End If

        ' Unlike NextSegment, no caret move is made between closing and OpenSelection.
        If IsSegmentOpen() Then CloseShape(False)

        OpenSelection(True)
    End Sub

    Public Sub NextSegmentNoGet()
        ' A form, macro, or another shape is selected
        If Not IsDocumentReady() Then Exit Sub

        If Not isSet Then
            If Not SetDocs() Then Exit Sub
        End If

        If IsSegmentOpen() Then CloseShape(True)

        OpenSelection(False)
    End Sub

    Public Sub NextSegmentNoSaveNoGet()
        ' A form, macro, or another shape is selected
        If Not IsDocumentReady() Then Exit Sub

        If Not isSet Then
            If Not SetDocs() Then Exit Sub
        End If

        If IsSegmentOpen() Then CloseShape(False)

        OpenSelection(False)
    End Sub

    Public Sub PreviousSegment()
        ' A form, macro, or another shape is selected
        If Not IsDocumentReady() Then Exit Sub

        If Not isSet Then
            If Not SetDocs() Then Exit Sub
        End If

        ' After closing, MoveCaretToPrevious positions the caret; with no open segment
        ' MoveCaretToPreviousSentence does; OpenPrevious searches backward from there. The four
        ' Previous variants differ only in the flags passed to CloseShape and OpenPrevious.
        If IsSegmentOpen() Then
            CloseShape(True)
            Call MoveCaretToPrevious()
        Else
            Call MoveCaretToPreviousSentence()
        End If

        OpenPrevious(True)
    End Sub

    Public Sub PreviousSegmentNoSave()
        ' A form, macro, or another shape is selected
        If Not IsDocumentReady() Then Exit Sub

        If Not isSet Then
            If Not SetDocs() Then Exit Sub
        End If

        If IsSegmentOpen() Then
            CloseShape(False)
            Call MoveCaretToPrevious()
        Else
            Call MoveCaretToPreviousSentence()
        End If

        OpenPrevious(True)
    End Sub

    Public Sub PreviousSegmentNoGet()
        ' A form, macro, or another shape is selected
        If Not IsDocumentReady() Then Exit Sub

        If Not isSet Then
            If Not SetDocs() Then Exit Sub
        End If

        If IsSegmentOpen() Then
            CloseShape(True)
            Call MoveCaretToPrevious()
        Else
            Call MoveCaretToPreviousSentence()
        End If

        OpenPrevious(False)
    End Sub

    Public Sub PreviousSegmentNoSaveNoGet()
        ' A form, macro, or another shape is selected
        If Not IsDocumentReady() Then Exit Sub

        If Not isSet Then
            If Not SetDocs() Then Exit Sub
        End If

        If IsSegmentOpen() Then
            CloseShape(False)
            Call MoveCaretToPrevious()
        Else
            Call MoveCaretToPreviousSentence()
        End If

        OpenPrevious(False)
    End Sub

    ''' <summary>
    ''' Replaces the open segment's translation with a copy of its source part through the
    ''' clipboard, finds the pasted text by searching for the trimmed source after the middle
    ''' marker, removes a single space on either side of it if present, and leaves the caret at its
    ''' end.
    ''' </summary>
    Public Sub CopySourceToTarget()
        Dim openTagRng As PowerPoint.TextRange = Nothing
        Dim midTagRng As PowerPoint.TextRange = Nothing
        Dim closeTagRng As PowerPoint.TextRange = Nothing
        Dim parentRng As PowerPoint.TextRange = Nothing
        Dim newSelRng As PowerPoint.TextRange = Nothing
        Dim newSourceRng As PowerPoint.TextRange = Nothing

        ' A form, macro, or another shape is selected
        If Not IsDocumentReady() Then Exit Sub

        If Not isSet Then
            If Not SetDocs() Then Exit Sub
        End If

        If Not IsSegmentOpen() Then
            MsgBox(msgNoSegmentToCopy, MsgBoxStyle.Exclamation, msgTitleInformation)
            Exit Sub
        End If

        isNotes = CInt(targetPP.Tags(tagCurInNotes)) = isInNotes

        If Not GetSegmentRanges(openTagRng, midTagRng, closeTagRng, newSourceRng, newSelRng) Then Exit Sub

        newSourceRng.Copy()
        newSelRng.Paste()
        parentRng = newSelRng.Parent.TextRange
        ' Find starts from the middle marker, so the source part before it is not matched.
        newSelRng = parentRng.Find(Trim(newSourceRng.Text), midTagRng.Start)

        ' Remove the possibly problematic leading and trailing white spaces
        If isSpace(parentRng.Characters(newSelRng.Start + newSelRng.Length, 1).Text) Then
            parentRng.Characters(newSelRng.Start + newSelRng.Length, 1).Delete()
        End If

        If isSpace(parentRng.Characters(newSelRng.Start - 1, 1).Text) Then
            parentRng.Characters(newSelRng.Start - 1, 1).Delete()
        End If

        newSelRng.Characters(newSelRng.Length + 1, 0).Select()
    End Sub

    ''' <summary>
    ''' Grows the open segment by the next source sentence. It refuses when the group ends at the
    ''' shape's last sentence or the next group has a stored translation, merges the indexes with
    ''' ExpandSourceIndexes, deletes the next sentence from the target after the close marker,
    ''' pastes the extended source span over the source part and re-reads the markers; a segment
    ''' without a translation then receives the server's new suggestion and score.
    ''' </summary>
    Public Sub ExpandSegment()
        Dim curSlideIdx As Integer
        Dim curShapeID As String
        Dim curSenIdx As Integer
        Dim firstSenSource As Integer
        Dim lastSenSource As Integer
        Dim firstSenTarget As Integer
        Dim lastSenTarget As Integer
        Dim senScore As Integer
        Dim endSenSource As Integer
        Dim endSenTarget As Integer
        Dim nextSenIdx As Integer
        Dim nextFirstSenSource As Integer
        Dim nextLastSenSource As Integer
        Dim nextFirstSenTarget As Integer
        Dim nextLastSenTarget As Integer
        Dim nextScore As Integer
        Dim nbrSenSource As Integer
        Dim curShapeRng As PowerPoint.Shape
        Dim fullText As String
        Dim hasTranslation As Boolean
        Dim openTagRng As PowerPoint.TextRange = Nothing
        Dim midTagRng As PowerPoint.TextRange = Nothing
        Dim closeTagRng As PowerPoint.TextRange = Nothing
        Dim sourceTextRng As PowerPoint.TextRange = Nothing
        Dim targetTextRng As PowerPoint.TextRange = Nothing
        Dim textRng As PowerPoint.TextRange = Nothing
        Dim shapeTextRng As PowerPoint.TextRange
        Dim nextAreaTextRng As PowerPoint.TextRange = Nothing
        Dim newStartOffset As Integer
        Dim pastNbrSen As Boolean
        Dim tResult As String = ""
        Dim tempIndex As Integer

        ' A form, macro, or another shape is selected
        If Not IsDocumentReady() Then Exit Sub

        If Not isSet Then
            If Not SetDocs() Then Exit Sub
        End If

        If Not IsSegmentOpen() Then
            MsgBox(msgExpandNotOpen, MsgBoxStyle.Exclamation, msgTitleInformation)
            Exit Sub
        End If

        Call SetBusy()

        Try
            curSlideIdx = CInt(targetPP.Tags(tagCurSlide))
            curShapeID = targetPP.Tags(tagCurShape)
            curSenIdx = CInt(targetPP.Tags(tagCurSentence))
            isNotes = CInt(targetPP.Tags(tagCurInNotes)) = isInNotes

            Call GetSourceIndexes(curSenIdx, firstSenSource, lastSenSource, firstSenTarget, lastSenTarget, senScore, endSenSource, endSenTarget)

            curShapeRng = GetSourceShapeByID(curSlideIdx, curShapeID)
            ' Sentence count of the whole source shape; a group already ending at or past it has
            ' nothing to add.
            nbrSenSource = NbrOfSentencesInRange(curShapeRng.TextFrame.TextRange, pastNbrSen)
            If pastNbrSen Then nbrSenSource = nbrSenSource - 1

            If lastSenSource >= nbrSenSource Then
                MsgBox(msgCannotExpandEnd, MsgBoxStyle.Information, msgTitleInformation)
                Exit Sub
            End If

            nextSenIdx = lastSenSource + 1
            Call GetSourceIndexes(nextSenIdx, nextFirstSenSource, nextLastSenSource, nextFirstSenTarget, nextLastSenTarget, nextScore, endSenSource, endSenTarget)

            ' Any score other than -1 on the next group means it already holds a translation and
            ' cannot be merged.
            If nextScore <> -1 Then
                MsgBox(msgCannotExpandTranslated, MsgBoxStyle.Information, msgTitleInformation)
                Exit Sub
            End If

            ' Get segment ranges
            If Not GetSegmentRanges(openTagRng, midTagRng, closeTagRng, sourceTextRng, targetTextRng) Then
                MsgBox("There was a problem with the open segment: either the Fusion tags have been damaged," + vbCrLf + _
                "or the shape's text was modified without using Fusion." & _
                "Each segment should follow the following pattern:" & vbCrLf + vbCrLf + _
                "{0>ORIGINAL SEGMENT<}0{>TRANSLATED SEGMENT<0}" + vbCrLf + _
                "To fix the problem, try inserting the appropriate tag in the document, or restore the shape using the 'Restoreshape' function.", MsgBoxStyle.Critical, msgTitleError)
                Exit Sub
            End If

            tempIndex = closeTagRng.Start

            ' With a typed translation the existing target is kept and only the source part grows.
            If String.IsNullOrEmpty(Trim(targetTextRng.Text)) Then
                hasTranslation = False
            Else
                hasTranslation = True
            End If

            ' Fix the group indexes
            If Not ExpandSourceIndexes(curSenIdx, firstSenSource, lastSenSource, firstSenTarget, lastSenTarget, senScore) Then
                Exit Sub
            End If

            ' Get source Range
            textRng = GetSentence(curShapeRng.TextFrame.TextRange, lastSenSource + 1)

            shapeTextRng = GetTargetShapeByID(curSlideIdx, curShapeID).TextFrame.TextRange

            ' Remove the next sentence from the target text
            newStartOffset = closeTagRng.Start + closeTagRng.Length
            ' The next sentence is found in the target after the close marker by its trimmed text,
            ' and everything from just after the marker to the end of the match is deleted.
            ' Example: marker ending at 80 (newStartOffset 81) and the match at 83-100:
            ' Characters(81, 83 + 18 - 81) removes 81-100.
            nextAreaTextRng = shapeTextRng.Find(Trim(textRng.Text), newStartOffset - 1)
            nextAreaTextRng = shapeTextRng.Characters(newStartOffset, nextAreaTextRng.Start + nextAreaTextRng.Length - newStartOffset)
            tempIndex = tempIndex + nextAreaTextRng.Length
            nextAreaTextRng.Delete()

            ' Copy and paste the source in this area
            textRng = GetSourceRange(curSlideIdx, curShapeID, firstSenSource, lastSenSource + 1)
            textRng.Copy()
            ' The source part is selected so the paste replaces it with the extended source span.
            sourceTextRng.Select()

            Call GetCurWindow()
            Call GetCurSelection()
            Try
                curSel.TextRange.Paste()
            Finally
                Call ReleaseSelection()
                Call ReleaseWindow()
            End Try

            ' The pasted text is found again from the open marker, then a single space on each
            ' side is removed, end first.
            sourceTextRng = shapeTextRng.Find(Trim(textRng.Text), openTagRng.Start)

            ' Remove the possibly problematic leading and trailing white spaces
            If isSpace(shapeTextRng.Characters(sourceTextRng.Start + sourceTextRng.Length, 1).Text) Then
                shapeTextRng.Characters(sourceTextRng.Start + sourceTextRng.Length, 1).Delete()
            End If
            If isSpace(shapeTextRng.Characters(sourceTextRng.Start - 1, 1).Text) Then
                shapeTextRng.Characters(sourceTextRng.Start - 1, 1).Delete()
            End If

            ' Markers are read again because the paste and deletions shifted every position.
            If Not GetSegmentRanges(openTagRng, midTagRng, closeTagRng, sourceTextRng, targetTextRng) Then
                MsgBox("There was a problem with the open segment: either the Fusion tags have been damaged," + vbCrLf + _
                "or the shape's text was modified without using Fusion." & _
                "Each segment should follow the following pattern:" & vbCrLf + vbCrLf + _
                "{0>ORIGINAL SEGMENT<}0{>TRANSLATED SEGMENT<0}" + vbCrLf + _
                "To fix the problem, try inserting the appropriate tag in the document, or restore the shape using the 'Restoreshape' function.", MsgBoxStyle.Critical, msgTitleError)
                Exit Sub
            End If

            ' We remove all eventual Tags from the text
            fullText = StripBreaksInRange(sourceTextRng)

            ' A new suggestion is asked for the longer source in every case, but it is only used
            ' when the segment had no translation.
            FusionServer.OpenSegmentPP(fullText, tResult, score, FullCount, True, GetActiveWindow)

            If Not hasTranslation Then
                If Not String.IsNullOrEmpty(tResult) Then targetTextRng.Text = tResult
                targetTextRng.LanguageID = TargetLang
                midTagRng.Text = "<}" + CStr(score) + "{>"
                targetPP.Tags.Add(tagTransScore, score)
            End If
            If Not isNotes Then
                midTagRng.ActionSettings(PowerPoint.PpMouseActivation.ppMouseClick).Hyperlink.Delete()
                targetTextRng.ActionSettings(PowerPoint.PpMouseActivation.ppMouseClick).Hyperlink.Delete()
                closeTagRng.ActionSettings(PowerPoint.PpMouseActivation.ppMouseClick).Hyperlink.Delete()
            End If

            If hasTranslation Then
                targetTextRng.Characters(targetTextRng.Length + 1, 0).Select()
            Else
                targetTextRng.Select()
            End If
        Finally
            Call SetReady()
        End Try
    End Sub

    ''' <summary>
    ''' Moves the last sentence of the open segment's source part out of the segment. That sentence
    ''' is first written over the matching sentence in the source presentation and its separation
    ''' from the following source sentence is checked; it is then pasted just after the close
    ''' marker, its separation from the following target text is checked, ShrinkSourceIndexes splits
    ''' the group, and the sentence is removed from the source part. A one-sentence segment cannot
    ''' shrink.
    ''' </summary>
    Public Sub ShrinkSegment()
        Dim tempSelRng As PowerPoint.TextRange
        Dim targetEndRng As PowerPoint.TextRange
        Dim hasOneSen As Boolean
        Dim openTagRng As PowerPoint.TextRange = Nothing
        Dim midTagRng As PowerPoint.TextRange = Nothing
        Dim closeTagRng As PowerPoint.TextRange = Nothing
        Dim sourceTextRng As PowerPoint.TextRange = Nothing
        Dim targetTextRng As PowerPoint.TextRange = Nothing
        Dim srcRng As PowerPoint.TextRange = Nothing
        Dim newTextRng As PowerPoint.TextRange
        Dim senSource As PowerPoint.TextRange
        Dim nextSenTextRng As PowerPoint.TextRange
        Dim curTargetRng As PowerPoint.TextRange
        Dim oldSelVal As String
        Dim curSlideIdx As Integer
        Dim curShapeID As String
        Dim senIdx As Integer
        Dim firstSenSource As Integer
        Dim lastSenSource As Integer
        Dim firstSenTarget As Integer
        Dim lastSenTarget As Integer
        Dim senScore As Integer
        Dim endSenSource As Integer
        Dim endSenTarget As Integer
        Dim nbrSenSource As Integer
        Dim nbrSen As Integer
        Dim hasTranslation As Boolean
        Dim updateSource As Boolean
        Dim updateTarget As Boolean
        Dim addNewLine As Integer
        Dim reply As Integer

        ' A form, macro, or another shape is selected
        If Not IsDocumentReady() Then Exit Sub

        If Not isSet Then
            If Not SetDocs() Then Exit Sub
        End If

        If Not IsSegmentOpen() Then
            MsgBox(msgShrinkNotOpen, MsgBoxStyle.Exclamation, msgTitleInformation)
            Exit Sub
        End If

        Call SetBusy()

        Try
            curSlideIdx = CInt(targetPP.Tags(tagCurSlide))
            curShapeID = targetPP.Tags(tagCurShape)
            senIdx = CInt(targetPP.Tags(tagCurSentence))
            isNotes = CInt(targetPP.Tags(tagCurInNotes)) = isInNotes

            Call GetSourceIndexes(senIdx, firstSenSource, lastSenSource, firstSenTarget, lastSenTarget, senScore, endSenSource, endSenTarget)

            If Not GetSegmentRanges(openTagRng, midTagRng, closeTagRng, sourceTextRng, targetTextRng) Then
                MsgBox("There was a problem with the open segment: either the Fusion tags have been damaged," + vbCrLf + _
                "or the shape's text was modified without using Fusion." & _
                "Each segment should follow the following pattern:" & vbCrLf + vbCrLf + _
                "{0>ORIGINAL SEGMENT<}0{>TRANSLATED SEGMENT<0}" + vbCrLf + _
                "To fix the problem, try inserting the appropriate tag in the document, or restore the shape using the 'Restoreshape' function.", MsgBoxStyle.Critical, msgTitleError)
                Exit Sub
            End If

            If String.IsNullOrEmpty(Trim(targetTextRng.Text)) Then
                hasTranslation = False
            Else
                hasTranslation = True
            End If
            nbrSenSource = NbrOfSentencesInRange(sourceTextRng, hasOneSen)
            If hasOneSen Then nbrSenSource = nbrSenSource - 1

            If nbrSenSource <= 1 Then
                MsgBox(msgCannotShrink, MsgBoxStyle.Information, msgTitleInformation)
                Exit Sub
            End If

            srcRng = GetSourceRange(curSlideIdx, curShapeID, firstSenSource, lastSenSource)
            nextSenTextRng = GetSentence(sourceTextRng, nbrSenSource)
            senSource = GetSentence(srcRng, lastSenSource - firstSenSource + 1)

            oldSelVal = senSource.Text
            If lastSenSource < endSenSource Then
                tempSelRng = GetSourceRange(curSlideIdx, curShapeID, lastSenSource, lastSenSource + 1)
                senSource.Text = nextSenTextRng.Text
                nbrSen = NbrOfSentencesInRange(tempSelRng, hasOneSen)
                If hasOneSen Then nbrSen = nbrSen - 1
                ' tempSelRng spans the shrunk sentence and the next source sentence: two sentences
                ' (case 1) mean they stay apart, one (case 0) means they would merge and needs the
                ' user's consent, and any other count is reported as damaged shape tags.
                Select Case nbrSen - 1
                    Case 0
                        updateSource = False

                        reply = MsgBox(msgShrinkNoSourceSentence, MsgBoxStyle.OkCancel, msgTitleConfirmation)
                        If reply <> MsgBoxResult.Ok Then
                            ' Cancelling puts the old sentence text back in the source
                            ' presentation.
                            tempSelRng.Replace(nextSenTextRng.Text, oldSelVal)
                            Call SetReady()
                            Exit Sub
                        End If
                    Case 1
                        updateSource = True
                    Case Else
                        MsgBox(msgErrorInShapeTags, MsgBoxStyle.Critical, msgTitleError)
                        Call SetReady()
                        Exit Sub
                End Select
            Else
                senSource.Text = nextSenTextRng.Text
                updateSource = True
            End If

            curTargetRng = GetTargetShapeByID(curSlideIdx, curShapeID).TextFrame.TextRange
            nextSenTextRng = GetSentence(sourceTextRng, nbrSenSource - 1)
            ' The moved part runs from the end of the second-to-last sentence to the end of the
            ' source part, so the space before the last sentence moves with it. Example: source
            ' part 100-159 (Start 100, Length 60), second-to-last sentence ending before 130:
            ' offset 130 - 99 = 31 and length 60 - 31 + 1 = 30, i.e. characters 130-159.
            nextSenTextRng = sourceTextRng.Characters(nextSenTextRng.Start + nextSenTextRng.Length - (sourceTextRng.Start - 1), sourceTextRng.Length - (nextSenTextRng.Start + nextSenTextRng.Length - (sourceTextRng.Start - 1)) + 1)
            nextSenTextRng.Copy()
            ' The caret goes right after the close marker so the paste lands outside the segment.
            curTargetRng.Characters(closeTagRng.Start + closeTagRng.Length, 0).Select()

            Call GetCurWindow()
            Call GetCurSelection()
            Try
                If Val(curApp.Version) < 12 Then
                    curSel.TextRange.Paste()
                    newTextRng = curWindow.Selection.TextRange
                Else
                    newTextRng = curSel.TextRange.Paste()
                End If
            Finally
                Call ReleaseSelection()
                Call ReleaseWindow()
            End Try

            ' When more target sentences follow, the pasted text up to the next target sentence
            ' must contain a sentence end; cancelling deletes that pasted text.
            If lastSenTarget < endSenTarget Then
                targetEndRng = curTargetRng.Characters(newTextRng.Start + newTextRng.Length, curTargetRng.Length - (newTextRng.Start + newTextRng.Length - 1))
                targetEndRng = GetSentence(targetEndRng, 1)
                targetEndRng = curTargetRng.Characters(newTextRng.Start, targetEndRng.Start - newTextRng.Start)
                nbrSen = NbrOfSentencesInRange(targetEndRng, hasOneSen)
                If Not hasOneSen Then
                    updateTarget = False

                    reply = MsgBox(msgShrinkNoTargetSentence, MsgBoxStyle.OkCancel, msgTitleConfirmation)
                    If reply <> MsgBoxResult.Ok Then
                        targetEndRng.Delete()
                        Call SetReady()
                        Exit Sub
                    End If
                Else
                    updateTarget = True
                End If
            Else
                updateTarget = True
            End If

            If Not (newTextRng Is Nothing) Then
                ' A pasted leading space is removed unless the moved text itself began with a
                ' space.
                If (isSpace(newTextRng.Characters(1, 1).Text)) And Not (isSpace(nextSenTextRng.Characters(1, 1).Text)) Then
                    newTextRng.Characters(1, 1).Delete()
                End If
            End If

            ' ShrinkSourceIndexes runs when at least one of updateSource and updateTarget is True.
            If Not ((Not updateSource) And (Not updateTarget)) Then
                Call ShrinkSourceIndexes(senIdx, firstSenSource, lastSenSource, firstSenTarget, lastSenTarget, senScore, updateSource, updateTarget)
            End If

            ' Before version 12 the removed text's length is subtracted from the close marker
            ' position for the caret; from version 12 closeTagRng.Start is used as it is.
            If Val(curApp.Version) < 12 Then
                addNewLine = nextSenTextRng.Length
            Else
                addNewLine = 0
            End If
            nextSenTextRng.Delete()

            ' Check If there is a new line to replace
            If hasTranslation Then
                ' With a translation the caret goes just before the close marker; without one the
                ' character before it is selected.
                curTargetRng.Characters(closeTagRng.Start - addNewLine, 0).Select()
            Else
                curTargetRng.Characters(closeTagRng.Start - addNewLine - 1, 1).Select()
            End If

            ' Only need to edit if we are editing the last sentence of the group
            If senIdx = lastSenSource Then
                ' The tagged sentence moves down by one when it was the sentence taken out, e.g. 5
                ' becomes 4.
                senIdx = senIdx - 1
                targetPP.Tags.Add(tagCurSentence, senIdx)
            End If
        Finally
            Call SetReady()
        End Try
    End Sub

    ''' <summary>
    ''' Applies sourceStr/targetStr to the open segment. With isExpression, every case-insensitive
    ''' occurrence of sourceStr is replaced by targetStr in the translation, or, when the
    ''' translation holds only whitespace, in the source text, whose result becomes the translation;
    ''' a missing sourceStr only shows a message. Otherwise the whole translation becomes targetStr
    ''' and aScore goes into the middle marker and tagTransScore.
    ''' </summary>
    Public Sub ReplaceFromCompanion(ByVal sourceStr As String, ByVal targetStr As String, ByVal isExpression As Boolean, ByVal aScore As Integer)
        Dim openTagRng As PowerPoint.TextRange = Nothing
        Dim midTagRng As PowerPoint.TextRange = Nothing
        Dim closeTagRng As PowerPoint.TextRange = Nothing
        Dim newTargetRng As PowerPoint.TextRange = Nothing
        Dim newSourceRng As PowerPoint.TextRange = Nothing
        Dim curStr As String

        If Not isSet Then
            If Not SetDocs() Then Exit Sub
        End If

        If Not IsSegmentOpen() Then
            MsgBox(msgNoSegmentOpen, MsgBoxStyle.OkOnly, Nothing)
            Exit Sub
        End If

        If Not GetSegmentRanges(openTagRng, midTagRng, closeTagRng, newSourceRng, newTargetRng) Then Exit Sub

        If isExpression Then
            ' Spaces, non-breaking spaces (160), tabs, carriage returns, line feeds and vertical
            ' tabs (11) are removed only to test whether the translation holds any other text.
            curStr = newTargetRng.Text
            curStr = Replace(curStr, " ", "", 1, -1, CompareMethod.Text)
            curStr = Replace(curStr, Chr(160), "", 1, -1, CompareMethod.Text)
            curStr = Replace(curStr, Chr(9), "", 1, -1, CompareMethod.Text)
            curStr = Replace(curStr, Chr(13) & Chr(10), "", 1, -1, CompareMethod.Text)
            curStr = Replace(curStr, Chr(13), "", 1, -1, CompareMethod.Text)
            curStr = Replace(curStr, Chr(10), "", 1, -1, CompareMethod.Text)
            curStr = Replace(curStr, Chr(11), "", 1, -1, CompareMethod.Text)

            If String.IsNullOrEmpty(curStr) Then
                If InStr(1, newSourceRng.Text, sourceStr, CompareMethod.Text) = 0 Then
                    MsgBox(msgTextCannotBeFound, MsgBoxStyle.Exclamation, msgTitleInformation)
                Else
                    ' Replace with count -1 and CompareMethod.Text replaces every occurrence
                    ' regardless of case.
                    newTargetRng.Text = Replace(newSourceRng.Text, sourceStr, targetStr, 1, -1, CompareMethod.Text)
                    newTargetRng.LanguageID = targetLang
                End If
            Else
                If InStr(1, newTargetRng.Text, sourceStr, CompareMethod.Text) = 0 Then
                    MsgBox(msgTextCannotBeFound, MsgBoxStyle.Exclamation, msgTitleInformation)
                Else
                    newTargetRng.Text = Replace(newTargetRng.Text, sourceStr, targetStr, 1, -1, CompareMethod.Text)
                    newTargetRng.LanguageID = targetLang
                End If
            End If
        Else
            newTargetRng.Text = targetStr
            newTargetRng.LanguageID = targetLang
            midTagRng.Text = "<}" + CStr(aScore) + "{>"
            targetPP.Tags.Add(tagTransScore, aScore)
        End If

        Call GetCurWindow()
        Call GetCurSelection()
        Try
            ' The caret ends just after the current selection's text.
            curSel.TextRange.Characters(1 + Len(curSel.TextRange.Text), 0).Select()
        Finally
            Call ReleaseSelection()
            Call ReleaseWindow()
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the target slide at the selected source slide's index with a copy of that source
    ''' slide: the source slide is copied in Normal view, the target slide is deleted, the clipboard
    ''' slide is pasted at the same index and its tagSlideMappingInfo is removed. Open-segment tags
    ''' are cleared first when they point at that slide.
    ''' </summary>
    Public Sub RestoreSlide()
        Dim curSlideIdx As Integer
        Dim slideIdx As Integer
        Dim reply As Integer
        Dim curSlide As Microsoft.Office.Interop.PowerPoint.Slide

        ' Confirm that we wish to go ahead because the translation might be lost
        reply = MsgBox(msgConfirmRestoreSlide, MsgBoxStyle.OkCancel, msgTitleConfirmation)
        If reply = MsgBoxResult.Cancel Then Exit Sub

        If Not isSet Then
            If Not SetDocs() Then Exit Sub
        End If

        If Not sourcePP.Windows(1).Active Then
            MsgBox(msgSelectSlideToRestore, MsgBoxStyle.Exclamation, msgTitleInformation)
            Exit Sub
        End If

        curSlideIdx = sourcePP.Windows(1).Selection.SlideRange(1).SlideIndex

        ' slideIdx stays 0 when no slide is tagged, which cannot equal a slide index since those
        ' start at 1.
        If targetPP.Tags(tagCurSlide) <> "" Then slideIdx = CInt(targetPP.Tags(tagCurSlide))

        If slideIdx = curSlideIdx Then
            ClearCurInfoInTags()
        End If

        ' Delete prior slide
        sourcePP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNormal
        sourcePP.Slides(curSlideIdx).Copy()

        targetPP.Windows(1).Activate()
        targetPP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNormal
        targetPP.Windows(1).View.GotoSlide(curSlideIdx)

        ' Deleting before Paste(curSlideIdx) puts the copy at the same position; the first item of
        ' the pasted range is the new slide.
        targetPP.Slides(curSlideIdx).Delete()
        curSlide = targetPP.Slides.Paste(curSlideIdx).Item(1)

        targetPP.Windows(1).View.GotoSlide(curSlideIdx)

        curSlide.Tags.Delete(tagSlideMappingInfo)

        Call ReleaseObject(curSlide)
    End Sub

    ''' <summary>
    ''' Removes tagSlideMappingInfo from the first slide of the current selection.
    ''' </summary>
    Public Sub ClearSlideTags()
        Dim curSlideRng As PowerPoint.Slide

        Call GetCurWindow()
        Call GetCurSelection()
        Try
            curSlideRng = curSel.SlideRange(1)

            curSlideRng.Tags.Delete(tagSlideMappingInfo)
        Finally
            Call ReleaseSelection()
            Call ReleaseWindow()
        End Try
    End Sub

    ''' <summary>
    ''' Ends quietly when IsFusionRunning(False) fails, calls SetDocs when no pair is set without
    ''' checking its result, and then calls the server's Companion; any exception goes to
    ''' HandleError.
    ''' </summary>
    Public Sub Companion()
        Try
            ' If Fusion is not currently running, we call it
            If Not IsFusionRunning(False) Then Exit Sub

            ' If Fusion is running but Fusion is not awake yet, we must wait
            FusionServer = GetFusionServerNoCreate()

            If Not isSet Then Call SetDocs()

            FusionServer.Companion()
        Catch
            HandleError("")
        End Try
    End Sub

    ''' <summary>
    ''' FROM_POWERPOINT, 2, is passed to the server's Preferences call; any exception goes to
    ''' HandleError.
    ''' </summary>
    Public Sub ProfileOptions()
        Try
            FusionServer = GetFusionServerNoCreate()
            FusionServer.Preferences(FROM_POWERPOINT)

        Catch
            HandleError("")
        End Try
    End Sub

    Public Sub SetBusy()
        NotReady = True
    End Sub

    Public Sub SetReady()
        NotReady = False
    End Sub

    ''' <summary>
    ''' Sets isNotes from the current window and selection and keeps both presentation windows in
    ''' the matching view. In Normal view, an empty selection whose TextRange can be read, or a text
    ''' selection whose ShapeRange cannot be read, counts as notes text and switches both windows to
    ''' Notes Page view; shape or slide selections and text in a slide shape do not. A Notes Page
    ''' view always sets isNotes.
    ''' </summary>
    Public Sub SetNotes()
        Dim curSelPos As Integer
        Dim selShapeName As String

        Call GetCurWindow()
        Call GetCurSelection()
        Try
            Select Case curWindow.ViewType
                Case PowerPoint.PpViewType.ppViewNormal
                    Select Case curSel.Type
                        Case PowerPoint.PpSelectionType.ppSelectionNone
                            Try
                                selShapeName = curSel.TextRange.Text
                                curSelPos = 0
                                isNotes = True
                                sourcePP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNotesPage
                                targetPP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNotesPage

                                If curSelPos <> 0 Then curSel.SlideRange(1).Shapes.Placeholders(2).TextFrame.TextRange.Characters(curSelPos, 0).Select()
                            Catch
                                isNotes = False
                                Exit Sub
                            End Try

                        Case PowerPoint.PpSelectionType.ppSelectionText
                            Try
                                ' Start is read before ShapeRange so it is known in the Catch,
                                ' which puts the caret back at the same character of the notes
                                ' placeholder after the view switch.
                                curSelPos = curSel.TextRange.Start
                                selShapeName = curSel.ShapeRange.Name
                                isNotes = False
                                Exit Sub
                            Catch
                                isNotes = True
                                sourcePP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNotesPage
                                targetPP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNotesPage

                                If curSelPos <> 0 Then curSel.SlideRange(1).Shapes.Placeholders(2).TextFrame.TextRange.Characters(curSelPos, 0).Select()
                            End Try

                        Case PowerPoint.PpSelectionType.ppSelectionShapes
                            isNotes = False
                            Exit Sub
                        Case PowerPoint.PpSelectionType.ppSelectionSlides
                            isNotes = False
                            Exit Sub
                    End Select

                Case PowerPoint.PpViewType.ppViewNotesPage
                    isNotes = True
                    sourcePP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNotesPage
                    targetPP.Windows(1).ViewType = PowerPoint.PpViewType.ppViewNotesPage
                    If curSelPos <> 0 Then curSel.SlideRange(1).Shapes.Placeholders(2).TextFrame.TextRange.Characters(curSelPos, 0).Select()
            End Select
        Finally
            Call ReleaseSelection()
            Call ReleaseWindow()
        End Try
    End Sub

    Public Function IsBusy() As Boolean
        IsBusy = NotReady
    End Function

    Public Function IsReady() As Boolean
        IsReady = Not NotReady
    End Function

    ''' <summary>
    ''' Sends the active presentation's full path to the server's AnalysePP. With a pair set and the
    ''' active file one of the pair, an open segment stops the call and otherwise the source window
    ''' is activated first, so analysing the target copy sends the source path; with no pair, a file
    ''' that IsFileFusion recognises is refused. Errors during the pair check are ignored.
    ''' </summary>
    Public Sub Analyse()
        Dim activeDoc As PowerPoint.Presentation = curApp.ActivePresentation

        Try
            If activeDoc Is Nothing Then
                MsgBox(msgProcessNoFile, MsgBoxStyle.OkOnly, msgTitleError)
                Exit Sub
            End If

            ' Verify if the current file is the Source
            If (isSet) Then
                Try
                    If (StrComp(activeDoc.Name, targetPP.Name, CompareMethod.Text) = 0) Or _
                    (StrComp(activeDoc.Name, sourcePP.Name, CompareMethod.Text) = 0) Then
                        ' If it is, we verify that it is not currently being translated: if it is not, we activate the sourceDoc Document
                        If IsSegmentOpen() Then
                            MsgBox(msgAnalyseSegmentOpen, MsgBoxStyle.Exclamation, msgTitleError)
                            SetReady()
                            Exit Sub
                        Else
                            sourcePP.Windows(1).Activate()
                        End If
                    End If
                Catch
                End Try
            Else
                ' Make sure file does not originate from Fusion
                If IsFileFusion(activeDoc.Name) Then
                    MsgBox(msgProcessFusionFile, MsgBoxStyle.OkOnly, msgTitleError)
                    Exit Sub
                End If
            End If

            FusionServer = GetFusionServerNoCreate()

            FusionServer.AnalysePP(curApp.ActivePresentation.FullName, GetActiveWindow())
        Finally
            If Not (activeDoc Is Nothing) Then ReleaseObject(activeDoc)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the active presentation's path to PreTranslatePP after removing an existing target
    ''' copy with the user's consent. With a pair set and the active file one of them, an open
    ''' segment stops it; otherwise the source window is activated, the target closed and
    ''' DeleteTranslatedFile given the source path. With no pair, a target copy is refused and an
    ''' existing translation file is deleted after consent.
    ''' </summary>
    Public Sub PreTranslate()
        Dim activeDoc As PowerPoint.Presentation = curApp.ActivePresentation

        Try
            If activeDoc Is Nothing Then
                MsgBox(msgProcessNoFile, MsgBoxStyle.OkOnly, msgTitleError)
                Exit Sub
            End If

            ' Verify if the current file is the Source
            If isSet Then
                Try
                    ' If it is, we verify that it is not currently being translated: if it is not, we warn the user that the target Document might be overwritten/destroyed
                    If (StrComp(activeDoc.Name, targetPP.Name, CompareMethod.Text) = 0) Or (StrComp(activeDoc.Name, sourcePP.Name, CompareMethod.Text) = 0) Then
                        If IsSegmentOpen() Then
                            MsgBox(msgPreTranSegmentOpen, MsgBoxStyle.Exclamation, msgTitleError)
                            Exit Sub
                        Else
                            ' No segment is open, but the file already exists and we offer to overwrite it. Default selection not overwrite
                            If Not (MsgBox(msgPreTranOverwrite, MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, msgTitleError) = MsgBoxResult.Yes) Then Exit Sub

                            sourcePP.Windows(1).Activate()
                            targetPP.Close()
                            DeleteTranslatedFile(curApp.ActivePresentation.FullName)
                        End If
                    End If
                Catch
                End Try
            Else
                ' Make sure file does not originate from Fusion
                If IsFileFusion(activeDoc.Name) Then
                    MsgBox(msgProcessFusionFile, MsgBoxStyle.OkOnly, msgTitleError)
                    Exit Sub
                End If

                ' Verify that the file is not already translated
                If TranslatedFileExists(activeDoc.FullName) Then
                    If Not (MsgBox(msgPreTranOverwrite, MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, msgTitleError) = MsgBoxResult.Yes) Then Exit Sub
                    DeleteTranslatedFile(activeDoc.FullName)
                End If
            End If

            FusionServer = GetFusionServerNoCreate()

            FusionServer.PreTranslatePP(curApp.ActivePresentation.FullName, GetActiveWindow())
        Finally
            If Not (activeDoc Is Nothing) Then ReleaseObject(activeDoc)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the active presentation object, not its path, to CleanupPP. With a pair set, an open
    ''' segment in either file stops the call and the source window is activated, but activeDoc
    ''' still refers to the presentation that was active on entry.
    ''' </summary>
    Public Sub Cleanup()
        Dim activeDoc As PowerPoint.Presentation = curApp.ActivePresentation

        Try
            If activeDoc Is Nothing Then
                MsgBox(msgProcessNoFile, MsgBoxStyle.OkOnly, msgTitleError)
                Exit Sub
            End If

            ' Verify if the current file is the Source
            If isSet Then
                If (Not (sourcePP Is Nothing)) And (Not (targetPP Is Nothing)) Then
                    ' If it is, we verify that it is not currently being translated
                    If (StrComp(activeDoc.Name, targetPP.Name, CompareMethod.Text) = 0) Or (StrComp(activeDoc.Name, sourcePP.Name, CompareMethod.Text) = 0) Then
                        If IsSegmentOpen() Then
                            MsgBox(msgCleanupSegmentOpen, MsgBoxStyle.Exclamation, msgTitleError)
                            SetReady()
                            Exit Sub
                        End If
                    End If
                End If

                sourcePP.Windows(1).Activate()
            End If

            FusionServer = GetFusionServerNoCreate()

            FusionServer.CleanupPP(activeDoc, GetActiveWindow())
        Finally
            If Not (activeDoc Is Nothing) Then ReleaseObject(activeDoc)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the open segment's trimmed source and translation to the server's CloseSegment with
    ''' True as last argument, then passes the same pair to OpenSegment with score 100; the segment
    ''' stays open in the document. An empty source or translation stops with a message.
    ''' </summary>
    Public Sub AddAsNewTranslation()
        Dim openTagRng As PowerPoint.TextRange = Nothing
        Dim midTagRng As PowerPoint.TextRange = Nothing
        Dim closeTagRng As PowerPoint.TextRange = Nothing
        Dim sourceTextRng As PowerPoint.TextRange = Nothing
        Dim targetTextRng As PowerPoint.TextRange = Nothing

        If Not IsDocumentReady() Then Exit Sub

        If Not isSet Then
            If Not SetDocs() Then Exit Sub
        End If

        If Not IsSegmentOpen() Then
            MsgBox(msgNoSegmentOpen, MsgBoxStyle.Exclamation, msgTitleInformation)
            Exit Sub
        End If

        targetPP.Windows(1).Activate()

        ' A failed GetSegmentRanges falls into the empty Then branch, so nothing is sent.
        If Not GetSegmentRanges(openTagRng, midTagRng, closeTagRng, sourceTextRng, targetTextRng) Then
        Else
            If StrComp(Trim(sourceTextRng.Text), "", CompareMethod.Text) = 0 Then
                MsgBox(msgCannotAddEmptySource, MsgBoxStyle.Exclamation, msgTitleInformation)
                Exit Sub
            End If

            If StrComp(Trim(targetTextRng.Text), "", CompareMethod.Text) = 0 Then
                MsgBox(msgCannotAddEmptyTarget, MsgBoxStyle.Exclamation, msgTitleInformation)
                Exit Sub
            End If

            FusionServer.CloseSegment(Trim(sourceTextRng.Text), Trim(targetTextRng.Text), sourcePP.Name, True)
            FusionServer.OpenSegment(Trim(sourceTextRng.Text), Trim(targetTextRng.Text), 100, FullCount, False, GetActiveWindow())
        End If
    End Sub

    ''' <summary>
    ''' Sends the trimmed selected text to SearchInCompanion; a selection that is not text, or holds
    ''' only whitespace, sends nothing. NotReady is held True during the call, and Finally releases
    ''' the selection and window.
    ''' </summary>
    Public Sub DoSearchFusionTranslate()
        Dim sourceStr As String = ""
        Dim selection As PowerPoint.Selection

        If Not IsDocumentReady() Then Exit Sub

        Call GetCurWindow()
        Call SetBusy()
        Try
            selection = curWindow.Selection

            Try
                If selection.Type = PowerPoint.PpSelectionType.ppSelectionText Then
                    ' Case we are in the shape
                    sourceStr = Trim(selection.TextRange.Text)
                    If sourceStr <> "" Then
                        FusionServer = GetFusionServerNoCreate()

                        FusionServer.SearchInCompanion(sourceStr)
                    End If
                End If
            Finally
                If Not (selection Is Nothing) Then ReleaseObject(selection)
            End Try
        Finally
            Call SetReady()
            Call ReleaseWindow()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the search and then Companion, which brings up the server's companion view after making
    ''' sure the pair is set.
    ''' </summary>
    Public Sub SearchFusionTranslate()
        If Not IsDocumentReady() Then Exit Sub

        Call DoSearchFusionTranslate()
        Call Companion()
    End Sub
End Module
