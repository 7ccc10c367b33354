' Stand-in for Microsoft.Office.Interop.Excel: the Excel application, its workbooks and windows,
' kept in memory. Workbooks are opened from and saved to files in this stand-in's own plain text
' format (Storage.vb), whatever their extension. The active workbook, sheet, cell, chart and the
' selection follow what is activated and selected, as in Excel.
Imports System.IO

Public Class _Application
    ''' <summary>Raised by Workbook.Close before the book closes; Cancel keeps it open.</summary>
    Public Event WorkbookBeforeClose(ByVal Wb As Workbook, ByRef Cancel As Boolean)

    Public ReadOnly Property Workbooks As Workbooks
    Public ReadOnly Property Windows As Windows
    Public ReadOnly Property WorksheetFunction As WorksheetFunction
    Public Property ScreenUpdating As Boolean = True
    Public Property DisplayAlerts As Boolean = True
    Public Property StatusBar As Object = False
    Public ReadOnly Property Version As String = "16.0"
    ''' <summary>What the last Excel copy (Range/TextBox/Chart Copy) put on Excel's clipboard.</summary>
    Friend Clip As Object
    Friend Active As Workbook

    Public Sub New()
        Workbooks = New Workbooks(Me)
        Windows = New Windows(Me, Nothing)
        WorksheetFunction = New WorksheetFunction()
    End Sub

    Public ReadOnly Property ActiveWorkbook As Workbook
        Get
            Return Active
        End Get
    End Property

    Public ReadOnly Property ActiveSheet As Object
        Get
            Return If(Active Is Nothing, Nothing, Active.ActiveSheet)
        End Get
    End Property

    Public ReadOnly Property ActiveCell As Range
        Get
            Dim s As Worksheet = TryCast(ActiveSheet, Worksheet)
            If s Is Nothing OrElse TypeOf s Is Chart Then Return Nothing
            Return s.ActCell
        End Get
    End Property

    Public ReadOnly Property ActiveChart As Chart
        Get
            Dim s As Worksheet = TryCast(ActiveSheet, Worksheet)
            If s Is Nothing Then Return Nothing
            If TypeOf s Is Chart Then Return CType(s, Chart)
            Return If(s.ActChart Is Nothing, Nothing, s.ActChart.Chart)
        End Get
    End Property

    Public ReadOnly Property ActiveWindow As Window
        Get
            Return If(Active Is Nothing, Nothing, Active.Win)
        End Get
    End Property

    Public ReadOnly Property Selection As Object
        Get
            Dim s As Worksheet = TryCast(ActiveSheet, Worksheet)
            If s Is Nothing Then Return Nothing
            If TypeOf s Is Chart Then Return CType(s, Chart).ChartArea
            Return s.Sel
        End Get
    End Property

    Public ReadOnly Property FileDialog(ByVal fileDialogType As Microsoft.Office.Core.MsoFileDialogType) As Microsoft.Office.Core.FileDialog
        Get
            Return New Microsoft.Office.Core.FileDialog(fileDialogType)
        End Get
    End Property

    Public Sub Volatile()
    End Sub

    ''' <summary>Raises WorkbookBeforeClose; True when a handler cancels.</summary>
    Friend Function BeforeClose(ByVal wb As Workbook) As Boolean
        Dim cancel As Boolean = False
        RaiseEvent WorkbookBeforeClose(wb, cancel)
        Return cancel
    End Function

    ''' <summary>An Excel copy: it goes on Excel's clipboard, and the Windows clipboard is cleared
    ''' (Excel's copy replaces it).</summary>
    Friend Function Copied(ByVal what As Object) As Object
        Clip = what
        Storage.ClearClipboard()
        Return True
    End Function
End Class

''' <summary>What Excel's collections share: Count, and For Each over a copy of the items (so
''' they may change meanwhile).</summary>
Public MustInherit Class Items(Of T)
    Implements IEnumerable
    Friend MustOverride Function All() As List(Of T)

    Public ReadOnly Property Count As Integer
        Get
            Return All().Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return All().ToList().GetEnumerator()
    End Function
End Class

Friend Module Lookup
    ''' <summary>Item(Index) of a collection: by name (any case) or by number from 1.</summary>
    Friend Function Pick(Of T)(ByVal items As IList(Of T), ByVal Index As Object, ByVal name As Func(Of T, String),
                               Optional ByVal missing As String = "Subscript out of range: ") As T
        If Not TypeOf Index Is String Then Return items(CInt(Index) - 1)
        Dim found = items.FirstOrDefault(Function(x) String.Equals(name(x), CStr(Index), StringComparison.OrdinalIgnoreCase))
        ' A missing sheet, book or window is Excel's error 9 (subscript out of range).
        If found Is Nothing AndAlso missing.StartsWith("Subscript") Then Throw New IndexOutOfRangeException(missing & CStr(Index))
        If found Is Nothing Then Throw New ArgumentException(missing & CStr(Index))
        Return found
    End Function
End Module

''' <summary>The application object the host creates.</summary>
Public Class Application
    Inherits _Application
End Class

Public Class WorksheetFunction
    ''' <summary>Number of non-empty cells in the ranges (or non-empty values).</summary>
    Public Function CountA(ByVal ParamArray args() As Object) As Double
        Dim n As Double = 0
        For Each a As Object In args
            If TypeOf a Is Range Then
                n += CType(a, Range).Filled().Count()
            ElseIf a IsNot Nothing AndAlso Not (TypeOf a Is String AndAlso CStr(a) = "") Then
                n += 1
            End If
        Next
        Return n
    End Function

    Private Shared Function Val1(ByVal a As Object) As Object
        If TypeOf a Is Range Then Return CType(a, Range).Value
        Return a
    End Function
    Public Function IsText(ByVal Arg1 As Object) As Boolean
        Return TypeOf Val1(Arg1) Is String
    End Function
    Public Function IsLogical(ByVal Arg1 As Object) As Boolean
        Return TypeOf Val1(Arg1) Is Boolean
    End Function
    Public Function IsErr(ByVal Arg1 As Object) As Boolean
        Return TypeOf Val1(Arg1) Is ErrObject OrElse TypeOf Val1(Arg1) Is Exception
    End Function
End Class

Public Class Workbooks
    Inherits Items(Of Workbook)
    Private ReadOnly app As _Application
    Friend ReadOnly List As New List(Of Workbook)

    Friend Overrides Function All() As List(Of Workbook)
        Return List
    End Function

    Friend Sub New(ByVal app As _Application)
        Me.app = app
    End Sub

    Default Public ReadOnly Property Item(ByVal Index As Object) As Workbook
        Get
            Return Pick(List, Index, Function(w) w.Name)
        End Get
    End Property

    ''' <summary>Opens the book saved at that path (or returns it when it is open) and activates it.</summary>
    Public Function Open(ByVal Filename As String) As Workbook
        Dim full As String = Path.GetFullPath(Filename)
        Dim b As Workbook = List.FirstOrDefault(Function(w) String.Equals(w.FullName, full, StringComparison.OrdinalIgnoreCase))
        If b Is Nothing Then
            If Not File.Exists(full) Then Throw New FileNotFoundException("'" & Filename & "' could not be found.", full)
            b = New Workbook(app, full)
            Storage.Load(b, full)
            List.Add(b)
        End If
        b.Activate()
        Return b
    End Function

    ''' <summary>A new book with one sheet, not saved yet; it becomes active.</summary>
    Public Function Add() As Workbook
        Dim b As New Workbook(app, Nothing)
        b.Worksheets.Add()
        List.Add(b)
        b.Activate()
        Return b
    End Function
End Class

Public Class Workbook
    Friend ReadOnly App As _Application
    Friend FilePath As String
    Friend ReadOnly Items As New List(Of Worksheet)
    Friend ActSheet As Worksheet
    Friend ReadOnly Win As Window

    Friend Sub New(ByVal app As _Application, ByVal path As String)
        Me.App = app
        FilePath = path
        Win = New Window()
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return IO.Path.GetFileName(FilePath)
        End Get
    End Property
    Public ReadOnly Property FullName As String
        Get
            Return FilePath
        End Get
    End Property
    Public ReadOnly Property Sheets As Sheets
        Get
            Return New Sheets(Me, 0)
        End Get
    End Property
    Public ReadOnly Property Worksheets As Sheets
        Get
            Return New Sheets(Me, 1)
        End Get
    End Property
    Public ReadOnly Property Charts As Sheets
        Get
            Return New Sheets(Me, 2)
        End Get
    End Property
    Public ReadOnly Property Windows As Windows
        Get
            Return New Windows(App, Me)
        End Get
    End Property
    Public ReadOnly Property ActiveSheet As Object
        Get
            Return ActSheet
        End Get
    End Property

    Public ReadOnly Property FileFormat As XlFileFormat
        Get
            Select Case IO.Path.GetExtension(FullName).ToLowerInvariant()
                Case ".xlsx" : Return XlFileFormat.xlOpenXMLWorkbook
                Case ".xlsm" : Return XlFileFormat.xlOpenXMLWorkbookMacroEnabled
                Case Else : Return XlFileFormat.xlWorkbookNormal
            End Select
        End Get
    End Property

    Public Sub Activate()
        App.Active = Me
    End Sub

    Public Sub Save()
        Storage.Save(Me, FilePath)
    End Sub

    ''' <summary>Writes the book to that file, which becomes its name once written.</summary>
    Public Sub SaveAs(ByVal Filename As Object, Optional ByVal FileFormat As Object = Nothing,
                      Optional ByVal Password As Object = Nothing, Optional ByVal WriteResPassword As Object = Nothing,
                      Optional ByVal ReadOnlyRecommended As Object = Nothing, Optional ByVal CreateBackup As Object = Nothing,
                      Optional ByVal AccessMode As XlSaveAsAccessMode = XlSaveAsAccessMode.xlNoChange)
        Dim full As String = IO.Path.GetFullPath(CStr(Filename))
        Storage.Save(Me, full)
        FilePath = full
    End Sub

    ''' <summary>Writes a copy to that file; the open book keeps its name.</summary>
    Public Sub SaveCopyAs(ByVal Filename As String)
        Storage.Save(Me, IO.Path.GetFullPath(Filename))
    End Sub

    ''' <summary>Closes the book (WorkbookBeforeClose first), saving it when SaveChanges is True.</summary>
    Public Sub Close(ByVal SaveChanges As Object)
        If Not App.Workbooks.List.Contains(Me) Then Return
        If App.BeforeClose(Me) Then Return
        If CBool(SaveChanges) Then Save()
        App.Workbooks.List.Remove(Me)
        If App.Active Is Me Then App.Active = App.Workbooks.List.LastOrDefault()
    End Sub

    Public Function ExclusiveAccess() As Boolean
        Return True
    End Function

    ''' <summary>The sheet of that name in this book, or Nothing.</summary>
    Friend Function Find(ByVal name As String) As Worksheet
        Return Items.FirstOrDefault(Function(s) String.Equals(s.SheetName, name, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>After the active sheet was hidden or deleted: the nearest visible sheet.</summary>
    Friend Sub ActivateNeighbour(ByVal gone As Worksheet)
        If ActSheet IsNot gone Then Return
        Dim vis = Items.Where(Function(s) s IsNot gone AndAlso s.Visible = XlSheetVisibility.xlSheetVisible).ToList()
        ActSheet = If(vis.LastOrDefault(Function(s) Items.IndexOf(s) < Items.IndexOf(gone)), vis.FirstOrDefault())
    End Sub
End Class

''' <summary>A book's sheets: all (kind 0), worksheets only (1) or chart sheets only (2).</summary>
Public Class Sheets
    Inherits Items(Of Worksheet)
    Private ReadOnly book As Workbook
    Private ReadOnly kind As Integer

    Friend Sub New(ByVal book As Workbook, ByVal kind As Integer)
        Me.book = book
        Me.kind = kind
    End Sub

    Friend Overrides Function All() As List(Of Worksheet)
        Return book.Items.Where(Function(s) kind = 0 OrElse (kind = 2) = (TypeOf s Is Chart)).ToList()
    End Function

    Default Public ReadOnly Property Item(ByVal Index As Object) As Object
        Get
            Return Pick(All(), Index, Function(w) w.SheetName)
        End Get
    End Property

    ''' <summary>A new sheet (a chart sheet in Charts), placed after After, or before the active
    ''' sheet; it becomes the active sheet.</summary>
    Public Function Add(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing) As Object
        Dim s As Worksheet = If(kind = 2, New Chart(book, Nothing), New Worksheet(book))
        Dim prefix As String = If(kind = 2, "Chart", "Sheet")
        Dim n As Integer = 1
        While book.Find(prefix & n) IsNot Nothing
            n += 1
        End While
        s.SheetName = prefix & n
        Dim at As Integer
        If After IsNot Nothing Then
            at = book.Items.IndexOf(CType(After, Worksheet)) + 1
        ElseIf book.ActSheet IsNot Nothing Then
            at = book.Items.IndexOf(book.ActSheet)
        Else
            at = book.Items.Count
        End If
        book.Items.Insert(at, s)
        book.ActSheet = s
        Return s
    End Function
End Class

''' <summary>The windows of all open books, or of one book.</summary>
Public Class Windows
    Private ReadOnly app As _Application
    Private ReadOnly book As Workbook

    Friend Sub New(ByVal app As _Application, ByVal book As Workbook)
        Me.app = app
        Me.book = book
    End Sub

    Private Function Books() As List(Of Workbook)
        If book IsNot Nothing Then Return New List(Of Workbook) From {book}
        Return app.Workbooks.List
    End Function

    ''' <summary>Windows(n), or Windows(book name).</summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As Window
        Get
            Return Pick(Books(), Index, Function(b) b.Name).Win
        End Get
    End Property

    ''' <summary>Arranges the windows that are not minimized: they become normal windows side by side.</summary>
    Public Function Arrange(ByVal ArrangeStyle As XlArrangeStyle) As Object
        For Each b In Books()
            If b.Win.WindowState <> XlWindowState.xlMinimized Then b.Win.WindowState = XlWindowState.xlNormal
        Next
        Return Nothing
    End Function
End Class

Public Class Window
    Public Property WindowState As XlWindowState = XlWindowState.xlNormal
    Public Property ScrollRow As Integer = 1
    Public Property ScrollColumn As Integer = 1
End Class
