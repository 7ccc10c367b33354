' Finds translation units marked by wildcard tags, such as {0>source<}0{>target<0}, in every story
' of the active Word document. DoFixDocument walks each story and hands each match to
' SelectionIsOpenedSegment, which stretches the selection to the paragraph or cell end and checks
' each tag. On success it bookmarks the unit, source and target as otTU, otSource and otTarget,
' and then Main.DoCloseSegmentAndCollapse runs. Bookmarks are cleared before and after the scan.
Imports Microsoft.Office.Interop

Public Module FixDocument

  ''' <summary>
  ''' Each pattern allows a one- to three-digit number: open {12&gt;, middle &lt;}12{&gt;, close
  ''' &lt;12}.
  ''' </summary>
  Private Const fixOpenTag As String = "\{[0-9]{1,3}\>"
  Private Const fixMiddleTag As String = "\<\}[0-9]{1,3}\{\>"
  Private Const fixCloseTag As String = "\<[0-9]{1,3}\}"

  ''' <summary>
  ''' Searches from the shared Util.CurSelection, so a hit moves that selection onto the match, and
  ''' callers read the match from it.
  ''' </summary>
  Public Function FindWildCard(ByVal aText As String, Optional ByVal aReplaceText As String = "") As Boolean
    Util.ClearSelectionFind(Util.CurSelection)
    With Util.CurSelection.Find
      .Text = aText
      .MatchWildcards = True
      If aReplaceText <> "" Then
        .Execute(ReplaceWith:=aReplaceText)
      Else
        .Execute()
      End If
    End With
    Return Util.CurSelection.Find.Found
  End Function

  Public Sub MoveSelectionUntil(ByRef aSelection As Word.Selection, ByVal aSet As String, ByVal aStopSet As String)
    Dim aRange As Word.Range = aSelection.Range.Duplicate
    Dim posEnd As Integer
    Try
      Do
        posEnd = aRange.End
        ' Grows the end one character at a time until InSet accepts the last character against
        ' both sets, or until MoveEnd stops advancing at the story end.
        If Not InSet(aRange.Characters.Last.Text, aSet & aStopSet) Then
          aRange.MoveEnd(Word.WdUnits.wdCharacter, 1)
          If posEnd <> aRange.End Then
            Continue Do
          End If
        End If
        Exit Do
      Loop
      Do
        posEnd = aRange.End
        ' Backs off while the last character equals aStopSet as a whole, which for vbCr plus
        ' ChrW(7) is Word's single end-of-cell character.
        If aRange.Characters.Last.Text = aStopSet Then
          aRange.MoveEnd(Word.WdUnits.wdCharacter, -1)
          If posEnd <> aRange.End Then
            Continue Do
          End If
        End If
        Exit Do
      Loop
      ' Only the end moves, and the selection's start is kept.
      aSelection.End = aRange.End
    Finally
      ReleaseObject(aRange)
    End Try
  End Sub

  ''' <summary>
  ''' Returns True only when the open, middle and close tag checks all pass, and bookmarks the unit
  ''' only then.
  ''' </summary>
  Public Function SelectionIsOpenedSegment() As Boolean
    Dim closeToken As Boolean
    Dim middleToken As Boolean
    Dim openToken As Boolean
    Dim aOpenRange As Word.Range = Nothing
    Dim aCloseRange As Word.Range = Nothing
    Dim aMiddleRange As Word.Range = Nothing
    Dim aFullRange As Word.Range = Nothing
    Dim allTagsFound As Boolean
    Dim workRange As Word.Range
    Dim aSourceRange As Word.Range = Nothing
    Dim aTargetRange As Word.Range = Nothing
    GetCurSelection()
    Try
      ' Reaches the paragraph mark, or stops at a cell end, so patterns ending in ^13 can match.
      MoveSelectionUntil(Util.CurSelection, vbCr & vbCr & vbLf, vbCr & ChrW(7))
      workRange = CurSelection.Range.Duplicate
      Try
        If FindWildCard("\{[0-9]{1,3}\>*(^13)") Then
          If Not FindWildCard(fixMiddleTag) Then
            openToken = FindWildCard("(\{[0-9]{1,3}\>)(*)(^13)", "\1\3")
            aOpenRange = CurSelection.Range.Duplicate
          End If
        End If
        ' Each tag search restarts from workRange because a successful find leaves the selection
        ' on its match.
        workRange.Select()
        GetCurSelection()
        If FindWildCard("\<\}[0-9]{1,3}\{\>*(^13)") Then
          If Not FindWildCard(fixCloseTag) Then
            middleToken = FindWildCard("(\<\}[0-9]{1,3}\{\>)(*)(^13)", "\1\3")
            aMiddleRange = CurSelection.Range.Duplicate
          End If
        End If
        ReleaseSelection()
        workRange.Select()
        GetCurSelection()
        If FindWildCard("\<[0-9]{1,3}\}*(^13)") Then
          If Not FindWildCard(fixMiddleTag) Then
            closeToken = FindWildCard("(\<[0-9]{1,3}\})(*)(^13)", "\1\3")
            aCloseRange = CurSelection.Range.Duplicate
          End If
        End If
        ReleaseSelection()
        allTagsFound = openToken And middleToken And closeToken
        GetCurSelection()
        Try
          If allTagsFound Then
            CurSelection.Start = aOpenRange.Start
            CurSelection.End = aCloseRange.End
            aFullRange = CurSelection.Range.Duplicate
            aSourceRange = aOpenRange.Duplicate
            aTargetRange = aMiddleRange.Duplicate
            ' Source and target exclude the tags themselves, so in {0>a<}0{>b<0} the source is a
            ' and the target is b.
            aSourceRange.Start = aOpenRange.End
            aSourceRange.End = aMiddleRange.Start
            aTargetRange.Start = aMiddleRange.End
            aTargetRange.End = aCloseRange.Start
            CurDocument.Bookmarks.Add("otTU", aFullRange)
            CurDocument.Bookmarks.Add("otSource", aSourceRange)
            CurDocument.Bookmarks.Add("otTarget", aTargetRange)
          End If
        Finally
          ReleaseSelection()
        End Try
      Finally
        ReleaseObject(workRange)
        ReleaseObject(aOpenRange)
        ReleaseObject(aMiddleRange)
        ReleaseObject(aCloseRange)
        ReleaseObject(aFullRange)
        ReleaseObject(aSourceRange)
        ReleaseObject(aTargetRange)
      End Try
      Return allTagsFound
    Finally
      ReleaseSelection()
    End Try
  End Function

  ''' <summary>
  ''' Returns how many units went to Main.DoCloseSegmentAndCollapse, or zero when none qualify.
  ''' </summary>
  Public Function DoFixDocument() As Integer
    GetCurDocument()
    GetCurSelection()
    Try
      With CurSelection
        Dim result As Integer = 0
        ' The menu button comes here directly: the tag styles the closing applies must exist.
        Styles.AddTagStyles(CurDocument)
        Main.DeleteBookmarks()
        ' StoryRanges yields only the first range of each story type, so NextStoryRange follows
        ' the linked ranges until Nothing.
        For Each aStoryRange As Word.Range In CurDocument.StoryRanges
          Do While aStoryRange IsNot Nothing
            aStoryRange.Select()
            CurSelection.Collapse(Word.WdCollapseDirection.wdCollapseStart)
            Dim foundSegment As Boolean
            Dim anEndSegment As Word.Range
            Dim startPosition As Integer
            Do
              ' Matches a whole unit whose close tag is numbered 0.
              If FindWildCard(fixOpenTag & "*" & fixMiddleTag & "*" & "\<0\}") Then
                anEndSegment = CurSelection.Range.Duplicate
                foundSegment = True
                If SelectionIsOpenedSegment() Then
                  result = result + 1
                  Main.DoCloseSegmentAndCollapse(True, False)
                End If
                ' Returns to the matched unit, since the check and the closing both move the
                ' selection.
                anEndSegment.Select()
                ReleaseObject(anEndSegment)
                startPosition = CurSelection.Start
                ' Steps one character past the match so the next find skips it, and a start that
                ' can't move ends this story's loop instead of rematching forever.
                CurSelection.Start = CurSelection.Start + 1
                CurSelection.Collapse(Word.WdCollapseDirection.wdCollapseStart)
                If startPosition = CurSelection.Start Then foundSegment = False
              Else
                foundSegment = False
              End If
            Loop While foundSegment
            aStoryRange = aStoryRange.NextStoryRange
          Loop
        Next
        ' Clears the bookmarks the last closed unit left behind.
        Main.DeleteBookmarks()
        .Select()
        Return result
      End With
    Finally
      ReleaseSelection()
      ReleaseDocument()
    End Try
  End Function

End Module
