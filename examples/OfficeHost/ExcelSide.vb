' The Excel host for OfficeHost: the Excel stand-in's Application with the FusionExcelAddin, and
' the commands a user gives Excel (type into cells, select, print, save, close) and the Fusion
' translator's (translate, next, restore, pair, savetext).
Imports Microsoft.Office.Interop.Excel

Public Class ExcelSide
    Implements IHostSide

    ''' <summary>
    ''' One Excel Application is created together with each ExcelSide and is used by Open, Run and
    ''' Print for the lifetime of the object.
    ''' </summary>
    Public ReadOnly App As New Microsoft.Office.Interop.Excel.Application()

    Public ReadOnly Property ProgId As String Implements IHostSide.ProgId
        Get
            ' The COM ProgId of the add-in, exposed through IHostSide.
            Return "FusionExcelAddin.AddinModule"
        End Get
    End Property

    Public ReadOnly Property Application As Object Implements IHostSide.Application
        Get
            Return App
        End Get
    End Property

    Public ReadOnly Property Usage As String Implements IHostSide.Usage
        Get
            ' Help text with one line per group of commands, joined by line feeds; it should be
            ' kept in step with the Case verbs in Run.
            Return "new <path>           a new book, saved there" & vbLf &
                   "set [Sheet!]A1 <text> type into a cell of the active book (\n = line feed)" & vbLf &
                   "add textbox|comment|chart A1 <text>   a shape at a cell (chart: title|series|...)" & vbLf &
                   "select [Sheet!]A1[:B2] | select shape|chart <name>" & vbLf &
                   "activate <book>      print      save      close <book>" & vbLf &
                   "translate <text>     Fusion closes the open segment with it" & vbLf &
                   "translate-next <text> <dir>   ... and opens the next cell (up/down/left/right)" & vbLf &
                   "next <dir> | restore | pair | savetext <book> <txt> [hidden]   Fusion's other calls"
        End Get
    End Property

    Public Sub Open(ByVal path As String) Implements IHostSide.Open
        App.Workbooks.Open(path)
    End Sub

    ''' <summary>The active sheet, or the sheet named before "!" in a reference (which is cut off).</summary>
    Private Function SheetOf(ByRef ref As String) As Worksheet
        ' Splits at the last "!", so for "Data!B2" the sheet is "Data" and ref becomes "B2" for
        ' the caller, because ref is passed ByRef. With no "!", the active sheet is used and ref
        ' is left as it is. An unknown sheet name makes the Sheets lookup throw.
        Dim bang As Integer = ref.LastIndexOf("!"c)
        If bang < 0 Then Return CType(App.ActiveSheet, Worksheet)
        Dim s As Worksheet = CType(App.ActiveWorkbook.Sheets(ref.Substring(0, bang)), Worksheet)
        ref = ref.Substring(bang + 1)
        Return s
    End Function

    Private Shared Function Split2(ByVal arg As String, ByRef rest As String) As String
        ' Splits at the first space. For "A1 hello\nworld" it returns "A1" and sets rest to
        ' "hello", a line feed and "world". With no space, the whole argument comes back and rest
        ' is "". Only rest has \n turned into a line feed.
        Dim sp As Integer = arg.IndexOf(" "c)
        rest = If(sp < 0, "", arg.Substring(sp + 1).Replace("\n", vbLf))
        Return If(sp < 0, arg, arg.Substring(0, sp))
    End Function

    Public Function Run(ByVal verb As String, ByVal arg As String) As Boolean Implements IHostSide.Run
        Dim rest As String = ""
        Select Case verb
            Case "new"
                App.Workbooks.Add().SaveAs(arg)
            Case "set"
                Dim ref As String = Split2(arg, rest)
                Dim d As Double
                Dim v As Object = rest
                ' The text is parsed with the invariant culture, so "3.5" is stored as the number
                ' 3.5 in any locale; anything that does not parse, such as "1,000" (Float style
                ' allows no thousands separator), is stored as text.
                If Double.TryParse(rest, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then v = d
                SheetOf(ref).Range(ref).Value = v
            Case "add"
                Dim kind As String = Split2(arg, rest)
                ' Passing rest both in and out works because arg is taken ByVal before rest is
                ' overwritten. "chart B3 Sales|Q1|Q2" gives kind "chart", ref "B3" and rest
                ' "Sales|Q1|Q2".
                Dim ref As String = Split2(rest, rest)
                Dim sheet As Worksheet = SheetOf(ref)
                Dim at As Range = sheet.Range(ref)
                ' The shape's top-left corner is estimated from fixed column and row sizes of 48
                ' and 15 points rather than the sheet's real sizes, so B3 gives x = 48 and y = 30.
                Dim x As Single = (at.Column - 1) * 48, y As Single = (at.Row - 1) * 15
                Select Case kind
                    Case "textbox"
                        sheet.Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationHorizontal, x, y, 144, 45).TextFrame.Characters().Text = rest
                    Case "comment"
                        at.AddComment(rest)
                    Case "chart"
                        ' The first part becomes the chart title and each later part an empty
                        ' series with that name; "Sales|Q1|Q2" gives the title Sales and the
                        ' series Q1 and Q2.
                        Dim parts As String() = rest.Split("|"c)
                        Dim ch As Chart = CType(sheet.ChartObjects(), ChartObjects).Add(x, y, 240, 150).Chart
                        ch.HasTitle = True
                        ch.ChartTitle.Text = parts(0)
                        For Each s In parts.Skip(1)
                            CType(ch.SeriesCollection(), SeriesCollection).NewSeries().Name = s
                        Next
                    Case Else
                        ' An unknown kind returns False, but only after the sheet and range have
                        ' already been looked up.
                        Return False
                End Select
            Case "select"
                Dim kind As String = Split2(arg, rest)
                Dim sheet As Worksheet = CType(App.ActiveSheet, Worksheet)
                If kind = "shape" Then
                    sheet.Shapes.Item(rest).Select()
                ElseIf kind = "chart" Then
                    CType(sheet.ChartObjects(rest), ChartObject).Activate()
                Else
                    ' If the first word is neither shape nor chart, the whole argument, not the
                    ' split, is the reference, so "Sheet2!A1:B2" selects that range on Sheet2.
                    Dim ref As String = arg
                    SheetOf(ref).Range(ref).Select()
                End If
            Case "activate"
                App.Workbooks(arg).Activate()
            Case "print"
                Print()
            Case "save"
                App.ActiveWorkbook.Save()
            Case "close"
                App.Workbooks(arg).Close(False)
            Case "translate"
                ' An empty second argument means no next cell is opened after the segment closes.
                Fusion.Server.Translate(arg.Replace("\n", vbLf), "")
            Case "translate-next"
                ' Splits at the last space, so the text may itself contain spaces and the final
                ' word is the direction. An argument with no space gives sp = -1, and Substring
                ' then throws.
                Dim sp As Integer = arg.LastIndexOf(" "c)
                Fusion.Server.Translate(arg.Substring(0, sp).Replace("\n", vbLf), arg.Substring(sp + 1))
            Case "next"
                Fusion.Server.NextCell(arg)
            Case "restore"
                Fusion.Server.RestoreSource()
            Case "pair"
                Fusion.Server.DisplayBookPair()
            Case "savetext"
                ' The arguments are split on single spaces in the order book, text path, optional
                ' "hidden", so neither the book name nor the path can contain a space, and fewer
                ' than two parts make p(1) throw.
                Dim p As String() = arg.Split(" "c)
                Console.WriteLine("saved as text: " & Fusion.Server.SaveAsText(p(0), p(1), p.Length > 2 AndAlso p(2) = "hidden"))
            Case Else
                Return False
        End Select
        ' True for every verb handled above; False comes only from an unknown verb or add kind,
        ' while errors from Excel propagate as exceptions.
        Return True
    End Function

    ''' <summary>The status bar text; each open book: its sheets with their visibility, the cells
    ''' with a value or a colour, the text boxes, comments and charts with their texts.</summary>
    Private Sub Print()
        ' Excel returns False instead of a string while it controls the status bar itself, so only
        ' text set by code is printed.
        If TypeOf App.StatusBar Is String Then Console.WriteLine("status bar: " & CStr(App.StatusBar))
        For Each b As Workbook In App.Workbooks
            ' The state shown is that of each book's first window.
            Console.WriteLine("book " & b.Name & If(b Is App.ActiveWorkbook, " (active)", "") & " [" & b.Windows(1).WindowState.ToString() & "] " & b.FullName)
            For Each o As Object In b.Sheets
                Dim s As Worksheet = CType(o, Worksheet)
                Console.WriteLine("  sheet " & s.Name & " " & s.Visible.ToString() & If(s Is b.ActiveSheet, " (active)", ""))
                If TypeOf s Is Chart Then PrintChart(CType(s, Chart)) : Continue For
                ' The selection is printed only for the active sheet, and only when it is a cell
                ' range rather than a shape or chart.
                If TypeOf App.Selection Is Range AndAlso s Is App.ActiveSheet Then Console.WriteLine("    selection " & CType(App.Selection, Range).Address)
                Dim u As Range = s.UsedRange
                ' Walks the UsedRange rectangle by absolute row and column, so a used range of
                ' B2:C4 visits rows 2 to 4 and columns 2 to 3.
                For r As Integer = u.Row To u.Row + u.Rows.Count - 1
                    For c As Integer = u.Column To u.Column + u.Columns.Count - 1
                        Dim cell As Range = CType(s.Cells(r, c), Range)
                        Dim ci As Integer = CInt(cell.Interior.ColorIndex)
                        ' Skips cells whose displayed text is empty and that have no fill, so
                        ' coloured blank cells are still listed; Text is the formatted display,
                        ' not the raw value.
                        If CStr(cell.Text) = "" AndAlso ci = XlColorIndex.xlColorIndexNone Then Continue For
                        Console.WriteLine("    " & cell.Address.Replace("$", "") & " = " & CStr(cell.Text).Replace(vbLf, "\n") &
                                          If(ci = XlColorIndex.xlColorIndexNone, "", "  [colour " & ci & "]") &
                                          If(CBool(cell.MergeCells) AndAlso cell.MergeArea.Count > 1, "  [merged " & cell.MergeArea.Address.Replace("$", "") & "]", ""))
                    Next
                Next
                For Each sh As Shape In s.Shapes
                    ' Chart shapes are reached through their ChartObject. Any other shape is read
                    ' as a text box, and comments are told apart only by their shape type in the
                    ' label.
                    If sh.Type = Microsoft.Office.Core.MsoShapeType.msoChart Then
                        Dim co As ChartObject = CType(sh.DrawingObject, ChartObject)
                        Console.WriteLine("    chart " & sh.Name & "  [colour " & CStr(co.Interior.ColorIndex) & "]")
                        PrintChart(co.Chart)
                    Else
                        Dim box As TextBox = CType(sh.DrawingObject, TextBox)
                        Console.WriteLine("    " & If(sh.Type = Microsoft.Office.Core.MsoShapeType.msoComment, "comment", "textbox") & " " & sh.Name &
                                          " = " & box.Text.Replace(vbLf, "\n") & "  [colour " & CStr(box.Interior.ColorIndex) & "]")
                    End If
                Next
            Next
        Next
    End Sub

    Private Shared Sub PrintChart(ByVal ch As Chart)
        If ch.HasTitle Then Console.WriteLine("      title = " & ch.ChartTitle.Text)
        ' Tries all six pairs of axis type and axis group, and prints a title only where the axis
        ' exists and has one.
        For Each t In {XlAxisType.xlCategory, XlAxisType.xlValue, XlAxisType.xlSeriesAxis}
            For Each g In {XlAxisGroup.xlPrimary, XlAxisGroup.xlSecondary}
                If CBool(ch.HasAxis(t, g)) AndAlso CType(ch.Axes(t, g), Axis).HasTitle Then
                    Console.WriteLine("      axis " & t.ToString() & "/" & g.ToString() & " = " & CType(ch.Axes(t, g), Axis).AxisTitle.Text)
                End If
            Next
        Next
        ' Lists every series name, including empty series added by the add chart command.
        For Each se As Series In CType(ch.SeriesCollection(), SeriesCollection)
            Console.WriteLine("      series = " & se.Name)
        Next
    End Sub
End Class
