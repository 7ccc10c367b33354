' Stand-in for Microsoft.Office.Interop.Excel: worksheets, their cells and ranges, in memory.
' A cell keeps its value or formula and its formats (colour index, alignment, borders, number
' format) in a small property bag; merge areas and hidden rows/columns belong to the sheet. Each
' sheet keeps its own selection and active cell, as Excel does.

''' <summary>One cell's content and formats.</summary>
Friend Class Cell
    Public Value As Object
    Public Formula As String
    Public Comment As Comment
    Public ReadOnly Props As New Dictionary(Of String, Object)

    Public Shared ReadOnly Defaults As New Dictionary(Of String, Object) From {
        {"ci", CInt(XlColorIndex.xlColorIndexNone)}, {"ha", 1}, {"va", -4107}, {"wrap", False}, {"shrink", False},
        {"addindent", False}, {"indent", 0}, {"ls", CInt(XlLineStyle.xlLineStyleNone)}, {"bci", CInt(XlColorIndex.xlColorIndexAutomatic)}, {"w", 2}}

    Public Function GetProp(ByVal name As String) As Object
        If Props.ContainsKey(name) Then Return Props(name)
        Dim key As String = name.Substring(name.IndexOf("."c) + 1)
        Return If(Defaults.ContainsKey(key), Defaults(key), Nothing)
    End Function

    Public Function Clone() As Cell
        Dim c As New Cell With {.Value = Value, .Formula = Formula}
        For Each p In Props
            c.Props(p.Key) = p.Value
        Next
        Return c
    End Function
End Class

Public Class Worksheet
    Friend ReadOnly Book As Workbook
    Friend SheetName As String = ""
    Friend ReadOnly Cells_ As New Dictionary(Of Long, Cell)
    Friend ReadOnly Merges As New List(Of Integer())
    Friend ReadOnly HiddenRows As New HashSet(Of Integer)
    Friend ReadOnly HiddenCols As New HashSet(Of Integer)
    Friend ReadOnly ShapeList As New List(Of Shape)
    Friend DefaultFormat As String = "General"
    Friend NextShapeId As Integer = 1
    Friend Sel As Object
    Friend ActCell As Range
    Friend ActChart As ChartObject
    Private vis As XlSheetVisibility = XlSheetVisibility.xlSheetVisible

    Friend Sub New(ByVal book As Workbook)
        Me.Book = book
        ActCell = New Range(Me, 1, 1)
        Sel = ActCell
    End Sub

    Friend Shared Function Key(ByVal r As Integer, ByVal c As Integer) As Long
        Return CLng(r) * 100000L + c
    End Function
    Friend Shared Function RowOf(ByVal key As Long) As Integer
        Return CInt(key \ 100000L)
    End Function
    Friend Shared Function ColOf(ByVal key As Long) As Integer
        Return CInt(key Mod 100000L)
    End Function

    ''' <summary>The cell at r, c; created when create is True, else Nothing when it has nothing.</summary>
    Friend Function GetCell(ByVal r As Integer, ByVal c As Integer, ByVal create As Boolean) As Cell
        Dim cell As Cell = Nothing
        If Not Cells_.TryGetValue(Key(r, c), cell) AndAlso create Then
            cell = New Cell()
            Cells_(Key(r, c)) = cell
        End If
        Return cell
    End Function

    ''' <summary>A new shape "prefix N" on this sheet.</summary>
    Friend Function AddShape(ByVal kind As Microsoft.Office.Core.MsoShapeType, ByVal prefix As String, ByVal left As Single, ByVal top As Single, ByVal width As Single, ByVal height As Single) As Shape
        Dim s As New Shape(Me, kind, prefix & " " & NextShapeId, left, top, width, height)
        NextShapeId += 1
        ShapeList.Add(s)
        Return s
    End Function

    Friend Function MergeAt(ByVal r As Integer, ByVal c As Integer) As Integer()
        Return Merges.FirstOrDefault(Function(m) r >= m(0) AndAlso r <= m(2) AndAlso c >= m(1) AndAlso c <= m(3))
    End Function

    Public Overridable Property Name As String
        Get
            Return SheetName
        End Get
        Set(ByVal value As String)
            ' Only a name already used by another sheet is rejected here, while Excel also rejects
            ' names longer than 31 characters or containing characters such as : \ / ? * [ ].
            Dim other = Book.Find(value)
            If other IsNot Nothing AndAlso other IsNot Me Then Throw New ArgumentException("That name is already taken: " & value)
            SheetName = value
        End Set
    End Property

    Public ReadOnly Property Index As Integer
        Get
            Return Book.Items.IndexOf(Me) + 1
        End Get
    End Property

    ''' <summary>Hiding the active sheet activates a visible neighbour.</summary>
    Public Property Visible As XlSheetVisibility
        Get
            Return vis
        End Get
        Set(ByVal value As XlSheetVisibility)
            vis = value
            If value <> XlSheetVisibility.xlSheetVisible Then Book.ActivateNeighbour(Me)
        End Set
    End Property

    ''' <summary>
    ''' This can be set freely here, while in Excel ProtectContents is read-only and changes only
    ''' through Protect and Unprotect.
    ''' </summary>
    Public Property ProtectContents As Boolean

    Public ReadOnly Property Cells As Range
        Get
            Return New Range(Me, 1, 1, Excel.Range.MaxRow, Excel.Range.MaxCol)
        End Get
    End Property
    Public ReadOnly Property Rows As Range
        Get
            Return Cells.Rows
        End Get
    End Property
    Public ReadOnly Property Columns As Range
        Get
            Return Cells.Columns
        End Get
    End Property

    ''' <summary>Range("A1"), Range("A1:B2"), Range("$A$1"), Range(cell1, cell2).</summary>
    Public ReadOnly Property Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
        Get
            Dim a As Integer() = Bounds(Cell1)
            If Cell2 IsNot Nothing Then
                Dim b As Integer() = Bounds(Cell2)
                a = {Math.Min(a(0), b(0)), Math.Min(a(1), b(1)), Math.Max(a(2), b(2)), Math.Max(a(3), b(3))}
            End If
            Return New Range(Me, a(0), a(1), a(2), a(3))
        End Get
    End Property

    Private Shared Function Bounds(ByVal x As Object) As Integer()
        If TypeOf x Is Range Then
            Dim r As Range = CType(x, Range)
            Return {r.R1, r.C1, r.R2, r.C2}
        End If
        Return Excel.Range.Parse(CStr(x))
    End Function

    ''' <summary>From the first to the last filled cell (A1 when the sheet is empty).</summary>
    Public ReadOnly Property UsedRange As Range
        Get
            If Cells_.Count = 0 Then Return New Range(Me, 1, 1)
            Dim rows = Cells_.Keys.Select(AddressOf RowOf).ToList()
            Dim cols = Cells_.Keys.Select(AddressOf ColOf).ToList()
            Return New Range(Me, rows.Min(), cols.Min(), rows.Max(), cols.Max())
        End Get
    End Property

    Public ReadOnly Property Shapes As Shapes
        Get
            Return New Shapes(Me)
        End Get
    End Property

    Public ReadOnly Property Comments As Comments
        Get
            Return New Comments(Me)
        End Get
    End Property

    ''' <summary>ChartObjects() is the collection; ChartObjects(name or index) one chart object.</summary>
    Public Function ChartObjects(Optional ByVal Index As Object = Nothing) As Object
        Dim c As New ChartObjects(Me)
        If Index Is Nothing Then Return c
        Return c(Index)
    End Function

    ''' <summary>The legacy drawing object (TextBox) of the shape of that name.</summary>
    Public Function DrawingObjects(ByVal Index As Object) As Object
        Return Shapes.Item(Index).DrawingObject
    End Function

    ''' <summary>Makes this the active sheet of its book, and the book active; a hidden sheet
    ''' cannot be activated (nor selected), as in Excel.</summary>
    Public Overridable Sub Activate()
        If vis <> XlSheetVisibility.xlSheetVisible Then Throw New InvalidOperationException("Activate method of Worksheet class failed.")
        Book.Activate()
        Book.ActSheet = Me
    End Sub

    Public Sub [Select]()
        Activate()
    End Sub

    Public Sub Delete()
        ' Nothing stops deleting the last visible sheet here, which Excel refuses.
        Book.ActivateNeighbour(Me)
        Book.Items.Remove(Me)
    End Sub

    ''' <summary>Pastes Excel's clipboard (cells, or a text box) at this sheet's selection.</summary>
    Public Sub Paste()
        Dim clip As Object = Book.App.Clip
        If TypeOf clip Is CellsCopy Then
            Dim at As Range = TryCast(Sel, Range)
            If at Is Nothing Then Throw New InvalidOperationException("Paste needs a selected range.")
            CType(clip, CellsCopy).PasteAt(Me, at.R1, at.C1).Select()
        ElseIf TypeOf clip Is Shape Then
            Dim s As Shape = CType(clip, Shape).CopyTo(Me)
            s.Select()
        Else
            Throw New InvalidOperationException("Nothing to paste.")
        End If
    End Sub

    ''' <summary>Pastes the Windows clipboard's text (HTML is reduced to its text) into the selected
    ''' cell; without text there, Excel's own clipboard.</summary>
    Public Sub PasteSpecial()
        Dim text As String = Storage.ClipboardText()
        If text Is Nothing Then Paste() : Return
        Dim at As Range = TryCast(Sel, Range)
        If at Is Nothing Then Throw New InvalidOperationException("PasteSpecial needs a selected range.")
        Dim c As Cell = GetCell(at.R1, at.C1, True)
        c.Formula = Nothing
        c.Value = text
    End Sub
End Class

Friend Enum RangeMode
    Cells
    Rows
    Columns
End Enum

Public Class Range
    Friend Const MaxRow As Integer = 1048576
    Friend Const MaxCol As Integer = 16384
    Friend ReadOnly Sheet As Worksheet
    Friend ReadOnly R1, C1, R2, C2 As Integer
    Friend ReadOnly Mode As RangeMode

    Friend Sub New(ByVal sheet As Worksheet, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, Optional ByVal mode As RangeMode = RangeMode.Cells)
        Me.Sheet = sheet
        Me.R1 = r1 : Me.C1 = c1 : Me.R2 = r2 : Me.C2 = c2
        Me.Mode = mode
    End Sub

    ''' <summary>The single cell r, c.</summary>
    Friend Sub New(ByVal sheet As Worksheet, ByVal r As Integer, ByVal c As Integer)
        Me.New(sheet, r, c, r, c)
    End Sub

    ''' <summary>"A1", "$B$2", "A1:C3" → {row1, col1, row2, col2}.</summary>
    Friend Shared Function Parse(ByVal address As String) As Integer()
        ' Only A1-style cell addresses parse here, so "A:A", "1:1" or a defined name throws
        ' ArgumentException, while Excel accepts all of them.
        Dim parts = address.Replace("$", "").ToUpperInvariant().Split(":"c)
        Dim a = ParseCell(parts(0))
        Dim b = If(parts.Length > 1, ParseCell(parts(1)), a)
        Return {Math.Min(a(0), b(0)), Math.Min(a(1), b(1)), Math.Max(a(0), b(0)), Math.Max(a(1), b(1))}
    End Function

    Private Shared Function ParseCell(ByVal s As String) As Integer()
        Dim i As Integer = 0
        Dim col As Integer = 0
        While i < s.Length AndAlso Char.IsLetter(s(i))
            col = col * 26 + (AscW(s(i)) - 64)
            i += 1
        End While
        Dim row As Integer
        If col = 0 OrElse i = s.Length OrElse Not Integer.TryParse(s.Substring(i), row) OrElse row < 1 Then
            Throw New ArgumentException("Not a cell address: " & s)
        End If
        Return {row, col}
    End Function

    Friend Shared Function ColName(ByVal c As Integer) As String
        Dim s As String = ""
        While c > 0
            s = ChrW(65 + (c - 1) Mod 26) & s
            c = (c - 1) \ 26
        End While
        Return s
    End Function

    ''' <summary>The filled cells of this range, row by row.</summary>
    Friend Function Filled() As IEnumerable(Of KeyValuePair(Of Long, Cell))
        Return Sheet.Cells_.Where(Function(p)
                                      Dim r = Worksheet.RowOf(p.Key), c = Worksheet.ColOf(p.Key)
                                      Return r >= R1 AndAlso r <= R2 AndAlso c >= C1 AndAlso c <= C2 AndAlso
                                             (p.Value.Value IsNot Nothing OrElse p.Value.Formula IsNot Nothing)
                                  End Function).OrderBy(Function(p) p.Key).ToList()
    End Function

    Private Function Top() As Cell
        Return Sheet.GetCell(R1, C1, False)
    End Function

    ''' <summary>Every cell position of the range (not for whole-sheet ranges).</summary>
    Private Iterator Function Each_() As IEnumerable(Of Cell)
        For r As Integer = R1 To R2
            For c As Integer = C1 To C2
                Yield Sheet.GetCell(r, c, True)
            Next
        Next
    End Function

    Friend Function GetProp(ByVal name As String) As Object
        Dim c = Top()
        Return If(c Is Nothing, New Cell().GetProp(name), c.GetProp(name))
    End Function

    Friend Sub SetProp(ByVal name As String, ByVal value As Object)
        For Each c In Each_()
            c.Props(name) = value
        Next
    End Sub

    ''' <summary>The top-left cell's value (Nothing when empty); setting it fills every cell of the
    ''' range. A text starting with "=" becomes a formula unless the number format is text (@).</summary>
    Public Property Value As Object
        Get
            ' Only the top-left cell's value comes back for a multi-cell range, while Excel
            ' returns a two-dimensional array of all the values.
            Dim c = Top()
            Return If(c Is Nothing, Nothing, c.Value)
        End Get
        Set(ByVal v As Object)
            For Each c In Each_()
                If TypeOf v Is String AndAlso CStr(v).StartsWith("=") AndAlso CStr(If(c.GetProp("nf"), Sheet.DefaultFormat)) <> "@" Then
                    c.Formula = CStr(v)
                    c.Value = Nothing
                Else
                    c.Formula = Nothing
                    c.Value = If(TypeOf v Is String AndAlso CStr(v) = "", Nothing, v)
                End If
            Next
        End Set
    End Property

    ''' <summary>The top-left cell as shown: its formula for a formula cell.</summary>
    Public ReadOnly Property Text As Object
        Get
            Dim c = Top()
            If c Is Nothing Then Return ""
            ' A formula cell shows its formula text here, while Excel shows the formatted result;
            ' numbers also ignore the number format here and use invariant ToString.
            If c.Formula IsNot Nothing Then Return c.Formula
            If c.Value Is Nothing Then Return ""
            If TypeOf c.Value Is Boolean Then Return If(CBool(c.Value), "TRUE", "FALSE")
            If TypeOf c.Value Is Double Then Return CDbl(c.Value).ToString(Globalization.CultureInfo.InvariantCulture)
            Return CStr(c.Value)
        End Get
    End Property

    Public ReadOnly Property HasFormula As Object
        Get
            Dim c = Top()
            ' Only the top-left cell is checked here, while Excel gives True only when every cell
            ' has a formula and Null when the range is mixed.
            Return c IsNot Nothing AndAlso c.Formula IsNot Nothing
        End Get
    End Property

    Public Sub ClearContents()
        For Each p In Filled()
            p.Value.Value = Nothing
            p.Value.Formula = Nothing
        Next
    End Sub

    Public ReadOnly Property Row As Integer
        Get
            Return R1
        End Get
    End Property
    Public ReadOnly Property Column As Integer
        Get
            Return C1
        End Get
    End Property

    Public ReadOnly Property Address(Optional ByVal ReferenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1) As String
        Get
            ' ReferenceStyle is ignored, so xlR1C1 still yields "$A$1" form here, while Excel
            ' would return "R1C1" form.
            Dim a As String = "$" & ColName(C1) & "$" & R1
            If R2 <> R1 OrElse C2 <> C1 Then a &= ":$" & ColName(C2) & "$" & R2
            Return a
        End Get
    End Property

    Public ReadOnly Property MergeCells As Object
        Get
            ' Only the top-left cell's merge is looked at here, while Excel returns Null for a
            ' range that is partly merged.
            Dim m = Sheet.MergeAt(R1, C1)
            Return m IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property MergeArea As Range
        Get
            Dim m = Sheet.MergeAt(R1, C1)
            If m Is Nothing Then Return New Range(Sheet, R1, C1)
            Return New Range(Sheet, m(0), m(1), m(2), m(3))
        End Get
    End Property

    ''' <summary>Merges the range into one area; the top-left value stays.</summary>
    Public Sub Merge()
        UnMerge()
        Dim keep As Object = Value
        For Each c In Each_()
            c.Value = Nothing
            c.Formula = Nothing
        Next
        Sheet.GetCell(R1, C1, True).Value = keep
        Sheet.Merges.Add({R1, C1, R2, C2})
    End Sub

    Public Sub UnMerge()
        Sheet.Merges.RemoveAll(Function(m) m(0) <= R2 AndAlso m(2) >= R1 AndAlso m(1) <= C2 AndAlso m(3) >= C1)
    End Sub

    Public ReadOnly Property Interior As Interior
        Get
            Return New Interior(Function() GetProp("ci"), Sub(v) SetProp("ci", CInt(v)))
        End Get
    End Property

    Public ReadOnly Property Cells As Range
        Get
            Return New Range(Sheet, R1, C1, R2, C2)
        End Get
    End Property
    Public ReadOnly Property Rows As Range
        Get
            Return New Range(Sheet, R1, C1, R2, C2, RangeMode.Rows)
        End Get
    End Property
    Public ReadOnly Property Columns As Range
        Get
            Return New Range(Sheet, R1, C1, R2, C2, RangeMode.Columns)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Select Case Mode
                Case RangeMode.Rows : Return R2 - R1 + 1
                Case RangeMode.Columns : Return C2 - C1 + 1
                ' A whole-sheet range is clamped to Integer.MaxValue here, while Excel's Count
                ' raises an overflow error there and CountLarge must be used.
                Case Else : Return CInt(Math.Min(Integer.MaxValue, CLng(R2 - R1 + 1) * (C2 - C1 + 1)))
            End Select
        End Get
    End Property

    ''' <summary>Cells(row, col) relative to this range; Rows(i) / Columns(i) the i-th row or column;
    ''' Cells(i) the i-th cell, row by row.</summary>
    Default Public ReadOnly Property Item(ByVal RowIndex As Object, Optional ByVal ColumnIndex As Object = Nothing) As Object
        Get
            Dim i As Integer = CInt(RowIndex)
            Select Case Mode
                Case RangeMode.Rows
                    Return New Range(Sheet, R1 + i - 1, C1, R1 + i - 1, C2, RangeMode.Rows)
                Case RangeMode.Columns
                    Return New Range(Sheet, R1, C1 + i - 1, R2, C1 + i - 1, RangeMode.Columns)
            End Select
            If ColumnIndex Is Nothing Then
                Dim w As Integer = C2 - C1 + 1
                Return New Range(Sheet, R1 + (i - 1) \ w, C1 + (i - 1) Mod w)
            End If
            Return New Range(Sheet, R1 + i - 1, C1 + CInt(ColumnIndex) - 1)
        End Get
    End Property

    ''' <summary>Of Rows(i) or Columns(i): all its rows or columns hidden.</summary>
    Public Property Hidden As Object
        Get
            If Mode = RangeMode.Columns Then Return Enumerable.Range(C1, C2 - C1 + 1).All(Function(c) Sheet.HiddenCols.Contains(c))
            Return Enumerable.Range(R1, R2 - R1 + 1).All(Function(r) Sheet.HiddenRows.Contains(r))
        End Get
        Set(ByVal v As Object)
            If Mode = RangeMode.Columns Then
                For c As Integer = C1 To C2
                    If CBool(v) Then Sheet.HiddenCols.Add(c) Else Sheet.HiddenCols.Remove(c)
                Next
            Else
                For r As Integer = R1 To R2
                    If CBool(v) Then Sheet.HiddenRows.Add(r) Else Sheet.HiddenRows.Remove(r)
                Next
            End If
        End Set
    End Property

    Public ReadOnly Property Borders As Borders
        Get
            Return New Borders(Me)
        End Get
    End Property

    Public Property HorizontalAlignment As Object
        Get
            Return GetProp("ha")
        End Get
        Set(ByVal v As Object)
            SetProp("ha", v)
        End Set
    End Property
    Public Property VerticalAlignment As Object
        Get
            Return GetProp("va")
        End Get
        Set(ByVal v As Object)
            SetProp("va", v)
        End Set
    End Property
    Public Property WrapText As Object
        Get
            Return GetProp("wrap")
        End Get
        Set(ByVal v As Object)
            SetProp("wrap", v)
        End Set
    End Property
    Public Property ShrinkToFit As Object
        Get
            Return GetProp("shrink")
        End Get
        Set(ByVal v As Object)
            SetProp("shrink", v)
        End Set
    End Property
    Public Property AddIndent As Object
        Get
            Return GetProp("addindent")
        End Get
        Set(ByVal v As Object)
            SetProp("addindent", v)
        End Set
    End Property
    Public Property IndentLevel As Object
        Get
            Return GetProp("indent")
        End Get
        Set(ByVal v As Object)
            SetProp("indent", v)
        End Set
    End Property

    ''' <summary>Setting it on the whole sheet sets the sheet's default.</summary>
    Public WriteOnly Property NumberFormat As Object
        Set(ByVal v As Object)
            If R1 = 1 AndAlso C1 = 1 AndAlso R2 = MaxRow AndAlso C2 = MaxCol Then Sheet.DefaultFormat = CStr(v) Else SetProp("nf", CStr(v))
        End Set
    End Property

    ''' <summary>xlCellTypeLastCell: the last cell of the sheet's used range.</summary>
    Public Function SpecialCells(ByVal Type As XlCellType) As Range
        ' The Type argument is ignored, so every call acts as xlCellTypeLastCell; Excel handles
        ' other types such as blanks or constants.
        Dim u As Range = Sheet.UsedRange
        Return New Range(Sheet, u.R2, u.C2)
    End Function

    ''' <summary>The first cell, row by row, whose text contains What; Nothing when none.</summary>
    Public Function Find(ByVal What As Object) As Range
        ' Only What is used; the search matches formula text for formula cells and starts at the
        ' top-left cell, while Excel starts after it and reaches it last.
        For Each p In Filled()
            If If(p.Value.Formula, CStr(p.Value.Value)).Contains(CStr(What)) Then
                Return New Range(Sheet, Worksheet.RowOf(p.Key), Worksheet.ColOf(p.Key))
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>Replaces What by Replacement in the text cells of the range (LookAt xlPart).</summary>
    Public Function Replace(ByVal What As Object, ByVal Replacement As Object, Optional ByVal LookAt As Object = Nothing,
                            Optional ByVal SearchOrder As Object = Nothing, Optional ByVal MatchCase As Object = Nothing,
                            Optional ByVal MatchByte As Object = Nothing, Optional ByVal SearchFormat As Object = Nothing,
                            Optional ByVal ReplaceFormat As Object = Nothing) As Boolean
        ' All optional arguments are ignored, only string values change (formulas are left alone),
        ' and the result is always True; Excel also replaces inside formulas and honours LookAt
        ' and MatchCase.
        For Each p In Filled()
            If TypeOf p.Value.Value Is String Then p.Value.Value = CStr(p.Value.Value).Replace(CStr(What), CStr(Replacement))
        Next
        Return True
    End Function

    Public ReadOnly Property Offset(Optional ByVal RowOffset As Object = 0, Optional ByVal ColumnOffset As Object = 0) As Range
        Get
            Dim dr As Integer = CInt(RowOffset), dc As Integer = CInt(ColumnOffset)
            ' No bounds check is made here, so an offset past the sheet's edge gives a range with
            ' row or column below 1, while Excel raises an error.
            Return New Range(Sheet, R1 + dr, C1 + dc, R2 + dr, C2 + dc)
        End Get
    End Property

    ''' <summary>The comment of the top-left cell, or Nothing.</summary>
    Public ReadOnly Property Comment As Comment
        Get
            Dim c = Top()
            Return If(c Is Nothing, Nothing, c.Comment)
        End Get
    End Property

    ''' <summary>Adds a comment (hidden, with its shape "Comment N") to the top-left cell.</summary>
    Public Function AddComment(Optional ByVal Text As Object = Nothing) As Comment
        Dim cell = Sheet.GetCell(R1, C1, True)
        If cell.Comment IsNot Nothing Then Throw New InvalidOperationException("The cell already has a comment.")
        Dim s As Shape = Sheet.AddShape(Microsoft.Office.Core.MsoShapeType.msoComment, "Comment", C1 * 48 + 10, (R1 - 1) * 15, 96, 55)
        s.Hidden = True
        cell.Comment = New Comment(s, R1, C1)
        s.Box.Text = CStr(If(Text, ""))
        Return cell.Comment
    End Function

    ''' <summary>Copies the range onto Excel's clipboard.</summary>
    Public Function Copy() As Object
        Return Sheet.Book.App.Copied(New CellsCopy(Me))
    End Function

    ''' <summary>Selects the range (its sheet and book become active).</summary>
    Public Function [Select]() As Object
        Sheet.Activate()
        Sheet.Sel = Me
        Sheet.ActCell = New Range(Sheet, R1, C1)
        Sheet.ActChart = Nothing
        Return True
    End Function

    Public Function Activate() As Object
        Return [Select]()
    End Function
End Class

''' <summary>The fill colour (ColorIndex) of a cell range, chart area or drawing object.</summary>
Public Class Interior
    Private ReadOnly getter As Func(Of Object)
    Private ReadOnly setter As Action(Of Object)
    Friend Sub New(ByVal getter As Func(Of Object), ByVal setter As Action(Of Object))
        Me.getter = getter
        Me.setter = setter
    End Sub
    Public Property ColorIndex As Object
        Get
            Return getter()
        End Get
        Set(ByVal value As Object)
            setter(value)
        End Set
    End Property
End Class

Public Class Borders
    Private ReadOnly range As Range
    Friend Sub New(ByVal range As Range)
        Me.range = range
    End Sub
    Default Public ReadOnly Property Item(ByVal Index As XlBordersIndex) As Border
        Get
            Return New Border(range, CInt(Index))
        End Get
    End Property
End Class

''' <summary>One border of a range's cells, kept as cell properties "b&lt;index&gt;.ls/.bci/.w".</summary>
Public Class Border
    Private ReadOnly range As Range
    Private ReadOnly prefix As String
    Friend Sub New(ByVal range As Range, ByVal index As Integer)
        Me.range = range
        prefix = "b" & index & "."
    End Sub
    Public Property LineStyle As Object
        Get
            Return range.GetProp(prefix & "ls")
        End Get
        Set(ByVal value As Object)
            range.SetProp(prefix & "ls", CInt(value))
        End Set
    End Property
    Public Property ColorIndex As Object
        Get
            Return range.GetProp(prefix & "bci")
        End Get
        Set(ByVal value As Object)
            range.SetProp(prefix & "bci", CInt(value))
        End Set
    End Property
    Public Property Weight As Object
        Get
            Return range.GetProp(prefix & "w")
        End Get
        Set(ByVal value As Object)
            range.SetProp(prefix & "w", CInt(value))
        End Set
    End Property
End Class

''' <summary>What Range.Copy put on Excel's clipboard: the cells with their formats, merges and comments.</summary>
Friend Class CellsCopy
    Private ReadOnly rows, cols As Integer
    Private ReadOnly cells As New Dictionary(Of Integer(), Cell)
    Private ReadOnly merges As New List(Of Integer())
    Private ReadOnly comments As New Dictionary(Of Integer(), String)

    Public Sub New(ByVal src As Range)
        rows = src.R2 - src.R1 + 1
        cols = src.C2 - src.C1 + 1
        For r As Integer = 0 To rows - 1
            For c As Integer = 0 To cols - 1
                Dim cell = src.Sheet.GetCell(src.R1 + r, src.C1 + c, False)
                If cell Is Nothing Then Continue For
                cells({r, c}) = cell.Clone()
                If cell.Comment IsNot Nothing Then comments({r, c}) = cell.Comment.Shape.Box.Text
            Next
        Next
        For Each m In src.Sheet.Merges.Where(Function(x) x(0) >= src.R1 AndAlso x(2) <= src.R2 AndAlso x(1) >= src.C1 AndAlso x(3) <= src.C2)
            merges.Add({m(0) - src.R1, m(1) - src.C1, m(2) - src.R1, m(3) - src.C1})
        Next
    End Sub

    ''' <summary>Writes the copy with its top-left at r, c; returns the pasted range.</summary>
    Public Function PasteAt(ByVal sheet As Worksheet, ByVal r As Integer, ByVal c As Integer) As Range
        Dim target As New Range(sheet, r, c, r + rows - 1, c + cols - 1)
        target.UnMerge()
        For dr As Integer = 0 To rows - 1
            For dc As Integer = 0 To cols - 1
                Dim old = sheet.GetCell(r + dr, c + dc, False)
                If old IsNot Nothing AndAlso old.Comment IsNot Nothing Then sheet.ShapeList.Remove(old.Comment.Shape)
                sheet.Cells_.Remove(Worksheet.Key(r + dr, c + dc))
            Next
        Next
        For Each p In cells
            sheet.Cells_(Worksheet.Key(r + p.Key(0), c + p.Key(1))) = p.Value.Clone()
        Next
        For Each p In comments
            Call New Range(sheet, r + p.Key(0), c + p.Key(1)).AddComment(p.Value)
        Next
        For Each m In merges
            sheet.Merges.Add({m(0) + r, m(1) + c, m(2) + r, m(3) + c})
        Next
        Return target
    End Function
End Class
