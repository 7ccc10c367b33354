' Exports a workbook's text to a UTF-16 file, one entry per line. Entries come from cell text,
' from the titles, axes and series of embedded charts and chart sheets, and from text boxes and
' comments. SaveAsText borrows the shared oriBook and restores it at the end. It sets the shared
' sheetName and chartName before each chart read, and GetChartTitle, GetChartAxes and
' GetChartSeries return their results through chartTitle, chartAxes and chartSeries. A workbook
' opened only for the export is closed again without saving. Option Compare Text makes string
' comparisons in this module case-insensitive.
Option Compare Text
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports System.Text
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

Public Module Import


    ''' <summary>
    ''' There is no Catch, so on error both Finally blocks still run and the exception reaches the
    ''' caller; True comes back only when the whole export finished.
    ''' </summary>
    Function SaveAsText(ByVal sourceFileName As String, ByVal targetFileName As String, ByVal skipHidden As Boolean) As Boolean
        Dim sourceRange As Excel.Range, sourceChart As Excel.Chart, openedHere As Boolean = False, column As Integer
        Dim sourceSheet As Excel.Worksheet, sourceChartObject As Excel.ChartObject
        Dim TotalRowStart As Long, TotalRowFinal As Long, TotalColStart As Integer, TotalColFinal As Integer
        Dim checkRange As Excel.Range, i As Integer, j As Integer, current_sheet_name As String = "", success As Boolean = False
        Dim row As Long, startColumn As Integer, finalColumn As Integer, finalRow As Long, str_item As String
        Dim myStreamWriter As StreamWriter, shapeObj As Excel.Shape, localMax As Integer
        Dim startRow As Long, lastColumn As Integer, lastRow As Integer
        ' oriBook is borrowed for the export; the pair's original is put back at the end.
        Dim pairBook As Excel.Workbook = oriBook

        Try
            success = False
            ' An already open workbook is reused; otherwise it is opened here and flagged so
            ' cleanup closes it.
            oriBook = GetWorkbook(sourceFileName)
            If oriBook Is Nothing Then
                oriBook = CurApp.Workbooks.Open(sourceFileName)
                openedHere = True
            End If
            ' False overwrites any existing target file instead of appending.
            myStreamWriter = New System.IO.StreamWriter(targetFileName, False, System.Text.Encoding.Unicode)
            ' Activated first, so the current sheet taken next is the source book's own.
            oriBook.Activate()
            GetCurSheet()
            Try
                ' The active sheet's name is kept so the outer Finally can select it again after
                ' the walk.
                current_sheet_name = CurSheet.Name
                For Each sourceSheet In oriBook.Worksheets
                    ' Very hidden sheets are never exported, and hidden ones only when skipHidden
                    ' is False. Protected sheets are skipped entirely, including their charts and
                    ' shapes.
                    If (sourceSheet.Visible = Excel.XlSheetVisibility.xlSheetVisible Or (sourceSheet.Visible = Excel.XlSheetVisibility.xlSheetHidden And Not skipHidden)) AndAlso Not sourceSheet.ProtectContents Then
                        ' FindUsedRange fills the four bounds by reference; rows and columns
                        ' outside them are never read.
                        FindUsedRange(sourceSheet, TotalRowStart, TotalRowFinal, TotalColStart, TotalColFinal)
                        For row = TotalRowStart To TotalRowFinal
                            For column = TotalColStart To TotalColFinal
                                sourceRange = sourceSheet.Cells(row, column)
                                ' Only the top-left cell of a merged area is exported. For B2:C3,
                                ' cell C2 has MergeArea.Column 2 < 3 and is skipped.
                                If CBool(sourceRange.MergeCells) AndAlso (sourceRange.MergeArea.Row < row Or sourceRange.MergeArea.Column < column) Then
                                    'Test is cell is hidden (this action can take significant time and should be purposeful)
                                ElseIf Not sourceRange.Value() Is Nothing And Not sourceRange.HasFormula And (Not skipHidden Or Not CheckHiddenRange(sourceRange)) Then
                                    ' Text is the cell's displayed, formatted string, not its raw
                                    ' Value.
                                    str_item = sourceRange.Text
                                    ' Line breaks are normalised in two passes: CRLF becomes LF,
                                    ' then every LF becomes CRLF. So "a LF b CRLF c" ends as "a
                                    ' CRLF b CRLF c" without doubling the CR.
                                    str_item = Replace(str_item, vbCrLf, vbLf)
                                    str_item = Replace(str_item, vbLf, vbCrLf)
                                    myStreamWriter.WriteLine(str_item)
                                End If
                                ' Each cell's COM reference is released inside the loop, so
                                ' references don't build up across large ranges.
                                ReleaseObject(sourceRange)
                            Next
                        Next
                        For Each sourceChartObject In sourceSheet.ChartObjects
                            ' The cells under the chart stand in for the chart when testing for
                            ' hidden rows or columns.
                            checkRange = sourceSheet.Range(sourceChartObject.TopLeftCell, sourceChartObject.BottomRightCell)
                            If Not skipHidden Or Not CheckHiddenRange(checkRange) Then
                                sheetName = sourceSheet.Name
                                chartName = sourceChartObject.Name
                                GetChartTitle(oriBook, sheetName, chartName)
                                GetChartAxes(oriBook, sheetName, chartName)
                                GetChartSeries(oriBook, sheetName, chartName)
                                ' Blank or whitespace-only titles, axis labels and series names
                                ' are not written.
                                If AdvanceTrim(chartTitle) <> "" Then
                                    str_item = chartTitle
                                    str_item = Replace(str_item, vbCrLf, vbLf)
                                    str_item = Replace(str_item, vbLf, vbCrLf)
                                    myStreamWriter.WriteLine(str_item)
                                End If
                                ' The loop follows whatever bounds GetChartAxes gave the array.
                                For i = LBound(chartAxes) To UBound(chartAxes)
                                    If AdvanceTrim(chartAxes(i)) <> "" Then
                                        str_item = chartAxes(i)
                                        str_item = Replace(str_item, vbCrLf, vbLf)
                                        str_item = Replace(str_item, vbLf, vbCrLf)
                                        myStreamWriter.WriteLine(str_item)
                                    End If
                                Next
                                For i = LBound(chartSeries) To UBound(chartSeries)
                                    If AdvanceTrim(chartSeries(i)) <> "" Then
                                        str_item = chartSeries(i)
                                        str_item = Replace(str_item, vbCrLf, vbLf)
                                        str_item = Replace(str_item, vbLf, vbCrLf)
                                        myStreamWriter.WriteLine(str_item)
                                    End If
                                Next
                            End If
                        Next
                        For Each shapeObj In sourceSheet.Shapes
                            ' Only text boxes and comments are read; all other shape types are
                            ' ignored.
                            If shapeObj.Type = MsoShapeType.msoTextBox Or shapeObj.Type = MsoShapeType.msoComment Then
                                checkRange = sourceSheet.Range(shapeObj.TopLeftCell, shapeObj.BottomRightCell)
                                If Not skipHidden Or Not CheckHiddenRange(checkRange) Then
                                    str_item = ""
                                    ' The text is read in chunks of 250 characters. For 600
                                    ' characters, the reads start at 1, 251 and 501 and are joined
                                    ' in order.
                                    For row = 1 To shapeObj.TextFrame.Characters().Count Step 250
                                        str_item = str_item + shapeObj.TextFrame.Characters(row, 250).Text
                                    Next
                                    str_item = Replace(str_item, vbCrLf, vbLf)
                                    str_item = Replace(str_item, vbLf, vbCrLf)
                                    myStreamWriter.WriteLine(str_item)
                                End If
                            End If
                        Next
                    End If
                Next
                ' Chart sheets are exported after every worksheet. An empty sheet name is passed
                ' because they sit directly in the workbook.
                For Each sourceChart In oriBook.Charts
                    If sourceChart.Visible = Excel.XlSheetVisibility.xlSheetVisible Or (Not skipHidden And sourceChart.Visible = Excel.XlSheetVisibility.xlSheetHidden) Then
                        chartName = sourceChart.Name
                        GetChartTitle(oriBook, "", chartName)
                        GetChartAxes(oriBook, "", chartName)
                        GetChartSeries(oriBook, "", chartName)
                        If AdvanceTrim(chartTitle) <> "" Then
                            str_item = chartTitle
                            str_item = Replace(str_item, vbCrLf, vbLf)
                            str_item = Replace(str_item, vbLf, vbCrLf)
                            myStreamWriter.WriteLine(str_item)
                        End If
                        For i = LBound(chartAxes) To UBound(chartAxes)
                            If AdvanceTrim(chartAxes(i)) <> "" Then
                                str_item = chartAxes(i)
                                str_item = Replace(str_item, vbCrLf, vbLf)
                                str_item = Replace(str_item, vbLf, vbCrLf)
                                myStreamWriter.WriteLine(str_item)
                            End If
                        Next
                        For j = LBound(chartSeries) To UBound(chartSeries)
                            If AdvanceTrim(chartSeries(j)) <> "" Then
                                str_item = chartSeries(j)
                                str_item = Replace(str_item, vbCrLf, vbLf)
                                str_item = Replace(str_item, vbLf, vbCrLf)
                                myStreamWriter.WriteLine(str_item)
                            End If
                        Next
                    End If
                Next
            Finally
                ' The writer is closed and the current sheet released even when a sheet fails part
                ' way through.
                myStreamWriter.Close()
                ReleaseSheet()
            End Try
            ' This is reached only if the inner block finished without an exception.
            success = True
        Finally
            'pull the original sheet to the front
            If Not isSentenceNothing(current_sheet_name) Then oriBook.Sheets(current_sheet_name).Select()
            'close the book if opened fusion only
            If openedHere Then oriBook.Close(False)
            ' The COM reference to the source book is released before the shared variable gets the
            ' pair's workbook back.
            ReleaseObject(oriBook)
            oriBook = pairBook
        End Try
        ' On success the file holds the text entries in order: each worksheet's cells, then its
        ' charts and shapes, and finally the chart sheets.
        Return success
    End Function

End Module
