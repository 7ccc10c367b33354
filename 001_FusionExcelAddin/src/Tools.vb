' Runs three whole-workbook passes for the Fusion Translate server: pre-translation, analysis and
' cleanup. Each pass fetches its options from the server, reuses the workbook if it is already
' open or opens it, and walks every worksheet column by column. It then handles chart objects,
' text boxes, comments and chart sheets, and reports the outcome through ProcessComplete.
' Translate and cleanup work on a pair: the original book and the translated copy from
' OpenBookFusion, with matching sheets found by name. Analyse points oriBook and fusBook at one
' book and adds a reference sheet that it deletes at the end. Progress uses the shared counters
' current and Total; Total comes from CountCells before the walk.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Core

Public Module Tools

#Region "Variables"

    ''' <summary>
    ''' True from the start of FusionTranslate until its outer Finally, which also runs after the
    ''' early failure returns.
    ''' </summary>
    Public PreTranslateRunning As Boolean
    ''' <summary>
    ''' True from the start of FusionAnalyse until its outer Finally, which also runs after the
    ''' early failure returns.
    ''' </summary>
    Public AnalyseRunning As Boolean

    ''' <summary>
    ''' Passed to the server's option calls before each run; every run then looks this path up among
    ''' open workbooks and opens it only when no match is found.
    ''' </summary>
    Public oriFileName As String = ""
    ''' <summary>
    ''' Passed to the translate and cleanup option calls; FusionCleanup saves the cleaned copy under
    ''' this name with SaveAs.
    ''' </summary>
    Public SaveAsFileName As String = ""
    ''' <summary>
    ''' Passed with the file name to GetTranslateOptions and GetAnalyseOptions.
    ''' </summary>
    Public LCID As Integer = 0

    ' Cell reference of currentrow, used as param to function CleanupNextCell
    Public currentRow As Long
    ' Current cell number (the nth cell we are checking)
    Private current As Integer
    ' Total number of cells 
    Private Total As Integer

    Private Percent As Integer

    ''' <summary>
    ''' Only FusionAnalyse uses it: it holds the one workbook that is assigned to both oriBook and
    ''' fusBook, and it is closed unsaved at the end when that run opened it.
    ''' </summary>
    Private Book As Workbook

    Private UseColors As Boolean

#End Region

#Region "Pre Translate"

    ''' <summary>
    ''' Pairs the original workbook with its translated copy and hands each cell, chart, text box
    ''' and comment to the open-process calls in turn, reporting success with PreTrWB or failure
    ''' with a code through ProcessComplete.
    ''' </summary>
    Public Sub FusionTranslate()

        ' Set before anything else, so it is already True during the option fetch; the outer
        ' Finally clears it on every exit.
        PreTranslateRunning = True

        Try
            Try
                ' A failure here reports and returns before any workbook is touched; the outer
                ' Finally still resets the running flag and the ready state.
                GetTranslateOptions()
            Catch ex As Exception
                Server.FusionServer.ProcessComplete(1, False, 123451, "Cannot retrieve Translation Options from Fusion Translate: " & ex.Message)
                Return
            End Try

            ' We need to be able to analyse an unopened Excel Book
            ' In the past, Fusion Translate has been responsible for opening the book.
            ' In I18N, by the time we arrive here the Connector has already opened the
            ' book, which is convenient because it also applies locale settings for us!
            ' so we just check if the book is opened, but we should always be able to open
            ' it too.

            Dim bNewlyOpened As Boolean = False
            ' GetWorkbook gives Nothing when no open workbook matches the path; bNewlyOpened then
            ' records that this routine opened the book and must close it in the Finally below.
            oriBook = GetWorkbook(oriFileName)
            If oriBook Is Nothing Then
                ' File is not opened, we will have to open it
                Try
                    oriBook = CurApp.Workbooks.Open(oriFileName)
                Catch ex As Exception
                    ' An open failure returns from inside the outer Try only, so the inner Finally
                    ' with its save and close is not reached.
                    Server.FusionServer.ProcessComplete(1, False, 123452, ex.Message)
                    Return
                End Try
                bNewlyOpened = True
            End If

            Dim objOriCell As Range = Nothing

            Try
                OpenBookFusion(oriFileName)
                ' Without the pair the run ends here; it does not go on with another pair.
                If Not isSet() Then Throw New Exception("Cannot open the translated copy of " & oriFileName)
                DisplayBookPair(False)
                ' isCancel is reset before the walk, and every progress call below is followed by
                ' a check of it; a True value returns at once, still passing through both Finally
                ' blocks, so the pair is still saved or closed.
                isCancel = False
                GetSkipHidden()

                ' Total is the denominator for the progress calls; current restarts at zero and is
                ' only increased from here on.
                Total = CountCells()
                current = 0

                ' Screen updates stay off for the whole walk and are turned back on in the inner
                ' Finally.
                CurApp.ScreenUpdating = False

                ' Translate Worksheets
                For Each osheet As Worksheet In oriBook.Worksheets
                    ' The copy's sheet is found by the original sheet's name, so both books must
                    ' carry the same sheet names; a missing name throws and ends the run through
                    ' the Catch below.
                    Dim fsheet As Worksheet = fusBook.Sheets(osheet.Name)

                    ' The original window's scroll position is saved before the sheet is touched
                    ' and written back into both books after it, since activating cells and shapes
                    ' moves the windows.
                    Dim iOriSheetRowTop As Integer = oriBook.Windows(1).ScrollRow
                    Dim iOriSheetColTop As Integer = oriBook.Windows(1).ScrollColumn

                    Dim bSheetWasHidden As Boolean = False

                    ' Only plainly hidden sheets are revealed; very hidden sheets stay as they are
                    ' and fall into the skip branch below. For example, with skipHidden off, a
                    ' hidden sheet is shown in both books, processed, then hidden again at the end
                    ' of this iteration.
                    If Not skipHidden And osheet.Visible = XlSheetVisibility.xlSheetHidden Then
                        bSheetWasHidden = True
                        osheet.Visible = True
                        fsheet.Visible = True
                    End If

                    ' A skipped sheet still advances current by its count of nonblank cells, which
                    ' matches what CountCells added to Total for those cells, so the progress
                    ' ratio stays in step.
                    If osheet.Visible <> XlSheetVisibility.xlSheetVisible OrElse osheet.ProtectContents Then
                        ' Skip protected and hidden chartsheets
                        ' Skip the whole sheet ie do not check its charts
                        current = CInt(current + CurApp.WorksheetFunction.CountA(osheet.Cells))
                    Else
                        ' Clean up the first worksheet
                        oriBook.Activate()
                        ' The copy is activated last, so its sheet is the active one when the
                        ' column walk begins.
                        osheet.Activate()
                        fusBook.Activate()
                        fsheet.Activate()
                        ' ClearCellRefs runs once for each processed sheet, before any
                        ' SaveCellRefs call for that sheet.
                        ClearCellRefs()

                        Dim UsedFirstRow As Long
                        Dim UsedLastRow As Long
                        Dim UsedFirstCol As Integer
                        Dim UsedLastCol As Integer

                        ' The used bounds are taken from the copy's sheet and then applied to the
                        ' original by position.
                        FindUsedRange(fsheet, UsedFirstRow, UsedLastRow, UsedFirstCol, UsedLastCol)

                        ' Each column is walked from UsedFirstRow: the first usable cell gets the
                        ' 'on' step, then the 'down' loop moves on through the column.
                        For col As Integer = UsedFirstCol To UsedLastCol
                            Dim r As Long = UsedFirstRow
                            Dim objCurCell As Range
                            Dim iLastColForCheckMerged As Integer
                            Dim lLastRowForCheckMerged As Long

                            ' The walk runs on the copy's cells; the matching original cell is
                            ' fetched by the same row and column below.
                            objCurCell = fsheet.Cells(r, col)
                            Try
                                fsheet.Activate()
                                objCurCell.Activate()
                                ' Skip hidden merged cells
                                Do While IsCellMerged(objCurCell, lLastRowForCheckMerged, iLastColForCheckMerged)
                                    ' While the cell is merged and the reported last column of its
                                    ' merged area lies left of the current column, the walk steps
                                    ' one row down. Example: in column 4, a merge whose last
                                    ' column comes back as 3 moves the cell down a row, while a
                                    ' merge reaching column 4 or beyond ends the loop and the cell
                                    ' is used.
                                    If iLastColForCheckMerged < col Then
                                        ' Near the end of the used rows the column is given up:
                                        ' with UsedLastRow 20, a cell on row 19 or 20 ends this
                                        ' column's walk, and the Finally still releases the cell.
                                        If objCurCell.Row >= (UsedLastRow - 1) Then
                                            Continue For
                                        End If
                                        ' Offset(1, 0) gives the cell one row down in the same
                                        ' column.
                                        objCurCell = objCurCell.Offset(1, 0)
                                        objCurCell.Activate()
                                    Else
                                        Exit Do
                                    End If
                                Loop

                                ' The original cell mirrors the copy's cell by row and column, so
                                ' both books are expected to share their layout.
                                objOriCell = osheet.Cells(objCurCell.Row, objCurCell.Column)

                                ' The original is activated last, so its cell is the active one
                                ' when SkipCell and the open-process call run.
                                oriBook.Activate()
                                objOriCell.Activate()
                                ' Skip cells without text, dates, or times
                                If Not SkipCell(objCurCell, True) Then
                                    ' A cell that is not skipped counts as one step and opens in
                                    ' 'on' mode. A skipped cell instead has its address and merge
                                    ' state stored and its references replaced, without advancing
                                    ' current.
                                    current += 1
                                    OpenNextCellProcess("on", current, Total)
                                    If isCancel Then
                                        Return
                                    End If
                                Else
                                    SaveCellRefs(objCurCell.Address(), objCurCell.MergeCells)
                                    ReplaceRefs()
                                End If

                                ' OpenNextCellProcess is expected to set currentRow: r takes that
                                ' value after each call, and the loop ends once r is negative.
                                ' Because r starts at UsedFirstRow, the body runs at least once
                                ' whenever that row is zero or more, and each pass counts one
                                ' step.
                                Do While r >= 0
                                    current += 1
                                    OpenNextCellProcess("down", current, Total)
                                    r = currentRow
                                    If isCancel Then
                                        Return
                                    End If
                                Loop

                            Finally
                                ' The copy's cell is released on every exit from the column,
                                ' including Continue For and a cancel return; the original cell is
                                ' released whenever one has been set.
                                ReleaseObject(objCurCell)
                                If Not objOriCell Is Nothing Then
                                    ReleaseObject(objOriCell)
                                End If
                            End Try
                        Next col


                        fusBook.Activate()
                        ' Selecting A1 leaves the copy's sheet with its selection at the top once
                        ' the cells are done.
                        fsheet.Range("A1").Select()

                        ' Translate Charts
                        For Each oChart As ChartObject In osheet.ChartObjects
                            ' current rises for every chart object, whether or not SkipChart
                            ' passes it over, matching the one per chart object that CountCells
                            ' adds.
                            current += 1
                            oriBook.Activate()
                            ' Skip protected and hidden charts
                            If Not SkipChart(oChart.Chart, False) Then
                                ' The chart object is activated in the original book before
                                ' OpenChartProcess, which receives only the counters.
                                oChart.Activate()
                                OpenChartProcess(current, Total)
                                If isCancel Then
                                    Return
                                End If
                            End If
                        Next oChart

                        ' Translate TextBoxes
                        For Each oshape As Microsoft.Office.Interop.Excel.Shape In osheet.Shapes
                            ' current rises for every shape of any type, while only text boxes and
                            ' comments are handled below.
                            current += 1
                            Dim bVisibleOriComment As Boolean = True
                            ' For a text box or a comment, both windows are scrolled to the
                            ' shape's top-left cell so it is in view in each book.
                            If oshape.Type = MsoShapeType.msoTextBox Or oshape.Type = MsoShapeType.msoComment Then
                                fusBook.Activate()
                                fusBook.Windows(1).ScrollRow = oshape.TopLeftCell().Row
                                fusBook.Windows(1).ScrollColumn = oshape.TopLeftCell().Column

                                oriBook.Activate()
                                oriBook.Windows(1).ScrollRow = oshape.TopLeftCell().Row
                                oriBook.Windows(1).ScrollColumn = oshape.TopLeftCell().Column

                                ' A comment that is not showing is shown and selected in both
                                ' books while it is handled, and bVisibleOriComment records this
                                ' so it is hidden again afterwards. The copy's shape is found by
                                ' the original shape's name.
                                If oshape.Type = MsoShapeType.msoComment And Not oshape.Visible = MsoTriState.msoTrue Then
                                    oshape.Visible = True
                                    oshape.Select()
                                    fsheet.Shapes.Item(oshape.Name).Visible = True
                                    fsheet.Shapes.Item(oshape.Name).Select()
                                    bVisibleOriComment = False
                                End If

                                ' A shape that passes SkipTBox is made visible and selected in the
                                ' original before OpenTextBoxProcess, which is given only the
                                ' counters.
                                If Not SkipTBox(oshape, True) Then
                                    oshape.Visible = True
                                    oshape.Select()
                                    OpenTextBoxProcess(current, Total)
                                    If isCancel Then
                                        Return
                                    End If
                                End If

                                If oshape.Type = MsoShapeType.msoComment And Not bVisibleOriComment Then
                                    oshape.Visible = False
                                    fsheet.Shapes.Item(oshape.Name).Visible = False
                                End If

                            End If

                        Next oshape

                    End If


                    ' Both windows get back the original's saved position, so the copy's scroll
                    ' ends up matching the original.
                    oriBook.Windows(1).ScrollRow = iOriSheetRowTop
                    oriBook.Windows(1).ScrollColumn = iOriSheetColTop

                    fusBook.Windows(1).ScrollRow = iOriSheetRowTop
                    fusBook.Windows(1).ScrollColumn = iOriSheetColTop

                    ' Sheets revealed above are hidden again in both books, after the scroll
                    ' restore.
                    If bSheetWasHidden Then
                        osheet.Visible = XlSheetVisibility.xlSheetHidden
                        fsheet.Visible = XlSheetVisibility.xlSheetHidden
                    End If

                Next 'sheets

                ' Translate Chartsheets
                Dim bChartWasHidden As Boolean
                ' Chart sheets come after all worksheets. The fusion copy is activated first so
                ' the original ends up active. Only xlSheetHidden chart sheets are revealed, in
                ' both books, and only while skipHidden is off.
                For Each ochartsheet As Microsoft.Office.Interop.Excel.Chart In oriBook.Charts
                    bChartWasHidden = False
                    If Not skipHidden And ochartsheet.Visible = XlSheetVisibility.xlSheetHidden Then
                        bChartWasHidden = True
                        ochartsheet.Visible = True
                        fusBook.Charts(ochartsheet.Name).Visible = True
                    End If

                    If ochartsheet.Visible = XlSheetVisibility.xlSheetVisible Then
                        fusBook.Charts(ochartsheet.Name).Activate()
                        oriBook.Charts(ochartsheet.Name).Activate()

                        ' Chart sheets do not advance current; OpenChartProcess gets the counters
                        ' as they stood after the last worksheet. A cancel here uses Exit Sub,
                        ' which still runs both Finally blocks.
                        If Not SkipChart(ochartsheet, True) Then
                            OpenChartProcess(current, Total)
                            If isCancel Then
                                Exit Sub
                            End If
                        End If
                    End If

                    If bChartWasHidden Then
                        ochartsheet.Visible = XlSheetVisibility.xlSheetHidden
                        fusBook.Charts(ochartsheet.Name).Visible = XlSheetVisibility.xlSheetHidden
                    End If
                Next

                ' Select first visible sheet in Original book
                ' Select first visible sheet in Fusion book
                Dim iSheetNum As Integer
                ' Each scan stops at the first sheet whose Visible is exactly xlSheetVisible; if
                ' none qualifies, that book's active sheet is left unchanged.
                For iSheetNum = 1 To oriBook.Sheets.Count
                    If oriBook.Sheets(iSheetNum).Visible = XlSheetVisibility.xlSheetVisible Then
                        oriBook.Sheets(iSheetNum).Activate()
                        Exit For
                    End If
                Next
                For iSheetNum = 1 To fusBook.Sheets.Count
                    If fusBook.Sheets(iSheetNum).Visible = XlSheetVisibility.xlSheetVisible Then
                        fusBook.Sheets(iSheetNum).Activate()
                        Exit For
                    End If
                Next

                ' Success is reported before the Finally saves or closes the books.
                Server.FusionServer.ProcessComplete(PreTrWB, True, 0, "")

            Catch ex As Exception
                ' Any exception in the walk, including a sheet or shape name missing from the
                ' copy, is reported with PreTrWB and its message; the Finally below still runs.
                Server.FusionServer.ProcessComplete(PreTrWB, False, 123453, ex.Message)
            Finally

                ' If this routine opened the book, the original is closed unsaved and the fusion
                ' book is saved and closed. Otherwise both stay open and only the fusion book is
                ' saved.
                ' A copy that could not be opened is neither saved nor closed.
                If bNewlyOpened Then
                    oriBook.Close(False)
                    ' isSet is checked first so fusBook is read only when the pair was set; the
                    ' copy is then looked up by its full path and, if it is open, closed with its
                    ' changes saved.
                    Dim fusBookfromOri As Workbook = If(isSet(), GetWorkbook(fusBook.FullName), Nothing)
                    Try
                        If Not fusBookfromOri Is Nothing Then fusBookfromOri.Close(True)
                    Finally
                        If Not fusBookfromOri Is Nothing Then ReleaseObject(fusBookfromOri)
                    End Try
                ElseIf isSet() Then
                    ' Save changed char counts, new img count etc
                    fusBook.Save()
                End If

                ' Screen updates come back on in every case that reached the inner Try.
                CurApp.ScreenUpdating = True
            End Try

        Finally
            ' Runs on every exit, including the early returns after the option or open failures:
            ' the flag is cleared, docsSet is reset and SetReady is called.
            PreTranslateRunning = False

            docsSet = False
            SetReady()
        End Try

    End Sub

    'Clean up non-translatable things from Fusion Translate
    Public Sub FusionAnalyse()
        ' Set True for the whole run; the outer Finally clears it, also after the early returns on
        ' option or open failure.
        AnalyseRunning = True

        Try

            Try
                GetAnalyseOptions()
            Catch ex As Exception
                Server.FusionServer.ProcessComplete(AnalyWB, False, 123454, "Cannot retrieve Translation Options from Fusion Translate: " & ex.Message)
                Return
            End Try

            Dim bNewlyOpened As Boolean = False
            ' As in translate, a book that is already open is reused and left open, while one
            ' opened here is closed unsaved in the Finally.
            Book = GetWorkbook(oriFileName)
            If Book Is Nothing Then
                ' File is not opened, we will have to open it
                Try
                    Book = CurApp.Workbooks.Open(oriFileName)
                Catch ex As Exception
                    Server.FusionServer.ProcessComplete(AnalyWB, False, 123455, ex.Message)
                    Return
                End Try
                bNewlyOpened = True
            End If

            Try

                Book.Activate()
                ' Both book fields point at the same workbook, so every helper that works on the
                ' original and the translated copy acts on this one book.
                oriBook = Book
                fusBook = Book

                ' The reference sheet added here is removed in the Finally below, which makes it
                ' visible and then deletes it.
                AddRefSheet()

                ' docsSet is set directly here, with no OpenBookFusion call; the outer Finally
                ' clears it again.
                docsSet = True

                isCancel = False
                GetSkipHidden()


                ' CountCells runs after AddRefSheet, but the reference sheet is very hidden, so it
                ' is left out of Total.
                Total = CountCells()
                current = 0

                CurApp.ScreenUpdating = False

                ' Translate Worksheets
                For Each osheet As Worksheet In oriBook.Worksheets
                    Dim bSheetWasHidden As Boolean = False

                    ' Only plainly hidden sheets are revealed, and only while skipHidden is off;
                    ' there is no copy's sheet to reveal.
                    If Not skipHidden And osheet.Visible = XlSheetVisibility.xlSheetHidden Then
                        bSheetWasHidden = True
                        osheet.Visible = True
                    End If

                    ' A visible sheet is activated before its scroll position is read, so the saved
                    ' position belongs to this sheet. A hidden sheet cannot be activated; it is
                    ' skipped below.
                    If osheet.Visible = XlSheetVisibility.xlSheetVisible Then osheet.Activate()

                    Dim iOriSheetRowTop As Integer = oriBook.Windows(1).ScrollRow
                    Dim iOriSheetColTop As Integer = oriBook.Windows(1).ScrollColumn

                    'Do not check protected and hidden chartsheets
                    If osheet.Visible <> XlSheetVisibility.xlSheetVisible OrElse osheet.ProtectContents Then
                        ' Skipped sheets advance current by their nonblank cell count, keeping the
                        ' ratio in step with Total.
                        current = CInt(current + CurApp.WorksheetFunction.CountA(osheet.Cells))
                    Else

                        ClearCellRefs()
                        Dim UsedFirstRow As Long
                        Dim UsedLastRow As Long
                        Dim UsedFirstCol As Integer
                        Dim UsedLastCol As Integer

                        FindUsedRange(osheet, UsedFirstRow, UsedLastRow, UsedFirstCol, UsedLastCol)
                        For col As Integer = UsedFirstCol To UsedLastCol
                            Dim r As Long = UsedFirstRow
                            Dim objCurCell As Range
                            Dim iLastColForCheckMerged As Integer
                            Dim lLastRowForCheckMerged As Long

                            ' The first cell is both selected and activated before the merge
                            ' check; this walk runs on the original sheet itself.
                            osheet.Cells(r, col).Select()
                            objCurCell = osheet.Cells(r, col)
                            Try
                                ' Skip hidden merged cells
                                objCurCell.Activate()

                                ' Same merge rule as in translate: step down while the merge's
                                ' last column lies left of col, and give up the column when the
                                ' cell reaches the last two used rows.
                                Do While IsCellMerged(objCurCell, lLastRowForCheckMerged, iLastColForCheckMerged)
                                    If iLastColForCheckMerged < col Then
                                        If objCurCell.Row >= (UsedLastRow - 1) Then
                                            Continue For
                                        End If
                                        objCurCell = objCurCell.Offset(1, 0)
                                        objCurCell.Activate()
                                    Else
                                        Exit Do
                                    End If
                                Loop

                                ' Skipped cells store their address and merge state and have their
                                ' references replaced without counting a step; other cells count
                                ' one step and open in 'on' mode.
                                If Not SkipCell(objCurCell, True) Then
                                    current += 1
                                    OpenNextCellProcess("on", current, Total)
                                    If isCancel Then
                                        Return
                                    End If
                                Else
                                    SaveCellRefs(objCurCell.Address(), objCurCell.MergeCells)
                                    ReplaceRefs()
                                End If

                                ' currentRow, read after each 'down' step, drives the loop; a
                                ' negative value ends the column.
                                Do While r >= 0
                                    current += 1
                                    OpenNextCellProcess("down", current, Total)
                                    r = currentRow
                                    If isCancel Then
                                        Return
                                    End If
                                Loop

                            Finally
                                ' Only the current cell is released here, as this run fetches no
                                ' second cell.
                                ReleaseObject(objCurCell)
                            End Try
                        Next col


                        ' A1 is selected once all columns are done, leaving the sheet's selection
                        ' at the top.
                        osheet.Range("A1").Select()

                        'Fusion Translate lines and images need to be checked in
                        'The origianl rather than in fusbook like in Translate

                        ' Clean up TextBoxes and Charts
                        For Each oChart As ChartObject In osheet.ChartObjects
                            current += 1
                            ' Each chart object counts one step before SkipChart decides, as in
                            ' translate; no switching between books is needed, since both book
                            ' fields are the same workbook.
                            If Not SkipChart(oChart.Chart, False) Then
                                oChart.Activate()
                                OpenChartProcess(current, Total)
                                If isCancel Then
                                    Return
                                End If
                            End If
                        Next oChart

                        For Each oshape As Microsoft.Office.Interop.Excel.Shape In osheet.Shapes
                            current += 1
                            ' For every shape, whatever its type, the window is scrolled to its
                            ' top-left cell before the type check.
                            oriBook.Activate()
                            oriBook.Windows(1).ScrollRow = oshape.TopLeftCell().Row
                            oriBook.Windows(1).ScrollColumn = oshape.TopLeftCell().Column
                            Dim bVisibleOriComment As Boolean = True
                            If oshape.Type = MsoShapeType.msoTextBox Or oshape.Type = MsoShapeType.msoComment Then
                                ' Hidden comments are shown and selected while they are handled,
                                ' then hidden again below; there is no copy's shape to mirror.
                                If oshape.Type = MsoShapeType.msoComment And Not oshape.Visible = MsoTriState.msoTrue Then
                                    oshape.Visible = True
                                    oshape.Select()
                                    bVisibleOriComment = False
                                End If

                                If Not SkipTBox(oshape, True) Then
                                    oshape.Visible = True
                                    oshape.Select()
                                    OpenTextBoxProcess(current, Total)
                                    If isCancel Then
                                        Return
                                    End If
                                End If
                                If oshape.Type = MsoShapeType.msoComment And Not bVisibleOriComment Then
                                    oshape.Visible = False
                                End If
                            End If
                        Next


                    End If

                    ' Restore scroll row and column if they have been changed by an event
                    oriBook.Windows(1).ScrollRow = iOriSheetRowTop
                    oriBook.Windows(1).ScrollColumn = iOriSheetColTop

                    ' Sheets revealed above are hidden again after the scroll restore.
                    If bSheetWasHidden Then osheet.Visible = XlSheetVisibility.xlSheetHidden

                Next osheet

                ' Translate Chartsheets
                For Each ochartsheet As Microsoft.Office.Interop.Excel.Chart In oriBook.Charts
                    ' As with worksheets, a hidden chart sheet is revealed while skipHidden is off,
                    ' since a hidden sheet cannot be selected.
                    Dim bChartWasHidden As Boolean = False
                    If Not skipHidden And ochartsheet.Visible = XlSheetVisibility.xlSheetHidden Then
                        bChartWasHidden = True
                        ochartsheet.Visible = True
                    End If

                    If ochartsheet.Visible = XlSheetVisibility.xlSheetVisible Then
                        ' The chart sheet is selected and then activated through fusBook, which is
                        ' the same book here; unlike translate, no SkipChart check is made and
                        ' current is not advanced.
                        ochartsheet.Select()
                        fusBook.Charts(ochartsheet.Name).Activate()
                        OpenChartProcess(current, Total)
                        If isCancel Then
                            Exit Sub
                        End If
                    End If
                    If bChartWasHidden Then ochartsheet.Visible = XlSheetVisibility.xlSheetHidden
                Next ochartsheet

                ' The first visible sheet is activated. The reference sheet added above is very
                ' hidden and cannot be.
                ActivateFirstVisibleSheet(oriBook)

                ' Success is reported before the Finally removes the reference sheet, and the
                ' removal still runs afterwards.
                Server.FusionServer.ProcessComplete(AnalyWB, True, 0, "")

            Catch ex As Exception
                ' After the failure report, Return still passes through the Finally, so the
                ' reference sheet is removed and a book opened here is closed.
                Server.FusionServer.ProcessComplete(AnalyWB, False, 123456, ex.Message)
                Return

            Finally

                ' Alerts are off so Excel asks for no confirmation when the sheet is deleted; they
                ' come back on straight after.
                CurApp.DisplayAlerts = False
                oriBook.Sheets(FusionRefSheet).Visible = XlSheetVisibility.xlSheetVisible
                oriBook.Sheets(FusionRefSheet).Delete()
                CurApp.DisplayAlerts = True

                If bNewlyOpened Then
                    ' The book is closed unsaved, so a book opened here gets no change on disk; a
                    ' book that was already open stays open with the reference sheet removed.
                    Book.Close(False)
                End If

                CurApp.ScreenUpdating = True

            End Try

        Finally
            ' Clears the flag and docsSet and calls SetReady on every exit, including the early
            ' returns.
            AnalyseRunning = False
            docsSet = False
            SetReady()
        End Try


    End Sub

    ''' <summary>
    ''' Produces the cleaned copy. The options name the source and the target path, and the pair is
    ''' opened. Every cell, chart, text box and comment goes to the cleanup calls, the reference
    ''' sheets are removed, and the copy is saved under SaveAsFileName.
    ''' </summary>
    Public Sub FusionCleanup()

        Try
            ' Failures up to the pair check return before the outer Try, so the Finally that
            ' resets screen updating and the ready state is not reached from these returns.
            GetCleanUpOptions()
        Catch ex As Exception
            Server.FusionServer.ProcessComplete(CleanWB, False, 132457, "Cannot retrieve Translation Options from Fusion Translate: " & ex.Message)
            Return
        End Try


        Dim bNewlyOpened As Boolean = False
        oriBook = GetWorkbook(oriFileName)
        If oriBook Is Nothing Then
            ' File is not opened, we will have to open it
            Try
                oriBook = CurApp.Workbooks.Open(oriFileName)
            Catch ex As Exception
                Server.FusionServer.ProcessComplete(CleanWB, False, 132458, ex.Message)
                Return
            End Try
            bNewlyOpened = True
        End If

        ' The copy is opened from the original's path, and isSet confirms the pair before anything
        ' is walked.
        OpenBookFusion(oriFileName)
        If Not isSet() Then
            Server.FusionServer.ProcessComplete(CleanWB, False, 123459, "Cannot open the translated copy of " & oriFileName)
            Return
        End If
        DisplayBookPair(False)

        isCancel = False

        Try
            GetSkipHidden()

            Total = CountCells()
            current = 0

            Try

                ' Translate Worksheets
                For Each osheet As Worksheet In oriBook.Worksheets
                    ' The copy's sheet is matched by name; a missing one throws into the Catch
                    ' below, which reports with CleanWB.
                    Dim fsheet As Worksheet = fusBook.Sheets(osheet.Name)

                    Dim iOriSheetRowTop As Integer = oriBook.Windows(1).ScrollRow
                    Dim iOriSheetColTop As Integer = oriBook.Windows(1).ScrollColumn

                    Dim bSheetWasHidden As Boolean = False

                    If Not skipHidden And osheet.Visible = XlSheetVisibility.xlSheetHidden Then
                        bSheetWasHidden = True
                        osheet.Visible = True
                        fsheet.Visible = True
                    End If

                    ' Skipped sheets advance current by their nonblank cells, so progress stays in
                    ' line with Total.
                    If osheet.Visible <> XlSheetVisibility.xlSheetVisible OrElse osheet.ProtectContents Then
                        'Do not check protected and hidden chartsheets
                        current = CInt(current + CurApp.WorksheetFunction.CountA(osheet.Cells))
                    Else

                        ClearCellRefs()

                        ' The original sheet is activated first, then the copy's sheet and its
                        ' first cell, so the copy is active when the walk begins.
                        osheet.Activate()

                        Dim UsedFirstRow As Long
                        Dim UsedLastRow As Long
                        Dim UsedFirstCol As Integer
                        Dim UsedLastCol As Integer

                        FindUsedRange(osheet, UsedFirstRow, UsedLastRow, UsedFirstCol, UsedLastCol)

                        For col As Integer = UsedFirstCol To UsedLastCol
                            Dim r As Long = UsedFirstRow
                            Dim objCurCell As Range
                            Dim iLastColForCheckMerged As Integer
                            Dim lLastRowForCheckMerged As Long

                            ' Cells are taken from the copy's sheet; no matching original cell is
                            ' fetched in this run.
                            objCurCell = fsheet.Cells(r, col)
                            Try
                                fsheet.Activate()
                                objCurCell.Activate()

                                ' Skip hidden merged cells
                                Do While IsCellMerged(objCurCell, lLastRowForCheckMerged, iLastColForCheckMerged)
                                    ' Same merge rule as the other runs: step down while the
                                    ' merge's last column lies left of col, and give up the column
                                    ' once the cell is on the last two used rows.
                                    If iLastColForCheckMerged < col Then
                                        If objCurCell.Row >= (UsedLastRow - 1) Then
                                            Continue For
                                        End If
                                        objCurCell = objCurCell.Offset(1, 0)
                                        objCurCell.Activate()
                                    Else
                                        Exit Do
                                    End If
                                Loop

                                ' openType is switched to the kind of item the following cleanup
                                ' calls deal with: cells here, then chart objects, shapes and
                                ' chart sheets.
                                openType = CellType

                                ' A cell that is not skipped gets the 'on' step without current
                                ' being advanced first; a skipped one stores its address and merge
                                ' state and has its references replaced.
                                If Not SkipCell(objCurCell, True) Then

                                    CleanupNextCell("on", current, Total)
                                    If isCancel Then
                                        Return
                                    End If
                                Else
                                    SaveCellRefs(objCurCell.Address(), objCurCell.MergeCells)
                                    ReplaceRefs()
                                End If

                                ' currentRow, read after each 'down' step, drives the loop as in
                                ' the other runs; a negative value ends the column.
                                Do While r >= 0
                                    current += 1
                                    CleanupNextCell("down", current, Total)
                                    r = currentRow
                                    If isCancel Then
                                        Return
                                    End If
                                Loop

                            Finally
                                ReleaseObject(objCurCell)
                            End Try
                        Next col

                        fusBook.Activate()
                        fsheet.Range("A1").Select()

                        openType = ChartType
                        For Each oChart As ChartObject In osheet.ChartObjects
                            current += 1
                            oriBook.Activate()
                            ' Each chart object counts one step before SkipChart decides. A cancel
                            ' here uses Exit Sub, which skips the save below but still runs the
                            ' outer Finally.
                            If Not SkipChart(oChart.Chart, False) Then
                                oChart.Activate()
                                CleanupChart(current, Total)
                                If isCancel Then
                                    Exit Sub
                                End If
                            End If
                        Next oChart

                        openType = TBoxType
                        For Each oshape As Microsoft.Office.Interop.Excel.Shape In osheet.Shapes
                            current += 1

                            Dim bVisibleOriComment As Boolean = True
                            If oshape.Type = MsoShapeType.msoTextBox Or oshape.Type = MsoShapeType.msoComment Then
                                fusBook.Activate()
                                fusBook.Windows(1).ScrollRow = oshape.TopLeftCell.Row
                                fusBook.Windows(1).ScrollColumn = oshape.TopLeftCell.Column

                                oriBook.Activate()
                                oriBook.Windows(1).ScrollRow = oshape.TopLeftCell.Row
                                oriBook.Windows(1).ScrollColumn = oshape.TopLeftCell.Column

                                If oshape.Type = MsoShapeType.msoComment And Not oshape.Visible = MsoTriState.msoTrue Then
                                    oshape.Visible = True
                                    oshape.Select()
                                    fsheet.Shapes.Item(oshape.Name).Visible = True
                                    fsheet.Shapes.Item(oshape.Name).Select()
                                    bVisibleOriComment = False
                                End If

                                ' SetTBox for a text box or SetComment for a comment runs before
                                ' CleanupTextBox, which is given only the counters.
                                If Not SkipTBox(oshape, True) Then
                                    oshape.Visible = True
                                    oshape.Select()
                                    Select Case oshape.Type
                                        Case MsoShapeType.msoTextBox
                                            SetTBox()
                                        Case MsoShapeType.msoComment
                                            SetComment()
                                        Case Else
                                    End Select
                                    CleanupTextBox(current, Total)
                                    If isCancel Then
                                        Return
                                    End If
                                End If
                                If oshape.Type = MsoShapeType.msoComment And Not bVisibleOriComment Then
                                    oshape.Visible = False
                                    fsheet.Shapes.Item(oshape.Name).Visible = False
                                End If
                            End If
                        Next

                    End If

                    ' Both windows get the original's saved position back.
                    oriBook.Windows(1).ScrollRow = iOriSheetRowTop
                    oriBook.Windows(1).ScrollColumn = iOriSheetColTop

                    fusBook.Windows(1).ScrollRow = iOriSheetRowTop
                    fusBook.Windows(1).ScrollColumn = iOriSheetColTop

                    ' Sheets revealed above are hidden again in both books after the scroll
                    ' restore.
                    If bSheetWasHidden Then
                        osheet.Visible = XlSheetVisibility.xlSheetHidden
                        fsheet.Visible = XlSheetVisibility.xlSheetHidden
                    End If

                Next 'sheets

                ' Translate Chartsheets
                openType = ChartType
                For Each ochartsheet As Microsoft.Office.Interop.Excel.Chart In oriBook.Charts
                    ' As with worksheets, a hidden chart sheet is revealed in both books while
                    ' skipHidden is off, since a hidden sheet cannot be selected.
                    Dim bChartWasHidden As Boolean = False
                    If Not skipHidden And ochartsheet.Visible = XlSheetVisibility.xlSheetHidden Then
                        bChartWasHidden = True
                        ochartsheet.Visible = True
                        fusBook.Charts(ochartsheet.Name).Visible = True
                    End If

                    ' Chart sheets run without a SkipChart check and do not advance current; the
                    ' copy's chart sheet is activated before the original's.
                    If ochartsheet.Visible = XlSheetVisibility.xlSheetVisible Then
                        ochartsheet.Select()
                        fusBook.Charts(ochartsheet.Name).Activate()
                        oriBook.Charts(ochartsheet.Name).Activate()
                        CleanupChart(current, Total)
                        If isCancel Then
                            Exit Sub
                        End If
                    End If
                    If bChartWasHidden Then
                        ochartsheet.Visible = XlSheetVisibility.xlSheetHidden
                        fusBook.Charts(ochartsheet.Name).Visible = XlSheetVisibility.xlSheetHidden
                    End If
                Next ochartsheet


                ' The first visible sheet of each book is activated. The reference sheets are very
                ' hidden and cannot be.
                ActivateFirstVisibleSheet(oriBook)
                ActivateFirstVisibleSheet(fusBook)

                ' Reference sheets are removed here; success is reported once the book is saved
                ' below.
                CleanupManual()

            Catch ex As Exception

                ' A failure in the walk is reported, and the run returns before the books are
                ' closed or saved; the outer Finally still resets the ready state.
                Server.FusionServer.ProcessComplete(CleanWB, False, 123459, ex.Message)
                Return
            End Try
            ' The copy's full path is read before the original is closed, then used to find the
            ' copy again among open workbooks.
            Dim origName As String = fusBook.FullName
            ' The original is closed without saving, whether or not this run opened it.
            oriBook.Close(False)

            Dim fusBookfromOri As Workbook = GetWorkbook(origName)
            Try
                Try
                    ' This saves under SaveAsFileName in the book's current format, with no
                    ' passwords, no read-only prompt and no backup. A failed save is reported and
                    ' the book is left open, so the cleaned book is not lost; the Finally blocks
                    ' still reset the ready state.
                    fusBookfromOri.SaveAs(SaveAsFileName, fusBookfromOri.FileFormat, "", "", False, False, XlSaveAsAccessMode.xlNoChange)
                    Server.FusionServer.ProcessComplete(CleanWB, True, 0, "")
                Catch ex As Exception
                    Server.FusionServer.ProcessComplete(CleanWB, False, 123459, ex.Message)
                    Return
                End Try

                ' A copy is closed only when this run opened the original. It is closed unsaved,
                ' since SaveAs has already written it; otherwise it stays open under its new name.
                If bNewlyOpened Then
                    fusBookfromOri.Close(False)
                End If
            Finally
                ' The copy's reference is released on every path out of the save, including the
                ' failure return.
                If Not fusBookfromOri Is Nothing Then ReleaseObject(fusBookfromOri)
            End Try

        Finally
            CurApp.ScreenUpdating = True
            docsSet = False
            SetReady()
        End Try

    End Sub


    ''' <summary>
    ''' Removes the reference sheets from the copy. When no pair is set it first tries
    ''' SetDocs(False), and it stops quietly if that fails or the document is not ready.
    ''' </summary>
    Public Sub CleanupManual()
        If isSet() = False Then
            If SetDocs(False) = False Then
                Exit Sub
            End If
        End If

        If Not DocumentManagement.IsDocumentReady() Then
            Exit Sub
        End If

        ' SetBusy and SetReady bracket the removal; inside FusionCleanup this pair runs before the
        ' outer Finally calls SetReady again.
        SetBusy()

        ' Alerts are off across ExclusiveAccess and RemoveRefSheets, so Excel raises no prompts
        ' while they run.
        CurApp.DisplayAlerts = False
        ' Errors from ExclusiveAccess are ignored, and normal error handling resumes on the next
        ' line, so RemoveRefSheets runs either way.
        On Error Resume Next
        fusBook.ExclusiveAccess()
        On Error GoTo 0

        RemoveRefSheets()

        CurApp.DisplayAlerts = True

        SetReady()

    End Sub

#End Region

#Region "Counting Cells"
    'Count nonempty cells in spreadsheet
    Public Function CountCells() As Long
        ' The count is the sum, over every worksheet that is not very hidden, of nonblank cells,
        ' chart objects and text boxes, plus one per chart sheet. Example: a book with one sheet
        ' holding 40 filled cells, 2 charts and 3 text boxes, plus one chart sheet, gives 40 + 2 +
        ' 3 + 1 = 46.
        Dim l As Long = 0
        ' The count runs on CurBook as set by GetCurWorkbook, not on oriBook; ReleaseWorkbook in
        ' the Finally runs even when counting throws.
        GetCurWorkbook()
        Try
            For Each osheet As Worksheet In CurBook.Worksheets
                ' Plainly hidden sheets are counted even though the runs skip them when skipHidden
                ' is on; the runs then add their nonblank cells to current instead.
                If osheet.Visible <> XlSheetVisibility.xlSheetVeryHidden Then
                    l += CurApp.WorksheetFunction.CountA(osheet.Cells)
                    l += osheet.ChartObjects.count
                    For Each oShape As Microsoft.Office.Interop.Excel.Shape In osheet.Shapes
                        ' Only text boxes count here; comments and other shapes add nothing.
                        If oShape.Type = MsoShapeType.msoTextBox Then l += 1
                    Next oShape
                End If
            Next osheet

            ' Each chart sheet adds one, hidden or not.
            l += CurBook.Charts.Count

            Return l
        Finally
            ReleaseWorkbook()
        End Try
    End Function

#End Region

    Public Sub GetTranslateOptions()
        ' Each option call stores the server object from GetFusionServerNoCreate in
        ' Server.FusionServer, which the later ProcessComplete calls use, and passes it the module
        ' fields the run then reads.
        Server.FusionServer = Server.GetFusionServerNoCreate()
        Server.FusionServer.GetTranslateOptions(oriFileName, SaveAsFileName, LCID)
    End Sub

    Public Sub GetAnalyseOptions()
        ' Analyse passes the file name and LCID but no save target, as it writes no copy.
        Server.FusionServer = Server.GetFusionServerNoCreate()
        Server.FusionServer.GetAnalyseOptions(oriFileName, LCID)
    End Sub

    Public Sub GetCleanUpOptions()
        ' Cleanup passes the file name and the save target that FusionCleanup uses for SaveAs, but
        ' no LCID.
        Server.FusionServer = Server.GetFusionServerNoCreate()
        Server.FusionServer.GetExcelCleanUpOptions(oriFileName, SaveAsFileName)
    End Sub

    ''' <summary>Activates the book's first visible sheet; hidden sheets cannot be activated.</summary>
    Private Sub ActivateFirstVisibleSheet(ByVal book As Object)
        ' The call is late-bound through Object, so it works for either book field. The scan stops
        ' at the first sheet whose Visible is xlSheetVisible, and the active sheet is left
        ' unchanged when there is none.
        For iSheetNum As Integer = 1 To book.Sheets.Count
            If book.Sheets(iSheetNum).Visible = XlSheetVisibility.xlSheetVisible Then
                book.Sheets(iSheetNum).Activate()
                Exit For
            End If
        Next
    End Sub
End Module
