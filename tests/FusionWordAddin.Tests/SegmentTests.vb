' W1-W5, W7, W8 and the segment rules: run through the add-in as OfficeHost loads it.
Imports Word = Microsoft.Office.Interop.Word
Imports AddinExpress.MSO

Public Module WordKit
    Public Const P1 As String = "The cat sat on the mat. It was a sunny day. Birds sang."
    Public Const P2 As String = "Mr. Smith came home. He was tired."

    ''' <summary>Starts Word with a document of the given paragraphs and the caret at pos.</summary>
    Public Function StartWord(ByRef app As Word.Application, ByVal pos As Integer, ByVal ParamArray paragraphs() As String) As ADXAddinModule
        Dim side As New OfficeHost.WordSide()
        Dim m As ADXAddinModule = Kit.Start(side)
        Fusion.Server.ResetWord()
        app = CType(side.Application, Word.Application)
        Dim d = app.Documents.Add()
        d.Content.Text = String.Join(vbCr, paragraphs)
        app.Selection.SetRange(pos, pos)
        Return m
    End Function

    Public Function Text(ByVal app As Word.Application) As String
        Return app.ActiveDocument.Content.Text
    End Function

    Public Function Marks(ByVal app As Word.Application) As String
        Return String.Join(",", app.ActiveDocument.Bookmarks.Cast(Of Word.Bookmark)().Select(Function(b) b.Name))
    End Function
End Module

Public Class SegmentTests
    Private app As Word.Application

    <Fact> Public Sub W1_OpenNoGet_PutsTagsAndBookmarks()
        Dim m = StartWord(app, 0, P1, P2)
        Fusion.Server.Store("The cat sat on the mat.", "Le chat était sur le tapis.")
        Assert.True(m.PressShortcut("Ctrl+Alt+Home"))
        Assert.StartsWith("{0>" & vbCr & "The cat sat on the mat." & vbCr & "<}0{>" & vbCr & vbCr & "<0}" & vbCr, Text(app))
        Assert.Equal("otSource,otTarget,otTU", Marks(app))
        Assert.Contains("OpenSegment(The cat sat on the mat.|False)", Fusion.Server.Received)
    End Sub

    <Fact> Public Sub W4_CloseAndSave_StoresPair()
        Dim m = StartWord(app, 0, P1, P2)
        m.PressShortcut("Ctrl+Alt+Home")
        app.Selection.TypeText("Le chat.")
        Assert.True(m.PressShortcut("Alt+End"))
        Assert.StartsWith("{0>The cat sat on the mat.<}0{>Le chat.<0} It was", Text(app))
        Assert.Equal("Le chat.", Fusion.Server.Memory("The cat sat on the mat."))
    End Sub
End Class
