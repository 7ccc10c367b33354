' Runs three passes over a PowerPoint presentation for the FusionServer object: pre-translation,
' analysis and cleanup. Each public entry point first pulls its options (file names, language ID,
' skip-notes flag) from the server into module fields. It then opens the presentations it needs
' and walks slides, group items, table cells and, unless skipped, notes pages in a fixed order,
' sending each sentence through FusionServer.ProcessSegment and ending with
' FusionServer.ProcessComplete. Pre-translation writes translated text into the target copy and
' stores, as a slide tag, a map from source sentences to target sentence spans keyed by ShapeID
' tags; cleanup reads that map back, sends each source/target group to the server and strips
' entries the server allows. Progress travels in the shared procCurrent and procTotal fields, with
' procTotal taken from a separate counting walk before the main loop.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.IO

''' <summary>
''' All fields below are module-wide, so each run overwrites what the previous run left; the
''' Get*Options calls refresh the option fields at the start of every run.
''' </summary>
Module Tools

    ''' <summary>
    ''' Each flag is set to True while its run is working and cleared when that run ends, including
    ''' after a handled failure, so other code can tell which run is active.
    ''' </summary>
    Public PreTranslateRunning, AnalyseRunning, CleanupRunning As Boolean

    ''' <summary>
    ''' LCID is filled by the options call and passed unchanged to every ProcessSegment call;
    ''' procCurrent counts handled text items and procTotal holds the total from the counting pass,
    ''' and both are sent with each segment as progress.
    ''' </summary>
    Private LCID, procCurrent, procTotal, percent As Integer
    ''' <summary>
    ''' Path of the presentation to process, written by the Get*Options calls; cleanup rewrites it
    ''' to the source path when it was given the translated copy.
    ''' </summary>
    Private fileName As String = ""
    ''' <summary>
    ''' Output path, filled by the translate and cleanup options and used by cleanup's SaveAs; the
    ''' legacy-version branch of cleanup rewrites its extension.
    ''' </summary>
    Private saveAsFileName As String = ""
    ''' <summary>
    ''' Receives the server's result for each ProcessSegment call; it is cleared before every call
    ''' in which it is passed, so a value from the previous sentence cannot be mistaken for a new
    ''' one.
    ''' </summary>
    Private procTranslation As String = ""
    ''' <summary>
    ''' procCancel and canClean are passed to the server during analysis and cleanup and read right
    ''' after each call; the remaining flags are filled by GetCleanupOptions.
    ''' </summary>
    Private procCancel, canClean, useColours, keepSource, sourceBreak, targetBreak As Boolean
    ''' <summary>
    ''' ShapeID tag of the table being pre-translated; TranslateShape prefixes it to the row and
    ''' column suffix to build each cell's map key.
    ''' </summary>
    Private ProcessTable As String

#Region "PreTranslation"

    ''' <summary>
    ''' Pre-translates the presentation named in the server options. Every eligible text range in
    ''' targetPP is paired with the range at the same slide index, shape index, group-item index or
    ''' cell position in sourcePP, so both presentations must have the same structure. For each
    ''' slide, TranslateShape appends one entry per text item to a string that becomes the slide's
    ''' mapping tag, which FusionCleanup and CountShapesCleanup later read.
    ''' </summary>
    Public Sub FusionTranslate()

        ' If the options cannot be read the run ends here, before any presentation is touched or
        ' PreTranslateRunning is set.
        Try
            'get pre translation options
            GetTranslateOptions()
        Catch ex As Exception
            FusionServer.ProcessComplete(PreTrPP, False, 123451, "Cannot retrieve Translation Options from Fusion Translate: " + ex.Message)
            Exit Sub
        End Try

        ' Records that the source was not already open, so the presentations opened for this run
        ' are closed again after saving.
        Dim opened As Boolean = False
        'Get source presentation if currently open else open it
        sourcePP = GetPresentation(fileName)
        If sourcePP Is Nothing Then
            opened = True
        End If

        'Open source presentation (if open close and reopen default)
        OpenPPFusion(fileName)

        ' Cancel state is cleared for this run; the run flag below is reset in the outer Finally
        ' on every exit.
        isCancel = False

        PreTranslateRunning = True

        'Translate each page
        Try
            'init
            procTotal = CountShapes()
            ' procTotal comes from CountShapes; procCurrent is advanced once per TranslateShape
            ' call, so the pair reports progress per text item rather than per sentence.
            procCurrent = 0
            'translate runs
            For Each slide As PowerPoint.Slide In targetPP.Slides
                ' isNotes marks whether the items now being handled belong to the slide or to its
                ' notes page; it is set again before the notes loop.
                isNotes = False
                ' Opening brace of this slide's map; each TranslateShape call appends one
                ' parenthesised shape entry and the closing brace is added after the notes, so a
                ' slide with no translated items ends up as "{}".
                Dim tagStrSlide As String = "{"
                Dim si As Integer = slide.SlideIndex
                ' Shapes are addressed by index rather than enumerated, because the same index is
                ' used to reach the matching shape in sourcePP.
                For shprange = 1 To slide.Shapes.Count
                    ' Reset for each shape so a table handled earlier on this slide does not make
                    ' TranslateShape build a row/column key for a plain text shape.
                    isTable = False
                    If slide.Shapes(shprange).HasTextFrame Then
                        If slide.Shapes(shprange).TextFrame.HasText Then
                            If IsSegmentValid(slide.Shapes(shprange).TextFrame.TextRange.Text) Then
                                ' mrng is the untouched source text; prng is the range in the
                                ' target copy that TranslateShape overwrites sentence by sentence.
                                Dim mrng = sourcePP.Slides(si).Shapes(shprange).TextFrame.TextRange
                                Dim prng = slide.Shapes(shprange).TextFrame.TextRange
                                Dim shp = slide.Shapes(shprange)
                                TranslateShape(mrng, prng, tagStrSlide, si, shp)
                            End If
                        End If
                    ElseIf slide.Shapes(shprange).Type = MsoShapeType.msoGroup Then
                        ' Each item of a group is handled as its own text item, keyed by the
                        ' item's own ShapeID tag.
                        For itemrange = 1 To slide.Shapes(shprange).GroupItems.Count
                            If slide.Shapes(shprange).GroupItems(itemrange).HasTextFrame Then
                                If slide.Shapes(shprange).GroupItems(itemrange).TextFrame.HasText Then
                                    If IsSegmentValid(slide.Shapes(shprange).GroupItems(itemrange).TextFrame.TextRange.Text) Then
                                        Dim mrng = sourcePP.Slides(si).Shapes(shprange).GroupItems(itemrange).TextFrame.TextRange
                                        Dim prng = slide.Shapes(shprange).GroupItems(itemrange).TextFrame.TextRange
                                        Dim shp = slide.Shapes(shprange).GroupItems(itemrange)
                                        TranslateShape(mrng, prng, tagStrSlide, si, shp)
                                    End If
                                End If
                            End If
                        Next
                    ElseIf slide.Shapes(shprange).Type = MsoShapeType.msoTable Or slide.Shapes(shprange).HasTable Then
                        ' Table branch, entered when the shape's type is msoTable or it reports
                        ' HasTable; VB's Or evaluates both sides.
                        Dim t = slide.Shapes(shprange).Table
                        ' rowBefore and columnBefore hold the last cell that had valid text, 0
                        ' meaning none yet; they drive the merged-cell check below.
                        Dim rowBefore As Integer = 0
                        Dim columnBefore As Integer = 0
                        ' A cell is treated as part of a merged cell, and skipped, when its Shape
                        ' is the same object as that of the last handled cell or of the cell
                        ' directly above. Example: if cell (1,2) returns the same Shape as cell
                        ' (1,1), which was handled first, (1,2) is skipped and the text is
                        ' translated once.
                        For row = 1 To t.Rows.Count
                            ' Declared without an initializer, so it keeps its value from the
                            ' previous column; every path below assigns it before it is read.
                            Dim isMergedCell As Boolean
                            For column = 1 To t.Columns.Count
                                If t.Cell(row, column).Shape.TextFrame.HasText Then
                                    If IsSegmentValid(t.Cell(row, column).Shape.TextFrame.TextRange.Text) Then
                                        ' The first cell with valid text in the table has nothing
                                        ' to compare with; cells without valid text never update
                                        ' rowBefore and columnBefore.
                                        If rowBefore = 0 Or columnBefore = 0 Then
                                            isMergedCell = False
                                        Else
                                            Dim curCell As Microsoft.Office.Interop.PowerPoint.Cell = t.Cell(row, column)
                                            Dim prevCell As Microsoft.Office.Interop.PowerPoint.Cell = t.Cell(rowBefore, columnBefore)
                                            'Check if cell is part of the same cell as the before cell
                                            If curCell.Shape Is prevCell.Shape Then
                                                isMergedCell = True
                                            Else
                                                ' Row 1 has no cell above, so only the comparison
                                                ' with the last handled cell applies there.
                                                If row > 1 Then
                                                    'Check if cell is part of the  the cell on the line above
                                                    prevCell = t.Cell(row - 1, column)
                                                    If curCell.Shape Is prevCell.Shape Then
                                                        isMergedCell = True
                                                    Else
                                                        isMergedCell = False
                                                    End If
                                                Else
                                                    isMergedCell = False
                                                End If
                                            End If
                                        End If
                                        ' Updated before the skip, so along a merged block each
                                        ' cell is compared with the cell just before it.
                                        rowBefore = row
                                        columnBefore = column
                                        If isMergedCell Then
                                            Continue For
                                        End If
                                        ' The matching cell is read from the same table position
                                        ' on the same slide of sourcePP.
                                        Dim mrng = sourcePP.Slides(si).Shapes(shprange).Table.Cell(row, column).Shape.TextFrame.TextRange

                                        Dim prng = t.Cell(row, column).Shape.TextFrame.TextRange
                                        Dim shp = t.Cell(row, column).Shape
                                        ' Val reads the leading number of the version string, e.g.
                                        ' "16.0" gives 16, so this branch runs on version 12 and
                                        ' later. There each cell is keyed by the table's own
                                        ' ShapeID tag plus row and column, which reach
                                        ' TranslateShape through two presentation tags; on earlier
                                        ' versions isTable stays False and the cell shape's own
                                        ' ShapeID tag is the key.
                                        If Val(CurApp.Version) >= 12.0 Then
                                            ' Tags.Add replaces the value of an existing tag, so
                                            ' these two tags hold the cell most recently handled.
                                            targetPP.Tags.Add("{FusionTagCurrentRow}", row)
                                            targetPP.Tags.Add("{FusionTagCurrentColumn}", column)
                                            ProcessTable = slide.Shapes(shprange).Tags("{FusionTagShapeID}")
                                            isTable = True
                                        End If
                                        TranslateShape(mrng, prng, tagStrSlide, si, shp)
                                    End If
                                End If
                            Next
                        Next
                    End If
                Next
                ' Notes are handled when the options do not ask to skip them and HasNotes reports
                ' notes; their entries go into the same slide map as the slide's own shapes. Not
                ' binds tighter than And, and And evaluates both sides, so HasNotes is called even
                ' when skipNotes is True.
                If Not skipNotes And (HasNotes(slide)) Then
                    isNotes = True
                    isTable = False
                    ' NotesPage(1) is this slide's notes page; each notes shape is paired with the
                    ' shape at the same index on the source slide's notes page.
                    Dim nsh = slide.NotesPage(1)
                    For nshprange = 1 To nsh.Shapes.Count
                        If nsh.Shapes(nshprange).HasTextFrame Then
                            If nsh.Shapes(nshprange).TextFrame.HasText Then
                                If IsSegmentValid(nsh.Shapes(nshprange).TextFrame.TextRange.Text) Then
                                    Dim mrng = sourcePP.Slides(si).NotesPage(1).Shapes(nshprange).TextFrame.TextRange
                                    Dim prng = nsh.Shapes(nshprange).TextFrame.TextRange
                                    Dim shp = nsh.Shapes(nshprange)
                                    TranslateShape(mrng, prng, tagStrSlide, si, shp)
                                End If
                            End If
                        ElseIf nsh.Shapes(nshprange).Type = MsoShapeType.msoGroup Then
                            ' Group items on the notes page are handled one by one, as on the
                            ' slide.
                            For itemrange = 1 To nsh.Shapes(nshprange).GroupItems.Count
                                If nsh.Shapes(nshprange).GroupItems(itemrange).HasTextFrame Then
                                    If nsh.Shapes(nshprange).GroupItems(itemrange).TextFrame.HasText Then
                                        If IsSegmentValid(nsh.Shapes(nshprange).GroupItems(itemrange).TextFrame.TextRange.Text) Then
                                            Dim mrng = sourcePP.Slides(si).NotesPage(1).Shapes(nshprange).GroupItems(itemrange).TextFrame.TextRange
                                            Dim prng = nsh.Shapes(nshprange).GroupItems(itemrange).TextFrame.TextRange
                                            Dim shp = nsh.Shapes(nshprange).GroupItems(itemrange)
                                            TranslateShape(mrng, prng, tagStrSlide, si, shp)
                                        End If
                                    End If
                                End If
                            Next
                        ElseIf nsh.Shapes(nshprange).HasTable Then
                            ' Only HasTable is tested for notes shapes; the cell walk and
                            ' merged-cell check match those for slide tables.
                            Dim t = nsh.Shapes(nshprange).Table
                            Dim rowBefore As Integer = 0
                            Dim columnBefore As Integer = 0
                            For row = 1 To t.Rows.Count
                                Dim isMergedCell As Boolean
                                For column = 1 To t.Columns.Count
                                    If t.Cell(row, column).Shape.TextFrame.HasText Then
                                        If IsSegmentValid(t.Cell(row, column).Shape.TextFrame.TextRange.Text) Then
                                            If rowBefore = 0 Or columnBefore = 0 Then
                                                isMergedCell = False
                                            Else
                                                Dim curCell As Microsoft.Office.Interop.PowerPoint.Cell = t.Cell(row, column)
                                                Dim prevCell As Microsoft.Office.Interop.PowerPoint.Cell = t.Cell(rowBefore, columnBefore)
                                                'Check if cell is part of the same cell as the before cell
                                                If curCell.Shape Is prevCell.Shape Then
                                                    isMergedCell = True
                                                Else
                                                    If row > 1 Then
                                                        'Check if cell is part of the  the cell on the line above
                                                        prevCell = t.Cell(row - 1, column)
                                                        If curCell.Shape Is prevCell.Shape Then
                                                            isMergedCell = True
                                                        Else
                                                            isMergedCell = False
                                                        End If
                                                    Else
                                                        isMergedCell = False
                                                    End If
                                                End If
                                            End If
                                            rowBefore = row
                                            columnBefore = column
                                            If isMergedCell Then
                                                Continue For
                                            End If
                                            Dim mrng = sourcePP.Slides(si).NotesPage(1).Shapes(nshprange).Table.Cell(row, column).Shape.TextFrame.TextRange
                                            Dim prng = t.Cell(row, column).Shape.TextFrame.TextRange
                                            Dim shp = t.Cell(row, column).Shape
                                            ' Same version rule as for slide tables; ProcessTable
                                            ' now holds the notes table's ShapeID tag.
                                            If Val(CurApp.Version) >= 12 Then
                                                targetPP.Tags.Add("{FusionTagCurrentRow}", row)
                                                targetPP.Tags.Add("{FusionTagCurrentColumn}", column)
                                                ProcessTable = nsh.Shapes(nshprange).Tags("{FusionTagShapeID}")
                                                isTable = True
                                            End If
                                            TranslateShape(mrng, prng, tagStrSlide, si, shp)
                                        End If
                                    End If
                                Next
                            Next
                        End If
                    Next
                End If
                ' Closes the slide map, e.g. "{(A,2,3,[...])(B,1,1,[...])}" for two translated
                ' items, and stores it on the target slide, where FusionCleanup and
                ' CountShapesCleanup look for it.
                tagStrSlide += "}"
                'save dict and slide map
                slide.Tags.Add("{FusionTagSlideMappingInfo}", tagStrSlide)
            Next
            ' Returns the view of the target's first window to slide 1 before reporting.
            targetPP.Windows(1).View.GotoSlide(1)
            Try
                ' The success report goes out before the target is saved; if Save or the closing
                ' below throws, the outer Catch sends a failure report as well.
                FusionServer.ProcessComplete(PreTrPP, True, 0, "")
            Catch 'we do not care if the message does not get delivered
            End Try

            ' Saves the target copy in place, keeping the text edits and the slide map tags
            ' written above.
            targetPP.Save()
            ' Only when the source was not open beforehand are both presentations closed here;
            ' otherwise they stay open after the run.
            If opened Then
                ' The target is looked up again in CurApp.Presentations by its full name so that
                ' reference can be closed and released; the release runs even if a close throws.
                Dim PresentationLocal As PowerPoint.Presentation = CurApp.Presentations(targetPP.FullName)
                Try
                    sourcePP.Close()
                    PresentationLocal.Close()
                Finally
                    If Not PresentationLocal Is Nothing Then
                        ReleaseObject(PresentationLocal)
                    End If
                End Try
            End If

        Catch ex As Exception
            ' Any failure during the walk, the save or the closing is reported with its message;
            ' the Finally then clears the run state.
            FusionServer.ProcessComplete(PreTrPP, False, 123452, ex.Message)
        Finally
            PreTranslateRunning = False
            ' isSet is cleared and SetReady called on every exit from the main part of the run.
            isSet = False
            SetReady()
        End Try
    End Sub

    Private Sub TranslateShape(ByVal sourceRng As PowerPoint.TextRange, ByRef targetRng As PowerPoint.TextRange, ByRef tagStr As String, ByVal slIdx As Integer, ByVal tShape As Microsoft.Office.Interop.PowerPoint.Shape)
        ' One progress step per text item, whatever its number of sentences.
        procCurrent += 1
        Dim mapSearch As String
        ' tagStrTemp collects one "<...>" entry per source sentence inside square brackets.
        Dim tagStrTemp As String = "["
        Dim fromIndex As Integer = 1
        Dim toIndex As Integer = 1
        ' groups is the running count of target sentences already mapped; each entry maps source
        ' sentence i to target sentences groups+1 through groups+segmentsCountTarget.
        Dim groups As Integer = 0
        Dim hasDelimiter As Boolean
        ' The sentence counter also reports whether the range holds a delimiter; in that case the
        ' count is reduced by one, here and for every target count below.
        Dim segmentsCountSource As Integer = Segment.NbrOfSentencesInRange(sourceRng, hasDelimiter)
        Dim segmentsCountTarget, segmentsProcessedInGroups As Integer
        segmentsProcessedInGroups = 0
        If hasDelimiter Then
            segmentsCountSource -= 1
        End If
        Dim sourceSentRng, targetSentRng, placeRng As PowerPoint.TextRange

        For i = 1 To segmentsCountSource
            'check if need to insert a replacement delimiter in target
            sourceSentRng = Segment.GetSentence(sourceRng, i)
            procTranslation = ""
            ' procTranslation and score are read after this call; an empty translation sends the
            ' sentence down the untranslated branch, which leaves the target text as it is.
            FusionServer.ProcessSegment(PreTrPP, procCurrent, procTotal, sourceSentRng.Text, procTranslation, score, LCID, isCancel, canClean)
            If Not String.IsNullOrEmpty(procTranslation) Then
                ' TextRange.Find with After set to fromIndex - 1 searches from fromIndex onward,
                ' and the third argument makes the match case-sensitive. It searches for the
                ' source text, so the target copy must still hold the untranslated sentence at
                ' this point.
                placeRng = targetRng.Find(sourceSentRng.Text, fromIndex - 1, MsoTriState.msoTrue)
                If placeRng Is Nothing Then
                    ' Sentence not found in the target: nothing is replaced and the search
                    ' position moves on by the source sentence length, e.g. fromIndex 1 and a
                    ' 20-character sentence give 21.
                    toIndex = fromIndex
                    fromIndex += sourceSentRng.Length
                Else
                    ' Marks the found range with Segment.TargetLang and replaces it with the
                    ' translation; tToIndex is the position just after the inserted text.
                    placeRng.LanguageID = Segment.TargetLang
                    placeRng.Text = procTranslation
                    Dim tToIndex As Integer = placeRng.Start + placeRng.Length
                    fromIndex = placeRng.Start
                    ' For the last sentence the target group is the translation itself, counted
                    ' with the same sentence counter.
                    If i = segmentsCountSource Then
                        segmentsCountTarget = Segment.NbrOfSentencesInRange(placeRng, hasDelimiter)
                        If hasDelimiter Then
                            segmentsCountTarget -= 1
                        End If
                    Else
                        ' Otherwise the next source sentence is located in the target after the
                        ' inserted translation, and the text from the translation start up to that
                        ' sentence is counted.
                        targetSentRng = Segment.GetSentence(sourceRng, i + 1)
                        targetSentRng = targetRng.Find(targetSentRng.Text, tToIndex - 1, MsoTriState.msoTrue)
                        placeRng = targetRng.Characters(placeRng.Start, targetSentRng.Start - placeRng.Start)
                        segmentsCountTarget = Segment.NbrOfSentencesInRange(placeRng, hasDelimiter)
                        ' If that span counts as a single sentence, the last delimiter of the
                        ' source sentence is inserted right after the translation; nothing is
                        ' inserted when the source sentence has no final delimiter.
                        If segmentsCountTarget = 1 Then
                            Dim stdel As String = Segment.GetLastDelimiter(sourceSentRng)
                            placeRng = targetRng.Characters(tToIndex, 0)
                            If stdel <> "" Then
                                placeRng.InsertAfter(stdel)
                            End If
                        End If
                        ' toIndex still holds the start of the previous sentence's text, so this
                        ' span covers both sentences and the count recorded for the previous one
                        ' is subtracted. Example: a span of 3 sentences with 1 recorded before
                        ' gives 2 for this sentence, one fewer again if a delimiter was reported.
                        placeRng = targetRng.Characters(toIndex, targetSentRng.Start - toIndex)
                        segmentsCountTarget = Segment.NbrOfSentencesInRange(placeRng, hasDelimiter)
                        segmentsCountTarget = segmentsCountTarget - segmentsProcessedInGroups
                        If hasDelimiter Then
                            segmentsCountTarget -= 1
                        End If
                        toIndex = fromIndex
                    End If
                    ' Kept for the next sentence's subtraction; fromIndex moves past the inserted
                    ' translation so the next search cannot match inside it.
                    segmentsProcessedInGroups = segmentsCountTarget
                    fromIndex = tToIndex
                End If
            Else
                ' No translation: the source sentence is only located to move the positions on; it
                ' is mapped to exactly one target sentence and recorded with score -1.
                placeRng = targetRng.Find(sourceSentRng.Text, fromIndex - 1, MsoTriState.msoTrue)
                If placeRng Is Nothing Then
                    toIndex = fromIndex
                    fromIndex += sourceSentRng.Length
                Else
                    sourceSentRng = Segment.GetSentence(sourceRng, i)
                    fromIndex = placeRng.Start + placeRng.Length
                    toIndex = placeRng.Start
                End If
                segmentsCountTarget = 1
                score = -1
                segmentsProcessedInGroups = 1
            End If
            ' VB's + binds tighter than &, so the two sums are added as numbers before joining.
            ' Example: groups 2, count 1 and score 87 for sentence 3 give "<3,3,3,3,87>", and
            ' groups becomes 3.
            tagStrTemp &= "<" & i & "," & i & "," & groups + 1 & "," & groups + segmentsCountTarget & "," & score & ">"
            groups += segmentsCountTarget
        Next
        ' Map key for this item: for table cells on version 12 and later the table's ShapeID tag
        ' plus "_r" row and "_c" column, e.g. tag 7, row 2, column 3 gives "7_r2_c3"; otherwise
        ' the shape's own ShapeID tag. CleanupShape and CountShapesCleanup build the same keys to
        ' find the entry.
        If Val(CurApp.Version) >= 12.0 And isTable Then
            mapSearch = ProcessTable & "_r" & targetPP.Tags("{FusionTagCurrentRow}") & "_c" & targetPP.Tags("{FusionTagCurrentColumn}")
        Else
            mapSearch = tShape.Tags("{FusionTagShapeID}")
        End If
        ' Final entry "(key,source sentence count,target sentence total,[<...>...])", e.g.
        ' "(7_r2_c3,2,3,[<1,1,1,2,90><2,2,3,3,-1>])", appended to the caller's slide string
        ' through the ByRef tagStr.
        tagStrTemp = "(" & mapSearch & "," & segmentsCountSource & "," & groups & "," & tagStrTemp & "])"
        tagStr &= tagStrTemp
    End Sub

    ''' <summary>
    ''' Gets the running FusionServer without creating one and reads the file names, language ID and
    ''' skip-notes flag into module fields; FusionTranslate calls it first because every later step
    ''' reads these fields.
    ''' </summary>
    Public Sub GetTranslateOptions()
        FusionServer = GetFusionServerNoCreate()
        FusionServer.GetTranslateOptions(fileName, saveAsFileName, LCID)
        FusionServer.GetPPTSkipNotes(skipNotes)
    End Sub

#End Region

#Region "Analyse"

    ''' <summary>
    ''' Sends every sentence of the presentation to the server for analysis without changing any
    ''' text. It walks the same kinds of items as FusionTranslate, with targetPP pointing at the
    ''' source presentation itself, sends each sentence with its breaks stripped, and leaves all
    ''' loops as soon as the server sets procCancel.
    ''' </summary>
    Public Sub FusionAnalyse()

        Try
            'Get analyse options
            GetAnalyseOptions()
        Catch ex As Exception
            ' On failure the run ends here, before any presentation is opened or AnalyseRunning is
            ' set.
            FusionServer.ProcessComplete(AnalyPP, False, 123453, "Cannot retrieve Analyse Options from Fusion Translate: " + ex.Message) ' fusion process complete 
            Exit Sub
        End Try

        'open source powerpoint presentation
        Dim opened As Boolean = False
        Try
            sourcePP = GetPresentation(fileName)

            If sourcePP Is Nothing Then
                ' Open arguments: read-only left at its default, not opened as untitled, opened
                ' with a window; the window is needed because the run later calls Windows(1) on
                ' this presentation.
                sourcePP = CurApp.Presentations.Open(fileName, , MsoTriState.msoFalse, MsoTriState.msoTrue)
                opened = True
            End If
            ' Analysis only reads, so the target reference points at the same presentation and the
            ' walk over targetPP sees the source.
            targetPP = sourcePP
        Catch ex As Exception
            FusionServer.ProcessComplete(AnalyPP, False, 123454, ex.Message) ' fusion process complete 
            Exit Sub
        End Try

        isCancel = False
        AnalyseRunning = True
        Try
            ' procTotal is counted by CountShapes; procCurrent then advances once per analysed
            ' text item.
            procTotal = CountShapes()
            procCurrent = 0
            For Each slide As PowerPoint.Slide In targetPP.Slides
                isNotes = False
                'slides
                For shprange = 1 To slide.Shapes.Count
                    If slide.Shapes(shprange).HasTextFrame Then
                        If slide.Shapes(shprange).TextFrame.HasText Then
                            If IsSegmentValid(slide.Shapes(shprange).TextFrame.TextRange.Text) Then
                                ' Counted before the sentence loop, so all sentences of one item
                                ' share one progress step.
                                procCurrent += 1
                                Dim segmentCount As Integer
                                Dim hasDelimiter As Boolean
                                ' Sentence count uses the same delimiter adjustment as
                                ' TranslateShape, so analysis sees the sentences pre-translation
                                ' would send.
                                segmentCount = Segment.NbrOfSentencesInRange(slide.Shapes(shprange).TextFrame.TextRange, hasDelimiter)
                                If hasDelimiter Then
                                    segmentCount -= 1
                                End If
                                For i = 1 To segmentCount
                                    Dim sentenceRng = Segment.GetSentence(slide.Shapes(shprange).TextFrame.TextRange, i)
                                    procTranslation = ""
                                    ' StripBreaksInRange produces the text sent for the sentence
                                    ' range; the server writes procCancel during the call.
                                    FusionServer.ProcessSegment(AnalyPP, procCurrent, procTotal, Segment.StripBreaksInRange(sentenceRng), procTranslation, score, LCID, procCancel, canClean)
                                    If procCancel Then
                                        ' GoTo leaves every nested loop at once, skipping the
                                        ' remaining shapes, slides and notes.
                                        GoTo AnalyseDone
                                    End If
                                Next 'End sentence in slide
                            End If
                        End If
                    ElseIf slide.Shapes(shprange).Type = MsoShapeType.msoGroup Then
                        For itemrange = 1 To slide.Shapes(shprange).GroupItems.Count
                            If slide.Shapes(shprange).GroupItems(itemrange).HasTextFrame Then
                                If slide.Shapes(shprange).GroupItems(itemrange).TextFrame.HasText Then
                                    If IsSegmentValid(slide.Shapes(shprange).GroupItems(itemrange).TextFrame.TextRange.Text) Then
                                        ' Group items are analysed one by one with the same
                                        ' per-item progress step and cancel check.
                                        procCurrent += 1
                                        Dim segmentCount As Integer
                                        Dim hasDelimiter As Boolean
                                        segmentCount = Segment.NbrOfSentencesInRange(slide.Shapes(shprange).GroupItems(itemrange).TextFrame.TextRange, hasDelimiter)
                                        If hasDelimiter Then
                                            segmentCount -= 1
                                        End If
                                        For i = 1 To segmentCount
                                            Dim sentenceRng = Segment.GetSentence(slide.Shapes(shprange).GroupItems(itemrange).TextFrame.TextRange, i)
                                            procTranslation = ""
                                            FusionServer.ProcessSegment(AnalyPP, procCurrent, procTotal, Segment.StripBreaksInRange(sentenceRng), procTranslation, score, LCID, procCancel, canClean)
                                            If procCancel Then
                                                GoTo AnalyseDone
                                            End If
                                        Next 'End sentence in groupitem
                                    End If
                                End If
                            End If
                        Next
                    ElseIf slide.Shapes(shprange).HasTable Then
                        ' Tables use the same merged-cell skip as FusionTranslate, but set no
                        ' row/column tags or isTable, because analysis writes no map.
                        Dim t = slide.Shapes(shprange).Table
                        Dim rowBefore As Integer = 0
                        Dim columnBefore As Integer = 0
                        For row = 1 To t.Rows.Count
                            Dim isMergedCell As Boolean
                            For column = 1 To t.Columns.Count
                                If t.Cell(row, column).Shape.TextFrame.HasText Then
                                    If IsSegmentValid(t.Cell(row, column).Shape.TextFrame.TextRange.Text) Then
                                        If rowBefore = 0 Or columnBefore = 0 Then
                                            isMergedCell = False
                                        Else
                                            Dim curCell As Microsoft.Office.Interop.PowerPoint.Cell = t.Cell(row, column)
                                            Dim prevCell As Microsoft.Office.Interop.PowerPoint.Cell = t.Cell(rowBefore, columnBefore)
                                            'Check if cell is part of the same cell as the before cell
                                            If curCell.Shape Is prevCell.Shape Then
                                                isMergedCell = True
                                            Else
                                                If row > 1 Then
                                                    'Check if cell is part of the  the cell on the line above
                                                    prevCell = t.Cell(row - 1, column)
                                                    If curCell.Shape Is prevCell.Shape Then
                                                        isMergedCell = True
                                                    Else
                                                        isMergedCell = False
                                                    End If
                                                Else
                                                    isMergedCell = False
                                                End If
                                            End If
                                        End If
                                        rowBefore = row
                                        columnBefore = column
                                        If isMergedCell Then
                                            Continue For
                                        End If
                                        procCurrent += 1
                                        Dim segmentCount As Integer
                                        Dim hasDelimiter As Boolean
                                        segmentCount = Segment.NbrOfSentencesInRange(t.Cell(row, column).Shape.TextFrame.TextRange, hasDelimiter)
                                        If hasDelimiter Then
                                            segmentCount -= 1
                                        End If
                                        For i = 1 To segmentCount
                                            Dim sentenceRng = Segment.GetSentence(t.Cell(row, column).Shape.TextFrame.TextRange, i)
                                            procTranslation = ""
                                            FusionServer.ProcessSegment(AnalyPP, procCurrent, procTotal, Segment.StripBreaksInRange(sentenceRng), procTranslation, score, LCID, procCancel, canClean)
                                            If procCancel Then
                                                GoTo AnalyseDone
                                            End If
                                        Next 'End sentence in cell
                                    End If
                                End If
                            Next
                        Next
                    End If
                Next

                'get numbers, data from notes
                If Not skipNotes And (HasNotes(slide)) Then
                    ' Notes pages are analysed under the same skip-notes rule as pre-translation,
                    ' with the same three item kinds.
                    isNotes = True
                    Dim noteShp = slide.NotesPage(1)
                    For shprange = 1 To noteShp.Shapes.Count
                        If noteShp.Shapes(shprange).HasTextFrame Then
                            If noteShp.Shapes(shprange).TextFrame.HasText Then
                                If IsSegmentValid(noteShp.Shapes(shprange).TextFrame.TextRange.Text) Then
                                    procCurrent += 1
                                    Dim segmentCount As Integer
                                    Dim hasDelimiter As Boolean
                                    segmentCount = Segment.NbrOfSentencesInRange(noteShp.Shapes(shprange).TextFrame.TextRange, hasDelimiter)
                                    If hasDelimiter Then
                                        segmentCount -= 1
                                    End If
                                    For i = 1 To segmentCount
                                        Dim sentenceRng = Segment.GetSentence(noteShp.Shapes(shprange).TextFrame.TextRange, i)
                                        procTranslation = ""
                                        FusionServer.ProcessSegment(AnalyPP, procCurrent, procTotal, Segment.StripBreaksInRange(sentenceRng), procTranslation, score, LCID, procCancel, canClean)
                                        If procCancel Then
                                            GoTo AnalyseDone
                                        End If
                                    Next 'End sentence in notes shape
                                End If
                            End If
                        ElseIf noteShp.Shapes(shprange).Type = MsoShapeType.msoGroup Then
                            For itemrange = 1 To noteShp.Shapes(shprange).GroupItems.Count
                                If noteShp.Shapes(shprange).GroupItems(itemrange).HasTextFrame Then
                                    If noteShp.Shapes(shprange).GroupItems(itemrange).TextFrame.HasText Then
                                        If IsSegmentValid(noteShp.Shapes(shprange).GroupItems(itemrange).TextFrame.TextRange.Text) Then
                                            ' Each notes group item is one progress step, like a
                                            ' slide group item.
                                            procCurrent += 1
                                            Dim segmentCount As Integer
                                            Dim hasDelimiter As Boolean
                                            segmentCount = Segment.NbrOfSentencesInRange(noteShp.Shapes(shprange).GroupItems(itemrange).TextFrame.TextRange, hasDelimiter)
                                            If hasDelimiter Then
                                                segmentCount -= 1
                                            End If
                                            For i = 1 To segmentCount
                                                Dim sentenceRng = Segment.GetSentence(noteShp.Shapes(shprange).GroupItems(itemrange).TextFrame.TextRange, i)
                                                procTranslation = ""
                                                FusionServer.ProcessSegment(AnalyPP, procCurrent, procTotal, Segment.StripBreaksInRange(sentenceRng), procTranslation, score, LCID, procCancel, canClean)
                                                If procCancel Then
                                                    GoTo AnalyseDone
                                                End If
                                            Next 'End sentence in group
                                        End If
                                    End If
                                End If
                            Next
                        ElseIf noteShp.Shapes(shprange).HasTable Then
                            ' Notes tables get the same merged-cell skip as slide tables.
                            Dim t = noteShp.Shapes(shprange).Table
                            Dim rowBefore As Integer = 0
                            Dim columnBefore As Integer = 0
                            For row = 1 To t.Rows.Count
                                Dim isMergedCell As Boolean
                                For column = 1 To t.Columns.Count
                                    If t.Cell(row, column).Shape.TextFrame.HasText Then
                                        If IsSegmentValid(t.Cell(row, column).Shape.TextFrame.TextRange.Text) Then
                                            If rowBefore = 0 Or columnBefore = 0 Then
                                                isMergedCell = False
                                            Else
                                                Dim curCell As Microsoft.Office.Interop.PowerPoint.Cell = t.Cell(row, column)
                                                Dim prevCell As Microsoft.Office.Interop.PowerPoint.Cell = t.Cell(rowBefore, columnBefore)
                                                'Check if cell is part of the same cell as the before cell
                                                If curCell.Shape Is prevCell.Shape Then
                                                    isMergedCell = True
                                                Else
                                                    If row > 1 Then
                                                        'Check if cell is part of the  the cell on the line above
                                                        prevCell = t.Cell(row - 1, column)
                                                        If curCell.Shape Is prevCell.Shape Then
                                                            isMergedCell = True
                                                        Else
                                                            isMergedCell = False
                                                        End If
                                                    Else
                                                        isMergedCell = False
                                                    End If
                                                End If
                                            End If
                                            rowBefore = row
                                            columnBefore = column
                                            If isMergedCell Then
                                                Continue For
                                            End If
                                            procCurrent += 1
                                            Dim segmentCount As Integer
                                            Dim hasDelimiter As Boolean
                                            segmentCount = Segment.NbrOfSentencesInRange(t.Cell(row, column).Shape.TextFrame.TextRange, hasDelimiter)
                                            If hasDelimiter Then
                                                segmentCount -= 1
                                            End If
                                            For i = 1 To segmentCount
                                                Dim sentenceRng = Segment.GetSentence(t.Cell(row, column).Shape.TextFrame.TextRange, i)
                                                procTranslation = ""
                                                FusionServer.ProcessSegment(AnalyPP, procCurrent, procTotal, Segment.StripBreaksInRange(sentenceRng), procTranslation, score, LCID, procCancel, canClean)
                                                If procCancel Then
                                                    GoTo AnalyseDone
                                                End If
                                            Next 'End sentence in table cell
                                        End If
                                    End If
                                Next
                            Next
                        End If
                    Next
                End If
            Next
' Reached both after the full walk and on cancel, so a cancelled analysis is also reported to the
' server as complete with success True.
AnalyseDone:
            sourcePP.Windows(1).View.GotoSlide(1)

            Try
                FusionServer.ProcessComplete(AnalyPP, True, 0, "")
            Catch 'we do not care if the message does not get delivered
            End Try

        Catch ex As Exception
            ' The Catch handles the exception, so the closing and the state resets below still run
            ' after a failure.
            FusionServer.ProcessComplete(AnalyPP, False, 123455, ex.Message)
        End Try

        ' Only a presentation this run opened is closed; targetPP is the same object as sourcePP
        ' here.
        If opened Then
            targetPP.Close()
        End If

        ' Run state is cleared here after both success and a handled failure.
        AnalyseRunning = False
        isSet = False
        SetReady()
    End Sub

    ''' <summary>
    ''' Reads the file name, language ID and skip-notes flag; the output path field keeps whatever
    ''' value it had.
    ''' </summary>
    Public Sub GetAnalyseOptions()
        FusionServer = GetFusionServerNoCreate()
        FusionServer.GetAnalyseOptions(fileName, LCID)
        FusionServer.GetPPTSkipNotes(skipNotes)
    End Sub

#End Region

#Region "Cleanup"

    ''' <summary>
    ''' Cleans a pre-translated presentation: both the source file and its translated copy are
    ''' needed, the copy's name being the source name with "_(FusionTranslation)" before the
    ''' extension. For every text item with an entry in its slide's map, CleanupShape sends each
    ''' sentence group to the server and drops the entry when allowed; slide tags whose map ends
    ''' empty are deleted, and the target is then saved under the output path from the options.
    ''' </summary>
    Public Sub FusionCleanup()

        Try
            'get cleanup options
            GetCleanupOptions()
        Catch ex As Exception
            FusionServer.ProcessComplete(CleanPP, False, 123456, "Cannot retrieve Analyse Options from Fusion Translate: " + ex.Message) 'fusion process complete
            Exit Sub
        End Try

        ' Set when the main Try fails; it decides whether the SaveAs step runs.
        Dim errorReading As Boolean = False
        Dim allMapsRemoved, cleaningComplete, opened As Boolean
        opened = False
        ' The given path may name either file. Example with ext ".pptx":
        ' "Deck_(FusionTranslation).pptx" gives the source "Deck.pptx", and "Deck.pptx" gives
        ' "Deck_(FusionTranslation).pptx". Replace works case-insensitively on the first
        ' occurrence only, so the change lands where the searched text first appears in the path.
        Dim ext As String = GetFileExtension(fileName)
        Dim isFusion As Boolean = IsFileFusion(fileName)
        Dim savedTranslatedFileName As String
        If isFusion Then
            savedTranslatedFileName = fileName
            fileName = Replace(savedTranslatedFileName, "_(FusionTranslation)" + ext, ext, 1, 1, CompareMethod.Text)
        Else
            savedTranslatedFileName = Replace(fileName, ext, "_(FusionTranslation)" + ext, 1, 1, CompareMethod.Text)
        End If

        ' Both files must exist on disk; otherwise the server gets a failure report and the run
        ' ends before SetBusy, with no run flag set.
        If Not File.Exists(fileName) Then
            FusionServer.ProcessComplete(CleanPP, False, 123456, "The source presentation could not be found!" & vbCrLf &
                                             "The presentation was not cleaned.")
            isSet = False
            Exit Sub
        End If
        If Not File.Exists(savedTranslatedFileName) Then
            FusionServer.ProcessComplete(CleanPP, False, 123457, "The translated presentation could not be found!" & vbCrLf &
                                             "The presentation was not cleaned.")
            isSet = False
            Exit Sub
        End If

        ' SetBusy is paired with SetReady in the outer Finally, which every path from here on
        ' reaches.
        SetBusy()

        CleanupRunning = True

        Try
            Try
                sourcePP = GetPresentation(fileName)
                targetPP = GetPresentation(savedTranslatedFileName)
                ' opened is True only when neither presentation was open beforehand, and later
                ' decides whether the saved result is closed; if only the source was open, the
                ' target opened here stays open after saving.
                If sourcePP Is Nothing And targetPP Is Nothing Then opened = True

                If sourcePP Is Nothing Then
                    sourcePP = CurApp.Presentations.Open(fileName, , MsoTriState.msoFalse, MsoTriState.msoTrue)
                End If
                If targetPP Is Nothing Then
                    targetPP = CurApp.Presentations.Open(savedTranslatedFileName, , MsoTriState.msoFalse, MsoTriState.msoTrue)
                End If
                isSet = True
                ' The target window is activated just before the counting pass, which reads its
                ' slides from CurWindow.Presentation.
                targetPP.Windows(1).Activate()
                isCancel = False
                ' procTotal is the number of text items that have a map entry, counted under the
                ' same key rules CleanupShape uses.
                procTotal = CountShapesCleanup()
                procCurrent = 0
                allMapsRemoved = True
                For Each slide As PowerPoint.Slide In targetPP.Slides
                    ' Slides whose mapping tag reads as empty, including those whose tag an
                    ' earlier cleanup deleted, are skipped.
                    If StrComp(slide.Tags("{FusionTagSlideMappingInfo}"), "", CompareMethod.Text) <> 0 Then
                        isNotes = False
                        ' tagStr is a local copy; CleanupShape removes cleaned entries from it,
                        ' and only its final value decides whether the slide tag is deleted, since
                        ' the tag is not rewritten with the shortened map.
                        Dim tagStr As String = slide.Tags("{FusionTagSlideMappingInfo}")
                        'slides
                        For shprange = 1 To slide.Shapes.Count
                            isTable = False
                            If slide.Shapes(shprange).HasTextFrame Then
                                If slide.Shapes(shprange).TextFrame.HasText Then
                                    ' The ShapeID tag is the key, matching what TranslateShape
                                    ' wrote; cleaningComplete receives the server's cancel flag,
                                    ' and a cancel jumps to CleanupDone past the tag removal
                                    ' steps.
                                    CleanupShape(slide.SlideIndex, slide.Shapes(shprange).Tags("{FusionTagShapeID}"), tagStr, uCancel:=cleaningComplete)
                                    If cleaningComplete Then GoTo CleanupDone
                                End If
                            ElseIf slide.Shapes(shprange).Type = MsoShapeType.msoGroup Then
                                For itemrange = 1 To slide.Shapes(shprange).GroupItems.Count
                                    If slide.Shapes(shprange).GroupItems(itemrange).HasTextFrame Then
                                        If slide.Shapes(shprange).GroupItems(itemrange).TextFrame.HasText Then
                                            ' Group items are cleaned one by one under their own
                                            ' ShapeID tags, as they were keyed during
                                            ' pre-translation.
                                            CleanupShape(slide.SlideIndex, slide.Shapes(shprange).GroupItems(itemrange).Tags("{FusionTagShapeID}"), tagStr, uCancel:=cleaningComplete)
                                            If cleaningComplete Then GoTo CleanupDone
                                        End If
                                    End If
                                Next
                            ElseIf slide.Shapes(shprange).Type = MsoShapeType.msoTable Or slide.Shapes(shprange).HasTable Then
                                ' Tables have no merged-cell skip here; CleanupShape does nothing
                                ' for a key whose map lookup comes back empty.
                                Dim t = slide.Shapes(shprange).Table
                                For row = 1 To t.Rows.Count
                                    For column = 1 To t.Columns.Count
                                        If t.Cell(row, column).Shape.TextFrame.HasText Then
                                            Dim tableShapeId As String
                                            ' Same version split as in TranslateShape: on version
                                            ' 12 and later the table's ShapeID tag is passed and
                                            ' row and column travel through the presentation tags
                                            ' with isTable set, so CleanupShape rebuilds the "_r"
                                            ' and "_c" key.
                                            If Val(CurApp.Version) >= 12.0 Then
                                                tableShapeId = slide.Shapes(shprange).Tags("{FusionTagShapeID}")
                                                targetPP.Tags.Add("{FusionTagCurrentRow}", row)
                                                targetPP.Tags.Add("{FusionTagCurrentColumn}", column)
                                                isTable = True
                                                CleanupShape(slide.SlideIndex, tableShapeId, tagStr, cleaningComplete)
                                            Else
                                                CleanupShape(slide.SlideIndex, t.Cell(row, column).Shape.Tags("{FusionTagShapeID}"), tagStr, cleaningComplete)
                                            End If
                                            If cleaningComplete Then GoTo CleanupDone
                                        End If
                                    Next
                                Next
                            End If
                        Next
                        'notes
                        If Not skipNotes And (HasNotes(slide)) Then
                            ' isTable is reset so a notes text shape is not keyed as a table cell.
                            isTable = False
                            Dim noteShp = slide.NotesPage(1)
                            isNotes = True
                            For shprange = 1 To noteShp.Shapes.Count
                                If noteShp.Shapes(shprange).HasTextFrame Then
                                    If noteShp.Shapes(shprange).TextFrame.HasText Then
                                        CleanupShape(slide.SlideIndex, noteShp.Shapes(shprange).Tags("{FusionTagShapeID}"), tagStr, uCancel:=cleaningComplete)
                                        If cleaningComplete Then GoTo CleanupDone
                                    End If
                                ElseIf noteShp.Shapes(shprange).Type = MsoShapeType.msoGroup Then
                                    For itemrange = 1 To noteShp.Shapes(shprange).GroupItems.Count
                                        If noteShp.Shapes(shprange).GroupItems(itemrange).HasTextFrame Then
                                            If noteShp.Shapes(shprange).GroupItems(itemrange).TextFrame.HasText Then
                                                CleanupShape(slide.SlideIndex, noteShp.Shapes(shprange).GroupItems(itemrange).Tags("{FusionTagShapeID}"), tagStr, uCancel:=cleaningComplete)
                                                If cleaningComplete Then GoTo CleanupDone
                                            End If
                                        End If
                                    Next
                                ElseIf noteShp.Shapes(shprange).Type = MsoShapeType.msoTable Or noteShp.Shapes(shprange).HasTable Then
                                    ' Notes tables are handled like slide tables, with the same
                                    ' version split for the key.
                                    Dim t = noteShp.Shapes(shprange).Table
                                    For row = 1 To t.Rows.Count
                                        For column = 1 To t.Columns.Count
                                            If t.Cell(row, column).Shape.TextFrame.HasText Then
                                                If t.Cell(row, column).Shape.TextFrame.HasText Then
                                                    Dim tableShapeId As String
                                                    If Val(CurApp.Version) >= 12.0 Then
                                                        tableShapeId = noteShp.Shapes(shprange).Tags("{FusionTagShapeID}")
                                                        targetPP.Tags.Add("{FusionTagCurrentRow}", row)
                                                        targetPP.Tags.Add("{FusionTagCurrentColumn}", column)
                                                        isTable = True
                                                        CleanupShape(slide.SlideIndex, tableShapeId, tagStr, cleaningComplete)
                                                    Else
                                                        CleanupShape(slide.SlideIndex, t.Cell(row, column).Shape.Tags("{FusionTagShapeID}"), tagStr, cleaningComplete)
                                                    End If
                                                End If
                                                If cleaningComplete Then GoTo CleanupDone
                                            End If
                                        Next
                                    Next
                                End If
                            Next
                        End If
                        ' The slide tag is deleted only when every entry was cleaned out of the
                        ' working copy, which leaves the empty map "{}".
                        If StrComp(tagStr, "{}", CompareMethod.Text) = 0 Then
                            slide.Tags.Delete("{FusionTagSlideMappingInfo}")
                        Else
                            allMapsRemoved = False
                        End If
                    End If
                Next
                ' Reached only when the slide loop finishes without a cancel; the jump to
                ' CleanupDone skips these two calls.
                RemovePresentationTags(targetPP)
                RemoveShapeIdentifiers(targetPP)
CleanupDone:
                ' The source's first window returns to slide 1 on both the finished and the
                ' cancelled path.
                sourcePP.Windows(1).View.GotoSlide(1)

                Try
                    FusionServer.ProcessComplete(CleanPP, True, 0, "")
                Catch 'we do not care if the message does not get delivered
                End Try

            Catch ex As Exception
                ' A failure is reported and errorReading set, so the save step below is skipped
                ' while the source is still closed.
                FusionServer.ProcessComplete(CleanPP, False, 123457, ex.Message)
                errorReading = True
            End Try
            ' The target's full name is captured for the lookup before saving; the source is
            ' closed on every path that reaches here, whether or not it was open before the run.
            Dim targetPPTX As String = targetPP.FullName
            sourcePP.Close()

            ' SaveAs writes the cleaned state to saveAsFileName; the translated file on disk is
            ' saved over only if the output path names that same file.
            If Not errorReading Then
                ext = GetFileExtension(saveAsFileName)
                Dim localTPP As PowerPoint.Presentation = CurApp.Presentations(targetPPTX)
                Try
                    ' On version 12 and later the file format follows the output extension: .ppt,
                    ' .pptx and .pptm get their matching format and any other extension falls back
                    ' to the legacy presentation format.
                    If Val(CurApp.Version) >= 12.0 Then
                        If StrComp(ext, ".ppt", CompareMethod.Text) = 0 Then
                            localTPP.SaveAs(saveAsFileName, PowerPoint.PpSaveAsFileType.ppSaveAsPresentation)
                        ElseIf StrComp(ext, ".pptx", CompareMethod.Text) = 0 Then
                            localTPP.SaveAs(saveAsFileName, PowerPoint.PpSaveAsFileType.ppSaveAsOpenXMLPresentation)
                        ElseIf StrComp(ext, ".pptm", CompareMethod.Text) = 0 Then
                            localTPP.SaveAs(saveAsFileName, PowerPoint.PpSaveAsFileType.ppSaveAsOpenXMLPresentationMacroEnabled)
                        Else
                            localTPP.SaveAs(saveAsFileName, PowerPoint.PpSaveAsFileType.ppSaveAsPresentation)
                        End If
                    Else
                        ' Earlier versions always save in the legacy format, so the extension is
                        ' swapped for ".ppt". Example: "Out.pptx" with ext ".pptx" drops five
                        ' characters and becomes "Out.ppt".
                        saveAsFileName = Left(saveAsFileName, Len(saveAsFileName) - Len(ext)) & ".ppt"
                        localTPP.SaveAs(saveAsFileName, PowerPoint.PpSaveAsFileType.ppSaveAsPresentation)
                    End If
                    ' The saved result is closed only when this run opened both presentations; the
                    ' reference is released in the Finally either way.
                    If opened Then
                        localTPP.Close()
                    End If
                Finally
                    ReleaseObject(localTPP)
                End Try
            End If
        Finally
            ' Runs on every path after SetBusy, including after a failure report from the main
            ' Try.
            CleanupRunning = False
            isSet = False
            SetReady()
        End Try
    End Sub

    ''' <summary>
    ''' Cleanup one text range
    ''' </summary>
    ''' <param name="slIdx">The index of the slide in target presentation that have to be cleaned</param>
    ''' <param name="mainShIdx">The index of the shape in target presentation that have to be cleaned</param>
    ''' <param name="tagStr">The reference to the tag in an active pptm that contains source - target mapping</param>
    ''' <param name="uCancel">The cleanup has been manually succesfully canceled</param>
    ''' <remarks></remarks>
    Private Sub CleanupShape(ByVal slIdx As Integer, ByVal mainShIdx As String, ByRef tagStr As String, ByRef uCancel As Boolean)
        Dim shapeTag, shapeMap, mapSearch As String
        Dim ipStartSource, ipStopSource, ipStartTarget, ipStopTarget, groupsCount, startGroup, stopGroup, grTranslated As Integer
        Dim vSourceRng, vTargetRng As Microsoft.Office.Interop.PowerPoint.TextRange
        Dim removeTag As Boolean
        ' shapeTag is the map key: mainShIdx is a ShapeID tag value, and for table cells on
        ' version 12 and later the row and column presentation tags set by the caller are
        ' appended, giving the same key TranslateShape stored.
        If Val(CurApp.Version) >= 12.0 And isTable Then
            shapeTag = mainShIdx & "_r" & targetPP.Tags("{FusionTagCurrentRow}") & "_c" & targetPP.Tags("{FusionTagCurrentColumn}")
        Else
            shapeTag = mainShIdx
        End If
        ' shapeMap is this item's whole entry in the slide map and mapSearch the group list taken
        ' from it; a blank shapeMap means the item has no entry, and nothing is counted or sent.
        shapeMap = Segment.GetShapeMapFromTag(shapeTag, tagStr)
        mapSearch = Segment.GetArrayFromShapeMap(shapeMap)
        If Not String.IsNullOrEmpty(Trim(shapeMap)) Then
            ' One progress step per item with an entry, the same items CountShapesCleanup counts.
            procCurrent += 1
            groupsCount = Segment.GetNbrOfGroupsFromMap(shapeMap)
            ' ipStartSource is the position in mapSearch handed to GetGroupsFromMap, starting at 2
            ' for the first group.
            ipStartSource = 2
            ' removeTag starts True and is cleared whenever canClean is False after a group, so
            ' the entry is kept if any checked group did not allow cleaning.
            removeTag = True
            For gg = 1 To groupsCount
                ' Each pass reads one group's source sentence span, target span and translated
                ' marker, then fetches the matching source and target ranges for this slide and
                ' key.
                Segment.GetGroupsFromMap(mapSearch, ipStartSource, startGroup, stopGroup, ipStartTarget, ipStopTarget, grTranslated)
                vSourceRng = Segment.GetSourceRange(slIdx, mainShIdx, startGroup, stopGroup)
                vTargetRng = Segment.GetTargetRange(slIdx, mainShIdx, ipStartTarget, ipStopTarget)
                ' Groups marked untranslated are not sent to the server.
                If grTranslated <> grNotTranslated Then
                    FusionServer.ProcessSegment(CleanPP, procCurrent, procTotal, Segment.StripBreaksInRange(vSourceRng), Segment.StripBreaksInRange(vTargetRng), score, LCID, procCancel, canClean)
                End If
                ' For a group that is not sent, canClean still holds the value left by the last
                ' server call.
                If Not canClean Then
                    removeTag = False
                End If
                ' The cancel flag goes back to FusionCleanup, which then stops the whole walk.
                uCancel = procCancel
                If uCancel Then Exit For
            Next
            ' Removing the entry text, first case-insensitive occurrence only, shrinks the
            ' caller's map; e.g. "{(7,1,1,[<1,1,1,1,90>])}" becomes "{}" once its only entry is
            ' removed, which lets FusionCleanup delete the slide tag.
            If removeTag Then
                'delete tag
                tagStr = Replace(tagStr, shapeMap, "", 1, 1, CompareMethod.Text)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the file names, language ID, the four cleanup flags and the skip-notes flag into
    ''' module fields before FusionCleanup touches any file.
    ''' </summary>
    Public Sub GetCleanupOptions()
        FusionServer = GetFusionServerNoCreate()
        FusionServer.GetCleanupOptions(fileName, saveAsFileName, LCID, useColours, keepSource, sourceBreak, targetBreak)
        FusionServer.GetPPTSkipNotes(skipNotes)
    End Sub

#End Region

#Region "Count"

    ''' <summary>
    ''' Counts the text items a pre-translation or analysis run will handle, for use as procTotal:
    ''' text shapes, group items and table cells whose text IsSegmentValid accepts, plus the same on
    ''' notes pages unless skipped. It reads CurWindow.Presentation, set by GetCurWindow and
    ''' released in the Finally even when counting throws.
    ''' </summary>
    Public Function CountShapes() As Integer

        Dim ctShapes As Integer = 0
        GetCurWindow()
        Try
            For Each slide As Microsoft.Office.Interop.PowerPoint.Slide In CurWindow.Presentation.Slides
                For shprange = 1 To slide.Shapes.Count
                    If slide.Shapes(shprange).HasTextFrame Then
                        If slide.Shapes(shprange).TextFrame.HasText Then
                            If IsSegmentValid(slide.Shapes(shprange).TextFrame.TextRange.Text) Then
                                ctShapes += 1
                            End If
                        End If
                    ElseIf slide.Shapes(shprange).Type = MsoShapeType.msoGroup Then
                        For itemrange = 1 To slide.Shapes(shprange).GroupItems.Count
                            If slide.Shapes(shprange).GroupItems(itemrange).HasTextFrame Then
                                If slide.Shapes(shprange).GroupItems(itemrange).TextFrame.HasText Then
                                    If IsSegmentValid(slide.Shapes(shprange).GroupItems(itemrange).TextFrame.TextRange.Text) Then
                                        ctShapes += 1
                                    End If
                                End If
                            End If
                        Next
                    ElseIf slide.Shapes(shprange).Type = MsoShapeType.msoTable Or slide.Shapes(shprange).HasTable Then
                        Dim t = slide.Shapes(shprange).Table
                        For row = 1 To t.Rows.Count
                            For column = 1 To t.Columns.Count
                                If t.Cell(row, column).Shape.TextFrame.HasText Then
                                    ' A cell counts as merged when its Shape is the same object as
                                    ' that of the cell above or the cell to the left; this
                                    ' compares fixed neighbours, while the processing loops
                                    ' compare with the last handled cell.
                                    Dim isMergedCell As Boolean = False
                                    Dim curCell As Microsoft.Office.Interop.PowerPoint.Cell = t.Cell(row, column)
                                    If row > 1 Then
                                        Dim prevCell As Microsoft.Office.Interop.PowerPoint.Cell = t.Cell(row - 1, column)
                                        If curCell.Shape Is prevCell.Shape Then isMergedCell = True
                                    End If
                                    If column > 1 Then
                                        Dim prevCell As Microsoft.Office.Interop.PowerPoint.Cell = t.Cell(row, column - 1)
                                        If curCell.Shape Is prevCell.Shape Then isMergedCell = True
                                    End If
                                    ' And evaluates both operands, so IsSegmentValid is called for
                                    ' merged cells too and only its result is ignored.
                                    If Not isMergedCell And IsSegmentValid(t.Cell(row, column).Shape.TextFrame.TextRange.Text) Then
                                        ctShapes += 1
                                    End If
                                End If
                            Next
                        Next
                    End If
                Next
                ' Notes pages are counted under the same skip-notes rule the processing loops use.
                If Not skipNotes And (HasNotes(slide)) Then
                    Dim noteShp = slide.NotesPage(1)
                    For shprange = 1 To noteShp.Shapes.Count
                        If noteShp.Shapes(shprange).HasTextFrame Then
                            If noteShp.Shapes(shprange).TextFrame.HasText Then
                                If IsSegmentValid(noteShp.Shapes(shprange).TextFrame.TextRange.Text) Then
                                    ctShapes += 1
                                End If
                            End If
                        ElseIf noteShp.Shapes(shprange).Type = MsoShapeType.msoGroup Then
                            For itemrange = 1 To noteShp.Shapes(shprange).GroupItems.Count
                                If noteShp.Shapes(shprange).GroupItems(itemrange).HasTextFrame Then
                                    If noteShp.Shapes(shprange).GroupItems(itemrange).TextFrame.HasText Then
                                        If IsSegmentValid(noteShp.Shapes(shprange).GroupItems(itemrange).TextFrame.TextRange.Text) Then
                                            ctShapes += 1
                                        End If
                                    End If
                                End If
                            Next
                        ElseIf noteShp.Shapes(shprange).Type = MsoShapeType.msoTable Or noteShp.Shapes(shprange).HasTable Then
                            ' Notes tables use the same neighbour-based merged-cell check as slide
                            ' tables.
                            Dim t = noteShp.Shapes(shprange).Table
                            For row = 1 To t.Rows.Count
                                For column = 1 To t.Columns.Count
                                    If t.Cell(row, column).Shape.TextFrame.HasText Then
                                        Dim isMergedCell As Boolean = False
                                        Dim curCell As Microsoft.Office.Interop.PowerPoint.Cell = t.Cell(row, column)
                                        If row > 1 Then
                                            Dim prevCell As Microsoft.Office.Interop.PowerPoint.Cell = t.Cell(row - 1, column)
                                            If curCell.Shape Is prevCell.Shape Then isMergedCell = True
                                        End If
                                        If column > 1 Then
                                            Dim prevCell As Microsoft.Office.Interop.PowerPoint.Cell = t.Cell(row, column - 1)
                                            If curCell.Shape Is prevCell.Shape Then isMergedCell = True
                                        End If
                                        If Not isMergedCell And IsSegmentValid(t.Cell(row, column).Shape.TextFrame.TextRange.Text) Then
                                            ctShapes += 1
                                        End If
                                    End If
                                Next
                            Next
                        End If
                    Next
                End If
            Next
            ' Returned inside the Try, so ReleaseWindow still runs before the value reaches the
            ' caller.
            Return ctShapes
        Finally
            ReleaseWindow()
        End Try
    End Function

    ''' <summary>
    ''' Counts the items that have an entry in their slide's map, for cleanup's procTotal; slides
    ''' with an empty mapping tag add nothing. Keys follow CleanupShape's rules, except that for
    ''' tables on version 12 and later the row and column suffix is appended directly here rather
    ''' than through presentation tags.
    ''' </summary>
    Public Function CountShapesCleanup() As Integer
        Dim ctShapes As Integer = 0
        GetCurWindow()
        Try
            For Each slide As Microsoft.Office.Interop.PowerPoint.Slide In CurWindow.Presentation.Slides
                Dim tagStr As String = slide.Tags("{FusionTagSlideMappingInfo}")
                If StrComp(tagStr, "", CompareMethod.Text) <> 0 Then
                    For shprange = 1 To slide.Shapes.Count
                        If slide.Shapes(shprange).HasTextFrame Then
                            If slide.Shapes(shprange).TextFrame.HasText Then
                                Dim shapeMap As String
                                shapeMap = Segment.GetShapeMapFromTag(slide.Shapes(shprange).Tags("{FusionTagShapeID}"), tagStr)
                                If Not String.IsNullOrEmpty(Trim(shapeMap)) Then
                                    ctShapes += 1
                                End If
                            End If
                        ElseIf slide.Shapes(shprange).Type = MsoShapeType.msoGroup Then
                            For itemrange = 1 To slide.Shapes(shprange).GroupItems.Count
                                If slide.Shapes(shprange).GroupItems(itemrange).HasTextFrame Then
                                    If slide.Shapes(shprange).GroupItems(itemrange).TextFrame.HasText Then
                                        Dim shapeMap As String
                                        shapeMap = Segment.GetShapeMapFromTag(slide.Shapes(shprange).GroupItems(itemrange).Tags("{FusionTagShapeID}"), tagStr)
                                        If Not String.IsNullOrEmpty(Trim(shapeMap)) Then
                                            ctShapes += 1
                                        End If
                                    End If
                                End If
                            Next
                        ElseIf slide.Shapes(shprange).Type = MsoShapeType.msoTable Or slide.Shapes(shprange).HasTable Then
                            Dim t = slide.Shapes(shprange).Table
                            For row = 1 To t.Rows.Count
                                For column = 1 To t.Columns.Count
                                    If t.Cell(row, column).Shape.TextFrame.HasText Then
                                        Dim tableShapeId, shapeMap As String
                                        If Val(CurApp.Version) >= 12.0 Then
                                            ' Example: table tag 7 at row 2, column 3 gives
                                            ' "7_r2_c3", the key TranslateShape stored for that
                                            ' cell.
                                            tableShapeId = slide.Shapes(shprange).Tags("{FusionTagShapeID}") & "_r" & row & "_c" & column
                                        Else
                                            tableShapeId = t.Cell(row, column).Shape.Tags("{FusionTagShapeID}")
                                        End If
                                        shapeMap = Segment.GetShapeMapFromTag(tableShapeId, tagStr)
                                        If Not String.IsNullOrEmpty(Trim(shapeMap)) Then
                                            ctShapes += 1
                                        End If
                                    End If

                                Next
                            Next
                        End If
                    Next
                    ' Notes entries live in the same slide map, so they are looked up in the same
                    ' tagStr.
                    If Not skipNotes And (HasNotes(slide)) Then
                        Dim noteShp = slide.NotesPage(1)
                        For shprange = 1 To noteShp.Shapes.Count
                            If noteShp.Shapes(shprange).HasTextFrame Then
                                If noteShp.Shapes(shprange).TextFrame.HasText Then
                                    Dim shapeTag, shapeMap As String
                                    shapeTag = noteShp.Shapes(shprange).Tags("{FusionTagShapeID}")
                                    shapeMap = Segment.GetShapeMapFromTag(shapeTag, tagStr)
                                    If Not String.IsNullOrEmpty(Trim(shapeMap)) Then
                                        ctShapes += 1
                                    End If
                                End If
                            ElseIf noteShp.Shapes(shprange).Type = MsoShapeType.msoGroup Then
                                For itemrange = 1 To noteShp.Shapes(shprange).GroupItems.Count
                                    If noteShp.Shapes(shprange).GroupItems(itemrange).HasTextFrame Then
                                        If noteShp.Shapes(shprange).GroupItems(itemrange).TextFrame.HasText Then
                                            Dim shapeTag, shapeMap As String
                                            shapeTag = noteShp.Shapes(shprange).GroupItems(itemrange).Tags("{FusionTagShapeID}")
                                            shapeMap = Segment.GetShapeMapFromTag(shapeTag, tagStr)
                                            If Not String.IsNullOrEmpty(Trim(shapeMap)) Then
                                                ctShapes += 1
                                            End If
                                        End If
                                    End If
                                Next
                            ElseIf noteShp.Shapes(shprange).Type = MsoShapeType.msoTable Or noteShp.Shapes(shprange).HasTable Then
                                Dim t = noteShp.Shapes(shprange).Table
                                For row = 1 To t.Rows.Count
                                    For column = 1 To t.Columns.Count
                                        If t.Cell(row, column).Shape.TextFrame.HasText Then
                                            Dim tableShapeId, shapeMap As String
                                            If Val(CurApp.Version) >= 12.0 Then
                                                ' Same key form for notes tables as for slide
                                                ' tables.
                                                tableShapeId = noteShp.Shapes(shprange).Tags("{FusionTagShapeID}") & "_r" & row & "_c" & column
                                            Else
                                                tableShapeId = t.Cell(row, column).Shape.Tags("{FusionTagShapeID}")
                                            End If
                                            shapeMap = Segment.GetShapeMapFromTag(tableShapeId, tagStr)
                                            If Not String.IsNullOrEmpty(Trim(shapeMap)) Then
                                                ctShapes += 1
                                            End If
                                        End If

                                    Next
                                Next
                            End If
                        Next
                    End If
                End If
            Next
            ' Returned inside the Try, so ReleaseWindow runs before the count reaches
            ' FusionCleanup.
            Return ctShapes
        Finally
            ReleaseWindow()
        End Try
    End Function

#End Region

End Module
