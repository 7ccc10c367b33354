' Tag protection: keys on a tag are refused while protection is on, pass when it is off.
Imports Word = Microsoft.Office.Interop.Word
Imports System.Windows.Forms

Public Class ProtectionTests
    Private app As Word.Application
    Private Const Tagged As String = "{0>He was tired.<}100{>Il était fatigué.<0}"

    ''' <summary>Starts Word on P2 with its second sentence pretranslated (tags in the tag style).</summary>
    Private Function StartTagged() As AddinExpress.MSO.ADXAddinModule
        ' As in a new Word process: startup turns protection on from the flag as it finds it.
        FusionWordAddin.Protection.ProtectionOn = False
        Dim m = StartWord(app, 0, P2)
        Fusion.Server.Store("He was tired.", "Il était fatigué.")
        m.PressShortcut("Alt+Q")
        Assert.Equal("Mr. Smith came home. " & Tagged & vbCr, Text(app))
        Return m
    End Function

    Private Function Key(ByVal m As AddinExpress.MSO.ADXAddinModule, ByVal start As Integer, ByVal [end] As Integer, ByVal vk As Integer, Optional ByVal ctrl As Boolean = False) As Boolean
        app.Selection.SetRange(start, [end])
        Return m.KeyDown(vk, ctrl, False, False)
    End Function

    <Fact> Public Sub KeysOnTagsRefusedWhileOn_PassWhenOff()
        Dim m = StartTagged()
        Dim closeEnd As Integer = 21 + Tagged.Length
        Assert.True(FusionWordAddin.Protection.ProtectionOn)
        Assert.True(Key(m, closeEnd, closeEnd, 8))
        Assert.True(Key(m, 21, 21, 46))
        Assert.True(Key(m, 30, 40, Keys.X, True))
        Assert.True(Key(m, closeEnd - 1, closeEnd - 1, Keys.V, True))
        Assert.Equal("Mr. Smith came home. " & Tagged & vbCr, Text(app))
        Assert.Equal("Protected Tag Delimiter! (Use Ctrl+Alt+F12 to toggle protection on/off)", app.StatusBar)
        m.PressShortcut("Ctrl+Alt+F12")
        Assert.False(FusionWordAddin.Protection.ProtectionOn)
        Assert.False(Key(m, closeEnd, closeEnd, 8))
        Assert.False(Key(m, 21, 21, 46))
        Assert.False(Key(m, 30, 40, Keys.X, True))
        m.PressShortcut("Ctrl+Alt+F12")
        Assert.True(FusionWordAddin.Protection.ProtectionOn)
        ' The paragraph marks around the open segment's tags are refused too.
        app.Selection.SetRange(0, 0)
        m.PressShortcut("Ctrl+Alt+Home")
        Dim t As Integer = app.Selection.Start
        Assert.True(Key(m, t, t, 8))
        app.Selection.TypeText("M. Smith.")
        Assert.True(Key(m, t + 9, t + 9, 46))
        m.PressShortcut("Alt+End")
        Assert.Equal("{0>Mr. Smith came home.<}0{>M. Smith.<0} " & Tagged & vbCr, Text(app))
    End Sub

    <Fact> Public Sub ProtectionOn_KeysOffTagsPass_BackspaceDoneByAddin()
        Dim m = StartTagged()
        Assert.False(Key(m, 20, 20, 46))
        Assert.False(Key(m, 0, 3, Keys.X, True))
        Assert.False(Key(m, 5, 5, Keys.V, True))
        Assert.False(Key(m, 5, 5, Keys.C, True))
        Assert.True(Key(m, 3, 3, 8))
        Assert.StartsWith("Mr Smith came home. {0>", Text(app))
    End Sub
End Class
