' Stand-in for the Fusion translation server (COM ProgId "Fusion.Server"). It does the server's
' real work in memory: a translation memory that stores the pairs it is given and finds exact and
' fuzzy matches with a score, word counts and settings; and the translator's side: closing the
' open segment with a translation calls the add-in's Ext_* members back, as Fusion does.
' Every CreateObject/GetObject makes a new instance, so all state is Shared, like one running
' server. The members each add-in calls stand in the Server.<Part>.vb files beside this one.
Imports System.Runtime.InteropServices

<ComVisible(True)>
<ProgId("Fusion.Server")>
Partial Public Class Server

    ''' <summary>False: the server is not running, and creating it fails as COM would.</summary>
    Public Shared Running As Boolean = True

    ''' <summary>The add-in that Fusion calls back (the connected AddinModule).</summary>
    Public Shared Client As Object

    ''' <summary>Every call the server received, as "Name(arg|arg|…)", oldest first.</summary>
    Public Shared ReadOnly Received As New List(Of String)

    ''' <summary>The translation memory: source → target.</summary>
    Public Shared ReadOnly Memory As New Dictionary(Of String, String)

    ''' <summary>Lowest fuzzy score that still counts as a match.</summary>
    Public Shared FuzzyThreshold As Integer = 50

    Public Sub New()
        If Not Running Then Throw New COMException("Fusion is not running.", &H800401E3)
    End Sub

    ''' <summary>Forgets everything: memory, calls, settings of each part.</summary>
    Public Shared Sub Reset()
        Running = True
        Client = Nothing
        Received.Clear()
        Memory.Clear()
        FuzzyThreshold = 50
    End Sub

    Protected Shared Sub Record(ByVal name As String, ByVal ParamArray args() As Object)
        Received.Add(name & "(" & String.Join("|", args.Select(Function(a) CStr(If(a, "")))) & ")")
    End Sub

    ''' <summary>True when a call of that name was received.</summary>
    Public Shared Function WasCalled(ByVal name As String) As Boolean
        Return Received.Any(Function(r) r.StartsWith(name & "("))
    End Function

    ''' <summary>Stores a pair; an empty source is not stored.</summary>
    Public Shared Sub Store(ByVal source As String, ByVal target As String)
        If String.IsNullOrEmpty(source) Then Return
        Memory(source) = target
    End Sub

    ''' <summary>The best translation for source: 100 for an exact match, else the similarity
    ''' (0-99) of the closest stored source when it reaches FuzzyThreshold; "" and 0 when none.</summary>
    Public Shared Function Lookup(ByVal source As String, ByRef score As Integer) As String
        score = 0
        If String.IsNullOrEmpty(source) Then Return ""
        Dim found As String = Nothing
        If Memory.TryGetValue(source, found) Then
            score = 100
            Return found
        End If
        found = ""
        For Each pair In Memory
            Dim s As Integer = Math.Min(99, Similarity(source, pair.Key))
            If s >= FuzzyThreshold AndAlso s > score Then
                score = s
                found = pair.Value
            End If
        Next
        Return found
    End Function

    ''' <summary>Percent likeness of two texts, from their edit distance.</summary>
    Public Shared Function Similarity(ByVal a As String, ByVal b As String) As Integer
        Dim n As Integer = a.Length, m As Integer = b.Length
        If n = 0 OrElse m = 0 Then Return 0
        Dim prev(m) As Integer, cur(m) As Integer
        For j As Integer = 0 To m : prev(j) = j : Next
        For i As Integer = 1 To n
            cur(0) = i
            For j As Integer = 1 To m
                Dim cost As Integer = If(a(i - 1) = b(j - 1), 0, 1)
                cur(j) = Math.Min(Math.Min(prev(j) + 1, cur(j - 1) + 1), prev(j - 1) + cost)
            Next
            Dim t = prev : prev = cur : cur = t
        Next
        Return CInt(Math.Floor(100 * (1 - prev(m) / Math.Max(n, m))))
    End Function

    ''' <summary>Words in a text: runs of letters or digits.</summary>
    Public Shared Function Words(ByVal text As String) As Integer
        If String.IsNullOrEmpty(text) Then Return 0
        Return System.Text.RegularExpressions.Regex.Matches(text, "[\p{L}\p{N}]+(['’\-][\p{L}\p{N}]+)*").Count
    End Function

End Class
