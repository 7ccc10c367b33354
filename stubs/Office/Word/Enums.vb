' Stand-in for Word's enumerations (Microsoft.Office.Interop.Word): the Wd* values the add-in and
' the stand-in use, with Word's numbers.

Public Enum WdUnits
    ''' <summary>
    ''' Only some of Word's units are defined here; Word's own WdUnits also has members such as
    ''' wdCell, wdRow and wdColumn, which code built against this stub cannot name.
    ''' </summary>
    wdCharacter = 1
    wdWord = 2
    wdSentence = 3
    wdParagraph = 4
    wdLine = 5
    wdStory = 6
    wdSection = 8
End Enum

Public Enum WdCollapseDirection
    wdCollapseEnd = 0
    wdCollapseStart = 1
End Enum

Public Enum WdConstants
    wdUndefined = 9999999
    wdForward = 1073741823
    wdBackward = -1073741823
End Enum

Public Enum WdStatistic
    wdStatisticWords = 0
End Enum

Public Enum WdInformation
    wdActiveEndAdjustedPageNumber = 1
    wdActiveEndPageNumber = 3
    wdWithInTable = 12
End Enum

Public Enum WdHeaderFooterIndex
    wdHeaderFooterPrimary = 1
    wdHeaderFooterFirstPage = 2
    wdHeaderFooterEvenPages = 3
End Enum

Public Enum WdCursorType
    wdCursorNormal = 2
End Enum

Public Enum WdColor
    wdColorAutomatic = -16777216
    wdColorGray25 = 12632256
End Enum

Public Enum WdGoToItem
    wdGoToField = 7
End Enum

Public Enum WdStoryType
    wdMainTextStory = 1
    wdFootnotesStory = 2
    wdEndnotesStory = 3
    wdCommentsStory = 4
    wdTextFrameStory = 5
    wdEvenPagesHeaderStory = 6
    wdPrimaryHeaderStory = 7
    wdEvenPagesFooterStory = 8
    wdPrimaryFooterStory = 9
    wdFirstPageHeaderStory = 10
    wdFirstPageFooterStory = 11
    wdFootnoteSeparatorStory = 12
    wdFootnoteContinuationSeparatorStory = 13
    wdFootnoteContinuationNoticeStory = 14
    wdEndnoteSeparatorStory = 15
    wdEndnoteContinuationSeparatorStory = 16
    wdEndnoteContinuationNoticeStory = 17
End Enum

Public Enum WdTextureIndex
    wdTextureNone = 0
End Enum

Public Enum WdSpecialPane
    wdPaneNone = 0
    wdPaneComments = 15
    wdPaneRevisions = 18
End Enum

Public Enum WdProtectionType
    wdNoProtection = -1
End Enum

Public Enum WdLineWidth
    wdLineWidth025pt = 2
    wdLineWidth050pt = 4
End Enum

Public Enum WdLineStyle
    wdLineStyleNone = 0
    wdLineStyleSingle = 1
    wdLineStyleDouble = 7
End Enum

Public Enum WdFieldKind
    ''' <summary>
    ''' Word also defines wdFieldKindHot = 1 between these two, which this stub leaves out.
    ''' </summary>
    wdFieldKindNone = 0
    wdFieldKindWarm = 2
    wdFieldKindCold = 3
End Enum

Public Enum WdBorderType
    wdBorderTop = -1
    wdBorderLeft = -2
    wdBorderBottom = -3
    wdBorderRight = -4
End Enum

Public Enum WdFindWrap
    wdFindStop = 0
    wdFindContinue = 1
End Enum

Public Enum WdReplace
    wdReplaceNone = 0
    wdReplaceOne = 1
    wdReplaceAll = 2
End Enum

Public Enum WdStyleType
    wdStyleTypeParagraph = 1
    wdStyleTypeCharacter = 2
End Enum

Public Enum WdBuiltinStyle
    wdStyleNormal = -1
    wdStyleFootnoteText = -30
    wdStyleFootnoteReference = -39
    wdStyleDefaultParagraphFont = -66
    wdStyleHyperlink = -86
End Enum

Public Enum WdSaveOptions
    wdSaveChanges = -1
End Enum

Public Enum WdSaveFormat
    wdFormatDocument = 0
    wdFormatTemplate = 1
    wdFormatText = 2
    wdFormatRTF = 6
    wdFormatXMLDocument = 12
    wdFormatDocumentDefault = 16
End Enum
