' Stand-in for Word's Find and Replace (Microsoft.Office.Interop.Word.Find): plain and wildcard
' searches (Word's wildcard syntax is translated to a .NET regular expression), with style and
' font conditions; on success the range (or the selection) becomes the match, as in Word.
Imports System.Text.RegularExpressions

Public Class Find
    Private ReadOnly owner As Range
    Public Property Text As String = ""
    Public Property Forward As Boolean = True
    Public Property Wrap As WdFindWrap = WdFindWrap.wdFindStop
    Public Property Format As Boolean
    Public Property MatchCase As Boolean
    Public Property MatchWholeWord As Boolean
    Public Property MatchWildcards As Boolean
    Public Property Style As Object
    Public ReadOnly Property Font As New Font(Nothing)
    Public ReadOnly Property Replacement As New Replacement
    Public ReadOnly Property Found As Boolean

    Friend Sub New(ByVal aRange As Range)
        owner = aRange
    End Sub

    Public Sub ClearFormatting()
        Style = Nothing
        Font.Reset()
    End Sub

    Public Function Execute(Optional ByVal FindText As Object = Nothing, Optional ByVal MatchCase As Object = Nothing,
                            Optional ByVal MatchWholeWord As Object = Nothing, Optional ByVal MatchWildcards As Object = Nothing,
                            Optional ByVal MatchSoundsLike As Object = Nothing, Optional ByVal MatchAllWordForms As Object = Nothing,
                            Optional ByVal Forward As Object = Nothing, Optional ByVal Wrap As Object = Nothing,
                            Optional ByVal Format As Object = Nothing, Optional ByVal ReplaceWith As Object = Nothing,
                            Optional ByVal Replace As Object = Nothing, Optional ByVal MatchKashida As Object = Nothing,
                            Optional ByVal MatchDiacritics As Object = Nothing, Optional ByVal MatchAlefHamza As Object = Nothing,
                            Optional ByVal MatchControl As Object = Nothing) As Boolean
        ' Only the find text, case, whole-word, wildcard, direction, wrap, format and replace
        ' arguments are read; MatchSoundsLike, MatchAllWordForms and the language-specific Match
        ' arguments are ignored in this stub, whereas Word honours them.
        If FindText IsNot Nothing Then Text = CStr(FindText)
        If MatchCase IsNot Nothing Then Me.MatchCase = CBool(MatchCase)
        If MatchWholeWord IsNot Nothing Then Me.MatchWholeWord = CBool(MatchWholeWord)
        If MatchWildcards IsNot Nothing Then Me.MatchWildcards = CBool(MatchWildcards)
        If Forward IsNot Nothing Then Me.Forward = CBool(Forward)
        If Wrap IsNot Nothing Then Me.Wrap = CType(CInt(Wrap), WdFindWrap)
        If Format IsNot Nothing Then Me.Format = CBool(Format)
        If ReplaceWith IsNot Nothing Then Replacement.Text = CStr(ReplaceWith)
        Dim mode = If(Replace Is Nothing, WdReplace.wdReplaceNone, CType(CInt(Replace), WdReplace))

        Dim st = owner.St
        Dim rx = ToRegex(Text, Me.MatchWildcards, Me.MatchCase, Me.MatchWholeWord)
        Dim a = owner.S, b = owner.E
        If a = b Then
            If Me.Forward Then b = st.Length Else a = 0
        End If
        Dim wrapAll = Me.Wrap = WdFindWrap.wdFindContinue
        _Found = False
        If mode = WdReplace.wdReplaceAll Then
            If wrapAll AndAlso owner.S = owner.E Then a = 0 : b = st.Length
            Dim tail = st.Length - b
            Dim p = a
            Do
                Dim m = Search(st, rx, p, st.Length - tail, True)
                If m Is Nothing Then Exit Do
                _Found = True
                Dim n = ReplaceMatch(st, m.Item1, m.Item2, m.Item3)
                p = m.Item1 + n
                If n = 0 AndAlso m.Item2 = m.Item1 Then p += 1
            Loop While p < st.Length - tail
            Return _Found
        End If
        Dim hit = Search(st, rx, a, b, Me.Forward)
        If hit Is Nothing AndAlso wrapAll Then hit = Search(st, rx, 0, st.Length, Me.Forward)
        If hit Is Nothing Then Return False
        _Found = True
        If mode = WdReplace.wdReplaceOne Then
            Dim n = ReplaceMatch(st, hit.Item1, hit.Item2, hit.Item3)
            owner.Place(st, hit.Item1, hit.Item1 + n)
        Else
            owner.Place(st, hit.Item1, hit.Item2)
        End If
        Return True
    End Function

    ''' <summary>The first (or last) match in [a, b) that meets the format conditions.</summary>
    Private Function Search(ByVal st As Story, ByVal rx As Regex, ByVal a As Integer, ByVal b As Integer, ByVal fwd As Boolean) As Tuple(Of Integer, Integer, Match)
        a = Math.Max(0, a) : b = Math.Min(st.Length, b)
        If b <= a Then Return Nothing
        Dim hits As New List(Of Tuple(Of Integer, Integer, Match))
        If Text = "" Then
            If Style Is Nothing AndAlso Font.Unconditional Then Return Nothing
            Dim i = a
            While i < b
                If FormatOk(st, i, i + 1) Then
                    Dim j = i
                    While j < b AndAlso FormatOk(st, j, j + 1)
                        j += 1
                    End While
                    hits.Add(Tuple.Create(i, j, CType(Nothing, Match)))
                    If fwd Then Exit While
                    i = j
                Else
                    i += 1
                End If
            End While
        Else
            Dim m = rx.Match(st.Text.ToString(0, b), a)
            While m.Success
                If m.Length > 0 AndAlso FormatOk(st, m.Index, m.Index + m.Length) Then
                    hits.Add(Tuple.Create(m.Index, m.Index + m.Length, m))
                    If fwd Then Exit While
                End If
                m = m.NextMatch()
            End While
        End If
        If hits.Count = 0 Then Return Nothing
        Return If(fwd, hits.First(), hits.Last())
    End Function

    Private Function FormatOk(ByVal st As Story, ByVal a As Integer, ByVal b As Integer) As Boolean
        ' Style and font conditions are checked whatever Format holds, while Word applies them
        ' only when Format is True.
        If Style Is Nothing AndAlso Font.Unconditional Then Return True
        Dim sty As Style = Nothing
        If Style IsNot Nothing Then sty = st.Doc.Styles(If(TypeOf Style Is Style, CType(Style, Style).NameLocal, CStr(Style)))
        For i = a To b - 1
            If sty IsNot Nothing Then
                Dim s = st.Fmts(i).Style
                If sty.Type = WdStyleType.wdStyleTypeParagraph Then
                    ' A paragraph style other than Normal never matches here, and Normal matches
                    ' every character, whereas Word matches the text of the paragraphs that carry
                    ' the searched paragraph style.
                    If sty.NameLocal <> "Normal" Then Return False
                ElseIf Not String.Equals(If(s = "", "Default Paragraph Font", s), sty.NameLocal, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If
            End If
            If Not Font.Matches(st, i) Then Return False
        Next
        Return True
    End Function

    ''' <summary>Replaces a match by the replacement text; returns its length.</summary>
    Private Function ReplaceMatch(ByVal st As Story, ByVal a As Integer, ByVal b As Integer, ByVal m As Match) As Integer
        Dim r = Replacement.Text
        Dim o As New Global.System.Text.StringBuilder, i = 0
        While i < r.Length
            Dim c = r(i)
            If c = "\"c AndAlso MatchWildcards AndAlso i + 1 < r.Length Then
                Dim n = r(i + 1)
                If Char.IsDigit(n) AndAlso m IsNot Nothing Then o.Append(m.Groups(AscW(n) - 48).Value) Else o.Append(n)
                i += 2
            ElseIf c = "^"c AndAlso i + 1 < r.Length Then
                Dim n = r(i + 1)
                i += 2
                If n = "&"c Then
                    o.Append(st.Text.ToString(a, b - a))
                ElseIf n = "p"c Then
                    o.Append(vbCr)
                ElseIf n = "t"c Then
                    o.Append(vbTab)
                ElseIf Char.IsDigit(n) Then
                    o.Append(CharCode(r, i))
                Else
                    ' Other ^ codes, such as ^l or ^m, insert the letter itself in this stub,
                    ' whereas Word inserts the special character (a manual line break for ^l, a
                    ' manual page break for ^m).
                    o.Append(n)
                End If
            Else
                o.Append(c)
                i += 1
            End If
        End While
        Dim t = o.ToString()
        Dim f = st.Fmts(a).Clone()
        f.Shape = "" : f.Note = Nothing
        Dim fl = Enumerable.Range(0, t.Length).Select(Function(x) f.Clone()).ToList()
        st.Replace(a, b, t, fl)
        Dim nr As New Range(st, a, a + t.Length)
        If Replacement.Style IsNot Nothing Then nr.Style = Replacement.Style
        Replacement.Font.ApplyTo(nr)
        Return t.Length
    End Function

    ''' <summary>The character of a ^nnn code whose digits start at i - 1; i moves past them.</summary>
    Private Shared Function CharCode(ByVal p As String, ByRef i As Integer) As Char
        Dim j = i - 1
        While i < p.Length AndAlso Char.IsDigit(p(i))
            i += 1
        End While
        Return ChrW(CInt(p.Substring(j, i - j)))
    End Function

    ''' <summary>Word's search syntax as a .NET regular expression.</summary>
    Friend Shared Function ToRegex(ByVal p As String, ByVal wild As Boolean, ByVal matchCase As Boolean, ByVal wholeWord As Boolean) As Regex
        Dim b As New Global.System.Text.StringBuilder, i = 0
        While i < p.Length
            Dim c = p(i)
            If c = "^"c AndAlso i + 1 < p.Length Then
                Dim n = p(i + 1)
                i += 2
                If Char.IsDigit(n) Then
                    b.Append(Regex.Escape(CharCode(p, i).ToString()))
                Else
                    Select Case n
                        Case "p"c : b.Append("\r")
                        Case "t"c : b.Append("\t")
                        Case "?"c : b.Append("[\s\S]")
                        Case "#"c : b.Append("\d")
                        Case "$"c : b.Append("\p{L}")
                        Case "w"c : b.Append("[ \t\u00A0]+")
                        Case "l"c : b.Append("\x0B")
                        Case "m"c, "b"c : b.Append("\x0C")
                        Case "d"c : b.Append("\x13")
                        Case "g"c : b.Append("\x01")
                        Case "f"c, "e"c : b.Append("\x02")
                        Case "s"c : b.Append("\u00A0")
                        Case Else : b.Append(Regex.Escape(n.ToString()))
                    End Select
                End If
                Continue While
            End If
            i += 1
            If Not wild Then
                b.Append(Regex.Escape(c.ToString()))
                Continue While
            End If
            Select Case c
                Case "\"c
                    If i < p.Length Then b.Append(Regex.Escape(p(i).ToString())) : i += 1
                Case "?"c : b.Append("[\s\S]")
                Case "*"c : b.Append("[\s\S]*?")
                Case "@"c : b.Append("+")
                Case "<"c : b.Append("\b(?=\w)")
                Case ">"c : b.Append("\b(?<=\w)")
                Case "("c, ")"c : b.Append(c)
                Case "{"c
                    Dim j = p.IndexOf("}"c, i)
                    b.Append("{" & p.Substring(i, j - i + 1))
                    i = j + 1
                Case "["c
                    b.Append("[")
                    If i < p.Length AndAlso p(i) = "!"c Then b.Append("^") : i += 1
                    While i < p.Length AndAlso p(i) <> "]"c
                        Dim k = p(i)
                        If k = "\"c AndAlso i + 1 < p.Length Then i += 1 : k = p(i)
                        If k = "\"c OrElse k = "["c OrElse k = "^"c OrElse k = "]"c Then b.Append("\")
                        b.Append(k)
                        i += 1
                    End While
                    b.Append("]")
                    i += 1
                Case Else
                    b.Append(Regex.Escape(c.ToString()))
            End Select
        End While
        Dim s = b.ToString()
        If wholeWord AndAlso Not wild Then s = "\b" & s & "\b"
        Return New Regex(s, If(matchCase OrElse wild, RegexOptions.None, RegexOptions.IgnoreCase))
    End Function
End Class

Public Class Replacement
    Public Property Text As String = ""
    Public Property Style As Object
    Public ReadOnly Property Font As New Font(Nothing)
    Public Sub ClearFormatting()
        Style = Nothing
        Font.Reset()
    End Sub
End Class

''' <summary>The font of a range (attached) or the font conditions of a Find, Replacement or
''' Style (detached). Integer flags as in Word: True (-1), False (0), wdUndefined when mixed.</summary>
Public Class Font
    Private ReadOnly r As Range
    Private ReadOnly vals As New Dictionary(Of String, Integer)

    Friend Sub New(ByVal aRange As Range)
        r = aRange
    End Sub

    Friend ReadOnly Property Unconditional As Boolean
        Get
            Return vals.Count = 0
        End Get
    End Property

    Friend Function Value(ByVal name As String) As Integer
        Return If(vals.ContainsKey(name), vals(name), CharFmt.Unset)
    End Function

    Friend Function Matches(ByVal st As Story, ByVal i As Integer) As Boolean
        For Each kv In vals
            Dim v = Eff(st, i, kv.Key)
            If kv.Key = "Color" Then
                If v <> kv.Value Then Return False
            ElseIf (v <> 0) <> (kv.Value <> 0) Then
                Return False
            End If
        Next
        Return True
    End Function

    Friend Sub ApplyTo(ByVal aRange As Range)
        For Each kv In vals
            SetAll(aRange, kv.Key, kv.Value)
        Next
    End Sub

    ''' <summary>A character's effective value: direct formatting, else its style's, else the
    ''' default.</summary>
    Friend Shared Function Eff(ByVal st As Story, ByVal i As Integer, ByVal name As String) As Integer
        Dim f = st.Fmts(i)
        Dim v = CInt(GetType(CharFmt).GetField(name).GetValue(f))
        If v = CharFmt.Unset AndAlso f.Style <> "" Then
            Dim s = st.Doc.Styles.Find(f.Style)
            If s IsNot Nothing Then v = s.Font.Value(name)
        End If
        If v = CharFmt.Unset Then v = If(name = "Color", WdColor.wdColorAutomatic, 0)
        Return v
    End Function

    Private Shared Sub SetAll(ByVal aRange As Range, ByVal name As String, ByVal v As Integer)
        Dim f = GetType(CharFmt).GetField(name)
        If name <> "Color" AndAlso v <> CharFmt.Unset Then v = If(v <> 0, 1, 0)
        For Each c In aRange.Fmts
            f.SetValue(c, v)
        Next
    End Sub

    Private Function GetFlag(ByVal name As String) As Integer
        If r Is Nothing Then Return If(vals.ContainsKey(name), vals(name), WdConstants.wdUndefined)
        Dim st = r.St, a = r.S, b = Math.Max(r.E, r.S + 1)
        Dim l = Enumerable.Range(a, b - a).Where(Function(i) i < st.Length).Select(Function(i) Eff(st, i, name)).Distinct().ToList()
        If l.Count <> 1 Then Return WdConstants.wdUndefined
        If name = "Color" Then Return l(0)
        Return If(l(0) <> 0, -1, 0)
    End Function

    Private Sub SetFlag(ByVal name As String, ByVal v As Integer)
        If r Is Nothing Then
            If v = WdConstants.wdUndefined Then vals.Remove(name) Else vals(name) = v
        Else
            SetAll(r, name, v)
        End If
    End Sub

    Public Property Hidden As Integer
        Get
            Return GetFlag("Hidden")
        End Get
        Set(ByVal value As Integer)
            SetFlag("Hidden", value)
        End Set
    End Property

    Public Property Color As Integer
        Get
            Return GetFlag("Color")
        End Get
        Set(ByVal value As Integer)
            SetFlag("Color", value)
        End Set
    End Property

    ''' <summary>Resets the character formatting, as Ctrl+Space: direct formatting and the
    ''' character style go.</summary>
    Public Sub Reset()
        If r Is Nothing Then
            vals.Clear()
        Else
            For Each f In r.Fmts
                f.Style = ""
            Next
            For Each n In {"Hidden", "Color"}
                SetAll(r, n, CharFmt.Unset)
            Next
        End If
    End Sub
End Class

Public Class ParagraphFormat
    Private ReadOnly r As Range
    Friend Sub New(ByVal aRange As Range)
        r = aRange
    End Sub

    ''' <summary>The formatting of the paragraph marks of the paragraphs the range touches.</summary>
    Friend Function Marks() As List(Of CharFmt)
        Return r.Units(WdUnits.wdParagraph).Select(Function(p) r.St.Fmts(p.E - 1)).ToList()
    End Function

    Public ReadOnly Property Shading As Shading
        Get
            Return New Shading(Me)
        End Get
    End Property

    Public ReadOnly Property Borders As Borders
        Get
            Return New Borders(Me)
        End Get
    End Property

    ''' <summary>The stand-in's documents have no page breaks before paragraphs.</summary>
    Public ReadOnly Property PageBreakBefore As Boolean
        Get
            Return False
        End Get
    End Property
End Class

''' <summary>The shading of the paragraphs of a range.</summary>
Public Class Shading
    Private ReadOnly pf As ParagraphFormat
    Friend Sub New(ByVal aFormat As ParagraphFormat)
        pf = aFormat
    End Sub
    ''' <summary>
    ''' Texture is only stored on this Shading object and never reaches the paragraphs, whereas
    ''' setting it in Word changes their shading texture.
    ''' </summary>
    Public Property Texture As Integer
    Public Property BackgroundPatternColor As Integer
        Get
            Dim l = pf.Marks()
            Dim v = If(l.Count = 0, CharFmt.Unset, l(0).ParaShading)
            Return If(v = CharFmt.Unset, WdColor.wdColorAutomatic, v)
        End Get
        Set(ByVal value As Integer)
            If value = WdColor.wdColorAutomatic Then value = CharFmt.Unset
            For Each f In pf.Marks()
                f.ParaShading = value
            Next
        End Set
    End Property
End Class

Public Class Borders
    Private ReadOnly pf As ParagraphFormat
    Friend Sub New(ByVal aFormat As ParagraphFormat)
        pf = aFormat
    End Sub
    Default Public ReadOnly Property Item(ByVal Index As WdBorderType) As Border
        Get
            Return New Border(pf)
        End Get
    End Property
    ''' <summary>
    ''' The distances and Shadow are kept on this Borders object alone and are not applied to the
    ''' paragraphs, unlike Word.
    ''' </summary>
    Public Property DistanceFromTop As Integer
    Public Property DistanceFromLeft As Integer
    Public Property DistanceFromBottom As Integer
    Public Property DistanceFromRight As Integer
    Public Property Shadow As Boolean
End Class

''' <summary>A paragraph border: the stand-in keeps one line style and colour for all sides.</summary>
Public Class Border
    Private ReadOnly pf As ParagraphFormat
    Friend Sub New(ByVal aFormat As ParagraphFormat)
        pf = aFormat
    End Sub
    ''' <summary>
    ''' LineWidth is stored only on this Border object, and Borders gives a new one on each call, so
    ''' a width set here is not kept, whereas Word applies it to the paragraphs' border.
    ''' </summary>
    Public Property LineWidth As Integer = WdLineWidth.wdLineWidth050pt
    Public Property LineStyle As Integer
        Get
            Dim l = pf.Marks()
            Return If(l.Count = 0, 0, l(0).ParaBorder)
        End Get
        Set(ByVal value As Integer)
            For Each f In pf.Marks()
                f.ParaBorder = value
            Next
        End Set
    End Property
    Public Property Color As Integer
        Get
            Dim l = pf.Marks()
            Return If(l.Count = 0 OrElse l(0).ParaBorderColor = CharFmt.Unset, WdColor.wdColorAutomatic, l(0).ParaBorderColor)
        End Get
        Set(ByVal value As Integer)
            For Each f In pf.Marks()
                f.ParaBorderColor = value
            Next
        End Set
    End Property
End Class
