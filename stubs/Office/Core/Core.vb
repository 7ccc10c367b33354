' Stand-in for Microsoft.Office.Core (the Office shared library): the enums the add-ins name and
' the Office file dialog. The dialog shows nothing: it answers with the file that its Chooser
' (the OfficeHost user, or a test) names, or is cancelled when there is none.

Public Enum MsoTriState
    msoFalse = 0
    msoTrue = -1
    msoCTrue = 1
    msoTriStateToggle = -3
    msoTriStateMixed = -2
End Enum

Public Enum MsoShapeType
    msoShapeTypeMixed = -2
    msoAutoShape = 1
    msoChart = 3
    msoComment = 4
    msoGroup = 6
    msoPicture = 13
    msoPlaceholder = 14
    msoTextBox = 17
    msoTable = 19
End Enum

Public Enum MsoFileDialogType
    msoFileDialogOpen = 1
    msoFileDialogSaveAs = 2
End Enum

Public Enum MsoTextOrientation
    msoTextOrientationHorizontal = 1
End Enum

Public Enum MsoAutoShapeType
    msoShapeRectangle = 1
End Enum

Public Enum MsoZOrderCmd
    msoBringToFront = 0
    msoSendToBack = 1
    msoBringForward = 2
    msoSendBackward = 3
End Enum

Public Enum MsoLanguageID
    msoLanguageIDEnglishUS = 1033
    msoLanguageIDEnglishUK = 2057
    msoLanguageIDEnglishCanadian = 4105
    msoLanguageIDFrench = 1036
    msoLanguageIDCanadianFrench = 3084
    msoLanguageIDFrenchLuxembourg = 5132
    msoLanguageIDFrenchMonaco = 6156
    msoLanguageIDFrenchWestIndies = 7180
    msoLanguageIDFrenchReunion = 8204
    msoLanguageIDFrenchCongoDRC = 9228
    msoLanguageIDFrenchSenegal = 10252
    msoLanguageIDFrenchCameroon = 11276
    msoLanguageIDFrenchCotedIvoire = 12300
    msoLanguageIDFrenchMali = 13324
    msoLanguageIDGerman = 1031
    msoLanguageIDGermanAustria = 3079
    msoLanguageIDGermanLuxembourg = 4103
    msoLanguageIDGermanLiechtenstein = 5127
End Enum

Public Class FileDialogFilter
    Public Description As String
    Public Extensions As String
End Class

Public Class FileDialogFilters
    Inherits List(Of FileDialogFilter)
    Public Shadows Sub Add(ByVal description As String, ByVal extensions As String, Optional ByVal position As Object = Nothing)
        MyBase.Add(New FileDialogFilter With {.Description = description, .Extensions = extensions})
    End Sub
End Class

Public Class FileDialogSelectedItems
    Private ReadOnly items As New List(Of String)
    Public ReadOnly Property Count As Integer
        Get
            Return items.Count
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal index As Integer) As String
        Get
            Return items(index - 1)
        End Get
    End Property
    Friend Sub SetItems(ByVal files As IEnumerable(Of String))
        items.Clear()
        items.AddRange(files)
    End Sub
End Class

Public Class FileDialog
    ''' <summary>Who answers the dialog: given the dialog, returns the chosen path, or Nothing or
    ''' "" to cancel. Unset, every dialog is cancelled.</summary>
    Public Shared Chooser As Func(Of FileDialog, String)

    Public ReadOnly DialogType As MsoFileDialogType
    Public Property Title As String = ""
    Public Property AllowMultiSelect As Boolean
    Public ReadOnly Property Filters As New FileDialogFilters
    Public ReadOnly Property SelectedItems As New FileDialogSelectedItems

    Public Sub New(ByVal type As MsoFileDialogType)
        DialogType = type
    End Sub

    ''' <summary>-1 when a file was chosen, 0 when cancelled.</summary>
    Public Function Show() As Integer
        Dim path As String = If(Chooser Is Nothing, Nothing, Chooser(Me))
        If String.IsNullOrEmpty(path) Then
            SelectedItems.SetItems(New String() {})
            Return 0
        End If
        SelectedItems.SetItems(New String() {IO.Path.GetFullPath(path)})
        Return -1
    End Function
End Class
