' Stand-in for Excel's file formats and clipboard: a workbook is saved to and opened from one
' plain text file (whatever its extension: .xls, .xlsx and .xlsm are all this format), one line
' per item, fields separated by tabs (\t, \n, \r and \\ escaped):
'   sheet      <name> [visible=-1|0|2] [format=@] [sel=A1] [active]
'   chartsheet <name> [visible=...] [chart keys]
'   cell       <A1> <value> [ci=40] [ha=..] [va=..] [wrap=..] [nf=..] [b9.ls=..] ...
'              value: text, a number, TRUE/FALSE, or =formula; #s: before text that would read otherwise
'   merge      <A1:B2>          hiddenrow <n>          hiddencol <n>
'   textbox    <name> <left> <top> <width> <height> <text> [fill=..] [hidden]
'   comment    <A1> <text> [name=Comment 1] [shown]
'   chart      <name> <left> <top> <width> <height> [type=51] [color=2] [title=..] [axis1.1=..] [series=..] ...
' Lines after a sheet line belong to that sheet. The Windows clipboard is read by PasteSpecial.
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports System.Globalization

Friend Module Storage

    Private Function Esc(ByVal s As String) As String
        Return s.Replace("\", "\\").Replace(vbTab, "\t").Replace(vbLf, "\n").Replace(vbCr, "\r")
    End Function

    Private Function Unesc(ByVal s As String) As String
        Dim b As New StringBuilder()
        Dim i As Integer = 0
        While i < s.Length
            If s(i) = "\"c AndAlso i + 1 < s.Length Then
                i += 1
                b.Append(If(s(i) = "t"c, vbTab, If(s(i) = "n"c, vbLf, If(s(i) = "r"c, vbCr, s(i).ToString()))))
            Else
                b.Append(s(i))
            End If
            i += 1
        End While
        Return b.ToString()
    End Function

    ''' <summary>A value as text: numbers and TRUE/FALSE plain, text marked #s: when it would read
    ''' back as something else.</summary>
    Friend Function EncV(ByVal v As Object) As String
        If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
        If TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Short Then Return CLng(v).ToString(CultureInfo.InvariantCulture)
        If TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal Then Return CDbl(v).ToString("R", CultureInfo.InvariantCulture)
        Dim s As String = CStr(v)
        If Not TypeOf DecV(s) Is String OrElse s.StartsWith("#") OrElse s.StartsWith("=") Then s = "#s:" & s
        Return s
    End Function

    Friend Function DecV(ByVal s As String) As Object
        If s.StartsWith("#s:") Then Return s.Substring(3)
        Dim i As Integer, d As Double
        ' Whole numbers come back as Integer here and other numbers as Double, while Excel hands
        ' every numeric cell value over as Double, so code that checks the type of a loaded value
        ' sees a difference.
        If Integer.TryParse(s, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, i) Then Return i
        If s <> "" AndAlso Char.IsDigit(s(s.Length - 1)) AndAlso Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
        If s = "TRUE" Then Return True
        If s = "FALSE" Then Return False
        Return s
    End Function

    Private Function Num(ByVal v As Single) As String
        Return v.ToString(CultureInfo.InvariantCulture)
    End Function

    Private Function ChartKeys(ByVal ch As Chart) As String
        Dim f As New List(Of String) From {"type=" & CInt(ch.ChartType), "color=" & ch.AreaColor}
        If ch.HasTitle Then f.Add("title=" & Esc(ch.ChartTitle.Text))
        For Each a In ch.AxisMap
            f.Add("axis" & (a.Key \ 10) & "." & (a.Key Mod 10) & If(a.Value.HasTitle, "=" & Esc(a.Value.AxisTitle.Text), ""))
        Next
        For Each s In ch.SeriesList
            f.Add("series=" & Esc(s.Name))
        Next
        Return String.Join(vbTab, f)
    End Function

    Friend Sub Save(ByVal book As Workbook, ByVal path As String)
        Dim o As New StringBuilder()
        For Each sh In book.Items
            Dim flags As String = "visible=" & CInt(sh.Visible) & If(sh Is book.ActSheet, vbTab & "active", "")
            If TypeOf sh Is Chart Then
                o.Append("chartsheet" & vbTab & Esc(sh.Name) & vbTab & flags & vbTab & ChartKeys(CType(sh, Chart)) & vbLf)
                Continue For
            End If
            Dim sel As Range = TryCast(sh.Sel, Range)
            o.Append("sheet" & vbTab & Esc(sh.Name) & vbTab & flags & vbTab & "format=" & Esc(sh.DefaultFormat) &
                     If(sel Is Nothing, "", vbTab & "sel=" & sel.Address.Replace("$", "")) & vbLf)
            For Each p In sh.Cells_.OrderBy(Function(x) x.Key)
                Dim c = p.Value
                Dim a As String = Range.ColName(Worksheet.ColOf(p.Key)) & Worksheet.RowOf(p.Key)
                Dim v As String = If(c.Formula, If(c.Value Is Nothing, "", EncV(c.Value)))
                o.Append("cell" & vbTab & a & vbTab & Esc(v))
                For Each kv In c.Props
                    o.Append(vbTab & kv.Key & "=" & Esc(EncV(kv.Value)))
                Next
                o.Append(vbLf)
                If c.Comment IsNot Nothing Then
                    o.Append("comment" & vbTab & a & vbTab & Esc(c.Comment.Shape.Box.Text) & vbTab & "name=" & Esc(c.Comment.Shape.Name) &
                             If(c.Comment.Shape.Hidden, "", vbTab & "shown") & vbLf)
                End If
            Next
            For Each m In sh.Merges
                o.Append("merge" & vbTab & New Range(sh, m(0), m(1), m(2), m(3)).Address.Replace("$", "") & vbLf)
            Next
            For Each r In sh.HiddenRows
                o.Append("hiddenrow" & vbTab & r & vbLf)
            Next
            For Each c In sh.HiddenCols
                o.Append("hiddencol" & vbTab & c & vbLf)
            Next
            ' Only text boxes and charts are written as shape lines, and comment shapes go out
            ' with their cells, so any other kind of shape is lost on save, unlike an Excel
            ' workbook file, which keeps every shape.
            For Each s In sh.ShapeList
                Dim pos As String = vbTab & Num(s.Left) & vbTab & Num(s.Top) & vbTab & Num(s.Width) & vbTab & Num(s.Height)
                If s.Kind = Microsoft.Office.Core.MsoShapeType.msoTextBox Then
                    o.Append("textbox" & vbTab & Esc(s.Name) & pos & vbTab & Esc(s.Box.Text) & vbTab & "fill=" & s.FillColor &
                             If(s.Hidden, vbTab & "hidden", "") & vbLf)
                ElseIf s.ChartObj IsNot Nothing Then
                    o.Append("chart" & vbTab & Esc(s.Name) & pos & vbTab & ChartKeys(s.ChartObj.Chart) & vbLf)
                End If
            Next
        Next
        File.WriteAllText(path, o.ToString(), New UTF8Encoding(False))
    End Sub

    ''' <summary>key=value fields (and bare flags) after the given position.</summary>
    Private Function Keys(ByVal f As String(), ByVal from As Integer) As List(Of KeyValuePair(Of String, String))
        Dim l As New List(Of KeyValuePair(Of String, String))
        For i As Integer = from To f.Length - 1
            Dim eq As Integer = f(i).IndexOf("="c)
            l.Add(New KeyValuePair(Of String, String)(If(eq < 0, f(i), f(i).Substring(0, eq)), If(eq < 0, Nothing, Unesc(f(i).Substring(eq + 1)))))
        Next
        Return l
    End Function

    Private Sub ReadChart(ByVal ch As Chart, ByVal keys As List(Of KeyValuePair(Of String, String)))
        For Each k In keys
            If k.Key = "type" Then
                ch.ChartType = CType(CInt(k.Value), XlChartType)
            ElseIf k.Key = "color" Then
                ch.AreaColor = CInt(k.Value)
            ElseIf k.Key = "title" Then
                ch.HasTitle = True
                ch.ChartTitle.Text = k.Value
            ElseIf k.Key = "series" Then
                CType(ch.SeriesCollection(), SeriesCollection).NewSeries().Name = k.Value
            ElseIf k.Key.StartsWith("axis") Then
                Dim tg = k.Key.Substring(4).Split("."c)
                ch.HasAxis(CInt(tg(0)), CInt(tg(1))) = True
                If k.Value IsNot Nothing Then
                    Dim ax As Axis = CType(ch.Axes(CInt(tg(0)), CInt(tg(1))), Axis)
                    ax.HasTitle = True
                    ax.AxisTitle.Text = k.Value
                End If
            End If
        Next
    End Sub

    Private Function Flags(ByVal sh As Worksheet, ByVal keys As List(Of KeyValuePair(Of String, String))) As Boolean
        Dim active As Boolean = False
        For Each k In keys
            If k.Key = "visible" Then sh.Visible = CType(CInt(k.Value), XlSheetVisibility)
            If k.Key = "format" Then sh.DefaultFormat = k.Value
            If k.Key = "sel" Then sh.Sel = sh.Range(k.Value)
            If k.Key = "active" Then active = True
        Next
        If TypeOf sh.Sel Is Range Then sh.ActCell = CType(sh.Sel, Range).Cells(1, 1)
        Return active
    End Function

    Friend Sub Load(ByVal book As Workbook, ByVal path As String)
        Dim sh As Worksheet = Nothing
        Dim active As Worksheet = Nothing
        For Each line In File.ReadAllLines(path, Encoding.UTF8)
            If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
            Dim f As String() = line.Split(ChrW(9))
            Dim kind As String = f(0).Trim().ToLowerInvariant()
            Select Case kind
                Case "sheet", "chartsheet"
                    sh = If(kind = "sheet", New Worksheet(book), New Chart(book, Nothing))
                    sh.SheetName = Unesc(f(1))
                    book.Items.Add(sh)
                    Dim ks = Keys(f, 2)
                    If Flags(sh, ks) OrElse active Is Nothing Then active = sh
                    If TypeOf sh Is Chart Then ReadChart(CType(sh, Chart), ks)
                Case "cell"
                    Dim r As Range = sh.Range(f(1))
                    Dim v As String = If(f.Length > 2, Unesc(f(2)), "")
                    Dim c = sh.GetCell(r.R1, r.C1, True)
                    If v.StartsWith("=") Then c.Formula = v Else c.Value = If(v = "", Nothing, DecV(v))
                    For Each k In Keys(f, 3)
                        c.Props(k.Key) = DecV(k.Value)
                    Next
                Case "comment"
                    Dim cm As Comment = sh.Range(f(1)).AddComment(Unesc(f(2)))
                    For Each k In Keys(f, 3)
                        If k.Key = "name" Then cm.Shape.Name = k.Value
                        If k.Key = "shown" Then cm.Shape.Hidden = False
                    Next
                Case "merge"
                    Dim m = Range.Parse(f(1))
                    sh.Merges.Add(m)
                Case "hiddenrow"
                    sh.HiddenRows.Add(CInt(f(1)))
                Case "hiddencol"
                    sh.HiddenCols.Add(CInt(f(1)))
                Case "textbox", "chart"
                    Dim l As Single = Single.Parse(f(2), CultureInfo.InvariantCulture), t As Single = Single.Parse(f(3), CultureInfo.InvariantCulture)
                    Dim w As Single = Single.Parse(f(4), CultureInfo.InvariantCulture), h As Single = Single.Parse(f(5), CultureInfo.InvariantCulture)
                    If kind = "textbox" Then
                        Dim s As Shape = sh.Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationHorizontal, l, t, w, h)
                        s.Name = Unesc(f(1))
                        s.Box.Text = If(f.Length > 6, Unesc(f(6)), "")
                        For Each k In Keys(f, 7)
                            If k.Key = "fill" Then s.FillColor = CInt(k.Value)
                            If k.Key = "hidden" Then s.Hidden = True
                        Next
                    Else
                        Dim co As ChartObject = CType(sh.ChartObjects(), ChartObjects).Add(l, t, w, h)
                        co.Name = Unesc(f(1))
                        ReadChart(co.Chart, Keys(f, 6))
                    End If
                Case Else
                    Throw New InvalidDataException("Not a workbook of this stand-in (line: " & line & ")")
            End Select
        Next
        For Each s In book.Items
            s.NextShapeId = s.ShapeList.Count + 1
            While s.ShapeList.Any(Function(x) x.Name.EndsWith(" " & s.NextShapeId))
                s.NextShapeId += 1
            End While
        Next
        If book.Items.Count = 0 Then Throw New InvalidDataException("No sheet in " & path)
        book.ActSheet = active
    End Sub

    ''' <summary>The text on the Windows clipboard (HTML reduced to its text), or Nothing.</summary>
    Friend Function ClipboardText() As String
        Try
            If Clipboard.ContainsText(TextDataFormat.Html) Then Return HtmlText(Clipboard.GetText(TextDataFormat.Html))
            If Clipboard.ContainsText() Then Return Clipboard.GetText()
        Catch
        End Try
        Return Nothing
    End Function

    Friend Sub ClearClipboard()
        Try
            Clipboard.Clear()
        Catch
        End Try
    End Sub

    ''' <summary>The text of an HTML fragment: its StartFragment part (or body) without tags,
    ''' line breaks kept, entities decoded.</summary>
    Friend Function HtmlText(ByVal html As String) As String
        Dim s As String = html
        Dim a As Integer = s.IndexOf("<!--StartFragment-->", StringComparison.OrdinalIgnoreCase)
        Dim b As Integer = s.IndexOf("<!--EndFragment-->", StringComparison.OrdinalIgnoreCase)
        If a >= 0 AndAlso b > a Then
            s = s.Substring(a + 20, b - a - 20)
        Else
            Dim m = RegularExpressions.Regex.Match(s, "<body[^>]*>(.*)</body>", RegularExpressions.RegexOptions.IgnoreCase Or RegularExpressions.RegexOptions.Singleline)
            If m.Success Then s = m.Groups(1).Value
        End If
        s = s.Replace(vbCr, "")
        If s.Contains("<") Then s = s.Replace(vbLf, "")
        s = RegularExpressions.Regex.Replace(s, "<br\s*/?>", vbLf, RegularExpressions.RegexOptions.IgnoreCase)
        s = RegularExpressions.Regex.Replace(s, "<[^>]*>", "")
        Return Net.WebUtility.HtmlDecode(s)
    End Function
End Module
