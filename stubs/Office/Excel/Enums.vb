' Stand-in for Microsoft.Office.Interop.Excel: the Excel enums (and their values) the add-in names.

Public Enum XlSheetVisibility
    xlSheetVisible = -1
    xlSheetHidden = 0
    xlSheetVeryHidden = 2
End Enum

Public Enum XlAxisGroup
    xlPrimary = 1
    xlSecondary = 2
End Enum

Public Enum XlAxisType
    xlCategory = 1
    xlValue = 2
    xlSeriesAxis = 3
End Enum

Public Enum XlColorIndex
    xlColorIndexAutomatic = -4105
    xlColorIndexNone = -4142
End Enum

''' <summary>
''' Only xlA1 is declared here, while Excel's XlReferenceStyle also has xlR1C1, so code naming that
''' member will not build against this stub.
''' </summary>
Public Enum XlReferenceStyle
    xlA1 = 1
End Enum

Public Enum XlChartType
    xlColumnClustered = 51
    xl3DArea = -4098
    xl3DAreaStacked = 78
    xl3DAreaStacked100 = 79
    xl3DBarClustered = 60
    xl3DBarStacked = 61
    xl3DBarStacked100 = 62
    xl3DColumn = -4100
    xl3DColumnClustered = 54
    xl3DColumnStacked = 55
    xl3DColumnStacked100 = 56
    xl3DLine = -4101
    xl3DPie = -4102
    xl3DPieExploded = 70
End Enum

Public Enum XlBordersIndex
    xlDiagonalDown = 5
    xlDiagonalUp = 6
    xlEdgeLeft = 7
    xlEdgeTop = 8
    xlEdgeBottom = 9
    xlEdgeRight = 10
    xlInsideVertical = 11
    xlInsideHorizontal = 12
End Enum

Public Enum XlLineStyle
    xlLineStyleNone = -4142
End Enum

Public Enum XlUnderlineStyle
    xlUnderlineStyleNone = -4142
    xlUnderlineStyleSingle = 2
End Enum

Public Enum XlPictureAppearance
    xlScreen = 1
End Enum

Public Enum XlCopyPictureFormat
    xlPicture = -4147
End Enum

Public Enum XlFileFormat
    xlWorkbookNormal = -4143
    xlOpenXMLWorkbook = 51
    xlOpenXMLWorkbookMacroEnabled = 52
End Enum

Public Enum XlWindowState
    xlMaximized = -4137
    xlMinimized = -4140
    xlNormal = -4143
End Enum

Public Enum XlArrangeStyle
    xlArrangeStyleVertical = -4166
End Enum

Public Enum XlCellType
    xlCellTypeLastCell = 11
End Enum

Public Enum XlLookAt
    xlPart = 2
End Enum

Public Enum XlSearchOrder
    xlByRows = 1
End Enum

Public Enum XlSaveAsAccessMode
    xlNoChange = 1
End Enum
