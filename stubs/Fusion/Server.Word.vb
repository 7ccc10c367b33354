' Fusion stand-in, the members the Word add-in (FusionWordAddin) calls, late-bound, and the
' translator's side for Word. State is Shared like the rest of the server; ResetWord clears it.
'
' OpenSegment and CloseSegment serve the PowerPoint add-in too. Batch protocol (Analyse /
' PreTranslate / CleanUp; the options, ProcessSegment and ProcessComplete stand in Server.vb):
'   Analyse(doc, hwnd), PreTranslate(doc, hwnd), CleanUp(doc, hwnd) record their options (the file,
'   the save-as name from SaveAsName, or "<name>_(Fusion)<ext>" beside it) and call back
'   Ext_FusionAnalyse / Ext_FusionTranslate / Ext_FusionCleanup. The add-in reads them with
'   GetAnalyseOptions / GetTranslateOptions / GetCleanUpOptions, then for each segment calls
'   ProcessSegment(process, current, total, source, ByRef translation, ByRef score, LCID,
'                  ByRef cancel, ByRef canClean)
'     process 1 (analyse): the source is counted (Analysed, AnalysedWords);
'     process 2 (translate): translation and score come back from the memory (score 0, "" when none);
'     process 3 (cleanup): translation carries the target; the pair is stored, canClean = True;
'   and ends with ProcessComplete(process, success, errorCode, message) (Completed).
Partial Public Class Server

    ''' <summary>Matches for the open segment, best first (target, score), and the one shown.</summary>
    Public Shared ReadOnly Results As New List(Of KeyValuePair(Of String, Integer))
    Public Shared ResultIndex As Integer
    ''' <summary>Settings: colours (-1 none), booleans, strings, as Fusion's profile holds them.</summary>
    Public Shared ReadOnly Colors As New Dictionary(Of String, Integer)
    Public Shared ReadOnly BoolOptions As New Dictionary(Of String, Boolean)
    Public Shared ReadOnly StOptions As New Dictionary(Of String, String)

    Shared Sub New()
        ResetWord()
    End Sub

    Public Shared Sub ResetWord()
        Results.Clear()
        ResultIndex = 0
        Colors.Clear()
        For Each name In {"ttSourceSegment", "ttTargetSegmentNoMatch", "ttTargetSegment100Match", "ttTargetSegmentFuzzyMatch", "ttTargetSegmentExpMatch"}
            Colors(name) = -1
        Next
        Colors("boxSourceSegment") = &HE0FFFF
        Colors("boxTargetSegmentNoMatch") = &HE0E0FF
        Colors("boxTargetSegment100Match") = &HE0FFE0
        Colors("boxTargetSegmentFuzzyMatch") = &HC0F0FF
        BoolOptions.Clear()
        BoolOptions("ProtectTags") = False
        StOptions.Clear()
        StOptions("TagStyleType") = ""
    End Sub

    ' ---- segment ----

    ''' <summary>Opens a segment: ranks the memory's matches; score and FullCount from them.</summary>
    Public Sub OpenSegment(ByVal source As String, ByRef translatorCompany As String, ByRef score As Integer, ByRef fullCount As Integer, ByVal getTranslation As Boolean, ByVal hwnd As Integer)
        Record("OpenSegment", source, getTranslation)
        OpenSource = source
        Results.Clear()
        ResultIndex = 0
        For Each pair In Memory
            Dim s As Integer = If(pair.Key = source, 100, Math.Min(99, Similarity(source, pair.Key)))
            If s >= FuzzyThreshold Then Results.Add(New KeyValuePair(Of String, Integer)(pair.Value, s))
        Next
        Results.Sort(Function(a, b) b.Value.CompareTo(a.Value))
        score = If(Results.Count > 0, Results(0).Value, 0)
        fullCount = Results.Count
    End Sub

    ''' <summary>Stores the pair (isNew: added as a new translation).</summary>
    Public Sub CloseSegment(ByVal source As String, ByVal target As String, ByVal docName As String, ByVal isNew As Boolean)
        Record("CloseSegment", source, target, docName, isNew)
        Store(source, target)
        If Not isNew Then OpenSource = Nothing
    End Sub

    Private Shared Sub Answer(ByVal index As Integer, ByRef text As String, ByRef score As Integer)
        If OpenSource Is Nothing OrElse index < 0 OrElse index >= Results.Count Then
            score = -1
            Return
        End If
        ResultIndex = index
        text = Results(index).Key
        score = Results(index).Value
    End Sub

    Public Sub GetResult(ByRef text As String, ByRef score As Integer)
        Record("GetResult")
        Answer(ResultIndex, text, score)
    End Sub

    Public Sub GetNextResult(ByRef text As String, ByRef score As Integer)
        Record("GetNextResult")
        Answer(ResultIndex + 1, text, score)
    End Sub

    Public Sub GetPreviousResult(ByRef text As String, ByRef score As Integer)
        Record("GetPreviousResult")
        Answer(ResultIndex - 1, text, score)
    End Sub

    Public Sub SelectResult(ByVal n As Integer)
        Record("SelectResult", n)
        If n >= 1 AndAlso n <= Results.Count Then ResultIndex = n - 1
    End Sub

    Public Sub GetResultOnBusy()
        Record("GetResultOnBusy")
    End Sub

    ' ---- settings ----

    Public Function GetColorOption(ByVal name As String) As Integer
        Dim c As Integer = -1
        Colors.TryGetValue(name, c)
        Return c
    End Function

    Public Function GetBoolOption(ByVal name As String) As Boolean
        Dim b As Boolean
        BoolOptions.TryGetValue(name, b)
        Return b
    End Function

    Public Function GetStOption(ByVal name As String) As String
        Dim s As String = ""
        StOptions.TryGetValue(name, s)
        Return s
    End Function

    Public Function ShortCutKeysDialog() As Boolean
        Record("ShortCutKeysDialog")
        Return False
    End Function

    ' ---- windows ----

    Public Sub Activate()
        Record("Activate")
    End Sub

    Public Sub Extract(ByVal fullName As String)
        Record("Extract", fullName)
    End Sub

    ' ---- word count ----

    ' ---- batches ----

    Private Shared Sub StartBatch(ByVal doc As Object, ByVal withSaveAs As Boolean)
        BatchFile = CStr(doc.FullName)
        BatchSaveAs = Nothing
        If withSaveAs Then
            BatchSaveAs = If(SaveAsName, IO.Path.Combine(IO.Path.GetDirectoryName(BatchFile),
                IO.Path.GetFileNameWithoutExtension(BatchFile) & "_(Fusion)" & IO.Path.GetExtension(BatchFile)))
        End If
        Analysed.Clear()
        AnalysedWords = 0
    End Sub

    Public Sub Analyse(ByVal doc As Object, ByVal hwnd As Integer)
        Record("Analyse", doc.Name)
        StartBatch(doc, False)
        Client.Ext_FusionAnalyse()
    End Sub

    Public Sub PreTranslate(ByVal doc As Object, ByVal hwnd As Integer)
        Record("PreTranslate", doc.Name)
        StartBatch(doc, True)
        Client.Ext_FusionTranslate()
    End Sub

    ''' <summary>Pretranslates the document in place (no save-as); success False while a batch runs.</summary>
    Public Sub QuickPreTranslate(ByVal doc As Object, ByRef success As Boolean)
        Record("QuickPreTranslate", doc.Name)
        If BatchFile IsNot Nothing Then
            success = False
            Return
        End If
        StartBatch(doc, False)
        success = True
        Client.Ext_FusionTranslate()
    End Sub

    Public Sub CleanUp(ByVal doc As Object, ByVal hwnd As Integer)
        Record("CleanUp", doc.Name)
        StartBatch(doc, True)
        Client.Ext_FusionCleanup()
    End Sub

    ' ---- the translator's side ----

    ''' <summary>The translator enters the translation of the open segment in Fusion: the pair is
    ''' stored, it becomes the result, and Fusion tells the add-in (Ext_GetTranslation).</summary>
    Public Shared Sub EnterTranslation(ByVal target As String)
        If OpenSource Is Nothing Then Throw New InvalidOperationException("No segment is open in Fusion.")
        Store(OpenSource, target)
        Results.Insert(0, New KeyValuePair(Of String, Integer)(target, 100))
        ResultIndex = 0
        Client.Ext_GetTranslation()
    End Sub

    ''' <summary>The translator picks a result in the Companion: it becomes the result and Fusion
    ''' asks the add-in to replace the target with it (Ext_ReplaceFromCompanion).</summary>
    Public Shared Sub PickCompanion(ByVal target As String, ByVal score As Integer)
        If OpenSource Is Nothing Then Throw New InvalidOperationException("No segment is open in Fusion.")
        Results.Insert(0, New KeyValuePair(Of String, Integer)(target, score))
        ResultIndex = 0
        Client.Ext_ReplaceFromCompanion()
    End Sub

End Class
