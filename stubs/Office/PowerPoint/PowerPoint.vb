' Stand-in for the PowerPoint object model (Microsoft.Office.Interop.PowerPoint): the members the
' PowerPoint add-in calls, doing their work in memory. An Application holds presentations, each
' with slides (and their notes pages), shapes (text boxes, placeholders, groups, tables with
' merged cells), tags, and at most one window with its view and a live selection. Presentations
' are saved to and opened from files in this stand-in's own plain format (Store.vb), whatever the
' extension. Copy/Paste go through the stand-in's own clipboard (Clip).

Public Enum PpSelectionType
    ppSelectionNone = 0
    ppSelectionSlides = 1
    ppSelectionShapes = 2
    ppSelectionText = 3
End Enum

Public Enum PpViewType
    ppViewNotesPage = 3
    ppViewNormal = 9
End Enum

Public Enum PpMouseActivation
    ppMouseClick = 1
End Enum

Public Enum PpSaveAsFileType
    ppSaveAsPresentation = 1
    ppSaveAsDefault = 11
    ppSaveAsOpenXMLPresentation = 24
    ppSaveAsOpenXMLPresentationMacroEnabled = 25
End Enum

Public Class _Application
    ''' <summary>Raised when a presentation closes, before it leaves Presentations.</summary>
    Public Event PresentationClose(ByVal Pres As Presentation)

    Public ReadOnly Property Presentations As New Presentations(Me)
    ''' <summary>Every open window, the active one last.</summary>
    Friend ReadOnly WindowList As New List(Of DocumentWindow)
    ''' <summary>
    ''' Version is a fixed value in this stub, while PowerPoint reports the version of the running
    ''' application.
    ''' </summary>
    Public Property Version As String = "16.0"

    Public ReadOnly Property ActiveWindow As DocumentWindow
        Get
            If WindowList.Count = 0 Then Throw New InvalidOperationException("No window is active.")
            Return WindowList(WindowList.Count - 1)
        End Get
    End Property

    Public ReadOnly Property ActivePresentation As Presentation
        Get
            Return ActiveWindow.Presentation
        End Get
    End Property

    Public Function FileDialog(ByVal Type As Microsoft.Office.Core.MsoFileDialogType) As Microsoft.Office.Core.FileDialog
        Return New Microsoft.Office.Core.FileDialog(Type)
    End Function

    Friend Sub Closing(ByVal pres As Presentation)
        RaiseEvent PresentationClose(pres)
    End Sub
End Class

Public Class Application
    Inherits _Application
End Class

''' <summary>What the collections share: Count, Item by position (1-based) and For Each.</summary>
Public Class ItemList(Of T)
    Implements IEnumerable
    Friend ReadOnly List As List(Of T)

    Friend Sub New(ByVal list As List(Of T))
        Me.List = list
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Default Public Overridable ReadOnly Property Item(ByVal Index As Object) As T
        Get
            Return List(CInt(Index) - 1)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return List.ToList().GetEnumerator()
    End Function
End Class

Public Class Presentations
    Inherits ItemList(Of Presentation)
    Private ReadOnly app As _Application
    Private untitled As Integer

    Friend Sub New(ByVal app As _Application)
        MyBase.New(New List(Of Presentation))
        Me.app = app
    End Sub

    ''' <summary>By position (1-based), or by name or full name.</summary>
    Default Public Overrides ReadOnly Property Item(ByVal Index As Object) As Presentation
        Get
            If Not TypeOf Index Is String Then Return MyBase.Item(Index)
            Dim p = List.FirstOrDefault(Function(x) String.Equals(x.FullName, CStr(Index), StringComparison.OrdinalIgnoreCase) OrElse String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
            If p Is Nothing Then Throw New ArgumentException("No open presentation is named " & CStr(Index))
            Return p
        End Get
    End Property

    Public Function Add(Optional ByVal WithWindow As MsoTriState = MsoTriState.msoTrue) As Presentation
        untitled += 1
        Dim p As New Presentation(app, "Presentation" & untitled)
        Attach(p, WithWindow)
        Return p
    End Function

    ''' <summary>
    ''' ReadOnly and Untitled are ignored in this stub, while PowerPoint opens the file read-only or
    ''' as an untitled copy when they are msoTrue.
    ''' </summary>
    Public Function Open(ByVal FileName As String, Optional ByVal [ReadOnly] As MsoTriState = MsoTriState.msoFalse, Optional ByVal Untitled As MsoTriState = MsoTriState.msoFalse, Optional ByVal WithWindow As MsoTriState = MsoTriState.msoTrue) As Presentation
        Dim full As String = IO.Path.GetFullPath(FileName)
        Dim p As New Presentation(app, full)
        Store.Load(p, IO.File.ReadAllText(full))
        Attach(p, WithWindow)
        Return p
    End Function

    Private Sub Attach(ByVal p As Presentation, ByVal withWindow As MsoTriState)
        List.Add(p)
        If withWindow <> MsoTriState.msoFalse Then
            Dim w As New DocumentWindow(p)
            p.WindowList.Add(w)
            app.WindowList.Add(w)
        End If
    End Sub
End Class

Public Class Presentation
    Friend ReadOnly App As _Application
    Friend ReadOnly WindowList As New List(Of DocumentWindow)
    Friend NextId As Integer = 1
    Public ReadOnly Property Slides As New Slides(Me)
    Public ReadOnly Property Tags As New Tags
    Public Property FullName As String

    Friend Sub New(ByVal app As _Application, ByVal fullName As String)
        Me.App = app
        Me.FullName = fullName
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return IO.Path.GetFileName(FullName)
        End Get
    End Property

    Public ReadOnly Property Windows As DocumentWindows
        Get
            Return New DocumentWindows(WindowList)
        End Get
    End Property

    Public Sub Save()
        If Not IO.Path.IsPathRooted(FullName) Then Throw New InvalidOperationException("The presentation has no file yet: use SaveAs.")
        IO.File.WriteAllText(FullName, Store.Write(Me))
    End Sub

    ''' <summary>
    ''' FileFormat and EmbedTrueTypeFonts are ignored in this stub, while PowerPoint writes the file
    ''' in the requested format and can embed the fonts.
    ''' </summary>
    Public Sub SaveAs(ByVal FileName As String, Optional ByVal FileFormat As PpSaveAsFileType = PpSaveAsFileType.ppSaveAsDefault, Optional ByVal EmbedTrueTypeFonts As MsoTriState = MsoTriState.msoFalse)
        FullName = IO.Path.GetFullPath(FileName)
        Save()
    End Sub

    Public Sub Close()
        App.Closing(Me)
        App.Presentations.List.Remove(Me)
        For Each w In WindowList
            App.WindowList.Remove(w)
        Next
        WindowList.Clear()
    End Sub
End Class

Public Class DocumentWindows
    Inherits ItemList(Of DocumentWindow)

    Friend Sub New(ByVal list As List(Of DocumentWindow))
        MyBase.New(list)
    End Sub
End Class

''' <summary>A presentation's window: its view (slide shown, Normal or Notes Page) and its selection.</summary>
Public Class DocumentWindow
    Public ReadOnly Property Presentation As Presentation
    Public ReadOnly Property Selection As Selection
    Public ReadOnly Property View As View
    Private viewKind As PpViewType = PpViewType.ppViewNormal
    Friend Current As Slide
    Friend SelKind As PpSelectionType = PpSelectionType.ppSelectionNone
    Friend SelSlide As Slide
    Friend SelShapes As New List(Of Shape)
    Friend SelChild As Shape
    Friend SelCell As Shape
    Friend SelText As TextRange

    Friend Sub New(ByVal pres As Presentation)
        Presentation = pres
        Selection = New Selection(Me)
        View = New View(Me)
    End Sub

    Public ReadOnly Property Active As MsoTriState
        Get
            Dim l = Presentation.App.WindowList
            Return If(l.Count > 0 AndAlso l(l.Count - 1) Is Me, MsoTriState.msoTrue, MsoTriState.msoFalse)
        End Get
    End Property

    Public Sub Activate()
        Dim l = Presentation.App.WindowList
        l.Remove(Me)
        l.Add(Me)
    End Sub

    ''' <summary>Changing the view keeps a selection only when it is on the kind of page the new view shows.</summary>
    Public Property ViewType As PpViewType
        Get
            Return viewKind
        End Get
        Set(ByVal value As PpViewType)
            If value = viewKind Then Return
            viewKind = value
            If SelSlide IsNot Nothing AndAlso SelSlide.IsNotes <> (value = PpViewType.ppViewNotesPage) Then Unselect()
        End Set
    End Property

    ''' <summary>The slide shown (its notes page in Notes Page view), or Nothing when there are no slides.</summary>
    Friend Function Shown() As Slide
        If Current Is Nothing OrElse Not Presentation.Slides.List.Contains(Current) Then
            Current = Presentation.Slides.List.FirstOrDefault()
        End If
        If Current Is Nothing Then Return Nothing
        Return If(viewKind = PpViewType.ppViewNotesPage, Current.Notes, Current)
    End Function

    Friend Sub Unselect()
        SelKind = PpSelectionType.ppSelectionNone
        SelSlide = Nothing
        SelShapes.Clear()
        SelChild = Nothing
        SelCell = Nothing
        SelText = Nothing
    End Sub

    Friend Sub MoveTo(ByVal slide As Slide)
        Dim main As Slide = If(slide.IsNotes, slide.Owner, slide)
        If main IsNot Current Then Unselect()
        Current = main
    End Sub

    ''' <summary>Selects a shape, given as itself, a group item or a table cell's shape.</summary>
    Friend Sub SelectShape(ByVal s As Shape, ByVal replace As Boolean)
        Dim top As Shape = s.TopShape()
        If Not replace AndAlso SelKind = PpSelectionType.ppSelectionShapes AndAlso SelSlide Is top.Slide AndAlso s Is top Then
            If Not SelShapes.Contains(top) Then SelShapes.Add(top)
            Return
        End If
        MoveTo(top.Slide)
        Unselect()
        SelKind = PpSelectionType.ppSelectionShapes
        SelSlide = top.Slide
        SelShapes.Add(top)
        If s.Group IsNot Nothing Then SelChild = s
        If s.CellOf IsNot Nothing Then SelCell = s
    End Sub

    Friend Sub SelectText(ByVal r As TextRange)
        Dim s As Shape = r.Frame.Owner
        SelectShape(s, True)
        SelCell = Nothing
        SelKind = PpSelectionType.ppSelectionText
        SelText = r
    End Sub
End Class

Public Class View
    Private ReadOnly w As DocumentWindow

    Friend Sub New(ByVal window As DocumentWindow)
        w = window
    End Sub

    Public Sub GotoSlide(ByVal Index As Integer)
        w.MoveTo(w.Presentation.Slides(Index))
    End Sub

    Public ReadOnly Property Slide As Object
        Get
            Return w.Shown()
        End Get
    End Property
End Class

''' <summary>The window's selection, always read live. In Normal view the notes pane is where
''' notes-page shapes are selected: there ShapeRange.Name fails, as the add-in expects.</summary>
Public Class Selection
    Private ReadOnly w As DocumentWindow

    Friend Sub New(ByVal window As DocumentWindow)
        w = window
    End Sub

    Public ReadOnly Property Type As PpSelectionType
        Get
            Return w.SelKind
        End Get
    End Property

    Public ReadOnly Property SlideRange As SlideRange
        Get
            Dim s As Slide = If(w.SelSlide, w.Shown())
            Return New SlideRange(If(s Is Nothing, New List(Of Slide), New List(Of Slide) From {s}))
        End Get
    End Property

    Public ReadOnly Property ShapeRange As ShapeRange
        Get
            If w.SelKind <> PpSelectionType.ppSelectionShapes AndAlso w.SelKind <> PpSelectionType.ppSelectionText Then Throw New InvalidOperationException("No shape is selected.")
            Return New ShapeRange(w.SelShapes, w.SelSlide.IsNotes AndAlso w.ViewType <> PpViewType.ppViewNotesPage)
        End Get
    End Property

    Public ReadOnly Property TextRange As TextRange
        Get
            If w.SelKind = PpSelectionType.ppSelectionText Then Return New TextRange(w.SelText.Frame, w.SelText.St, w.SelText.Ln)
            If w.SelKind = PpSelectionType.ppSelectionShapes AndAlso w.SelShapes.Count = 1 Then
                Dim s As Shape = If(w.SelChild, If(w.SelCell, w.SelShapes(0)))
                If s.Frame IsNot Nothing Then Return s.Frame.TextRange
            End If
            Throw New InvalidOperationException("No text is selected.")
        End Get
    End Property

    Public ReadOnly Property HasChildShapeRange As Boolean
        Get
            Return w.SelChild IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property ChildShapeRange As ShapeRange
        Get
            If w.SelChild Is Nothing Then Throw New InvalidOperationException("No shape in a group is selected.")
            Return New ShapeRange(New List(Of Shape) From {w.SelChild}, False)
        End Get
    End Property
End Class

Public Class Slides
    Inherits ItemList(Of Slide)
    Private ReadOnly pres As Presentation

    Friend Sub New(ByVal pres As Presentation)
        MyBase.New(New List(Of Slide))
        Me.pres = pres
    End Sub

    ''' <summary>A new empty slide at Index (1-based; past the end appends).</summary>
    Public Function Add(ByVal Index As Integer, Optional ByVal Layout As Integer = 12) As Slide
        Dim s As New Slide(pres, Nothing)
        List.Insert(Math.Max(0, Math.Min(Index - 1, List.Count)), s)
        Return s
    End Function

    ''' <summary>Inserts the slides on the clipboard before Index (at the end when -1).</summary>
    Public Function Paste(Optional ByVal Index As Integer = -1) As SlideRange
        If Clip.Slides Is Nothing Then Throw New InvalidOperationException("The clipboard holds no slide.")
        Dim added As List(Of Slide) = Store.ReadSlides(pres, Clip.Slides)
        List.InsertRange(If(Index < 1, List.Count, Math.Min(Index - 1, List.Count)), added)
        Return New SlideRange(added)
    End Function
End Class

Public Class SlideRange
    Inherits ItemList(Of Slide)

    Friend Sub New(ByVal list As List(Of Slide))
        MyBase.New(list)
    End Sub

    Public ReadOnly Property Shapes As Shapes
        Get
            Return List(0).Shapes
        End Get
    End Property
End Class

''' <summary>A slide, or a slide's notes page (IsNotes; its SlideIndex is its slide's).</summary>
Public Class Slide
    Friend ReadOnly Pres As Presentation
    Friend ReadOnly Owner As Slide
    Friend Notes As Slide
    Public ReadOnly Property Shapes As Shapes
    Public ReadOnly Property Tags As New Tags

    Friend Sub New(ByVal pres As Presentation, ByVal owner As Slide)
        Me.Pres = pres
        Me.Owner = owner
        Shapes = New Shapes(Me)
        If owner Is Nothing Then
            Notes = New Slide(pres, Me)
            Notes.Shapes.Add(New Shape(Notes, ShapeKind.Picture, "Slide Image Placeholder 1") With {.Placeholder = True})
            Notes.Shapes.Add(New Shape(Notes, ShapeKind.Text, "Notes Placeholder 2") With {.Placeholder = True})
        End If
    End Sub

    Friend ReadOnly Property IsNotes As Boolean
        Get
            Return Owner IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property SlideIndex As Integer
        Get
            Return Pres.Slides.List.IndexOf(If(Owner, Me)) + 1
        End Get
    End Property

    Public ReadOnly Property NotesPage As SlideRange
        Get
            Return New SlideRange(New List(Of Slide) From {If(Notes, Me)})
        End Get
    End Property

    Public Sub Copy()
        Clip.Slides = Store.WriteSlides({Me})
        Clip.Text = Nothing
    End Sub

    Public Sub Delete()
        Pres.Slides.List.Remove(If(Owner, Me))
    End Sub
End Class

''' <summary>Shapes by position (1-based) or by name: what Shapes, Placeholders, GroupShapes and ShapeRange share.</summary>
Public Class ShapeList
    Inherits ItemList(Of Shape)

    Friend Sub New(ByVal list As List(Of Shape))
        MyBase.New(list)
    End Sub

    Default Public Overrides ReadOnly Property Item(ByVal Index As Object) As Shape
        Get
            If TypeOf Index Is String Then
                Dim s = List.FirstOrDefault(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                If s Is Nothing Then Throw New ArgumentException("No shape is named " & CStr(Index))
                Return s
            End If
            Dim i As Integer = CInt(Index)
            If i < 1 OrElse i > List.Count Then Throw New ArgumentOutOfRangeException("Index", "No shape at " & i)
            Return List(i - 1)
        End Get
    End Property
End Class

Public Class Shapes
    Inherits ShapeList
    Private ReadOnly slide As Slide

    Friend Sub New(ByVal slide As Slide)
        MyBase.New(New List(Of Shape))
        Me.slide = slide
    End Sub

    Friend Function Add(ByVal s As Shape) As Shape
        If s.Id = 0 Then
            s.Id = slide.Pres.NextId
            slide.Pres.NextId += 1
        End If
        List.Add(s)
        Return s
    End Function

    Public ReadOnly Property Placeholders As Placeholders
        Get
            Return New Placeholders(List.Where(Function(s) s.Placeholder).ToList())
        End Get
    End Property

    Private Function Named(ByVal kind As ShapeKind, ByVal prefix As String) As Shape
        Return Add(New Shape(slide, kind, prefix & " " & (slide.Pres.NextId)))
    End Function

    ''' <summary>
    ''' Orientation is ignored in this stub, while PowerPoint sets the text orientation of the new
    ''' text box from it.
    ''' </summary>
    Public Function AddTextbox(ByVal Orientation As MsoTextOrientation, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As Shape
        Return Named(ShapeKind.Text, "TextBox").Place(Left, Top, Width, Height)
    End Function

    ''' <summary>
    ''' Type is ignored in this stub, and the result is a plain text shape whose Type reads
    ''' msoTextBox. PowerPoint instead draws the requested AutoShape and reports msoAutoShape for
    ''' it.
    ''' </summary>
    Public Function AddShape(ByVal Type As MsoAutoShapeType, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As Shape
        Return Named(ShapeKind.Text, "Rectangle").Place(Left, Top, Width, Height)
    End Function

    Public Function AddTable(ByVal NumRows As Integer, ByVal NumColumns As Integer, Optional ByVal Left As Single = 0, Optional ByVal Top As Single = 0, Optional ByVal Width As Single = 400, Optional ByVal Height As Single = 100) As Shape
        Dim s As Shape = Named(ShapeKind.Table, "Table").Place(Left, Top, Width, Height)
        s.Grid = New Table(s, NumRows, NumColumns)
        Return s
    End Function

    ''' <summary>The shapes named or numbered in Index (one or an array).</summary>
    Public Function Range(ByVal Index As Object) As ShapeRange
        Dim keys As IEnumerable = If(TypeOf Index Is Array, CType(Index, IEnumerable), {Index})
        Return New ShapeRange(keys.Cast(Of Object)().Select(Function(k) Item(k)).ToList(), False)
    End Function
End Class

Public Class Placeholders
    Inherits ShapeList

    Friend Sub New(ByVal list As List(Of Shape))
        MyBase.New(list)
    End Sub
End Class

Friend Enum ShapeKind
    Text
    Picture
    Group
    Table
    Cell
End Enum

Public Class Shape
    Friend ReadOnly Slide As Slide
    Friend ReadOnly Kind As ShapeKind
    Friend Placeholder As Boolean
    Friend Frame As TextFrame
    Friend Grid As Table
    Friend ReadOnly Items As New List(Of Shape)
    ''' <summary>The group holding this shape, or the table whose cell it is.</summary>
    Friend Group As Shape
    Friend CellOf As Shape
    Public Property Name As String
    Public Property Id As Integer
    Public Property Left As Single
    Public Property Top As Single
    Public Property Width As Single = 200
    Public Property Height As Single = 50
    Public ReadOnly Property Tags As New Tags

    Friend Sub New(ByVal slide As Slide, ByVal kind As ShapeKind, ByVal name As String)
        Me.Slide = slide
        Me.Kind = kind
        Me.Name = name
        If kind = ShapeKind.Text OrElse kind = ShapeKind.Cell Then Frame = New TextFrame(Me)
    End Sub

    Friend Function Place(ByVal l As Single, ByVal t As Single, ByVal w As Single, ByVal h As Single) As Shape
        Left = l : Top = t : Width = w : Height = h
        Return Me
    End Function

    ''' <summary>The slide-level shape: the group or table this shape belongs to, or itself.</summary>
    Friend Function TopShape() As Shape
        Return If(Group, If(CellOf, Me))
    End Function

    Friend Function Window() As DocumentWindow
        If Slide.Pres.WindowList.Count = 0 Then Throw New InvalidOperationException("The presentation has no window.")
        Return Slide.Pres.WindowList(0)
    End Function

    Public ReadOnly Property Type As MsoShapeType
        Get
            Select Case Kind
                Case ShapeKind.Group : Return MsoShapeType.msoGroup
                Case ShapeKind.Table : Return MsoShapeType.msoTable
                Case ShapeKind.Picture : Return If(Placeholder, MsoShapeType.msoPlaceholder, MsoShapeType.msoPicture)
                Case ShapeKind.Cell : Return MsoShapeType.msoAutoShape
                Case Else : Return If(Placeholder, MsoShapeType.msoPlaceholder, MsoShapeType.msoTextBox)
            End Select
        End Get
    End Property

    Public ReadOnly Property HasTextFrame As MsoTriState
        Get
            Return If(Frame IsNot Nothing, MsoTriState.msoTrue, MsoTriState.msoFalse)
        End Get
    End Property

    Public ReadOnly Property TextFrame As TextFrame
        Get
            If Frame Is Nothing Then Throw New InvalidOperationException(Name & " has no text frame.")
            Return Frame
        End Get
    End Property

    Public ReadOnly Property HasTable As MsoTriState
        Get
            Return If(Grid IsNot Nothing, MsoTriState.msoTrue, MsoTriState.msoFalse)
        End Get
    End Property

    Public ReadOnly Property Table As Table
        Get
            If Grid Is Nothing Then Throw New InvalidOperationException(Name & " is not a table.")
            Return Grid
        End Get
    End Property

    Public ReadOnly Property GroupItems As GroupShapes
        Get
            If Kind <> ShapeKind.Group Then Throw New InvalidOperationException(Name & " is not a group.")
            Return New GroupShapes(Items)
        End Get
    End Property

    Public ReadOnly Property Parent As Object
        Get
            Return Slide
        End Get
    End Property

    Private Function Siblings() As List(Of Shape)
        Return If(Group IsNot Nothing, Group.Items, Slide.Shapes.List)
    End Function

    Public ReadOnly Property ZOrderPosition As Integer
        Get
            Return Siblings().IndexOf(Me) + 1
        End Get
    End Property

    Public Sub ZOrder(ByVal ZOrderCmd As MsoZOrderCmd)
        Dim l = Siblings()
        Dim i As Integer = l.IndexOf(Me)
        l.RemoveAt(i)
        Select Case ZOrderCmd
            Case MsoZOrderCmd.msoSendBackward : l.Insert(Math.Max(0, i - 1), Me)
            Case MsoZOrderCmd.msoBringForward : l.Insert(Math.Min(l.Count, i + 1), Me)
            Case MsoZOrderCmd.msoSendToBack : l.Insert(0, Me)
            Case Else : l.Add(Me)
        End Select
    End Sub

    Public Sub [Select](Optional ByVal Replace As MsoTriState = MsoTriState.msoTrue)
        Window().SelectShape(Me, Replace <> MsoTriState.msoFalse)
    End Sub

    Public Sub Delete()
        Siblings().Remove(Me)
    End Sub

    Public ReadOnly Property Fill As New FillFormat
    Public ReadOnly Property Line As New LineFormat
End Class

Public Class FillFormat
    Private color As Integer
    Public Property Visible As MsoTriState
    Public Property Transparency As Single

    Public ReadOnly Property ForeColor As ColorFormat
        Get
            Return New ColorFormat(Function() color, Sub(v) color = v)
        End Get
    End Property

    Public Sub Solid()
        Visible = MsoTriState.msoTrue
    End Sub
End Class

Public Class LineFormat
    Private color As Integer
    Public Property Visible As MsoTriState

    Public ReadOnly Property ForeColor As ColorFormat
        Get
            Return New ColorFormat(Function() color, Sub(v) color = v)
        End Get
    End Property
End Class

Public Class ShapeRange
    Inherits ShapeList
    Private ReadOnly inNotesPane As Boolean

    Friend Sub New(ByVal list As List(Of Shape), ByVal inNotesPane As Boolean)
        MyBase.New(list.ToList())
        Me.inNotesPane = inNotesPane
    End Sub

    Public ReadOnly Property Name As String
        Get
            If inNotesPane Then Throw New InvalidOperationException("The notes pane has no shape range.")
            Return List(0).Name
        End Get
    End Property

    ''' <summary>Puts the shapes (of one slide) into a new group, where the first of them was.</summary>
    Public Function Group() As Shape
        Dim slide As Slide = List(0).Slide
        Dim l As List(Of Shape) = slide.Shapes.List
        Dim at As Integer = l.IndexOf(List(0))
        Dim g As New Shape(slide, ShapeKind.Group, "Group " & slide.Pres.NextId) With {.Id = slide.Pres.NextId}
        slide.Pres.NextId += 1
        For Each it In List
            l.Remove(it)
            it.Group = g
            g.Items.Add(it)
        Next
        l.Insert(Math.Min(at, l.Count), g)
        Return g
    End Function
End Class

Public Class GroupShapes
    Inherits ShapeList

    Friend Sub New(ByVal list As List(Of Shape))
        MyBase.New(list)
    End Sub
End Class

''' <summary>A table: a grid of cell shapes; merged cells share one shape.</summary>
Public Class Table
    Friend ReadOnly Owner As Shape
    Friend ReadOnly Grid(,) As Shape

    Friend Sub New(ByVal owner As Shape, ByVal rows As Integer, ByVal cols As Integer)
        Me.Owner = owner
        ReDim Grid(rows - 1, cols - 1)
        For r As Integer = 0 To rows - 1
            For c As Integer = 0 To cols - 1
                Grid(r, c) = NewCell()
            Next
        Next
    End Sub

    Friend Function NewCell() As Shape
        Return New Shape(Owner.Slide, ShapeKind.Cell, "") With {.CellOf = Owner}
    End Function

    Public ReadOnly Property Rows As Counted
        Get
            Return New Counted(Grid.GetLength(0))
        End Get
    End Property

    Public ReadOnly Property Columns As Counted
        Get
            Return New Counted(Grid.GetLength(1))
        End Get
    End Property

    Public Function Cell(ByVal Row As Integer, ByVal Column As Integer) As Cell
        If Row < 1 OrElse Column < 1 OrElse Row > Grid.GetLength(0) OrElse Column > Grid.GetLength(1) Then
            Throw New ArgumentOutOfRangeException("Row", "No cell at (" & Row & ", " & Column & ")")
        End If
        Return New Cell(Me, Row, Column)
    End Function

    Public ReadOnly Property Parent As Object
        Get
            Return Owner
        End Get
    End Property
End Class

''' <summary>Rows or Columns of a table: only their count is used.</summary>
Public Class Counted
    Public ReadOnly Property Count As Integer

    Friend Sub New(ByVal n As Integer)
        Count = n
    End Sub
End Class

Public Class Cell
    Private ReadOnly t As Table
    Private ReadOnly r As Integer
    Private ReadOnly c As Integer

    Friend Sub New(ByVal table As Table, ByVal row As Integer, ByVal col As Integer)
        t = table
        r = row
        c = col
    End Sub

    Public ReadOnly Property Shape As Shape
        Get
            Return t.Grid(r - 1, c - 1)
        End Get
    End Property

    ''' <summary>True when the window's selection is this cell, or text in it.</summary>
    Public ReadOnly Property Selected As Boolean
        Get
            Dim wl = t.Owner.Slide.Pres.WindowList
            If wl.Count = 0 Then Return False
            Dim w As DocumentWindow = wl(0)
            If w.SelCell Is Shape Then Return True
            Return w.SelKind = PpSelectionType.ppSelectionText AndAlso w.SelText.Frame Is Shape.Frame
        End Get
    End Property

    Public Sub [Select]()
        Dim w As DocumentWindow = t.Owner.Window()
        w.SelectShape(t.Owner, True)
        w.SelCell = Shape
    End Sub

    ''' <summary>Merges the rectangle between this cell and MergeTo into this cell's shape.</summary>
    Public Sub Merge(ByVal MergeTo As Cell)
        For i As Integer = Math.Min(r, MergeTo.r) To Math.Max(r, MergeTo.r)
            For j As Integer = Math.Min(c, MergeTo.c) To Math.Max(c, MergeTo.c)
                t.Grid(i - 1, j - 1) = Shape
            Next
        Next
    End Sub
End Class

''' <summary>Tags: name/value pairs; names are kept upper case, Item of a missing name is "".</summary>
Public Class Tags
    Friend ReadOnly Names As New List(Of String)
    Friend ReadOnly Values As New List(Of String)

    Public ReadOnly Property Count As Integer
        Get
            Return Names.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Name As String) As String
        Get
            Dim i As Integer = Names.IndexOf(Name.ToUpperInvariant())
            Return If(i < 0, "", Values(i))
        End Get
    End Property

    Public Sub Add(ByVal Name As String, ByVal Value As String)
        Dim i As Integer = Names.IndexOf(Name.ToUpperInvariant())
        If i < 0 Then
            Names.Add(Name.ToUpperInvariant())
            Values.Add(If(Value, ""))
        Else
            Values(i) = If(Value, "")
        End If
    End Sub

    Public Sub Delete(ByVal Name As String)
        Dim i As Integer = Names.IndexOf(Name.ToUpperInvariant())
        If i < 0 Then Return
        Names.RemoveAt(i)
        Values.RemoveAt(i)
    End Sub

    Public Function Name(ByVal Index As Integer) As String
        Return Names(Index - 1)
    End Function

    Public Function Value(ByVal Index As Integer) As String
        Return Values(Index - 1)
    End Function
End Class
