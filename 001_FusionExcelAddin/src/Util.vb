' Provides shared helpers for an Excel add-in that works on the workbook pair held in fusBook and
' oriBook. Active Excel objects are taken through Get/Release pairs whose counters let nested
' callers share one COM reference, so every Get needs one matching Release, usually in a Finally
' block. GetChartTitle, GetChartAxes and GetChartSeries fill chartTitle, chartAxes, chartSeries
' and numSeries, which IsChartValid, ChartToFusion and WordCount then read for the same chart.
' WordCount reports word totals by category to FusionServer, and CreateRefSheets writes a
' sheet-to-reference-sheet map into cell B3 of the FusionRefSheet sheet, which the other Ref
' routines parse and edit.
Imports System.Threading
Imports Microsoft.Office.Interop.Excel

Public Module Util

    ''' <summary>
    ''' Labels sent with counts to FusionServer.SetCountWord at the end of WordCount. msgInclHidden
    ''' follows each category total and carries the part of that total that came from hidden sheets.
    ''' </summary>
    Public Const titleWordCount As String = "Word Count"
    Public Const msgCellsWords As String = "Words in cells"
    Public Const msgTBoxesWords As String = "Words in textboxes"
    Public Const msgCommentsWords As String = "Words in comments"
    Public Const msgNamesWords As String = "Words in sheet names"
    Public Const msgChartsWords As String = "Words in charts"
    Public Const msgInclHidden As String = "  incl. from hidden sheets"
    Public Const msgTotalCount As String = "Total Words"

    ''' <summary>
    ''' Colon-separated lists that are split into the public arrays below, pairing entries by index.
    ''' HTMLCodes(i) pairs with HTMLChars(i), so "&amp;lt;" at index 2 matches "&lt;", and the last
    ''' code, "&amp;nbsp;", maps to a plain space. HTMLSizes(i) pairs with FONTSizes(i), so size "4"
    ''' at index 3 matches "12".
    ''' </summary>
    Private Const strHTMLCodes As String = "&quot;:&amp;:&lt;:&gt;:&nbsp;"
    Private Const strHTMLChars As String = """:&:<:>: "
    Private Const strHTMLSizes As String = "1:2:3:4:5:6:7"
    Private Const strFONTSizes As String = "7:9:10:12:16:20:36"
    ''' <summary>
    ''' Replaces each double quote inside a field written by ChartToFusion, so the quotes that wrap
    ''' every field stay the only raw quotes in a line.
    ''' </summary>
    Private Const strQuoteChar As String = "&{FusionQuoteChar};"
    ''' <summary>
    ''' These stay Nothing until setHTMLArrays or setSizeArrays has run.
    ''' </summary>
    Public HTMLCodes() As String
    Public HTMLChars() As String
    Public HTMLSizes() As String
    Public FONTSizes() As String

    Public Sub setHTMLArrays()
        HTMLCodes = Split(strHTMLCodes, ":")
        HTMLChars = Split(strHTMLChars, ":")
    End Sub

    Public Sub setSizeArrays()
        HTMLSizes = Split(strHTMLSizes, ":")
        FONTSizes = Split(strFONTSizes, ":")
    End Sub

    Private Path As String

    ''' <summary>
    ''' The application is read anew from AddinModule.CurrentInstance on each access; nothing is
    ''' cached here.
    ''' </summary>
    Public ReadOnly Property CurApp() As _Application
        Get
            Return AddinModule.CurrentInstance.ExcelApp
        End Get
    End Property
    ''' <summary>
    ''' CurWindow and its counter follow the pattern used below for the sheet, cell, workbook,
    ''' selection and chart. Get stores the active object and raises the counter, and Release lowers
    ''' it, releasing the COM object only when the counter reaches zero. Nested callers therefore
    ''' share one reference, and each Get needs exactly one Release, or the reference is freed too
    ''' early or never.
    ''' </summary>
    Public CurWindow As Window
    Private WindowCtr As Integer = 0
    Public Sub GetCurWindow()
        Try
            ' A failed read is ignored and the field keeps its previous value, which is Nothing
            ' once every holder has released it. The counter is still raised, so the matching
            ' Release stays balanced.
            CurWindow = CurApp.ActiveWindow
        Catch ex As Exception
        End Try
        WindowCtr += 1
    End Sub
    Public Sub ReleaseWindow()
        WindowCtr -= 1
        If WindowCtr = 0 Then
            If Not CurWindow Is Nothing Then
                ' ReleaseObject clears only its own parameter, so the field is cleared here as
                ' well.
                ReleaseObject(CurWindow)
                CurWindow = Nothing
            End If
        End If
    End Sub

    ' A chart sheet is no Worksheet, so the active sheet is held as an Object.
    Public CurSheet As Object
    Private SheetCtr As Integer = 0
    Public Sub GetCurSheet()
        Try
            CurSheet = CurApp.ActiveSheet
        Catch ex As Exception
        End Try
        SheetCtr += 1
    End Sub
    Public Sub ReleaseSheet()
        SheetCtr -= 1
        If SheetCtr = 0 Then
            If Not CurSheet Is Nothing Then
                ReleaseObject(CurSheet)
                CurSheet = Nothing
            End If
        End If
    End Sub

    Public CurCell As Range
    Private CellCtr As Integer = 0
    Public Sub GetCurCell()
        Try
            CurCell = CurApp.ActiveCell
        Catch ex As Exception
        End Try
        CellCtr += 1
    End Sub
    Public Sub ReleaseCell()
        CellCtr -= 1
        If CellCtr = 0 Then
            If Not CurCell Is Nothing Then
                ReleaseObject(CurCell)
                CurCell = Nothing
            End If
        End If
    End Sub

    Public CurBook As Workbook
    Private BookCtr As Integer = 0
    Public Sub GetCurWorkbook()
        Try
            CurBook = CurApp.ActiveWorkbook
        Catch ex As Exception
        End Try
        BookCtr += 1
    End Sub
    Public Sub ReleaseWorkbook()
        BookCtr -= 1
        If BookCtr = 0 Then
            If Not CurBook Is Nothing Then
                ReleaseObject(CurBook)
                CurBook = Nothing
            End If
        End If
    End Sub

    Public CurSelection As Object
    Private SelCtr As Integer = 0
    Public Sub GetCurSel()
        Try
            ' Selection can be a Range, a shape or a chart element, so it is held as an Object and
            ' callers branch on TypeName.
            CurSelection = CurApp.Selection
        Catch ex As Exception
        End Try
        SelCtr += 1
    End Sub
    Public Sub ReleaseSel()
        SelCtr -= 1
        If SelCtr = 0 Then
            If Not CurSelection Is Nothing Then
                ReleaseObject(CurSelection)
                CurSelection = Nothing
            End If
        End If
    End Sub

    Public CurChart As Chart
    Private ChartCtr As Integer = 0
    Public Sub GetCurChart()
        Try
            ' ActiveChart is Nothing when no chart is active; CheckHiddenSelection tests for that
            ' before using it.
            CurChart = CurApp.ActiveChart
        Catch ex As Exception
        End Try
        ChartCtr += 1
    End Sub
    Public Sub ReleaseChart()
        ChartCtr -= 1
        If ChartCtr = 0 Then
            If Not CurChart Is Nothing Then
                ReleaseObject(CurChart)
                CurChart = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only objects the runtime reports as COM wrappers are passed to Marshal.ReleaseComObject,
    ''' which lowers the wrapper's reference count. Because aObj is ByVal, setting it to Nothing
    ''' does not clear the caller's variable.
    ''' </summary>
    Public Sub ReleaseObject(ByVal aObj As Object)
        If Not aObj Is Nothing Then
            If System.Runtime.InteropServices.Marshal.IsComObject(aObj) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(aObj)
            aObj = Nothing
        End If
    End Sub

    Public Function HandleError(Optional ByVal aTitle As String = "Fusion") As Boolean
        ' Reads the VB Err object, so this reports an error left pending by an On Error handler,
        ' as in GetSkipHidden. The result is True when an error was pending, and Err.Number is
        ' reset so the same error is not reported twice.
        HandleError = (Err.Number <> 0)
        If aTitle = "" Then
            aTitle = "Fusion"
        End If
        If Err.Number <> 0 Then
            Select Case Err.Number
                ' Error 429 is the standard VB error for an ActiveX component that cannot be
                ' created, shown here as an instruction to start the server.
                Case 429
                    MsgBox("Fusion Translate not runnning!" & vbCrLf & vbCrLf & _
                    "To launch Fusion Translate, click on the Activate button in the toolbar or " & _
                    vbCrLf & "select Activate from the Fusion menu under Translate.", vbInformation)
                Case Else
                    ' Every other error shows its description under the given title, or under
                    ' "Fusion" when the title was omitted or empty.
                    MsgBox(Err.Description & vbCrLf & vbCrLf & "Please contact Fusion Support for more information.", _
                           vbCritical, aTitle)
            End Select
            Err.Number = 0
        End If
    End Function

    Public Sub ShowInStatusBar(ByVal msg As String)
        ' No status text is shown while either AnalyseRunning or PreTranslateRunning is set.
        If (AnalyseRunning Or PreTranslateRunning) Then
            Exit Sub
        End If

        ' The status bar holds one line, so each CRLF becomes " -- ". For example, "Saved" CRLF
        ' "Done" shows as "Saved -- Done".
        CurApp.StatusBar = Replace(msg, vbCrLf, " -- ", , , vbTextCompare)

        ' Each call starts its own timer, and its Tick after 5000 ms runs ClearStatusBar.
        Dim timer As New System.Windows.Forms.Timer
        timer.Interval = 5000
        AddHandler timer.Tick, AddressOf ClearStatusBar
        timer.Start()
    End Sub

    Public Sub ClearStatusBar(ByVal sender As Object, ByVal e As EventArgs)
        ' The timer that fired is stopped so it clears the bar only once. Assigning False to
        ' StatusBar hands the bar back to Excel's own text.
        DirectCast(sender, System.Windows.Forms.Timer).Stop()
        CurApp.StatusBar = False
    End Sub


    Public Function GetWorkbook(ByVal aFileName As String) As Workbook
        Dim i As Integer
        GetWorkbook = Nothing

        ' Workbooks is 1-based. Names are compared case-insensitively on FullName, a workbook
        ' whose properties throw is skipped, and Nothing is returned when none matches.
        For i = 1 To CurApp.Workbooks.Count
            Try
                If StrComp(CurApp.Workbooks(i).FullName, aFileName, vbTextCompare) = 0 Then
                    GetWorkbook = CurApp.Workbooks(i)
                    Exit For
                End If
            Catch

            End Try
        Next i
    End Function

    ''' <summary>
    ''' The ByRef outputs get the top-left cell of the merge area, which for an unmerged cell is the
    ''' cell itself. Example: C5 inside merged B4:D6 gives True, row 4 and column 2.
    ''' </summary>
    Public Function IsCellMerged(ByVal cell As Range, ByRef cellRow As Long, ByRef cellCol As Integer) As Boolean
        IsCellMerged = cell.MergeCells
        cellRow = cell.MergeArea.Row
        cellCol = cell.MergeArea.Column
    End Function

    ''' <summary>
    ''' Series names are checked first, then the title, and the axis titles only when the title is
    ''' empty; the first non-empty string returns False. Both arrays must be allocated, as
    ''' GetChartAxes and GetChartSeries leave them, since LBound and UBound are taken on each.
    ''' </summary>
    Public Function IsChartEmpty(ByVal strTitle As String, ByVal strAxes() As String, ByVal strSeries() As String) As Boolean
        Dim j As Integer
        IsChartEmpty = True
        For j = LBound(strSeries) To UBound(strSeries)
            If strSeries(j) <> "" Then
                IsChartEmpty = False
                Exit Function
            End If
        Next j

        If strTitle <> "" Then
            IsChartEmpty = False
        Else
            For j = LBound(strAxes) To UBound(strAxes)
                If strAxes(j) <> "" Then
                    IsChartEmpty = False
                    Exit Function
                End If
            Next j
        End If
    End Function

    ''' <summary>
    ''' Uses the same scan order as IsChartEmpty, but each string is judged by
    ''' FusionServer.IsSegmentValid and the first accepted one returns True. A chart with no
    ''' accepted title, axis title or series name returns False.
    ''' </summary>
    Public Function IsChartValid(ByVal strTitle As String, ByVal strAxes() As String, ByVal strSeries() As String) As Boolean
        Dim j As Integer
        IsChartValid = False
        For j = LBound(strSeries) To UBound(strSeries)
            If FusionServer.IsSegmentValid(strSeries(j)) Then
                IsChartValid = True
                Exit Function
            End If
        Next j

        If FusionServer.IsSegmentValid(strTitle) Then
            IsChartValid = True
            Exit Function
        Else
            For j = LBound(strAxes) To UBound(strAxes)
                If FusionServer.IsSegmentValid(strAxes(j)) Then
                    IsChartValid = True
                    Exit Function
                End If
            Next j
        End If
        Exit Function
    End Function

    Public Sub GetChartTitle(ByVal wBook As Workbook, ByVal sName As String, ByVal cName As String)
        Dim ch As Chart
        chartTitle = ""
        ' A non-empty sName means an embedded chart, found by name in that sheet's ChartObjects;
        ' an empty one means a chart sheet named cName.
        If sName <> "" Then
            ch = wBook.Sheets(sName).ChartObjects(cName).chart
        Else
            ch = wBook.Charts(cName)
        End If

        ' Errors from the lookup above reach the caller; later errors are ignored. chartTitle is
        ' assigned only when the chart has a title, and stays "" otherwise.
        On Error Resume Next
        If ch.HasTitle Then
            chartTitle = ch.ChartTitle.Text
        End If
        ReleaseObject(ch)
    End Sub

    Public Sub GetChartAxes(ByVal wBook As Workbook, ByVal sName As String, ByVal cName As String)
        Dim ch As Chart
        chartAxes = Nothing
        ' Six slots, 0 to 5: primary category, primary value, series axis, secondary category,
        ' secondary value, and secondary series axis. WordCount loops 0 To 5 over them.
        ReDim chartAxes(5)
        If sName <> "" Then
            ch = wBook.Sheets(sName).ChartObjects(cName).chart
        Else
            ch = wBook.Charts(cName)
        End If
        ' Each axis is read in its own Try, because Axes throws when the chart lacks that axis
        ' group or the axis has no title. A failed read stores "" in that slot.
        With ch
            Try
                chartAxes(0) = .Axes(Microsoft.Office.Interop.Excel.XlAxisType.xlCategory, _
                                     Microsoft.Office.Interop.Excel.XlAxisGroup.xlPrimary).AxisTitle.Text
            Catch
                chartAxes(0) = ""
            End Try
            Try
                chartAxes(1) = .Axes(Microsoft.Office.Interop.Excel.XlAxisType.xlValue, _
                                     Microsoft.Office.Interop.Excel.XlAxisGroup.xlPrimary).AxisTitle.Text
            Catch
                chartAxes(1) = ""
            End Try
            ' Slot 2 is read only for the chart types listed here and is "" for all others. The
            ' same list guards slot 5 below, so the two lists must match for the slots to agree.
            If .ChartType = XlChartType.xl3DArea Or _
                .ChartType = XlChartType.xl3DAreaStacked Or _
                .ChartType = XlChartType.xl3DAreaStacked100 Or _
                .ChartType = XlChartType.xl3DBarClustered Or _
                .ChartType = XlChartType.xl3DBarStacked Or _
                .ChartType = XlChartType.xl3DBarStacked100 Or _
                .ChartType = XlChartType.xl3DColumn Or _
                .ChartType = XlChartType.xl3DColumnClustered Or _
                .ChartType = XlChartType.xl3DColumnStacked Or _
                .ChartType = XlChartType.xl3DColumnStacked100 Or _
                .ChartType = XlChartType.xl3DLine Or _
                .ChartType = XlChartType.xl3DPie Or _
                .ChartType = XlChartType.xl3DPieExploded Then
                Try
                    chartAxes(2) = .Axes(Microsoft.Office.Interop.Excel.XlAxisType.xlSeriesAxis, _
                                         Microsoft.Office.Interop.Excel.XlAxisGroup.xlPrimary).AxisTitle.Text
                Catch
                    chartAxes(2) = ""
                End Try
            Else
                chartAxes(2) = ""
            End If
            Try
                chartAxes(3) = .Axes(Microsoft.Office.Interop.Excel.XlAxisType.xlCategory, _
                                     Microsoft.Office.Interop.Excel.XlAxisGroup.xlSecondary).AxisTitle.Text
            Catch
                chartAxes(3) = ""
            End Try
            Try
                chartAxes(4) = .Axes(Microsoft.Office.Interop.Excel.XlAxisType.xlValue, _
                                     Microsoft.Office.Interop.Excel.XlAxisGroup.xlSecondary).AxisTitle.Text
            Catch
                chartAxes(4) = ""
            End Try
            If .ChartType = XlChartType.xl3DArea Or _
                .ChartType = XlChartType.xl3DAreaStacked Or _
                .ChartType = XlChartType.xl3DAreaStacked100 Or _
                .ChartType = XlChartType.xl3DBarClustered Or _
                .ChartType = XlChartType.xl3DBarStacked Or _
                .ChartType = XlChartType.xl3DBarStacked100 Or _
                .ChartType = XlChartType.xl3DColumn Or _
                .ChartType = XlChartType.xl3DColumnClustered Or _
                .ChartType = XlChartType.xl3DColumnStacked Or _
                .ChartType = XlChartType.xl3DColumnStacked100 Or _
                .ChartType = XlChartType.xl3DLine Or _
                .ChartType = XlChartType.xl3DPie Or _
                .ChartType = XlChartType.xl3DPieExploded Then
                Try
                    chartAxes(5) = .Axes(Microsoft.Office.Interop.Excel.XlAxisType.xlSeriesAxis, _
                                         Microsoft.Office.Interop.Excel.XlAxisGroup.xlSecondary).AxisTitle.Text
                Catch
                    chartAxes(5) = ""
                End Try
            Else
                chartAxes(5) = ""
            End If
        End With
        ReleaseObject(ch)
    End Sub

    Public Sub GetChartSeries(ByVal wBook As Workbook, ByVal sName As String, ByVal cName As String)
        Dim j As Integer
        chartSeries = Nothing
        Dim ch As Chart
        If sName <> "" Then
            ch = wBook.Sheets(sName).ChartObjects(cName).chart
        Else
            ch = wBook.Charts(cName)
        End If
        ' From here on errors are ignored, so a series whose name cannot be read leaves its slot
        ' at the array default while the other series are still read.
        On Error Resume Next
        With ch
            numSeries = .SeriesCollection.count
            ' A chart with no series still gets a one-slot array holding "", so the LBound and
            ' UBound loops in IsChartValid, IsChartEmpty and ChartToFusion still work. numSeries
            ' stays 0, so the WordCount loops over series run no times. With three series the
            ' array runs 0 To 2 and numSeries is 3.
            If numSeries <> 0 Then
                ReDim chartSeries(numSeries - 1)
                For j = 0 To (numSeries - 1)
                    chartSeries(j) = .SeriesCollection(j + 1).name
                Next j
            Else
                ReDim chartSeries(0)
                chartSeries(0) = ""
            End If
        End With
        ReleaseObject(ch)
    End Sub

    ''' <summary>
    ''' Emits one line per item, each wrapped in double quotes and ended by a line feed, in the
    ''' order title, axis titles, series names. Example: the title Sales "Q1", six empty axis slots
    ''' and one series North give the quoted title with both inner quotes replaced by strQuoteChar,
    ''' then six lines holding only two quotes, then "North", eight lines in all.
    ''' </summary>
    Public Function ChartToFusion(ByVal strTitle As String, ByVal strAxes() As String, ByVal strSeries() As String)
        Dim j As Integer
        ChartToFusion = Convert.ToChar(34) & Replace(strTitle, Convert.ToChar(34), strQuoteChar) & Convert.ToChar(34) & vbLf
        For j = LBound(strAxes) To UBound(strAxes)
            ChartToFusion = ChartToFusion & Convert.ToChar(34) & Replace(strAxes(j), Convert.ToChar(34), strQuoteChar) & Convert.ToChar(34) & vbLf
        Next j
        For j = LBound(strSeries) To UBound(strSeries)
            ChartToFusion = ChartToFusion & Convert.ToChar(34) & Replace(strSeries(j), Convert.ToChar(34), strQuoteChar) & Convert.ToChar(34) & vbLf
        Next j
    End Function

    Public Sub ClearCellRefs()
        ' Clears A1 to F1 of the sheet named FusionRefSheet in fusBook, one cell at a time. That
        ' sheet must exist in fusBook.
        fusBook.Sheets(FusionRefSheet).Range("A1").ClearContents()
        fusBook.Sheets(FusionRefSheet).Range("B1").ClearContents()
        fusBook.Sheets(FusionRefSheet).Range("C1").ClearContents()
        fusBook.Sheets(FusionRefSheet).Range("D1").ClearContents()
        fusBook.Sheets(FusionRefSheet).Range("E1").ClearContents()
        fusBook.Sheets(FusionRefSheet).Range("F1").ClearContents()
    End Sub

    Public Function GetFileName(ByVal fileName As String) As String
        Dim strt As Integer
        Dim slashPos As Integer
        strt = 1
        slashPos = 1
        ' Each pass moves strt past the backslash just found, so the loop ends with strt one
        ' position past the last backslash. Example: in C:\Dir\Book.xls the backslashes sit at 3
        ' and 7, strt ends at 8, and the last 8 characters, Book.xls, are returned.
        While slashPos > 0
            strt = slashPos + 1
            slashPos = InStr(strt, fileName, "\")
        End While
        GetFileName = Right(fileName, Len(fileName) - strt + 1)
    End Function


    Public Function GetFolderName(ByVal fileName As String) As String
        Dim strt As Integer
        Dim slashPos As Integer
        strt = 1
        slashPos = 1
        ' Uses the same scan as GetFileName. Left keeps everything through the last backslash, so
        ' C:\Dir\Book.xls gives C:\Dir\ with its trailing backslash.
        While slashPos > 0
            strt = slashPos + 1
            slashPos = InStr(strt, fileName, "\")
        End While
        GetFolderName = Left(fileName, strt - 1)
    End Function

    Public Function IsFileFusion(ByVal fileName As String) As Boolean
        Dim fExt As String
        Dim strFus As String
        fExt = GetFileExtension(fileName)
        ' The extension keeps its dot, so the test is whether the file name ends,
        ' case-insensitively, with FusionSuffix followed by that extension, as in Book, then
        ' FusionSuffix, then .xls.
        strFus = Right(GetFileName(fileName), Len(FusionSuffix) + Len(fExt))

        IsFileFusion = False
        If StrComp(strFus, FusionSuffix & fExt, vbTextCompare) = 0 Then
            IsFileFusion = True
        End If
    End Function
    Public Function IsFormula(ByVal cell As Range) As Boolean
        ' Volatile matters only when this runs inside a worksheet formula, which is then
        ' recalculated on every calculation.
        CurApp.Volatile()
        IsFormula = cell.HasFormula
    End Function
    Public Function HexToDec(ByVal strHex As String) As Integer
        Dim i As Integer
        Dim strDigit As String
        Dim intDec As Integer
        intDec = 0
        ' Digits are read from the right, so i is the power of 16 for the current digit. Example:
        ' "1F" gives 15 × 1 + 1 × 16 = 31. A character outside 0-9 and A-F adds nothing but still
        ' takes a position. The sum must fit an Integer, which allows values up to "7FFF" = 32767.
        For i = 0 To Len(strHex) - 1
            strDigit = Mid(strHex, Len(strHex) - i, 1)
            Select Case strDigit
                Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9"
                    intDec = intDec + CInt(strDigit) * 16 ^ i
                Case "A", "a"
                    intDec = intDec + 10 * 16 ^ i
                Case "B", "b"
                    intDec = intDec + 11 * 16 ^ i
                Case "C", "c"
                    intDec = intDec + 12 * 16 ^ i
                Case "D", "d"
                    intDec = intDec + 13 * 16 ^ i
                Case "E", "e"
                    intDec = intDec + 14 * 16 ^ i
                Case "F", "f"
                    intDec = intDec + 15 * 16 ^ i
            End Select
        Next i
        HexToDec = intDec
    End Function

    Public Function SkipCell(ByVal aCell As Range, Optional ByVal checkEmpty As Boolean = True) As Boolean
        ' The checks run in order and the first match returns True: an empty value when checkEmpty
        ' is set, a formula, a value FusionServer.IsSegmentValid rejects, and then, when
        ' skipHidden is set, a cell whose row or column is hidden. Any error while checking also
        ' skips the cell by way of L0.
        SkipCell = False
        On Error GoTo L0
        If checkEmpty And (aCell.Value Is Nothing) Then
            SkipCell = True
            Exit Function
        End If
        If aCell.HasFormula Then
            SkipCell = True
            Exit Function
        ElseIf Not FusionServer.IsSegmentValid(aCell.Value) Then
            SkipCell = True
            Exit Function
        ElseIf skipHidden And CheckHiddenRange(aCell) Then
            SkipCell = True
            Exit Function
        End If
        On Error GoTo 0
        Exit Function
L0:
        On Error GoTo 0
        SkipCell = True
    End Function

    Public Function SkipChart(ByVal fChart As Chart, ByVal isSheet As Boolean) As Boolean
        ' The active sheet is needed to name the embedded chart's sheet and to build its cell
        ' range. Finally releases it on every path, including the early exits.
        GetCurSheet()
        Try
            SkipChart = False
            ' A chart sheet is looked up by its own name with an empty sheet name, and an embedded
            ' chart by the name of its parent ChartObject on the active sheet. chartName,
            ' sheetName and the chart fields filled next from oriBook stay set for the caller.
            If isSheet Then
                chartName = fChart.Name
                sheetName = ""
            Else
                chartName = fChart.Parent.name
                sheetName = CurSheet.Name
            End If

            GetChartTitle(oriBook, sheetName, chartName)
            GetChartAxes(oriBook, sheetName, chartName)
            GetChartSeries(oriBook, sheetName, chartName)
            If Not IsChartValid(chartTitle, chartAxes, chartSeries) Then
                SkipChart = True
                Exit Function
            End If

            ' An embedded chart is also skipped when skipHidden is set and the cells under it,
            ' from its top-left to its bottom-right cell, lie in fully hidden columns or rows.
            If Not isSheet Then
                Dim cRange As Range
                cRange = CurSheet.Range(fChart.Parent.TopLeftCell, fChart.Parent.BottomRightCell)
                If skipHidden And CheckHiddenRange(cRange) Then
                    SkipChart = True
                    Exit Function
                End If
            End If
        Finally
            ReleaseSheet()
        End Try
    End Function

    Public Function SkipTBox(ByVal aSh As Shape, Optional ByVal checkEmpty As Boolean = True) As Boolean
        Dim textStr As String = ""
        Dim TBox As TextBox
        Dim rng As Range
        Dim j As Integer
        SkipTBox = False
        TBox = aSh.DrawingObject
        ' An empty text box is skipped only when checkEmpty is set.
        If checkEmpty And TBox.Characters.Count = 0 Then
            SkipTBox = True
        Else
            ' Text is gathered in 250-character pieces, so a 600-character box is read from
            ' positions 1, 251 and 501.
            For j = 1 To TBox.Characters.Count Step 250
                textStr = textStr & TBox.Characters(j, 250).Text
            Next j

            If Not FusionServer.IsSegmentValid(textStr) Then
                SkipTBox = True
            Else
                ' The hidden test needs the active sheet to build the range under the box. Finally
                ' releases it even on the early Exit Function.
                GetCurSheet()
                Try
                    rng = CurSheet.Range(TBox.TopLeftCell, TBox.BottomRightCell)

                    If skipHidden And CheckHiddenRange(rng) Then
                        SkipTBox = True
                        Exit Function
                    End If
                Finally
                    ReleaseSheet()
                End Try
            End If
        End If
    End Function

    Public Sub GetSkipHidden()
        ' skipHidden is passed to FusionServer.isExcelSkipHidden and is then read by SkipCell,
        ' SkipChart, SkipTBox and WordCount's callers. Any failure is shown through HandleError.
        On Error GoTo Failed
        FusionServer = GetFusionServerNoCreate()
        FusionServer.isExcelSkipHidden(skipHidden)
        Exit Sub
Failed:
        HandleError()
    End Sub

    Public Function CheckHiddenSelection() As Boolean
        Dim cRange As Range
        CheckHiddenSelection = False
        GetCurSheet()
        GetCurChart()
        GetCurSel()
        Try
            ' The TypeName of the active sheet picks the test, and a chart sheet or worksheet that
            ' is hidden or very hidden counts as hidden. On a visible worksheet, an active
            ' embedded chart is judged by the cells under it. Otherwise a Range selection is
            ' judged directly, and a selected text box by the cells under its first shape. Any
            ' other sheet or selection type gives False.
            Select Case TypeName(CurSheet)
                Case "Chart"
                    If CType(CurSheet, Chart).Visible = XlSheetVisibility.xlSheetHidden Or _
                        CType(CurSheet, Chart).Visible = XlSheetVisibility.xlSheetVeryHidden Then
                        CheckHiddenSelection = True
                    End If
                Case "Worksheet"
                    If CType(CurSheet, Worksheet).Visible = XlSheetVisibility.xlSheetHidden Or _
                            CType(CurSheet, Worksheet).Visible = XlSheetVisibility.xlSheetVeryHidden Then
                        CheckHiddenSelection = True
                    ElseIf Not CurChart Is Nothing Then
                        cRange = CurSheet.Range(CurChart.Parent.TopLeftCell, CurChart.Parent.BottomRightCell)
                        CheckHiddenSelection = CheckHiddenRange(cRange)
                    Else
                        Select Case TypeName(CurSelection)
                            Case "Range"
                                CheckHiddenSelection = CheckHiddenRange(CType(CurSelection, Range))
                            Case "TextBox"
                                cRange = CurSheet.Range(CurSelection.ShapeRange(1).DrawingObject.TopLeftCell, _
                                                        CurSelection.ShapeRange(1).DrawingObject.BottomRightCell)
                                CheckHiddenSelection = CheckHiddenRange(cRange)
                            Case Else
                                CheckHiddenSelection = False
                        End Select
                    End If
                Case Else
                    CheckHiddenSelection = False
            End Select

        Finally
            ' The releases run in the reverse order of the Gets above.
            ReleaseSel()
            ReleaseChart()
            ReleaseSheet()
        End Try
    End Function
    Public Function CheckHiddenRange(ByVal aRange As Range) As Boolean
        ' Returns True when every column of the range is hidden, or else when every row is hidden.
        ' Example: for B2:C3 with only column B hidden the result is False, and with rows 2 and 3
        ' hidden it is True.
        CheckHiddenRange = False
        Dim i As Integer
        Dim cHid As Boolean
        cHid = True
        ' The scan stops at the first visible column, so the row scan runs only when some column
        ' is visible.
        For i = 1 To aRange.Columns.Count
            If aRange.Columns(i).Hidden = False Then
                cHid = False
                Exit For
            End If
        Next i

        If Not cHid Then
            Dim rHid As Boolean
            rHid = True
            For i = 1 To aRange.Rows.Count
                If aRange.Rows(i).Hidden = False Then
                    rHid = False
                    Exit For
                End If
            Next i
            If rHid Then
                CheckHiddenRange = True
            End If
        Else
            CheckHiddenRange = True
        End If
    End Function

    ''' <summary>
    ''' All four outputs start at 1. The top-left cell of UsedRange gives the first row and column,
    ''' and the sheet's last cell gives the last ones. Example: data in C4:F10 gives rows 4 to 10
    ''' and columns 3 to 6. Any output not yet assigned when a read in the Try fails stays at 1.
    ''' </summary>
    Public Sub FindUsedRange(ByVal targetSheet As Worksheet, ByRef FirstRow As Long, ByRef LastRow As Long, ByRef FirstColumn As Integer, ByRef LastColumn As Integer)
        Dim rCells As Range
        Dim rRange As Range


        FirstRow = 1
        LastRow = 1
        FirstColumn = 1
        LastColumn = 1
        rCells = targetSheet.UsedRange
        rRange = rCells.SpecialCells(XlCellType.xlCellTypeLastCell)
        Try
            FirstColumn = rCells.Column
            LastColumn = rRange.Column
            FirstRow = rCells.Row
            LastRow = rRange.Row
        Catch ex As Exception
        Finally
            ReleaseObject(rRange)
            ReleaseObject(rCells)
        End Try
    End Sub
    ''' <summary>
    ''' Removes plain spaces and Chr(160), the non-breaking space, everywhere in the string and not
    ''' only at its ends, so "A B" becomes "AB".
    ''' </summary>
    Public Function StripAllSpaces(ByVal aValue As String) As String
        Dim result As String
        result = Replace(aValue, " ", "", , , vbTextCompare)
        result = Replace(result, Chr(160), "", , , vbTextCompare)
        StripAllSpaces = result
    End Function
    Public Function StripSpaceReturns(ByVal aValue As String) As String
        Dim result As String
        result = aValue
        ' Replace makes one pass, so a run of spaces before a line feed needs more than one.
        ' Example: "a", two spaces and a line feed become "a", one space and a line feed, and the
        ' next pass gives "a" and a line feed. The loop ends when neither a space nor Chr(160)
        ' comes before any line feed.
        While InStr(1, result, " " & vbLf, vbTextCompare) <> 0 Or InStr(1, result, Chr(160) & vbLf, vbTextCompare) <> 0
            result = Replace(result, " " & vbLf, vbLf, , , vbTextCompare)
            result = Replace(result, Chr(160) & vbLf, vbLf, , , vbTextCompare)
        End While
        StripSpaceReturns = result
    End Function
    Public Sub StripSpaceReturnsFromCell(ByVal aCell As Range)
        ' Does the same cleanup as StripSpaceReturns, but through Excel's own Find and Replace on
        ' the cell, and it also handles tabs. Each loop repeats while Find still matches, because
        ' one Replace removes only one character before each line feed. The passes run for spaces,
        ' then Chr(160), then tabs.
        Dim sr As String = "" & Convert.ToChar(32) & vbLf
        Dim sr2 As String = "" & Convert.ToChar(160) & vbLf
        Dim sr3 As String = "" & Convert.ToChar(9) & vbLf
        Dim newVal As String = vbLf
        While Not aCell.Find(sr) Is Nothing
            aCell.Replace(sr, newVal, XlLookAt.xlPart, XlSearchOrder.xlByRows, False, , False, False)
        End While
        While Not aCell.Find(sr2) Is Nothing
            aCell.Replace(sr2, newVal, XlLookAt.xlPart, XlSearchOrder.xlByRows, False, , False, False)
        End While
        While Not aCell.Find(sr3) Is Nothing
            aCell.Replace(sr3, newVal, XlLookAt.xlPart, XlSearchOrder.xlByRows, False, , False, False)
        End While
    End Sub

    Public Sub DisplayBookPair(ByVal stopScreenUpdating As Boolean)
        Dim userWantsFusBook As Boolean
        ' isDisplayBookPair caches the layout choice: 0 means not yet asked, 1 shows both books
        ' side by side, and 2 shows fusBook maximized. FusionServer.GetExcelDisplayOptions is
        ' asked only while the value is 0.
        If Not SetDocs(False) Then Exit Sub
        If isDisplayBookPair = 0 Then
            FusionServer = GetFusionServerNoCreate()
            FusionServer.GetExcelDisplayOptions(userWantsFusBook)
            If userWantsFusBook Then
                isDisplayBookPair = 1
            Else
                isDisplayBookPair = 2
            End If
        End If
        ' The pair is checked again before any window is touched, with one more SetDocs attempt if
        ' it is not set.
        If Not isSet() Then If Not SetDocs(False) Then Exit Sub
        ' ScreenUpdating is turned back on in Finally only when it was turned off here.
        If stopScreenUpdating Then CurApp.ScreenUpdating = False
        Try

            ' Every open workbook's window is first minimized, looked up by workbook name, so that
            ' only the windows restored next are shown.
            For Each bk As Workbook In CurApp.Workbooks
                CurApp.Windows(bk.Name).WindowState = XlWindowState.xlMinimized
            Next

            If isDisplayBookPair = 1 Then
                CurApp.Windows(fusBook.Name).WindowState = XlWindowState.xlNormal
                CurApp.Windows(oriBook.Name).WindowState = XlWindowState.xlNormal

                ' Once both books are restored, their windows are tiled in vertical strips.
                CurApp.Windows.Arrange(XlArrangeStyle.xlArrangeStyleVertical)
            Else
                CurApp.Windows(fusBook.Name).WindowState = XlWindowState.xlMaximized
            End If

            fusBook.Activate()
        Finally
            If stopScreenUpdating Then CurApp.ScreenUpdating = True
        End Try
    End Sub

    Public Function isSet() As Boolean
        ' Returns True only when docsSet is set and both fusBook and oriBook are assigned.
        If (docsSet) And Not (fusBook Is Nothing) And Not (oriBook Is Nothing) Then
            isSet = True
        Else
            isSet = False
        End If
    End Function

    Public Function TranslatedFileExists(ByVal fName As String) As Boolean
        Dim fExt As String
        Dim fusName As String
        fExt = GetFileExtension(fName)

        ' FusionSuffix is put in front of the first case-insensitive match of the extension text,
        ' so C:\Dir\Book.xls becomes C:\Dir\Book, then FusionSuffix, then .xls. Dir returns ""
        ' when no such file exists.
        fusName = Replace(fName, fExt, FusionSuffix & fExt, 1, 1, vbTextCompare)

        If Dir(fusName) <> "" Then TranslatedFileExists = True Else TranslatedFileExists = False
    End Function

    Public Sub WordCount()
        ' Nothing is counted unless IsFusionRunning(False) succeeds. The active workbook is held
        ' until Finally.
        If Not IsFusionRunning(False) Then Exit Sub
        GetCurWorkbook()
        Try
            ' FusionServer.CountWords receives the book's name before the first GetWordCount call,
            ' and skipHidden is refreshed.
            FusionServer.CountWords(CurBook.Name, FROM_EXCEL)
            GetSkipHidden()
            Dim sheet As Worksheet
            Dim Cht As Chart
            Dim ChtObj As ChartObject
            Dim curShape As Shape
            Dim j As Integer
            Dim cellCtr As Integer
            Dim rowCtr As Integer
            Dim itemCtr As Integer
            Dim firstRow As Long
            Dim lastRow As Long
            Dim firstCol As Integer
            Dim lastCol As Integer
            Dim cellText As String
            Dim cellTot As Long
            Dim CHVisCtr As Long
            Dim CHHidCtr As Long
            Dim CTVisCtr As Long
            Dim CTHidCtr As Long
            Dim CmVisCtr As Long
            Dim CmHidCtr As Long
            Dim SVisCtr As Long
            Dim SHidCtr As Long
            Dim NmHidCtr As Long
            Dim totCount As Long
            Dim wCount As Integer
            ' j is passed as -1 to every GetWordCount call. Each counter pair splits visible from
            ' hidden words: CHVisCtr and CHHidCtr take cells, SVisCtr and SHidCtr charts, CTVisCtr
            ' and CTHidCtr text boxes, CmVisCtr and CmHidCtr comments, and totCount and NmHidCtr
            ' sheet and chart-sheet names.
            j = -1
            CHVisCtr = 0
            CHHidCtr = 0
            totCount = 0
            NmHidCtr = 0
            SVisCtr = 0
            SHidCtr = 0
            CTVisCtr = 0
            CTHidCtr = 0
            CmVisCtr = 0
            CmHidCtr = 0
            For Each sheet In CurBook.Worksheets
                ' Visible is compared with True, which converts to -1, the value of
                ' xlSheetVisible. So only visible and plain hidden worksheets that are not
                ' protected have their contents counted. Very hidden and protected sheets are
                ' passed over here, but their names are still counted below.
                If (sheet.Visible = True Or sheet.Visible = XlSheetVisibility.xlSheetHidden) AndAlso Not sheet.ProtectContents Then
                    FindUsedRange(sheet, firstRow, lastRow, firstCol, lastCol)
                    For rowCtr = firstRow To lastRow
                        For cellCtr = firstCol To lastCol
                            If Not IsFormula(sheet.Cells(rowCtr, cellCtr)) Then
                                ' Only the top-left cell of a merge area is counted, and any other
                                ' cell in it jumps to LStr. Example: in merged B2:C3, cell (2, 3)
                                ' has merge column 2, which is less than 3, so it is skipped.
                                If sheet.Cells(rowCtr, cellCtr).MergeCells Then
                                    If (sheet.Cells(rowCtr, cellCtr).MergeArea.row < rowCtr) Or _
                                    (sheet.Cells(rowCtr, cellCtr).MergeArea.Column < cellCtr) Then
                                        GoTo LStr
                                    End If
                                End If
                                ' Text is the displayed value, so the count follows the cell's
                                ' number format rather than its stored value.
                                cellText = sheet.Cells(rowCtr, cellCtr).Text
                                FusionServer.GetWordCount(cellText, j, wCount)
                                If sheet.Visible = True Then
                                    CHVisCtr = CHVisCtr + wCount
                                Else
                                    CHHidCtr = CHHidCtr + wCount
                                End If
                            End If
LStr:
                        Next
                    Next
                    'is there a chart on this sheet?
                    For Each ChtObj In CurBook.Sheets(sheet.Name).ChartObjects
                        GetChartTitle(CurBook, sheet.Name, ChtObj.Name)
                        GetChartAxes(CurBook, sheet.Name, ChtObj.Name)
                        GetChartSeries(CurBook, sheet.Name, ChtObj.Name)

                        If CType(sheet, Worksheet).Visible = True Then
                            FusionServer.GetWordCount(chartTitle, j, wCount)
                            SVisCtr = SVisCtr + wCount
                            For itemCtr = 0 To 5
                                FusionServer.GetWordCount(chartAxes(itemCtr), j, wCount)
                                SVisCtr = SVisCtr + wCount
                            Next

                            For itemCtr = 0 To (numSeries - 1)
                                FusionServer.GetWordCount(chartSeries(itemCtr), j, wCount)
                                SVisCtr = SVisCtr + wCount
                            Next
                        Else
                            FusionServer.GetWordCount(chartTitle, j, wCount)
                            SHidCtr = SHidCtr + wCount
                            For itemCtr = 0 To 5
                                FusionServer.GetWordCount(chartAxes(itemCtr), j, wCount)
                                SHidCtr = SHidCtr + wCount
                            Next

                            For itemCtr = 0 To (numSeries - 1)
                                FusionServer.GetWordCount(chartSeries(itemCtr), j, wCount)
                                SHidCtr = SHidCtr + wCount
                            Next
                        End If
                    Next
                    'end chart on worksheet

                    'start checking the text boxes and comments
                    For Each curShape In CurBook.Sheets(sheet.Name).Shapes
                        cellText = ""
                        If curShape.Type = Microsoft.Office.Core.MsoShapeType.msoTextBox Then
                            For itemCtr = 1 To curShape.TextFrame.Characters.Count Step 250
                                cellText = cellText & curShape.TextFrame.Characters(itemCtr, 250).Text
                            Next itemCtr
                            FusionServer.GetWordCount(cellText, j, wCount)

                            If sheet.Visible = True Then
                                CTVisCtr = CTVisCtr + wCount
                            Else
                                CTHidCtr = CTHidCtr + wCount
                            End If 'end 'if the textbox is on a worksheet
                        ElseIf curShape.Type = Microsoft.Office.Core.MsoShapeType.msoComment Then
                            'concatonate the cell text by 250's
                            'get the word count in the text of the comment
                            For itemCtr = 1 To curShape.TextFrame.Characters.Count Step 250
                                cellText = cellText & curShape.TextFrame.Characters(itemCtr, 250).Text
                            Next itemCtr
                            FusionServer.GetWordCount(cellText, j, wCount)

                            If sheet.Visible = True Then
                                CmVisCtr = CmVisCtr + wCount
                            Else
                                CmHidCtr = CmHidCtr + wCount
                            End If
                        End If 'if shape is  a textbox  else check if comment
                    Next 'end for each shape on worksheet

                End If 'end if worksheet is hidden
                'all shapes checked, start with sheet names
                FusionServer.GetWordCount(sheet.Name, j, wCount)
                If sheet.Visible = True Then
                    totCount = totCount + wCount
                Else
                    NmHidCtr = NmHidCtr + wCount
                End If
            Next
            ' Chart sheets are counted in the order title, axes, series, then sheet name. Very
            ' hidden chart sheets match neither branch and add nothing, not even their names.
            For Each Cht In CurBook.Charts
                GetChartTitle(CurBook, "", Cht.Name)
                GetChartAxes(CurBook, "", Cht.Name)
                GetChartSeries(CurBook, "", Cht.Name)

                If Cht.Visible = XlSheetVisibility.xlSheetVisible Then
                    FusionServer.GetWordCount(chartTitle, j, wCount)
                    SVisCtr = SVisCtr + wCount

                    For itemCtr = 0 To 5
                        FusionServer.GetWordCount(chartAxes(itemCtr), j, wCount)
                        SVisCtr = SVisCtr + wCount
                    Next

                    ' The series run 1 To numSeries with the index minus one, which covers the
                    ' same slots as 0 To numSeries - 1 above.
                    For itemCtr = 1 To numSeries
                        FusionServer.GetWordCount(chartSeries(itemCtr - 1), j, wCount)
                        SVisCtr = SVisCtr + wCount
                    Next
                    'this getwordcount gets the name of the sheet
                    FusionServer.GetWordCount(Cht.Name, j, wCount)
                    totCount = totCount + wCount
                ElseIf Cht.Visible = XlSheetVisibility.xlSheetHidden Then
                    FusionServer.GetWordCount(chartTitle, j, wCount)
                    SHidCtr = SHidCtr + wCount

                    For itemCtr = 0 To 5
                        FusionServer.GetWordCount(chartAxes(itemCtr), j, wCount)
                        SHidCtr = SHidCtr + wCount
                    Next

                    For itemCtr = 1 To numSeries
                        FusionServer.GetWordCount(chartSeries(itemCtr - 1), j, wCount)
                        SHidCtr = SHidCtr + wCount
                    Next
                    'this getwordcount gets the name of the sheet
                    FusionServer.GetWordCount(Cht.Name, j, wCount)
                    NmHidCtr = NmHidCtr + wCount
                End If 'end if chart sheet is hidden
            Next 'end for each chart in currentbook.charts
            ' cellTot sums all ten counters, visible and hidden.
            cellTot = CHVisCtr + CHHidCtr + totCount + NmHidCtr + SVisCtr + SHidCtr + CTVisCtr + CTHidCtr + CmVisCtr + CmHidCtr
            ' Each category is reported as its full total, followed by msgInclHidden with the
            ' hidden part. Example: 120 visible and 30 hidden cell words report 150 under
            ' msgCellsWords, then 30 under msgInclHidden. Sheet and chart-sheet names end the
            ' list, before the grand total.
            FusionServer.SetCountWord(msgCellsWords, CHVisCtr + CHHidCtr, FROM_EXCEL)
            FusionServer.SetCountWord(msgInclHidden, CHHidCtr, FROM_EXCEL)
            FusionServer.SetCountWord(msgChartsWords, SVisCtr + SHidCtr, FROM_EXCEL)
            FusionServer.SetCountWord(msgInclHidden, SHidCtr, FROM_EXCEL)
            FusionServer.SetCountWord(msgTBoxesWords, CTVisCtr + CTHidCtr, FROM_EXCEL)
            FusionServer.SetCountWord(msgInclHidden, CTHidCtr, FROM_EXCEL)
            FusionServer.SetCountWord(msgCommentsWords, CmVisCtr + CmHidCtr, FROM_EXCEL)
            FusionServer.SetCountWord(msgInclHidden, CmHidCtr, FROM_EXCEL)
            FusionServer.SetCountWord(msgNamesWords, totCount + NmHidCtr, FROM_EXCEL)
            FusionServer.SetCountWord(msgInclHidden, NmHidCtr, FROM_EXCEL)

            FusionServer.SetCountWord(msgTotalCount, cellTot, FROM_EXCEL)
        Finally
            ReleaseWorkbook()
        End Try

    End Sub

    ''' <summary>
    ''' Non-breaking spaces become spaces, and text that trims to nothing counts as 0. Line endings
    ''' are turned into line feeds before separators are merged.
    ''' </summary>
    Public Function NbrOfWordsInString(ByVal textStr As String) As Integer
        Dim bNbrSpace As Boolean
        Dim mText As String
        mText = textStr
        mText = Replace(mText, Chr(160), " ", , , vbTextCompare)
        If Trim(mText) = "" Then
            NbrOfWordsInString = 0
        Else
            mText = Replace(mText, vbCrLf, vbLf, , , vbTextCompare)
            ' The loop repeats while any pass changed the text. It merges double spaces, double
            ' line feeds and spaces beside line feeds until each gap between words is a single
            ' separator.
            Do
                bNbrSpace = False
                If InStr(1, mText, "  ", vbTextCompare) <> 0 Then
                    bNbrSpace = True 'if nbr of spaces has changed go thru again
                    mText = Replace(mText, "  ", " ", , , vbTextCompare)
                End If

                If InStr(1, mText, vbLf & vbLf, vbTextCompare) <> 0 Then
                    bNbrSpace = True 'if nbr of spaces has changed go thru again
                    mText = Replace(mText, vbLf & vbLf, vbLf, , , vbTextCompare)
                End If

                If InStr(1, mText, vbLf & " ", vbTextCompare) <> 0 Then
                    bNbrSpace = True 'if nbr of spaces has changed go thru again
                    mText = Replace(mText, vbLf & " ", vbLf, , , vbTextCompare)
                End If

                If InStr(1, mText, " " & vbLf, vbTextCompare) <> 0 Then
                    bNbrSpace = True 'if nbr of spaces has changed go thru again
                    mText = Replace(mText, " " & vbLf, vbLf, , , vbTextCompare)
                End If
            Loop While bNbrSpace
            ' The count is the number of separators, plus one when the text does not end with a
            ' separator. Example: " a  b", two line feeds, "c " reduces to " a b", a line feed, "c
            ' ". Its 3 spaces and 1 line feed give 4, a trailing space adds nothing, and the
            ' leading space takes 1 away, giving 3.
            NbrOfWordsInString = NbrInString(mText, " ") + NbrInString(mText, vbLf)
            If StrComp(Right(mText, 1), " ", vbTextCompare) <> 0 And StrComp(Right(mText, 1), vbLf, vbTextCompare) <> 0 Then
                NbrOfWordsInString = NbrOfWordsInString + 1
            End If
            ' A leading separator follows no word, so it is not counted.
            If StrComp(Left(mText, 1), " ", vbTextCompare) = 0 Or StrComp(Left(mText, 1), vbLf, vbTextCompare) = 0 Then
                NbrOfWordsInString = NbrOfWordsInString - 1
            End If
        End If
    End Function
    ''' <summary>
    ''' Counts non-overlapping, case-insensitive matches. Each search restarts just past the
    ''' previous match, so "aa" in "aaaa" counts 2, and the loop ends when a match reaches the end
    ''' of the string or no match is found.
    ''' </summary>
    Public Function NbrInString(ByVal sentence As String, ByVal findWhat As String) As Integer
        Dim charPos As Integer
        charPos = 1
        NbrInString = 0
        Do
            charPos = InStr(charPos, sentence, findWhat, vbTextCompare)
            If charPos <> 0 Then
                NbrInString = NbrInString + 1
                If charPos + Len(findWhat) > Len(sentence) Then
                    charPos = 0
                Else
                    charPos = charPos + Len(findWhat)
                End If
            End If
        Loop While charPos <> 0
    End Function
    Public Function ExcelSuffix() As String
        ' Val reads the leading number of the version string, so "11.0" gives 11 and
        ' ExcelSuffix11, while "12.0" or higher gives ExcelSuffix12.
        If Val(CurApp.Version) < 12 Then
            ExcelSuffix = ExcelSuffix11
        Else
            ExcelSuffix = ExcelSuffix12
        End If
    End Function
    Public Function GetFileExtension(ByVal aFileName As String) As String
        '//Function returns the file extension of the selected file
        Dim PeriodPos As Integer
        ' The result starts at the last period and keeps it, so Book.v2.xls gives .xls, and a name
        ' with no period gives "".
        PeriodPos = InStrRev(aFileName, ".", , vbTextCompare)
        If PeriodPos <> 0 Then
            GetFileExtension = Right(aFileName, Len(aFileName) - PeriodPos + 1)
        Else
            GetFileExtension = ""
        End If
    End Function
    Public Function AdvanceTrim(ByVal textStr As String) As String
        AdvanceTrim = textStr
        ' Strips spaces, Chr(160) and tabs one character at a time, first from the front and then
        ' from the back. Line feeds and other characters stop the trimming, so a tab, "ab" and a
        ' space give "ab".
        While StrComp(" ", Left(AdvanceTrim, 1), vbTextCompare) = 0 Or StrComp(Chr(160), Left(AdvanceTrim, 1), vbTextCompare) = 0 Or StrComp(vbTab, Left(AdvanceTrim, 1), vbTextCompare) = 0
            AdvanceTrim = Right(AdvanceTrim, Len(AdvanceTrim) - 1)
        End While
        While StrComp(" ", Right(AdvanceTrim, 1), vbTextCompare) = 0 Or StrComp(Chr(160), Right(AdvanceTrim, 1), vbTextCompare) = 0 Or StrComp(vbTab, Right(AdvanceTrim, 1), vbTextCompare) = 0
            AdvanceTrim = Left(AdvanceTrim, Len(AdvanceTrim) - 1)
        End While
    End Function
    Public Function isSentenceNothing(ByVal sentence As String) As Boolean
        ' Concatenating with "" turns Nothing into "", so both Nothing and an empty string give
        ' True.
        If (sentence & "") = "" Then
            isSentenceNothing = True
        Else
            isSentenceNothing = False
        End If
    End Function

    Public Sub DelFusionSheet()
        GetCurWorkbook()
        Try
            ' Works on the active workbook, not fusBook. The sheet is made visible before Delete,
            ' and the workbook reference is released on every path.
            CurBook.Worksheets(FusionRefSheet).Visible = XlSheetVisibility.xlSheetVisible
            CurBook.Worksheets(FusionRefSheet).Delete()
        Finally
            ReleaseWorkbook()
        End Try
    End Sub
    Public Sub GetExtensions()
        ' ExtensionsList gets one entry for each colon-separated item of ExcelExtensions.
        ExtensionsList = Split(ExcelExtensions, ":")
    End Sub

    Public Sub CreateRefSheets()
        Dim i As Integer
        Dim sheet As Object
        Dim chSheet As Chart
        Dim refSheet As Worksheet
        Dim chRefSheet As Chart
        Dim curShape As Shape
        Dim refObj As Shape
        Dim origSheet As Object
        Dim refFormatStr As String
        GetCurSheet()
        CurApp.ScreenUpdating = False
        Try
            ' The active sheet of fusBook is kept so it can be activated again once the new sheets
            ' are added.
            If Not fusBook.ActiveSheet Is Nothing Then
                origSheet = fusBook.ActiveSheet
            Else
                origSheet = Nothing
            End If

            i = 1
            refFormatStr = ""
            ' Every worksheet that is not very hidden gets a reference sheet inserted right after
            ' it. The reference sheet is formatted as Text with "@" so entries stay as typed, is
            ' named FusionRefSheet followed by a running number, and is made very hidden. Because
            ' the test above skips very hidden sheets, reference sheets never get reference sheets
            ' of their own.
            For Each sheet In fusBook.Sheets
                If Not TypeOf sheet Is Chart Then
                    If sheet.Visible <> XlSheetVisibility.xlSheetVeryHidden Then
                        refSheet = fusBook.Sheets.Add(, sheet)
                        refSheet.Cells.NumberFormat = "@"
                        refSheet.Name = FusionRefSheet & CStr(i)
                        ' Each pair adds a line "sheet/reference" ended by a line feed, the format
                        ' that RemoveRefSheets, GetRefSheet and UpdateRefSheet parse. Example: one
                        ' worksheet Sheet1 and a chart sheet Chart1 give Sheet1/ plus
                        ' FusionRefSheet1, then Chart1/ plus FusionRefSheet2, because i keeps
                        ' counting across both loops.
                        refFormatStr = refFormatStr & sheet.Name & "/" & FusionRefSheet & CStr(i) & vbLf
                        refSheet.Visible = XlSheetVisibility.xlSheetVeryHidden
                        i = i + 1

                        For Each curShape In sheet.Shapes
                            ' Text boxes, comments and embedded charts each get an empty text box
                            ' at the same position and size. It is named after the source shape
                            ' plus TBoxMapping, CommentMapping or ChartMapping, and
                            ' ClearMappingInfo finds it by that name.
                            If curShape.Type = Microsoft.Office.Core.MsoShapeType.msoTextBox Then
                                refObj = refSheet.Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationHorizontal, curShape.Left, curShape.Top, curShape.Width, curShape.Height)
                                refObj.Name = curShape.Name & TBoxMapping
                            ElseIf curShape.Type = Microsoft.Office.Core.MsoShapeType.msoComment Then
                                refObj = refSheet.Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationHorizontal, curShape.Left, curShape.Top, curShape.Width, curShape.Height)
                                refObj.Name = curShape.Name & CommentMapping
                            ElseIf curShape.Type = Microsoft.Office.Core.MsoShapeType.msoChart Then
                                refObj = refSheet.Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationHorizontal, curShape.Left, curShape.Top, curShape.Width, curShape.Height)
                                refObj.Name = curShape.Name & ChartMapping
                            End If

                        Next curShape
                    End If
                End If
            Next

            ' Each chart sheet gets a very hidden chart sheet as its reference instead of a
            ' worksheet, numbered on from the worksheets.
            For Each chSheet In fusBook.Charts
                If chSheet.Visible <> XlSheetVisibility.xlSheetVeryHidden Then
                    chRefSheet = fusBook.Charts.Add(, chSheet)
                    chRefSheet.Name = FusionRefSheet & CStr(i)
                    refFormatStr = refFormatStr & chSheet.Name & "/" & FusionRefSheet & CStr(i) & vbLf
                    chRefSheet.Visible = XlSheetVisibility.xlSheetVeryHidden
                    i = i + 1
                End If
            Next
            ' The map sheet itself, named plain FusionRefSheet, is added last and holds the whole
            ' map in B3.
            refSheet = fusBook.Sheets.Add
            refSheet.Cells.NumberFormat = "@"
            refSheet.Name = FusionRefSheet
            refSheet.Visible = XlSheetVisibility.xlSheetVeryHidden
            refSheet.Range("B3").Value = refFormatStr
            ' Sheets.Add activates each new sheet, so the sheet that was active is activated again
            ' here. It is kept itself, since the inserted sheets move the indexes. Nothing means no
            ' sheet was active.
            If Not origSheet Is Nothing Then origSheet.Activate()
        Finally
            CurApp.ScreenUpdating = True
            ReleaseSheet()
        End Try
    End Sub

    Public Sub RemoveRefSheets()
        Dim refFormatStr As String
        Dim refSheetName As String
        Dim chkPos As Integer
        Dim stPos As Integer
        refFormatStr = fusBook.Sheets(FusionRefSheet).Range("B3").Text

        ' Each pass takes the name between the first "/" and the next line feed, unhides and
        ' deletes that sheet, and then drops the text through that line feed. Example: a map of
        ' A/R1 and B/R2 lines deletes R1, then R2, and stops when no "/" is left. The map sheet is
        ' deleted last.
        chkPos = InStr(1, refFormatStr, "/", vbTextCompare)
        While chkPos <> 0
            stPos = InStr(chkPos + 1, refFormatStr, vbLf, vbTextCompare)
            refSheetName = Mid(refFormatStr, chkPos + 1, (stPos - chkPos - 1))
            fusBook.Sheets(refSheetName).Visible = XlSheetVisibility.xlSheetVisible
            fusBook.Sheets(refSheetName).Delete()
            refFormatStr = Right(refFormatStr, Len(refFormatStr) - stPos)
            chkPos = InStr(1, refFormatStr, "/", vbTextCompare)
        End While
        fusBook.Sheets(FusionRefSheet).Visible = XlSheetVisibility.xlSheetVisible
        fusBook.Sheets(FusionRefSheet).Delete()
    End Sub

    Public Function GetRefSheet(ByVal shName As String) As String
        Dim refFormatStr As String
        Dim chkPos As Integer
        Dim slashPos As Integer
        Dim stPos As Integer
        refFormatStr = fusBook.Worksheets(FusionRefSheet).Range("B3").value

        ' Matching is case-insensitive and returns "" when the name is absent. Example: "sheet1"
        ' against "Sheet1/FusionRefSheet1" LF returns "FusionRefSheet1". Only a whole entry name
        ' matches, from a line start to its "/", so "Sheet1" never finds "MySheet1/...".
        chkPos = InStr(1, vbLf & refFormatStr, vbLf & shName & "/", vbTextCompare)
        If chkPos = 0 Then
            GetRefSheet = ""
            Exit Function
        End If
        ' Excel sheet names cannot contain "/", so the first "/" at or after the matched name is
        ' that entry's separator. The reference name runs from just after it up to the entry's
        ' line feed.
        slashPos = InStr(chkPos + 1, refFormatStr, "/", vbTextCompare)
        stPos = InStr(slashPos + 1, refFormatStr, vbLf, vbTextCompare)
        GetRefSheet = Mid(refFormatStr, slashPos + 1, (stPos - slashPos - 1))
    End Function

    Public Sub UpdateRefSheet(ByVal shName As String, ByVal newShName As String, ByVal newRefName As String)
        Dim refFormatStr As String
        Dim chkPos As Integer
        Dim stPos As Integer
        refFormatStr = fusBook.Worksheets(FusionRefSheet).Range("B3").Text

        ' The entry is matched as in GetRefSheet, and the edited map is written back to B3.
        chkPos = InStr(1, vbLf & refFormatStr, vbLf & shName & "/", vbTextCompare)
        ' An absent entry is added at the end when a reference name is given; with an empty one
        ' nothing changes.
        If chkPos = 0 Then
            If newRefName <> "" Then
                refFormatStr = refFormatStr & newShName & "/" & newRefName & vbLf
                fusBook.Worksheets(FusionRefSheet).Range("B3").Value = refFormatStr
            End If
            Exit Sub
        End If
        ' An entry spans from the sheet name through its closing line feed, inclusive. Replace
        ' returns the text from its start position on, so the entries before it are put back in
        ' front.
        stPos = InStr(chkPos + 1, refFormatStr, vbLf, vbTextCompare)

        ' An empty newRefName removes the entry; otherwise the entry is rewritten as
        ' newShName/newRefName. Example: in A/R1, B/R2, renaming B to C with R3 finds chkPos 6 and
        ' stPos 10, keeps the first 5 characters, and yields A/R1 then C/R3, each ending in a line
        ' feed.
        If newRefName = "" Then
            refFormatStr = Left(refFormatStr, chkPos - 1) & Replace(refFormatStr, Mid(refFormatStr, chkPos, stPos - chkPos + 1), "", chkPos, 1, vbTextCompare)
        Else
            refFormatStr = Left(refFormatStr, chkPos - 1) & Replace(refFormatStr, Mid(refFormatStr, chkPos, stPos - chkPos + 1), newShName & "/" & newRefName & vbLf, chkPos, 1, vbTextCompare)
        End If
        fusBook.Worksheets(FusionRefSheet).Range("B3").Value = refFormatStr
    End Sub
    Public Sub ClearMappingInfo()

        ' Nothing is done unless SyncDocs succeeds. The four active objects are then held until
        ' Finally releases them in reverse order, which also happens on the early exit.
        If Not SyncDocs() Then Exit Sub
        GetCurSheet()
        GetCurWorkbook()
        GetCurSel()
        GetCurChart()
        Try
            ' Mapping is cleared only from fusBook, so any other active workbook gets
            ' msgClearMappingFusBookNotFocused instead.
            If StrComp(CurBook.FullName, fusBook.FullName, vbTextCompare) <> 0 Then
                MsgBox(msgClearMappingFusBookNotFocused)
                Exit Sub
            End If

            Dim selType As String

            ' The selection sets address, sheetName and openType. A cell range gives its address
            ' and CellType, and any chart element gives the embedded chart's name and ChartType. A
            ' selected text box gives its name with TBoxType, or with TCommentType for a comment
            ' shape. A chart sheet gives an empty address and ChartType.
            If TypeOf CurSheet Is Worksheet Then
                selType = TypeName(CurSelection)
                If selType = "Range" Then
                    address = CurSelection.Address()
                    sheetName = CurSheet.Name
                    openType = CellType
                ElseIf selType = "ChartObject" Or selType = "ChartArea" Or _
                        selType = "Axis" Or selType = "AxisTitle" Or _
                        selType = "ChartTitle" Or selType = "Legend" Or _
                        selType = "LegendEntry" Or selType = "PlotArea" Or _
                        selType = "Series" Or selType = "DataTable" Then
                    address = CurChart.Parent.name
                    sheetName = CurSheet.Name
                    openType = ChartType
                ElseIf selType = "TextBox" Then
                    address = CurSelection.name
                    sheetName = CurSheet.Name
                    If CurSelection.ShapeRange(1).Type = Microsoft.Office.Core.MsoShapeType.msoTextBox Then
                        openType = TBoxType
                    ElseIf CurSelection.ShapeRange.Type = Microsoft.Office.Core.MsoShapeType.msoComment Then
                        openType = TCommentType
                    End If
                End If
            ElseIf TypeOf CurSheet Is Chart Then
                address = ""
                sheetName = CurSheet.Name
                openType = ChartType
            End If

            ' The source sheet name is turned into its reference sheet through the map in B3, and
            ' the matching place there is blanked. That place is the cell at the same address, the
            ' placeholder text box named address plus its mapping suffix, or, for a chart sheet,
            ' the reference chart's title caption.
            Dim chSheet As String = GetRefSheet(sheetName)
            Dim tBox As Shape
            Dim refChart As Chart

            Select Case openType
                Case ChartType
                    If address <> "" Then
                        tBox = fusBook.Sheets(chSheet).Shapes(address & ChartMapping)
                        tBox.TextFrame.Characters().Text = ""
                    Else
                        refChart = fusBook.Charts(chSheet)
                        refChart.ChartTitle.Caption = ""
                    End If
                Case CellType
                    fusBook.Sheets(chSheet).Range(address).value = ""
                Case TBoxType
                    tBox = fusBook.Sheets(chSheet).Shapes(address & TBoxMapping)
                    tBox.TextFrame.Characters().Text = ""
                Case TCommentType
                    tBox = fusBook.Sheets(chSheet).Shapes(address & CommentMapping)
                    tBox.TextFrame.Characters().Text = ""
            End Select

        Finally
            ReleaseChart()
            ReleaseSel()
            ReleaseWorkbook()
            ReleaseSheet()
        End Try
    End Sub
End Module
