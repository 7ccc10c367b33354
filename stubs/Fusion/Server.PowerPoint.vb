' Stand-in for the Fusion translation server: the members only the PowerPoint add-in calls
' (open a segment with its match, skip-notes option, the analyse/pretranslate/cleanup requests;
' the shared ones stand in Server.vb and Server.Word.vb) and the translator's side of it
' (closing the open segment with a translation, picking a Companion entry), which call the
' add-in's Ext_* members back as Fusion does.
Partial Public Class Server

    ''' <summary>The "skip notes" option of the PowerPoint profile.</summary>
    Public Shared SkipNotes As Boolean

    Public Shared Sub ResetPowerPoint()
        SkipNotes = False
    End Sub

    Public Sub GetPPTSkipNotes(ByRef skip As Boolean)
        skip = SkipNotes
    End Sub

    ''' <summary>Opens a segment in Fusion; with getTranslation, the memory's best match and its score.</summary>
    Public Sub OpenSegmentPP(ByVal text As String, ByRef translation As String, ByRef score As Integer, ByRef fullCount As Integer,
                             ByVal getTranslation As Boolean, ByVal hwnd As Integer)
        Record("OpenSegmentPP", text, getTranslation)
        OpenSource = text
        fullCount = Words(text)
        score = 0
        translation = If(getTranslation, Lookup(text, score), "")
    End Sub

    ' ---- batches: the request, then Fusion calls the add-in back, which pulls its options,
    ' ---- sends each segment and reports the end.

    Public Sub AnalysePP(ByVal fullName As String, ByVal hwnd As Integer)
        Record("AnalysePP", fullName)
        BatchFile = fullName
        BatchSaveAs = Nothing
        AnalysedWords = 0
        AnalysedExactWords = 0
        Client.Ext_FusionAnalyse()
    End Sub

    Public Sub PreTranslatePP(ByVal fullName As String, ByVal hwnd As Integer)
        Record("PreTranslatePP", fullName)
        BatchFile = fullName
        BatchSaveAs = Nothing
        Client.Ext_FusionTranslate()
    End Sub

    Public Sub CleanupPP(ByVal presentation As Object, ByVal hwnd As Integer)
        BatchFile = presentation.FullName
        Record("CleanupPP", BatchFile)
        ' Saved as SaveAsName, or the source's name with "_(Clean)" before its extension.
        Dim source As String = BatchFile.Replace("_(FusionTranslation)", "")
        BatchSaveAs = If(SaveAsName, IO.Path.Combine(IO.Path.GetDirectoryName(source), IO.Path.GetFileNameWithoutExtension(source) & "_(Clean)" & IO.Path.GetExtension(source)))
        Client.Ext_FusionCleanup()
    End Sub

    ' ---- the translator's side in Fusion ----

    ''' <summary>The translator closes the segment open in Fusion with a translation: the pair is
    ''' stored and the translation sent to the document's open segment.</summary>
    Public Shared Sub CloseOpenSegmentPP(ByVal translation As String)
        If OpenSource Is Nothing Then Throw New InvalidOperationException("No segment is open in Fusion.")
        Dim source As String = OpenSource
        Store(source, translation)
        OpenSource = Nothing
        Client.Ext_ReplaceFromCompanion(source, translation, False, 100)
    End Sub

    ''' <summary>The translator picks an entry in the Companion: a whole translation with its score,
    ''' or (isExpression) a term to replace inside the target.</summary>
    Public Shared Sub ReplaceFromCompanion(ByVal source As String, ByVal target As String, ByVal isExpression As Boolean, ByVal score As Integer)
        Client.Ext_ReplaceFromCompanion(source, target, isExpression, score)
    End Sub

    ''' <summary>Fusion asks the add-in for a plain-text export of a presentation.</summary>
    Public Shared Function SaveAsText(ByVal sourceFile As String, ByVal targetFile As String) As Boolean
        Return Client.Ext_SaveAsText(sourceFile, targetFile)
    End Function

End Class
