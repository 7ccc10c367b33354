' Pushes a stored background colour back onto the object the user has open, and steps a cleanup
' pass through worksheet cells. Both routines read their target from cells of FusionRefSheet in
' fusBook: the address, colour and sheet name. They apply each change to the same-named sheet in
' both oriBook and fusBook. CleanupNextCell picks the next cell to process and hands it to
' CleanupCell, which passes the original and fusion text to the Fusion server. Every path releases
' the shared sheet and cell references in Finally blocks.
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices.Marshal

Partial Public Module Main

#Region "Restore Source Color"
    Public Sub RestoreBkgrdColour()
        Dim fus_txtbx As Excel.TextBox
        Dim ori_txtbx As Excel.TextBox = Nothing
        fus_txtbx = Nothing

        ' The address from A1 is the target. It is a cell range, a chart object name or a shape
        ' name, depending on openType.
        address = fusBook.Sheets(FusionRefSheet).Range("A1").value
        ' A negative stored colour means the source had no fill of its own, so each branch below
        ' clears the fill instead of setting a colour index.
        color = fusBook.Sheets(FusionRefSheet).Range("B1").value
        sheetName = fusBook.Sheets(FusionRefSheet).Range("C1").value

        GetCurSheet()
        Try
            Select Case openType
                Case CellType 'cell
                    If address <> "" Then
                        If color < 0 Then
                            'clear the colour on the original sheet and the fusion sheet
                            oriBook.Sheets(sheetName).Range(address).Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexNone
                            fusBook.Sheets(sheetName).Range(address).Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexNone
                        Else
                            oriBook.Sheets(sheetName).Range(address).Interior.ColorIndex = color
                            fusBook.Sheets(sheetName).Range(address).Interior.ColorIndex = color
                        End If
                    Else
                        ShowInStatusBar("No cell is currently open. Cannot Restore Source!")
                    End If
                Case ChartType 'chart
                    ' A non-empty address names a chart embedded on a worksheet. An empty address
                    ' means the chart is a chart sheet, found by sheetName alone.
                    If address <> "" Then
                        ' CurSheet is checked for any chart objects before one is looked up by
                        ' name on sheetName.
                        If CurSheet.ChartObjects.count > 0 Then
                            If color < 0 Then
                                'set the original sheet and fusion sheet to white
                                oriBook.Sheets(sheetName).ChartObjects(address).Interior.ColorIndex = 2
                                fusBook.Sheets(sheetName).ChartObjects(address).Interior.ColorIndex = 2
                            Else
                                oriBook.Sheets(sheetName).ChartObjects(address).Interior.ColorIndex = color
                                fusBook.Sheets(sheetName).ChartObjects(address).Interior.ColorIndex = color
                            End If
                        Else
                            ShowInStatusBar("No chart is currently open. Cannot Restore Source!")
                        End If
                    Else
                        If sheetName <> "" Then
                            If color < 0 Then
                                'clear the colour on the original sheet and the fusion sheet
                                oriBook.Charts(sheetName).ChartArea.Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexNone
                                fusBook.Charts(sheetName).ChartArea.Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexNone
                            Else
                                oriBook.Charts(sheetName).ChartArea.Interior.ColorIndex = color
                                fusBook.Charts(sheetName).ChartArea.Interior.ColorIndex = color
                            End If
                        Else
                            ShowInStatusBar("No chart is currently open. Cannot Restore Source!")
                        End If
                    End If
                Case TBoxType, TCommentType 'textbox
                    If address <> "" Then
                        ori_txtbx = oriBook.Sheets(sheetName).Shapes(address).DrawingObject
                        fus_txtbx = fusBook.Sheets(sheetName).Shapes(address).DrawingObject
                        Try
                            If color < 0 Then
                                ' Excel versions below 12 use xlColorIndexNone for an unfilled
                                ' textbox. Later versions use xlColorIndexAutomatic instead.
                                If Val(CurApp.Version) < 12 Then
                                    ori_txtbx.Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexNone
                                    fus_txtbx.Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexNone
                                Else
                                    ori_txtbx.Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
                                    fus_txtbx.Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
                                End If
                            Else
                                ori_txtbx.Interior.ColorIndex = color
                                fus_txtbx.Interior.ColorIndex = color
                            End If
                        Finally
                            If ori_txtbx IsNot Nothing Then
                                ReleaseObject(ori_txtbx)
                            End If
                            If fus_txtbx IsNot Nothing Then
                                ReleaseObject(fus_txtbx)
                            End If
                        End Try
                    Else
                        ShowInStatusBar("No Textbox/Comment is currently open. Cannot Restore Source!")
                    End If
            End Select
        Finally
            ReleaseSheet()
        End Try
    End Sub
#End Region

#Region "Cleanup"
    ''' <summary>
    ''' Selects the next cell for cleanup and runs CleanupCell on it. NextCell "down" walks down
    ''' from the active cell, while "on" reuses the current cell. cur is the progress counter handed
    ''' on to CleanupCell along with tot.
    ''' </summary>
    Public Sub CleanupNextCell(ByVal NextCell As String, ByVal cur As Long, ByVal tot As Long)
        Dim usedLeft As Integer
        Dim usedTop As Long
        Dim usedRight As Integer
        Dim usedBottom As Long
        Dim dirty As Boolean
        Dim cell As Excel.Range = Nothing
        '
        SetBusy()
        SetCell()
        GetSkipHidden()
        GetCurSheet()
        '
        Try
            ' usedBottom sets the last row the downward walk may reach.
            FindUsedRange(CurSheet, usedTop, usedBottom, usedLeft, usedRight)
            '
            Select Case NextCell
                Case "down"
                    ' The down walk resumes from the address in D1 and the sheet in F1. That cell
                    ' is selected in oriBook so that ActiveCell starts there.
                    address = fusBook.Sheets(FusionRefSheet).Range("D1").value
                    sheetName = fusBook.Sheets(FusionRefSheet).Range("F1").value
                    oriBook.Activate()
                    If address <> "" And sheetName <> "" Then
                        oriBook.Worksheets(sheetName).Range(address).Select()
                    End If
                    GetCurCell()
                    Try
                        cell = CurApp.ActiveCell
                        dirty = False
                        ' Worked example: the active cell is in row 5 and usedBottom is 8. Row 6
                        ' is skipped and holds a value, so cur rises to cur+1. Row 7 is not
                        ' skipped, so it is selected and currentRow becomes 7.
                        While Not dirty
                            If cell.Row < usedBottom Then
                                ' The cell passed over is released before the one below is kept.
                                Dim below As Excel.Range = CurSheet.Cells(cell.Row + 1, cell.Column)
                                ReleaseObject(cell)
                                cell = below
                                If Not SkipCell(cell, True) Then
                                    dirty = True
                                    currentRow = cell.Row
                                    CurSheet.Activate()
                                    cell.Select()
                                Else
                                    ' A skipped cell on the last used row ends the walk.
                                    ' currentRow is set to -1, and Exit Sub still runs both
                                    ' Finally blocks.
                                    If cell.Row = usedBottom Then
                                        currentRow = -1
                                        Exit Sub
                                    End If
                                    ' Skipped cells count toward cur only if they hold an error or
                                    ' a non-Nothing value. Empty skipped cells leave the progress
                                    ' count unchanged.
                                    If IsError(cell.Value) Then
                                        cur += 1
                                    ElseIf Not cell.Value Is Nothing Then
                                        cur += 1
                                    End If
                                End If
                            Else
                                ' An active cell already at or past usedBottom also ends the walk
                                ' with currentRow = -1.
                                currentRow = -1
                                Exit Sub
                            End If
                        End While
                        ' The chosen cell's address and merge state are saved before CleanupCell
                        ' runs.
                        SaveCellRefs(cell.Address, cell.MergeCells)
                        CleanupCell(cur, tot)
                    Finally
                        ReleaseCell()
                        ReleaseObject(cell)
                    End Try
                Case "on"
                    GetCurCell()
                    Try
                        ' With "on", a cell whose value is Nothing is left alone and CleanupCell
                        ' is not called.
                        If Not CurCell.Value Is Nothing Then
                            SaveCellRefs(CurCell.Address, CurCell.MergeCells)
                            CleanupCell(cur, tot)
                        End If
                    Finally
                        ReleaseCell()
                    End Try
            End Select
        Finally
            ReleaseSheet()
            SetReady()
        End Try
    End Sub

    ''' <summary>
    ''' Sends one cell to the Fusion server for cleanup. The cell's address and sheet are read from
    ''' A1 and C1 of FusionRefSheet, which CleanupNextCell's SaveCellRefs call precedes.
    ''' </summary>
    Public Sub CleanupCell(ByVal cur As Long, ByVal tot As Long)
        Dim oriText As String
        Dim fusText As String
        '
        address = fusBook.Sheets(FusionRefSheet).Range("A1").value
        sheetName = fusBook.Sheets(FusionRefSheet).Range("C1").value
        ' The same address is read from both workbooks, giving the original text and the fusion
        ' text for comparison.
        oriText = oriBook.Sheets(sheetName).Range(address).value
        fusText = fusBook.Sheets(sheetName).Range(address).value
        mappingStr = GetMappingInfo()
        '
        'now open the client sheet and process it in the background
        FusionServer = GetFusionServerNoCreate()
        ' canClean and isCancel are passed along with the progress values cur and tot.
        FusionServer.CleanupCell(cur, tot, openType, oriText, fusText, mappingStr, canClean, isCancel)
        ' ReplaceRefs runs only after the server call returns.
        ReplaceRefs()
    End Sub
#End Region

End Module
