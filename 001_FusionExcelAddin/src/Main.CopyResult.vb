' Pastes a result string into a cell or merged block of the workbook held in fusBook, at a
' location recorded in fixed cells of the reference sheet FusionRefSheet. It then copies alignment
' and diagonal, edge and inside borders from the same sheet and range in oriBook. CopyResult reads
' the target address, sheet name and optional merged-range bounds from that reference sheet. It
' puts the string on the clipboard as HTML and pastes it with PasteSpecial. It relies on shared
' module state (fusBook, oriBook, address, sheetName, rangeFirst, rangeLast) and on Util's current
' sheet, selection and cell, which it captures after activating the target and releases at the
' end.
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Module Main


    ''' <summary>
    ''' resString is HTML markup to paste; an empty string means there is no result and takes the
    ''' early branch inside the Try.
    ''' </summary>
    Public Sub CopyResult(ByVal resString As String)

        ' Excel's Range.Select and Activate fail on sheets of a workbook that is not active, so
        ' fusBook is activated before any of them run.
        fusBook.Activate()

        'Get the possible selected range in target file
        address = fusBook.Sheets(FusionRefSheet).Range("A1").value

        'Get the sheet name in target file
        sheetName = fusBook.Sheets(FusionRefSheet).Range("C1").value

        'Get the range in source file to target file
        If address = "" Or sheetName = "" Then
            ' Screen updating is switched back on before this early return, so Excel is not left
            ' without screen updates when there is no recorded target.
            Util.CurApp.ScreenUpdating = True
            Return
        End If

        Dim bRangeIsMerged As Boolean
        Dim fusRange As String
        ' G1 holds the first cell of a merged target and H1 its last; an empty G1 means a
        ' single-cell target at the A1 address. Example: G1 = B2 and H1 = D2 gives fusRange
        ' "B2:D2".
        rangeFirst = fusBook.Sheets(FusionRefSheet).Range("G1").value

        If rangeFirst <> "" Then
            rangeLast = fusBook.Sheets(FusionRefSheet).Range("H1").value
            fusRange = rangeFirst & ":" & rangeLast
            fusBook.Sheets(sheetName).Range(fusRange).Activate()
            bRangeIsMerged = True
        Else
            fusBook.Sheets(sheetName).Range(address).Activate()
            bRangeIsMerged = False
            fusRange = address
        End If

        ' The source range is looked up in oriBook by the same sheet name and address, so both
        ' books must share that layout; it supplies the text test, alignment and borders used
        ' below.
        Dim oriRange As Excel.Range = oriBook.Sheets(sheetName).Range(fusRange)
        Dim fusDestRange As Excel.Range = fusBook.Sheets(sheetName).Range(fusRange)

        ' Called only after the target range is activated, because the paste and format steps
        ' below act through Util.CurSheet and Util.CurSelection; the outer Finally releases what
        ' these calls capture.
        Util.GetCurSheet()
        Util.GetCurSel()
        Util.GetCurCell()

        Try
            ' If the source range is also empty, RestoreSource is called; if the source has text,
            ' the target is left unchanged.
            If resString = "" Then
                'no required word

                'Delete the translte texts
                If oriRange.Text = "" Then
                    RestoreSource()
                Else
                    Return
                End If

                Return
            End If

            '### Put text to clipboard ####
            Clipboard.SetText(resString, TextDataFormat.Html)

            ' A merged target is unmerged and only its first cell is selected, so the paste lands
            ' in one cell. That cell's alignment, wrap, shrink and indent are saved first and put
            ' back after re-merging.
            If bRangeIsMerged Then
                Util.CurSelection.UnMerge()
                fusBook.Sheets(sheetName).Range(rangeFirst).Select()

                Dim hAlign As Object = Util.CurSelection.HorizontalAlignment
                Dim vAlign As Object = Util.CurSelection.VerticalAlignment
                Dim wrap As Object = Util.CurSelection.WrapText
                Dim shrink As Object = Util.CurSelection.ShrinkToFit
                Dim addIndent As Object = Util.CurSelection.AddIndent
                Dim indentLevel As Object = Util.CurSelection.IndentLevel


                ' Failed pastes are retried 100 ms apart. On the fifth failure (retryCount 5 > 4)
                ' the user is asked; a Retry answer resets the count for another five attempts.
                ' Any other answer rethrows, which skips the formatting steps but still runs the
                ' outer Finally.
                Dim mustRetry As Boolean = True
                Dim retryCount As Integer = 0
                While (mustRetry)
                    Try
                        Util.CurSheet.PasteSpecial()
                        mustRetry = False
                    Catch ex As Exception
                        retryCount += 1
                        If (retryCount > 4) Then
                            If (MsgBox(msgErrorPasting, MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.OkCancel, titleFusionConfirm) = MsgBoxResult.Retry) Then
                                retryCount = 0
                            Else
                                Throw ex
                            End If
                        End If
                        Sleep(100)
                    End Try
                End While

                ' The pasted first cell is overwritten with its displayed text, passed through
                ' Util.StripSpaceReturns and trimmed, so it ends up holding a plain value.
                Util.CurSheet.Range(rangeFirst).Value = Trim(Util.StripSpaceReturns(Util.CurSheet.Range(rangeFirst).Text))


                ' Selecting the full block again before merging restores the original merged
                ' shape; the saved format values are then applied to the merged selection.
                fusBook.Sheets(sheetName).Range(fusRange).Select()

                'In order to make space copying smoothly e.g. from AM to KO languages
                Util.CurSelection.Merge()

                Util.CurSelection.HorizontalAlignment = hAlign
                Util.CurSelection.VerticalAlignment = vAlign
                Util.CurSelection.WrapText = wrap
                Util.CurSelection.ShrinkToFit = shrink
                Util.CurSelection.AddIndent = addIndent
                Util.CurSelection.IndentLevel = indentLevel
            Else
                ' Same retry rule as the merged branch: attempts 100 ms apart, and a prompt from
                ' the fifth failure on.
                Dim mustRetry As Boolean = True
                Dim retryCount As Integer = 0
                While (mustRetry)
                    Try
                        Util.CurSheet.PasteSpecial()
                        mustRetry = False
                    Catch ex As Exception
                        retryCount += 1
                        If (retryCount > 4) Then
                            If (MsgBox(msgErrorPasting, MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.OkCancel, titleFusionConfirm) = MsgBoxResult.Retry) Then
                                retryCount = 0
                            Else
                                Throw ex
                            End If
                        End If
                        Sleep(100)
                    End Try
                End While


                ' Here the cleanup goes through Util.StripSpaceReturnsFromCell. Alignment, wrap,
                ' shrink and indent are copied from the source range rather than from the target's
                ' prior values.
                Util.StripSpaceReturnsFromCell(Util.CurSheet.Range(fusRange))

                Util.CurSelection.HorizontalAlignment = oriRange.HorizontalAlignment
                Util.CurSelection.VerticalAlignment = oriRange.VerticalAlignment
                Util.CurSelection.WrapText = oriRange.WrapText
                Util.CurSelection.ShrinkToFit = oriRange.ShrinkToFit
                Util.CurSelection.AddIndent = oriRange.AddIndent
                Util.CurSelection.IndentLevel = oriRange.IndentLevel
            End If

            ' Each of the eight border positions below is copied the same way. Line style, color
            ' index and weight go from oriRange to fusDestRange only when the source has a line,
            ' so an empty source edge never clears a target edge. An error on one edge is
            ' swallowed so the rest are still tried, and both Border objects are released in each
            ' Finally.
            Dim borderFrom As Excel.Border
            Dim borderTo As Excel.Border

            borderFrom = oriRange.Borders(Excel.XlBordersIndex.xlDiagonalDown)
            borderTo = fusDestRange.Borders(Excel.XlBordersIndex.xlDiagonalDown)
            Try
                With borderFrom
                    If Not (.LineStyle = Excel.XlLineStyle.xlLineStyleNone) Then
                        borderTo.LineStyle = .LineStyle
                        borderTo.ColorIndex = .ColorIndex
                        borderTo.Weight = .Weight
                    End If
                End With
            Catch ex As Exception

            Finally
                Util.ReleaseObject(borderFrom)
                Util.ReleaseObject(borderTo)
            End Try

            borderFrom = oriRange.Borders(Excel.XlBordersIndex.xlDiagonalUp)
            borderTo = fusDestRange.Borders(Excel.XlBordersIndex.xlDiagonalUp)
            Try
                With borderFrom
                    If Not (.LineStyle = Excel.XlLineStyle.xlLineStyleNone) Then
                        borderTo.LineStyle = .LineStyle
                        borderTo.ColorIndex = .ColorIndex
                        borderTo.Weight = .Weight
                    End If
                End With
            Catch ex As Exception

            Finally
                Util.ReleaseObject(borderFrom)
                Util.ReleaseObject(borderTo)
            End Try


            borderFrom = oriRange.Borders(Excel.XlBordersIndex.xlEdgeBottom)
            borderTo = fusDestRange.Borders(Excel.XlBordersIndex.xlEdgeBottom)
            Try
                With borderFrom
                    If Not (.LineStyle = Excel.XlLineStyle.xlLineStyleNone) Then
                        borderTo.LineStyle = .LineStyle
                        borderTo.ColorIndex = .ColorIndex
                        borderTo.Weight = .Weight
                    End If
                End With
            Catch ex As Exception

            Finally
                Util.ReleaseObject(borderFrom)
                Util.ReleaseObject(borderTo)
            End Try


            borderFrom = oriRange.Borders(Excel.XlBordersIndex.xlEdgeLeft)
            borderTo = fusDestRange.Borders(Excel.XlBordersIndex.xlEdgeLeft)
            Try
                With borderFrom
                    If Not (.LineStyle = Excel.XlLineStyle.xlLineStyleNone) Then
                        borderTo.LineStyle = .LineStyle
                        borderTo.ColorIndex = .ColorIndex
                        borderTo.Weight = .Weight
                    End If
                End With
            Catch ex As Exception

            Finally
                Util.ReleaseObject(borderFrom)
                Util.ReleaseObject(borderTo)
            End Try


            borderFrom = oriRange.Borders(Excel.XlBordersIndex.xlEdgeRight)
            borderTo = fusDestRange.Borders(Excel.XlBordersIndex.xlEdgeRight)
            Try
                With borderFrom
                    If Not (.LineStyle = Excel.XlLineStyle.xlLineStyleNone) Then
                        borderTo.LineStyle = .LineStyle
                        borderTo.ColorIndex = .ColorIndex
                        borderTo.Weight = .Weight
                    End If
                End With
            Catch ex As Exception

            Finally
                Util.ReleaseObject(borderFrom)
                Util.ReleaseObject(borderTo)
            End Try


            borderFrom = oriRange.Borders(Excel.XlBordersIndex.xlEdgeTop)
            borderTo = fusDestRange.Borders(Excel.XlBordersIndex.xlEdgeTop)
            Try
                With borderFrom
                    If Not (.LineStyle = Excel.XlLineStyle.xlLineStyleNone) Then
                        borderTo.LineStyle = .LineStyle
                        borderTo.ColorIndex = .ColorIndex
                        borderTo.Weight = .Weight
                    End If
                End With
            Catch ex As Exception

            Finally
                Util.ReleaseObject(borderFrom)
                Util.ReleaseObject(borderTo)
            End Try


            borderFrom = oriRange.Borders(Excel.XlBordersIndex.xlInsideHorizontal)
            borderTo = fusDestRange.Borders(Excel.XlBordersIndex.xlInsideHorizontal)
            Try
                With borderFrom
                    If Not (.LineStyle = Excel.XlLineStyle.xlLineStyleNone) Then
                        borderTo.LineStyle = .LineStyle
                        borderTo.ColorIndex = .ColorIndex
                        borderTo.Weight = .Weight
                    End If
                End With
            Catch ex As Exception

            Finally
                Util.ReleaseObject(borderFrom)
                Util.ReleaseObject(borderTo)
            End Try


            borderFrom = oriRange.Borders(Excel.XlBordersIndex.xlInsideVertical)
            borderTo = fusDestRange.Borders(Excel.XlBordersIndex.xlInsideVertical)
            Try
                With borderFrom
                    If Not (.LineStyle = Excel.XlLineStyle.xlLineStyleNone) Then
                        borderTo.LineStyle = .LineStyle
                        borderTo.ColorIndex = .ColorIndex
                        borderTo.Weight = .Weight
                    End If
                End With
            Catch ex As Exception

            Finally
                Util.ReleaseObject(borderFrom)
                Util.ReleaseObject(borderTo)
            End Try
        Finally
            ' Runs on every exit from the Try, including the returns for an empty result and a
            ' rethrown paste error, so the Util references and both ranges are released.
            Util.ReleaseCell()
            Util.ReleaseSel()
            Util.ReleaseSheet()
            Util.ReleaseObject(oriRange)
            Util.ReleaseObject(fusDestRange)
        End Try
    End Sub

End Module
