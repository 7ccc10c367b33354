' Stand-in for PowerPoint's text model (Microsoft.Office.Interop.PowerPoint): text frames and
' text ranges. A frame's text lives in one TextBody; each TextRange is a window on it, 1-based
' (Start, Length), that follows the edits made through any range: text inserted or deleted
' before it moves it, inside it resizes it, and InsertAfter/InsertBefore/Paste/Text grow the
' range they are called on to the new text. Paragraphs end with CR, lines with CR or VT (Chr 11).
' Characters(start, length), relative to the range: (-1, -1) is all of it, a missing length
' (-1) is one character, a start of 0 or less counts from the first character, and a start
' past the end gives an empty range at the end.

Public Class TextFrame
    Friend ReadOnly Body As New TextBody
    Friend ReadOnly Owner As Shape
    Public Property WordWrap As MsoTriState = MsoTriState.msoTrue

    Friend Sub New(ByVal owner As Shape)
        Me.Owner = owner
    End Sub

    Public ReadOnly Property Parent As Object
        Get
            Return Owner
        End Get
    End Property

    Public ReadOnly Property HasText As MsoTriState
        Get
            Return If(Body.Text.Length > 0, MsoTriState.msoTrue, MsoTriState.msoFalse)
        End Get
    End Property

    Public ReadOnly Property TextRange As TextRange
        Get
            Return New TextRange(Me, 1, Body.Text.Length)
        End Get
    End Property
End Class

''' <summary>Character formatting, one per character; shared until changed.</summary>
Friend Class CharFormat
    Public Name As String = "Calibri"
    Public Size As Single = 18
    Public Bold As MsoTriState = MsoTriState.msoFalse
    Public Color As Integer = 0
    Public Language As Integer = 1033
    Public Link As String = ""

    Public Function Copy() As CharFormat
        Return CType(MemberwiseClone(), CharFormat)
    End Function
End Class

Friend Class TextBody
    Public Text As String = ""
    Public ReadOnly Formats As New List(Of CharFormat)
    Private ReadOnly live As New List(Of WeakReference)
    Private Shared ReadOnly Plain As New CharFormat

    Public Sub Track(ByVal r As TextRange)
        If live.Count >= 4096 AndAlso live.Count Mod 4096 = 0 Then live.RemoveAll(Function(w) Not w.IsAlive)
        live.Add(New WeakReference(r))
    End Sub

    Public Function FormatAt(ByVal pos As Integer) As CharFormat
        If Formats.Count = 0 Then Return Plain
        Return Formats(Math.Max(0, Math.Min(pos, Formats.Count) - 1))
    End Function

    ''' <summary>Replaces [a, a+dl) (1-based) by ins and moves every live range but the receiver.</summary>
    Public Sub Edit(ByVal a As Integer, ByVal dl As Integer, ByVal ins As String, ByVal fmts As IList(Of CharFormat), ByVal receiver As TextRange)
        a = Math.Max(1, Math.Min(a, Text.Length + 1))
        dl = Math.Max(0, Math.Min(dl, Text.Length + 1 - a))
        Dim n As Integer = ins.Length
        If fmts Is Nothing Then
            Dim f As CharFormat = If(a > 1, FormatAt(a - 1), If(Formats.Count > 0, Formats(0), Plain))
            fmts = Enumerable.Repeat(f, n).ToList()
        End If
        Text = Text.Remove(a - 1, dl).Insert(a - 1, ins)
        Formats.RemoveRange(a - 1, dl)
        Formats.InsertRange(a - 1, fmts.Take(n))
        live.RemoveAll(Function(w) Not w.IsAlive)
        For Each w In live
            Dim r As TextRange = CType(w.Target, TextRange)
            If r Is Nothing OrElse r Is receiver Then Continue For
            Dim s As Integer = r.St, e As Integer = r.St + r.Ln
            If r.Ln = 0 Then
                If s >= a + dl Then
                    r.St = s + n - dl
                ElseIf s >= a Then
                    r.St = a
                End If
            ElseIf e <= a Then
            ElseIf s >= a + dl Then
                r.St = s + n - dl
            ElseIf s <= a AndAlso e >= a + dl Then
                r.Ln += n - dl
            ElseIf s < a Then
                r.Ln = a - s
            ElseIf e > a + dl Then
                r.St = a + n
                r.Ln = e - (a + dl)
            Else
                r.St = a
                r.Ln = 0
            End If
        Next
    End Sub
End Class

Public Class TextRange
    Friend ReadOnly Frame As TextFrame
    Friend St As Integer
    Friend Ln As Integer
    ''' <summary>What Count counts: 0 the range itself, 1 characters, 2 words, 3 paragraphs, 4 lines.</summary>
    Friend Unit As Integer

    Friend Sub New(ByVal frame As TextFrame, ByVal start As Integer, ByVal length As Integer, Optional ByVal unit As Integer = 0)
        Me.Frame = frame
        Dim total As Integer = frame.Body.Text.Length
        St = Math.Max(1, Math.Min(start, total + 1))
        Ln = Math.Max(0, Math.Min(length, total + 1 - St))
        Me.Unit = unit
        frame.Body.Track(Me)
    End Sub

    Private ReadOnly Property Body As TextBody
        Get
            Return Frame.Body
        End Get
    End Property

    Public ReadOnly Property Parent As Object
        Get
            Return Frame
        End Get
    End Property

    Public Property Text As String
        Get
            Dim total As Integer = Body.Text.Length
            Dim s As Integer = Math.Min(St, total + 1)
            Return Body.Text.Substring(s - 1, Math.Max(0, Math.Min(Ln, total + 1 - s)))
        End Get
        Set(ByVal value As String)
            Replace(St, Ln, If(value, ""), Nothing)
        End Set
    End Property

    Private Sub Replace(ByVal a As Integer, ByVal dl As Integer, ByVal ins As String, ByVal fmts As IList(Of CharFormat))
        Body.Edit(a, dl, ins, fmts, Me)
        St = Math.Max(1, Math.Min(a, Body.Text.Length + 1))
        Ln = ins.Length
    End Sub

    Public ReadOnly Property Start As Integer
        Get
            Return St
        End Get
    End Property

    Public ReadOnly Property Length As Integer
        Get
            Return Text.Length
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            If Unit = 0 Then Return 1
            Return Units(Unit).Count
        End Get
    End Property

    ''' <summary>The (relative start, length) of each word, paragraph or line of the range.</summary>
    Private Function Units(ByVal kind As Integer) As List(Of Integer())
        Dim t As String = Text
        Dim res As New List(Of Integer())
        If kind = 1 Then
            For i As Integer = 1 To t.Length
                res.Add({i, 1})
            Next
            Return res
        End If
        Dim i0 As Integer = 0
        If kind = 2 Then
            While i0 < t.Length
                If Char.IsWhiteSpace(t(i0)) Then
                    i0 += 1
                    Continue While
                End If
                Dim j As Integer = i0
                While j < t.Length AndAlso Not Char.IsWhiteSpace(t(j))
                    j += 1
                End While
                While j < t.Length AndAlso (t(j) = " "c OrElse t(j) = vbTab OrElse t(j) = ChrW(160))
                    j += 1
                End While
                res.Add({i0 + 1, j - i0})
                i0 = j
            End While
            Return res
        End If
        If t.Length = 0 Then Return res
        For j As Integer = 0 To t.Length - 1
            If t(j) = vbCr OrElse (kind = 4 AndAlso t(j) = vbVerticalTab) Then
                res.Add({i0 + 1, j + 1 - i0})
                i0 = j + 1
            End If
        Next
        If i0 < t.Length OrElse t.EndsWith(vbCr) OrElse t.EndsWith(vbVerticalTab) Then res.Add({i0 + 1, t.Length - i0})
        Return res
    End Function

    Private Function Pick(ByVal kind As Integer, ByVal start As Integer, ByVal length As Integer) As TextRange
        Dim u = Units(kind)
        If start = -1 AndAlso length = -1 Then Return New TextRange(Frame, St, Ln, kind)
        If start < 1 Then start = 1
        If length < 0 Then length = 1
        If start > u.Count Then Return New TextRange(Frame, St + Ln, 0, kind)
        Dim last As Integer = Math.Min(u.Count, start + Math.Max(length, 1) - 1)
        Dim a As Integer = u(start - 1)(0)
        If length = 0 Then Return New TextRange(Frame, St + a - 1, 0, kind)
        Return New TextRange(Frame, St + a - 1, u(last - 1)(0) + u(last - 1)(1) - a, kind)
    End Function

    Public Function Characters(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange
        Dim total As Integer = Me.Length
        If Start = -1 AndAlso Length = -1 Then Return New TextRange(Frame, St, total, 1)
        If Length = -1 Then Length = 1
        If Start < 1 Then Start = 1
        If Start > total + 1 Then Start = total + 1
        Length = Math.Max(0, Math.Min(Length, total + 1 - Start))
        Return New TextRange(Frame, St + Start - 1, Length, 1)
    End Function

    Public Function Words(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange
        Return Pick(2, Start, Length)
    End Function

    Public Function Paragraphs(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange
        Return Pick(3, Start, Length)
    End Function

    Public Function Lines(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange
        Return Pick(4, Start, Length)
    End Function

    ''' <summary>The first match after character After of the range. As from version 12, a search
    ''' that finds nothing gives an empty range (at the start), which the add-in tests for.</summary>
    Public Function Find(ByVal FindWhat As String, Optional ByVal After As Integer = 0, Optional ByVal MatchCase As MsoTriState = MsoTriState.msoFalse, Optional ByVal WholeWords As MsoTriState = MsoTriState.msoFalse) As TextRange
        Dim t As String = Text
        Dim none As New TextRange(Frame, St, 0)
        If String.IsNullOrEmpty(FindWhat) Then Return none
        Dim from As Integer = Math.Max(0, After)
        Dim cmp As StringComparison = If(CBool(MatchCase), StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
        While from <= t.Length - FindWhat.Length
            Dim p As Integer = t.IndexOf(FindWhat, from, cmp)
            If p < 0 Then Exit While
            Dim e As Integer = p + FindWhat.Length
            If Not CBool(WholeWords) OrElse ((p = 0 OrElse Not Char.IsLetterOrDigit(t(p - 1))) AndAlso (e = t.Length OrElse Not Char.IsLetterOrDigit(t(e)))) Then
                Return New TextRange(Frame, St + p, FindWhat.Length)
            End If
            from = p + 1
        End While
        Return none
    End Function

    ''' <summary>Replaces the first match after character After; returns the new text, or Nothing.</summary>
    Public Function Replace(ByVal FindWhat As String, ByVal ReplaceWhat As String, Optional ByVal After As Integer = 0, Optional ByVal MatchCase As MsoTriState = MsoTriState.msoFalse, Optional ByVal WholeWords As MsoTriState = MsoTriState.msoFalse) As TextRange
        Dim found As TextRange = Find(FindWhat, After, MatchCase, WholeWords)
        If found.Length = 0 Then Return Nothing
        found.Text = ReplaceWhat
        Return found
    End Function

    Public Function InsertAfter(Optional ByVal NewText As String = "") As TextRange
        Dim a As Integer = St + Length
        Body.Edit(a, 0, NewText, Nothing, Me)
        Ln = a - St + NewText.Length
        Return New TextRange(Frame, a, NewText.Length)
    End Function

    Public Function InsertBefore(Optional ByVal NewText As String = "") As TextRange
        Dim len As Integer = Length
        Body.Edit(St, 0, NewText, Nothing, Me)
        Ln = len + NewText.Length
        Return New TextRange(Frame, St, NewText.Length)
    End Function

    Public Sub Delete()
        Replace(St, Ln, "", Nothing)
    End Sub

    Public Sub Copy()
        ' This copies into the in-memory Clip module, not onto the Windows clipboard, so other
        ' programs never see it; PowerPoint's Copy puts the text on the system clipboard.
        Clip.Text = Text
        Clip.Formats = Body.Formats.Skip(St - 1).Take(Length).ToList()
        Clip.Slides = Nothing
    End Sub

    ''' <summary>Puts the clipboard's text in place of the range; the range and the result are the pasted text.</summary>
    Public Function Paste() As TextRange
        If Clip.Text Is Nothing Then Throw New InvalidOperationException("The clipboard holds no text.")
        Replace(St, Ln, Clip.Text, Clip.Formats)
        Return New TextRange(Frame, St, Ln)
    End Function

    Public Sub [Select]()
        Frame.Owner.Window().SelectText(New TextRange(Frame, St, Ln))
    End Sub

    Public ReadOnly Property Font As Font
        Get
            Return New Font(Me)
        End Get
    End Property

    Public Property LanguageID As Integer
        Get
            Return Format().Language
        End Get
        Set(ByVal value As Integer)
            SetFormat(Sub(f) f.Language = value)
        End Set
    End Property

    ''' <summary>
    ''' Index is ignored, so the mouse-click and mouse-over settings are the same per-character link
    ''' here, whereas PowerPoint keeps a separate action setting for each.
    ''' </summary>
    Public Function ActionSettings(ByVal Index As PpMouseActivation) As ActionSetting
        Return New ActionSetting(Me)
    End Function

    ''' <summary>
    ''' The Bound properties give the owning shape's box whatever part of the text the range covers;
    ''' PowerPoint gives the bounding box of the range's own text.
    ''' </summary>
    Public ReadOnly Property BoundLeft As Single
        Get
            Return Frame.Owner.Left
        End Get
    End Property

    Public ReadOnly Property BoundTop As Single
        Get
            Return Frame.Owner.Top
        End Get
    End Property

    Public ReadOnly Property BoundWidth As Single
        Get
            Return Frame.Owner.Width
        End Get
    End Property

    Public ReadOnly Property BoundHeight As Single
        Get
            Return Frame.Owner.Height
        End Get
    End Property

    ''' <summary>The format of the first character (of the one before an empty range).</summary>
    Friend Function Format() As CharFormat
        Return Body.FormatAt(If(Length > 0, St, St - 1))
    End Function

    Friend Sub SetFormat(ByVal change As Action(Of CharFormat))
        For i As Integer = St - 1 To St + Length - 2
            Dim f As CharFormat = Body.Formats(i).Copy()
            change(f)
            Body.Formats(i) = f
        Next
    End Sub
End Class

Public Class Font
    Private ReadOnly r As TextRange

    Friend Sub New(ByVal range As TextRange)
        r = range
    End Sub

    Public Property Name As String
        Get
            Return r.Format().Name
        End Get
        Set(ByVal value As String)
            r.SetFormat(Sub(f) f.Name = value)
        End Set
    End Property

    Public Property Size As Single
        Get
            Return r.Format().Size
        End Get
        Set(ByVal value As Single)
            r.SetFormat(Sub(f) f.Size = value)
        End Set
    End Property

    Public Property Bold As MsoTriState
        Get
            ' A range whose characters differ in boldness reports its first character's value
            ' here, where PowerPoint gives msoTriStateMixed.
            Return r.Format().Bold
        End Get
        Set(ByVal value As MsoTriState)
            r.SetFormat(Sub(f) f.Bold = If(value = MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue))
        End Set
    End Property

    Public ReadOnly Property Color As ColorFormat
        Get
            Return New ColorFormat(Function() r.Format().Color, Sub(v) r.SetFormat(Sub(f) f.Color = v))
        End Get
    End Property
End Class

Public Class ColorFormat
    Private ReadOnly getter As Func(Of Integer)
    Private ReadOnly setter As Action(Of Integer)

    Friend Sub New(ByVal getter As Func(Of Integer), ByVal setter As Action(Of Integer))
        Me.getter = getter
        Me.setter = setter
    End Sub

    Public Property RGB As Integer
        Get
            Return getter()
        End Get
        Set(ByVal value As Integer)
            setter(value)
        End Set
    End Property
End Class

Public Class ActionSetting
    Private ReadOnly r As TextRange

    Friend Sub New(ByVal range As TextRange)
        r = range
    End Sub

    Public ReadOnly Property Hyperlink As Hyperlink
        Get
            Return New Hyperlink(r)
        End Get
    End Property
End Class

Public Class Hyperlink
    Private ReadOnly r As TextRange

    Friend Sub New(ByVal range As TextRange)
        r = range
    End Sub

    Public Property Address As String
        Get
            Return r.Format().Link
        End Get
        Set(ByVal value As String)
            r.SetFormat(Sub(f) f.Link = If(value, ""))
        End Set
    End Property

    Public Sub Delete()
        Address = ""
    End Sub
End Class
