Imports Microsoft.Office.Interop
Imports Ex = Microsoft.Office.Interop.Excel

Partial Public Module Main

    'Excel Workbooks (used to keep track of current workbooks)

    'Used to track when the user has cancelled Fusion

    'Whether we are opening a TextBox or a regular cell

#Region "DLL Declarations"


#End Region

#Region "Opening TextBoxes"
    Sub DoOpenTBox(cur As Long, tot As Long)
        Dim retries As Integer

        SaveTBoxRefs(tBoxName)

        ' Mapping info is only fetched for an interactive open; batch runs send an empty string.
        If Not PreTranslateRunning And Not AnalyseRunning Then
            mappingStr = GetMappingInfo()
        Else
            mappingStr = ""
        End If

        fusBook.Sheets(FusionRefSheet).Range("E2").Copy()

        'Get the server (if it's not there the call will fail)
        FusionServer = GetFusionServerNoCreate()
        ' 2 means pre-translate, 1 means analyse and 0 means an interactive open.
        Dim translationType As Integer
        If PreTranslateRunning Then
            translationType = PreTrWB
PreTranslateCall:
            On Error GoTo PreTranslateRetry
            'Pass across CellText and the Hwnd of Excel
            FusionServer.ProcessCell(cellText, Translation, mappingStr, openType, translationType, GetActiveWindow(), cur, tot, LCID, isCancel)
        ElseIf AnalyseRunning Then
            translationType = AnalyWB
AnalyseCall:
            On Error GoTo AnalyseRetry
            'Pass across CellText and the Hwnd of Excel
            FusionServer.ProcessCell(cellText, Translation, mappingStr, openType, translationType, GetActiveWindow(), cur, tot, LCID, isCancel)
        Else
            translationType = ManTran
OpenCall:
            On Error GoTo OpenRetry
            FusionServer.OpenCell(cellText, Translation, mappingStr, oriBook.Name, openType, translationType, True, GetActiveWindow())
            ' Errors from highlighting are no longer sent to the open-call retry.
            On Error GoTo 0

            HighlightTBoxes(sheetName)
        End If

        ' Stops a successful call from running on into the retry handlers.
        Exit Sub

PreTranslateRetry:
        ' One counter serves all three retry handlers, so the fifth failure re-raises; with 100 ms
        ' between tries that is about 400 ms of waiting.
        retries = retries + 1
        If retries > 4 Then
            ' Only the error number is raised again to the caller.
            Err.Raise(Err.Number)
        End If
        Sleep(100)
        ' Resume jumps back above the On Error line, so the handler is set again before each new
        ' try.
        Resume PreTranslateCall

AnalyseRetry:
        retries = retries + 1
        If retries > 4 Then
            Err.Raise(Err.Number)
        End If
        Sleep(100)
        Resume AnalyseCall

OpenRetry:
        retries = retries + 1
        If retries > 4 Then
            Err.Raise(Err.Number)
        End If
        Sleep(100)
        Resume OpenCall

    End Sub


#End Region

#Region "Closing Cells"
    Sub CloseCellFusion(resString As String, NextCell As String, mapStr As String)
        AddMappingInfo(mapStr)
        CurApp.ScreenUpdating = False
        Try
            CopyResult(resString)
            OpenNextCell(NextCell, 0, 0)
        Finally
            ' Screen updating is turned back on even if copying the result or opening the next
            ' cell fails.
            CurApp.ScreenUpdating = True
        End Try
    End Sub

    Sub CloseManual()
        ' While the server is running, it closes the cell itself.
        If IsFusionRunning(False) Then
            FusionServer.CloseCell()

            Exit Sub
        End If

        Select Case openType
            Case ChartType  'Closing a chart
                CloseChart(True)
            Case CellType
                CloseCell(True)
            ' Types 2 and 3 both close as a text box.
            Case TBoxType
                CloseTBox(True)
            Case TCommentType
                CloseTBox(True)
        End Select

    End Sub

    Sub CloseCell(Manual As Boolean)

        If Not Util.isSet Then
            If Not SetDocs(False) Then
                Exit Sub
            End If
        End If

        'Now we have the workbooks, do the processing
        If IsBusy() Then
            'open in progress, exit
            Exit Sub
        End If

        SetBusy()
        Try
            fusBook.Activate()

            'check the mapping hidden sheet's address cell
            address = fusBook.Sheets(FusionRefSheet).Range("A1").value

            ' An empty A1 on the reference sheet means nothing is open.
            If address <> "" Then
                DoCloseCell()
            Else
                If Manual Then
                    'user closed workbook or range is cleared - return with no action
                    MsgBox("No chart/cell is currently open.")
                End If
            End If

        Finally
            ' The ready state is restored even when closing fails.
            SetReady()
        End Try

    End Sub

    Sub DoCloseCell()

        RestoreBkgrdColour()
        ReplaceRefs()

    End Sub

    Sub CloseChart(Manual As Boolean)

        If Not Util.isSet Then
            If Not SetDocs(False) Then
                Exit Sub
            End If
        End If

        'Now we have the workbooks, do the processing
        If IsBusy() Then
            'open in progress, exit
            Exit Sub
        End If

        SetBusy()

        Util.GetCurWorkbook()

        Try

            ' fusBook is activated only when neither tracked workbook is the current one.
            If (oriBook Is Util.CurBook Or fusBook Is Util.CurBook) = False Then
                fusBook.Activate()
            End If

            'check the mapping hidden sheet's address cell
            address = fusBook.Sheets(FusionRefSheet).Range("A1").value
            sheetName = fusBook.Sheets(FusionRefSheet).Range("C1").value
            ' Charts are detected by the sheet name in C1, not by the address in A1.
            If sheetName <> "" Then
                DoCloseChart()
            Else
                If Manual Then
                    'user closed workbook or range is cleared - return with no action
                    MsgBox("No chart/cell is currently open.")
                End If
            End If

        Finally
            ' The workbook is released and the ready state restored even when closing fails.
            Util.ReleaseWorkbook()

            SetReady()
        End Try
    End Sub

#End Region

End Module
