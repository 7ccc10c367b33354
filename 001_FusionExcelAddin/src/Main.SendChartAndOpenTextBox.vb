' Sends the selected chart, text box or comment from the original workbook to the Fusion server:
' interactively it is opened with OpenCell, and during a pre-translate or analyse run it is
' processed with ProcessCell. DoOpenChart copies the chart to the clipboard in interactive mode,
' builds the mapping string, then calls the server with up to four attempts. OpenTextBoxProcess
' wraps OpenTextBox, which reads source text from the original shape and the current translation
' from the same-named shape in the fusion workbook, then checks the segment before calling
' DoOpenTBox. Shared fields such as cellText, Translation, mappingStr, sheetName and isPTCellEmpty
' carry state between these steps and into CloseTBoxFusion.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports System.Windows.Forms
Imports Microsoft.Office.Core


Partial Public Module Main

    Public Sub DoOpenChart(ByVal sourceChart As String, ByVal transChart As String, ByVal cur As Long, ByVal tot As Long)
        ' Relies on sheetName and chartName naming the chart; the sheet taken by GetCurSheet is
        ' released in Finally on every path.
        SaveChartRefs()
        Util.GetCurSheet()
        Try
            If Not PreTranslateRunning And Not AnalyseRunning Then
                ' Embedded charts on the current sheet are copied through their ChartArea;
                ' otherwise chartName is looked up as a chart sheet in oriBook and copied as a
                ' screen picture.
                If CurSheet.ChartObjects().count > 0 Then
                    With oriBook.Sheets(sheetName).ChartObjects(chartName)
                        .chart.ChartArea.Copy()
                    End With

                    ' Scrolling both workbooks' first windows to the chart's top-left cell keeps
                    ' source and fusion views aligned.
                    With oriBook.Sheets(sheetName).ChartObjects(chartName)
                        Dim topLeft = .TopLeftCell
                        oriBook.Windows(1).ScrollRow = topLeft.row
                        oriBook.Windows(1).ScrollColumn = topLeft.Column
                        fusBook.Windows(1).ScrollRow = topLeft.row
                        fusBook.Windows(1).ScrollColumn = topLeft.Column
                    End With
                Else
                    With oriBook.Charts(chartName)
                        .CopyPicture(Excel.XlPictureAppearance.xlScreen, Excel.XlCopyPictureFormat.xlPicture)
                    End With
                End If
            End If

            ' Batch runs pass an empty mapping string to ProcessCell.
            If Not PreTranslateRunning And Not AnalyseRunning Then
                mappingStr = GetMappingInfo()
            Else
                mappingStr = ""
            End If
            FusionServer = GetFusionServerNoCreate()

            ' Each branch retries its server call: a failure sleeps 100 ms, and the fourth failure
            ' is rethrown, so at most four calls are made.
            Dim nbTrials As Integer = 0
            Dim mustRetry As Boolean = True
            Dim openCtl As Integer
            If PreTranslateRunning Then
                openCtl = PreTrWB
                While mustRetry
                    Try
                        FusionServer.ProcessCell(sourceChart, Translation, mappingStr, openType, openCtl, GetActiveWindow(),
                                                 cur, tot, LCID, isCancel)
                        mustRetry = False
                    Catch ex As Exception
                        nbTrials += 1
                        If nbTrials = 4 Then
                            Throw ex
                        Else
                            Sleep(100)
                        End If
                    End Try
                End While
            ElseIf AnalyseRunning Then
                openCtl = AnalyWB
                While mustRetry
                    Try
                        FusionServer.ProcessCell(sourceChart, Translation, mappingStr, openType, openCtl, GetActiveWindow(),
                                                 cur, tot, LCID, isCancel)
                        mustRetry = False
                    Catch ex As Exception
                        nbTrials += 1
                        If nbTrials = 4 Then
                            Throw ex
                        Else
                            Sleep(100)
                        End If
                    End Try
                End While
            Else
                openCtl = ManTran
                While mustRetry
                    Try
                        FusionServer.OpenCell(sourceChart, transChart, mappingStr, oriBook.Name, openType, openCtl, True,
                                              GetActiveWindow())
                        ' The retry is stopped before highlighting, so a failure there does not
                        ' send OpenCell again.
                        mustRetry = False
                        ' A HighlightCharts exception reaches the same Catch; it is rethrown only
                        ' if it is the fourth counted failure, otherwise the loop ends after the
                        ' pause because mustRetry is already False.
                        HighlightCharts(sheetName)
                    Catch ex As Exception
                        nbTrials += 1
                        If nbTrials = 4 Then
                            Throw ex
                        Else
                            Sleep(100)
                        End If
                    End Try
                End While
            End If
        Finally
            Util.ReleaseSheet()
        End Try
    End Sub

    Public Sub OpenTextBoxProcess(ByVal cur As Integer, ByVal tot As Integer)
        ' isPTCellEmpty is set only when the segment is rejected, so any other early exit in
        ' OpenTextBox still lets CloseTBoxFusion run unless an analyse run is active.
        isReady = False
        isPTCellEmpty = False

        OpenTextBox(cur, tot)

        If Not Main.isPTCellEmpty And Not AnalyseRunning Then
            Main.CloseTBoxFusion(Translation, mappingStr)
        End If
    End Sub

    Public Sub OpenTextBox(ByVal cur As Integer, ByVal tot As Integer)
        ' These exits happen before SetBusy, so they leave the busy state untouched; once SetBusy
        ' runs, Finally always calls SetReady.
        If Not Util.isSet Then
            If Not SetDocs(False) Then
                Exit Sub
            End If
        End If

        If Not DocumentManagement.IsDocumentReady() Then
            Exit Sub
        End If

        SetBusy()

        Util.GetCurSheet()
        Util.GetCurSel()
        Dim tBox As Excel.TextBox = Nothing
        Dim tBoxC As Excel.TextBox = Nothing
        Try
            ' The selected shape's name must exist on the same-named sheet in both oriBook and
            ' fusBook.
            Dim shape As Object = oriBook.Sheets(CurSheet.Name).Shapes(CurSelection.name)
            tBox = shape.DrawingObject

            Dim shapeC As Object = fusBook.Sheets(CurSheet.Name).Shapes(CurSelection.name)
            tBoxC = shapeC.DrawingObject

            ' For shapes other than text boxes and comments, the message is suppressed during
            ' batch runs, and Finally still releases objects and restores readiness.
            If CurSelection.ShapeRange.Type = MsoShapeType.msoTextBox Then
                SetTBox()
            ElseIf CurSelection.ShapeRange.Type = MsoShapeType.msoComment Then
                SetComment()
            Else
                If Not AnalyseRunning And Not PreTranslateRunning Then
                    MsgBox(msgObjectNotHandled, MsgBoxStyle.Exclamation, titleFusionExclamation)
                End If
                Exit Sub
            End If

            tBoxName = tBoxC.Name
            sheetName = CurSheet.Name

            Dim i As Integer
            Dim characterCount As Integer

            cellText = ""
            Translation = ""

            ' For 600 characters, i takes 1, 251 and 501, the last chunk holding characters 501 to
            ' 600; with 0 characters the loop is skipped and the text stays empty.
            characterCount = tBox.Characters.Count

            For i = 1 To characterCount Step 250  'Complexity is AdjacentToLinear since its simply copying text from range to a string
                cellText = cellText & tBox.Characters(i, 250).Text
            Next

            characterCount = tBoxC.Characters.Count

            For i = 1 To characterCount Step 250
                Translation = Translation & tBoxC.Characters(i, 250).Text
            Next

            ' The source text is stored in E2 before validation, so it is written even for a
            ' rejected segment.
            fusBook.Sheets(FusionRefSheet).Range("E2").value = cellText

            If FusionServer.IsSegmentValid(cellText) Then
                DoOpenTBox(cur, tot)

                Dim topLeft = tBox.TopLeftCell
                oriBook.Windows(1).ScrollRow = topLeft.row
                oriBook.Windows(1).ScrollColumn = topLeft.Column
                fusBook.Windows(1).ScrollRow = topLeft.row
                fusBook.Windows(1).ScrollColumn = topLeft.Column
            Else
                isPTCellEmpty = True
                MsgBox(msgTBoxNotValid, MsgBoxStyle.Exclamation, titleFusionExclamation)
            End If
        Finally

            ' Each COM object is released only if it was obtained, since the lookups above can
            ' fail before assignment.
            If Not (tBox Is Nothing) Then
                ReleaseObject(tBox)
            End If

            If Not (tBoxC Is Nothing) Then
                ReleaseObject(tBoxC)
            End If

            Util.ReleaseSheet()
            Util.ReleaseSel()
            SetReady()
        End Try
    End Sub
End Module
