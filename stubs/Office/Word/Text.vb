' Stand-in for Word's text model (Microsoft.Office.Interop.Word): stories hold their text as a
' character sequence with per-character formatting; ranges (and the selection) are live positions
' that move with every edit made before them, as Word's do. Fields, inline shapes and footnote
' references are characters in the text, as in Word: Chr(19) code Chr(20) result Chr(21), Chr(1),
' Chr(2).

''' <summary>The formatting of one character. Paragraph formatting sits on the paragraph mark.</summary>
Friend Class CharFmt
    Public Const Unset As Integer = Integer.MinValue
    Public Style As String = ""
    Public Hidden As Integer = Unset
    Public Color As Integer = Unset
    Public Language As Integer = 1033
    Public Shape As String = ""
    Public Note As Footnote
    Public NoteText As String
    Public ParaShading As Integer = Unset
    Public ParaBorder As Integer = 0
    Public ParaBorderColor As Integer = Unset

    Public Function Clone() As CharFmt
        Return CType(MemberwiseClone(), CharFmt)
    End Function

    ''' <summary>The stand-in's file form: name=value pairs of what differs from the default.</summary>
    Public Function Save() As String
        Dim d As New CharFmt, parts As New List(Of String)
        For Each f In GetType(CharFmt).GetFields()
            If f.IsLiteral OrElse f.Name = "Note" OrElse f.Name = "NoteText" Then Continue For
            Dim v = f.GetValue(Me)
            If Not Equals(v, f.GetValue(d)) Then parts.Add(f.Name & "=" & Escape(CStr(v)).Replace(";", "\x3B"))
        Next
        Return String.Join(";", parts)
    End Function

    Public Shared Function Load(ByVal s As String) As CharFmt
        Dim c As New CharFmt
        For Each p In s.Split(";"c)
            Dim i = p.IndexOf("="c)
            If i < 0 Then Continue For
            Dim f = GetType(CharFmt).GetField(p.Substring(0, i))
            Dim v = Unescape(p.Substring(i + 1))
            If f IsNot Nothing Then f.SetValue(c, If(f.FieldType Is GetType(String), CObj(v), CObj(CInt(v))))
        Next
        Return c
    End Function

    Friend Shared Function Escape(ByVal s As String) As String
        Dim b As New Global.System.Text.StringBuilder
        For Each ch In s
            If ch = "\"c Then
                b.Append("\\")
            ElseIf AscW(ch) < 32 Then
                b.Append("\x" & AscW(ch).ToString("X2"))
            Else
                b.Append(ch)
            End If
        Next
        Return b.ToString()
    End Function

    Friend Shared Function Unescape(ByVal s As String) As String
        Return Global.System.Text.RegularExpressions.Regex.Replace(s, "\\(\\|x[0-9A-F]{2})",
            Function(m) If(m.Value = "\\", "\", ChrW(Convert.ToInt32(m.Value.Substring(2), 16)).ToString()))
    End Function
End Class

''' <summary>One story of a document (main text, footnotes, a header …): the characters, their
''' formatting and the live ranges on it.</summary>
Friend Class Story
    Public ReadOnly Doc As Document
    Public ReadOnly Type As WdStoryType
    Public ReadOnly Text As New Global.System.Text.StringBuilder
    Public ReadOnly Fmts As New List(Of CharFmt)
    Private ReadOnly live As New List(Of WeakReference)

    Public Sub New(ByVal aDoc As Document, ByVal aType As WdStoryType)
        Doc = aDoc
        Type = aType
        Text.Append(vbCr)
        Fmts.Add(New CharFmt)
    End Sub

    Public ReadOnly Property Length As Integer
        Get
            Return Text.Length
        End Get
    End Property

    Public Function Whole() As Range
        Return New Range(Me, 0, Length)
    End Function

    Private pruneAt As Integer = 64

    Public Sub Register(ByVal r As Range)
        If live.Count > pruneAt Then
            live.RemoveAll(Function(w) Not w.IsAlive)
            pruneAt = live.Count * 2 + 64
        End If
        live.Add(New WeakReference(r))
    End Sub

    Public Sub Unregister(ByVal r As Range)
        live.RemoveAll(Function(w) w.Target Is r)
    End Sub

    ''' <summary>The formatting text typed at p takes: that of the character before, unless that
    ''' is a paragraph mark, else that of the character at p.</summary>
    Public Function FmtAt(ByVal p As Integer) As CharFmt
        Dim f As CharFmt
        If p > 0 AndAlso p - 1 < Fmts.Count AndAlso Text(p - 1) <> vbCr Then
            f = Fmts(p - 1).Clone()
        ElseIf p < Fmts.Count Then
            f = Fmts(p).Clone()
        Else
            f = New CharFmt
        End If
        f.Shape = ""
        f.Note = Nothing
        f.NoteText = Nothing
        f.ParaShading = CharFmt.Unset : f.ParaBorder = 0 : f.ParaBorderColor = CharFmt.Unset
        Return f
    End Function

    ''' <summary>Replaces [a, b) by s with the formats given (or those of the place), moving the
    ''' live ranges as Word does: ranges holding the whole span hold the new text, ranges after it
    ''' shift, ranges inside it shrink to its start. Returns the length of the new text.</summary>
    Public Function Replace(ByVal a As Integer, ByVal b As Integer, ByVal s As String, Optional ByVal f As List(Of CharFmt) = Nothing) As Integer
        a = Math.Max(0, Math.Min(a, Length))
        b = Math.Max(a, Math.Min(b, Length))
        If f Is Nothing Then
            s = s.Replace(vbCrLf, vbCr).Replace(vbLf, vbCr)
            ' New paragraph marks take the paragraph format of the paragraph they split.
            Dim one = FmtAt(a), mark = a
            While mark < Length - 1 AndAlso Text(mark) <> vbCr
                mark += 1
            End While
            f = New List(Of CharFmt)
            For Each ch In s
                Dim c = one.Clone()
                If ch = vbCr AndAlso mark < Length Then
                    c.ParaShading = Fmts(mark).ParaShading : c.ParaBorder = Fmts(mark).ParaBorder : c.ParaBorderColor = Fmts(mark).ParaBorderColor
                End If
                f.Add(c)
            Next
        End If
        ' Word keeps the last paragraph mark of a story.
        If b = Length AndAlso a < b Then b -= 1
        If a = Length AndAlso Length > 0 Then a -= 1 : b = a
        Dim removed = Fmts.GetRange(a, b - a)
        Text.Remove(a, b - a)
        Fmts.RemoveRange(a, b - a)
        Text.Insert(a, s)
        Fmts.InsertRange(a, f)
        Dim n = s.Length, d = n - (b - a)
        Dim shift = Function(p As Integer) If(p >= b, p + d, If(p > a, a, p))
        For Each w In live.ToArray()
            Dim r = TryCast(w.Target, Range)
            If r Is Nothing Then Continue For
            Dim rs = r.S, re = r.E
            If b > a Then
                rs = shift(rs)
                re = shift(re)
            Else
                If rs >= a Then rs += n
                If re > a OrElse (re = a AndAlso r.S >= a) Then re += n
            End If
            r.S = rs
            r.E = Math.Max(rs, re)
        Next
        Doc.Edited(Me, removed, f)
        Return n
    End Function
End Class

''' <summary>A live span of a story.</summary>
Public Class Range
    Friend St As Story
    Friend S As Integer
    Friend E As Integer
    Private myFind As Find

    Friend Sub New(ByVal aStory As Story, ByVal aStart As Integer, ByVal anEnd As Integer)
        Place(aStory, aStart, anEnd)
    End Sub

    Friend Sub Place(ByVal aStory As Story, ByVal aStart As Integer, ByVal anEnd As Integer)
        If aStory IsNot St Then
            If St IsNot Nothing Then St.Unregister(Me)
            St = aStory
            St.Register(Me)
        End If
        S = Clamp(aStart)
        E = Math.Max(S, Clamp(anEnd))
    End Sub

    Private Function Clamp(ByVal p As Integer) As Integer
        Return Math.Max(0, Math.Min(p, St.Length))
    End Function

    Public Property Start As Integer
        Get
            Return S
        End Get
        Set(ByVal value As Integer)
            S = Clamp(value)
            If E < S Then E = S
        End Set
    End Property

    Public Property [End] As Integer
        Get
            Return E
        End Get
        Set(ByVal value As Integer)
            E = Clamp(value)
            If S > E Then S = E
        End Set
    End Property

    Public Overridable Property Text As String
        Get
            Return St.Text.ToString(S, E - S)
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = ""
            Dim a = S
            Place(St, a, a + St.Replace(S, E, value))
        End Set
    End Property

    Public ReadOnly Property Document As Document
        Get
            Return St.Doc
        End Get
    End Property

    Public ReadOnly Property Application As Application
        Get
            Return St.Doc.Application
        End Get
    End Property

    Public ReadOnly Property StoryType As WdStoryType
        Get
            Return St.Type
        End Get
    End Property

    Public ReadOnly Property StoryLength As Integer
        Get
            Return St.Length
        End Get
    End Property

    Public ReadOnly Property Duplicate As Range
        Get
            Return New Range(St, S, E)
        End Get
    End Property

    Public ReadOnly Property TextRetrievalMode As New TextRetrievalMode

    Public Sub SetRange(ByVal aStart As Integer, ByVal anEnd As Integer)
        Place(St, aStart, anEnd)
    End Sub

    Public Sub Collapse(Optional ByVal Direction As Object = WdCollapseDirection.wdCollapseStart)
        If CInt(Direction) = WdCollapseDirection.wdCollapseEnd Then S = E Else E = S
    End Sub

    Public Overridable Sub [Select]()
        St.Doc.ActiveWindow.Selection.Place(St, S, E)
        St.Doc.Activate()
    End Sub

    ''' <summary>The formatting of the range's characters.</summary>
    Friend ReadOnly Property Fmts As List(Of CharFmt)
        Get
            Return St.Fmts.GetRange(S, E - S)
        End Get
    End Property

    Public Function InRange(ByVal aRange As Range) As Boolean
        Return aRange.St Is St AndAlso S >= aRange.S AndAlso E <= aRange.E
    End Function

#Region "Editing"
    Public Sub InsertBefore(ByVal aText As String)
        Dim a = S, b = E
        Place(St, a, b + St.Replace(a, a, aText))
    End Sub

    Public Sub InsertAfter(ByVal aText As String)
        Dim a = S, b = E
        Place(St, a, b + St.Replace(b, b, aText))
    End Sub

    Public Sub InsertParagraphBefore()
        InsertBefore(vbCr)
    End Sub

    Public Sub InsertParagraphAfter()
        InsertAfter(vbCr)
    End Sub

    Public Overridable Function Delete(Optional ByVal Unit As Object = WdUnits.wdCharacter, Optional ByVal Count As Object = 1) As Integer
        If E > S Then
            St.Replace(S, E, "")
            Return 1
        End If
        ' For a collapsed range Unit is never read, so Count always counts characters, where Word
        ' deletes words, paragraphs and other units when Unit names them.
        Dim n As Integer = CInt(Count)
        If n = 0 Then Return 0
        Dim a = S, b = S
        If n > 0 Then b = Math.Min(St.Length - 1, S + n) Else a = Math.Max(0, S + n)
        If b <= a Then Return 0
        St.Replace(a, b, "")
        Return b - a
    End Function

    Public Sub Copy()
        Clipboard.Take(Me)
    End Sub

    Public Sub Cut()
        Clipboard.Take(Me)
        St.Replace(S, E, "")
    End Sub

    Public Overridable Sub Paste()
        If Clipboard.Text Is Nothing Then Return
        Dim a = S
        Place(St, a, a + St.Replace(S, E, Clipboard.Text, Clipboard.Fmts.Select(Function(x) x.Clone()).ToList()))
    End Sub

    ''' <summary>wdStatisticWords: the words of the visible text (field results, not codes).</summary>
    Public Function ComputeStatistics(ByVal Statistic As WdStatistic) As Integer
        ' Statistic is never read, so every statistic gives the word count, where Word also
        ' returns counts of characters, lines, pages and paragraphs.
        Dim b As New Global.System.Text.StringBuilder
        For i = S To E - 1
            If Font.Eff(St, i, "Hidden") = 0 Then b.Append(St.Text(i))
        Next
        Dim t = Global.System.Text.RegularExpressions.Regex.Replace(b.ToString(), "\x13[^\x14\x15]*\x14?", " ")
        Return Global.System.Text.RegularExpressions.Regex.Matches(t, "[^\s\x01-\x15]+").Count
    End Function
#End Region

#Region "Units"
    ''' <summary>Start positions of the units of a story, with 0 and the story length.</summary>
    Friend Shared Function Bounds(ByVal st As Story, ByVal unit As WdUnits) As List(Of Integer)
        Dim t = st.Text.ToString(), l As New List(Of Integer) From {0}
        Dim i = 0
        Select Case unit
            Case WdUnits.wdCharacter
                Return Enumerable.Range(0, t.Length + 1).ToList()
            Case WdUnits.wdStory, WdUnits.wdSection
                l.Add(t.Length)
                Return l
            ' Lines are taken to be paragraphs here, where Word breaks lines where the layout
            ' wraps the text, so a long paragraph holds several lines in Word.
            Case WdUnits.wdParagraph, WdUnits.wdLine
                For i = 0 To t.Length - 1
                    If t(i) = vbCr Then l.Add(i + 1)
                Next
            Case WdUnits.wdSentence
                While i < t.Length
                    Dim c = t(i)
                    If c = vbCr Then
                        i += 1 : l.Add(i) : Continue While
                    End If
                    If c = "."c OrElse c = "!"c OrElse c = "?"c Then
                        Dim j = i + 1
                        While j < t.Length AndAlso (".!?""')»" & ChrW(&H201D) & ChrW(&H2019)).IndexOf(t(j)) >= 0
                            j += 1
                        End While
                        If j < t.Length AndAlso (t(j) = " "c OrElse t(j) = vbTab OrElse t(j) = ChrW(160)) Then
                            While j < t.Length AndAlso (t(j) = " "c OrElse t(j) = vbTab OrElse t(j) = ChrW(160))
                                j += 1
                            End While
                            If j < t.Length AndAlso t(j) = vbCr Then j += 1
                            l.Add(j) : i = j : Continue While
                        ElseIf j < t.Length AndAlso t(j) = vbCr Then
                            l.Add(j + 1) : i = j + 1 : Continue While
                        End If
                        i = j : Continue While
                    End If
                    i += 1
                End While
            Case Else ' wdWord
                While i < t.Length
                    Dim c = t(i)
                    If Char.IsLetterOrDigit(c) OrElse c = "_"c Then
                        While i < t.Length AndAlso (Char.IsLetterOrDigit(t(i)) OrElse t(i) = "_"c OrElse
                              (t(i) = "'"c AndAlso i + 1 < t.Length AndAlso Char.IsLetter(t(i + 1))))
                            i += 1
                        End While
                    ElseIf c = " "c OrElse c = vbTab Then
                        ' leading blanks form a word of their own
                    Else
                        i += 1
                        If c = vbCr Then l.Add(i) : Continue While
                    End If
                    While i < t.Length AndAlso (t(i) = " "c OrElse t(i) = vbTab)
                        i += 1
                    End While
                    l.Add(i)
                End While
        End Select
        If l(l.Count - 1) <> t.Length Then l.Add(t.Length)
        Return l.Distinct().ToList()
    End Function

    Private Shared Function StepTo(ByVal b As List(Of Integer), ByVal p As Integer, ByVal forward As Boolean) As Integer
        If forward Then
            For Each x In b
                If x > p Then Return x
            Next
        Else
            For i = b.Count - 1 To 0 Step -1
                If b(i) < p Then Return b(i)
            Next
        End If
        Return -1
    End Function

    ''' <summary>Moves a position by count units; returns the units actually moved.</summary>
    Private Function MovePos(ByRef p As Integer, ByVal unit As Object, ByVal count As Integer) As Integer
        Dim u = If(unit Is Nothing, WdUnits.wdCharacter, CType(CInt(unit), WdUnits))
        If u = WdUnits.wdCharacter Then
            Dim q = Math.Max(0, Math.Min(St.Length, p + count))
            Dim n = q - p
            p = q
            Return n
        End If
        Dim b = Bounds(St, u)
        Dim moved = 0
        While moved < Math.Abs(count)
            Dim q = StepTo(b, p, count > 0)
            If q < 0 OrElse (count > 0 AndAlso q >= St.Length AndAlso p >= St.Length - 1) Then Exit While
            p = Math.Min(q, St.Length)
            moved += 1
        End While
        Return If(count > 0, moved, -moved)
    End Function

    Public Overridable Function Move(Optional ByVal Unit As Object = WdUnits.wdCharacter, Optional ByVal Count As Object = 1) As Integer
        Dim n As Integer = CInt(Count), done = 0
        If n = 0 Then Return 0
        If S <> E Then
            If n > 0 Then S = E Else E = S
            done = Math.Sign(n)
            n -= Math.Sign(n)
        End If
        Dim p = S
        done += MovePos(p, Unit, n)
        If p >= St.Length AndAlso St.Length > 0 Then p = St.Length - 1
        S = p : E = p
        Return done
    End Function

    Public Function MoveStart(Optional ByVal Unit As Object = WdUnits.wdCharacter, Optional ByVal Count As Object = 1) As Integer
        Dim p = S
        Dim r = MovePos(p, Unit, CInt(Count))
        Start = p
        Return r
    End Function

    Public Function MoveEnd(Optional ByVal Unit As Object = WdUnits.wdCharacter, Optional ByVal Count As Object = 1) As Integer
        Dim p = E
        Dim r = MovePos(p, Unit, CInt(Count))
        [End] = p
        Return r
    End Function

    Public Function Expand(Optional ByVal Unit As Object = WdUnits.wdWord) As Integer
        Dim b = Bounds(St, If(Unit Is Nothing, WdUnits.wdWord, CType(CInt(Unit), WdUnits)))
        Dim before = E - S
        Dim ns = b.Where(Function(x) x <= S).Max()
        Dim ne = If(E > ns, b.Where(Function(x) x >= E).DefaultIfEmpty(St.Length).Min(), b.Where(Function(x) x > S).DefaultIfEmpty(St.Length).Min())
        S = ns : E = ne
        Return (E - S) - before
    End Function

    Private Function InSet(ByVal i As Integer, ByVal cset As String) As Boolean
        Return i >= 0 AndAlso i < St.Length AndAlso cset.IndexOf(St.Text(i)) >= 0
    End Function

    Private Shared Function Dir(ByVal Count As Object) As Integer
        Return If(Count Is Nothing OrElse CInt(Count) >= 0, 1, -1)
    End Function

    Private Shared Function Limit(ByVal Count As Object) As Integer
        Return If(Count Is Nothing, Integer.MaxValue, Math.Abs(CInt(Count)))
    End Function

    ''' <summary>Moves p over the characters in cset; returns how far.</summary>
    Private Function MoveWhile(ByRef p As Integer, ByVal cset As String, ByVal count As Object) As Integer
        Dim n = 0, d = Dir(count), m = Limit(count)
        While n < m AndAlso InSet(If(d > 0, p, p - 1), cset)
            p += d : n += 1
        End While
        Return n * d
    End Function

    Public Function MoveStartWhile(ByVal Cset As String, Optional ByVal Count As Object = WdConstants.wdForward) As Integer
        Dim n = MoveWhile(S, Cset, Count)
        If E < S Then E = S
        Return n
    End Function

    Public Function MoveEndWhile(ByVal Cset As String, Optional ByVal Count As Object = WdConstants.wdForward) As Integer
        Dim n = MoveWhile(E, Cset, Count)
        If S > E Then S = E
        Return n
    End Function

    Public Function MoveStartUntil(ByVal Cset As String, Optional ByVal Count As Object = WdConstants.wdForward) As Integer
        Dim d = Dir(Count), m = Limit(Count), n = 0, p = S
        While n < m
            Dim i = If(d > 0, p, p - 1)
            If i < 0 OrElse i >= St.Length Then Return 0
            If InSet(i, Cset) Then Exit While
            p += d : n += 1
        End While
        If n >= m Then Return 0
        S = p
        If E < S Then E = S
        Return n * d
    End Function

    ''' <summary>The units of this range, whole, as ranges.</summary>
    Friend Function Units(ByVal unit As WdUnits) As List(Of Range)
        Dim b = Bounds(St, unit), l As New List(Of Range)
        For i = 0 To b.Count - 2
            If b(i + 1) > S AndAlso (b(i) < E OrElse (E = S AndAlso b(i) <= S)) Then l.Add(New Range(St, b(i), b(i + 1)))
        Next
        Return l
    End Function

    ''' <summary>The characters; a collapsed range has the one after it.</summary>
    Public ReadOnly Property Characters As RangeList
        Get
            Return New RangeList(St, S, Math.Min(Math.Max(S + 1, E), St.Length) - S)
        End Get
    End Property

    Public ReadOnly Property Paragraphs As Paragraphs
        Get
            Return New Paragraphs(Units(WdUnits.wdParagraph))
        End Get
    End Property

    ''' <summary>The character of a range: its first character's language.</summary>
    Public Property LanguageID As Integer
        Get
            ' A range with mixed languages gives its first character's language here, where Word
            ' gives wdUndefined when the characters' languages differ.
            Return If(S < St.Length, St.Fmts(S).Language, 1033)
        End Get
        Set(ByVal value As Integer)
            For Each f In Fmts
                f.Language = value
            Next
        End Set
    End Property
#End Region

#Region "Formatting and parts"
    Public ReadOnly Property Font As Font
        Get
            Return New Font(Me)
        End Get
    End Property

    Public ReadOnly Property ParagraphFormat As ParagraphFormat
        Get
            Return New ParagraphFormat(Me)
        End Get
    End Property

    ''' <summary>The character style when it is the same all over the range (else the paragraph
    ''' style, Normal); set to a character style name or Style.</summary>
    Public Property Style As Object
        Get
            Dim names = Enumerable.Range(S, Math.Max(1, E - S)).Where(Function(i) i < St.Length).Select(Function(i) St.Fmts(i).Style).Distinct().ToList()
            If names.Count > 1 Then Return Nothing
            Dim n = If(names.Count = 0 OrElse names(0) = "", "Normal", names(0))
            Return St.Doc.Styles(n)
        End Get
        Set(ByVal value As Object)
            Dim n As String = If(TypeOf value Is Style, CType(value, Style).NameLocal, CStr(value))
            Dim sty = St.Doc.Styles.Find(n)
            If sty Is Nothing Then Throw WordError(5834, "Item with specified name does not exist.")
            ' In this stub a paragraph style only clears the character style of the range's
            ' characters and no paragraph style is stored, where Word applies it to every
            ' paragraph the range touches.
            If sty.Type = WdStyleType.wdStyleTypeParagraph OrElse sty.NameLocal = "Default Paragraph Font" Then n = ""
            For Each f In Fmts
                f.Style = n
            Next
        End Set
    End Property

    Public ReadOnly Property Find As Find
        Get
            If myFind Is Nothing Then myFind = New Find(Me)
            Return myFind
        End Get
    End Property

    Public ReadOnly Property Bookmarks As Bookmarks
        Get
            Return New Bookmarks(St.Doc, Me)
        End Get
    End Property

    Public ReadOnly Property Fields As Fields
        Get
            Return New Fields(Me)
        End Get
    End Property

    Public ReadOnly Property InlineShapes As InlineShapes
        Get
            Return New InlineShapes(Me)
        End Get
    End Property

    Public ReadOnly Property Footnotes As Footnotes
        Get
            Return New Footnotes(St.Doc, Me)
        End Get
    End Property

    Public ReadOnly Property Endnotes As Footnotes
        Get
            ' Always empty here, because Footnotes.Items returns an empty list when it has no
            ' document, where Word lists the endnotes in the range.
            Return New Footnotes(Nothing, Me)
        End Get
    End Property

    Public ReadOnly Property Tables As Tables
        Get
            Return New Tables
        End Get
    End Property

    Public ReadOnly Property Cells As Tables
        Get
            Return New Tables
        End Get
    End Property

    Public ReadOnly Property Sections As Sections
        Get
            Return St.Doc.Sections
        End Get
    End Property

    Public ReadOnly Property NextStoryRange As Range
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>wdActiveEndPageNumber: 1 + the page breaks before the end.</summary>
    Public ReadOnly Property Information(ByVal Type As WdInformation) As Object
        Get
            Select Case Type
                Case WdInformation.wdActiveEndPageNumber, WdInformation.wdActiveEndAdjustedPageNumber
                    ' Word counts pages as they are laid out, so text running past the end of a
                    ' page raises the number there; in this stub only Chr(12) page breaks raise
                    ' it.
                    Return 1 + St.Text.ToString(0, E).Count(Function(c) c = ChrW(12))
                Case WdInformation.wdWithInTable
                    Return False
                Case Else
                    ' Every other information type gives 0 in this stub, where Word returns the
                    ' real value, such as a line or column number.
                    Return 0
            End Select
        End Get
    End Property

    Public Function GoToNext(ByVal What As WdGoToItem) As Range
        ' What is never read, so GoToNext and GoToPrevious always step through fields, where Word
        ' goes to the kind of item that What names, such as a page, heading or bookmark.
        Dim l = St.Whole.Fields.List
        Return GoToField(If(l.FirstOrDefault(Function(x) x.S > S), l.LastOrDefault()))
    End Function

    Public Function GoToPrevious(ByVal What As WdGoToItem) As Range
        Dim l = St.Whole.Fields.List
        Return GoToField(If(l.LastOrDefault(Function(x) x.S < S), l.FirstOrDefault()))
    End Function

    Private Function GoToField(ByVal f As Field) As Range
        If f Is Nothing Then Return Duplicate
        Return New Range(St, f.S, f.S)
    End Function
#End Region

    Public Overrides Function ToString() As String
        Return Text
    End Function
End Class

''' <summary>Word's Range.TextRetrievalMode (the stand-in's Text always holds hidden text and field
''' codes).</summary>
Public Class TextRetrievalMode
    Public Property IncludeFieldCodes As Boolean
    Public Property IncludeHiddenText As Boolean
End Class

''' <summary>The stand-in's clipboard: text with its formatting.</summary>
Friend Module Clipboard
    ''' <summary>
    ''' Copy and Cut fill these fields instead of the system clipboard that Word uses, so Paste only
    ''' sees text copied through this stub, and other programs never see it.
    ''' </summary>
    Public Text As String
    Public Fmts As List(Of CharFmt)

    Public Sub Take(ByVal r As Range)
        Text = r.Text
        Fmts = r.Fmts.Select(Function(x) x.Clone()).ToList()
        For i = 0 To Fmts.Count - 1
            If Fmts(i).Note IsNot Nothing Then Fmts(i).NoteText = Fmts(i).Note.Range.Text
        Next
    End Sub
End Module

''' <summary>The characters of a range: Count, Item(i) from 1, First, Last; each made when asked.</summary>
Public Class RangeList
    Implements IEnumerable
    Private ReadOnly st As Story
    Private ReadOnly s As Integer
    Public ReadOnly Property Count As Integer
    Friend Sub New(ByVal aStory As Story, ByVal aStart As Integer, ByVal aCount As Integer)
        st = aStory : s = aStart : Count = aCount
    End Sub
    Default Public ReadOnly Property Item(ByVal Index As Integer) As Range
        Get
            If Index < 1 OrElse Index > Count Then Throw NoSuchMember()
            Return New Range(st, s + Index - 1, s + Index)
        End Get
    End Property
    Public ReadOnly Property First As Range
        Get
            Return Item(1)
        End Get
    End Property
    Public ReadOnly Property Last As Range
        Get
            Return Item(Count)
        End Get
    End Property
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Enumerable.Range(1, Count).Select(Function(i) Item(i)).GetEnumerator()
    End Function
End Class

Public Class Paragraph
    Public ReadOnly Property Range As Range
    Friend Sub New(ByVal r As Range)
        Range = r
    End Sub
End Class

Public Class Paragraphs
    Inherits WordCollection(Of Paragraph)
    Friend Sub New(ByVal l As List(Of Range))
        List.AddRange(l.Select(Function(r) New Paragraph(r)))
    End Sub
    Public ReadOnly Property First As Paragraph
        Get
            Return List.First()
        End Get
    End Property
    Public ReadOnly Property Last As Paragraph
        Get
            Return List.Last()
        End Get
    End Property
End Class
