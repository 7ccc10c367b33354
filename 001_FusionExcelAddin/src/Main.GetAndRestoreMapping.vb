' Reads or blanks the mapping text kept with a target in the workbook. Both routines first load
' the module-level address, sheetName and openType from cells A1, C1 and C2 of the reference
' sheet. They then resolve the sheet name through Util.GetRefSheet and branch on openType to a
' chart, a cell, a text box shape or a comment shape. GetMappingInfo returns the text it finds,
' and RestoreMappingInfo clears the same location.
Imports Excel = Microsoft.Office.Interop.Excel
Imports VB = Microsoft.VisualBasic
Imports Microsoft.Office.Core
Imports System.Windows.Forms


Partial Module Main

    Function GetMappingInfo() As String
        Dim returnStr As String
        Dim theChart As Excel.Chart
        Dim theShape As Excel.Shape
        Dim k As Integer
        Dim shtName As String

        returnStr = ""
        ' These assignments overwrite shared module fields, so code that runs later sees the
        ' reference-sheet values.
        address = fusBook.Sheets(FusionRefSheet).Range("A1").value
        sheetName = fusBook.Sheets(FusionRefSheet).Range("C1").value
        openType = CInt(fusBook.Sheets(FusionRefSheet).Range("C2").value)

        shtName = Util.GetRefSheet(sheetName)

        Select Case openType
            Case ChartType
                If address <> "" Then
                    ' The mapping shape is looked up by name: the stored address followed by the
                    ' ChartMapping suffix.
                    theShape = fusBook.Sheets(shtName).Shapes(address + ChartMapping)

                    If Not theShape Is Nothing Then
                        returnStr = theShape.TextFrame.Characters().Text
                    Else
                        returnStr = ""
                    End If
                Else
                    ' An empty address selects a chart sheet, whose title carries the mapping text
                    ' instead of a shape.
                    theChart = fusBook.Charts(shtName)

                    ' The title is switched on before it is read, which changes the chart as a
                    ' side effect.
                    If theChart.HasTitle = False Then
                        theChart.HasTitle = True
                    End If

                    returnStr = theChart.ChartTitle.Text
                End If
            Case CellType
                returnStr = fusBook.Sheets(shtName).Range(address).Text
            Case TBoxType
                theShape = fusBook.Sheets(shtName).Shapes(address + TBoxMapping)
                If Not theShape Is Nothing Then
                    ' The text is read in 250-character slices. For 600 characters, k takes 1, 251
                    ' and 501, and the three slices are joined.
                    For k = 1 To theShape.TextFrame.Characters().Count Step 250
                        returnStr = returnStr & theShape.TextFrame.Characters(k, 250).Text
                    Next
                Else
                    returnStr = ""
                End If
            Case TCommentType
                theShape = fusBook.Sheets(shtName).Shapes(address + CommentMapping)
                If Not theShape Is Nothing Then
                    For k = 1 To theShape.TextFrame.Characters().Count Step 250
                        returnStr = returnStr & theShape.TextFrame.Characters(k, 250).Text
                    Next
                Else
                    returnStr = ""
                End If
        End Select

        Return returnStr

    End Function

    Sub RestoreMappingInfo()
        Dim theChart As Excel.Chart
        Dim theShape As Excel.Shape
        Dim shtName As String


        ' These are the same reads as in GetMappingInfo, so both routines target the identical
        ' location.
        address = fusBook.Sheets(FusionRefSheet).Range("A1").value
        sheetName = fusBook.Sheets(FusionRefSheet).Range("C1").value
        openType = CInt(fusBook.Sheets(FusionRefSheet).Range("C2").value)

        shtName = Util.GetRefSheet(sheetName)

        Select Case openType
            Case ChartType
                If address <> "" Then
                    theShape = fusBook.Sheets(shtName).Shapes(address + ChartMapping)
                    theShape.TextFrame.Characters().Text = ""
                Else
                    theChart = fusBook.Charts(shtName)

                    If theChart.HasTitle = False Then
                        theChart.HasTitle = True
                    End If

                    theChart.ChartTitle.Text = ""
                End If

            Case CellType
                ' The cell is cleared by value, while GetMappingInfo reads its displayed Text.
                fusBook.Sheets(shtName).Range(address).value = ""
            Case TBoxType
                theShape = fusBook.Sheets(shtName).Shapes(address + TBoxMapping)
                theShape.TextFrame.Characters().Text = ""
            Case TCommentType
                theShape = fusBook.Sheets(shtName).Shapes(address + CommentMapping)
                theShape.TextFrame.Characters().Text = ""
        End Select

    End Sub

End Module
