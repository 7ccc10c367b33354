' Writes edited chart labels back into the workbook held in fusBook and closes open charts and
' text boxes. The reference sheet records what is open: A1 holds the chart name or the text-box
' address, and C1 holds the chart's sheet name. Each entry point makes sure the documents are set,
' marks the add-in busy and restores the ready state in a Finally block. After the labels are
' applied, the mappings are recorded and the chart is closed.
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices.Marshal
Imports System.Windows.Forms


Partial Public Module Main


    ''' <summary>
    ''' resString holds one label per vbLf-separated line. Index 0 is the chart title, 1–3 are the
    ''' primary category, value and series axes, and 4–6 are the secondary ones. Series names start
    ''' at index 7.
    ''' </summary>
    Public Sub CloseChartFusion(ByVal resString As String, ByVal mapStr As String)
        ' On return from Fusion with mappings
        If (Not Util.isSet()) Then
            ' If the documents cannot be set, the method returns before the busy state is touched.
            If Not SetDocs(False) Then Exit Sub
        End If

        If (Not DocumentManagement.IsDocumentReady) Then Exit Sub
        SetBusy()
        Dim chart As Excel.Chart
        Dim resLines() As String
        Util.GetCurSheet()
        Try
            resLines = Split(resString, vbLf, -1, CompareMethod.Text)
            ' C1 of the reference sheet names the sheet or chart sheet, and A1 names the embedded
            ' chart.
            sheetName = fusBook.Sheets(FusionRefSheet).Range("C1").value()
            chartName = fusBook.Sheets(FusionRefSheet).Range("A1").value()

            fusBook.Sheets(sheetName).Activate()
            Util.CurSheet = fusBook.ActiveSheet
            ' A worksheet with chart objects has the named embedded chart activated. Otherwise
            ' sheetName is treated as a chart sheet.
            If Util.CurSheet.ChartObjects.count > 0 Then
                Util.CurSheet.ChartObjects(chartName).Activate()
            Else
                fusBook.Charts(sheetName).Activate()
            End If
            Util.GetCurChart()
            Try
                chart = Util.CurChart
                ' Each label is written in its own Try block, so a missing title object or too few
                ' lines skips only that label. For example, "T\nX\nY" sets the title and the
                ' primary axes, and every later lookup fails and is ignored.
                Try
                    If chart.HasTitle Then
                        chart.ChartTitle.Characters().Text = resLines(0)
                    End If
                Catch sysExcep As Exception

                End Try
                Try
                    If chart.HasAxis(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary) Then
                        chart.Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary).AxisTitle.Characters().Text = resLines(1)
                    End If
                Catch sysExcep As Exception

                End Try
                Try
                    If chart.HasAxis(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary) Then
                        chart.Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).AxisTitle.Characters().Text = resLines(2)
                    End If
                Catch sysExcep As Exception

                End Try
                Try
                    ' A series axis exists only for these 3D chart types, so its title is written
                    ' only for them.
                    If chart.ChartType = Excel.XlChartType.xl3DArea Or chart.ChartType = Excel.XlChartType.xl3DAreaStacked Or chart.ChartType = Excel.XlChartType.xl3DAreaStacked100 Or chart.ChartType = Excel.XlChartType.xl3DBarClustered Or chart.ChartType = Excel.XlChartType.xl3DBarStacked Or chart.ChartType = Excel.XlChartType.xl3DBarStacked100 Or chart.ChartType = Excel.XlChartType.xl3DColumn Or chart.ChartType = Excel.XlChartType.xl3DColumnClustered Or chart.ChartType = Excel.XlChartType.xl3DColumnStacked Or chart.ChartType = Excel.XlChartType.xl3DColumnStacked100 Or chart.ChartType = Excel.XlChartType.xl3DLine Or chart.ChartType = Excel.XlChartType.xl3DPie Or chart.ChartType = Excel.XlChartType.xl3DPieExploded Then
                        If chart.HasAxis(Excel.XlAxisType.xlSeriesAxis, Excel.XlAxisGroup.xlPrimary) Then
                            chart.Axes(Excel.XlAxisType.xlSeriesAxis, Excel.XlAxisGroup.xlPrimary).AxisTitle.Characters().Text = resLines(3)
                        End If

                    End If
                Catch sysExcep As Exception

                End Try
                Try
                    If (chart.HasAxis(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlSecondary)) Then
                        chart.Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlSecondary).AxisTitle.Characters().Text = resLines(4)
                    End If
                Catch sysExcep As Exception

                End Try
                Try
                    If (chart.HasAxis(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlSecondary)) Then
                        chart.Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlSecondary).AxisTitle.Characters().Text = resLines(5)
                    End If
                Catch sysExcep As Exception

                End Try
                Try
                    If chart.ChartType = Excel.XlChartType.xl3DArea Or chart.ChartType = Excel.XlChartType.xl3DAreaStacked Or chart.ChartType = Excel.XlChartType.xl3DAreaStacked100 Or chart.ChartType = Excel.XlChartType.xl3DBarClustered Or chart.ChartType = Excel.XlChartType.xl3DBarStacked Or chart.ChartType = Excel.XlChartType.xl3DBarStacked100 Or chart.ChartType = Excel.XlChartType.xl3DColumn Or chart.ChartType = Excel.XlChartType.xl3DColumnClustered Or chart.ChartType = Excel.XlChartType.xl3DColumnStacked Or chart.ChartType = Excel.XlChartType.xl3DColumnStacked100 Or chart.ChartType = Excel.XlChartType.xl3DLine Or chart.ChartType = Excel.XlChartType.xl3DPie Or chart.ChartType = Excel.XlChartType.xl3DPieExploded Then
                        If chart.HasAxis(Excel.XlAxisType.xlSeriesAxis, Excel.XlAxisGroup.xlSecondary) Then
                            chart.Axes(Excel.XlAxisType.xlSeriesAxis, Excel.XlAxisGroup.xlSecondary).AxisTitle.Characters().Text = resLines(6)
                        End If
                    End If
                Catch sysExcep As Exception

                End Try
                Dim cntr As Integer
                Dim maxcntr As Integer

                maxcntr = chart.SeriesCollection().count

                ' Series n takes line n+6. With lines "T,X,Y,,,,,S1,S2", series 2 is named "S2",
                ' and any series beyond the supplied lines keeps its name.
                For cntr = 1 To maxcntr
                    Try
                        chart.SeriesCollection(cntr).name = resLines(cntr + 6)
                    Catch sysExcep As Exception

                    End Try
                Next
                chart = Nothing
            Finally
                ' The chart is released even if an error escapes the label updates, and this
                ' happens before the mappings are added.
                Util.ReleaseChart()
            End Try
            ' The mappings are recorded only after the labels have been applied without an
            ' escaping error.
            AddMappingInfo(mapStr)
        Finally
            Util.ReleaseSheet()
            ' The ready state is restored even when the sheet or chart is no longer there.
            SetReady()
        End Try
        ' The chart is closed only when no exception escaped the blocks above.
        CloseChart(False)
    End Sub


    Public Sub DoCloseChart()
        ' The background colour is restored before the references are replaced, in the same order
        ' that DoCloseTBox uses.
        RestoreBkgrdColour()
        ReplaceRefs()
    End Sub

    ''' <summary>
    ''' Manual decides whether the user is told that nothing is open; automatic calls stay silent.
    ''' </summary>
    Public Sub CloseTBox(ByVal Manual As Boolean)
        ' On return from c/q text boxes
        If (Not Util.isSet()) Then
            If Not SetDocs(False) Then Exit Sub
        End If
        ' A busy add-in returns before the Try block, so the busy state that is already set is
        ' left as it is.
        If IsBusy() Then Exit Sub
        SetBusy()
        Try
            fusBook.Activate()

            ' A non-empty A1 on the reference sheet means a chart, cell or text box is currently
            ' open.
            address = fusBook.Sheets(FusionRefSheet).Range("A1").value()

            If (address <> "") Then
                DoCloseTBox()
            ElseIf Manual Then
                MsgBox("No chart/cell/TextBox is currently open.")
            End If
        Finally
            ' The ready state is restored even when closing fails.
            SetReady()
        End Try
    End Sub

    Public Sub DoCloseTBox()
        ' This runs the same close steps as DoCloseChart.
        RestoreBkgrdColour()
        ReplaceRefs()
    End Sub

End Module
