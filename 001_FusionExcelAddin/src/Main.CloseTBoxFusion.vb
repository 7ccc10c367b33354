' Writes an HTML-like formatted string into a named text box or cell comment as plain text, then
' rebuilds its formatting through character ranges. The target sheet, shape name and target kind
' come from cells C1, A1 and C2 of the reference sheet in fusBook. The text is cleaned in stages:
' line breaks, a fixed-length wrapper, then FONT, combined bold-italic, bold, italic and underline
' tags, and finally entity codes. Each tag pass records the position and attributes of the
' enclosed text in parallel arrays indexed by i, and any removal that pulls text left also shifts
' the positions already recorded. After the plain text is written, the shape is selected, its
' characters are reset to Arial 10 regular, and each recorded segment is formatted over that base.
Option Strict Off
Option Explicit On

Imports Microsoft.Office.Interop
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices

Partial Public Module Main

    ''' <summary>
    ''' resString carries the formatted text to apply, and mapStr is handed to AddMappingInfo once
    ''' writing finishes.
    ''' </summary>
    Public Sub CloseTBoxFusion(ByVal resString As String, ByVal mapStr As String)
        ' These two early exits happen before SetBusy, so none of the cleanup in the outer Finally
        ' runs for them.
        If Util.isSet = False Then
            If SetDocs(False) = False Then
                Exit Sub
            End If
        End If
        If DocumentManagement.IsDocumentReady() = False Then
            Exit Sub
        End If

        ' Busy state is set here and cleared only by SetReady in the outer Finally.
        SetBusy()

        ' The reference sheet stores which sheet to write to (C1), the shape name (A1) and whether
        ' the target is a text box or a comment (C2).
        sheetName = fusBook.Sheets(FusionRefSheet).Range("C1").value
        tBoxName = fusBook.Sheets(FusionRefSheet).Range("A1").value
        openType = fusBook.Sheets(FusionRefSheet).Range("C2").value
        Dim tBox As Excel.TextBox = Nothing
        Dim cmt As Excel.Comment = Nothing
        Dim resText As String
        Dim Shts As Excel.Worksheet
        Dim K As Integer
        Dim pos As Integer
        Dim i As Integer
        Dim j As Integer
        Dim Blue As Integer
        Dim Green As Integer
        Dim Red As Integer
        Dim aWord As String
        Dim locStart() As Integer
        Dim locBold() As Integer
        Dim locEndBold() As Integer
        Dim fontName() As String
        Dim fontStyle() As String
        Dim fontSize() As Integer
        Dim fontStrike() As Boolean
        Dim fontSuper() As Boolean
        Dim fontSub() As Boolean
        Dim fontItalic() As Boolean
        Dim fontBold() As Boolean
        Dim fontUnderline() As Integer
        Dim fontColor() As Long
        Dim idFlag() As Integer
        Dim IntervalSize As Integer

        Shts = fusBook.Sheets(sheetName)

        Try
            fusBook.Activate()
            ' Any openType other than the two known kinds leaves through the Finally, which still
            ' adds the mapping info and closes the box.
            If openType = TBoxType Then
                tBox = Shts.Shapes.Item(tBoxName).DrawingObject
            ElseIf openType = TCommentType Then
                ' Excel versions below 12 reach the comment through its shape's DrawingObject, so
                ' for them tBox is filled and cmt stays Nothing. Later versions search the sheet's
                ' comments by shape name.
                If Val(CurApp.Version) < 12 Then
                    tBox = Shts.Shapes.Item(tBoxName).DrawingObject
                Else
                    For Each cmt In Shts.Comments
                        If StrComp(tBoxName, cmt.Shape.Name) = 0 Then
                            Exit For
                        End If
                    Next
                End If
            Else
                Exit Sub
            End If
            ' The old content is cleared before anything else, so an empty resString leaves the
            ' target blank.
            If Not (tBox Is Nothing) Then
                tBox.Text = "" 'get rid of any text
            ElseIf Not (cmt Is Nothing) Then
                ' Text without a start position replaces the whole comment.
                cmt.Text("")
            End If

            ' setSizeArrays fills HTMLSizes and FONTSizes, which the size= lookup in the FONT pass
            ' reads.
            setSizeArrays() ' Set the HTMLSizes and FONTSizes Arrays
            K = 1
            ' Leaving here still runs the outer Finally: ready state, COM release, mapping info
            ' and CloseTBox.
            If resString = "" Then
                Exit Sub
            End If
            resText = Replace(resString, "<br>", vbLf, 1, -1, vbTextCompare)
            ' Entry 1 of every array is a base record with idFlag -1. The formatting loop starts
            ' at entry 2, so entry 1 is never applied as a segment. Its locStart is overwritten
            ' with the final text length.
            i = 1 'first Text to be input in the Textbox
            ReDim Preserve locBold(i)
            locBold(i) = 1
            ReDim Preserve locEndBold(i)
            locEndBold(i) = 42
            ReDim Preserve locStart(i)
            ReDim Preserve fontName(i)
            fontName(i) = "Arial"
            ReDim Preserve fontStyle(i)
            fontStyle(i) = "Regular"
            ReDim Preserve fontSize(i)
            fontSize(i) = 10
            ReDim Preserve fontStrike(i)
            fontStrike(i) = False
            ReDim Preserve fontSuper(i)
            fontSuper(i) = False
            ReDim Preserve fontSub(i)
            fontSub(i) = False
            ReDim Preserve fontItalic(i)
            fontItalic(i) = False
            ReDim Preserve fontBold(i)
            fontBold(i) = False
            ReDim Preserve fontUnderline(i)
            ' -4142 is Excel's value for no underline, the same as xlUnderlineStyleNone used in
            ' the reset further down.
            fontUnderline(i) = -4142
            ReDim Preserve fontColor(i)
            fontColor(i) = 0
            ReDim Preserve idFlag(i)
            idFlag(i) = -1
            'FINDS the attributes of each text segment that has a new font name, size or color
            resText = Mid(resText, 43, Len(resText) - 49)
            ' The line above drops the first 42 and last 7 characters (Len - 49 = Len - 42 - 7).
            ' Each pass of this loop takes the leftmost remaining <FONT tag. locBold is where the
            ' tag opens, locEndBold is its first ">", and locStart is the first "</FONT>" after
            ' it.
            While InStr(1, resText, "<FONT", vbTextCompare) > 0
                i = i + 1
                ReDim Preserve locBold(i)
                locBold(i) = InStr(1, resText, "<FONT", vbTextCompare)
                ReDim Preserve locEndBold(i)
                locEndBold(i) = InStr(locBold(i), resText, ">", vbTextCompare)
                ReDim Preserve locStart(i)
                locStart(i) = InStr(locBold(i), resText, "</FONT>", vbTextCompare)
                'Look for Face=
                ReDim Preserve fontName(i)
                ' The face value must start before the tag's closing ">". Otherwise a face=
                ' belonging to a later tag would be picked up, and the font falls back to Arial.
                j = InStr(locBold(i), resText, "face=" & Convert.ToChar(34), vbTextCompare)
                If (j < locEndBold(i)) And (j <> 0) Then
                    ' Keeping Len - (j + 5) characters from the right makes the text start at
                    ' position j + 6. That is the first character after face=" (six characters),
                    ' and the next quote ends the name.
                    aWord = VB.Right(resText, Len(resText) - (j + 5))
                    j = InStr(1, aWord, Convert.ToChar(34), vbTextCompare)
                    aWord = VB.Left(aWord, j - 1)
                    fontName(i) = aWord
                Else
                    fontName(i) = "Arial"
                End If
                ReDim Preserve fontStyle(i)
                fontStyle(i) = "Regular"
                'look for size=
                ReDim Preserve fontSize(i)
                j = InStr(locBold(i), resText, "size=", vbTextCompare)
                If (j < locEndBold(i)) And (j <> 0) Then
                    ' Only the single character right after "size=" is looked up in HTMLSizes. Its
                    ' match in FONTSizes becomes the point size, and a value with no match falls
                    ' back to 10.
                    aWord = Mid(resText, j + 5, 1)
                    fontSize(i) = -1
                    For k = LBound(HTMLSizes) To UBound(HTMLSizes)
                        If StrComp(HTMLSizes(k), aWord, vbTextCompare) = 0 Then
                            fontSize(i) = CInt(FONTSizes(k))
                        End If
                    Next
                    If fontSize(i) = -1 Then
                        fontSize(i) = 10
                    End If
                Else
                    fontSize(i) = 10
                End If

                ReDim Preserve fontStrike(i)
                fontStrike(i) = False
                ReDim Preserve fontSuper(i)
                fontSuper(i) = False
                ReDim Preserve fontSub(i)
                fontSub(i) = False
                ReDim Preserve fontItalic(i)
                fontItalic(i) = False
                ReDim Preserve fontBold(i)
                fontBold(i) = False
                ReDim Preserve fontUnderline(i)
                fontUnderline(i) = -4142
                ReDim Preserve fontColor(i)
                'Look for Color=
                j = InStr(locBold(i), resText, "color=" & Convert.ToChar(34), vbTextCompare)
                ' Right(Len - (j + 7)) starts at j + 8, one character past the opening quote of
                ' color=", and the next six characters are read as three hex pairs.
                If (j < locEndBold(i)) And (j <> 0) Then
                    aWord = VB.Right(resText, Len(resText) - (j + 7))
                    aWord = VB.Left(aWord, 6)
                    Blue = HexToDec(VB.Left(aWord, 2))
                    Green = HexToDec(Mid(aWord, 3, 2))
                    Red = HexToDec(VB.Right(aWord, 2))
                    ' RGB takes red, green and blue in that order. So the first hex pair becomes
                    ' red and the last becomes blue, whatever the local variable names say.
                    fontColor(i) = RGB(Blue, Green, Red)
                Else
                    fontColor(i) = 0
                End If
                ReDim Preserve idFlag(i)
                idFlag(i) = 0
                ' This removes the opening tag and the seven-character closing tag and keeps the
                ' text between them. For example, "ab<FONT size=4>xy</FONT>z" gives locBold 3,
                ' locEndBold 15 and locStart 18, and the result is "abxyz".
                resText = VB.Left(resText, locBold(i) - 1) & Mid(resText, locEndBold(i) + 1, locStart(i) - locEndBold(i) - 1) & Right(resText, Len(resText) - locStart(i) - 6)
                ' Subtracting the opening tag's length (13 in the example) turns locStart into the
                ' position just past the enclosed text (18 - 13 = 5). Characters(3, 5 - 3) then
                ' covers exactly "xy".
                locStart(i) = locStart(i) - (locEndBold(i) - locBold(i) + 1)
            End While
            'FINDS the text segments that are Bold and Italic
            While InStr(1, resText, "<B><I>", vbTextCompare) > 0
                ' The combined pair is handled before plain bold and italic because "<B>" is the
                ' start of "<B><I>". A bold pass run first would match only half of the pair.
                i = i + 1
                ReDim Preserve locBold(i)
                locBold(i) = InStr(1, resText, "<B><I>", vbTextCompare)
                ReDim Preserve locEndBold(i)
                locEndBold(i) = locBold(i) + 5
                ReDim Preserve locStart(i)
                locStart(i) = InStr(locBold(i), resText, "</I></B>", vbTextCompare)
                ReDim Preserve fontName(i)
                fontName(i) = "Arial"
                ReDim Preserve fontStyle(i)
                fontStyle(i) = "Bold Italic"
                ReDim Preserve fontSize(i)
                fontSize(i) = 10
                ReDim Preserve fontStrike(i)
                fontStrike(i) = False
                ReDim Preserve fontSuper(i)
                fontSuper(i) = False
                ReDim Preserve fontSub(i)
                fontSub(i) = False
                ReDim Preserve fontItalic(i)
                fontItalic(i) = False
                ReDim Preserve fontBold(i)
                fontBold(i) = False
                ReDim Preserve fontUnderline(i)
                fontUnderline(i) = -4142
                ReDim Preserve fontColor(i)
                fontColor(i) = 0
                ReDim Preserve idFlag(i)
                idFlag(i) = 1
                ' The opening pair is six characters (locBold to locBold + 5), and the closing
                ' "</I></B>" is eight, cut by skipping locStart + 7.
                resText = VB.Left(resText, locBold(i) - 1) & Mid(resText, locEndBold(i) + 1, locStart(i) - locEndBold(i) - 1) & Right(resText, Len(resText) - locStart(i) - 7)
                locStart(i) = locStart(i) - (locEndBold(i) - locBold(i) + 1)
                ' Fourteen characters, both tags together, are removed. Every earlier entry whose
                ' start or end lies past this tag's start is moved back by that amount.
                Blue = 14
                ' Entry 1 is skipped because its positions are not used as a segment.
                For j = 2 To i - 1
                    If locBold(j) > locBold(i) Then
                        locBold(j) = locBold(j) - Blue
                        locEndBold(j) = locEndBold(j) - Blue
                    End If
                    If locStart(j) > locBold(i) Then
                        locStart(j) = locStart(j) - Blue
                    End If

                Next
            End While
            'FINDS the text segments that are Bold
            While InStr(1, resText, "<B>", vbTextCompare) > 0
                ' Each plain bold pass removes "<B>" (3 characters) and "</B>" (4 characters), 7
                ' in total. Entries recorded earlier, including FONT segments, are then moved back
                ' by that amount.
                i = i + 1
                ReDim Preserve locBold(i)
                locBold(i) = InStr(1, resText, "<B>", vbTextCompare)
                ReDim Preserve locEndBold(i)
                locEndBold(i) = locBold(i) + 2
                ReDim Preserve locStart(i)
                locStart(i) = InStr(locBold(i), resText, "</B>", vbTextCompare)
                ReDim Preserve fontName(i)
                fontName(i) = "Arial"
                ReDim Preserve fontStyle(i)
                fontStyle(i) = "Bold"
                ReDim Preserve fontSize(i)
                fontSize(i) = 10
                ReDim Preserve fontStrike(i)
                fontStrike(i) = False
                ReDim Preserve fontSuper(i)
                fontSuper(i) = False
                ReDim Preserve fontSub(i)
                fontSub(i) = False
                ReDim Preserve fontItalic(i)
                fontItalic(i) = False
                ReDim Preserve fontBold(i)
                fontBold(i) = False
                ReDim Preserve fontUnderline(i)
                fontUnderline(i) = -4142
                ReDim Preserve fontColor(i)
                fontColor(i) = 0
                ReDim Preserve idFlag(i)
                idFlag(i) = 1
                resText = VB.Left(resText, locBold(i) - 1) & Mid(resText, locEndBold(i) + 1, locStart(i) - locEndBold(i) - 1) & Right(resText, Len(resText) - locStart(i) - 3)
                locStart(i) = locStart(i) - (locEndBold(i) - locBold(i) + 1)
                'if a <b> is found adjust all the unadjusted locations
                Blue = 7
                For j = 2 To i - 1
                    If locBold(j) > locBold(i) Then
                        locBold(j) = locBold(j) - Blue
                        locEndBold(j) = locEndBold(j) - Blue
                    End If
                    If locStart(j) > locBold(i) Then
                        locStart(j) = locStart(j) - Blue
                    End If
                Next
            End While
            'FINDS the text segments that are Italic
            While InStr(1, resText, "<I>", vbTextCompare) > 0
                ' The italic pass follows the bold pattern with its own tags. Both record idFlag
                ' 1, so only FontStyle is later applied to the range.
                i = i + 1
                ReDim Preserve locBold(i)
                locBold(i) = InStr(1, resText, "<I>", vbTextCompare)
                ReDim Preserve locEndBold(i)
                locEndBold(i) = locBold(i) + 2
                ReDim Preserve locStart(i)
                locStart(i) = InStr(locBold(i), resText, "</I>", vbTextCompare)
                ReDim Preserve fontName(i)
                fontName(i) = "Arial"
                ReDim Preserve fontStyle(i)
                fontStyle(i) = "Italic"
                ReDim Preserve fontSize(i)
                fontSize(i) = 10
                ReDim Preserve fontStrike(i)
                fontStrike(i) = False
                ReDim Preserve fontSuper(i)
                fontSuper(i) = False
                ReDim Preserve fontSub(i)
                fontSub(i) = False
                ReDim Preserve fontItalic(i)
                fontItalic(i) = False
                ReDim Preserve fontBold(i)
                fontBold(i) = False
                ReDim Preserve fontUnderline(i)
                fontUnderline(i) = -4142
                ReDim Preserve fontColor(i)
                fontColor(i) = 0
                ReDim Preserve idFlag(i)
                idFlag(i) = 1
                resText = VB.Left(resText, locBold(i) - 1) & Mid(resText, locEndBold(i) + 1, locStart(i) - locEndBold(i) - 1) & Right(resText, Len(resText) - locStart(i) - 3)
                locStart(i) = locStart(i) - (locEndBold(i) - locBold(i) + 1)
                'if a <i> is found adjust all the unadjusted locations
                Blue = 7
                For j = 2 To i - 1
                    If locBold(j) > locBold(i) Then
                        locBold(j) = locBold(j) - Blue
                        locEndBold(j) = locEndBold(j) - Blue
                    End If
                    If locStart(j) > locBold(i) Then
                        locStart(j) = locStart(j) - Blue
                    End If
                Next
            End While
            ' The underline pass records idFlag 2 and underline style 2, which is applied later as
            ' the range's Underline value.
            While InStr(1, resText, "<U>", vbTextCompare) > 0
                i = i + 1
                ReDim Preserve locBold(i)
                locBold(i) = InStr(1, resText, "<U>", vbTextCompare)
                ReDim Preserve locEndBold(i)
                locEndBold(i) = locBold(i) + 2
                ReDim Preserve locStart(i)
                locStart(i) = InStr(locBold(i), resText, "</U>", vbTextCompare)
                ReDim Preserve fontName(i)
                fontName(i) = "Arial"
                ReDim Preserve fontStyle(i)
                fontStyle(i) = "Regular"
                ReDim Preserve fontSize(i)
                fontSize(i) = 10
                ReDim Preserve fontStrike(i)
                fontStrike(i) = False
                ReDim Preserve fontSuper(i)
                fontSuper(i) = False
                ReDim Preserve fontSub(i)
                fontSub(i) = False
                ReDim Preserve fontItalic(i)
                fontItalic(i) = False
                ReDim Preserve fontBold(i)
                fontBold(i) = False
                ReDim Preserve fontUnderline(i)
                fontUnderline(i) = 2
                ReDim Preserve fontColor(i)
                fontColor(i) = 0
                ReDim Preserve idFlag(i)
                idFlag(i) = 2
                resText = VB.Left(resText, locBold(i) - 1) & Mid(resText, locEndBold(i) + 1, locStart(i) - locEndBold(i) - 1) & Right(resText, Len(resText) - locStart(i) - 3)
                locStart(i) = locStart(i) - (locEndBold(i) - locBold(i) + 1)
                'if a <u> is found adjust all the unadjusted locations
                Blue = 7
                For j = 2 To i - 1
                    If locBold(j) > locBold(i) Then
                        locBold(j) = locBold(j) - Blue
                        locEndBold(j) = locEndBold(j) - Blue
                    End If
                    If locStart(j) > locBold(i) Then
                        locStart(j) = locStart(j) - Blue
                    End If
                Next
            End While
            ' setHTMLArrays fills HTMLCodes and its matching HTMLChars, which this loop uses to
            ' turn entity codes back into characters.
            setHTMLArrays()
            k = 1
            ' k moves from one "&" to the next. Text before k has already been checked, so InStr
            ' from k does not revisit it.
            While InStr(k, resText, "&", vbTextCompare) > 0
                k = InStr(k, resText, "&", vbTextCompare)
                For j = LBound(HTMLCodes) To UBound(HTMLCodes)
                    If StrComp(Mid(resText, k, Len(HTMLCodes(j))), HTMLCodes(j), vbTextCompare) = 0 Then
                        ' Replace with start 1 and count 1 changes the first occurrence in the
                        ' whole text. Earlier codes were already replaced, so that occurrence is
                        ' normally the one at k.
                        resText = Replace(resText, HTMLCodes(j), HTMLChars(j), 1, 1, vbTextCompare)
                        ' The text shrinks by the code length minus one, which assumes each
                        ' replacement is a single character. For example, a five-character code
                        ' moves later segments back by 4.
                        Blue = Len(HTMLCodes(j)) - 1
                        For Green = 2 To i
                            If locBold(Green) > k Then
                                locBold(Green) = locBold(Green) - Blue
                                locEndBold(Green) = locEndBold(Green) - Blue
                            End If
                            If locStart(Green) > k Then
                                locStart(Green) = locStart(Green) - Blue
                            End If
                        Next
                    End If
                Next
                k = k + 1
            End While
            ' The base entry's locStart now holds the final plain-text length.
            locStart(1) = Len(resText)
            'use this to insert it into the textbox
            If Val(CurApp.Version) < 12 Then
                For k = 1 To Len(resText) Step 254
                    tBox.Characters(k, 254).Text = Mid(resText, k, 254)
                Next
            Else
                If openType = TBoxType Then
                    tBox.Text = resText
                ElseIf openType = TCommentType Then
                    For k = 1 To Len(resText) Step 254
                        cmt.Text(Mid(resText, k, 254), k)
                    Next
                End If
            End If
            ' The shape is selected so that GetCurSel can pick it up as CurSelection, which is
            ' where the character formatting below is applied.
            fusBook.Activate()
            If Not (tBox Is Nothing) Then
                tBox.Select()
            ElseIf Not (cmt Is Nothing) Then
                cmt.Shape.Select()
            End If
            GetCurSel()
            Try
                ' Everything is reset first so formatting kept by the shape does not show through
                ' where no segment applies.
                With CurSelection.Characters(Start:=1, Length:=Len(resText)).Font
                    .name = "Arial"
                    .FontStyle = "Regular"
                    .Size = 10
                    .Strikethrough = False
                    .Superscript = False
                    .subScript = False
                    .OutlineFont = False
                    .Shadow = False
                    .Underline = Excel.XlUnderlineStyle.xlUnderlineStyleNone
                    .color = 0
                End With
                ' Segments are applied in the order they were recorded: font face, size and color
                ' first, then style, then underline. Each case sets only its own properties, so
                ' overlapping segments add together.
                For k = 2 To i
                    Select Case idFlag(k)
                        Case 0
                            ' Length is locStart - locBold because locStart is the position just
                            ' past the segment's last character.
                            With CurSelection.Characters(Start:=locBold(k), Length:=locStart(k) - locBold(k)).Font
                                .name = fontName(k)
                                .Size = fontSize(k)
                                .color = fontColor(k)
                            End With
                        Case 1
                            With CurSelection.Characters(Start:=locBold(k), Length:=locStart(k) - locBold(k)).Font
                                .FontStyle = fontStyle(k)
                            End With
                        Case 2
                            With CurSelection.Characters(Start:=locBold(k), Length:=locStart(k) - locBold(k)).Font
                                .Underline = fontUnderline(k)
                            End With
                    End Select
                Next
            Finally
                ' The selection is released even if a formatting call throws, before the outer
                ' cleanup runs.
                ReleaseSel()
            End Try
        Finally
            'enable controls for interactivity
            SetReady()
            ' Only the target object that was actually found is released. The comment path in
            ' later versions fills cmt, and the other paths fill tBox.
            If Not (tBox Is Nothing) Then
                ReleaseObject(tBox)
            End If
            If Not (cmt Is Nothing) Then
                ReleaseObject(cmt)
            End If
            ' Mapping info is added and the box closed on every exit from the outer Try, including
            ' the empty-text and unknown-type exits.
            AddMappingInfo(mapStr)
            CloseTBox(False)
        End Try
    End Sub
End Module
