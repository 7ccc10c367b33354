' Stand-in for the parts of a Word document (Microsoft.Office.Interop.Word): the selection,
' bookmarks, styles, fields and hyperlinks, inline shapes, footnotes, sections and stories.
Imports System.Runtime.InteropServices

Friend Module Errors
    ''' <summary>A Word error as COM raises it (Err.Number = n).</summary>
    Public Function WordError(ByVal n As Integer, ByVal message As String) As Exception
        Return New COMException(message, &H800A0000 Or n)
    End Function

    Public Function NoSuchMember() As Exception
        Return WordError(5941, "The requested member of the collection does not exist.")
    End Function
End Module

''' <summary>A collection as Word's: Count, Item from 1 and For Each over its members: the stored
''' list, or the list a collection reads when asked.</summary>
Public Class WordCollection(Of T)
    Implements IEnumerable
    Friend ReadOnly List As New List(Of T)
    Friend Overridable Function Items() As List(Of T)
        Return List
    End Function
    Public ReadOnly Property Count As Integer
        Get
            Return Items().Count
        End Get
    End Property
    Default Public Overridable ReadOnly Property Item(ByVal Index As Object) As T
        Get
            ' An Integer index past the end raises .NET's ArgumentOutOfRangeException in this
            ' stub, where Word raises its own error 5941 for a member that does not exist.
            Return Items()(CInt(Index) - 1)
        End Get
    End Property
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Items().ToList().GetEnumerator()
    End Function
End Class

''' <summary>The selection of a document's window: a range with the typing members.</summary>
Public Class Selection
    Inherits Range

    Friend Sub New(ByVal aStory As Story)
        MyBase.New(aStory, 0, 0)
    End Sub

    Public ReadOnly Property Range As Range
        Get
            Return Duplicate
        End Get
    End Property

    Public Overrides Sub [Select]()
    End Sub

    Public Sub TypeText(ByVal Text As String)
        Me.Text = Text
        Collapse(WdCollapseDirection.wdCollapseEnd)
    End Sub

    Public Sub TypeBackspace()
        Delete(WdUnits.wdCharacter, -1)
    End Sub

    Public Overrides Sub Paste()
        MyBase.Paste()
        Collapse(WdCollapseDirection.wdCollapseEnd)
    End Sub

    ''' <summary>
    ''' Does nothing in this stub, where Word cancels all but the most recently selected part of a
    ''' discontiguous selection.
    ''' </summary>
    Public Sub ShrinkDiscontiguousSelection()
    End Sub

End Class

Public Class Bookmark
    Friend ReadOnly Doc As Document
    Friend ReadOnly R As Range
    Public ReadOnly Property Name As String
    Friend Sub New(ByVal aDoc As Document, ByVal aName As String, ByVal aRange As Range)
        Doc = aDoc
        Name = aName
        R = aRange.Duplicate
    End Sub
    Public ReadOnly Property Range As Range
        Get
            Return R.Duplicate
        End Get
    End Property
    Public Property Start As Integer
        Get
            Return R.Start
        End Get
        Set(ByVal value As Integer)
            R.Start = value
        End Set
    End Property
    Public Property [End] As Integer
        Get
            Return R.End
        End Get
        Set(ByVal value As Integer)
            R.End = value
        End Set
    End Property
    Public ReadOnly Property Empty As Boolean
        Get
            Return R.S = R.E
        End Get
    End Property
    Public ReadOnly Property Column As Boolean
        Get
            ' Always False in this stub, which has no tables, where Word gives True when the
            ' bookmark marks a table column.
            Return False
        End Get
    End Property
    Public ReadOnly Property StoryType As WdStoryType
        Get
            Return R.StoryType
        End Get
    End Property
    Public Sub Delete()
        Doc.Marks.Remove(Name)
        R.St.Unregister(R)
    End Sub
    Public Sub [Select]()
        R.Select()
    End Sub
End Class

''' <summary>A document's bookmarks (names without regard to case), or those inside a range.</summary>
Public Class Bookmarks
    Inherits WordCollection(Of Bookmark)
    Private ReadOnly doc As Document
    Private ReadOnly within As Range
    Friend Sub New(ByVal aDoc As Document, ByVal aRange As Range)
        doc = aDoc
        within = aRange
    End Sub
    Friend Overrides Function Items() As List(Of Bookmark)
        Return doc.Marks.Values.Where(Function(b) within Is Nothing OrElse b.R.InRange(within)).OrderBy(Function(b) b.Name, StringComparer.OrdinalIgnoreCase).ToList()
    End Function
    Public Function Add(ByVal Name As String, Optional ByVal Range As Object = Nothing) As Bookmark
        If Not Global.System.Text.RegularExpressions.Regex.IsMatch(Name, "^[\p{L}_][\p{L}\p{N}_]{0,39}$") Then Throw WordError(5828, "Bad bookmark name.")
        Dim r As Range = If(Range, doc.ActiveWindow.Selection.Range)
        If doc.Marks.ContainsKey(Name) Then doc.Marks(Name).Delete()
        Dim b As New Bookmark(doc, Name, r)
        doc.Marks(Name) = b
        Return b
    End Function
    Public Function Exists(ByVal Name As String) As Boolean
        Return doc.Marks.ContainsKey(Name)
    End Function
    Default Public Overrides ReadOnly Property Item(ByVal Index As Object) As Bookmark
        Get
            If TypeOf Index Is String Then
                If Not doc.Marks.ContainsKey(CStr(Index)) Then Throw NoSuchMember()
                Return doc.Marks(CStr(Index))
            End If
            Return MyBase.Item(Index)
        End Get
    End Property
End Class

Public Class Style
    Public ReadOnly Property NameLocal As String
    Public ReadOnly Property Type As WdStyleType
    Public ReadOnly Property Font As New Font(Nothing)
    Friend Sub New(ByVal aName As String, ByVal aType As WdStyleType)
        NameLocal = aName
        Type = aType
    End Sub
    Public Overrides Function ToString() As String
        Return NameLocal
    End Function
End Class

Public Class Styles
    Inherits WordCollection(Of Style)
    Friend Sub New()
        List.Add(New Style("Normal", WdStyleType.wdStyleTypeParagraph))
        List.Add(New Style("Default Paragraph Font", WdStyleType.wdStyleTypeCharacter))
        List.Add(New Style("Hyperlink", WdStyleType.wdStyleTypeCharacter))
        List.Add(New Style("Footnote Reference", WdStyleType.wdStyleTypeCharacter))
        List.Add(New Style("Footnote Text", WdStyleType.wdStyleTypeParagraph))
    End Sub
    Friend Function Find(ByVal name As String) As Style
        Return List.FirstOrDefault(Function(s) String.Equals(s.NameLocal, name, StringComparison.OrdinalIgnoreCase))
    End Function
    Public Function Add(ByVal Name As String, Optional ByVal Type As Object = WdStyleType.wdStyleTypeParagraph) As Style
        If Find(Name) IsNot Nothing Then Throw WordError(5173, "This style name already exists.")
        Dim s As New Style(Name, CType(CInt(Type), WdStyleType))
        List.Add(s)
        Return s
    End Function
    Default Public Overrides ReadOnly Property Item(ByVal Index As Object) As Style
        Get
            If TypeOf Index Is String Then
                Dim s = Find(CStr(Index))
                If s Is Nothing Then Throw NoSuchMember()
                Return s
            End If
            ' Only these five built-in style numbers are known here. Any other number falls
            ' through to MyBase.Item and is read as a 1-based list position, so it fails or
            ' returns an unrelated style, where Word returns the built-in style the number names.
            Select Case CInt(Index)
                Case WdBuiltinStyle.wdStyleNormal : Return Find("Normal")
                Case WdBuiltinStyle.wdStyleDefaultParagraphFont : Return Find("Default Paragraph Font")
                Case WdBuiltinStyle.wdStyleHyperlink : Return Find("Hyperlink")
                Case WdBuiltinStyle.wdStyleFootnoteReference : Return Find("Footnote Reference")
                Case WdBuiltinStyle.wdStyleFootnoteText : Return Find("Footnote Text")
            End Select
            Return MyBase.Item(Index)
        End Get
    End Property
End Class

''' <summary>A field: Chr(19) code Chr(20) result Chr(21) in the text.</summary>
Public Class Field
    Friend ReadOnly St As Story
    Friend ReadOnly S As Integer
    Friend ReadOnly Sep As Integer
    Friend ReadOnly E As Integer
    Friend Sub New(ByVal aStory As Story, ByVal aStart As Integer, ByVal aSep As Integer, ByVal anEnd As Integer)
        St = aStory : S = aStart : Sep = aSep : E = anEnd
    End Sub
    Public ReadOnly Property Code As Range
        Get
            Return New Range(St, S + 1, If(Sep >= 0, Sep, E - 1))
        End Get
    End Property
    Public ReadOnly Property Result As Range
        Get
            If Sep < 0 Then Throw WordError(5852, "Requested object is not available.")
            Return New Range(St, Sep + 1, E - 1)
        End Get
    End Property
    Public ReadOnly Property Kind As WdFieldKind
        Get
            ' The stub chooses the kind only from whether a separator is present, where Word takes
            ' Kind from the field's type, so the two can differ.
            Return If(Sep >= 0, WdFieldKind.wdFieldKindWarm, WdFieldKind.wdFieldKindCold)
        End Get
    End Property
    Public Sub [Select]()
        Call New Range(St, S, E).Select()
    End Sub
End Class

Public Class Fields
    Inherits WordCollection(Of Field)
    Friend Sub New(ByVal r As Range)
        Dim t = r.St.Text.ToString(), open As New Stack(Of Integer()), all As New List(Of Field)
        For i = 0 To t.Length - 1
            If t(i) = ChrW(19) Then
                open.Push({i, -1})
            ElseIf t(i) = ChrW(20) AndAlso open.Count > 0 Then
                open.Peek()(1) = i
            ElseIf t(i) = ChrW(21) AndAlso open.Count > 0 Then
                Dim f = open.Pop()
                all.Add(New Field(r.St, f(0), f(1), i + 1))
            End If
        Next
        List.AddRange(all.Where(Function(f) (f.S < r.E AndAlso f.E > r.S) OrElse (r.S = r.E AndAlso f.S <= r.S AndAlso r.S < f.E)).OrderBy(Function(f) f.S))
    End Sub
End Class

''' <summary>An inline picture: a Chr(1) character that carries its source name.</summary>
Public Class InlineShape
    Public ReadOnly Property Range As Range
    Friend Sub New(ByVal r As Range)
        Range = r
    End Sub
End Class

Public Class InlineShapes
    Inherits WordCollection(Of InlineShape)
    Private ReadOnly r As Range
    Friend Sub New(ByVal aRange As Range)
        r = aRange
    End Sub
    Friend Overrides Function Items() As List(Of InlineShape)
        Dim l As New List(Of InlineShape)
        For i = r.S To r.E - 1
            If r.St.Text(i) = ChrW(1) AndAlso r.St.Fmts(i).Shape <> "" Then l.Add(New InlineShape(New Range(r.St, i, i + 1)))
        Next
        Return l
    End Function
    Public Function AddPicture(ByVal FileName As String, Optional ByVal LinkToFile As Object = Nothing, Optional ByVal SaveWithDocument As Object = Nothing, Optional ByVal Range As Object = Nothing) As InlineShape
        Dim a As Range = If(CType(Range, Range), r.Duplicate)
        a.Text = ChrW(1)
        a.St.Fmts(a.S).Shape = FileName
        Return New InlineShape(a)
    End Function
End Class

''' <summary>A footnote: its reference mark Chr(2) in the main text and its text in the footnotes
''' story (where it reads Chr(2) text paragraph-mark).</summary>
Public Class Footnote
    Friend ReadOnly Doc As Document
    Friend ReadOnly R As Range
    Friend Sub New(ByVal aDoc As Document, ByVal aRange As Range)
        Doc = aDoc
        R = aRange
    End Sub
    Public ReadOnly Property Range As Range
        Get
            Return R.Duplicate
        End Get
    End Property
    Public ReadOnly Property Reference As Range
        Get
            Dim i = RefPos()
            Return If(i < 0, Nothing, New Range(Doc.Main, i, i + 1))
        End Get
    End Property
    ''' <summary>Where the reference mark stands in the main text (-1 when it is gone).</summary>
    Friend Function RefPos() As Integer
        Return Doc.Main.Fmts.FindIndex(Function(x) x.Note Is Me)
    End Function
    Public ReadOnly Property Index As Integer
        Get
            Return Doc.Notes.IndexOf(Me) + 1
        End Get
    End Property
End Class

Public Class Footnotes
    Inherits WordCollection(Of Footnote)
    Private ReadOnly doc As Document
    Private ReadOnly r As Range
    Friend Sub New(ByVal aDoc As Document, ByVal aRange As Range)
        doc = aDoc
        r = aRange
    End Sub
    Friend Overrides Function Items() As List(Of Footnote)
        If doc Is Nothing Then Return New List(Of Footnote)
        If r Is Nothing Then Return doc.Notes.ToList()
        If r.St Is doc.Main Then
            Return r.Fmts.Select(Function(f) f.Note).Where(Function(n) n IsNot Nothing).ToList()
        End If
        Return doc.Notes.Where(Function(n) n.R.St Is r.St AndAlso n.R.E >= r.S AndAlso n.R.S <= r.E).ToList()
    End Function
    ''' <summary>Puts a reference mark at the end of the range and the note's text in the
    ''' footnotes story.</summary>
    Public Function Add(ByVal Range As Range, Optional ByVal Reference As Object = Nothing, Optional ByVal Text As Object = Nothing) As Footnote
        ' The Reference argument is never read, so the mark is always Chr(2), where Word uses a
        ' given Reference as a custom reference mark.
        Dim p = Range.E
        Dim f = Range.St.FmtAt(p)
        f.Style = "Footnote Reference"
        f.NoteText = If(Text Is Nothing, "", CStr(Text))
        f.Note = New Footnote(doc, Nothing)
        Range.St.Replace(p, p, ChrW(2), New List(Of CharFmt) From {f})
        Return Range.St.Fmts(p).Note
    End Function
End Class

Public Class Section
    Private ReadOnly doc As Document
    Friend Sub New(ByVal aDoc As Document)
        doc = aDoc
    End Sub
    Public ReadOnly Property Range As Range
        Get
            Return doc.Content
        End Get
    End Property
    ''' <summary>
    ''' Fixed at 1 here, and ProtectedForForms below is always False, where a Word document can have
    ''' several sections and can be protected for forms.
    ''' </summary>
    Public ReadOnly Property Index As Integer = 1
    Public ReadOnly Property PageSetup As New PageSetup
    Public ReadOnly Property ProtectedForForms As Boolean
    Public ReadOnly Property Headers(ByVal Index As WdHeaderFooterIndex) As HeaderFooter
        Get
            Return HeaderOrFooter(Index, WdStoryType.wdFirstPageHeaderStory, WdStoryType.wdEvenPagesHeaderStory, WdStoryType.wdPrimaryHeaderStory)
        End Get
    End Property
    Public ReadOnly Property Footers(ByVal Index As WdHeaderFooterIndex) As HeaderFooter
        Get
            Return HeaderOrFooter(Index, WdStoryType.wdFirstPageFooterStory, WdStoryType.wdEvenPagesFooterStory, WdStoryType.wdPrimaryFooterStory)
        End Get
    End Property
    Private Function HeaderOrFooter(ByVal Index As WdHeaderFooterIndex, ByVal first As WdStoryType, ByVal even As WdStoryType, ByVal primary As WdStoryType) As HeaderFooter
        Return New HeaderFooter(doc, If(Index = WdHeaderFooterIndex.wdHeaderFooterFirstPage, first,
            If(Index = WdHeaderFooterIndex.wdHeaderFooterEvenPages, even, primary)))
    End Function
End Class

Public Class PageSetup
    Public Property DifferentFirstPageHeaderFooter As Integer
    Public Property OddAndEvenPagesHeaderFooter As Integer
End Class

Public Class HeaderFooter
    Private ReadOnly doc As Document
    Private ReadOnly type As WdStoryType
    Friend Sub New(ByVal aDoc As Document, ByVal aType As WdStoryType)
        doc = aDoc
        type = aType
    End Sub
    Public ReadOnly Property Range As Range
        Get
            Return doc.GetStory(type, True).Whole
        End Get
    End Property
    Public Property LinkToPrevious As Boolean
    ''' <summary>
    ''' Always True in this stub, where Word gives False for a first-page or even-pages header or
    ''' footer that the page setup has not turned on.
    ''' </summary>
    Public ReadOnly Property Exists As Boolean = True
End Class

''' <summary>The sections of a document: the stand-in's documents have one.</summary>
Public Class Sections
    Implements IEnumerable
    Private ReadOnly one As Section
    Friend Sub New(ByVal aDoc As Document)
        one = New Section(aDoc)
    End Sub
    Public ReadOnly Property Count As Integer = 1
    ''' <summary>
    ''' Any Index returns the one section here, where Word raises an error for an index past
    ''' Sections.Count.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As Section
        Get
            Return one
        End Get
    End Property
    Public ReadOnly Property First As Section
        Get
            Return one
        End Get
    End Property
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return {one}.GetEnumerator()
    End Function
End Class

Public Class StoryRanges
    Implements IEnumerable
    Private ReadOnly doc As Document
    Friend Sub New(ByVal aDoc As Document)
        doc = aDoc
    End Sub
    Default Public ReadOnly Property Item(ByVal Index As WdStoryType) As Range
        Get
            Dim s = doc.GetStory(Index, False)
            If s Is Nothing Then Throw NoSuchMember()
            Return s.Whole
        End Get
    End Property
    Public ReadOnly Property Count As Integer
        Get
            Return doc.Stories.Count
        End Get
    End Property
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return doc.Stories.Values.Select(Function(s) s.Whole).ToList().GetEnumerator()
    End Function
End Class

''' <summary>Collections the stand-in's documents never fill (tables, tables of contents,
''' floating shapes).</summary>
Public Class Tables
    Implements IEnumerable
    Public ReadOnly Property Count As Integer
    Default Public ReadOnly Property Item(ByVal Index As Integer) As TableOfContents
        Get
            Throw NoSuchMember()
        End Get
    End Property
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return New List(Of Object)().GetEnumerator()
    End Function
End Class

Public Class TableOfContents
    Public ReadOnly Property Range As Range
End Class

Public Class Shape
    Public ReadOnly Property Anchor As Range
    Public ReadOnly Property Name As String
End Class

Public Class Shapes
    Implements IEnumerable
    Public ReadOnly Property Count As Integer
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return New List(Of Shape)().GetEnumerator()
    End Function
End Class
