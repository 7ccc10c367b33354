' Stand-in for PowerPoint's files and clipboard. A presentation is saved as plain text, one item
' a line, fields separated by tabs (\ escapes backslash, tab, CR, LF and VT):
'   pptstandin <next shape id>
'   tag <name> <value>                      (of the presentation, slide, shape or cell above)
'   slide ... notes ... end                 (a slide's shapes, then its notes page's shapes)
'   shape <kind> <name> <id> <left> <top> <width> <height> <placeholder> ... end
'   text <text>                             (a shape's or cell's text)
'   table <rows> <cols>, then per cell in row order: cell ... end, or same <row> <col> (merged)
' Slide.Copy puts a slide on the clipboard in this form; TextRange.Copy puts its text there.

Friend Module Clip
    ''' <summary>
    ''' The clipboard is memory shared by everything in this process, not the Windows clipboard that
    ''' PowerPoint's Copy and Paste use, so other programs never see what is put here.
    ''' </summary>
    Public Text As String
    Public Formats As List(Of CharFormat)
    Public Slides As String
End Module

Friend Module Store

    Private Function Esc(ByVal s As String) As String
        Return s.Replace("\", "\\").Replace(vbTab, "\t").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbVerticalTab, "\v")
    End Function

    Private Function Unesc(ByVal s As String) As String
        Dim sb As New Text.StringBuilder
        Dim i As Integer = 0
        While i < s.Length
            If s(i) = "\"c AndAlso i + 1 < s.Length Then
                i += 1
                Select Case s(i)
                    Case "t"c : sb.Append(vbTab)
                    Case "r"c : sb.Append(vbCr)
                    Case "n"c : sb.Append(vbLf)
                    Case "v"c : sb.Append(vbVerticalTab)
                    Case Else : sb.Append(s(i))
                End Select
            Else
                sb.Append(s(i))
            End If
            i += 1
        End While
        Return sb.ToString()
    End Function

    Public Function Write(ByVal p As Presentation) As String
        Dim sb As New Text.StringBuilder
        sb.Append("pptstandin" & vbTab & p.NextId & vbLf)
        WriteTags(sb, p.Tags)
        sb.Append(WriteSlides(p.Slides.List))
        Return sb.ToString()
    End Function

    Public Function WriteSlides(ByVal slides As IEnumerable(Of Slide)) As String
        Dim sb As New Text.StringBuilder
        For Each s In slides
            sb.Append("slide" & vbLf)
            WriteTags(sb, s.Tags)
            s.Shapes.List.ForEach(Sub(x) WriteShape(sb, x))
            sb.Append("notes" & vbLf)
            s.Notes.Shapes.List.ForEach(Sub(x) WriteShape(sb, x))
            sb.Append("end" & vbLf)
        Next
        Return sb.ToString()
    End Function

    Private Sub WriteTags(ByVal sb As Text.StringBuilder, ByVal t As Tags)
        For i As Integer = 0 To t.Names.Count - 1
            sb.Append("tag" & vbTab & Esc(t.Names(i)) & vbTab & Esc(t.Values(i)) & vbLf)
        Next
    End Sub

    Private Sub WriteBody(ByVal sb As Text.StringBuilder, ByVal s As Shape)
        WriteTags(sb, s.Tags)
        ' Only the characters are saved. The per-character formatting (font, size, bold, color,
        ' language, link) is not written, so a presentation loaded back has default formatting
        ' throughout, whereas a saved PowerPoint file keeps its text formatting.
        If s.Frame IsNot Nothing Then sb.Append("text" & vbTab & Esc(s.Frame.Body.Text) & vbLf)
    End Sub

    Private Sub WriteShape(ByVal sb As Text.StringBuilder, ByVal s As Shape)
        sb.Append(String.Join(vbTab, "shape", s.Kind.ToString(), Esc(s.Name), s.Id, s.Left, s.Top, s.Width, s.Height, If(s.Placeholder, 1, 0)) & vbLf)
        WriteBody(sb, s)
        s.Items.ForEach(Sub(x) WriteShape(sb, x))
        If s.Grid IsNot Nothing Then
            Dim g = s.Grid.Grid
            sb.Append("table" & vbTab & g.GetLength(0) & vbTab & g.GetLength(1) & vbLf)
            Dim seen As New Dictionary(Of Shape, String)
            For r As Integer = 0 To g.GetLength(0) - 1
                For c As Integer = 0 To g.GetLength(1) - 1
                    If seen.ContainsKey(g(r, c)) Then
                        sb.Append("same" & vbTab & seen(g(r, c)) & vbLf)
                    Else
                        seen(g(r, c)) = r & vbTab & c
                        sb.Append("cell" & vbLf)
                        WriteBody(sb, g(r, c))
                        sb.Append("end" & vbLf)
                    End If
                Next
            Next
        End If
        sb.Append("end" & vbLf)
    End Sub

    ''' <summary>Fills an empty presentation from its saved text.</summary>
    Public Sub Load(ByVal p As Presentation, ByVal text As String)
        Dim lines As String() = text.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        If lines.Length = 0 OrElse Not lines(0).StartsWith("pptstandin" & vbTab) Then Throw New IO.InvalidDataException("Not a presentation: " & p.FullName)
        p.NextId = CInt(lines(0).Split(vbTab)(1))
        Dim i As Integer = 1
        ReadTags(lines, i, p.Tags)
        p.Slides.List.AddRange(ReadSlideList(p, lines, i))
    End Sub

    Public Function ReadSlides(ByVal p As Presentation, ByVal text As String) As List(Of Slide)
        Dim i As Integer = 0
        Return ReadSlideList(p, text.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries), i)
    End Function

    Private Function Fields(ByVal line As String) As String()
        Return line.Split(vbTab).Select(AddressOf Unesc).ToArray()
    End Function

    Private Sub ReadTags(ByVal lines As String(), ByRef i As Integer, ByVal t As Tags)
        While i < lines.Length AndAlso lines(i).StartsWith("tag" & vbTab)
            Dim f = Fields(lines(i))
            t.Add(f(1), f(2))
            i += 1
        End While
    End Sub

    Private Function ReadSlideList(ByVal p As Presentation, ByVal lines As String(), ByRef i As Integer) As List(Of Slide)
        Dim res As New List(Of Slide)
        While i < lines.Length AndAlso lines(i) = "slide"
            i += 1
            Dim s As New Slide(p, Nothing)
            ReadTags(lines, i, s.Tags)
            ReadShapes(s, lines, i, s.Shapes.List, Nothing)
            i += 1 ' notes
            s.Notes.Shapes.List.Clear()
            ReadShapes(s.Notes, lines, i, s.Notes.Shapes.List, Nothing)
            i += 1 ' end
            res.Add(s)
        End While
        Return res
    End Function

    Private Sub ReadShapes(ByVal slide As Slide, ByVal lines As String(), ByRef i As Integer, ByVal into As List(Of Shape), ByVal group As Shape)
        While i < lines.Length AndAlso lines(i).StartsWith("shape" & vbTab)
            Dim f = Fields(lines(i))
            i += 1
            Dim s As New Shape(slide, CType([Enum].Parse(GetType(ShapeKind), f(1)), ShapeKind), f(2)) With {
                .Id = CInt(f(3)), .Left = CSng(Val(f(4))), .Top = CSng(Val(f(5))), .Width = CSng(Val(f(6))), .Height = CSng(Val(f(7))),
                .Placeholder = f(8) = "1", .Group = group}
            slide.Pres.NextId = Math.Max(slide.Pres.NextId, s.Id + 1)
            ReadBody(lines, i, s)
            ReadShapes(slide, lines, i, s.Items, s)
            If i < lines.Length AndAlso lines(i).StartsWith("table" & vbTab) Then
                Dim t = Fields(lines(i))
                i += 1
                s.Grid = New Table(s, CInt(t(1)), CInt(t(2)))
                Dim g = s.Grid.Grid
                For r As Integer = 0 To g.GetLength(0) - 1
                    For c As Integer = 0 To g.GetLength(1) - 1
                        Dim cf = Fields(lines(i))
                        i += 1
                        If cf(0) = "same" Then
                            g(r, c) = g(CInt(cf(1)), CInt(cf(2)))
                        Else
                            ReadBody(lines, i, g(r, c))
                            i += 1 ' end
                        End If
                    Next
                Next
            End If
            i += 1 ' end
            into.Add(s)
        End While
    End Sub

    Private Sub ReadBody(ByVal lines As String(), ByRef i As Integer, ByVal s As Shape)
        ReadTags(lines, i, s.Tags)
        If i < lines.Length AndAlso lines(i).StartsWith("text" & vbTab) Then
            Dim t As String = Unesc(lines(i).Substring(5))
            s.Frame.TextRange.Text = t
            i += 1
        End If
    End Sub
End Module
