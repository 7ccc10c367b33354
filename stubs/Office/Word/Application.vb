' Stand-in for Word's application and documents (Microsoft.Office.Interop.Word): documents live in
' memory and are saved to and opened from files in the stand-in's own plain format (a header line,
' each paragraph as "|text", then the formatting runs, bookmarks, styles and footnotes). Any other
' file opens as plain text, one paragraph a line. The application raises WindowActivate when a
' document's window becomes the active one.
Imports System.IO

Public Class Document
    Public ReadOnly Property Application As Application
    Friend ReadOnly Stories As New SortedDictionary(Of WdStoryType, Story)
    Friend ReadOnly Marks As New Dictionary(Of String, Bookmark)(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly Notes As New List(Of Footnote)
    Public ReadOnly Property Styles As New Styles
    Public ReadOnly Property Sections As Sections
    Public ReadOnly Property ActiveWindow As Window
    Public Property FullName As String
    Public Property Saved As Boolean = True
    Public Property TrackRevisions As Boolean
    Public Property ShowRevisions As Boolean = True
    ''' <summary>
    ''' This is fixed at no protection and nothing here changes it, while Word reports the
    ''' document's actual protection type.
    ''' </summary>
    Public ReadOnly Property ProtectionType As WdProtectionType = WdProtectionType.wdNoProtection
    Public ReadOnly Property Shapes As New Shapes
    Public ReadOnly Property TablesOfContents As New Tables
    Public ReadOnly Property Tables As New Tables

    Friend Sub New(ByVal anApp As Application, ByVal aName As String)
        Application = anApp
        FullName = aName
        Stories(WdStoryType.wdMainTextStory) = New Story(Me, WdStoryType.wdMainTextStory)
        Sections = New Sections(Me)
        ActiveWindow = New Window(Me)
    End Sub

    Friend ReadOnly Property Main As Story
        Get
            Return Stories(WdStoryType.wdMainTextStory)
        End Get
    End Property

    Friend Function GetStory(ByVal t As WdStoryType, ByVal create As Boolean) As Story
        If Not Stories.ContainsKey(t) Then
            If Not create Then Return Nothing
            Stories(t) = New Story(Me, t)
        End If
        Return Stories(t)
    End Function

    Public ReadOnly Property Name As String
        Get
            Return IO.Path.GetFileName(FullName)
        End Get
    End Property

    Public ReadOnly Property Content As Range
        Get
            Return Main.Whole
        End Get
    End Property

    Public Function Range(Optional ByVal Start As Object = Nothing, Optional ByVal [End] As Object = Nothing) As Range
        Return New Range(Main, If(Start Is Nothing, 0, CInt(Start)), If([End] Is Nothing, Main.Length, CInt([End])))
    End Function

    Public ReadOnly Property Bookmarks As Bookmarks
        Get
            Return New Bookmarks(Me, Nothing)
        End Get
    End Property

    Public ReadOnly Property StoryRanges As StoryRanges
        Get
            Return New StoryRanges(Me)
        End Get
    End Property

    Public ReadOnly Property Fields As Fields
        Get
            Return Content.Fields
        End Get
    End Property

    Public ReadOnly Property InlineShapes As InlineShapes
        Get
            Return Content.InlineShapes
        End Get
    End Property

    Public ReadOnly Property Footnotes As Footnotes
        Get
            Return New Footnotes(Me, Nothing)
        End Get
    End Property

    Public ReadOnly Property Endnotes As Footnotes
        Get
            Return New Footnotes(Nothing, Nothing)
        End Get
    End Property

    Public ReadOnly Property Paragraphs As Paragraphs
        Get
            Return Content.Paragraphs
        End Get
    End Property

    ''' <summary>
    ''' This does nothing, since no undo list is kept here, whereas Word's UndoClear empties the
    ''' document's undo and redo history.
    ''' </summary>
    Public Sub UndoClear()
    End Sub

    Public Sub Activate()
        Application.Activate(Me)
    End Sub

    ''' <summary>After every edit: the document is changed, and footnotes follow their reference
    ''' marks (a mark deleted takes its note away, a mark pasted brings its note's text).</summary>
    Friend Sub Edited(ByVal st As Story, ByVal removed As List(Of CharFmt), ByVal inserted As List(Of CharFmt))
        Saved = False
        If st IsNot Main Then Return
        For Each f In removed.Where(Function(x) x.Note IsNot Nothing)
            If f.Note.RefPos() < 0 AndAlso Notes.Contains(f.Note) Then
                Notes.Remove(f.Note)
                f.Note.R.St.Replace(f.Note.R.S - 1, f.Note.R.E + 1, "")
            End If
        Next
        For Each f In inserted.Where(Function(x) x.Note IsNot Nothing)
            If Notes.Contains(f.Note) AndAlso Main.Fmts.Where(Function(x) x.Note Is f.Note).Count() = 1 Then Continue For
            Dim text = If(f.NoteText, "")
            Dim fs = GetStory(WdStoryType.wdFootnotesStory, True)
            Dim refPos = Main.Fmts.IndexOf(f)
            Dim nextNote = Notes.FirstOrDefault(Function(n) n.RefPos() > refPos)
            Dim p = If(nextNote Is Nothing, fs.Length - 1, nextNote.R.S - 1)
            fs.Replace(p, p, ChrW(2) & text & vbCr)
            Dim note As New Footnote(Me, New Range(fs, p + 1, p + 1 + text.Length))
            f.Note = note
            f.NoteText = Nothing
            Notes.Insert(If(nextNote Is Nothing, Notes.Count, Notes.IndexOf(nextNote)), note)
        Next
    End Sub

#Region "Files"
    Private Const Header As String = "FusionWordStandIn 1"

    Public Sub Save()
        SaveAs(FullName)
    End Sub

    Public Sub SaveAs(Optional ByVal FileName As Object = Nothing, Optional ByVal FileFormat As Object = Nothing,
                      Optional ByVal LockComments As Object = Nothing, Optional ByVal Password As Object = Nothing,
                      Optional ByVal AddToRecentFiles As Object = Nothing, Optional ByVal WritePassword As Object = Nothing,
                      Optional ByVal ReadOnlyRecommended As Object = Nothing, Optional ByVal EmbedTrueTypeFonts As Object = Nothing,
                      Optional ByVal SaveNativePictureFormat As Object = Nothing, Optional ByVal SaveFormsData As Object = Nothing,
                      Optional ByVal SaveAsAOCELetter As Object = Nothing, Optional ByVal Encoding As Object = Nothing)
        If FileName IsNot Nothing Then FullName = IO.Path.GetFullPath(CStr(FileName))
        Dim o As New List(Of String) From {Header}
        For Each s In Styles.Cast(Of Style)()
            o.Add("style " & CInt(s.Type) & " " & CInt(s.Font.Value("Hidden")) & " " & s.Font.Value("Color") & " " & CharFmt.Escape(s.NameLocal))
        Next
        For Each kv In Stories
            Dim st = kv.Value
            o.Add("story " & CInt(kv.Key))
            Dim t = st.Text.ToString()
            o.AddRange(t.Substring(0, t.Length - 1).Split(ChrW(13)).Select(Function(p) "|" & CharFmt.Escape(p)))
            Dim i = 0
            While i < st.Length
                Dim f = st.Fmts(i).Save(), j = i + 1
                While j < st.Length AndAlso st.Fmts(j).Save() = f
                    j += 1
                End While
                If f <> "" Then o.Add("fmt " & CInt(kv.Key) & " " & i & " " & (j - i) & " " & f)
                i = j
            End While
        Next
        For Each n In Notes
            o.Add("note " & n.Reference.S & " " & n.R.S & " " & n.R.E)
        Next
        For Each b In Marks.Values
            o.Add("bookmark " & CInt(b.StoryType) & " " & b.R.S & " " & b.R.E & " " & b.Name)
        Next
        File.WriteAllLines(FullName, o)
        Saved = True
    End Sub

    Friend Sub Load(ByVal path As String)
        Dim lines = File.ReadAllLines(path)
        If lines.Length = 0 OrElse lines(0) <> Header Then
            Main.Replace(0, 0, String.Join(vbCr, lines))
            Saved = True
            Return
        End If
        Dim st As Story = Nothing, paras As New List(Of String)
        Dim flush = Sub()
                        If st IsNot Nothing AndAlso paras.Count > 0 Then
                            st.Text.Clear() : st.Fmts.Clear()
                            st.Text.Append(String.Join(vbCr, paras) & vbCr)
                            st.Fmts.AddRange(Enumerable.Range(0, st.Text.Length).Select(Function(x) New CharFmt))
                        End If
                        paras.Clear()
                    End Sub
        For Each l In lines.Skip(1)
            If l.StartsWith("|") Then paras.Add(CharFmt.Unescape(l.Substring(1))) : Continue For
            flush()
            Dim w = l.Split(" "c)
            Select Case w(0)
                Case "story"
                    st = GetStory(CType(CInt(w(1)), WdStoryType), True)
                Case "style"
                    Dim name = CharFmt.Unescape(String.Join(" ", w.Skip(4)))
                    Dim s = Styles.Find(name)
                    If s Is Nothing Then s = Styles.Add(name, CInt(w(1)))
                    If CInt(w(2)) <> CharFmt.Unset Then s.Font.Hidden = CInt(w(2))
                    If CInt(w(3)) <> CharFmt.Unset Then s.Font.Color = CInt(w(3))
                Case "fmt"
                    Dim s = Stories(CType(CInt(w(1)), WdStoryType))
                    Dim f = CharFmt.Load(String.Join(" ", w.Skip(4)))
                    For i = CInt(w(2)) To CInt(w(2)) + CInt(w(3)) - 1
                        s.Fmts(i) = f.Clone()
                    Next
                Case "note"
                    Dim n As New Footnote(Me, New Range(GetStory(WdStoryType.wdFootnotesStory, True), CInt(w(2)), CInt(w(3))))
                    Notes.Add(n)
                    Main.Fmts(CInt(w(1))).Note = n
                Case "bookmark"
                    Dim b As New Bookmark(Me, w(4), New Range(Stories(CType(CInt(w(1)), WdStoryType)), CInt(w(2)), CInt(w(3))))
                    Marks(b.Name) = b
            End Select
        Next
        flush()
        Saved = True
    End Sub

    Public Sub Close(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal OriginalFormat As Object = Nothing, Optional ByVal RouteDocument As Object = Nothing)
        ' Without SaveChanges the changes are dropped without asking, where Word's default is to
        ' prompt the user to save.
        If SaveChanges IsNot Nothing AndAlso CInt(SaveChanges) = WdSaveOptions.wdSaveChanges AndAlso Not Saved Then Save()
        Application.Documents.Remove(Me)
    End Sub
#End Region
End Class

Public Class Documents
    Inherits WordCollection(Of Document)
    Private ReadOnly app As Application
    Private made As Integer
    Friend Sub New(ByVal anApp As Application)
        app = anApp
    End Sub
    Default Public Overrides ReadOnly Property Item(ByVal Index As Object) As Document
        Get
            If TypeOf Index Is String Then
                Dim d = List.FirstOrDefault(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase) OrElse
                                                        String.Equals(x.FullName, CStr(Index), StringComparison.OrdinalIgnoreCase))
                If d Is Nothing Then Throw WordError(4160, "Bad file name.")
                Return d
            End If
            Return MyBase.Item(Index)
        End Get
    End Property
    ''' <summary>
    ''' Template and the other arguments are ignored, so the new document is always empty.
    ''' </summary>
    Public Function Add(Optional ByVal Template As Object = Nothing, Optional ByVal NewTemplate As Object = Nothing,
                        Optional ByVal DocumentType As Object = Nothing, Optional ByVal Visible As Object = Nothing) As Document
        made += 1
        Dim d As New Document(app, "Document" & made)
        List.Add(d)
        app.Activate(d)
        Return d
    End Function
    ''' <summary>
    ''' Only FileName is used; ReadOnly, the passwords, Format and the other arguments have no
    ''' effect here, unlike Word.
    ''' </summary>
    Public Function Open(ByVal FileName As Object, Optional ByVal ConfirmConversions As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing,
                         Optional ByVal AddToRecentFiles As Object = Nothing, Optional ByVal PasswordDocument As Object = Nothing,
                         Optional ByVal PasswordTemplate As Object = Nothing, Optional ByVal Revert As Object = Nothing,
                         Optional ByVal WritePasswordDocument As Object = Nothing, Optional ByVal WritePasswordTemplate As Object = Nothing,
                         Optional ByVal Format As Object = Nothing, Optional ByVal Encoding As Object = Nothing, Optional ByVal Visible As Object = Nothing) As Document
        Dim full = IO.Path.GetFullPath(CStr(FileName))
        Dim d = List.FirstOrDefault(Function(x) String.Equals(x.FullName, full, StringComparison.OrdinalIgnoreCase))
        If d Is Nothing Then
            If Not File.Exists(full) Then Throw WordError(5174, "This file could not be found. (" & full & ")")
            d = New Document(app, full)
            d.Load(full)
            List.Add(d)
        End If
        app.Activate(d)
        Return d
    End Function
    Friend Sub Remove(ByVal d As Document)
        Dim wasActive = app.ActiveDocumentOrNothing Is d
        List.Remove(d)
        If wasActive Then app.Activate(List.LastOrDefault())
    End Sub
End Class

Public Class Window
    Public ReadOnly Property Document As Document
    Public ReadOnly Property Selection As Selection
    Public ReadOnly Property View As New View
    Public ReadOnly Property ActivePane As New Pane
    Friend Sub New(ByVal aDoc As Document)
        Document = aDoc
        Selection = New Selection(aDoc.Main)
    End Sub
    Public ReadOnly Property Caption As String
        Get
            Return Document.Name
        End Get
    End Property
    Public Sub Activate()
        Document.Activate()
    End Sub
End Class

Public Class View
    Public Property ShowAll As Boolean
    Public Property ShowHiddenText As Boolean
    Public Property ShowFieldCodes As Boolean
    Public Property SplitSpecial As WdSpecialPane = WdSpecialPane.wdPaneNone
End Class

Public Class Pane
    Public ReadOnly Property Index As Integer = 1
End Class

Public Class Options
    Public Property PasteSmartCutPaste As Boolean = True
    Public Property SmartParaSelection As Boolean = True
    Public Property PasteAdjustParagraphSpacing As Boolean = True
    Public Property Pagination As Boolean = True
    Public Property SmartCutPaste As Boolean = True
    Public Property TabIndentKey As Boolean = True
    Public Property CheckGrammarWithSpelling As Boolean = True
    Public Property CheckGrammarAsYouType As Boolean = True
    Public Property CheckSpellingAsYouType As Boolean = True
End Class

''' <summary>Application.System: the cursor and an in-memory store of ini-file entries.</summary>
Public Class SystemObject
    Public Property Cursor As WdCursorType = WdCursorType.wdCursorNormal
    ''' <summary>
    ''' Entries live only in memory, shared by every instance and lost when the process ends; Word's
    ''' PrivateProfileString reads and writes the named ini file on disk.
    ''' </summary>
    Private Shared ReadOnly ini As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property PrivateProfileString(ByVal FileName As String, ByVal Section As String, ByVal Key As String) As String
        Get
            Dim v As String = Nothing
            Return If(ini.TryGetValue(FileName & "|" & Section & "|" & Key, v), v, "")
        End Get
        Set(ByVal value As String)
            ini(FileName & "|" & Section & "|" & Key) = value
        End Set
    End Property
End Class

Public Class Template
    Public ReadOnly Property FullName As String
    Public Property Saved As Boolean = True
    Friend ReadOnly Bindings As New List(Of KeyBinding)
    Friend Sub New(ByVal aFullName As String)
        FullName = aFullName
    End Sub
    Public ReadOnly Property Name As String
        Get
            Return IO.Path.GetFileName(FullName)
        End Get
    End Property
End Class

Public Class Templates
    Inherits WordCollection(Of Template)
    Default Public Overrides ReadOnly Property Item(ByVal Index As Object) As Template
        Get
            ' A name that matches no template throws InvalidOperationException from First, where
            ' Word raises a COM error.
            If TypeOf Index Is String Then Return List.First(Function(t) String.Equals(t.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
            Return MyBase.Item(Index)
        End Get
    End Property
End Class

Public Class KeyBinding
    Public ReadOnly Property KeyCode As Integer
    Public ReadOnly Property KeyCode2 As Integer
    Public ReadOnly Property KeyString As String
        Get
            Return KeyCode & "," & KeyCode2
        End Get
    End Property
End Class

''' <summary>The key bindings of the current customization context (a template): the stand-in's
''' templates have none of their own.</summary>
Public Class KeyBindings
    Implements IEnumerable
    Private ReadOnly t As Template
    Friend Sub New(ByVal aTemplate As Template)
        t = aTemplate
    End Sub
    Public ReadOnly Property Count As Integer
        Get
            Return t.Bindings.Count
        End Get
    End Property
    Public Sub ClearAll()
        t.Bindings.Clear()
    End Sub
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return t.Bindings.ToList().GetEnumerator()
    End Function
End Class

Public Class _Application
    Public Event WindowActivate(ByVal Doc As Document, ByVal Wn As Window)

    Public ReadOnly Property Documents As Documents
    Public ReadOnly Property Options As New Options
    Public ReadOnly Property System As New SystemObject
    Public ReadOnly Property Templates As New Templates
    Public Property CustomizationContext As Object
    Public Property ScreenUpdating As Boolean = True
    Public Property StatusBar As String = ""
    ''' <summary>
    ''' Version and Language are fixed values here, not those of an installed Word.
    ''' </summary>
    Public ReadOnly Property Version As String = "16.0"
    Public ReadOnly Property Language As Microsoft.Office.Core.MsoLanguageID = Microsoft.Office.Core.MsoLanguageID.msoLanguageIDEnglishUS
    Private active As Document

    Public Sub New()
        Documents = New Documents(CType(Me, Application))
        CustomizationContext = New Template(IO.Path.Combine(IO.Path.GetTempPath(), "Normal.dotm"))
        Templates.List.Add(CustomizationContext)
    End Sub

    Public ReadOnly Property Application As Application
        Get
            Return CType(Me, Application)
        End Get
    End Property

    Friend ReadOnly Property ActiveDocumentOrNothing As Document
        Get
            Return active
        End Get
    End Property

    Public ReadOnly Property ActiveDocument As Document
        Get
            If active Is Nothing Then Throw WordError(4248, "This command is not available because no document is open.")
            Return active
        End Get
    End Property

    Public ReadOnly Property ActiveWindow As Window
        Get
            Return ActiveDocument.ActiveWindow
        End Get
    End Property

    Public ReadOnly Property Selection As Selection
        Get
            Return ActiveWindow.Selection
        End Get
    End Property

    Public ReadOnly Property KeyBindings As KeyBindings
        Get
            Return New KeyBindings(CType(CustomizationContext, Template))
        End Get
    End Property

    ''' <summary>Makes a document's window the active one; raises WindowActivate when it changes.</summary>
    Friend Sub Activate(ByVal d As Document)
        If d Is active Then Return
        active = d
        If d IsNot Nothing Then RaiseEvent WindowActivate(d, d.ActiveWindow)
    End Sub

    ''' <summary>
    ''' This does nothing, while Word redraws its window.
    ''' </summary>
    Public Sub ScreenRefresh()
    End Sub

    Public Function FileDialog(ByVal Type As Microsoft.Office.Core.MsoFileDialogType) As Microsoft.Office.Core.FileDialog
        Return New Microsoft.Office.Core.FileDialog(Type)
    End Function

End Class

Public Class Application
    Inherits _Application
End Class
