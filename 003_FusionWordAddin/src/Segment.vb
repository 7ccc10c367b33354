' Splits Word text into sentence segments and carries footnotes, fields, inline shapes and
' numbered object tags between a source segment and its target. GetSegmentationOptions loads
' delimiter rules, abbreviations and ordinal-number settings from FusionServer into parallel
' module-level arrays. EndOfSentence reads those arrays while Parse scans backward and forward
' from a position to find the sentence around it. Parse first asks ParseTags whether the position
' lies in an already tagged unit, and scans delimiters only when it does not; it then skips ranges
' that touch fields and asks the server whether the result is a valid segment.
' GetSegmentationOptions must have filled the arrays before a delimiter reaches EndOfSentence,
' because they are indexed by the position IsDelimiter returns.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word.WdUnits
Imports Microsoft.Office.Interop.Word.WdCollapseDirection

Partial Public Module Segment
    ''' <summary>
    ''' One character per delimiter. All the Delim* arrays below are parallel to it:
    ''' GetSegmentationOptions sizes them together and fills them by the same index.
    ''' </summary>
    Dim DelimiterList() As String
    ''' <summary>
    ''' When set, the delimiter ends a sentence only if a space or paragraph-type character follows
    ''' it and its extension characters (see ExtendsDelimiter's needSpace).
    ''' </summary>
    Dim DelimiterSpace() As Boolean
    ''' <summary>
    ''' When set, a word before this delimiter that appears in AbvList keeps the sentence open.
    ''' </summary>
    Dim DelimiterAbbrev() As Boolean
    ''' <summary>
    ''' The four exception flags keep the sentence open when the next non-space character after the
    ''' delimiter is uppercase, lowercase, a symbol or a number, respectively.
    ''' </summary>
    Dim DelimExceptUpper() As Boolean
    Dim DelimExceptLower() As Boolean
    Dim DelimExceptSymbol() As Boolean
    Dim DelimExceptNumber() As Boolean
    ''' <summary>
    ''' Characters that may directly follow the delimiter and still belong to the ending sentence;
    ''' vbCr is stripped from them when they are loaded.
    ''' </summary>
    Dim DelimiterExtendChars() As String
    ''' <summary>
    ''' Abbreviations, one per vbCr-separated line of the server string; IsAbbreviation compares
    ''' them ignoring case.
    ''' </summary>
    Dim AbvList() As String
    ''' <summary>
    ''' Read by EndOfSentence: OrdinalNumbers makes a number before a delimiter keep the sentence
    ''' open, and ExceptRange lets numbers from StartRange to EndRange end it anyway.
    ''' </summary>
    Dim OrdinalNumbers As Boolean, ExceptRange As Boolean
    Dim StartRange As Integer, EndRange As Integer
    Dim IgnoreDots As Boolean, WithoutLetters As Boolean, NumbersOnly As Boolean
    Dim DelimiterCount As Integer, AbvCount As Integer
    Public SourceLang As Integer, TargetLang As Integer
    ''' <summary>
    ''' Word wildcard patterns, where the backslash makes a brace or angle bracket literal: OpenTag
    ''' finds "{0&gt;", MiddleTag finds "&lt;}" then any text then "{&gt;", and CloseTag finds
    ''' "&lt;0}". The Alt forms are plain text, not patterns.
    ''' </summary>
    Public Const OpenTag As String = "\{0\>"
    Public Const OpenTagAlt As String = "{0\"
    Public Const MiddleTag As String = "\<\}*\{\>"
    Public Const CloseTag As String = "\<0\}"
    Public Const CloseTagAlt As String = "<0}"
    Private Const AllowIgnoreDots As Boolean = False
    ''' <summary>
    ''' Matches one whole tagged unit, from its open tag through the middle tag to its close tag.
    ''' </summary>
    Public Const AllTags As String = "\{0\>*\<\}*\{\>*\<0\}"

    '/* CType values */
    Public Const CT_CTYPE1 As Integer = &H1
    Public Const CT_CTYPE2 As Integer = &H2
    Public Const CT_CTYPE3 As Integer = &H4

    '/* CT_CTYPE1 flags */
    Public Const C1_UPPER As Integer = &H1             'Uppercase
    Public Const C1_LOWER As Integer = &H2             'Lowercase
    Public Const C1_DIGIT As Integer = &H4             'Decimal digits
    Public Const C1_SPACE As Integer = &H8             'Space characters
    Public Const C1_PUNCT As Integer = &H10            'Punctuation
    Public Const C1_CNTRL As Integer = &H20            'Control characters
    Public Const C1_BLANK As Integer = &H40            'Blank characters
    Public Const C1_XDIGIT As Integer = &H80           'Hexadecimal digits
    Public Const C1_ALPHA As Integer = &H100           'Any linguistic character
    Public Const C1_DEFINED As Integer = &H200         'A defined character, but not one of the other C1_* types

    '/* CT_CTYPE2 flags */
    Public Const C2_LEFTTORIGHT As Integer = &H1           'Left to right
    Public Const C2_RIGHTTOLEFT As Integer = &H2           'Right to left
    Public Const C2_EUROPENUMBER As Integer = &H3          'European number, digit
    Public Const C2_EUROPESEPARATOR As Integer = &H4       'European numeric separator
    Public Const C2_EUROPETERMINATOR As Integer = &H5      'European numeric terminator
    Public Const C2_ARABICNUMBER As Integer = &H6          'Arabic number
    Public Const C2_COMMONSEPARATOR As Integer = &H7       'Common numeric separator
    Public Const C2_BLOCKSEPARATOR As Integer = &H8        'Block separator
    Public Const C2_SEGMENTSEPARATOR As Integer = &H9      'Segment separator
    Public Const C2_WHITESPACE As Integer = &HA            'White space
    Public Const C2_OTHERNEUTRAL As Integer = &HB          'Other neutrals
    Public Const C2_NOTAPPLICABLE As Integer = &H0         'No implicit directionality

    '/* CT_CTYPE3 flags */
    Public Const C3_NONSPACING As Integer = &H1        'Nonspacing character
    Public Const C3_DIACRITIC As Integer = &H2         'Diacritic
    Public Const C3_VOWELMARK As Integer = &H4         'Vowel mark
    Public Const C3_SYMBOL As Integer = &H8            'Symbols
    Public Const C3_KATAKANA As Integer = &H10         'Katakana character
    Public Const C3_HIRAGANA As Integer = &H20         'Hiragana character
    Public Const C3_HALFWIDTH As Integer = &H40        'Half width
    Public Const C3_FULLWIDTH As Integer = &H80        'Full width
    Public Const C3_IDEOGRAPH As Integer = &H100       'Ideographic
    Public Const C3_KASHIDA As Integer = &H200         'Arabic kashida character
    Public Const C3_LEXICAL As Integer = &H400         'Lexical character
    Public Const C3_ALPHA As Integer = &H8000          'Any linguistic character
    Public Const C3_HIGHSURROGATE As Integer = &H800   'High surrogate code unit
    Public Const C3_LOWSURROGATE As Integer = &H1000   'Low surrogate code unit
    Public Const C3_NOTAPPLICABLE As Integer = &H0     'Not applicable

    ''' <summary>
    ''' Kernel32 character classification: fills lpCharType with the flags of the selected CT_*
    ''' family for each character of the source string.
    ''' </summary>
    Declare Function GetStringTypeW Lib "kernel32" (ByVal dwInfoType As Integer, _
        ByVal lpSrcStr As Integer, ByVal cchSrc As Integer, ByRef lpCharType As Integer) As Integer


#Region "Low Level Functions - Used for language specific functionality in the rest of the module"

    ''' <summary>
    ''' Linear scan of AbvList ignoring case; returns True on the first match and False when nothing
    ''' matches.
    ''' </summary>
    Public Function IsAbbreviation(ByVal St As String) As Boolean
        Dim i As Integer
        IsAbbreviation = False
        For i = LBound(AbvList) To UBound(AbvList)
            If StrComp(St, AbvList(i), vbTextCompare) = 0 Then
                IsAbbreviation = True
                Exit For
            End If
        Next i
    End Function

    ''' <summary>
    ''' On a match delIdx receives the delimiter's index, which EndOfSentence uses to read the
    ''' parallel flag arrays; on no match delIdx is left untouched and the result is False.
    ''' </summary>
    Public Function IsDelimiter(ByVal St As String, ByRef delIdx As Integer) As Boolean
        Dim i As Integer

        ' Reading the bounds of a never-filled or erased DelimiterList raises; the handler
        ' substitutes the empty span 0 to -1 so the loop runs zero times.
        On Error GoTo DelimCheckErrors
        Dim lowerBound As Integer, upperBound As Integer
        lowerBound = LBound(DelimiterList)
        upperBound = UBound(DelimiterList)
        ' Switches the handler off again so that only the bounds reading is covered by it.
        On Error GoTo 0
CheckDelimiters:
        For i = lowerBound To upperBound
            If StrComp(St, DelimiterList(i), vbTextCompare) = 0 Then
                delIdx = i
                IsDelimiter = True
                Exit Function
            End If
        Next i
        Exit Function
DelimCheckErrors:
        lowerBound = 0
        upperBound = -1
        Resume CheckDelimiters
    End Function

#End Region

    ''' <summary>
    ''' Reloads all segmentation rules for the language LCID. Each vbLf-separated delimiter entry,
    ''' after dropping a leading and a trailing tab, is read by position: one skipped character, the
    ''' delimiter, six flag characters ("1" means True), one skipped character, the extension
    ''' characters, one trailing character. For "x.110000|ab|" this gives delimiter ".", Space and
    ''' Abbrev True, all four exception flags False, and extension characters "ab".
    ''' </summary>
    Public Sub GetSegmentationOptions(ByVal LCID As Integer)
        Dim DList() As String, St As String
        Dim i As Integer
        Dim ao As String = "", del As String = ""
        ' Clears the previous language's arrays first so that stale entries cannot survive a
        ' shorter list.
        Erase DelimiterList
        Erase DelimiterSpace
        Erase DelimiterAbbrev
        Erase DelimiterExtendChars
        Erase AbvList
        FusionServer = GetFusionServerNoCreate()

        ' The server fills the abbreviation and delimiter strings and the numeric and flag options
        ' by reference; TargetLang is filled here too.
        FusionServer.GetSegmentationOptions(LCID, ao, del, OrdinalNumbers, ExceptRange, StartRange, EndRange, _
                                            IgnoreDots, WithoutLetters, NumbersOnly, TargetLang)

        ' Abbreviations are split on vbCr but delimiters on vbLf, which is why any vbCr left in an
        ' entry is removed from the extension characters further down.
        AbvList = Split(ao, vbCr, , vbTextCompare)
        DList = Split(del, vbLf, , vbTextCompare)
        If UBound(DList) > -1 Then
            ReDim DelimiterList(UBound(DList)), DelimiterSpace(UBound(DList)), DelimiterAbbrev(UBound(DList))
            ReDim DelimExceptUpper(UBound(DList)), DelimExceptLower(UBound(DList)), DelimExceptSymbol(UBound(DList)), DelimExceptNumber(UBound(DList))
            ReDim DelimiterExtendChars(UBound(DList))
            For i = 0 To UBound(DList)
                St = DList(i)
                ' Drops one leading tab and then one trailing tab, if present, before the
                ' positional reading starts.
                If Asc(St) = Asc(vbTab) Then St = Right(St, Len(St) - 1)
                If Asc(Right(St, 1)) = Asc(vbTab) Then St = Left(St, Len(St) - 1)
                ' Skips the entry's first character; the delimiter is the character after it.
                St = Right(St, Len(St) - 1)

                DelimiterList(i) = Left(St, 1)
                St = Right(St, Len(St) - 1)
                If Left(St, 1) = "1" Then DelimiterSpace(i) = True Else DelimiterSpace(i) = False
                St = Right(St, Len(St) - 1)
                If Left(St, 1) = "1" Then DelimiterAbbrev(i) = True Else DelimiterAbbrev(i) = False

                St = Right(St, Len(St) - 1)
                If Left(St, 1) = "1" Then DelimExceptUpper(i) = True Else DelimExceptUpper(i) = False
                St = Right(St, Len(St) - 1)
                If Left(St, 1) = "1" Then DelimExceptLower(i) = True Else DelimExceptLower(i) = False
                St = Right(St, Len(St) - 1)
                If Left(St, 1) = "1" Then DelimExceptSymbol(i) = True Else DelimExceptSymbol(i) = False
                St = Right(St, Len(St) - 1)
                If Left(St, 1) = "1" Then DelimExceptNumber(i) = True Else DelimExceptNumber(i) = False

                ' Drops the last flag character together with the separator that follows it,
                ' leaving the extension characters plus one trailing character.
                St = Right(St, Len(St) - 2)
                ' Removes that trailing character.
                St = Left(St, Len(St) - 1)
                St = Replace(St, vbCr, "", , , vbTextCompare)
                DelimiterExtendChars(i) = St
            Next
        End If
    End Sub

    ''' <summary>
    ''' The server decides validity on the segment's text with field codes included; any exception,
    ''' including a missing server, yields False.
    ''' </summary>
    Public Function IsSegmentValid(ByVal aRange As Word.Range) As Boolean
        Try
            FusionServer = GetFusionServerNoCreate()
            IsSegmentValid = FusionServer.IsSegmentValid(RangeToFusion(aRange))
        Catch
            IsSegmentValid = False
        End Try
    End Function

    'Purpose: Move as many units as possible and determine if the range actually moved
    Public Function CanMove(ByRef aRange As Word.Range, ByVal aUnit As Integer, ByVal Count As Integer) As Boolean
        Dim NewStart As Integer
        NewStart = aRange.Start
        aRange.Move(aUnit, Count)
        ' Comparing Start catches both a refused move and a move of zero units; aRange is ByRef
        ' and stays where Move put it, and callers step through text this way.
        CanMove = (aRange.Start <> NewStart)
    End Function

    'Purpose: Return True if the Range begins a Paragraph
    Public Function BeginsParagraph(ByVal aRange As Word.Range) As Boolean
        ' Any failure under Resume Next leaves the function's default False.
        Dim bRange As Word.Range
        On Error Resume Next
        bRange = aRange.Paragraphs.First.Range.Duplicate
        ' Leading spaces of the paragraph are skipped, so a range starting just after indenting
        ' spaces still counts as beginning the paragraph.
        bRange.MoveStartWhile(" ")
        BeginsParagraph = (aRange.Start = bRange.Start)
    End Function

    'Purpose: Check if the first char of range is a space or a paragraph sign
    'Since a cell or a table beginning with a vbTab are both considered paragraphs... we'll account for this on the calling function
    'Return: True, if it is an end of Paragraph or a space
    Public Function EndsParagraphOrSpace(ByVal aRange As Word.Range) As Boolean
        Dim aClone As Word.Range
        On Error Resume Next
        aClone = aRange.Duplicate
        ' Steps one character on and tests the first character there against carriage return, line
        ' feed, space, tab, vertical tab, form feed, non-breaking space Chr(160) and Chr(14).
        aClone.Move(Unit:=wdCharacter, Count:=1)
        EndsParagraphOrSpace = (InStr(vbCr & vbLf & vbCrLf & " " & vbTab & Chr(11) & Chr(160) & Chr(12) & Chr(14), aClone.Characters.First.Text) <> 0)
    End Function

    'Purpose: Look for any special chars immediately following a delimiter (extendChars). After return aRange will be a clone of what it was when entered =)
    'Return: Count of found chars; -1 if aRange did not end with one of extChars and SpaceEnds is required
    Public Function ExtendsDelimiter(ByVal aRange As Word.Range, ByVal extChars As String, ByVal needSpace As Boolean) As Integer
        Dim newRange As Word.Range
        ExtendsDelimiter = 0
        ' Works on a duplicate so the caller's range is left in place.
        newRange = aRange.Duplicate
        newRange.Move(Unit:=wdCharacter, Count:=1)
        ' Counts consecutive extension characters after the delimiter, comparing
        ' case-insensitively. Example: delimiter at 10, extChars ")", text ")" at 11 and a space
        ' at 12: the count becomes 1 and the loop stops on the space.
        Do While InStr(1, extChars, newRange.Characters.First.Text, vbTextCompare) <> 0
            ExtendsDelimiter = ExtendsDelimiter + 1
            newRange.Move(wdCharacter, 1)
        Loop
        ' Steps back one so that EndsParagraphOrSpace, which itself moves one character on, tests
        ' the first character after the delimiter and its extensions: position 12 in the example,
        ' a space, so 1 is returned.
        newRange.Move(wdCharacter, -1)
        ' When the delimiter needs a following space and none is there, -1 tells EndOfSentence
        ' that this delimiter does not end the sentence.
        If needSpace Then If Not EndsParagraphOrSpace(newRange) Then ExtendsDelimiter = -1
    End Function

    'Returns the next char (expands to next character) that is not a space... I guess is not paratextual delimiter either?
    'Created on October 16, 2009
    Public Function GetNextNonSpaceChar(ByVal aRange As Word.Range) As Word.Range
        Dim res As Word.Range = Nothing
        Dim cloneRange As Word.Range = aRange.Duplicate

        ' The first step skips the character at aRange's own position, so from a delimiter the
        ' search starts with the character after it; returns Nothing when the story ends first.
        Do Until cloneRange.Move(Unit:=wdCharacter, Count:=1) = 0
            ' IsWhiteSpace uses Char.IsSeparator, which treats space and non-breaking space as
            ' skippable but not tab, carriage return or line feed.
            If Not IsWhiteSpace(cloneRange.Characters.Item(1).Text) Then
                res = cloneRange
                Exit Do
            End If
        Loop

        Return res
    End Function

    'Purpose: Determine if a Delimiter  is not an abbreviation
    'NOTE: Search from the delimiter back to aRange start, Abbreviation must terminate in a space
    'Created on October 16, 2009
    Public Function EndOfSentence(ByVal aSt As String, ByVal aRange As Word.Range, ByRef Extended As Integer) As Boolean
        Dim delimiterIdx As Integer
        Dim cloneRange As Word.Range = Nothing, nextNonSpaceChar As Word.Range
        Dim endNo As Integer, startNo As Integer
        Dim inField As Boolean
        Dim inAbbr As String = ""
        Dim numb As Integer
        ' Paragraph, line, page and Chr(14) break characters end a sentence unconditionally unless
        ' they lie inside a field; any other character that is not a delimiter gives False at
        ' once.
        If aSt = vbCr Or aSt = vbCrLf Or aSt = vbVerticalTab Or aSt = vbFormFeed Or aSt = Chr(14) Then
            inField = RangeInField(aRange, startNo, endNo)
            If inField Then GoTo ContinueSearch Else GoTo NextSentence
        ElseIf IsDelimiter(aSt, delimiterIdx) Then
            ' A delimiter inside a field never ends a sentence.
            inField = RangeInField(aRange, startNo, endNo)
            If inField Then GoTo ContinueSearch
        Else
            Exit Function
        End If

        'Prepare for next cases
        cloneRange = aRange.Duplicate
        ' Steps back one character and expands to the word, so inAbbr is the word in front of the
        ' delimiter.
        cloneRange.Move(wdCharacter, -1)
        cloneRange.Expand(wdWord)
        inAbbr = cloneRange.Text

        ' The abbreviation test applies only when this delimiter has its abbreviation flag; an
        ' abbreviation found inside a field falls through to the later checks instead.
        If DelimiterAbbrev(delimiterIdx) AndAlso IsAbbreviation(inAbbr) Then
            If Not RangeInField(cloneRange, startNo, endNo) Then GoTo ContinueSearch
        End If

        ' A number before the delimiter keeps the sentence open. With ExceptRange, StartRange 1000
        ' and EndRange 2999: "2009." may still end the sentence, while "5." does not.
        If OrdinalNumbers Then
            If IsNumeric(inAbbr) Then
                If Not RangeInField(cloneRange, startNo, endNo) Then
                    If ExceptRange Then
                        numb = CLng(inAbbr)
                        If numb < StartRange Or numb > EndRange Then
                            GoTo ContinueSearch
                        End If
                    Else
                        GoTo ContinueSearch
                    End If
                End If
            End If
        End If

        ' The character after the delimiter decides the four exception flags; with none found (end
        ' of story) the exceptions are not checked.
        nextNonSpaceChar = GetNextNonSpaceChar(aRange)

        Try
            If Not nextNonSpaceChar Is Nothing Then
                ' And is not short-circuiting, so the character test runs even when the flag is
                ' False.
                If DelimExceptUpper(delimiterIdx) And IsUppercase(nextNonSpaceChar.Characters.Item(1).Text) Then
                    GoTo ContinueSearch
                ElseIf DelimExceptLower(delimiterIdx) And IsLowercase(nextNonSpaceChar.Characters.Item(1).Text) Then
                    GoTo ContinueSearch
                ElseIf DelimExceptNumber(delimiterIdx) And IsDigit(nextNonSpaceChar.Characters.Item(1).Text) Then
                    GoTo ContinueSearch
                ElseIf DelimExceptSymbol(delimiterIdx) And IsSymbol(nextNonSpaceChar.Characters.Item(1).Text) Then
                    GoTo ContinueSearch
                End If
            End If
        Finally
            ' Finally runs even when a GoTo leaves the Try block, so the returned range is always
            ' released.
            Util.ReleaseObject(nextNonSpaceChar)
        End Try

        ' Extended is assigned only on this path; a count of extension characters lets Parse
        ' include them in the sentence, while -1 falls through to ContinueSearch and the result
        ' stays False.
        Extended = ExtendsDelimiter(aRange, DelimiterExtendChars(delimiterIdx), DelimiterSpace(delimiterIdx))
        If Extended <> -1 Then GoTo NextSentence

ContinueSearch:
        'Sentence not ended
        Exit Function
NextSentence:
        'Found end of Sentence
        EndOfSentence = True
    End Function

    ''' <summary>
    ''' Narrows aRange to the first tagged unit found in it: open tag, then middle tag (skipped when
    ''' the open tag carries the guarded tag style), then close tag. Any exception during the
    ''' searches gives False, and by then aRange may already have been narrowed.
    ''' </summary>
    Public Function FindTags(ByRef aRange As Word.Range) As Boolean
        Dim aEndRange As Word.Range
        Try
            Dim aOpenRange As Word.Range = FindRange(OpenTag, "", aRange)
            ' Each later search starts after the previous tag so the tags are found in order.
            aRange.Start = aOpenRange.End
            If StrComp(aOpenRange.Style.NameLocal, Styles.TagStyleGuarded, vbTextCompare) <> 0 Then
                Dim aMiddleRange As Word.Range = FindRange(MiddleTag, "", aRange)
                aRange.Start = aMiddleRange.End
            End If
            aEndRange = FindRange(CloseTag, "", aRange)
            aRange.End = aEndRange.End
            ' Start is set last, once the close tag has been found, so the unit spans from the
            ' open tag's start to the close tag's end.
            aRange.Start = aOpenRange.Start
            FindTags = True
        Catch
            FindTags = False
        End Try
    End Function

    ''' <summary>
    ''' Prefers the start of the field code and falls back to the start of the result; fieldStart is
    ''' meaningful only when True is returned.
    ''' </summary>
    Public Function GetFieldStart(ByVal aField As Word.Field, ByRef fieldStart As Integer) As Boolean
        Try
            fieldStart = aField.Code.Start
            GetFieldStart = True
        Catch
            Try
                fieldStart = aField.Result.Start
                GetFieldStart = True
            Catch
                GetFieldStart = False
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Mirror of GetFieldStart: prefers the end of the result and falls back to the end of the
    ''' code.
    ''' </summary>
    Public Function GetFieldEnd(ByVal aField As Word.Field, ByRef fieldEnd As Integer) As Boolean
        Try
            fieldEnd = aField.Result.End
            GetFieldEnd = True
        Catch
            Try
                fieldEnd = aField.Code.End
                GetFieldEnd = True
            Catch
                GetFieldEnd = False
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Tests aRange against at most three fields near it rather than every field in the story: the
    ''' next field after it, the field before that one, and the field after that one. With no fields
    ''' it is False; with exactly one field that field is tested directly. fStart and fEnd are set
    ''' only when True is returned.
    ''' </summary>
    Public Function RangeInField(ByVal aRange As Word.Range, ByRef fStart As Integer, ByRef fEnd As Integer) As Boolean
        Dim idxFrst As Integer = -1, idxLast As Integer = -1
        Dim aFieldRange As Word.Range = Nothing
        Dim aField As Word.Field
        Dim containsRange As Boolean = False
        Dim scrUpdState As Boolean
        Dim curDocStoryRange As Word.Range = Nothing
        ' Screen updating is turned off while GoTo jumps through the document, and the saved state
        ' is restored in Finally.
        scrUpdState = CurApp.ScreenUpdating

        ' Pairs with ReleaseDocument in Finally; CurDocument is valid only between the two.
        GetCurDocument()
        curDocStoryRange = CurDocument.StoryRanges(aRange.StoryType)
        CurApp.ScreenUpdating = False
        Try
            Select Case curDocStoryRange.Fields.Count
                Case 0
                Case 1
                    aField = curDocStoryRange.Fields(1)
                    containsRange = FieldContainsRange(aField, aRange, fStart, fEnd)
                Case Else
                    aFieldRange = aRange.GoToNext(Word.WdGoToItem.wdGoToField)
                    aFieldRange.Expand()
                    If aFieldRange.Fields.Count > 0 Then
                        aField = aFieldRange.Fields(1)
                        Try
                            If FieldContainsRange(aField, aRange, fStart, fEnd) Then
                                containsRange = True
                                GoTo FieldChecked
                            End If
                        Finally
                            Util.ReleaseObject(aField)
                        End Try
                    End If

                    ' Collapses to the start of the found field before going back, so that
                    ' GoToPrevious reaches the field before it.
                    aFieldRange.Collapse()
                    aFieldRange = aFieldRange.GoToPrevious(Word.WdGoToItem.wdGoToField)
                    aFieldRange.Expand()
                    If aFieldRange.Fields.Count > 0 Then
                        aField = aFieldRange.Fields(1)
                        Try
                            If FieldContainsRange(aField, aRange, fStart, fEnd) Then
                                containsRange = True
                                GoTo FieldChecked
                            End If
                        Finally
                            Util.ReleaseObject(aField)
                        End Try
                    End If

                    ' Collapses to the end before going forward, so that GoToNext moves past the
                    ' field just tested.
                    aFieldRange.Collapse(wdCollapseEnd)
                    aFieldRange = aFieldRange.GoToNext(Word.WdGoToItem.wdGoToField)
                    aFieldRange.Expand()
                    If aFieldRange.Fields.Count > 0 Then
                        aField = aFieldRange.Fields(1)
                        Try
                            If FieldContainsRange(aField, aRange, fStart, fEnd) Then
                                containsRange = True
                                GoTo FieldChecked
                            End If
                        Finally
                            Util.ReleaseObject(aField)
                        End Try
                    End If

            End Select
        Finally
            Util.ReleaseObject(curDocStoryRange)
            Util.ReleaseObject(aFieldRange)
            Util.ReleaseDocument()
            CurApp.ScreenUpdating = scrUpdState
        End Try

' Reached either by GoTo after a match or normally after Finally; both paths return containsRange.
FieldChecked:
        Return containsRange
    End Function

    ''' <summary>
    ''' Builds the span the field occupies in the text and reports True when either end of aRange
    ''' falls inside it according to InBetween; a range that encloses the whole field with both ends
    ''' outside is not reported.
    ''' </summary>
    Public Function FieldContainsRange(ByVal aField As Word.Field, ByVal aRange As Word.Range, ByRef fStart As Integer, ByRef fEnd As Integer) As Boolean
        FieldContainsRange = False
        Dim i As Integer = -1, j As Integer = -1
        Select Case aField.Kind
            Case Word.WdFieldKind.wdFieldKindNone
                ' A field of kind None gets the span -1 to -1.
                i = -1
                j = -1

            ' Only the code part is used for this field kind; other kinds span from the earlier
            ' start to the later end of code and result.
            Case Word.WdFieldKind.wdFieldKindCold
                i = aField.Code.Start
                j = aField.Code.End

            Case Else
                i = Min(aField.Code.Start, aField.Result.Start)
                j = Max(aField.Code.End, aField.Result.End)

        End Select

        If InBetween(aRange.Start, i, j) Or InBetween(aRange.End, i, j) Then
            fStart = i
            fEnd = j
            FieldContainsRange = True
        End If
    End Function

    ''' <summary>
    ''' Looks for tagged units in the paragraph around ParseRange's start. Units ending at or before
    ''' the position raise minPos to their end; the nearest unit starting after it lowers maxPos to
    ''' its start. Example: paragraph 100..200, units at 110..130 and 150..170, position 140: minPos
    ''' 130, maxPos 150, result False. A unit covering the position replaces ParseRange and gives
    ''' True.
    ''' </summary>
    Public Function ParseTags(ByRef ParseRange As Word.Range, ByRef minPos As Integer, ByRef maxPos As Integer, ByVal Forward As Boolean) As Boolean
        minPos = 0
        maxPos = Integer.MaxValue
        Dim SearchRange As Word.Range
        Dim endofParagraph As Integer
        Dim foundTags As Boolean
        Dim result As Boolean = False
        SearchRange = ParseRange.Duplicate
        ' Collapses to the start so SearchStart is the caret position before the paragraph
        ' expansion.
        SearchRange.Collapse()
        Dim SearchStart As Integer = SearchRange.Start
        SearchRange.Expand(wdParagraph)
        Dim SearchEnd As Integer = SearchRange.End
        Try
            Do
                ' Stops once the search has passed the paragraph end, since FindTags may find
                ' units further on.
                If SearchRange.Start > SearchEnd Then
                    Exit Do
                End If
                foundTags = FindTags(SearchRange)
                If foundTags Then
                    ' Units are found in text order, so minPos ends at the end of the last unit
                    ' before the position.
                    If SearchRange.End <= SearchStart Then
                        minPos = SearchRange.End
                    End If
                    If SearchRange.Start > SearchStart And SearchRange.Start < maxPos Then
                        maxPos = SearchRange.Start
                    End If
                    ' Moving forward, a unit only counts if it extends past the position; moving
                    ' backward a unit ending exactly at the position also counts, so a caret just
                    ' after a close tag picks that unit.
                    If SearchRange.Start <= SearchStart And (Forward And SearchRange.End > SearchStart Or Not Forward And SearchRange.End >= SearchStart) Then
                        result = True
                        ParseRange = SearchRange.Duplicate
                        Exit Try
                    End If

                    ' Continues the search after the unit just examined.
                    SearchRange.Collapse(wdCollapseEnd)
                End If
            Loop While foundTags
        Finally
            Util.ReleaseObject(SearchRange)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Finds the segment around ParseRange's start and returns True when the server accepts it.
    ''' inTags tells whether the segment is an existing tagged unit. When the result touches a
    ''' field, ParseRange is collapsed beyond that field in the direction of travel and False is
    ''' returned, so a caller stepping through the text moves past it.
    ''' </summary>
    Public Function Parse(ByRef ParseRange As Word.Range, ByRef inTags As Boolean, ByVal Forward As Boolean, Optional TrimSpaces As Boolean = True) As Boolean
        Dim k As Integer
        Dim maxPos As Integer, aStartPos As Integer, minPos As Integer, aEndPos As Integer
        Dim fieldStart As Integer, fieldEnd As Integer
        Dim isDelim As Boolean
        Dim sLeft As String = ""
        Dim sRight As String = ""
        Dim result As Boolean = False
        Dim start As Integer
        Dim nextChar As Boolean
        Try
            ' When a table of contents was skipped going backward, one more word back is required;
            ' if that is impossible the function returns Nothing, which is False.
            If Util.CheckAndSkipTableOfContent(ParseRange, Forward) Then
                If Forward Then
                Else
                    If Not CanMove(ParseRange, wdWord, -1) Then
                        Return Nothing
                    End If
                End If
            End If

            ' minPos is the lowest position the backward scan may reach, and maxPos is the highest
            ' the forward scan may reach.
            If ParseTags(ParseRange, minPos:=minPos, maxPos:=maxPos, Forward:=Forward) = True Then
                inTags = True
            Else
                inTags = False
                ' Rules are reloaded for the language of the first character on every call,
                ' because neighbouring text may be in another language.
                GetSegmentationOptions(ParseRange.Characters.First.LanguageID)

                ParseRange.Collapse()
                start = ParseRange.Start
                ' Both scans are clamped to the current paragraph as well as to the tagged units
                ' found by ParseTags.
                minPos = Max(ParseRange.Paragraphs.First.Range.Start, minPos)
                maxPos = Min(ParseRange.Paragraphs.First.Range.End, maxPos)

                'Move Back to find Start - aStartPos is the end of the Sentence in range (which is pre resized at the end of the para)
                Do While Not ParseRange.Start <= minPos
                    ' Steps back one character and tests the character at the new position; at the
                    ' story start the scan stops with the start where it is.
                    If Not CanMove(ParseRange, wdCharacter, -1) Then
                        GoTo EndOfStartPosFiguring
                    End If
                    isDelim = EndOfSentence(ParseRange.Characters.First.Text, ParseRange, k)
                    If isDelim Then
                        ' On a delimiter the start moves one forward again so it sits just after
                        ' the delimiter.
                        ParseRange.Move(wdCharacter)
                    End If
                    If isDelim Then
                        Exit Do
                    End If
                Loop
                ' Also skips the delimiter's extension characters. Example: "Hi.) Next" with ")"
                ' as extension: the start lands after ")" and the space before "Next" is trimmed
                ' later.
                If isDelim And k > 0 Then
                    ParseRange.Move(wdCharacter, k)
                End If
EndOfStartPosFiguring:

                'Move Forward t find ParseRange.End - aEndPos is the Start of the Next sentence
                aStartPos = ParseRange.Start
                ' The forward scan restarts from the original position, not from the sentence
                ' start just found.
                ParseRange.Start = start
                ParseRange.Collapse()
                Do While Not (ParseRange.Start >= maxPos)
                    'Chage the First in Chr() to the CHR Code of delimiter
                    isDelim = EndOfSentence(ParseRange.Characters.First.Text, ParseRange, k)
                    If isDelim Then
                        ' A delimiter is included in the sentence by moving End over it; otherwise
                        ' the collapsed range steps one character forward.
                        ParseRange.MoveEnd(wdCharacter)
                    ElseIf Not CanMove(ParseRange, wdCharacter, 1) Then
                        GoTo EndOfEndPosFiguring
                    End If
                    If isDelim Then
                        Exit Do
                    End If
                Loop
                ' Extension characters after the delimiter belong to the ending sentence too.
                If isDelim And k > 0 Then
                    ParseRange.MoveEnd(wdCharacter, k)
                End If
EndOfEndPosFiguring:
                aEndPos = ParseRange.End
                ParseRange.SetRange(aStartPos, aEndPos)

                ' Paragraph and break characters, including Chr(7), are trimmed from both ends.
                sLeft = vbCr & vbCrLf & Chr(7) & Chr(11) & Chr(12) & Chr(14)
                sRight = vbCr & vbCrLf & Chr(7) & Chr(11) & Chr(12) & Chr(14)

                ' In footnotes a leading Chr(2) is trimmed as well.
                If IsRangeInFootNote(ParseRange) Then sLeft = sLeft & Chr(2)

                ' Spaces and non-breaking spaces are trimmed only when TrimSpaces is set.
                If TrimSpaces = True Then
                    sLeft = sLeft & " " & Chr(160)
                    sRight = sRight & " " & Chr(160)
                    MoveStartWhile(ParseRange, sLeft, Word.WdConstants.wdForward)
                    MoveEndWhile(ParseRange, sRight, Word.WdConstants.wdBackward)
                Else
                    MoveStartWhile(ParseRange, sLeft, Word.WdConstants.wdForward)
                    MoveEndWhile(ParseRange, sRight, Word.WdConstants.wdBackward)
                End If
            End If

            ' A segment touching a field is never returned; the range jumps past the field instead
            ' and result stays False.
            If RangeInField(ParseRange, fieldStart, fieldEnd) Then
                If Forward Then
                    ParseRange.SetRange(ParseRange.Start, fieldEnd)
                    ParseRange.Collapse(wdCollapseEnd)
                Else
                    ParseRange.SetRange(fieldStart, ParseRange.End)
                    ParseRange.Collapse(wdCollapseStart)
                End If
            Else
                ' Validity is asked from the server only when CheckToCTitle returns False.
                If CheckToCTitle(ParseRange, Forward) = False Then
                    result = IsSegmentValid(ParseRange)
                End If
            End If

        Catch
        End Try
        ' Any exception in the steps above is swallowed and leaves result False.
        Return result
    End Function


    Public Function RangeToFusion(ByVal aRange As Word.Range) As String
        ' Field codes are included in the text sent to the server; this setting stays on aRange
        ' after return.
        aRange.TextRetrievalMode.IncludeFieldCodes = True
        Return TextTrimReturns(aRange)
    End Function

    ''' <summary>
    ''' Reads the number between the leading "{" and the first "&gt;": for "{3&gt;…&lt;3}" it
    ''' returns 3. Hidden text is included because the tags may be hidden. On any error the function
    ''' returns 0, which RestoreFootNoteTags treats as no object.
    ''' </summary>
    Public Function GetObjectNoFromFootNoteTag(ByVal aFootNoteTagRange As Word.Range) As Integer
        Dim aStr As String = ""
        Dim ix As Integer
        On Error Resume Next
        aFootNoteTagRange.TextRetrievalMode.IncludeHiddenText = True
        aStr = aFootNoteTagRange.Text
        ix = InStr(1, aStr, ">", vbBinaryCompare)
        GetObjectNoFromFootNoteTag = CLng(Mid(aStr, 2, ix - 2))
    End Function

    ''' <summary>
    ''' Narrows the passed range object itself, so the caller's range changes too. For
    ''' "{3&gt;X&lt;3}" starting at s, "&gt;" is at 3 and "&lt;" at 5, so the range becomes s+3 to
    ''' s+4, covering X.
    ''' </summary>
    Public Function GetReferenceRangeFromFootNoteTagRange(ByVal aFootNoteTagRange As Word.Range) As Word.Range
        Dim aStr As String = ""
        Dim ix As Integer, iy As Integer
        On Error Resume Next
        aStr = aFootNoteTagRange.Text
        ix = InStr(1, aStr, ">", vbBinaryCompare)
        iy = InStr(1, aStr, "<", vbBinaryCompare)
        aFootNoteTagRange.End = aFootNoteTagRange.Start + iy - 1
        aFootNoteTagRange.Start = aFootNoteTagRange.Start + ix
        GetReferenceRangeFromFootNoteTagRange = aFootNoteTagRange.Duplicate
    End Function

    ''' <summary>
    ''' A successful Find moves InRange onto the match, so the result is a duplicate of the caller's
    ''' range object. ObjectNo 3 builds "\{3\&gt;*\&lt;3\}"; -1 puts "*" in both number places, so
    ''' any tagged unit matches and its two numbers need not be equal.
    ''' </summary>
    Public Function FindObjectTagRange(ByVal InRange As Word.Range, ByVal ObjectNo As Integer) As Word.Range
        Dim find As Word.Find
        Dim No As String = ""

        If ObjectNo <> -1 Then
            No = CStr(ObjectNo)
        Else
            No = "*"
        End If

        find = InRange.Find
        find.Text = "\{" & No & "\>*\<" & No & "\}"
        find.MatchWildcards = True
        find.Execute()
        find = Nothing
        If InRange.Find.Found Then
            FindObjectTagRange = InRange.Duplicate
        Else
            FindObjectTagRange = Nothing
        End If
    End Function

    ''' <summary>
    ''' Removes the opening and closing tags of every tagged unit in InRange and keeps the text
    ''' between them.
    ''' </summary>
    Public Sub RemoveObjectTags(ByRef InRange As Word.Range)
        Dim tagRange As Word.Range = Nothing
        Dim resultRange As Word.Range = InRange.Duplicate
        Dim tmpRange As Word.Range
        Try
            Do
                tagRange = FindObjectTagRange(resultRange, -1)
                If Not tagRange Is Nothing Then
                    ' tmpRange and tagRange are the same object, so after both deletions tagRange
                    ' ends where the closing tag was, and the next search starts there.
                    tmpRange = tagRange
                    tmpRange.Collapse()
                    'deleting the "<'ObjectNo>{" 
                    tmpRange.MoveEndWhile("0123456789>{")
                    tmpRange.Delete()

                    tmpRange.Collapse(wdCollapseEnd)
                    'deleting the "<'ObjectNo>}"
                    tmpRange.MoveStartUntil("<")
                    'deleted the "<0123456789}"
                    tmpRange.MoveEndWhile("<0123456789}")
                    tmpRange.Delete()
                    tmpRange = Nothing

                    'moving the cloned range start - we dont have to consider any other cloned range start position - this is a rare case.
                    resultRange.Start = tagRange.End
                    ' The search range is reset to end at InRange's end, because Find narrowed it
                    ' to the match.
                    resultRange.End = InRange.End
                End If
            Loop While Not tagRange Is Nothing And resultRange.Start < InRange.End
        Finally
            If Not resultRange Is Nothing Then
                Util.ReleaseObject(resultRange)
            End If
            If Not tagRange Is Nothing Then
                Util.ReleaseObject(tagRange)
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Finds a footnote tag whose numbers are single digits 1 to 9 around Chr(2); the second
    ''' pattern finds the "{n&gt;fn&lt;n}" form that RestoreFootNoteTags writes. On success InRange
    ''' is moved onto the match.
    ''' </summary>
    Public Function FindFootNoteTagRange(ByVal InRange As Word.Range) As Word.Range
        Dim find As Word.Find

        find = InRange.Find
        find.Text = "\{[1-9]\>" & Chr(2) & "\<[1-9]\}"
        find.MatchWildcards = True
        find.Execute()
        find = Nothing

        If InRange.Find.Found Then
            FindFootNoteTagRange = InRange.Duplicate
        Else
            'For Dutch documents
            find = InRange.Find
            find.Text = "\{[1-9]\>fn\<[1-9]\}"
            find.MatchWildcards = True
            find.Execute()
            find = Nothing
            If InRange.Find.Found Then
                FindFootNoteTagRange = InRange.Duplicate
            Else
                FindFootNoteTagRange = Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' True when aRange sits directly between a "{digits&gt;" tag and a "&lt;digits}" tag. Example:
    ''' for X in "{12&gt;X&lt;12}" the left check covers "{12&gt;" and the right check "&lt;12}".
    ''' Any exception gives False.
    ''' </summary>
    Public Function ObjectAlreadyTagged(ByVal aRange As Word.Range) As Boolean
        Dim tmpRange As Word.Range = aRange.Duplicate
        Try
            tmpRange.Collapse()
            ' Takes in the character before the range, which must be ">" for the left check to
            ' pass.
            tmpRange.MoveStart(Unit:=wdCharacter, Count:=-1)    'One char to the left...
            tmpRange.MoveStartWhile(">0123456789", Word.WdConstants.wdBackward)
            tmpRange.MoveStartWhile("{", Word.WdConstants.wdBackward)

            If tmpRange.Characters.First.Text <> "{" Or tmpRange.Characters.Last.Text <> ">" Then
                ObjectAlreadyTagged = False
                Exit Function
            End If

            tmpRange = aRange.Duplicate
            tmpRange.Collapse(wdCollapseEnd)
            ' Widens the collapsed end forward over "<" and digits, then over "}".
            tmpRange.MoveEndWhile("<0123456789")
            tmpRange.MoveEndWhile("}")

            If tmpRange.Characters.First.Text <> "<" Or tmpRange.Characters.Last.Text <> "}" Then
                ObjectAlreadyTagged = False
                Exit Function
            End If

            ObjectAlreadyTagged = True
        Catch
            ObjectAlreadyTagged = False
        Finally
            Util.ReleaseObject(tmpRange)
        End Try
    End Function

    ''' <summary>
    ''' Passes TagStyle as both FromStyle and ToStyle, so tags in no tag style get TagStyle while
    ''' guarded and for-review tags keep their style.
    ''' </summary>
    Public Sub ApplyStyleToTagStyles(ByVal InRange As Word.Range)
        Dim tmpRange As Word.Range = InRange.Duplicate
        Try
            ChangeStyleRange(tmpRange, Styles.TagStyle, Styles.TagStyle)
        Finally
            Util.ReleaseObject(tmpRange)
        End Try
    End Sub

    ''' <summary>
    ''' For each footnote tag in the target, the reference between the tags is cut and pasted over
    ''' the matching tagged unit {n&gt;…&lt;n} in the source; if the source has no such unit it goes
    ''' to the source's end with a status message. The tag text then becomes "fn", and finally every
    ''' remaining object tag is stripped from the source.
    ''' </summary>
    Public Sub RestoreFootNoteTags(ByRef SourceRange As Word.Range, ByRef TargetRange As Word.Range)
        Dim SourceClone As Word.Range
        Dim tagRange As Word.Range = Nothing
        Dim ObjectNo As Integer
        Dim tmpRange As Word.Range, footNoteRange As Word.Range = Nothing
        Dim refRange As Word.Range = Nothing
        Dim TargetClone As Word.Range
        TargetClone = TargetRange.Duplicate
        Do
            ' A fresh duplicate every pass, because FindObjectTagRange moves the range it
            ' searches.
            SourceClone = SourceRange.Duplicate
            If TargetClone.End > TargetClone.Start Then
                tagRange = FindFootNoteTagRange(TargetClone)
                If Not tagRange Is Nothing Then
                    ' Later searches start after this tag.
                    TargetClone.Start = tagRange.End
                    ObjectNo = GetObjectNoFromFootNoteTag(tagRange)
                    If ObjectNo <> 0 Then
                        ' Narrows tagRange itself to the reference between its tags, so the cut
                        ' and the "fn" text below act between the tags.
                        refRange = GetReferenceRangeFromFootNoteTagRange(tagRange)
                        If Not refRange Is Nothing Then
                            footNoteRange = FindObjectTagRange(SourceClone, ObjectNo)
                            refRange.Cut()
                            If Not footNoteRange Is Nothing Then
                                footNoteRange.Paste()
                            Else
                                CurApp.Application.StatusBar = "Could not find the proper placement for footnote #" & ObjectNo & ".  Footnote will be placed at the end of source segment."
                                tmpRange = SourceClone.Duplicate
                                tmpRange.Collapse(wdCollapseEnd)
                                tmpRange.Paste()
                            End If
                        End If
                    End If
                    tagRange.Text = "fn"
                End If
            End If
            ' Find narrowed TargetClone to the match; restoring End lets the next pass search the
            ' rest of the target.
            TargetClone.End = TargetRange.End
        Loop While Not (tagRange Is Nothing Or TargetClone.End <= TargetClone.Start)

        RemoveObjectTags(SourceRange)
    End Sub

    ''' <summary>
    ''' Does nothing but restyle tags when the target is empty. Otherwise each Chr(1) in the target,
    ''' in order, receives the source's inline shape of the same order, and each Chr(19) the source
    ''' field of the same order; surplus placeholders are deleted. Footnote references are then
    ''' moved, every Chr(5) is removed from the target, and tag styles are applied to both ranges.
    ''' </summary>
    Public Sub FusionToRange(ByRef aSourceRange As Word.Range, ByRef aTargetRange As Word.Range, ByVal Hide As Boolean)
        Dim errString As String = ""
        Dim inLineCount As Integer, fieldCount As Integer
        Dim ilRange As Word.Range, fldRange As Word.Range
        Dim ilFound As Boolean, fldFound As Boolean
        Dim startEntry As Boolean

        If aTargetRange.End = aTargetRange.Start Then
            startEntry = True
        Else
            startEntry = False
        End If

        If Not startEntry Then
            inLineCount = 0
            ilRange = Nothing
            Do
                ilFound = FindSpecial(Chr(1), aTargetRange, ilRange)
                If ilFound Then
                    inLineCount = inLineCount + 1
                    ' Placeholders beyond the source's inline-shape count are deleted when they
                    ' hold exactly one inline shape; otherwise the range steps one character on
                    ' and is left.
                    If aSourceRange.InlineShapes.Count >= inLineCount Then
                        aSourceRange.InlineShapes(inLineCount).Range.Copy()
                        ilRange.Paste()
                        If ilRange.Font.Hidden Then
                            ilRange.Font.Hidden = 0
                        End If
                    Else
                        If ilRange.InlineShapes.Count = 1 Then
                            ilRange.Delete()
                        Else
                            ilRange.Move(wdCharacter, 1)
                        End If
                    End If
                End If
            Loop While ilFound

            fieldCount = 0
            fldRange = Nothing
            Dim endDstEntry As Integer = aTargetRange.End
            Do
                aTargetRange.Select()
                fldFound = FindSpecial(Chr(19), aTargetRange, fldRange)
                If fldFound Then
                    fieldCount = fieldCount + 1
                    If aSourceRange.Fields.Count >= fieldCount Then

                        ' An error while copying a field jumps to ErrorCopyingField and skips that
                        ' field; the loop goes on with the next placeholder.
                        On Error GoTo ErrorCopyingField

                        ' The field is copied through the selection, which is released straight
                        ' after the copy.
                        aSourceRange.Fields(fieldCount).Select()
                        GetCurSelection()
                        CurSelection.Copy()
                        ReleaseSelection()
                        fldRange.Paste()
                        ' Pasted content may carry hidden formatting from the placeholder, so it
                        ' is made visible.
                        If fldRange.Font.Hidden Then
                            fldRange.Font.Hidden = 0
                        End If
                    Else
                        fldRange.Delete()
                    End If
ErrorCopyingField:
                End If
            Loop While fldFound

            ' Footnotes are arranged after inline shapes and fields have been filled in.
            ArrangeFootNoteTagsInRange(aSourceRange, aTargetRange, Hide)

            ilRange = Nothing
            Do
                ilFound = FindSpecial(Chr(5), aTargetRange, ilRange)
                If ilFound Then
                    ilRange.Delete()
                End If
            Loop While ilFound
        End If

        ApplyStyleToTagStyles(aSourceRange)
        ApplyStyleToTagStyles(aTargetRange)
    End Sub

    ''' <summary>
    ''' Gives ToStyle to the tags in aRange ({n&gt;, &lt;}n{&gt;, &lt;n}) that are in FromStyle or in no
    ''' tag style at all; tags in another tag style (guarded, for review) keep theirs.
    ''' </summary>
    Public Sub ChangeStyleRange(ByVal aRange As Word.Range, ByVal FromStyle As String, ByVal ToStyle As String)
        Dim r As Word.Range
        Dim aStyle As String
        ' An empty target style means nothing is restyled.
        If ToStyle = "" Then Exit Sub
        ' Each pattern is scanned separately: open tags, middle tags and close tags, each with one
        ' to three digits.
        For Each aPattern As String In New String() {"\{[0-9]{1,3}\>", "\<\}[0-9]{1,3}\{\>", "\<[0-9]{1,3}\}"}
            r = aRange.Duplicate
            Do While r.Start < aRange.End
                ClearRangeFind(r)
                r.Find.Text = aPattern
                r.Find.MatchWildcards = True
                r.Find.Execute()
                If Not r.Find.Found Then Exit Do
                ' A missing style counts as the empty name, which is no tag style, so such a tag
                ' is restyled.
                aStyle = If(r.Style Is Nothing, "", r.Style.NameLocal)
                If StrComp(aStyle, ToStyle, vbTextCompare) <> 0 And (StrComp(aStyle, FromStyle, vbTextCompare) = 0 Or _
                    Not (StrComp(aStyle, Styles.TagStyle, vbTextCompare) = 0 Or StrComp(aStyle, Styles.TagStyleGuarded, vbTextCompare) = 0 Or StrComp(aStyle, Styles.TagStyleForReview, vbTextCompare) = 0)) Then
                    r.Style = ToStyle
                End If
                ' The next search starts after the match; the loop ends at aRange's end or when
                ' nothing more is found.
                r.SetRange(r.End, aRange.End)
            Loop
        Next
    End Sub

    ''' <summary>
    ''' Counterpart of RestoreFootNoteTags: each footnote placeholder (Chr(2)) in the target
    ''' receives the next footnote reference of the source, cut from there; both places are tagged
    ''' {n&gt;…&lt;n} so that RestoreFootNoteTags can put the reference back. Hide hides the tags.
    ''' </summary>
    Public Sub ArrangeFootNoteTagsInRange(ByRef aSourceRange As Word.Range, ByRef aTargetRange As Word.Range, ByVal Hide As Boolean)
        Dim placeRange As Word.Range = Nothing
        Dim refRange As Word.Range
        Dim n As Integer = 0
        ' Each pass cuts one footnote from the source, so the loop ends once the source has none
        ' left or the target has no further Chr(2).
        Do While aSourceRange.Footnotes.Count > 0
            If Not FindSpecial(Chr(2), aTargetRange, placeRange) Then Exit Do
            ' A placeholder that already holds a footnote is skipped and numbering does not
            ' advance.
            If placeRange.Footnotes.Count > 0 Then Continue Do
            n = n + 1
            refRange = aSourceRange.Footnotes.Item(1).Reference.Duplicate
            refRange.Cut()
            ' The cut leaves refRange empty at the old place, and the empty unit "{n><n}" written
            ' there marks where RestoreFootNoteTags must put the reference back.
            refRange.Text = "{" & n & "><" & n & "}"
            If Hide Then refRange.Font.Hidden = True
            placeRange.Paste()
            Dim tagRange As Word.Range = placeRange.Duplicate
            tagRange.Collapse(wdCollapseEnd)
            tagRange.Text = "<" & n & "}"
            If Hide Then tagRange.Font.Hidden = True
            tagRange = placeRange.Duplicate
            tagRange.Collapse(wdCollapseStart)
            tagRange.Text = "{" & n & ">"
            If Hide Then tagRange.Font.Hidden = True
            ' Widens placeRange by the close tag's length, 4 characters for n = 12.
            placeRange.SetRange(placeRange.Start, placeRange.End + Len("<" & n & "}"))
        Loop
    End Sub

    ''' <summary>
    ''' Grows the open segment by the next sentence of its paragraph: the segment is taken back to
    ''' its source and SegmentRange covers both sentences. With no next sentence the segment opens
    ''' again as it was and the result is False.
    ''' </summary>
    Public Function Expand() As Boolean
        Dim r As Word.Range
        Dim inTags As Boolean
        If Not SegmentAlreadyOpen() Then
            CurApp.StatusBar = "No segment currently opened!"
            Return False
        End If
        GetCurDocument()
        Try
            ' Takes the segment back to its source; Nothing means there was nothing to remove, and
            ' the result is False.
            r = Main.RemoveSegmentTags(False)
            If r Is Nothing Then Return False
            SegmentRange = r.Duplicate
            r.Collapse(wdCollapseEnd)
            ' The next sentence counts only if it is a new untagged segment starting at or after
            ' the current end and in the same paragraph.
            If Parse(r, inTags, True, True) AndAlso Not inTags AndAlso r.Start >= SegmentRange.End AndAlso _
                r.Paragraphs.First.Range.Start = SegmentRange.Paragraphs.First.Range.Start Then
                SegmentRange.End = r.End
                SegmentInTags = False
                Return True
            End If
            SegmentInTags = False
            ' Reopens the segment as it was.
            Main.DoOpenSegment(True)
            Return False
        Finally
            ReleaseDocument()
        End Try
    End Function

    ''' <summary>
    ''' Shrinks the open segment by its last sentence, as Expand does. A segment of one sentence
    ''' opens again as it was and the result is False.
    ''' </summary>
    Public Function Reduce() As Boolean
        Dim r As Word.Range
        Dim inTags As Boolean
        Dim lastEnd As Integer = -1
        If Not SegmentAlreadyOpen() Then
            CurApp.StatusBar = "No segment currently opened!"
            Return False
        End If
        GetCurDocument()
        Try
            r = Main.RemoveSegmentTags(False)
            If r Is Nothing Then Return False
            SegmentRange = r.Duplicate
            r.Collapse(wdCollapseStart)
            ' Each parsed sentence ending before the segment end is recorded, so lastEnd ends at
            ' the end of the last sentence fully inside. Example: sentences 100..120, 121..140 and
            ' 141..160 in segment 100..160 give lastEnd 140.
            Do While Parse(r, inTags, True, True) AndAlso r.End < SegmentRange.End
                lastEnd = r.End
                r.Collapse(wdCollapseEnd)
            Loop
            SegmentInTags = False
            ' With one sentence, the first parse already reaches the segment end, lastEnd stays -1
            ' and the segment reopens unchanged.
            If lastEnd > SegmentRange.Start Then
                SegmentRange.End = lastEnd
                Return True
            End If
            Main.DoOpenSegment(True)
            Return False
        Finally
            ReleaseDocument()
        End Try
    End Function

    ''' <summary>
    ''' Copies object ObjectNo of the source, with its tags {n&gt;…&lt;n}, to the caret in the target
    ''' (its end when the caret is elsewhere). False when the source has no such object.
    ''' </summary>
    Public Function DoMoveObject(ByVal ObjectNo As Integer) As Boolean
        Dim objRange As Word.Range
        Dim caret As Word.Range
        GetCurDocument()
        GetCurSelection()
        Try
            Dim targetRange As Word.Range = Main.TargetTextRange()
            objRange = FindObjectTagRange(Main.BookmarkRange("otSource"), ObjectNo)
            If objRange Is Nothing Then Return False
            caret = SelectionRange.Duplicate
            ' A caret outside the target text is moved to the target's end.
            If Not caret.InRange(targetRange) Then
                caret = targetRange.Duplicate
                caret.Collapse(wdCollapseEnd)
            End If
            objRange.Copy()
            caret.Paste()
            ' After pasting, the caret is collapsed and selected so that the cursor follows the
            ' inserted object.
            caret.Collapse(wdCollapseEnd)
            caret.Select()
            Return True
        Finally
            ReleaseSelection()
            ReleaseDocument()
        End Try
    End Function

    ''' <summary>
    ''' Like the other character tests below, only the first character of the string is examined.
    ''' </summary>
    Public Function IsUppercase(ByVal aChar As String) As Boolean
        Return Char.IsUpper(aChar.Chars(0))
    End Function

    Public Function IsLowercase(ByVal aChar As String) As Boolean
        Return Char.IsLower(aChar.Chars(0))
    End Function

    Public Function IsDigit(ByVal aChar As String) As Boolean
        ' Char.IsNumber also accepts numeric characters other than 0 to 9, such as superscript
        ' digits and fractions.
        Return Char.IsNumber(aChar.Chars(0))
    End Function

    Public Function IsSymbol(ByVal aChar As String) As Boolean
        Return Char.IsSymbol(aChar.Chars(0))
    End Function

    Public Function IsWhiteSpace(ByVal aChar As String) As Boolean
        ' Char.IsSeparator covers Unicode space, line and paragraph separators, not tab or
        ' carriage return.
        Return Char.IsSeparator(aChar.Chars(0))
    End Function

End Module
