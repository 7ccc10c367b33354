' Sends one worksheet cell, or the active chart, to the Fusion server for translation, pairing the
' source text from oriBook with the text at the same place in fusBook. DoOpenCell skips formulas
' and segments the server rejects. It then copies the cell and calls ProcessCell during
' pre-translate or analyse runs, or OpenCell otherwise, retrying failed calls. The four
' directional subs close the open cell and open a neighbour. OpenChart serializes title, axes and
' series from both workbooks and passes both strings to DoOpenChart. Module fields such as
' isPTCellEmpty, mappingStr and chartTitle carry results between these calls.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices
Imports FusionExcelAddin.DocumentManagement

Imports FusionExcelAddin.Forms

Partial Public Module Main


    ''' <summary>
    ''' During a pre-translate run, an early exit sets isPTCellEmpty so the caller can tell nothing
    ''' was sent; otherwise the reason is shown in the status bar. cur and tot are only passed on to
    ''' ProcessCell.
    ''' </summary>
    Public Sub DoOpenCell(ByVal addr As String, ByVal cur As Integer, ByVal tot As Integer)

        Dim objRange As Excel.Range = Nothing
        Dim trying As Boolean
        Dim tries As Integer
        Dim openCtl As Integer
        Dim isMerged As Boolean
        Dim row As Integer
        Dim col As Integer
        Dim hidrow As Boolean
        Dim hidcol As Boolean

        ' GetCurSheet sits outside the Try, so if it throws, the Finally and its ReleaseSheet do
        ' not run.
        GetCurSheet()
Try
        sheetName = CurSheet.Name

        objRange = oriBook.Sheets(sheetName).Range(addr)

        FusionServer = GetFusionServerNoCreate()

            If IsFormula(objRange) Then
                If PreTranslateRunning Then
                    isPTCellEmpty = True
                Else
                    ShowInStatusBar(msgCellIsFormula)
                End If
                Exit Sub
            End If
        If Not FusionServer.IsSegmentValid(objRange.Value) Then
            If PreTranslateRunning Then
                    isPTCellEmpty = True
                Else
                    ShowInStatusBar(msgCellNothingToTranslate)
                End If
            Exit Sub
        End If

        isMerged = False
        ' A MergeArea with more than one cell marks a merged cell, and SaveCellRefs receives that
        ' flag.
        If objRange.MergeArea.Cells.Count > 1 Then
            isMerged = True
        End If

        tries = 0

        SaveCellRefs(addr, isMerged)

        cellText = CStr(objRange.Value)

        transText = fusBook.Sheets(sheetName).Range(addr).value

        ' Only manual opening fetches mapping info; batch runs send an empty mapping string.
        If Not PreTranslateRunning And Not AnalyseRunning Then
            mappingStr = GetMappingInfo()
        Else
            mappingStr = ""
        End If

        ' A hidden row or column is unhidden before the copy and hidden again in Finally, also
        ' when the tool call fails.
        If CheckHiddenRange(objRange) Then

            row = objRange.Row
            col = objRange.Column

            ' hidrow and hidcol record which row or column was unhidden, so the Finally re-hides
            ' only those. row and col are the range's first cell.
            If oriBook.Sheets(sheetName).Rows(row).Hidden = True Then
                hidrow = True
                oriBook.Sheets(sheetName).Rows(row).Hidden = False
            End If

            If oriBook.Sheets(sheetName).Columns(col).Hidden = True Then
                hidcol = True
                oriBook.Sheets(sheetName).Columns(col).Hidden = False
            End If
            objRange.Copy()
        Else
            ' For a visible cell, both workbooks' first windows scroll so the cell sits at the
            ' top-left of each.
            objRange.Copy()
            oriBook.Windows(1).ScrollRow = objRange.Row
            oriBook.Windows(1).ScrollColumn = objRange.Column
            fusBook.Windows(1).ScrollRow = objRange.Row
            fusBook.Windows(1).ScrollColumn = objRange.Column
        End If

        trying = True
        tries = 0

        If PreTranslateRunning Then
            openCtl = PreTrWB
            ' Each failed call increments tries and waits 100 ms before retrying. If calls 1 to 3
            ' fail, tries reaches 3. If call 4 also fails, tries becomes 4 and the exception
            ' propagates, so there are at most four calls.
            Do While trying
                Try
                    FusionServer.ProcessCell(cellText, Translation, mappingStr, openType, openCtl, GetActiveWindow(), cur, tot, LCID, isCancel)

                    trying = False
                Catch ex As Exception
                    tries += 1
                    If tries = 4 Then
                        Throw ex
                    End If
                    Sleep(100)
                End Try
            Loop
        ElseIf AnalyseRunning = True Then
            ' Same retry loop as pre-translate, but with the AnalyWB control value.
            openCtl = AnalyWB
            Do While trying
                Try
                    FusionServer.ProcessCell(cellText, Translation, mappingStr, openType, openCtl, GetActiveWindow(), cur, tot, LCID, isCancel)

                    trying = False
                Catch ex As Exception
                    tries += 1
                    If tries = 4 Then
                        Throw ex
                    End If
                    Sleep(100)
                End Try
            Loop
        Else
            openCtl = ManTran
            Do While trying
                Try
                    ' Manual mode sends the existing fusBook text with the source. Cells are
                    ' highlighted only after the call succeeds.
                    FusionServer.OpenCell(cellText, transText, mappingStr, oriBook.Name, openType, openCtl, True, GetActiveWindow())

                    trying = False
                    HighlightCells(addr, sheetName)
                Catch ex As Exception
                    tries += 1
                    If tries = 4 Then
                        Throw ex
                    End If
                    Sleep(100)
                End Try
            Loop
        End If

Finally
        ' Runs even when the fourth failed attempt rethrows, so hidden rows and columns are
        ' restored on error too.
        If hidrow = True Then
            oriBook.Sheets(sheetName).Rows(row).Hidden = True
        End If
        If hidcol = True Then
            oriBook.Sheets(sheetName).Columns(col).Hidden = True
        End If
        ReleaseSheet()
            ReleaseObject(objRange)
        End Try
    End Sub


    ''' <summary>
    ''' ScreenUpdating is turned back on in the Finally even if CloseCell or OpenNextCell throws.
    ''' The other three directional subs follow the same pattern.
    ''' </summary>
    Public Sub OpenLeftCell()

        CurApp.ScreenUpdating = False
        Try
            CloseCell(False)
            OpenNextCell("left", 0, 0)
        Finally
            CurApp.ScreenUpdating = True
        End Try
    End Sub

    Public Sub OpenUpCell()

        CurApp.ScreenUpdating = False
        Try
            CloseCell(False)
            OpenNextCell("up", 0, 0)
        Finally
            CurApp.ScreenUpdating = True
        End Try
    End Sub

    Public Sub OpenRightCell()

        CurApp.ScreenUpdating = False
        Try
            CloseCell(False)
            OpenNextCell("right", 0, 0)
        Finally
            CurApp.ScreenUpdating = True
        End Try
    End Sub

    Public Sub OpenDownCell()

        CurApp.ScreenUpdating = False
        Try
            CloseCell(False)
            OpenNextCell("down", 0, 0)
        Finally
            CurApp.ScreenUpdating = True
        End Try
    End Sub

    ''' <summary>
    ''' isPTCellEmpty is cleared first so a value left from an earlier item cannot suppress the
    ''' close. The chart is closed only if OpenChart found something to send and no analyse run is
    ''' active.
    ''' </summary>
    Public Sub OpenChartProcess(ByVal cur As Integer, ByVal tot As Integer)

        isReady = False
        isPTCellEmpty = False
        OpenChart(cur, tot)
        If Not isPTCellEmpty And Not AnalyseRunning Then
            CloseChartFusion(Translation, mappingStr)
        End If
    End Sub

    Public Sub OpenChart(ByVal cur As Integer, ByVal tot As Integer)

        Dim chartText As String
        Dim transText As String

        ' Both early exits return before SetBusy, so no SetReady is needed on these paths.
        If Not Util.isSet Then
            If Not SetDocs(False) Then
                Exit Sub
            End If
        End If

        If Not DocumentManagement.IsDocumentReady() Then
            Return
        End If

        SetBusy()
        SetChart()

        GetCurSheet()
        GetCurChart()
        GetCurWorkbook()

        Try

            ' If the active workbook is neither oriBook nor fusBook, fusBook is activated.
            If Not (oriBook Is CurBook Or fusBook Is CurBook) Then
                fusBook.Activate()
            End If

            sheetName = CurSheet.Name

            ' Any ChartObjects on the sheet means the chart is treated as embedded: name and
            ' colour come from its Parent, and the sheet name is passed. Otherwise it is handled
            ' as a chart sheet, and an empty sheet name is passed.
            If CurSheet.ChartObjects().count > 0 Then
                chartName = CurChart.Parent.name
                color = CurChart.Parent.Interior.ColorIndex
                GetChartTitle(oriBook, sheetName, chartName)
                GetChartAxes(oriBook, sheetName, chartName)
                GetChartSeries(oriBook, sheetName, chartName)
            Else
                chartName = CurChart.Name
                color = CurChart.ChartArea.Interior.ColorIndex
                GetChartTitle(oriBook, "", chartName)
                GetChartAxes(oriBook, "", chartName)
                GetChartSeries(oriBook, "", chartName)
            End If

            ' Validity is checked only on the chartTitle, chartAxes and chartSeries fields just
            ' filled from oriBook.
            If IsChartValid(chartTitle, chartAxes, chartSeries) Then
                chartText = ChartToFusion(chartTitle, chartAxes, chartSeries)

                ' These calls overwrite the same module fields with fusBook values, so chartText
                ' must be built before this point.
                If CurSheet.ChartObjects().count > 0 Then
                    chartName = CurChart.Parent.name
                    color = CurChart.Parent.Interior.ColorIndex
                    GetChartTitle(fusBook, sheetName, chartName)
                    GetChartAxes(fusBook, sheetName, chartName)
                    GetChartSeries(fusBook, sheetName, chartName)
                Else
                    chartName = CurChart.Name
                    color = CurChart.ChartArea.Interior.ColorIndex
                    GetChartTitle(fusBook, "", chartName)
                    GetChartAxes(fusBook, "", chartName)
                    GetChartSeries(fusBook, "", chartName)
                End If

                transText = ChartToFusion(chartTitle, chartAxes, chartSeries)

                DoOpenChart(chartText, transText, cur, tot)
            Else
                ' An invalid chart sets isPTCellEmpty, which makes OpenChartProcess skip
                ' CloseChartFusion.
                isPTCellEmpty = True
                MsgBox(msgChartNotValid, MsgBoxStyle.Exclamation, titleFusionExclamation)
            End If

        Finally
            ' SetReady pairs with the earlier SetBusy and runs even if reading the chart throws.
            SetReady()
            ReleaseSheet()
            ReleaseChart()
            ReleaseWorkbook()
        End Try

    End Sub

End Module
