' Stand-in for Microsoft.Office.Interop.Excel: the drawing layer of a worksheet, in memory: text
' boxes, cell comments and embedded charts as shapes, their legacy drawing objects (TextBox, with
' Characters and Font runs), comments, chart objects and charts with titles, axes and series.
' Cells are 48 points wide and 15 high, which places shapes over cells.
Imports Microsoft.Office.Core

''' <summary>Text with font runs: a text box, a comment, a chart or axis title.</summary>
Public Class TextHolder
    Friend TextValue As String = ""
    ''' <summary>Font settings in the order made: start (1-based), length, property, value.</summary>
    Friend ReadOnly Runs As New List(Of Tuple(Of Integer, Integer, String, Object))

    Friend Sub SetText(ByVal value As String)
        TextValue = If(value, "")
        Runs.Clear()
    End Sub

    Public ReadOnly Property Characters(Optional ByVal Start As Object = Nothing, Optional ByVal Length As Object = Nothing) As Characters
        Get
            Return New Characters(Me, Start, Length)
        End Get
    End Property
End Class

Public Class Characters
    Private ReadOnly holder As TextHolder
    Private ReadOnly start As Integer
    Private ReadOnly len As Integer
    Private ReadOnly whole As Boolean

    Friend Sub New(ByVal holder As TextHolder, ByVal start As Object, ByVal length As Object)
        Me.holder = holder
        whole = start Is Nothing AndAlso length Is Nothing
        Me.start = If(start Is Nothing, 1, CInt(start))
        Me.len = If(length Is Nothing, Integer.MaxValue, CInt(length))
    End Sub

    Private Function Span(ByRef at As Integer) As Integer
        Dim t As String = holder.TextValue
        at = Math.Min(Math.Max(start - 1, 0), t.Length)
        Return CInt(Math.Min(CLng(len), t.Length - at))
    End Function

    Public Property Text As String
        Get
            Dim at As Integer
            Dim n As Integer = Span(at)
            Return holder.TextValue.Substring(at, n)
        End Get
        Set(ByVal value As String)
            If whole Then holder.SetText(value) : Return
            Dim at As Integer
            Dim n As Integer = Span(at)
            holder.TextValue = holder.TextValue.Substring(0, at) & value & holder.TextValue.Substring(at + n)
        End Set
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return Text.Length
        End Get
    End Property

    Public ReadOnly Property Font As Font
        Get
            Return New Font(holder, start, If(len = Integer.MaxValue, holder.TextValue.Length, len))
        End Get
    End Property
End Class

''' <summary>The font of a span of characters; FontStyle reads the last setting covering its start.</summary>
Public Class Font
    Private ReadOnly holder As TextHolder
    Private ReadOnly start, length As Integer

    Friend Sub New(ByVal holder As TextHolder, ByVal start As Integer, ByVal length As Integer)
        Me.holder = holder
        Me.start = start
        Me.length = length
    End Sub

    Private Sub SetP(ByVal name As String, ByVal value As Object)
        holder.Runs.Add(Tuple.Create(start, length, name, value))
    End Sub

    ''' <summary>
    ''' Name, Size and the other font setters here only append a run and cannot be read back; in
    ''' Excel each Font property can be read as well as set. FontStyle is the only one with a getter
    ''' here.
    ''' </summary>
    Public WriteOnly Property Name As Object
        Set(ByVal v As Object)
            SetP("Name", v)
        End Set
    End Property
    Public Property FontStyle As Object
        Get
            Dim r = holder.Runs.LastOrDefault(Function(x) x.Item3 = "FontStyle" AndAlso start >= x.Item1 AndAlso start < x.Item1 + Math.Max(x.Item2, 1))
            Return If(r Is Nothing, "Regular", r.Item4)
        End Get
        Set(ByVal v As Object)
            SetP("FontStyle", v)
        End Set
    End Property
    Public WriteOnly Property Size As Object
        Set(ByVal v As Object)
            SetP("Size", v)
        End Set
    End Property
    Public WriteOnly Property Strikethrough As Object
        Set(ByVal v As Object)
            SetP("Strikethrough", v)
        End Set
    End Property
    Public WriteOnly Property Superscript As Object
        Set(ByVal v As Object)
            SetP("Superscript", v)
        End Set
    End Property
    Public WriteOnly Property Subscript As Object
        Set(ByVal v As Object)
            SetP("Subscript", v)
        End Set
    End Property
    Public WriteOnly Property OutlineFont As Object
        Set(ByVal v As Object)
            SetP("OutlineFont", v)
        End Set
    End Property
    Public WriteOnly Property Shadow As Object
        Set(ByVal v As Object)
            SetP("Shadow", v)
        End Set
    End Property
    Public WriteOnly Property Underline As Object
        Set(ByVal v As Object)
            SetP("Underline", v)
        End Set
    End Property
    Public WriteOnly Property Color As Object
        Set(ByVal v As Object)
            SetP("Color", v)
        End Set
    End Property
End Class

Public Class Shape
    Friend ReadOnly Sheet As Worksheet
    Friend ReadOnly Kind As MsoShapeType
    Friend Hidden As Boolean
    Friend FillColor As Integer = XlColorIndex.xlColorIndexAutomatic
    Friend ReadOnly Box As TextBox
    Friend ChartObj As ChartObject
    Public Property Name As String
    Public Property Left As Single
    Public Property Top As Single
    Public Property Width As Single
    Public Property Height As Single

    Friend Sub New(ByVal sheet As Worksheet, ByVal kind As MsoShapeType, ByVal name As String, ByVal left As Single, ByVal top As Single, ByVal width As Single, ByVal height As Single)
        Me.Sheet = sheet
        Me.Kind = kind
        Me.Name = name
        Me.Left = left : Me.Top = top : Me.Width = width : Me.Height = height
        If kind <> MsoShapeType.msoChart Then Box = New TextBox(Me)
    End Sub

    Public ReadOnly Property Type As MsoShapeType
        Get
            Return Kind
        End Get
    End Property

    Public Property Visible As MsoTriState
        Get
            Return If(Hidden, MsoTriState.msoFalse, MsoTriState.msoTrue)
        End Get
        Set(ByVal value As MsoTriState)
            Hidden = (value = MsoTriState.msoFalse)
        End Set
    End Property

    Public ReadOnly Property TopLeftCell As Range
        Get
            Dim r As Integer = CInt(Math.Floor(Top / 15)) + 1, c As Integer = CInt(Math.Floor(Left / 48)) + 1
            Return New Range(Sheet, r, c)
        End Get
    End Property

    Public ReadOnly Property BottomRightCell As Range
        Get
            Dim r As Integer = CInt(Math.Floor((Top + Math.Max(Height - 0.01, 0)) / 15)) + 1
            Dim c As Integer = CInt(Math.Floor((Left + Math.Max(Width - 0.01, 0)) / 48)) + 1
            Return New Range(Sheet, r, c)
        End Get
    End Property

    Public ReadOnly Property TextFrame As TextFrame
        Get
            Return New TextFrame(Box)
        End Get
    End Property

    ''' <summary>The TextBox of a text box or comment; the ChartObject of a chart.</summary>
    Public ReadOnly Property DrawingObject As Object
        Get
            If Box IsNot Nothing Then Return Box
            Return ChartObj
        End Get
    End Property

    ''' <summary>Selects the shape: its drawing object becomes the selection.</summary>
    Public Sub [Select]()
        Sheet.Activate()
        Sheet.Sel = DrawingObject
        Sheet.ActChart = Nothing
    End Sub

    Public Sub Delete()
        Sheet.ShapeList.Remove(Me)
        If Sheet.Sel Is DrawingObject Then Sheet.Sel = Sheet.ActCell
        If Sheet.ActChart IsNot Nothing AndAlso Sheet.ActChart Is ChartObj Then Sheet.ActChart = Nothing
        If Kind = MsoShapeType.msoComment Then
            For Each c In Sheet.Cells_.Values.Where(Function(x) x.Comment IsNot Nothing AndAlso x.Comment.Shape Is Me).ToList()
                c.Comment = Nothing
            Next
        End If
    End Sub

    ''' <summary>A copy of this text box on that sheet, named "TextBox N".</summary>
    Friend Function CopyTo(ByVal target As Worksheet) As Shape
        Dim s As Shape = target.AddShape(Kind, "TextBox", Left, Top, Width, Height)
        s.FillColor = FillColor
        s.Box.Text = Box.Text
        s.Box.Txt.Runs.AddRange(Box.Txt.Runs)
        Return s
    End Function
End Class

Public Class Shapes
    Inherits Items(Of Shape)
    Private ReadOnly sheet As Worksheet

    Friend Overrides Function All() As List(Of Shape)
        Return sheet.ShapeList
    End Function

    Friend Sub New(ByVal sheet As Worksheet)
        Me.sheet = sheet
    End Sub

    Default Public ReadOnly Property Item(ByVal Index As Object) As Shape
        Get
            Return Pick(sheet.ShapeList, Index, Function(x) x.Name, "The item with the specified name wasn't found: ")
        End Get
    End Property

    ''' <summary>A new empty text box "TextBox N".</summary>
    Public Function AddTextbox(ByVal Orientation As MsoTextOrientation, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As Shape
        Return sheet.AddShape(MsoShapeType.msoTextBox, "TextBox", Left, Top, Width, Height)
    End Function
End Class

Public Class TextFrame
    Private ReadOnly box As TextBox
    Friend Sub New(ByVal box As TextBox)
        Me.box = box
    End Sub
    Public Function Characters(Optional ByVal Start As Object = Nothing, Optional ByVal Length As Object = Nothing) As Characters
        If box Is Nothing Then Throw New InvalidOperationException("This shape has no text frame.")
        Return box.Characters(Start, Length)
    End Function
End Class

''' <summary>A shape's legacy drawing object (TextBox, ChartObject): its name and place are the shape's.</summary>
Public MustInherit Class ShapeObject
    Friend ReadOnly Shape As Shape

    Friend Sub New(ByVal shape As Shape)
        Me.Shape = shape
    End Sub

    Public Property Name As String
        Get
            Return Shape.Name
        End Get
        Set(ByVal value As String)
            Shape.Name = value
        End Set
    End Property
    Public ReadOnly Property TopLeftCell As Range
        Get
            Return Shape.TopLeftCell
        End Get
    End Property
    Public ReadOnly Property BottomRightCell As Range
        Get
            Return Shape.BottomRightCell
        End Get
    End Property
End Class

''' <summary>The legacy drawing object of a text box or comment shape, holding its text.</summary>
Public Class TextBox
    Inherits ShapeObject
    Friend ReadOnly Txt As New TextHolder()

    Friend Sub New(ByVal shape As Shape)
        MyBase.New(shape)
    End Sub

    Public ReadOnly Property Characters(Optional ByVal Start As Object = Nothing, Optional ByVal Length As Object = Nothing) As Characters
        Get
            Return Txt.Characters(Start, Length)
        End Get
    End Property
    Public Property Text As String
        Get
            Return Txt.TextValue
        End Get
        Set(ByVal value As String)
            Txt.SetText(value)
        End Set
    End Property
    Public Property Left As Double
        Get
            Return Shape.Left
        End Get
        Set(ByVal value As Double)
            Shape.Left = CSng(value)
        End Set
    End Property
    Public Property Top As Double
        Get
            Return Shape.Top
        End Get
        Set(ByVal value As Double)
            Shape.Top = CSng(value)
        End Set
    End Property
    Public ReadOnly Property Interior As Interior
        Get
            Return New Interior(Function() Shape.FillColor, Sub(v) Shape.FillColor = CInt(v))
        End Get
    End Property
    Public ReadOnly Property ShapeRange As ShapeRange
        Get
            Return New ShapeRange(Shape)
        End Get
    End Property

    Public Function [Select]() As Object
        Shape.Select()
        Return True
    End Function
    Public Function Copy() As Object
        Return Shape.Sheet.Book.App.Copied(Shape)
    End Function
    Public Function Delete() As Object
        Shape.Delete()
        Return True
    End Function
End Class

''' <summary>The shapes of a selected drawing object (one here).</summary>
Public Class ShapeRange
    Private ReadOnly shape As Shape
    Friend Sub New(ByVal shape As Shape)
        Me.shape = shape
    End Sub
    ''' <summary>
    ''' Index is ignored and the one shape comes back; Excel's ShapeRange can hold several shapes,
    ''' and Index picks one of them.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As Shape
        Get
            Return shape
        End Get
    End Property
    Public ReadOnly Property Type As MsoShapeType
        Get
            Return shape.Kind
        End Get
    End Property
    Public ReadOnly Property Fill As FillFormat
        Get
            Return New FillFormat(shape)
        End Get
    End Property
End Class

Public Class FillFormat
    Private ReadOnly shape As Shape
    Friend Sub New(ByVal shape As Shape)
        Me.shape = shape
    End Sub
    Public ReadOnly Property ForeColor As ColorFormat
        Get
            Return New ColorFormat(shape)
        End Get
    End Property
End Class

''' <summary>The fill colour of a shape, the same one its drawing object's Interior shows.</summary>
Public Class ColorFormat
    Private ReadOnly shape As Shape
    Friend Sub New(ByVal shape As Shape)
        Me.shape = shape
    End Sub
    Public Property SchemeColor As Integer
        Get
            Return shape.FillColor
        End Get
        Set(ByVal value As Integer)
            shape.FillColor = value
        End Set
    End Property
End Class

''' <summary>A cell comment: its text lives in its shape ("Comment N", hidden unless shown).</summary>
Public Class Comment
    Friend ReadOnly Shape_ As Shape
    Friend ReadOnly Row, Col As Integer

    Friend Sub New(ByVal shape As Shape, ByVal row As Integer, ByVal col As Integer)
        Shape_ = shape
        Me.Row = row
        Me.Col = col
    End Sub

    Public ReadOnly Property Shape As Shape
        Get
            Return Shape_
        End Get
    End Property

    ''' <summary>The cell the comment belongs to.</summary>
    Public ReadOnly Property Parent As Object
        Get
            Return New Range(Shape_.Sheet, Row, Col)
        End Get
    End Property

    ''' <summary>Returns the text; with NewText, first writes it: without Start it replaces the
    ''' whole text, with Start it overwrites as many characters from Start on as it has.</summary>
    Public Function Text(Optional ByVal NewText As Object = Nothing, Optional ByVal Start As Object = Nothing) As String
        Dim box = Shape_.Box.Txt
        If NewText IsNot Nothing AndAlso Start Is Nothing Then box.SetText(CStr(NewText))
        If NewText IsNot Nothing AndAlso Start IsNot Nothing Then
            Dim at As Integer = Math.Min(CInt(Start) - 1, box.TextValue.Length)
            box.TextValue = box.TextValue.Substring(0, at) & CStr(NewText) & box.TextValue.Substring(Math.Min(at + CStr(NewText).Length, box.TextValue.Length))
        End If
        Return box.TextValue
    End Function
End Class

Public Class Comments
    Inherits Items(Of Comment)
    Private ReadOnly sheet As Worksheet
    Friend Sub New(ByVal sheet As Worksheet)
        Me.sheet = sheet
    End Sub
    Friend Overrides Function All() As List(Of Comment)
        Return sheet.Cells_.OrderBy(Function(p) p.Key).Select(Function(p) p.Value.Comment).Where(Function(c) c IsNot Nothing).ToList()
    End Function
End Class

Public Class ChartObject
    Inherits ShapeObject
    Public ReadOnly Property Chart As Chart

    Friend Sub New(ByVal shape As Shape)
        MyBase.New(shape)
        shape.ChartObj = Me
        Chart = New Chart(shape.Sheet.Book, Me)
    End Sub
    Public ReadOnly Property Interior As Interior
        Get
            Return Chart.ChartArea.Interior
        End Get
    End Property

    ''' <summary>Activates the chart: it becomes the active chart, its chart area the selection.</summary>
    Public Function Activate() As Object
        Shape.Sheet.Activate()
        Shape.Sheet.ActChart = Me
        Shape.Sheet.Sel = Chart.ChartArea
        Return True
    End Function
End Class

Public Class ChartObjects
    Inherits Items(Of ChartObject)
    Private ReadOnly sheet As Worksheet
    Friend Sub New(ByVal sheet As Worksheet)
        Me.sheet = sheet
    End Sub
    Friend Overrides Function All() As List(Of ChartObject)
        Return sheet.ShapeList.Where(Function(s) s.ChartObj IsNot Nothing).Select(Function(s) s.ChartObj).ToList()
    End Function
    Default Public ReadOnly Property Item(ByVal Index As Object) As ChartObject
        Get
            Return Pick(All(), Index, Function(x) x.Name, "The item with the specified name wasn't found: ")
        End Get
    End Property
    ''' <summary>A new empty chart "Chart N".</summary>
    Public Function Add(ByVal Left As Double, ByVal Top As Double, ByVal Width As Double, ByVal Height As Double) As ChartObject
        Return New ChartObject(sheet.AddShape(MsoShapeType.msoChart, "Chart", CSng(Left), CSng(Top), CSng(Width), CSng(Height)))
    End Function
End Class

''' <summary>A chart: embedded (in a ChartObject) or a chart sheet of its own.</summary>
Public Class Chart
    Inherits Worksheet
    Friend ReadOnly Obj As ChartObject
    Friend TitleObj As ChartTitle
    Friend ReadOnly AxisMap As New SortedDictionary(Of Integer, Axis)
    Friend ReadOnly SeriesList As New List(Of Series)
    Friend AreaColor As Integer = 2
    Public Property ChartType As XlChartType = XlChartType.xlColumnClustered

    Friend Sub New(ByVal book As Workbook, ByVal obj As ChartObject)
        MyBase.New(book)
        Me.Obj = obj
        Sel = Nothing
    End Sub

    Public Overrides Property Name As String
        Get
            Return If(Obj Is Nothing, SheetName, Obj.Name)
        End Get
        Set(ByVal value As String)
            If Obj Is Nothing Then MyBase.Name = value Else Obj.Name = value
        End Set
    End Property

    ''' <summary>The ChartObject of an embedded chart, the workbook of a chart sheet.</summary>
    Public ReadOnly Property Parent As Object
        Get
            If Obj IsNot Nothing Then Return Obj
            Return Book
        End Get
    End Property

    Public Property HasTitle As Boolean
        Get
            Return TitleObj IsNot Nothing
        End Get
        Set(ByVal value As Boolean)
            TitleObj = If(value, If(TitleObj, New ChartTitle()), Nothing)
        End Set
    End Property

    Public ReadOnly Property ChartTitle As ChartTitle
        Get
            If TitleObj Is Nothing Then Throw New InvalidOperationException("The chart has no title.")
            Return TitleObj
        End Get
    End Property

    Public ReadOnly Property ChartArea As ChartArea
        Get
            Return New ChartArea(Me)
        End Get
    End Property

    ''' <summary>AxisMap's key of an axis: type * 10 + group.</summary>
    Private Shared Function AxisKey(ByVal type As Object, ByVal group As Object) As Integer
        Return CInt(type) * 10 + CInt(If(group, 1))
    End Function

    Public Property HasAxis(Optional ByVal Index1 As Object = Nothing, Optional ByVal Index2 As Object = Nothing) As Object
        Get
            Return AxisMap.ContainsKey(AxisKey(Index1, Index2))
        End Get
        Set(ByVal value As Object)
            Dim k As Integer = AxisKey(Index1, Index2)
            If CBool(value) AndAlso Not AxisMap.ContainsKey(k) Then AxisMap(k) = New Axis()
            If Not CBool(value) Then AxisMap.Remove(k)
        End Set
    End Property

    ''' <summary>
    ''' With no Type the key is 0 * 10 + 1 = 1, which HasAxis never stores (types 1 to 3 give keys
    ''' 11 to 32), so this throws; Excel's Axes() without arguments returns the chart's Axes
    ''' collection.
    ''' </summary>
    Public Function Axes(Optional ByVal Type As Object = Nothing, Optional ByVal AxisGroup As Object = Nothing) As Object
        Dim a As Axis = Nothing
        If Not AxisMap.TryGetValue(AxisKey(Type, AxisGroup), a) Then Throw New InvalidOperationException("The chart has no such axis.")
        Return a
    End Function

    Public Function SeriesCollection(Optional ByVal Index As Object = Nothing) As Object
        Dim c As New SeriesCollection(Me)
        If Index Is Nothing Then Return c
        Return c(CInt(Index))
    End Function

    Public Overrides Sub Activate()
        If Obj IsNot Nothing Then Obj.Activate() Else MyBase.Activate()
    End Sub

    ''' <summary>
    ''' Appearance and Format are ignored here; in Excel they choose between screen and printer
    ''' appearance and between picture and bitmap format.
    ''' </summary>
    Public Function CopyPicture(Optional ByVal Appearance As XlPictureAppearance = XlPictureAppearance.xlScreen,
                                Optional ByVal Format As XlCopyPictureFormat = XlCopyPictureFormat.xlPicture) As Object
        Return Book.App.Copied(Me)
    End Function
End Class

Public Class ChartArea
    Private ReadOnly chart As Chart
    Friend Sub New(ByVal chart As Chart)
        Me.chart = chart
    End Sub
    Public ReadOnly Property Interior As Interior
        Get
            Return New Interior(Function() chart.AreaColor, Sub(v) chart.AreaColor = CInt(v))
        End Get
    End Property
    Public Function Copy() As Object
        Return chart.CopyPicture()
    End Function
End Class

Public Class ChartTitle
    Inherits TextHolder
    Public Property Text As String
        Get
            Return TextValue
        End Get
        Set(ByVal value As String)
            SetText(value)
        End Set
    End Property
    ''' <summary>
    ''' Caption can only be set here; in Excel ChartTitle.Caption can be read as well, like Text.
    ''' </summary>
    Public WriteOnly Property Caption As String
        Set(ByVal value As String)
            SetText(value)
        End Set
    End Property
End Class

Public Class AxisTitle
    Inherits ChartTitle
End Class

Public Class Axis
    Friend TitleObj As AxisTitle
    Public Property HasTitle As Boolean
        Get
            Return TitleObj IsNot Nothing
        End Get
        Set(ByVal value As Boolean)
            TitleObj = If(value, If(TitleObj, New AxisTitle()), Nothing)
        End Set
    End Property
    Public ReadOnly Property AxisTitle As AxisTitle
        Get
            If TitleObj Is Nothing Then Throw New InvalidOperationException("The axis has no title.")
            Return TitleObj
        End Get
    End Property
End Class

''' <summary>
''' Series has only a Name here; Excel's Series also carries its values, X values, formula and
''' formatting.
''' </summary>
Public Class Series
    Public Property Name As String = ""
End Class

Public Class SeriesCollection
    Inherits Items(Of Series)
    Private ReadOnly chart As Chart
    Friend Overrides Function All() As List(Of Series)
        Return chart.SeriesList
    End Function
    Friend Sub New(ByVal chart As Chart)
        Me.chart = chart
    End Sub
    Default Public ReadOnly Property Item(ByVal Index As Object) As Series
        Get
            ' Only a 1-based number works here, through CInt, so a name throws; Excel's
            ' SeriesCollection also accepts a series name as Index.
            Return chart.SeriesList(CInt(Index) - 1)
        End Get
    End Property
    Public Function NewSeries() As Series
        Dim s As New Series()
        chart.SeriesList.Add(s)
        Return s
    End Function
End Class
