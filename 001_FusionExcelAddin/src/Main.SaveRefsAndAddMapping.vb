' Keeps the add-in's shared selection state and saves it to a very hidden reference sheet in
' fusBook, so the cell, chart, text box or comment being worked on can be read back later.
' SaveCellRefs, SaveChartRefs and SaveTBoxRefs write the target's address or name to A1, a color
' to B1 and the source sheet name to C1, and SetComment writes the comment type to C2. AddExpSegs
' and AddMappingInfo then read A1, C1 and C2 back and write to A4, or to the mapped cell, chart
' title or text box on the sheet that GetRefSheet names. AddRefSheet has to create the reference
' sheet before any of these run.
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices

Partial Public Module Main

#Region "Public Variables"

    Public address As String
    Public sheetName As String
    Public Const FusionRefSheet As String = "FusionRefSheet"
    Public Const CommentMapping As String = "_CommentMapping"
    Public Const TBoxMapping As String = "_TBoxMapping"
    Public Const ChartMapping As String = "_ChartMapping"
    Public color As Integer
    Public chartName As String
    ''' <summary>
    ''' DataType reads cells from oriBook, and the reference sheet lives in fusBook.
    ''' </summary>
    Public oriBook As Excel.Workbook, fusBook As Excel.Workbook
    Public openType As Integer  '1 = chart, 0 = cell, 2= text box, 3=comment
#End Region

    Public Sub SetComment()
        openType = TCommentType
        fusBook.Sheets(FusionRefSheet).Range("C2").value = TCommentType
    End Sub

    Public Function DataType(ByVal cellAddr As Excel.Range)
        ' Volatile makes Excel recalculate this function on every recalculation when it is used in
        ' a worksheet formula.
        CurApp.Volatile()
        Dim curVal As Excel.Range = oriBook.Sheets(sheetName).Range(cellAddr)
        If curVal Is Nothing Then
            Return "Blank"
        End If

        If CurApp.WorksheetFunction.IsText(curVal) Then
            Return "Text"
        ElseIf CurApp.WorksheetFunction.IsLogical(curVal) Then
            Return "Logical"
        ElseIf CurApp.WorksheetFunction.IsErr(curVal) Then
            Return "Error"
        ElseIf IsDate(curVal.Value) Then
            Return "Date"
        ElseIf InStr(1, curVal.Text, ":") <> 0 Then
            Return "Time"
        ElseIf IsNumeric(curVal.Value) Then
            Return "Value"
        Else
            Return "Blank"
        End If
    End Function

    Public Sub AddRefSheet()
        fusBook.Activate()
        Dim refSheet As Excel.Worksheet = fusBook.Worksheets.Add()
        ' Naming fails if a sheet with this name already exists. The catch then deletes the new
        ' sheet so no stray blank sheet is left behind.
        Try
            refSheet.Name = FusionRefSheet
            ' Users cannot unhide a very hidden sheet from Excel's Unhide dialog.
            refSheet.Visible = Excel.XlSheetVisibility.xlSheetVeryHidden
        Catch
            refSheet.Delete()
        Finally
            ReleaseObject(refSheet)
        End Try
    End Sub

    ''' <summary>
    ''' The address parameter hides the module field of the same name, so this method does not
    ''' update that field. It does update sheetName.
    ''' </summary>
    Public Sub SaveCellRefs(ByVal address As String, ByVal merged As Boolean)
        GetCurSheet()
        Try
            'save the info from the active cell to a shared reference space
            Dim curCell As Excel.Range = CurSheet.Range(address)
            sheetName = CurSheet.Name()
            'the first value is always the address of the active cell
            fusBook.Sheets(FusionRefSheet).Range("A1").value = address
            'the interior color of the active cell
            fusBook.Sheets(FusionRefSheet).Range("B1").value = curCell.Interior.ColorIndex
            ' sheet name
            fusBook.Sheets(FusionRefSheet).Range("C1").value = sheetName
            ' G1 and H1 are written only for merged cells; otherwise they keep their earlier
            ' values. For a merged B2:D3, G1 gets "$B$2" and H1 gets "$D$3".
            If merged Then
                fusBook.Sheets(FusionRefSheet).Range("G1").value = curCell.MergeArea.Cells(1, 1).address
                fusBook.Sheets(FusionRefSheet).Range("H1").value = curCell.MergeArea.Cells(curCell.MergeArea.Rows.Count, curCell.MergeArea.Columns.Count).address
            End If
        Finally
            ReleaseSheet()
        End Try
    End Sub

    Public Sub SaveChartRefs()
        GetCurSheet()
        Try
            If CurSheet.ChartObjects().count > 0 Then
                ' A blank A1 sends AddMappingInfo's chart case to the chart-sheet title branch
                ' instead of to a shape.
                fusBook.Sheets(FusionRefSheet).Range("A1").value = chartName
            Else
                fusBook.Sheets(FusionRefSheet).Range("A1").value = ""
            End If
            ' color and sheetName are taken from the module fields as they stand, so they must be
            ' set before this is called.
            fusBook.Sheets(FusionRefSheet).Range("B1").value = color
            'add the original sheet name to the reference sheet
            fusBook.Sheets(FusionRefSheet).Range("C1").value = sheetName
        Finally
            ReleaseSheet()
        End Try
    End Sub

    Public Sub SaveTBoxRefs(ByVal bName As String)
        GetCurSheet()
        GetCurSel()
        Try
            fusBook.Sheets(FusionRefSheet).Range("A1").value = bName
            Try
                fusBook.Sheets(FusionRefSheet).Range("B1").value = CurSelection.ShapeRange.Fill.ForeColor.SchemeColor
            Catch
                ' -1 marks a selection whose fill scheme color could not be read.
                fusBook.Sheets(FusionRefSheet).Range("B1").value = -1
            End Try
            'add the original sheet name to the reference sheet
            fusBook.Sheets(FusionRefSheet).Range("C1").value = CurSheet.Name
        Finally
            ReleaseSel()
            ReleaseSheet()
        End Try
    End Sub


#Region "CommentOperation"


    Public Sub AddExpSegs(ByVal expSegs As String)
        address = fusBook.Sheets(FusionRefSheet).Range("A1").value
        sheetName = fusBook.Sheets(FusionRefSheet).Range("C1").value
        openType = fusBook.Sheets(FusionRefSheet).Range("C2").value

        ' Builds the key that tags each segment, for example "{Sheet1,$B$2,3;".
        Dim expSegRef As String = "{" + sheetName + "," + address + "," + CStr(openType) + ";"
        Dim oriExp As String = fusBook.Sheets(FusionRefSheet).Range("A4").Text
        Dim i As Integer = InStr(1, oriExp, expSegRef, vbTextCompare)
        ' Drops each old segment for this key, up to its first "}". With "X{Sheet1,$B$2,0;a}Y", i =
        ' 2 and j = 18, which leaves "XY". The match ignores case.
        Do While i > 0
            Dim j As Integer = InStr(i, oriExp, "}", vbTextCompare)
            ' If there is no closing brace, the unmatched segment is kept and the loop stops.
            If j = 0 Then Exit Do
            oriExp = Left(oriExp, i - 1) & Right(oriExp, Len(oriExp) - j)
            ' The search restarts at i because the text after the removed segment has shifted left
            ' to that position.
            i = InStr(i, oriExp, expSegRef, vbTextCompare)
        Loop
        ' "{}" removes this key's segments without adding new ones.
        If (StrComp(expSegs, "{}", vbTextCompare) = 0) Then
            expSegs = ""
        Else
            ' Every "{" becomes the key, so "{a}{b}" turns into
            ' "{Sheet1,$B$2,3;a}{Sheet1,$B$2,3;b}" and the loop above can remove them the next
            ' time.
            expSegs = Replace(expSegs, "{", expSegRef)
        End If
        fusBook.Sheets(FusionRefSheet).Range("A4").value = oriExp + expSegs
    End Sub

    Public Sub AddMappingInfo(ByVal mapStr As String)
        address = fusBook.Sheets(FusionRefSheet).Range("A1").value
        sheetName = fusBook.Sheets(FusionRefSheet).Range("C1").value
        openType = fusBook.Sheets(FusionRefSheet).Range("C2").value
        ' Every branch below writes to the sheet whose name GetRefSheet returns, not to sheetName
        ' itself.
        Dim shtName As String = GetRefSheet(sheetName)
        Select Case openType
            Case ChartType 'chart
                ' A non-blank A1 names a shape called address followed by "_ChartMapping". A blank
                ' A1, which SaveChartRefs writes when there are no chart objects, means the map is
                ' stored in the title of the chart sheet named shtName.
                If address <> "" Then
                    'this is a special text box
                    Dim txtBox As Excel.Shape
                    txtBox = fusBook.Sheets(shtName).Shapes(address + ChartMapping)
                    ' Val reads "11.0" as 11. Older versions are written in 254-character pieces,
                    ' so 600 characters start at 1, 255 and 509, after the old text is cleared.
                    If Val(CurApp.Version) < 12 Then
                        txtBox.TextFrame.Characters().text = ""
                        For i As Integer = 1 To Len(mapStr) Step 254
                            txtBox.TextFrame.Characters(i, 254).text = Mid(mapStr, i, 254)
                        Next


                    Else
                        txtBox.TextFrame.Characters().text = mapStr
                    End If

                Else
                    Dim myChart As Excel.Chart
                    myChart = fusBook.Charts(shtName)
                    'I don’t use Title in my data model

                    If Not myChart.HasTitle Then myChart.HasTitle = True

                    myChart.ChartTitle.Text = mapStr
                End If
            Case CellType 'cell
                ' For cells the map is stored as the value of the same address on the mapped
                ' sheet.
                fusBook.Sheets(shtName).Range(address).value = mapStr

            Case TBoxType 'Special Text Box
                Dim txtBox As Excel.Shape
                txtBox = fusBook.Sheets(shtName).Shapes(address + TBoxMapping)
                ' This uses the same 254-character pieces for older versions as the chart branch.
                If Val(CurApp.Version) < 12 Then
                    txtBox.TextFrame.Characters().text = ""
                    For i As Integer = 1 To Len(mapStr) Step 254
                        txtBox.TextFrame.Characters(i, 254).text = Mid(mapStr, i, 254)
                    Next

                Else
                    txtBox.TextFrame.Characters().text = mapStr
                End If
            Case TCommentType 'comment
                Dim txtBox As Excel.Shape
                ' Comment maps are stored in a shape named after the address with the
                ' "_CommentMapping" suffix, and use the same chunked write.
                txtBox = fusBook.Sheets(shtName).Shapes(address + CommentMapping)

                If Val(CurApp.Version) < 12 Then
                    txtBox.TextFrame.Characters().text = ""
                    For i As Integer = 1 To Len(mapStr) Step 254
                        txtBox.TextFrame.Characters(i, 254).text = Mid(mapStr, i, 254)
                    Next

                Else
                    txtBox.TextFrame.Characters().text = mapStr
                End If
        End Select
    End Sub

#End Region
End Module
