' Splits the text of PowerPoint shapes into sentences using delimiter rules loaded from the Fusion
' server, and keeps the mapping between source and target sentence groups for each shape in a tag
' on the target slide. GetSegmentationOptions fills the delimiter and abbreviation arrays that
' IsDelimChar, IsEndOfSentence, GetNextDelimiter and GetSentence read. NbrOfSentencesInRange and
' GetSentence call it themselves before they scan. The current slide, shape, row and column come
' from tags on the target presentation. The mapping tag is parsed and rewritten as plain text by
' the Get...FromMap helpers and by the Update, Expand and Shrink routines. GetSegmentRanges finds
' the open segment's {0>…<}score{>…<0} markers in the target shape.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports AddinExpress.MSO
Imports System.Runtime.InteropServices

Module Segment
    ''' <summary>
    ''' Values for the last field of each &lt;sStart,sEnd,tStart,tEnd,translated&gt; group in the
    ''' slide mapping tag. SetDefaultShapeMapping and restore mode write grNotTranslated, and
    ''' UpdateSourceIndexes writes whatever flag its caller passes.
    ''' </summary>
    Public Const grTranslated As Integer = 1
    Public Const grNotTranslated As Integer = -1
    ''' <summary>
    ''' Shown by GetSegmentRanges when any of the open segment's three markers cannot be found in
    ''' the target shape, or when reading them raises an error.
    ''' </summary>
    Public Const DamagedTagsStr As String = "There was a problem with the open segment: either the Fusion tags have been damaged," & vbCrLf & _
        "or the shape's text was modified without using Fusion.Each segment should follow the following pattern:" & vbCrLf & vbCrLf & _
        "{0>ORIGINAL SEGMENT<}0{>TRANSLATED SEGMENT<0}" & vbCrLf & _
        "To fix the problem, try inserting the appropriate tag in the document, or restore the shape using the 'Restoreshape' function."

    ''' <summary>
    ''' Win32 character-type constants for GetStringTypeW. CT_CTYPE1 to CT_CTYPE3 choose which
    ''' classification is returned. The C1_ and C3_ values are bit flags to test with And, while the
    ''' C2_ values are single bidirectional categories to compare with equality.
    ''' </summary>
    Public Const CT_CTYPE1 As Integer = 1
    Public Const CT_CTYPE2 As Integer = 2
    Public Const CT_CTYPE3 As Integer = 4
    Public Const C1_UPPER As Integer = 1
    Public Const C1_LOWER As Integer = 2
    Public Const C1_DIGIT As Integer = 4
    Public Const C1_SPACE As Integer = 8
    Public Const C1_PUNCT As Integer = 16
    Public Const C1_CNTRL As Integer = 32
    Public Const C1_BLANK As Integer = 64
    Public Const C1_XDIGIT As Integer = 128
    Public Const C1_ALPHA As Integer = 256
    Public Const C1_DEFINED As Integer = 512
    Public Const C2_LEFTTORIGHT As Integer = 1
    Public Const C2_RIGHTTOLEFT As Integer = 2
    Public Const C2_EUROPENUMBER As Integer = 3
    Public Const C2_EUROPESEPARATOR As Integer = 4
    Public Const C2_EUROPETERMINATOR As Integer = 5
    Public Const C2_ARABICNUMBER As Integer = 6
    Public Const C2_COMMONSEPARATOR As Integer = 7
    Public Const C2_BLOCKSEPARATOR As Integer = 8
    Public Const C2_SEGMENTSEPARATOR As Integer = 9
    Public Const C2_WHITESPACE As Integer = 10
    Public Const C2_OTHERNEUTRAL As Integer = 11
    Public Const C2_NOTAPPLICABLE As Integer = 0
    Public Const C3_NONSPACING As Integer = 1
    Public Const C3_DIACRITIC As Integer = 2
    Public Const C3_VOWELMARK As Integer = 4
    Public Const C3_SYMBOL As Integer = 8
    Public Const C3_KATAKANA As Integer = 16
    Public Const C3_HIRAGANA As Integer = 32
    Public Const C3_HALFWIDTH As Integer = 64
    Public Const C3_FULLWIDTH As Integer = 128
    Public Const C3_IDEOGRAPH As Integer = 256
    Public Const C3_KASHIDA As Integer = 512
    Public Const C3_LEXICAL As Integer = 1024
    Public Const C3_ALPHA As Integer = 32768
    Public Const C3_HIGHSURROGATE As Integer = 2048
    Public Const C3_LOWSURROGATE As Integer = 4096
    Public Const C3_NOTAPPLICABLE As Integer = 0

    ''' <summary>
    ''' kernel32 classification call: dwInfoType takes one of the CT_ values, and lpCharType
    ''' receives results from the matching C1_, C2_ or C3_ set.
    ''' </summary>
    Public Declare Function GetStringTypeW Lib "kernel32" (ByVal dwInfoType As Integer, ByVal lpSrcStr As Integer, ByVal cchSrc As Integer, ByRef lpCharType As Integer) As Integer


    ''' <summary>
    ''' Filled by the server call in GetSegmentationOptions. IsEndOfSentence reads OrdinalNumbers,
    ''' ExceptRange, StartRange and EndRange to decide whether a number right before a delimiter
    ''' lets it end a sentence.
    ''' </summary>
    Private OrdinalNumbers As Boolean
    Private ExceptRange As Boolean
    Private StartRange As Integer
    Private EndRange As Integer
    Private IgnoreDots As Boolean
    Private WithoutLetters As Boolean
    Private NumbersOnly As Boolean

    ''' <summary>
    ''' Parallel arrays indexed by delimiter: entry i of each flag array and of DelimiterExtendChars
    ''' describes DelimiterList(i), which is a single character. GetSegmentationOptions rebuilds all
    ''' of them together, so their bounds always match. Their last two slots always hold the
    ''' paragraph break and the line break, with every flag off.
    ''' </summary>
    Public DelimiterList() As String
    Public DelimiterSpace() As Boolean
    Public DelimiterAbbrev() As Boolean
    Private DelimExceptUpper() As Boolean
    Private DelimExceptLower() As Boolean
    Private DelimExceptSymbol() As Boolean
    Private DelimExceptNumber() As Boolean
    Public DelimiterExtendChars() As String
    Private DelimiterCount As Integer
    ''' <summary>
    ''' Abbreviations are split from the server's list on vbCr. A word equal to one of them,
    ''' ignoring case, placed right before a delimiter whose DelimiterAbbrev flag is set, keeps that
    ''' delimiter from ending the sentence.
    ''' </summary>
    Private AbvList() As String
    Private AbvCount As Integer

    ''' <summary>
    ''' SourceLang is set by GetSourceLanguage or GetDocumentLanguage. TargetLang is set by
    ''' GetTargetLanguage or by the server call in GetSegmentationOptions, which also stores it in
    ''' the target presentation's language tag.
    ''' </summary>
    Public SourceLang As Integer
    Public TargetLang As Integer

    ''' <summary>
    ''' Takes the language of the first shape that has text, scanning slides and then shapes in
    ''' index order. GoTo Skip leaves both loops at the first hit, so later shapes never overwrite
    ''' it.
    ''' </summary>
    Public Sub GetSourceLanguage()
        Dim i As Integer, j As Integer, k As Integer, slideCount As Integer, shapeCount As Integer

        SourceLang = -1
        slideCount = sourcePP.Slides.Count
        For i = 1 To slideCount
            shapeCount = sourcePP.Slides(i).Shapes.Count
            For j = 1 To shapeCount
                If sourcePP.Slides(i).Shapes(j).HasTextFrame Then
                    If sourcePP.Slides(i).Shapes(j).TextFrame.HasText Then
                        SourceLang = sourcePP.Slides(i).Shapes(j).TextFrame.TextRange.LanguageID
                        GoTo Skip
                    End If
                End If
            Next j
        Next i
Skip:
        ' SourceLang is not positive when no text was found (it is still -1) or when the text
        ' mixes languages (msoLanguageIDMixed is negative), so both cases land here.
        If SourceLang <= 0 Then SourceLang = MsoLanguageID.msoLanguageIDEnglishCanadian 'default to English
    End Sub

    ''' <summary>
    ''' Same scan as GetSourceLanguage, run over the target presentation. GetSegmentationOptions
    ''' later replaces TargetLang with the value that comes back through the server call.
    ''' </summary>
    Public Sub GetTargetLanguage()
        Dim i As Integer, j As Integer, k As Integer, slideCount As Integer, shapeCount As Integer

        TargetLang = -1
        slideCount = targetPP.Slides.Count
        For i = 1 To slideCount
            shapeCount = targetPP.Slides(i).Shapes.Count
            For j = 1 To shapeCount
                If targetPP.Slides(i).Shapes(j).HasTextFrame Then
                    If targetPP.Slides(i).Shapes(j).TextFrame.HasText Then
                        TargetLang = targetPP.Slides(i).Shapes(j).TextFrame.TextRange.LanguageID
                        GoTo Skip
                    End If
                End If
            Next j
        Next i
Skip:
        If TargetLang <= 0 Then TargetLang = MsoLanguageID.msoLanguageIDEnglishCanadian 'default to English
    End Sub

    ''' <summary>
    ''' Loads the delimiter, abbreviation and ordinal-number rules and rebuilds every delimiter
    ''' array. Callers run it before each scan, so the arrays always reflect the source
    ''' presentation's current language.
    ''' </summary>
    Public Sub GetSegmentationOptions(ByVal LCID As Integer)
        Dim i As Integer
        Dim x As String, lstStr() As String
        Dim AbbrevString As String = ""
        Dim ListString As String = ""

        GetSourceLanguage()

        ' The argument is overwritten here, so the options always come from the language found by
        ' GetSourceLanguage, whatever the caller passed.
        LCID = SourceLang

        ' The arrays are cleared first so that no entry from an earlier load survives when the new
        ' list is shorter.
        DelimiterList = Nothing

        DelimiterAbbrev = Nothing

        DelimiterSpace = Nothing

        DelimExceptUpper = Nothing
        DelimExceptLower = Nothing
        DelimExceptSymbol = Nothing
        DelimExceptNumber = Nothing

        DelimiterExtendChars = Nothing

        AbvList = Nothing

        FusionServer = GetFusionServerNoCreate()
        FusionServer.GetSegmentationOptions(LCID, AbbrevString, ListString, OrdinalNumbers, ExceptRange, StartRange, EndRange, IgnoreDots, WithoutLetters, NumbersOnly, TargetLang)

        ' The target-language tag is created as -1 when it is missing, so CLng below always
        ' converts a stored number. The tag is then rewritten only when it differs from
        ' TargetLang.
        If String.IsNullOrEmpty(targetPP.Tags("{FusionTagTargetLanguage}")) Then
            targetPP.Tags.Add("{FusionTagTargetLanguage}", CStr(-1))
        End If
        If CLng(targetPP.Tags("{FusionTagTargetLanguage}")) <> TargetLang Then
            targetPP.Tags.Add("{FusionTagTargetLanguage}", CStr(TargetLang))
        End If

        ' Abbreviations are separated by vbCr and delimiter records by vbLf. Each record is a
        ' fixed-layout line that is decoded one character at a time below.
        AbvList = Split(AbbrevString, vbCr, , CompareMethod.Text)
        lstStr = Split(ListString, vbLf, , CompareMethod.Text)
        If UBound(lstStr) > -1 Then
            ReDim DelimiterList(UBound(lstStr))
            ReDim DelimiterSpace(UBound(lstStr))
            ReDim DelimiterAbbrev(UBound(lstStr))
            ReDim DelimExceptUpper(UBound(lstStr))
            ReDim DelimExceptLower(UBound(lstStr))
            ReDim DelimExceptSymbol(UBound(lstStr))
            ReDim DelimExceptNumber(UBound(lstStr))
            ReDim DelimiterExtendChars(UBound(lstStr))

            ' Record layout after optional leading and trailing tabs are cut: one skipped
            ' character, the delimiter, and six one-character flags ('1' means on) for space
            ' needed, abbreviations, and except before upper, lower, symbol and number. These are
            ' followed by the extension characters and one final skipped character. For
            ' (.110000!?) the delimiter is '.', the space and abbreviation flags are on, the four
            ' exceptions are off, and the extension characters are !?.
            For i = 0 To UBound(lstStr)
                x = lstStr(i)
                If Asc(x) = 9 Then
                    x = Right(x, Len(x) - 1)
                End If
                ' Each step below removes one character, and Asc, Left and Right raise an error on
                ' an empty string or a negative length. A record therefore needs at least nine
                ' characters once its tabs are cut.
                If Asc(Right(x, 1)) = 9 Then
                    x = Left(x, Len(x) - 1)
                End If
                x = Right(x, Len(x) - 1)

                DelimiterList(i) = Left(x, 1)

                x = Right(x, Len(x) - 1)
                If Left(x, 1) = "1" Then
                    DelimiterSpace(i) = True
                Else
                    DelimiterSpace(i) = False
                End If

                x = Right(x, Len(x) - 1)
                If Left(x, 1) = "1" Then
                    DelimiterAbbrev(i) = True
                Else
                    DelimiterAbbrev(i) = False
                End If

                x = Right(x, Len(x) - 1)
                If Left(x, 1) = "1" Then
                    DelimExceptUpper(i) = True
                Else
                    DelimExceptUpper(i) = False
                End If

                x = Right(x, Len(x) - 1)
                If Left(x, 1) = "1" Then
                    DelimExceptLower(i) = True
                Else
                    DelimExceptLower(i) = False
                End If

                x = Right(x, Len(x) - 1)
                If Left(x, 1) = "1" Then
                    DelimExceptSymbol(i) = True
                Else
                    DelimExceptSymbol(i) = False
                End If

                x = Right(x, Len(x) - 1)
                If Left(x, 1) = "1" Then
                    DelimExceptNumber(i) = True
                Else
                    DelimExceptNumber(i) = False
                End If

                x = Right(x, Len(x) - 1)
                x = Left(x, Len(x) - 1)
                ' Any carriage return still in the remaining text is removed, so it never counts
                ' as an extension character.
                x = Replace(x, vbCr, "", , , CompareMethod.Text)
                DelimiterExtendChars(i) = x
            Next i
            ' Two slots are added after the parsed records for the built-in paragraph-break and
            ' line-break delimiters set below.
            ReDim Preserve DelimiterList(UBound(DelimiterList) + 2)
            ReDim Preserve DelimiterAbbrev(UBound(DelimiterAbbrev) + 2)
            ReDim Preserve DelimiterSpace(UBound(DelimiterSpace) + 2)
            ReDim Preserve DelimExceptUpper(UBound(DelimExceptUpper) + 2)
            ReDim Preserve DelimExceptLower(UBound(DelimExceptLower) + 2)
            ReDim Preserve DelimExceptSymbol(UBound(DelimExceptSymbol) + 2)
            ReDim Preserve DelimExceptNumber(UBound(DelimExceptNumber) + 2)
            ReDim Preserve DelimiterExtendChars(UBound(DelimiterExtendChars) + 2)
        Else
            ' An upper bound of 2 - 1 gives two slots, which hold only the built-in delimiters.
            ReDim DelimiterList(2 - 1)
            ReDim DelimiterAbbrev(2 - 1)
            ReDim DelimiterSpace(2 - 1)
            ReDim DelimExceptUpper(2 - 1)
            ReDim DelimExceptLower(2 - 1)
            ReDim DelimExceptSymbol(2 - 1)
            ReDim DelimExceptNumber(2 - 1)
            ReDim DelimiterExtendChars(2 - 1)
        End If

        ' vbCr is the paragraph mark and vbVerticalTab the line break in PowerPoint text, so both
        ' act as delimiters. With every flag set to 0 (False), they need no following space, allow
        ' no abbreviations, have no exceptions and take no extension characters.
        DelimiterList(UBound(DelimiterList) - 1) = vbCr
        DelimiterList(UBound(DelimiterList)) = vbVerticalTab

        DelimiterAbbrev(UBound(DelimiterAbbrev) - 1) = 0
        DelimiterAbbrev(UBound(DelimiterAbbrev)) = 0

        DelimiterSpace(UBound(DelimiterSpace) - 1) = 0
        DelimiterSpace(UBound(DelimiterSpace)) = 0

        DelimExceptUpper(UBound(DelimExceptUpper) - 1) = 0
        DelimExceptUpper(UBound(DelimExceptUpper)) = 0

        DelimExceptLower(UBound(DelimExceptLower) - 1) = 0
        DelimExceptLower(UBound(DelimExceptLower)) = 0

        DelimExceptSymbol(UBound(DelimExceptSymbol) - 1) = 0
        DelimExceptSymbol(UBound(DelimExceptSymbol)) = 0

        DelimExceptNumber(UBound(DelimExceptNumber) - 1) = 0
        DelimExceptNumber(UBound(DelimExceptNumber)) = 0

        DelimiterExtendChars(UBound(DelimiterExtendChars) - 1) = ""
        DelimiterExtendChars(UBound(DelimiterExtendChars)) = ""
    End Sub

    ''' <summary>
    ''' Sets isNotes and SourceLang for the segment currently open. It reads slide, shape, paragraph
    ''' and notes state from the target presentation's tags, and takes the paragraph's language from
    ''' the matching source shape. A later GetSegmentationOptions call replaces SourceLang with the
    ''' presentation-wide value from GetSourceLanguage.
    ''' </summary>
    Public Sub GetDocumentLanguage()
        Dim shapeID As String, slideIdx As Integer, paraIdx As Integer

        paraIdx = targetPP.Tags("{FusionTagCurrentParagraph}")
        slideIdx = targetPP.Tags("{FusionTagCurrentSlide}")
        shapeID = targetPP.Tags("{FusionTagCurrentShape}")
        ' isNotes decides whether IsEndOfSentence applies its hyperlink test.
        isNotes = (CInt(targetPP.Tags("{FusionTagCurrentIsNotes}")) = isInNotes)
        SourceLang = CInt(GetSourceShapeByID(slideIdx, shapeID).TextFrame.TextRange.Paragraphs(paraIdx).LanguageID)
    End Sub

    ''' <summary>
    ''' Tells whether the first character of textRng is a delimiter and, if it is, returns in delIdx
    ''' its index into the parallel flag arrays. Characters are matched by Asc code against the
    ''' first character of each entry, and the first match in list order wins. An empty range
    ''' returns False and leaves delIdx unchanged.
    ''' </summary>
    Public Function IsDelimChar(ByVal textRng As PowerPoint.TextRange, ByRef delIdx As Integer) As Boolean
        Dim i As Integer, charCode As Integer, delimCount As Integer
        Dim isDel As Boolean

        isDel = False
        If String.IsNullOrEmpty(textRng.Text) Then
            Exit Function
        End If

        charCode = Asc(textRng.Text)
        For i = LBound(DelimiterList) To UBound(DelimiterList)
            If Asc(DelimiterList(i)) = charCode Then
                isDel = True
                delIdx = i
                Exit For
            End If
        Next
        IsDelimChar = isDel
    End Function

    ''' <summary>
    ''' Counts sentences by alternating GetNextStart, which skips whitespace and delimiters, with
    ''' GetNextDelimiter, which finds the next sentence end. The count starts at 1 and grows by one
    ''' per sentence end, so text that ends in a delimiter comes out one too high; isDelimLast is
    ''' True then, and SetDefaultShapeMapping subtracts one. For "Hi. Bye." the ends are at 0-based
    ''' 2 and 7, and nothing but delimiters follows from 7. The result is 3 with isDelimLast True,
    ''' meaning two sentences.
    ''' </summary>
    Public Function NbrOfSentencesInRange(ByVal textRng As PowerPoint.TextRange, ByRef isDelimLast As Boolean) As Integer
        Dim loopAgain As Boolean
        Dim foundDelimLast As Boolean
        Dim sencount As Integer, zNextDel As Integer, zStartPos As Integer, delLen As Integer, prevEndPos As Integer

        GetSegmentationOptions(textRng.LanguageID)

        sencount = 1
        isDelimLast = False
        zStartPos = 0
        prevEndPos = 0
        loopAgain = True
        Do While loopAgain
            loopAgain = False
            ' zStartPos is 0-based. The loop stops when no further end exists, or at the first end
            ' after which only delimiters and whitespace remain.
            zNextDel = GetNextStart(textRng, zStartPos)
            If zNextDel <> -1 Then
                zNextDel = GetNextDelimiter(textRng, zNextDel, foundDelimLast)
                If zNextDel <> -1 Then
                    sencount = sencount + 1
                    If foundDelimLast Then
                        isDelimLast = True
                    Else
                        loopAgain = True
                    End If

                    prevEndPos = zNextDel
                    zStartPos = zNextDel + 1
                End If
            End If
        Loop
        'if isLastNotSen, the last sen count one extra, strip it for simple pureText case
        'MXD#35634 correct the count for paragraph with only ignorable chars or whitespaces
        Dim strRemainText As String
        ' When the last end found was not final, the remaining text is checked, starting two
        ' characters before the last sentence end. If nothing is left after stripping leading
        ' delimiters and trimming, the range is treated as ending in a delimiter after all.
        If Not isDelimLast Then
            strRemainText = textRng.Characters(prevEndPos - 1, textRng.Length - (prevEndPos - 1)).Text + " "
            If String.IsNullOrEmpty(Trim(StripLeadingDelimiters(strRemainText))) Then
                isDelimLast = True
            End If
        End If
        NbrOfSentencesInRange = sencount
    End Function

    ''' <summary>
    ''' Returns sentence seIdx (1-based) of textRng by repeating the start-then-delimiter walk seIdx
    ''' times, so its cost grows with the index. The result keeps the delimiter and its extension
    ''' characters, but drops a closing paragraph or line break and any trailing spaces,
    ''' non-breaking spaces and tabs. If the text runs out before seIdx is reached, an empty range
    ''' at the start is returned. For "Hi. Bye." index 1 gives "Hi." and index 2 gives "Bye.".
    ''' </summary>
    Public Function GetSentence(ByVal textRng As PowerPoint.TextRange, ByVal seIdx As Integer) As PowerPoint.TextRange
        Dim loopAgain As Boolean
        Dim isDelimLast As Boolean
        Dim sencount As Integer, snStart As Integer, snEnd As Integer, zNextDel As Integer

        sencount = 1
        snEnd = -1
        ' This first value only supplies the full text length for the end test below; the real
        ' result is assigned after the walk.
        GetSentence = textRng.Characters(-1, -1)
        GetSegmentationOptions(textRng.LanguageID)
        loopAgain = True
        Do While sencount <= seIdx
            If Not loopAgain Then GoTo InvalidRange
            ' snEnd starts at -1 so the first search begins at 0-based position 0. Each later
            ' search begins just after the previous sentence end.
            snStart = GetNextStart(textRng, snEnd + 1)
            If snStart = -1 Then
                snStart = textRng.Length
                ' No further start means the text is used up. If more sentences are still
                ' requested, the next pass jumps to InvalidRange.
                loopAgain = False
            Else
                snEnd = GetNextDelimiter(textRng, snStart + 1, isDelimLast)
                If snEnd = -1 Then
                    ' Without a closing delimiter, the sentence runs to the end of the text.
                    snEnd = Len(textRng.Text)
                    loopAgain = True
                End If
            End If
            sencount = sencount + 1
        Loop
        'find the end 
        If snEnd < GetSentence.Length Then
            If Asc(textRng.Characters(snEnd + 1, 1).Text) = 13 Or Asc(textRng.Characters(snEnd + 1, 1).Text) = 11 Then
                snEnd = snEnd - 1
            End If
            Do While isSpace(textRng.Characters(snEnd + 1, 1).Text)
                snEnd = snEnd - 1
            Loop
        End If
        GetSentence = textRng.Characters(snStart + 1, snEnd - snStart + 1)
        Exit Function
InvalidRange:
        GetSentence = textRng.Characters(1, 0)
    End Function

    ''' <summary>
    ''' Scans 0-based positions from zStartPos for the first place IsEndOfSentence accepts. It
    ''' returns that position plus the count of extension characters after it, which is the 0-based
    ''' index of the sentence's last character, or -1 if no end is found. zmaxLim counts from
    ''' textRng.Start, so for a shape's full text range, which starts at 1, it equals the text
    ''' length. isDelimLast is set when only delimiters and whitespace remain from that last
    ''' character on.
    ''' </summary>
    Public Function GetNextDelimiter(ByVal textRng As PowerPoint.TextRange, ByVal zStartPos As Integer, ByRef isDelimLast As Boolean) As Integer
        Dim delp As Integer, foundEarlierDelim As Integer, zmaxLim As Integer, delLen As Integer
        Dim spRng As PowerPoint.TextRange, txtRng As PowerPoint.TextRange

        isDelimLast = False

        zmaxLim = textRng.Start + Len(textRng.Text) - 1
        delp = zStartPos
        foundEarlierDelim = -1
        Do While delp <= zmaxLim
            If IsEndOfSentence(textRng, delp, delLen) Then
                foundEarlierDelim = delp + delLen
                GoTo exitPos
            End If
            delp = delp + 1
        Loop
exitPos:
        ' foundEarlierDelim + 1 turns the 0-based end into a 1-based start, so the checked text
        ' begins at the sentence's last character itself.
        If foundEarlierDelim < zmaxLim Then
            'check only space after to make sure it is delim last case.
            txtRng = textRng.Characters(foundEarlierDelim + 1, zmaxLim - foundEarlierDelim)
            If OnlyDelimsAndWhiteSpace(txtRng) Then
                isDelimLast = True
            End If
        ElseIf foundEarlierDelim >= 0 Then
            'check is delim last in case last later is delim
            isDelimLast = True
        End If
        GetNextDelimiter = foundEarlierDelim
    End Function

    ''' <summary>
    ''' Decides whether the candidate at 0-based zDelPos ends a sentence by running its tests in
    ''' order and returning False at the first one that rejects it. The tests are: delimiter
    ''' character, hyperlink, abbreviation, ordinal number, the next non-space character, and
    ''' finally extension characters with the required space. On success, extChars holds how many
    ''' extension characters follow the delimiter, which GetNextDelimiter adds to the position.
    ''' </summary>
    Public Function IsEndOfSentence(ByVal textRng As PowerPoint.TextRange, ByVal zDelPos As Integer, ByRef extChars As Integer) As Boolean
        Dim delIdx As Integer
        Dim j As Integer, zDelEnd As Integer, delLen As Integer, chckPos As Integer
        Dim delRng As PowerPoint.TextRange, spRng As PowerPoint.TextRange, testNbr As Integer, nextWord As String

        ' delRng runs from the candidate to the end of the text. Its first character is the
        ' candidate, and the characters after it feed the next-character and extension tests.
        delRng = textRng.Characters(zDelPos + 1, textRng.Length - zDelPos)
        If Not IsDelimChar(delRng, delIdx) Then
            Exit Function
        End If

        'test2 not treat as delimiter if have set them as hyper link,
        'This test is not applied to notes processing, since user may want create hyperlink to notes field
        If Not isNotes Then
            ' On slides, a delimiter that carries a mouse-click hyperlink never ends a sentence.
            If Not String.IsNullOrEmpty(delRng.ActionSettings(PowerPoint.PpMouseActivation.ppMouseClick).Hyperlink.Address) Then
                Exit Function
            End If
        End If

        'test special cases like xxx.xxx.xxx as one word

        spRng = textRng.Characters(1, zDelPos)
        ' spRng becomes the last word, as PowerPoint splits words, of the text before the
        ' candidate; Words(-1, -1).Count gives the number of words there.
        spRng = spRng.Words(spRng.Words(-1, -1).Count, 1)

        ' True only when that word ends right at the candidate with nothing in between. The
        ' abbreviation and ordinal tests apply only in that case.
        If spRng.Start - textRng.Start + 1 + spRng.Length = zDelPos + 1 Then
            'treat abbrviation
            If DelimiterAbbrev(delIdx) Then
                For chckPos = LBound(AbvList) To UBound(AbvList)
                    If StrComp(spRng.Text, AbvList(chckPos), CompareMethod.Text) = 0 Then
                        Exit Function
                    End If
                Next
            End If

            'test3 compare assume next word following a number should be checked.
            'could be number, but treat as ordinal number, like 1. in "1.Hi"
            If OrdinalNumbers Then
                ' With ExceptRange off, any number before the delimiter counts as ordinal. With it
                ' on, numbers from StartRange to EndRange are excepted and may end the sentence: with
                ' 1 to 10, "3." can end a sentence and "25." does not.
                If IsNumeric(spRng.Text) Then
                    If ExceptRange Then
                        testNbr = CLng(spRng.Text)
                        If testNbr < StartRange Or testNbr > EndRange Then
                            Exit Function
                        End If
                    Else
                        Exit Function
                    End If
                End If
            End If
        End If

        'test4 check next word should not first word after sen dot
        nextWord = GetNextNonSpaceChar(delRng.Characters(2, delRng.Length - 1))
        ' nextWord is the first non-whitespace character after the delimiter. Each except flag
        ' blocks the end when that character falls in its class. For "a. b" with DelimExceptLower
        ' set for '.', the lowercase b keeps this '.' inside the sentence.
        If Not nextWord Is Nothing Then
            If DelimExceptUpper(delIdx) And Char.IsUpper(nextWord) Then
                Exit Function
            End If
            If DelimExceptLower(delIdx) And Char.IsLower(nextWord) Then
                Exit Function
            End If
            If DelimExceptNumber(delIdx) And Char.IsDigit(nextWord) Then
                Exit Function
            End If
            If DelimExceptSymbol(delIdx) And Char.IsSymbol(nextWord) Then
                Exit Function
            End If
        End If

        'test5 extchar test
        extChars = ExtendsDelimiter(delRng, DelimiterExtendChars(delIdx), DelimiterSpace(delIdx))
        ' -1 means the delimiter needs whitespace after its extension characters and has none, for
        ' example the '.' in "3.5" when that entry's space flag is on.
        If extChars = -1 Then
            Exit Function
        End If
        IsEndOfSentence = True
    End Function

    ''' <summary>
    ''' Counts how many characters right after the delimiter (the first character of delRng) belong
    ''' to extChars, compared ignoring case. When needSpace is set, the character after that run
    ''' must be whitespace or the result is -1; at the end of the range no space is needed. For ".)]
    ''' Next" with extension characters ")]", the count is 2 and the space after them passes.
    ''' </summary>
    Public Function ExtendsDelimiter(ByVal delRng As PowerPoint.TextRange, ByVal extChars As String, ByVal needSpace As Boolean) As Integer
        Dim j As Integer

        j = 0
        On Error GoTo errHandler
        ' VB's And does not short-circuit, so Characters is evaluated even one past the end. An
        ' error there resumes at exitPos with the count so far.
        Do While 2 + j <= delRng.Length And (InStr(1, extChars, delRng.Characters(2 + j, 1).Text, CompareMethod.Text) <> 0)
            j = j + 1
        Loop
exitPos:
        If needSpace Then
            'detect space after last extened char
            If 2 + j <= delRng.Length Then
                ' Chars is 0-based, so index 1 + j is 1-based position 2 + j, the first character
                ' after the extension run.
                If Not Char.IsWhiteSpace(delRng.Text.Chars(1 + j)) Then
                    j = -1
                End If
            End If
        End If

        ExtendsDelimiter = j
        Exit Function
errHandler:
        Resume exitPos
    End Function

    ''' <summary>
    ''' Returns the first non-whitespace character of textRng as a one-character string, or an empty
    ''' string when there is none.
    ''' </summary>
    Public Function GetNextNonSpaceChar(ByVal textRng As PowerPoint.TextRange) As String

        Dim retStr As String, i As Integer
        retStr = ""
        For i = 0 To textRng.Length - 1
            If Not Char.IsWhiteSpace(textRng.Text, i) Then
                retStr = textRng.Text.Chars(i)
                Exit For
            End If
        Next i
        GetNextNonSpaceChar = retStr
    End Function

    ''' <summary>
    ''' Returns the 0-based index of the first character at or after zStartPos that is neither
    ''' whitespace nor a delimiter. Chars(i) and Characters(i + 1, 1) address the same character in
    ''' 0-based and 1-based form. When only whitespace and delimiters remain, the result is the text
    ''' length; -1 comes back only when zStartPos is already past the end.
    ''' </summary>
    Public Function GetNextStart(ByVal textRng As PowerPoint.TextRange, ByVal zStartPos As Integer) As Integer
        Dim i As Integer, tempDelIdx As Integer
        i = zStartPos
        Do While i < textRng.Length
            If Not (Char.IsWhiteSpace(textRng.Text.Chars(i)) Or IsDelimChar(textRng.Characters(i + 1, 1), tempDelIdx)) Then
                Exit Do
            End If
            i = i + 1
        Loop
        If i > textRng.Length Then
            i = -1
        End If
        Return i
    End Function

    ''' <summary>
    ''' Turns CRLF pairs and line breaks into single spaces; a lone vbCr is left as it is.
    ''' </summary>
    Public Function StripBreaksInRange(ByVal textRng As PowerPoint.TextRange) As String
        Dim Value As String
        Value = textRng.Text

        Value = Replace(Value, vbCrLf, " ", , , CompareMethod.Text)
        Value = Replace(Value, vbVerticalTab, " ", , , CompareMethod.Text)

        StripBreaksInRange = Value
    End Function

    ''' <summary>
    ''' Finds the mapping group that holds target sentence seIdx of the current shape, and returns
    ''' its source and target sentence spans, its translated flag and the shape's sentence counts.
    ''' An entry looks like (12,3,2,[&lt;1,2,1,1,1&gt;&lt;3,3,2,2,-1&gt;]): the shape ID, source
    ''' count and target count, then groups of sStart,sEnd,tStart,tEnd,translated. For that entry,
    ''' seIdx 2 gives source 3 to 3 and target 2 to 2, not translated. A malformed map, or one where
    ''' no group covers seIdx, sets the four indexes to -1.
    ''' </summary>
    Public Sub GetSourceIndexes(ByRef seIdx As Integer, ByRef sStartIdx As Integer, ByRef sEndIdx As Integer, ByRef tStartIdx As Integer, _
                                ByRef tEndIdx As Integer, ByRef isTranslated As Integer, ByRef nbrInSource As Integer, ByRef nbrInTarget As Integer)
        Dim i As Integer, pos As Integer, zStartErrLine As Integer, zEndErrLine As Integer
        Dim currSlide As Integer
        Dim currTargetShapeID As String
        Dim currSourceShapeID As String
        Dim shrMapStr As String, shapeMap As String
        Dim tempStr As String
        Dim endPos As Integer, foundGrp As Boolean
        Dim sourceNbr As Integer, targetNbr As Integer
        Dim tempRows As Integer
        Dim tempCols As Integer

        currSlide = targetPP.Tags("{FusionTagCurrentSlide}")
        currTargetShapeID = targetPP.Tags("{FusionTagCurrentShape}")

        ' Table cells are keyed by shape ID plus row and column, such as 12_r2_c3, when the host
        ' version is 12 or later. Every routine here that reads the map repeats this rule.
        If isTable And Val(CurApp.Version) >= 12 Then
            currSourceShapeID = currTargetShapeID & "_r" & targetPP.Tags("{FusionTagCurrentRow}") & "_c" & targetPP.Tags("{FusionTagCurrentColumn}")
        Else
            currSourceShapeID = currTargetShapeID
        End If

        shrMapStr = targetPP.Slides(currSlide).Tags("{FusionTagSlideMappingInfo}")
        shapeMap = "(" & currSourceShapeID & ","

        ' The search text includes the comma, so ID 1 does not match the entry for 12.
        pos = InStr(1, shrMapStr, shapeMap, CompareMethod.Text)
        ' When the shape has no entry yet, a one-to-one untranslated map is written for it, so
        ' sentence seIdx maps to itself on both sides.
        If pos = 0 Then
            'set default mapping when not available
            SetDefaultShapeMapping(currSlide, currTargetShapeID, currSourceShapeID, nbrInSource, nbrInTarget)
            tStartIdx = seIdx
            tEndIdx = seIdx
            sStartIdx = seIdx
            sEndIdx = seIdx
            isTranslated = grNotTranslated
            Exit Sub
        End If
        shapeMap = GetShapeMapFromTag(currSourceShapeID, shrMapStr)
        nbrInSource = GetSourceNbrFromMap(shapeMap)
        nbrInTarget = GetTargetNbrFromMap(shapeMap)

        pos = InStr(1, shapeMap, "[", CompareMethod.Text)
        If pos = 0 Then
            GoTo BadMapping
        End If

        foundGrp = False
        ' Position 2 of the bracketed array is the first '<', where GetGroupsFromMap expects to
        ' begin; each call moves i to the next group.
        i = 2
        tempStr = GetArrayFromShapeMap(shapeMap)
        If String.IsNullOrEmpty(tempStr) Then
            GoTo BadMapping
        End If

        Do While Not foundGrp
            'bug 37649
            If Not GetGroupsFromMap(tempStr, i, sStartIdx, sEndIdx, tStartIdx, tEndIdx, isTranslated) Then
                GoTo BadMapping
            End If
            ' Groups are matched on the target side because seIdx counts target sentences.
            If seIdx >= tStartIdx And seIdx <= tEndIdx Then
                foundGrp = True
            End If
        Loop
        Exit Sub
BadMapping:
        tStartIdx = -1
        tEndIdx = -1
        sStartIdx = -1
        sEndIdx = -1
    End Sub

    ''' <summary>
    ''' Rewrites the group that holds target sentence seIdx after a translation or a restore.
    ''' Outside restore mode, new group lengths resize the group and shift every later group, while
    ''' an untranslated group of unchanged size only takes the new flag. In restore mode the group
    ''' is split back into one-to-one untranslated groups. Changes are made on a copy of the shape's
    ''' entry and written into the slide tag in one step; a missing or malformed map only shows a
    ''' message.
    ''' </summary>
    Public Sub UpdateSourceIndexes(ByVal seIdx As Integer, ByVal sGrLength As Integer, ByVal tGrLength As Integer, ByVal isTranslated As Integer, _
                                   ByVal isRestore As Boolean)

        Dim pos As Integer, zStartErrLine As Integer, zEndErrLine As Integer
        Dim currSlide As Integer
        Dim currTargetShapeID As String
        Dim currSourceShapeID As String
        Dim shrMapStr As String, shapeMap As String
        Dim tempStr As String, temp2Str As String
        Dim endPos As Integer, foundGrp As Boolean, sameLength As Boolean
        Dim sourceNbr As Integer, targetNbr As Integer
        Dim sGroupLength As Integer, tGroupLength As Integer
        Dim sNbrstr As String, tNbrStr As String
        Dim sStart As Integer, sEnd As Integer, tStart As Integer, tEnd As Integer, groupIsTranslated As Integer
        Dim sGroupDiff As Integer, tGroupDiff As Integer

        Dim i As Integer, i2 As Integer, i3 As Integer, i4 As Integer, i5 As Integer, i6 As Integer
        Dim errMsg2, errMsg3 As String
        Dim tempRowCol As String
        Dim tempRows As Integer
        Dim tempCols As Integer

        currSlide = targetPP.Tags("{FusionTagCurrentSlide}")
        currTargetShapeID = targetPP.Tags("{FusionTagCurrentShape}")

        If Val(CurApp.Version) >= 12 And isTable Then
            currSourceShapeID = currTargetShapeID & "_r" & targetPP.Tags("{FusionTagCurrentRow}") & "_c" & targetPP.Tags("{FusionTagCurrentColumn}")
        Else
            currSourceShapeID = currTargetShapeID
        End If

        shrMapStr = targetPP.Slides(currSlide).Tags("{FusionTagSlideMappingInfo}")
        shapeMap = "(" & currSourceShapeID & ","

        pos = InStr(1, shrMapStr, shapeMap, CompareMethod.Text)
        If pos = 0 Then
            GoTo BadMapping
        End If

        shapeMap = GetShapeMapFromTag(currSourceShapeID, shrMapStr)


        tempStr = shapeMap
        pos = InStr(1, tempStr, "[", CompareMethod.Text)
        If pos = 0 Then
            GoTo BadMapping
        End If

        foundGrp = False
        i = 2
        temp2Str = GetArrayFromShapeMap(tempStr)
        If String.IsNullOrEmpty(temp2Str) Then
            GoTo BadMapping
        End If

        Do While Not foundGrp
            If Not GetGroupsFromMap(temp2Str, i, sStart, sEnd, tStart, tEnd, groupIsTranslated) Then
                GoTo BadMapping
            End If
            If seIdx >= tStart And seIdx <= tEnd Then
                foundGrp = True
            End If
        Loop

        If Not isRestore Then

            'MXD 35000 update begin
            'update to make sure after translation it's not different from current
            'mapping to target shapes. When tweaking, targetRng may be different length
            sGroupLength = sEnd - sStart + 1
            tGroupLength = tEnd - tStart + 1
            ' Example: for (12,2,2,[<1,1,1,1,-1><2,2,2,2,-1>]) with seIdx 1, sGrLength 1,
            ' tGrLength 2 and isTranslated 1, tGroupDiff is 1. The header becomes (12,2,3, the
            ' group becomes <1,1,1,2,1>, and the next group becomes <2,2,3,3,-1>.
            If sGroupLength <> sGrLength Or tGroupLength <> tGrLength Then
                ' this sGroupDiff, tGroupDiff use to calculate the extra number we need to add or delete from the length 
                sGroupDiff = sGrLength - sGroupLength
                tGroupDiff = tGrLength - tGroupLength
                sourceNbr = GetSourceNbrFromMap(tempStr)
                targetNbr = GetTargetNbrFromMap(tempStr)
                sNbrstr = "(" & currSourceShapeID & "," & sourceNbr & "," & targetNbr & ","
                tNbrStr = "(" & currSourceShapeID & "," & sourceNbr + sGroupDiff & "," & targetNbr + tGroupDiff & ","
                tempStr = Replace(tempStr, sNbrstr, tNbrStr, 1, 1, CompareMethod.Text)


                sNbrstr = "<" & sStart & "," & sEnd & "," & tStart & "," & tEnd & "," & groupIsTranslated & ">"
                tNbrStr = "<" & sStart & "," & sEnd + sGroupDiff & "," & tStart & "," & tEnd + tGroupDiff & "," & isTranslated & ">"
                tempStr = Replace(tempStr, sNbrstr, tNbrStr, 1, 1, CompareMethod.Text)
                ' pos is set just past the resized group in tempStr, which is where shifting of
                ' the later groups begins.
                pos = InStr(1, tempStr, tNbrStr, CompareMethod.Text) + Len(tNbrStr)

                'shift the following groups by the same difference
                Do While GetGroupsFromMap(temp2Str, i, sStart, sEnd, tStart, tEnd, groupIsTranslated)
                    ' i already points past the resized group, so only the groups after it are
                    ' shifted: by sGroupDiff on the source side and by tGroupDiff on the target
                    ' side. Each is replaced from pos, just past the group shifted before it, so a
                    ' shifted group is never matched again.
                    sNbrstr = "<" & sStart & "," & sEnd & "," & tStart & "," & tEnd & "," & groupIsTranslated & ">"
                    tNbrStr = "<" & sStart + sGroupDiff & "," & sEnd + sGroupDiff & "," & tStart + tGroupDiff & "," & tEnd + tGroupDiff & "," & groupIsTranslated & ">"
                    ' Replace with a start position returns only the text from that position on,
                    ' so Left puts back everything before pos.
                    tempStr = Left(tempStr, pos - 1) & Replace(tempStr, sNbrstr, tNbrStr, pos, 1, CompareMethod.Text)
                    pos = InStr(pos, tempStr, tNbrStr, CompareMethod.Text) + Len(tNbrStr)
                Loop
                ' i is -1 only when GetGroupsFromMap hit a malformed group; reaching the end of
                ' the array leaves i unchanged.
                If i = -1 Then
                    GoTo BadMapping
                End If
                ' shapeMap still holds the entry exactly as read from the tag, so it is the text
                ' that finds the old entry in shrMapStr. All edits were made on the copy in
                ' tempStr.
                shrMapStr = Replace(shrMapStr, shapeMap, tempStr, 1, 1, CompareMethod.Text)
                targetPP.Slides(currSlide).Tags.Add("{FusionTagSlideMappingInfo}", shrMapStr)

            Else
                ' With unchanged lengths, only an untranslated group is rewritten, taking the
                ' caller's flag. A group that is already translated is left alone, and nothing is
                ' written.
                If groupIsTranslated = grNotTranslated Then
                    errMsg2 = "<" & sStart & "," & sEnd & "," & tStart & "," & tEnd & "," & groupIsTranslated & ">"
                    errMsg3 = "<" & sStart & "," & sEnd & "," & tStart & "," & tEnd & "," & isTranslated & ">"
                    tempStr = Replace(tempStr, errMsg2, errMsg3, 1, 1, CompareMethod.Text)
                    shrMapStr = Replace(shrMapStr, shapeMap, tempStr, 1, 1, CompareMethod.Text)
                    targetPP.Slides(currSlide).Tags.Add("{FusionTagSlideMappingInfo}", shrMapStr)
                End If
            End If
            'MXD 35000 update end

        Else
            'in restore mode, just remove all groups in mapping
            sGroupLength = sEnd - sStart + 1
            tGroupLength = tEnd - tStart + 1
            errMsg2 = "<" & sStart & "," & sEnd & "," & tStart & "," & tEnd & "," & groupIsTranslated & ">"
            errMsg3 = ""


            ' Builds one group per source sentence, pairing source sStart + i with target tStart +
            ' i, so <3,4,3,3,1> becomes <3,3,3,3,-1><4,4,4,4,-1>.
            For i = 0 To sGroupLength - 1
                errMsg3 = errMsg3 & "<" & sStart + i & "," & sStart + i & "," & tStart + i & "," & tStart + i & "," & grNotTranslated & ">"
            Next i
            tempStr = Replace(tempStr, errMsg2, errMsg3, 1, 1, CompareMethod.Text)

            'MXD 35000 update begin
            'update for the group which sGroupLength is different from tGroupLength
            If sGroupLength <> tGroupLength Then
                ' this tGroupDiff use to calculate how many group we need to add or delete in the string
                tGroupDiff = sGroupLength - tGroupLength
                ' In that example tGroupDiff is 1, so a later <5,5,4,4,-1> becomes <5,5,5,5,-1>
                ' and the target count in the header grows by 1. The array is re-read from tempStr
                ' so the search below finds the new single groups.
                temp2Str = GetArrayFromShapeMap(tempStr)

                ' i starts just after the inserted single groups, so only the groups after them
                ' are shifted.
                i = InStr(1, temp2Str, errMsg3, CompareMethod.Text) + Len(errMsg3)

                Do While GetGroupsFromMap(temp2Str, i, sStart, sEnd, tStart, tEnd, groupIsTranslated)

                    'MXD 35000 we read temp2Str but update tempStr because tempStr contains all group, 
                    'temp2Str just contains the middle section where the group is found

                    errMsg2 = "<" & sStart & "," & sEnd & "," & tStart & "," & tEnd & "," & groupIsTranslated & ">"

                    errMsg3 = "<" & sStart & "," & sEnd & "," & tStart + tGroupDiff & "," & tEnd + tGroupDiff & "," & groupIsTranslated & ">"

                    tempStr = Replace(tempStr, errMsg2, errMsg3, 1, 1, CompareMethod.Text)
                Loop
                'after adding all group(s), need to update the target number for the shapeID
                sourceNbr = GetSourceNbrFromMap(tempStr)
                targetNbr = GetTargetNbrFromMap(tempStr)

                sNbrstr = "(" & currSourceShapeID & "," & sourceNbr & "," & targetNbr & ","
                errMsg2 = "(" & currSourceShapeID & "," & sourceNbr & "," & targetNbr + tGroupDiff & ","

                tempStr = Replace(tempStr, sNbrstr, errMsg2, 1, 1, CompareMethod.Text)
            End If
            'MXD 35000 update end

            shrMapStr = Replace(shrMapStr, shapeMap, tempStr, 1, 1, CompareMethod.Text)
            targetPP.Slides(currSlide).Tags.Add("{FusionTagSlideMappingInfo}", shrMapStr)

        End If
        Exit Sub
BadMapping:
        ' Reached when the entry, its array, or a group covering seIdx is missing; the tag is not
        ' changed.
        MsgBox("The current slide on the target document has been modified without using Fusion!Please restore the slide using the 'RestoreSlide' function, then translate the slide again.")
    End Sub

    ''' <summary>
    ''' Merges the group &lt;sStartIdx,sEndIdx,tStartIdx,tEndIdx,isTranslated&gt; with the
    ''' one-to-one untranslated group right after it, so the group gains one source and one target
    ''' sentence. For example, &lt;2,2,2,2,1&gt;&lt;3,3,3,3,-1&gt; becomes &lt;2,3,2,3,1&gt;, and
    ''' the header counts do not change. If the pair is not present in exactly that form, a message
    ''' is shown and False is returned without touching the tag.
    ''' </summary>
    Public Function ExpandSourceIndexes(ByVal seIdx As Integer, ByVal sStartIdx As Integer, ByVal sEndIdx As Integer, ByVal tStartIdx As Integer, _
                                        ByVal tEndIdx As Integer, ByVal isTranslated As Integer) As Boolean
        Dim temp1Str As String, temp2Str As String
        Dim pos As Integer
        Dim currSlide As Integer
        Dim currTargetShapeID As String, currSourceShapeID As String
        Dim shrMapStr As String
        Dim shapeMap As String
        Dim mapStr As String
        Dim tempRows As Integer
        Dim tempCols As Integer

        ExpandSourceIndexes = True

        currSlide = targetPP.Tags("{FusionTagCurrentSlide}")
        currTargetShapeID = targetPP.Tags("{FusionTagCurrentShape}")

        If isTable And Val(CurApp.Version) >= 12 Then
            currSourceShapeID = currTargetShapeID & "_r" & targetPP.Tags("{FusionTagCurrentRow}") & "_c" & targetPP.Tags("{FusionTagCurrentColumn}")
        Else
            currSourceShapeID = currTargetShapeID
        End If

        shrMapStr = targetPP.Slides(currSlide).Tags("{FusionTagSlideMappingInfo}")
        shapeMap = "(" & currSourceShapeID & ","
        pos = InStr(1, shrMapStr, shapeMap, CompareMethod.Text)
        If pos = 0 Then
            GoTo BadMapping
        End If

        shapeMap = GetShapeMapFromTag(currSourceShapeID, shrMapStr)

        temp1Str = "<" & sStartIdx & "," & sEndIdx & "," & tStartIdx & "," & tEndIdx & "," & isTranslated & "><" & sEndIdx + 1 & "," & sEndIdx + 1 & "," & tEndIdx + 1 & "," & tEndIdx + 1 & "," & grNotTranslated & ">"
        temp2Str = "<" & sStartIdx & "," & sEndIdx + 1 & "," & tStartIdx & "," & tEndIdx + 1 & "," & isTranslated & ">"

        pos = InStr(1, shapeMap, temp1Str, CompareMethod.Text)
        If pos = 0 Then
            GoTo BadMapping
        End If

        mapStr = Replace(shapeMap, temp1Str, temp2Str, 1, 1, CompareMethod.Text)

        shrMapStr = Replace(shrMapStr, shapeMap, mapStr, 1, 1, CompareMethod.Text)
        targetPP.Slides(currSlide).Tags.Add("{FusionTagSlideMappingInfo}", shrMapStr)
        Exit Function
BadMapping:
        MsgBox("Some of the slide's tags used by Fusion have been damaged!" & vbCrLf & "Please restore the slide using the 'RestoreSlide' method then translate the slide again.", MsgBoxStyle.Critical, "Fusion Error Message")
        ExpandSourceIndexes = False
    End Function

    ''' <summary>
    ''' Takes the last source sentence out of the group
    ''' &lt;sStartIdx,sEndIdx,tStartIdx,tEndIdx,isTranslated&gt;. With newTSen, that sentence
    ''' becomes a new untranslated group with a new target sentence, and later groups move up one
    ''' target sentence. Otherwise the next group takes the sentence over. Returns False after a
    ''' message when the group, or the following group it needs, cannot be read.
    ''' </summary>
    Public Function ShrinkSourceIndexes(ByVal seIdx As Integer, ByVal sStartIdx As Integer, ByVal sEndIdx As Integer, ByVal tStartIdx As Integer, _
                                        ByVal tEndIdx As Integer, ByVal isTranslated As Integer, ByVal newSSen As Boolean, ByVal newTSen As Boolean) As Boolean

        Dim temp1Str As String, temp2Str As String
        Dim extraSen As Integer, extraGrp As Integer
        Dim endPos As Integer, endGrpPos As Integer
        Dim sStart As Integer, sEnd As Integer, tStart As Integer, tEnd As Integer, groupIsTranslated As Integer
        Dim foundGrp As Boolean, pos As Integer
        Dim currSlide As Integer
        Dim currTargetShapeID As String, currSourceShapeID As String
        Dim shrMapStr As String
        Dim shapeMap As String
        Dim tempStr As String
        Dim sourceNbr As Integer, targetNbr As Integer
        Dim sNbrstr As String, tNbrStr As String

        ShrinkSourceIndexes = True
        currSlide = targetPP.Tags("{FusionTagCurrentSlide}")
        currTargetShapeID = targetPP.Tags("{FusionTagCurrentShape}")

        If isTable And Val(CurApp.Version) >= 12 Then
            currSourceShapeID = currTargetShapeID & "_r" & targetPP.Tags("{FusionTagCurrentRow}") & "_c" & targetPP.Tags("{FusionTagCurrentColumn}")
        Else
            currSourceShapeID = currTargetShapeID
        End If

        shrMapStr = targetPP.Slides(currSlide).Tags("{FusionTagSlideMappingInfo}")
        shapeMap = "(" & currSourceShapeID & ","

        pos = InStr(1, shrMapStr, shapeMap, CompareMethod.Text)
        If pos = 0 Then
            GoTo BadMapping
        End If

        shapeMap = GetShapeMapFromTag(currSourceShapeID, shrMapStr)

        tempStr = shapeMap

        If newSSen Then
            extraSen = -1
        Else
            extraSen = -1
        End If

        If newTSen Then
            extraGrp = 0
        Else
            extraGrp = -1
        End If

        sourceNbr = GetSourceNbrFromMap(tempStr)
        targetNbr = GetTargetNbrFromMap(tempStr)

        sNbrstr = "(" & currSourceShapeID & "," & sourceNbr & "," & targetNbr & ","
        ' The source count stays the same, because 1 + extraSen is 0, and the target count grows
        ' by one only with newTSen.
        tNbrStr = "(" & currSourceShapeID & "," & sourceNbr + 1 + extraSen & "," & targetNbr + 1 + extraGrp & ","

        tempStr = Replace(tempStr, sNbrstr, tNbrStr, 1, 1, CompareMethod.Text)

        'replace group str
        temp1Str = "<" & sStartIdx & "," & sEndIdx & "," & tStartIdx & "," & tEndIdx & "," & isTranslated & ">"
        pos = InStr(1, shapeMap, temp1Str, CompareMethod.Text)
        ' endGrpPos is the position in shapeMap just after this group, which is the "<" of the next
        ' group.
        endGrpPos = pos + Len(temp1Str)

        ' With newTSen, <1,2,1,1,1><3,3,2,2,-1> under (12,3,2, becomes
        ' <1,1,1,1,1><2,2,2,2,-1><3,3,3,3,-1> under (12,3,3,. The freed source sentence 2 gets the
        ' new target sentence 2, and the later group shifts on the target side.
        If newTSen Then
            temp2Str = "<" & sStartIdx & "," & sEndIdx + extraSen & "," & tStartIdx & "," & tEndIdx & "," & isTranslated & "><" & sEndIdx + 1 + extraSen & "," & sEndIdx + 1 + extraSen & "," & tEndIdx + 1 & "," & tEndIdx + 1 & "," & grNotTranslated & ">"
        Else
            ' Otherwise the next group starts one source sentence earlier: <1,2,1,1,1><3,3,2,2,-1>
            ' becomes <1,1,1,1,1><2,3,2,2,-1>, and later groups keep their numbers. This needs a
            ' following group, so the shape's last group cannot be shrunk this way.
            If Not GetGroupsFromMap(shapeMap, endGrpPos, sStart, sEnd, tStart, tEnd, groupIsTranslated) Then
                GoTo BadMapping
            End If
            temp1Str = temp1Str & "<" & sStart & "," & sEnd & "," & tStart & "," & tEnd & "," & groupIsTranslated & ">"
            temp2Str = "<" & sStartIdx & "," & sEndIdx + extraSen & "," & tStartIdx & "," & tEndIdx & "," & isTranslated & "><" & sStart + extraSen & "," & sEnd + 1 + extraSen & "," & tStart & "," & tEnd & "," & groupIsTranslated & ">"
        End If

        If pos = 0 Then
            GoTo BadMapping
        End If

        ' Each later group is appended to both the old and the new text, so a single Replace swaps
        ' the whole run from the shrunk group to the end of the array.
        Do While GetGroupsFromMap(shapeMap, endGrpPos, sStart, sEnd, tStart, tEnd, groupIsTranslated)
            temp1Str = temp1Str & "<" & sStart & "," & sEnd & "," & tStart & "," & tEnd & "," & groupIsTranslated & ">"
            temp2Str = temp2Str & "<" & sStart + 1 + extraSen & "," & sEnd + 1 + extraSen & "," & tStart + 1 + extraGrp & "," & tEnd + 1 + extraGrp & "," & groupIsTranslated & ">"
        Loop

        tempStr = Replace(tempStr, temp1Str, temp2Str, 1, 1, CompareMethod.Text)
        shrMapStr = Replace(shrMapStr, shapeMap, tempStr, 1, 1, CompareMethod.Text)

        targetPP.Slides(currSlide).Tags.Add("{FusionTagSlideMappingInfo}", shrMapStr)
        Exit Function

BadMapping:
        MsgBox("The current slide on the target document has been modified without using Fusion!Please restore the slide using the 'RestoreSlide' function, then translate the slide again.")
        ShrinkSourceIndexes = False
    End Function

    ''' <summary>
    ''' Writes a one-to-one, untranslated map for a shape. The source shape found by slIdx and shIdx
    ''' is split into sentences, and an entry keyed by shName replaces any earlier one. For two
    ''' sentences and shName 12, the entry is (12,2,2,[&lt;1,1,1,1,-1&gt;&lt;2,2,2,2,-1&gt;]). Both
    ''' counts are also handed back to the caller.
    ''' </summary>
    Public Sub SetDefaultShapeMapping(ByVal slIdx As Integer, ByVal shIdx As String, ByVal shName As String, ByRef nbrInSource As Integer, ByRef nbrInTarget As Integer)
        Dim shape As PowerPoint.Shape
        Dim isDelimLast As Boolean
        Dim sencount As Integer, i As Integer, pos As Integer
        Dim mapStr As String
        Dim x As String

        shape = GetSourceShapeByID(slIdx, shIdx)
        sencount = NbrOfSentencesInRange(shape.TextFrame.TextRange, isDelimLast)
        ' NbrOfSentencesInRange counts one extra when the text ends in a delimiter, so that extra
        ' is taken off here.
        If isDelimLast Then
            sencount = sencount - 1
        End If
        mapStr = targetPP.Slides(slIdx).Tags("{FusionTagSlideMappingInfo}")
        x = "(" & shName
        pos = InStr(1, mapStr, x, CompareMethod.Text)
        If pos <> 0 Then
            x = GetShapeMapFromTag(shName, mapStr)
            mapStr = Replace(mapStr, x, "", 1, 1, CompareMethod.Text)
        End If
        x = "(" & shName & "," & sencount & "," & sencount & ",["

        For i = 1 To sencount
            x = x & "<" & i & "," & i & "," & i & "," & i & "," & grNotTranslated & ">"
        Next
        x = x & "])"

        ' An empty tag gets braces of its own. Otherwise the new entry goes in before the tag's
        ' closing brace, so a non-empty tag must end with '}'.
        If String.IsNullOrEmpty(mapStr) Then
            mapStr = "{" + x + "}"
        Else
            mapStr = Left(mapStr, Len(mapStr) - 1) & x & "}"
        End If
        targetPP.Slides(slIdx).Tags.Add("{FusionTagSlideMappingInfo}", mapStr)

        nbrInSource = sencount
        nbrInTarget = sencount
    End Sub

    ''' <summary>
    ''' Returns the entry for shName, from the first "(shName," to the next ")" with both included,
    ''' such as (12,3,2,[&lt;1,2,1,1,1&gt;&lt;3,3,2,2,-1&gt;]). Returns an empty string when either
    ''' is missing. Entries written here contain no ")" of their own, so the first one found closes
    ''' the entry.
    ''' </summary>
    Public Function GetShapeMapFromTag(ByVal shName As String, ByVal tagStr As String) As String
        Dim start As Integer, last As Integer, leng As Integer
        Dim strTemp As String

        strTemp = "(" & shName & ","
        start = InStr(1, tagStr, strTemp, CompareMethod.Text)
        If start = 0 Then
            GoTo NotFound
        Else
            last = InStr(start, tagStr, ")", CompareMethod.Text)
            If last = 0 Then
                GoTo NotFound
            End If
            leng = last - start
            GetShapeMapFromTag = Mid(tagStr, start, leng + 1)
        End If
        Exit Function
NotFound:
        GetShapeMapFromTag = ""
    End Function

    ''' <summary>
    ''' Returns the group array with its brackets, such as [&lt;1,2,1,1,1&gt;&lt;3,3,2,2,-1&gt;]. A
    ''' missing '[' gives InStr a start of 0, and a missing ']' gives Mid a negative length. Both
    ''' raise errors, which the Catch turns into an empty string.
    ''' </summary>
    Public Function GetArrayFromShapeMap(ByVal mapStr As String) As String
        Dim pos As Integer, posLast As Integer
        Dim tempStr As String
        Try
            pos = InStr(1, mapStr, "[", CompareMethod.Text)
            posLast = InStr(pos, mapStr, "]", CompareMethod.Text)
            tempStr = Mid(mapStr, pos, posLast - pos + 1)
        Catch ex As Exception
            tempStr = ""
        End Try
        GetArrayFromShapeMap = tempStr
    End Function

    ''' <summary>
    ''' Returns the number between the first and second commas, which is the source sentence count:
    ''' 3 for (12,3,2,[...]). Returns -1 when there is no second comma.
    ''' </summary>
    Public Function GetSourceNbrFromMap(ByVal mapStr As String) As Integer
        Dim start As Integer, last As Integer
        Dim tempNbr As Integer

        start = InStr(1, mapStr, ",", CompareMethod.Text) + 1
        last = InStr(start, mapStr, ",", CompareMethod.Text)
        If start = 0 Or last = 0 Then
            GoTo Err
        End If

        tempNbr = Mid(mapStr, start, last - start)
        GetSourceNbrFromMap = tempNbr
        Exit Function
Err:
        GetSourceNbrFromMap = -1
    End Function

    ''' <summary>
    ''' Returns the number between the second and third commas, which is the target sentence count:
    ''' 2 for (12,3,2,[...]). Returns -1 when the third comma is missing.
    ''' </summary>
    Public Function GetTargetNbrFromMap(ByVal mapStr As String) As Integer
        Dim start As Integer, last As Integer
        Dim tempNbr As Integer

        start = InStr(1, mapStr, ",", CompareMethod.Text) + 1
        start = InStr(start, mapStr, ",", CompareMethod.Text) + 1
        last = InStr(start, mapStr, ",", CompareMethod.Text)
        If start = 0 Or last = 0 Then
            GoTo Err
        End If

        tempNbr = Mid(mapStr, start, last - start)
        GetTargetNbrFromMap = tempNbr
        Exit Function
Err:
        GetTargetNbrFromMap = -1
    End Function

    ''' <summary>
    ''' Counts groups by counting every '&lt;' in mapStr.
    ''' </summary>
    Public Function GetNbrOfGroupsFromMap(ByVal mapStr As String) As Integer
        Dim ndx As Integer, slgCount As Integer
        ndx = 1
        slgCount = 0

        Do While ndx <> 0
            ndx = InStr(ndx, mapStr, "<", CompareMethod.Text)
            If ndx <> 0 Then
                slgCount = slgCount + 1
                ndx = ndx + 1
            End If
        Loop
        GetNbrOfGroupsFromMap = slgCount
    End Function

    ''' <summary>
    ''' Reads the group whose '&lt;' is at 1-based startPos, then moves startPos to the character
    ''' after its '&gt;', which is the next group's '&lt;' or the closing ']'. For
    ''' [&lt;1,2,1,1,1&gt;&lt;3,3,2,2,-1&gt;] and startPos 2, it returns 1, 2, 1, 1, 1 and sets
    ''' startPos to 13. When neither '&lt;' nor '&gt;' is left, it returns False and changes
    ''' nothing. When a separator is missing, it returns False with every output, startPos included,
    ''' set to -1.
    ''' </summary>
    Public Function GetGroupsFromMap(ByVal mapStr As String, ByRef startPos As Integer, ByRef sGrStart As Integer, ByRef sGrEnd As Integer, _
                                     ByRef tGrStart As Integer, ByRef tGrEnd As Integer, ByRef grTranslated As Integer) As Boolean
        Dim start As Integer, last As Integer

        GetGroupsFromMap = True
        If InStr(1, Right(mapStr, Len(mapStr) - startPos + 1), "<", CompareMethod.Text) = 0 And InStr(1, Right(mapStr, Len(mapStr) - startPos + 1), ">", CompareMethod.Text) = 0 Then
            GetGroupsFromMap = False
            Exit Function
        End If

        start = startPos + 1
        last = InStr(start, mapStr, ",", CompareMethod.Text)
        If start = 0 Or last = 0 Then
            GoTo err1
        End If
        sGrStart = Mid(mapStr, start, last - start)

        start = last + 1
        last = InStr(start, mapStr, ",", CompareMethod.Text)
        If start = 0 Or last = 0 Then
            GoTo err1
        End If
        sGrEnd = Mid(mapStr, start, last - start)

        start = last + 1
        last = InStr(start, mapStr, ",", CompareMethod.Text)
        If start = 0 Or last = 0 Then
            GoTo err1
        End If
        tGrStart = Mid(mapStr, start, last - start)

        start = last + 1
        last = InStr(start, mapStr, ",", CompareMethod.Text)
        If start = 0 Or last = 0 Then
            GoTo err1
        End If
        tGrEnd = Mid(mapStr, start, last - start)

        start = last + 1
        last = InStr(start, mapStr, ">", CompareMethod.Text)
        If start = 0 Or last = 0 Then
            GoTo err1
        End If
        grTranslated = Mid(mapStr, start, last - start)
        startPos = last + 1

        Exit Function
err1:
        sGrStart = -1
        sGrEnd = -1
        tGrStart = -1
        tGrEnd = -1
        startPos = -1
        grTranslated = -1
        GetGroupsFromMap = False
    End Function

    ''' <summary>
    ''' Returns the source text from the start of sentence sGrStart to the end of sentence sGrEnd.
    ''' If either sentence cannot be found, it returns an empty range at the start of the shape.
    ''' Each GetSentence call walks the text from its beginning.
    ''' </summary>
    Public Function GetSourceRange(ByVal slIdx As Integer, ByVal shIdx As String, ByVal sGrStart As Integer, ByVal sGrEnd As Integer) As PowerPoint.TextRange
        Dim shape As PowerPoint.Shape
        Dim aTextRange As PowerPoint.TextRange

        Dim sStart As Integer, sEnd As Integer

        shape = GetSourceShapeByID(slIdx, shIdx)
        aTextRange = GetSentence(shape.TextFrame.TextRange, sGrStart)
        If String.IsNullOrEmpty(aTextRange.Text) Then
            GoTo err1
        End If
        sStart = aTextRange.Start
        aTextRange = GetSentence(shape.TextFrame.TextRange, sGrEnd)
        If String.IsNullOrEmpty(aTextRange.Text) Then
            GoTo err1
        End If
        sEnd = aTextRange.Start + aTextRange.Length - 1
        GetSourceRange = shape.TextFrame.TextRange.Characters(sStart, sEnd - sStart + 1)
        Exit Function
err1:
        GetSourceRange = shape.TextFrame.TextRange.Characters(1, 0)
    End Function

    Public Function GetTargetRange(ByVal slIdx As Integer, ByVal shIdx As String, ByVal tGrStart As Integer, ByVal tGrEnd As Integer) As PowerPoint.TextRange
        Dim shape As PowerPoint.Shape
        Dim aTextRange As PowerPoint.TextRange

        Dim tStart As Integer, tEnd As Integer

        shape = GetTargetShapeByID(slIdx, shIdx)
        aTextRange = GetSentence(shape.TextFrame.TextRange, tGrStart)
        If String.IsNullOrEmpty(aTextRange.Text) Then
            GoTo err1
        End If
        tStart = aTextRange.Start
        ' When the group holds a single target sentence, the start sentence also supplies the end,
        ' so the second walk is skipped.
        If tGrEnd > tGrStart Then
            aTextRange = GetSentence(shape.TextFrame.TextRange, tGrEnd)
        End If
        If String.IsNullOrEmpty(aTextRange.Text) Then
            GoTo err1
        End If
        tEnd = aTextRange.Start + aTextRange.Length - 1
        GetTargetRange = shape.TextFrame.TextRange.Characters(tStart, tEnd - tStart + 1)
        Exit Function
err1:
        GetTargetRange = shape.TextFrame.TextRange.Characters(1, 0)
    End Function

    ''' <summary>
    ''' Finds the open segment {0&gt;source&lt;}score{&gt;target&lt;0} in the current target shape,
    ''' and returns the three markers plus the source and target text between them. The middle
    ''' marker must contain the score held in the {FusionTagTransScore} tag exactly. For
    ''' {0&gt;Hello&lt;}85{&gt;Bonjour&lt;0} with score 85, sourceRng is Hello starting at position
    ''' 4 and targetRng is Bonjour starting at 15. Returns False after the damaged-tags message when
    ''' a marker is missing or any step raises an error.
    ''' </summary>
    Public Function GetSegmentRanges(ByRef openRng As PowerPoint.TextRange, ByRef midRng As PowerPoint.TextRange, ByRef endRng As PowerPoint.TextRange, _
                                     ByRef sourceRng As PowerPoint.TextRange, ByRef targetRng As PowerPoint.TextRange) As Boolean
        Dim tempStr As String
        Dim targetShape As PowerPoint.Shape
        Dim targetShapeID As String
        Dim pos As Integer
        Dim sencount As Integer
        Dim currSlide As Integer
        Dim sentenceIdx As Integer

        currSlide = targetPP.Tags("{FusionTagCurrentSlide}")
        targetShapeID = targetPP.Tags("{FusionTagCurrentShape}")
        sentenceIdx = targetPP.Tags("{FusionTagCurrentSentence}")
        sencount = CInt(targetPP.Tags("{FusionTagTransScore}"))
        GetSegmentRanges = True
        targetShape = GetTargetShapeByID(currSlide, targetShapeID)

        On Error GoTo err1
        ' Only the first occurrence of each marker is used, so the shape should hold just one open
        ' segment.
        openRng = targetShape.TextFrame.TextRange.Find("{0>")
        ' For host version 12 or later, a Find result with empty text is treated the same as
        ' Nothing.
        If Val(CurApp.Version) >= 12 And openRng IsNot Nothing Then
            If openRng.Text = "" Then
                openRng = Nothing
            End If
        End If
        If openRng Is Nothing Then
            GoTo err1
        End If
        tempStr = "<}" & targetPP.Tags("{FusionTagTransScore}") & "{>"
        midRng = targetShape.TextFrame.TextRange.Find(tempStr, 1, 0, 0)
        If Val(CurApp.Version) >= 12 And midRng IsNot Nothing Then
            If midRng.Text = "" Then
                midRng = Nothing
            End If
        End If
        If midRng Is Nothing Then
            GoTo err1
        End If
        endRng = targetShape.TextFrame.TextRange.Find("<0}")
        If Val(CurApp.Version) >= 12 And endRng IsNot Nothing Then
            If endRng.Text = "" Then
                endRng = Nothing
            End If
        End If
        If endRng Is Nothing Then
            GoTo err1
        End If

        ' Source text starts three characters after the start of '{0>' and stops before the middle
        ' marker. Target text starts after the whole middle marker and stops before '<0}'.
        sourceRng = targetShape.TextFrame.TextRange.Characters(openRng.Start + Len("{0>"), midRng.Start - (openRng.Start + Len("{0>")))
        targetRng = targetShape.TextFrame.TextRange.Characters(midRng.Start + Len(tempStr), endRng.Start - (midRng.Start + Len(tempStr)))
        Exit Function
err1:
        GetSegmentRanges = False
        MsgBox(DamagedTagsStr, MsgBoxStyle.Critical, "Fusion Error Message")
    End Function

    ''' <summary>
    ''' Puts the caret in the shape recorded as previous in the tags. It goes after the first
    ''' character of the target sentence just before the previous group's start. If that group began
    ''' with sentence 1, it goes at the very start of the shape's text.
    ''' </summary>
    Public Sub MoveCaretToPrevious()
        Dim slIdx As Integer, prevTgtGrStart As Integer
        Dim shIdx As String
        Dim targetShape As PowerPoint.Shape
        Dim prevRng As PowerPoint.TextRange

        slIdx = targetPP.Tags("{FusionTagPreviousSlide}")
        shIdx = targetPP.Tags("{FusionTagPreviousShape}")
        prevTgtGrStart = targetPP.Tags("{FusionTagPreviousTGroupStart}")

        If prevTgtGrStart > 1 Then
            prevRng = GetSentence(GetTargetShapeByID(slIdx, shIdx).TextFrame.TextRange, prevTgtGrStart - 1)
            If Not prevRng Is Nothing Then
                prevRng.Characters(2, 0).Select()
                ReleaseObject(prevRng)
            End If
        Else
            prevRng = GetTargetShapeByID(slIdx, shIdx).TextFrame.TextRange
            If Not prevRng Is Nothing Then
                prevRng.Characters(1, 0).Select()
                ReleaseObject(prevRng)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes delimiters from the front of textStr until a full pass over DelimiterList removes
    ''' nothing. The paragraph-break entry matches vbCrLf for host versions below 12 and vbCr
    ''' otherwise. With '.' and vbCr in the list, "." &amp; vbCr &amp; ". Hi" becomes " Hi".
    ''' Stripping stops at the space, so callers trim afterwards.
    ''' </summary>
    Public Function StripLeadingDelimiters(ByVal textStr As String) As String
        Dim SenIdx As Integer, i As Integer, stripLen As Integer
        Dim doneStrip As Boolean, nextToRemove As String
        Dim retStr As String

        stripLen = 0
        doneStrip = True
        retStr = textStr
        Do While doneStrip
            doneStrip = False
            For i = LBound(DelimiterList) To UBound(DelimiterList)
                nextToRemove = DelimiterList(i)
                If Asc(nextToRemove) = 13 Then
                    If Val(CurApp.Version) < 12 Then
                        nextToRemove = vbCrLf
                    Else
                        nextToRemove = vbCr
                    End If
                End If
                If StrComp(nextToRemove, Left(retStr, Len(nextToRemove)), CompareMethod.Text) = 0 Then
                    doneStrip = True
                    stripLen = stripLen + Len(nextToRemove)
                    retStr = Right(retStr, Len(retStr) - Len(nextToRemove))
                End If
            Next i
        Loop
        StripLeadingDelimiters = retStr
    End Function

    ''' <summary>
    ''' True when every character is whitespace or a delimiter; an empty range also gives True.
    ''' </summary>
    Public Function OnlyDelimsAndWhiteSpace(ByVal textRng As PowerPoint.TextRange) As Boolean
        Dim i As Integer, tempDelIdx As Integer, retBool As Boolean, textLength As Integer
        textLength = textRng.Length
        retBool = True
        For i = 0 To textLength - 1
            If Not (Char.IsWhiteSpace(textRng.Text.Chars(i)) _
            Or IsDelimChar(textRng.Characters(i + 1, 1), tempDelIdx)) Then
                retBool = False
                Exit For
            End If
        Next i
        OnlyDelimsAndWhiteSpace = retBool
    End Function

    ''' <summary>
    ''' Removes every CRLF, CR, LF and vertical tab without replacement, so lines are joined
    ''' directly, unlike StripBreaksInRange, which puts spaces in.
    ''' </summary>
    Public Function StripAllReturns(ByVal Value As String) As String

        Do While InStr(1, Value, vbCrLf, CompareMethod.Text)
            Value = Replace(Value, vbCrLf, "", , , CompareMethod.Text)
        Loop

        Do While InStr(1, Value, vbCr, CompareMethod.Text)
            Value = Replace(Value, vbCr, "", , , CompareMethod.Text)
        Loop

        Do While InStr(1, Value, vbLf, CompareMethod.Text)
            Value = Replace(Value, vbLf, "", , , CompareMethod.Text)
        Loop

        Do While InStr(1, Value, vbVerticalTab, CompareMethod.Text)
            Value = Replace(Value, vbVerticalTab, "", , , CompareMethod.Text)
        Loop

        StripAllReturns = Value
    End Function

    ''' <summary>
    ''' True only for a single space, non-breaking space (160) or tab; paragraph and line breaks do
    ''' not count.
    ''' </summary>
    Public Function isSpace(ByVal Value As String) As Boolean
        Dim retval As Boolean

        retval = False

        If StrComp(Value, " ", CompareMethod.Text) = 0 _
        Or StrComp(Value, Chr(160), CompareMethod.Text) = 0 _
        Or StrComp(Value, vbTab, CompareMethod.Text) = 0 Then
            retval = True
        End If

        isSpace = retval
    End Function

    ''' <summary>
    ''' Moves a text caret forward over spaces, non-breaking spaces, paragraph breaks, line breaks
    ''' and tabs, stopping at the next other character or at the end of the text. The selection and
    ''' window objects are released in Finally even when a range call fails.
    ''' </summary>
    Public Sub MoveCaretToNextsentence()
        Call GetCurWindow()
        Call GetCurSelection()
        Try
            'get target start position
            Dim c As PowerPoint.TextRange, r As PowerPoint.TextRange, s As Integer
            If CurSel.Type = PowerPoint.PpSelectionType.ppSelectionText Then
                s = CurSel.TextRange.Start
                r = GetParentTextRange()
                c = r.Characters(s, 1)
                'find out current sentence
                If Not String.IsNullOrEmpty(c.Text) Then
                    Do While Asc(c.Text) = 32 Or Asc(c.Text) = 160 Or Asc(c.Text) = 13 Or Asc(c.Text) = 11 Or Asc(c.Text) = 9
                        'move to next position
                        s = s + 1
                        c = r.Characters(c.Start + 1, 1)
                        If String.IsNullOrEmpty(c.Text) Then Exit Do
                    Loop
                End If
                ' Selecting the zero-length range at c leaves a plain caret just before that
                ' character.
                c.Characters(1, 0).Select()
            End If
        Finally
            Call ReleaseSelection()
            Call ReleaseWindow()
        End Try
    End Sub

    ''' <summary>
    ''' Moves a text caret back over the spaces, non-breaking spaces, breaks and tabs just before
    ''' it, so it ends right after the previous non-blank character. With the caret before X in "Hi.
    ''' X" (start 6), it moves back to 4, right after the '.'.
    ''' </summary>
    Public Sub MoveCaretToPreviousSentence()

        Dim c As PowerPoint.TextRange, r As PowerPoint.TextRange, s As Integer
        Call GetCurWindow()
        Call GetCurSelection()
        Try
            If CurSel.Type = PowerPoint.PpSelectionType.ppSelectionText Then
                r = GetParentTextRange()
                s = CurSel.TextRange.Start
                Do While s > 0
                    c = r.Characters(s - 1, 1)
                    If Asc(c.Text) = 32 Or Asc(c.Text) = 160 Or Asc(c.Text) = 13 Or Asc(c.Text) = 11 Or Asc(c.Text) = 9 Then
                        s = s - 1
                        c = r.Characters(s - 1, 1)
                    Else
                        Exit Do
                    End If
                Loop
                r.Characters(s, 0).Select()
            End If
        Finally
            Call ReleaseSelection()
            Call ReleaseWindow()
        End Try
    End Sub

    ''' <summary>
    ''' Trims spaces, non-breaking spaces and tabs from both ends and leaves line breaks in place.
    ''' For vbTab &amp; " Hi " the result is "Hi".
    ''' </summary>
    Public Function AdvanceTrim(ByVal textStr As String) As String
        Dim retStr As String
        retStr = textStr
        Do While StrComp(" ", Left(retStr, 1), CompareMethod.Text) = 0 _
        Or StrComp(Chr(160), Left(retStr, 1), CompareMethod.Text) = 0 _
        Or StrComp(vbTab, Left(retStr, 1), CompareMethod.Text) = 0
            retStr = Right(retStr, Len(retStr) - 1)
        Loop
        Do While StrComp(" ", Right(retStr, 1), CompareMethod.Text) = 0 _
        Or StrComp(Chr(160), Right(retStr, 1), CompareMethod.Text) = 0 _
        Or StrComp(vbTab, Right(retStr, 1), CompareMethod.Text) = 0
            retStr = Left(retStr, Len(retStr) - 1)
        Loop
        AdvanceTrim = retStr
    End Function

    ''' <summary>
    ''' Returns the delimiter whose last occurrence lies furthest right in the text, or an empty
    ''' string when none occurs. For "Hi. Bye!" with '.' and '!' in the list, the result is "!".
    ''' </summary>
    Public Function GetLastDelimiter(ByVal textRng As PowerPoint.TextRange) As String
        Dim i As Integer, tempPos As Integer, lastDelimLen As Integer
        Dim delimRng As String, lastPos As Integer
        delimRng = textRng.Text & " "
        lastPos = 0
        For i = LBound(DelimiterList) To UBound(DelimiterList)
            tempPos = InStrRev(delimRng, DelimiterList(i), , CompareMethod.Text)
            If tempPos > lastPos Then
                lastPos = tempPos
                lastDelimLen = Len(DelimiterList(i))
            End If
        Next i
        If lastPos <> 0 Then
            GetLastDelimiter = Mid(delimRng, lastPos, lastDelimLen)
        Else
            GetLastDelimiter = ""
        End If
    End Function
End Module
