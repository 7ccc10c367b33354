' Test helpers: Excel with the add-in loaded as OfficeHost loads it, a book made with the host's
' commands, and short ways to read the books and what Fusion received.
Imports AddinExpress.MSO
Imports Microsoft.Office.Interop.Excel

Friend Module XL
    Friend Side As OfficeHost.ExcelSide
    Friend Addin As ADXAddinModule
    Friend Book As String

    ''' <summary>Loads the add-in into a new Excel with one book (book.xlsx in a new folder) made
    ''' by host commands and saved; pair: then opened for translation (Alt+P).</summary>
    Friend Sub Start(ByVal pair As Boolean, ByVal ParamArray commands() As String)
        Fusion.Server.ResetExcel()
        Side = New OfficeHost.ExcelSide()
        Addin = Kit.Start(Side)
        Book = IO.Path.Combine(Kit.TempDir(), "book.xlsx")
        Run("new " & Book)
        For Each c As String In commands
            Run(c)
        Next
        Run("save")
        If pair Then
            Kit.NextFile = Book
            Assert.True(Addin.PressShortcut("Alt+P"))
        End If
    End Sub

    ''' <summary>One OfficeHost command line (host or translator).</summary>
    Friend Sub Run(ByVal line As String)
        Dim sp As Integer = line.IndexOf(" "c)
        Assert.True(Side.Run(If(sp < 0, line, line.Substring(0, sp)), If(sp < 0, "", line.Substring(sp + 1))), line)
    End Sub

    Friend Function Wb(ByVal name As String) As Workbook
        Return Side.App.Workbooks(name)
    End Function

    ''' <summary>Sheet1 of the original (book.xlsx) or of the copy (book_(Fusion).xlsx).</summary>
    Friend Function Ori() As Worksheet
        Return CType(Wb("book.xlsx").Sheets("Sheet1"), Worksheet)
    End Function

    Friend Function Fus() As Worksheet
        Return CType(Wb("book_(Fusion).xlsx").Sheets("Sheet1"), Worksheet)
    End Function

    Friend Function Text(ByVal sheet As Worksheet, ByVal addr As String) As String
        Return CStr(sheet.Range(addr).Text)
    End Function

    ''' <summary>A cell of the copy's hidden FusionRefSheet (A1 = the open element).</summary>
    Friend Function Ref(ByVal addr As String) As String
        Return CStr(CType(Wb("book_(Fusion).xlsx").Sheets("FusionRefSheet"), Worksheet).Range(addr).Text)
    End Function

    Friend Function Calls(ByVal name As String) As List(Of String)
        Return Fusion.Server.Received.Where(Function(r) r.StartsWith(name & "(")).ToList()
    End Function

    Friend Function Shape(ByVal sheet As Worksheet, ByVal name As String) As TextBox
        Return CType(sheet.Shapes.Item(name).DrawingObject, TextBox)
    End Function

    Friend Function Chart(ByVal sheet As Worksheet) As Chart
        Return CType(sheet.ChartObjects(1), ChartObject).Chart
    End Function
End Module
