' Pairs an original workbook (oriBook) with its translated copy (fusBook) and works on both in
' step. The cleanup routines read the same chart or text box from each book, turn the two texts
' into strings and pass them, with mapping info, to the Fusion server's CleanupCell. The highlight
' routines colour the matching cell, chart or text box in both books with colour index 40. SetDocs
' must find exactly one book or pair before the other routines can use oriBook and fusBook.
' openType is kept in step with cell C2 of the reference sheet, and NotReady marks a cleanup as
' running.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices

Partial Module Main

    ''' <summary>
    ''' SetChart runs first, so openType and C2 both say ChartType before any chart is read. cur and
    ''' tot are passed to CleanupCell unchanged.
    ''' </summary>
    Public Sub CleanupChart(ByVal cur As Long, ByVal tot As Long)
        SetBusy()
        SetChart()
        GetCurSheet()
        Dim curChart As Chart = CurApp.ActiveChart
        Dim enChart As String
        Dim oriText As String
        Try
            sheetName = CurSheet.Name
            'fix title for charts with an embedded code in sheet
            If CurSheet.ChartObjects.count > 0 Then
                chartName = curChart.Parent.name
                color = curChart.Parent.Interior.ColorIndex
                GetChartTitle(oriBook, sheetName, chartName)
                GetChartAxes(oriBook, sheetName, chartName)
                GetChartSeries(oriBook, sheetName, chartName)
            Else
                chartName = curChart.Name
                color = CInt(curChart.ChartArea.Interior.ColorIndex)
                GetChartTitle(oriBook, "", chartName)
                GetChartAxes(oriBook, "", chartName)
                GetChartSeries(oriBook, "", chartName)
            End If
            ' The Get* calls fill the shared chartTitle, chartAxes and chartSeries. The original's
            ' text must be serialized into oriText before the translated chart is read into the
            ' same variables.
            If Not IsChartEmpty(chartTitle, chartAxes, chartSeries) Then
                SaveChartRefs()
                oriText = CStr(ChartToFusion(chartTitle, chartAxes, chartSeries))
                ' The translated book's sheet with the same name is activated and CurSheet is
                ' rebound to it, so the embedded test below is made against the translated sheet.
                fusBook.Sheets(sheetName).Activate()
                CurSheet = CType(CurApp.ActiveSheet, Worksheet)
                If CurSheet.ChartObjects.count > 0 Then
                    GetChartTitle(fusBook, sheetName, chartName)
                    GetChartAxes(fusBook, sheetName, chartName)
                    GetChartSeries(fusBook, sheetName, chartName)
                Else
                    GetChartTitle(fusBook, "", chartName)
                    GetChartAxes(fusBook, "", chartName)
                    GetChartSeries(fusBook, "", chartName)
                End If
                ' Exit Sub still runs the Finally block, so oriBook is reactivated and the busy
                ' flag is cleared even when no server call is made.
                If IsChartEmpty(chartTitle, chartAxes, chartSeries) Then
                    Exit Sub
                End If
                enChart = CStr(ChartToFusion(chartTitle, chartAxes, chartSeries))
                mappingStr = GetMappingInfo()
                FusionServer = GetFusionServerNoCreate()
                FusionServer.CleanupCell(cur, tot, openType, oriText, enChart, mappingStr, canClean, isCancel)
            End If
        Finally
            oriBook.Activate()
            SetReady()
            ReleaseSheet()
            ReleaseObject(curChart)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the text box named by the current selection in the original and the box with the same
    ''' name on the same-named sheet of fusBook. It sends both texts to CleanupCell only when
    ''' neither is empty.
    ''' </summary>
    Public Sub CleanupTextBox(ByVal cur As Long, ByVal tot As Long)
        'fix title for text boxes
        Dim i As Integer
        Dim oriText As String = ""
        Dim enTBox As String = ""
        SetBusy()
        GetCurSheet()
        GetCurSel()
        Try
            Dim curTBox As Excel.TextBox = CType(CurSheet.Shapes.Item(CurSelection.name).DrawingObject, Excel.TextBox)
            Try
                tBoxName = curTBox.Name
                sheetName = CurSheet.Name
                SaveTBoxRefs(tBoxName)
                ' Text is read in chunks of 250 characters. For 600 characters the loop starts at
                ' 1, 251 and 501, and the last chunk holds the remaining 100.
                For i = 1 To curTBox.Characters().Count() Step 250
                    oriText &= curTBox.Characters(i, 250).Text()
                Next
                ' An empty original skips the translated book and the server call entirely. Both
                ' Finally blocks still run.
                If oriText <> "" Then
                    fusBook.Sheets(sheetName).Activate()
                    CurSheet = CType(fusBook.ActiveSheet, Worksheet)
                    ' The translated box is found by the original box's name on the same-named
                    ' sheet. The original box is released once the translated one is found.
                    Dim fusTBox As Excel.TextBox = CType(CurSheet.Shapes.Item(tBoxName).DrawingObject, Excel.TextBox)
                    ' After this swap, the inner Finally releases the translated box instead of
                    ' the original one.
                    ReleaseObject(curTBox)
                    curTBox = fusTBox
                    For i = 1 To curTBox.Characters().Count() Step 250
                        enTBox &= curTBox.Characters(i, 250).Text()
                    Next
                    If enTBox = "" Then Exit Sub
                    mappingStr = GetMappingInfo()
                    FusionServer = GetFusionServerNoCreate()
                    FusionServer.CleanupCell(cur, tot, openType, oriText, enTBox, mappingStr, canClean, isCancel)
                End If
            Finally
                ReleaseObject(curTBox)
            End Try
        Finally
            ReleaseSel()
            ReleaseSheet()
            oriBook.Activate()
            SetReady()
        End Try
    End Sub

    ''' <summary>
    ''' sName must name a sheet in both books. The same address is coloured in each.
    ''' </summary>
    Public Sub HighlightCells(ByVal addr As String, ByVal sName As String)
        oriBook.Sheets(sName).Range(addr).Interior.ColorIndex = 40
        fusBook.Sheets(sName).Range(addr).Interior.ColorIndex = 40
    End Sub

    ''' <summary>
    ''' chartName is the shared value set by the last CleanupChart. The embedded-or-chart-sheet
    ''' choice uses the same ChartObjects test as CleanupChart.
    ''' </summary>
    Public Sub HighlightCharts(ByVal sheetName As String)
        GetCurSheet()
        Try
            If CurSheet.ChartObjects.count > 0 Then
                oriBook.Sheets(sheetName).ChartObjects(chartName).chart.ChartArea.Interior.ColorIndex = 40
                fusBook.Sheets(sheetName).ChartObjects(chartName).chart.ChartArea.Interior.ColorIndex = 40
            Else
                oriBook.Charts(chartName).ChartArea.Interior.ColorIndex = 40
                fusBook.Charts(chartName).ChartArea.Interior.ColorIndex = 40
            End If
        Finally
            ReleaseSheet()
        End Try
    End Sub

    ''' <summary>
    ''' The lookup depends on openType: TBoxType uses DrawingObjects and TCommentType uses Shapes.
    ''' Any other type leaves curTBox as Nothing, and the Sub exits after only the Finally block
    ''' runs.
    ''' </summary>
    Public Sub HighlightTBoxes(ByVal sheetName As String)
        Dim curTBox As Excel.TextBox = Nothing
        oriBook.Sheets(sheetName).Activate()
        GetCurSheet()
        Try
            If openType = TBoxType Then
                curTBox = CType(CurSheet.DrawingObjects(tBoxName), Excel.TextBox)
            ElseIf openType = TCommentType Then
                curTBox = CType(CurSheet.Shapes.Item(tBoxName).DrawingObject, Excel.TextBox)
            End If
            If curTBox Is Nothing Then
                Exit Sub
            End If
            curTBox.Interior.ColorIndex = 40
            ' The same lookup is repeated on the translated book's sheet, so both copies receive
            ' colour 40.
            fusBook.Sheets(sheetName).Activate()
            Util.CurSheet = CType(fusBook.ActiveSheet, Worksheet)
            If openType = TBoxType Then
                curTBox = CType(CurSheet.DrawingObjects(tBoxName), Excel.TextBox)
            ElseIf openType = TCommentType Then
                curTBox = CType(CurSheet.Shapes.Item(tBoxName).DrawingObject, Excel.TextBox)
            End If
            curTBox.Interior.ColorIndex = 40
        Finally
            ReleaseSheet()
        End Try
    End Sub

    ''' <summary>
    ''' NotReady is set by SetBusy and cleared by SetReady. The cleanup routines set it on entry and
    ''' clear it in their Finally blocks.
    ''' </summary>
    Public Function IsBusy() As Boolean
        If NotReady Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub SetBusy()
        NotReady = True
    End Sub

    Public Sub SetReady()
        NotReady = False
    End Sub

    ''' <summary>
    ''' Returns True and sets docsSet only when exactly one candidate is found. Zero or several
    ''' candidates show a message, except for zero in pair mode when silent, and return False.
    ''' </summary>
    Public Function SetDocs(Optional ByVal silent As Boolean = False) As Boolean
        Dim AnalyseBooks As Integer = 0
        Dim AllFiles() As String = Nothing
        Dim ext As String
        Dim hasSheets As Boolean
        'for Analyse Original - for copies three vars are ignored
        If AnalyseRunning Then
            Dim fusSheet As Worksheet
            AnalyseBooks = 0

            For Each FusionBook As Workbook In CurApp.Workbooks
                ext = GetFileExtension(FusionBook.FullName)
                If (StrComp(Right$(FusionBook.FullName, Len(FusionSuffix) + Len(ext)), FusionSuffix & ext, vbTextCompare) <> 0) Then
                    hasSheets = False
                    For Each fusSheet In FusionBook.Worksheets
                        If StrComp(fusSheet.Name, FusionRefSheet) <> 0 Then
                            hasSheets = True
                        End If
                    Next
                    If hasSheets Then
                        AnalyseBooks = AnalyseBooks + 1
                        ' The array grows on each match, and the new name is stored at index count
                        ' minus one.
                        ReDim Preserve AllFiles(AnalyseBooks)
                        AllFiles(AnalyseBooks - 1) = FusionBook.FullName
                    End If
                End If
            Next
            Select Case AnalyseBooks
                Case 0
                    'there was an original doc open, but the user closed it
                    MsgBox("The workbook which was being analysed has been closed." & vbCrLf & _
                    "Please restart the analysis using the Fusion function.")
                    SetDocs = False
                    docsSet = False
                    Exit Function
                Case 1
                    ' In analysis mode both variables point at the same workbook.
                    fusBook = GetWorkbook(AllFiles(0))
                    oriBook = GetWorkbook(AllFiles(0))
                    SetDocs = True
                    docsSet = True
                Case Else
                    'more than one pair open at the same time
                    MsgBox("There appears to be more than one document being analysed at the same time." & vbCrLf & _
                    "Please close all open workbooks and restart the analysis.")
                    SetDocs = False
                    docsSet = False
                    Exit Function
            End Select
        Else
            Dim oriName As String
            Dim ori As Workbook
            'counts only pairs - for Copy Fusion Back
            AnalyseBooks = 0
            For Each FusionBook As Workbook In CurApp.Workbooks
                ext = GetFileExtension(FusionBook.FullName)
                'open workbook should be ... "book_(fusion).xxx"
                If (StrComp(Right$(FusionBook.FullName, Len(FusionSuffix) + Len(ext)), FusionSuffix & ext, vbTextCompare) = 0) Then
                    ' Replace starts at position 1 and changes one occurrence, ignoring case.
                    ' FusionSuffix plus the extension becomes the bare extension, so with suffix S
                    ' a name ending in S.xlsx maps to the same name ending in .xlsx.
                    oriName = Replace(FusionBook.FullName, FusionSuffix & ext, ext, , 1, CompareMethod.Text)
                    ori = GetWorkbook(oriName)
                    'check if the pair workbook is also opened
                    If Not (ori Is Nothing) Then
                        AnalyseBooks = AnalyseBooks + 1
                        ReDim Preserve AllFiles(AnalyseBooks - 1)
                        AllFiles(AnalyseBooks - 1) = FusionBook.FullName
                    End If
                End If
            Next
            Select Case AnalyseBooks
                Case 0
                    'there was an original doc open, but the user closed it
                    If Not (silent) Then
                        MsgBox("The target workbook has been closed." & vbCrLf & _
                        "Please reopen the workbooks using the Fusion function.")
                    End If
                    SetDocs = False
                    docsSet = False
                    Exit Function
                Case 1
                    'there is only one pair opened
                    fusBook = GetWorkbook(AllFiles(0))
                    ext = GetFileExtension(fusBook.FullName)
                    ' The original's name is rebuilt the same way as in the loop, from the single
                    ' stored translated name.
                    oriName = Replace(AllFiles(0), FusionSuffix & ext, ext, , 1, CompareMethod.Text)
                    oriBook = GetWorkbook(oriName)
                    SetDocs = True
                    docsSet = True
                    'define the reference sheet for general and checking
                    openType = CInt(fusBook.Sheets(FusionRefSheet).Range("C2").value)
                Case Else
                    'there are more than one pairs opened
                    MsgBox("There are more than one pair of original/translated documents opened." & vbCrLf & _
                    "Please close the pairs you are not currently working with.")
                    SetDocs = False
                    docsSet = False
                    Exit Function
            End Select
        End If
    End Function


    ''' <summary>
    ''' Each setter writes openType and C2 together, so a later SetDocs reads back the same type.
    ''' </summary>
    Public Sub SetCell()
        openType = CellType
        fusBook.Sheets(FusionRefSheet).Range("C2").value = CellType
    End Sub

    Public Sub SetChart()
        openType = ChartType
        fusBook.Sheets(FusionRefSheet).Range("C2").value = ChartType
    End Sub

    Public Sub SetTBox()
        openType = TBoxType
        fusBook.Sheets(FusionRefSheet).Range("C2").value = TBoxType
    End Sub

End Module
