' Exports the text of a PowerPoint presentation to a UTF-16 file, one line per text frame.
' SaveAsText first asks the Fusion server whether notes are skipped, then uses the presentation if
' it is already open or opens it without a window. It walks each slide's shapes: plain text
' frames, text frames inside groups, and table cells, where merged cells are written once. Unless
' notes are skipped, it does the same walk over each slide's notes page. It closes the
' presentation only when it opened it itself, and returns True only if the whole walk finished
' without an exception.
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices

Module Import

#Region "Public Methods"
    ''' <summary>
    ''' Returns True when every slide has been written and False when an exception is thrown after
    ''' the writer is created. Exceptions from the server call or from opening the file are not
    ''' caught here and reach the caller.
    ''' </summary>
    Public Function SaveAsText(ByVal sourceFileName As String, ByVal targetFileName As String) As Boolean
        Dim i As Integer
        Dim canRead As Boolean
        Dim closeFlag As Boolean
        Dim oSlide As Slide
        Dim runningSlideText As StreamWriter
        Dim curText As String
        Dim curGroupItemNo As Integer
        Dim csTable As Table
        Dim r1 As Integer
        Dim c1 As Integer
        Dim r2 As Integer
        Dim c2 As Integer
        Dim isJoinedToPrevCell As Boolean
        Dim curCell As Cell
        Dim prevCell As Cell
        Dim presentationList As Presentations
        ' Its own reference and flags, and the server reference put back, so an export leaves the
        ' pair being translated and the add-in's translation state as they are.
        Dim sourcePP As Presentation
        Dim isNotes, skipNotes As Boolean
        Dim keptServer As Object = FusionServer

        'find out if the option skip notes is turned on
        skipNotes = False
        FusionServer = GetFusionServerNoCreate()
        FusionServer.GetPPTSkipNotes(skipNotes)
        FusionServer = keptServer

        ' A presentation that is already open is reused and closeFlag stays False, so the user's
        ' open copy is never closed by the export.
        sourcePP = GetPresentation(sourceFileName)
        presentationList = CurApp.Presentations
        Try
            If sourcePP Is Nothing Then
                sourcePP = presentationList.Open(sourceFileName, WithWindow:=MsoTriState.msoFalse)
                closeFlag = True
            End If
        Finally
            ' The collection reference is released even when Open throws.
            ReleaseObject(presentationList)
        End Try

        ' The target file is overwritten and written as UTF-16 (Encoding.Unicode). A writer that
        ' cannot be created fails the export like any other error below.
        Try
            runningSlideText = New StreamWriter(targetFileName, False, Encoding.Unicode)
            For Each oSlide In sourcePP.Slides
                ' Shapes are indexed from 1. Each shape is handled by the first branch that
                ' matches: text frame, then group, then table. A shape with a text frame never
                ' reaches the table branch.
                For i = 1 To oSlide.Shapes.Count
                    If oSlide.Shapes.Item(i).HasTextFrame Then
                        If oSlide.Shapes.Item(i).TextFrame.HasText Then
                            curText = oSlide.Shapes.Item(i).TextFrame.TextRange.Text
                            runningSlideText.WriteLine(curText)
                        End If
                    ElseIf oSlide.Shapes.Item(i).Type = MsoShapeType.msoGroup Then
                        ' Each group item is tested only for its own text frame, so an item
                        ' without one writes nothing.
                        For curGroupItemNo = 1 To oSlide.Shapes.Item(i).GroupItems.Count
                            If oSlide.Shapes.Item(i).GroupItems(curGroupItemNo).HasTextFrame Then
                                If oSlide.Shapes.Item(i).GroupItems(curGroupItemNo).TextFrame.HasText Then
                                    curText = oSlide.Shapes.Item(i).GroupItems(curGroupItemNo).TextFrame.TextRange.Text
                                    runningSlideText.WriteLine(curText)
                                End If
                            End If
                        Next
                    ElseIf oSlide.Shapes.Item(i).Type = MsoShapeType.msoTable Or oSlide.Shapes.Item(i).HasTable Then
                        csTable = oSlide.Shapes.Item(i).Table
                        ' r2 and c2 hold the last cell in this table that had text. Zero means no
                        ' such cell has been seen yet.
                        r2 = 0
                        c2 = 0
                        For r1 = 1 To csTable.Rows.Count
                            For c1 = 1 To csTable.Columns.Count
                                If (csTable.Cell(r1, c1).Shape.TextFrame.HasText) Then
                                    ' A cell counts as part of a merge when its Shape is the same
                                    ' object as the previous text cell's Shape or the Shape of the
                                    ' cell directly above. For example, if (1,1) and (1,2) are
                                    ' merged, then at (1,2) the previous text cell is (1,1), the
                                    ' Shapes match, and the text is not written again. If (1,1)
                                    ' and (2,1) are merged, then at (2,1) the previous cell (1,3)
                                    ' differs, but the cell above, (1,1), matches.
                                    If (r2 = 0 Or c2 = 0) Then
                                        isJoinedToPrevCell = False
                                    Else
                                        curCell = csTable.Cell(r1, c1)
                                        prevCell = csTable.Cell(r2, c2)
                                        If (curCell.Shape Is prevCell.Shape) Then
                                            isJoinedToPrevCell = True
                                        Else
                                            If (r1 > 1) Then
                                                prevCell = csTable.Cell(r1 - 1, c1)
                                                If (curCell.Shape Is prevCell.Shape) Then
                                                    isJoinedToPrevCell = True
                                                Else
                                                    isJoinedToPrevCell = False
                                                End If
                                            Else
                                                isJoinedToPrevCell = False
                                            End If
                                        End If
                                    End If

                                    ' The position is updated even for joined cells, so in a
                                    ' three-cell horizontal merge each cell is compared with its
                                    ' left neighbour and only the first one is written.
                                    r2 = r1
                                    c2 = c1
                                    If Not (isJoinedToPrevCell) Then
                                        curText = csTable.Cell(r1, c1).Shape.TextFrame.TextRange.Text
                                        runningSlideText.WriteLine(curText)
                                    End If
                                End If
                            Next
                        Next
                    End If
                Next
                ' Not binds before And, and And evaluates both sides, so HasNotes is called even
                ' when notes are skipped. Only the first notes page is read.
                If Not skipNotes And HasNotes(oSlide) Then
                    isNotes = True
                    With oSlide.NotesPage(1)
                        For i = 1 To .Shapes.Count
                            If .Shapes.Item(i).HasTextFrame Then
                                If .Shapes.Item(i).TextFrame.HasText Then
                                    curText = .Shapes.Item(i).TextFrame.TextRange.Text
                                    runningSlideText.WriteLine(curText)
                                End If
                            ElseIf .Shapes.Item(i).Type = MsoShapeType.msoGroup Then
                                For curGroupItemNo = 1 To .Shapes.Item(i).GroupItems.Count
                                    If .Shapes.Item(i).GroupItems(curGroupItemNo).HasTextFrame Then
                                        If .Shapes.Item(i).GroupItems(curGroupItemNo).TextFrame.HasText Then
                                            curText = .Shapes.Item(i).GroupItems(curGroupItemNo).TextFrame.TextRange.Text
                                            runningSlideText.WriteLine(curText)
                                        End If
                                    End If
                                Next
                            ' Unlike the slide walk, notes tables are recognised by HasTable
                            ' alone. The merge handling below matches the slide version step for
                            ' step.
                            ElseIf .Shapes.Item(i).HasTable Then
                                csTable = .Shapes.Item(i).Table
                                r2 = 0
                                c2 = 0
                                For r1 = 1 To csTable.Rows.Count
                                    For c1 = 1 To csTable.Columns.Count
                                        If (csTable.Cell(r1, c1).Shape.TextFrame.HasText) Then
                                            If (r2 = 0 Or c2 = 0) Then
                                                isJoinedToPrevCell = False
                                            Else
                                                curCell = csTable.Cell(r1, c1)
                                                prevCell = csTable.Cell(r2, c2)
                                                If (curCell.Shape Is prevCell.Shape) Then
                                                    isJoinedToPrevCell = True
                                                Else
                                                    If (r1 > 1) Then
                                                        prevCell = csTable.Cell(r1 - 1, c1)
                                                        If (curCell.Shape Is prevCell.Shape) Then
                                                            isJoinedToPrevCell = True
                                                        Else
                                                            isJoinedToPrevCell = False
                                                        End If
                                                    Else
                                                        isJoinedToPrevCell = False
                                                    End If
                                                End If
                                            End If

                                            r2 = r1
                                            c2 = c1
                                            If Not (isJoinedToPrevCell) Then
                                                curText = csTable.Cell(r1, c1).Shape.TextFrame.TextRange.Text
                                                runningSlideText.WriteLine(curText)
                                            End If
                                        End If
                                    Next
                                Next
                            End If
                        Next
                    End With
                End If
            Next
            ' The presentation is closed before success is recorded, so an exception while closing
            ' is caught below and the export returns False.
            If closeFlag Then sourcePP.Close()
            canRead = True
        Catch ex As Exception
            ' On failure the presentation is closed only if this method opened it. The target file
            ' keeps whatever lines were written before the error.
            If closeFlag Then sourcePP.Close()
            canRead = False
        Finally
            ' Closing the writer flushes the buffered lines. It is Nothing when the constructor
            ' itself failed.
            If Not runningSlideText Is Nothing Then runningSlideText.Close()
            ' The reference is released on every path, including after Close.
            ReleaseObject(sourcePP)
        End Try
        Return canRead
    End Function

#End Region


End Module
