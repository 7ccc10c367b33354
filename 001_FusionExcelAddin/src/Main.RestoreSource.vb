Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Excel

Partial Public Module Main

	'++
	' Restore Source
	'++
	Public Sub RestoreSource()
		If Not IsDocumentReady() Then Exit Sub
		If (Not Util.isSet()) Then
			If (Not SetDocs(False)) Then
				Return
			End If
		End If

		' A1 names the open cell or object; an open chart sheet leaves A1 empty and is named in C1.
		If (CStr(fusBook.Sheets(FusionRefSheet).Range("A1").Value) = "") And (CStr(fusBook.Sheets(FusionRefSheet).Range("C1").Value) = "") Then
			MsgBox("No cell is currently open. Cannot Restore Source!", MsgBoxStyle.Exclamation, titleFusionExclamation)
			Exit Sub
		End If

		DoRestoreSource()
	End Sub

	Public Sub DoRestoreSource()

		Dim tbxF As TextBox = Nothing
		Dim tbxO As TextBox = Nothing
		Dim comF As Comment = Nothing
		Dim comO As Comment = Nothing
		Dim FusionChart As Chart = Nothing
		Dim OrigChart As Chart = Nothing
		Dim workSheetF As Worksheet = Nothing
		Dim workSheetO As Worksheet = Nothing
		Dim newRangeF As String = ""
		Dim rangeName As String = ""
		Dim refSheet As Worksheet = Nothing
		Dim i As Integer

		If (Not Util.isSet()) Then
			If (Not SetDocs(False)) Then
				Return
			End If
		End If

		' The reference sheet holds the address in A1, colour in B1, sheet name in C1 and open
		' type in C2. The open type is 0 for a range, 1 for a chart, 2 for a text box and 3 for a
		' comment.
		refSheet = CType(fusBook.Sheets(FusionRefSheet), Worksheet)
		address = CStr(refSheet.Range("A1").Value)
		color = CInt(refSheet.Range("B1").Value)
		sheetName = CStr(refSheet.Range("C1").Value)
		openType = CInt(refSheet.Range("C2").Value)

		' Screen updating stays off while the workbooks and sheets are switched.
		Util.CurApp.ScreenUpdating = False

		Try
			If (address <> "") Or (openType = ChartType) And (sheetName <> "") Then
				'activate the workbook containing the current Fusion reference.
				oriBook.Activate()

				'activate the worksheet or chart containing the Fusion reference.
				If ((openType = ChartType) And (address = "")) Then
					'chart selection
					OrigChart = CType(oriBook.Charts(sheetName), Chart)
					FusionChart = CType(fusBook.Charts(sheetName), Chart)
					OrigChart.Activate()
				Else
					'worksheet selection
					workSheetO = CType(oriBook.Worksheets(sheetName), Worksheet)
					workSheetF = CType(fusBook.Worksheets(sheetName), Worksheet)
					workSheetO.Activate()
				End If

				' Check to see if background colour of cells is set to white, as this may invert string when inserted
				RestoreBkgrdColour()

				oriBook.Activate() 'moves mouse to point to oriBook while pressing buttons in backgroundColourCheck
				Select Case openType
					Case CellType
						'COPY THE RANGE/CELL TO GRAPHICS AREA IN EXCEL GRAPH
						'open type is range
						rangeFirst = CStr(refSheet.Range("G1").Value)

						If (rangeFirst <> "") Then
							rangeLast = CStr(refSheet.Range("H1").Value)
							' G1 and H1 hold the first and last cell, so "B2" and "D5" give
							' "B2:D5".
							newRangeF = rangeFirst & ":" & rangeLast
							workSheetO.Range(newRangeF).Activate()
						Else
							workSheetO.Range(address).Select()
						End If

						'test for comment in sheet being replaced
						'copy comment (if any) to Excel file
						Util.GetCurSel()
						With Util.CurSelection
							Try
								.Copy()
								Try
									' The comment belongs to the selection only when its parent
									' cell has the same address, which needs a single-cell
									' selection. A cell with no comment throws here, and rangeName
									' stays empty.
									If (.Comment.Parent.address = .address) Then
										rangeName = .Comment.Shape.name
									End If
								Catch
								End Try
							Finally
								Util.ReleaseSel()
							End Try
						End With
						fusBook.Activate()
						workSheetF.Activate()
						If (rangeFirst <> "") Then
							workSheetF.Range(newRangeF).Activate()
						Else
							workSheetF.Range(address).Select()
						End If
						workSheetF.Paste()

						Util.GetCurSel()
						With Util.CurSelection
							Try
								If (rangeName <> "") Then
									If (.Comment.Parent.address = .address) Then
										' Puts the source comment's shape name back on the pasted
										' comment, since cell comments are later found by that
										' name.
										.Comment.Shape.name = rangeName
									End If
								End If
							Catch
							Finally
								Util.ReleaseSel()
							End Try
						End With

					Case ChartType
						'open type is chart
						If (workSheetO IsNot Nothing) AndAlso (workSheetO.ChartObjects.count > 0) Then
							OrigChart = CType(workSheetO.ChartObjects(address).Chart, Chart)
							chartName = CStr(OrigChart.Parent.name)
							Util.GetChartTitle(oriBook, sheetName, chartName)
							Util.GetChartAxes(oriBook, sheetName, chartName)
							Util.GetChartSeries(oriBook, sheetName, chartName)
							FusionChart = CType(workSheetF.ChartObjects(address).Chart, Chart)
						Else
							' Reached for a chart sheet, where OrigChart came from oriBook.Charts
							' and no worksheet name is passed.
							chartName = OrigChart.Name
							Util.GetChartTitle(oriBook, "", chartName)
							Util.GetChartAxes(oriBook, "", chartName)
							Util.GetChartSeries(oriBook, "", chartName)
						End If

						'copy the chart parameters from temp spreadsheet to graph
						Try
							Dim textPred As String
							Dim predLines() As String
							textPred = CStr(Util.ChartToFusion(chartTitle, chartAxes, chartSeries))
							' The text holds one line per item: 0 chart title, 1 and 2 primary x
							' and y axis titles, 3 primary z, 4 and 5 secondary x and y, 6
							' secondary z, and series names from 7 on, so series i reads
							' predLines(i + 6).
							predLines = Split(textPred, vbLf, -1, CompareMethod.Text)


							With FusionChart
								Try
									' An embedded chart keeps its existing title state. A chart
									' sheet always ends with an empty title.
									If (address <> "") Then
										'test if chart has a title
										If (.HasTitle) Then
											' Mid drops the first and last character of each line,
											' so a line of 7 characters yields its middle 5. A
											' line shorter than 2 characters gives a negative
											' length and throws, which the surrounding Try
											' swallows.
											.ChartTitle.Characters.Text = Mid(predLines(0), 2, Len(predLines(0)) - 2)
										End If
									Else
										'test if chart has a title
										If (Not .HasTitle) Then
											.HasTitle = True
										End If
										.ChartTitle.Text = ""
									End If
								Catch ex As Exception
								End Try

								'test if chart has a primary x axis
								Try
									If (.HasAxis(XlAxisType.xlCategory, XlAxisGroup.xlPrimary)) Then
										.Axes(XlAxisType.xlCategory, XlAxisGroup.xlPrimary).AxisTitle.Characters.Text = Mid(predLines(1), 2, Len(predLines(1)) - 2)
									End If
								Catch ex As Exception
								End Try

								'test if chart has a primary y axis
								Try
									If (.HasAxis(XlAxisType.xlValue, XlAxisGroup.xlPrimary)) Then
										.Axes(XlAxisType.xlValue, XlAxisGroup.xlPrimary).AxisTitle.Characters.Text = Mid(predLines(2), 2, Len(predLines(2)) - 2)
									End If
								Catch ex As Exception
								End Try

								'test if chart has a primary z axis  current versions of Graph won't allow z axes
								Try
									' Series axis titles are only tried for the 3-D chart types
									' listed.
									If ((.ChartType = XlChartType.xl3DArea) Or
									(.ChartType = XlChartType.xl3DAreaStacked) Or (.ChartType = XlChartType.xl3DAreaStacked100) Or
									(.ChartType = XlChartType.xl3DBarClustered) Or (.ChartType = XlChartType.xl3DBarStacked) Or
									(.ChartType = XlChartType.xl3DBarStacked100) Or (.ChartType = XlChartType.xl3DColumn) Or
									(.ChartType = XlChartType.xl3DColumnClustered) Or (.ChartType = XlChartType.xl3DColumnStacked) Or
									(.ChartType = XlChartType.xl3DColumnStacked100) Or (.ChartType = XlChartType.xl3DLine) Or
									(.ChartType = XlChartType.xl3DPie) Or (.ChartType = XlChartType.xl3DPieExploded)) Then
										If (.HasAxis(XlAxisType.xlSeriesAxis, XlAxisGroup.xlPrimary)) Then
											.Axes(XlAxisType.xlSeriesAxis, XlAxisGroup.xlPrimary).AxisTitle.Characters.Text = Mid(predLines(3), 2, Len(predLines(3)) - 2)
										End If
									End If
								Catch ex As Exception
								End Try

								'test if chart has a secondary x axis
								Try
									If (.HasAxis(XlAxisType.xlCategory, XlAxisGroup.xlSecondary)) Then
										.Axes(XlAxisType.xlCategory, XlAxisGroup.xlSecondary).AxisTitle.Characters.Text = Mid(predLines(4), 2, Len(predLines(4)) - 2)
									End If
								Catch ex As Exception
								End Try

								'test if chart has a secondary y axis
								Try
									If (.HasAxis(XlAxisType.xlValue, XlAxisGroup.xlSecondary)) Then
										.Axes(XlAxisType.xlValue, XlAxisGroup.xlSecondary).AxisTitle.Characters.Text = Mid(predLines(5), 2, Len(predLines(5)) - 2)
									End If
								Catch ex As Exception
								End Try

								'test if chart has a secondary z axis  current versions of Graph won't allow z axes
								Try
									If ((.ChartType = XlChartType.xl3DArea) Or
									(.ChartType = XlChartType.xl3DAreaStacked) Or (.ChartType = XlChartType.xl3DAreaStacked100) Or
									(.ChartType = XlChartType.xl3DBarClustered) Or (.ChartType = XlChartType.xl3DBarStacked) Or
									(.ChartType = XlChartType.xl3DBarStacked100) Or (.ChartType = XlChartType.xl3DColumn) Or
									(.ChartType = XlChartType.xl3DColumnClustered) Or (.ChartType = XlChartType.xl3DColumnStacked) Or
									(.ChartType = XlChartType.xl3DColumnStacked100) Or (.ChartType = XlChartType.xl3DLine) Or
									(.ChartType = XlChartType.xl3DPie) Or (.ChartType = XlChartType.xl3DPieExploded)) Then
										If (.HasAxis(XlAxisType.xlSeriesAxis, XlAxisGroup.xlSecondary)) Then
											.Axes(XlAxisType.xlSeriesAxis, XlAxisGroup.xlSecondary).AxisTitle.Characters.Text = Mid(predLines(6), 2, Len(predLines(6)) - 2)
										End If
									End If
								Catch ex As Exception
								End Try

								' Restore series names
								numSeries = .SeriesCollection.count
								For i = 1 To numSeries
									Try
										' A series with no matching line throws and keeps its
										' current name; the other series are still restored.
										.SeriesCollection(i).name = Mid(predLines(i + 6), 2, Len(predLines(i + 6)) - 2)
									Catch ex As Exception
									End Try
								Next
							End With

						Finally
							ReleaseObject(OrigChart)
							ReleaseObject(FusionChart)
						End Try

					Case TBoxType
						'open type is text box
						tbxO = CType(workSheetO.Shapes.Item(address).DrawingObject, TextBox)
						tbxF = CType(workSheetF.Shapes.Item(address).DrawingObject, TextBox)

						Try
							' The source box replaces the target box, and the pasted shape is the
							' current selection. It is renamed and moved to the source position so
							' later lookups by name still find it.
							tbxO.Copy()
							workSheetF.Activate()
							tbxF.Delete()
							workSheetF.Paste()
							Util.GetCurSel()
							Try
								tbxF = CType(workSheetF.Shapes.Item(Util.CurSelection.name).DrawingObject, TextBox)
							Finally
								Util.ReleaseSel()
							End Try
							tbxF.Name = tbxO.Name
							tbxF.Left = tbxO.Left
							tbxF.Top = tbxO.Top
						Catch exc As System.Exception
							' If any step of copy, delete or paste fails, only the text is copied
							' into the target box.
							tbxF.Text = tbxO.Text
						Finally
							ReleaseObject(tbxO)
							ReleaseObject(tbxF)
						End Try

					Case TCommentType
						'open type is cell comment
						Dim txtLenO As Integer
						For Each comO In workSheetO.Comments
							' Comments are matched by shape name, ignoring case.
							If StrComp(address, comO.Shape.Name, CompareMethod.Text) = 0 Then
								Exit For
							End If
						Next comO

						workSheetF.Activate()
						For Each comF In workSheetF.Comments
							If StrComp(address, comF.Shape.Name, CompareMethod.Text) = 0 Then
								Exit For
							End If
						Next comF

						txtLenO = Len(comO.Text)
						' The target comment is emptied first (no start position), so none of its
						' old text is left after the source text.
						comF.Text("")
						'copy old comment to new
						For i = 1 To txtLenO Step 254
							' Writes at most 254 characters per call at the matching start, so a
							' 600-character comment goes in at positions 1, 255 and 509.
							comF.Text(Mid(comO.Text, i, 254), i)
						Next
				End Select

				' Mapping information and references are restored after every open type.
				RestoreMappingInfo()
				ReplaceRefs()
			Else
				'no cell is currently open-- no source available
				Util.ShowInStatusBar("No cell is currently open. Cannot Restore Source!")
			End If
		Finally
			If tbxO IsNot Nothing Then ReleaseObject(tbxO)
			If tbxF IsNot Nothing Then ReleaseObject(tbxF)
			If comO IsNot Nothing Then ReleaseObject(comO)
			If comF IsNot Nothing Then ReleaseObject(comF)
			If OrigChart IsNot Nothing Then ReleaseObject(OrigChart)
			If FusionChart IsNot Nothing Then ReleaseObject(FusionChart)
			If workSheetO IsNot Nothing Then ReleaseObject(workSheetO)
			If workSheetF IsNot Nothing Then ReleaseObject(workSheetF)
			If refSheet IsNot Nothing Then ReleaseObject(refSheet)
			' Screen updating comes back on even when the restore fails.
			fusBook.Activate()
			Util.CurApp.ScreenUpdating = True
		End Try
	End Sub

End Module
