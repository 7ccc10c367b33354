' Stand-in for Word's enumerations (Microsoft.Office.Interop.Word): the Wd* values the add-in and
' the stand-in use, with Word's numbers.

Public Enum WdUnits
    wdCharacter = 1
    wdWord = 2
    wdSentence = 3
    wdParagraph = 4
    wdLine = 5
    wdStory = 6
    wdSection = 8
    wdCell = 12
End Enum

Public Enum WdCollapseDirection
    wdCollapseEnd = 0
    wdCollapseStart = 1
End Enum

Public Enum WdConstants
    wdUndefined = 9999999
    wdToggle = 9999998
    wdForward = 1073741823
    wdBackward = -1073741823
End Enum

Public Enum WdStatistic
    wdStatisticWords = 0
    wdStatisticLines = 1
    wdStatisticPages = 2
    wdStatisticCharacters = 3
    wdStatisticParagraphs = 4
    wdStatisticCharactersWithSpaces = 5
End Enum

Public Enum WdInformation
    wdActiveEndAdjustedPageNumber = 1
    wdActiveEndSectionNumber = 2
    wdActiveEndPageNumber = 3
    wdNumberOfPagesInDocument = 4
    wdWithInTable = 12
End Enum

Public Enum WdHeaderFooterIndex
    wdHeaderFooterPrimary = 1
    wdHeaderFooterFirstPage = 2
    wdHeaderFooterEvenPages = 3
End Enum

Public Enum WdCursorType
    wdCursorWait = 0
    wdCursorIBeam = 1
    wdCursorNormal = 2
    wdCursorNorthwestArrow = 3
End Enum

Public Enum WdColor
    wdColorAutomatic = -16777216
    wdColorBlack = 0
    wdColorRed = 255
    wdColorGreen = 32768
    wdColorBlue = 16711680
    wdColorYellow = 65535
    wdColorGray25 = 12632256
    wdColorWhite = 16777215
End Enum

Public Enum WdColorIndex
    wdNoHighlight = 0
    wdBlack = 1
    wdBlue = 2
    wdTurquoise = 3
    wdBrightGreen = 4
    wdPink = 5
    wdRed = 6
    wdYellow = 7
    wdGray25 = 16
End Enum

Public Enum WdGoToItem
    wdGoToBookmark = -1
    wdGoToSection = 0
    wdGoToPage = 1
    wdGoToLine = 3
    wdGoToFootnote = 4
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
    wdTextureSolid = 1000
End Enum

Public Enum WdSpecialPane
    wdPaneNone = 0
    wdPaneComments = 15
    wdPaneRevisions = 18
End Enum

Public Enum WdProtectionType
    wdNoProtection = -1
    wdAllowOnlyRevisions = 0
    wdAllowOnlyComments = 1
    wdAllowOnlyFormFields = 2
    wdAllowOnlyReading = 3
End Enum

Public Enum WdLineWidth
    wdLineWidth025pt = 2
    wdLineWidth050pt = 4
    wdLineWidth075pt = 6
    wdLineWidth100pt = 8
    wdLineWidth150pt = 12
End Enum

Public Enum WdLineStyle
    wdLineStyleNone = 0
    wdLineStyleSingle = 1
    wdLineStyleDot = 2
    wdLineStyleDouble = 7
End Enum

Public Enum WdFieldKind
    wdFieldKindNone = 0
    wdFieldKindHot = 1
    wdFieldKindWarm = 2
    wdFieldKindCold = 3
End Enum

Public Enum WdFieldType
    wdFieldEmpty = -1
    wdFieldRef = 3
    wdFieldPage = 33
    wdFieldHyperlink = 88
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
    wdFindAsk = 2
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
    wdDoNotSaveChanges = 0
    wdSaveChanges = -1
    wdPromptToSaveChanges = -2
End Enum

Public Enum WdSaveFormat
    wdFormatDocument = 0
    wdFormatTemplate = 1
    wdFormatText = 2
    wdFormatRTF = 6
    wdFormatXMLDocument = 12
    wdFormatDocumentDefault = 16
End Enum

Public Enum WdSelectionType
    wdSelectionIP = 1
    wdSelectionNormal = 2
End Enum

Public Enum WdInlineShapeType
    wdInlineShapePicture = 3
End Enum

Public Enum WdViewType
    wdNormalView = 1
    wdPrintView = 3
End Enum

Public Enum WdKeyCategory
    wdKeyCategoryNil = -1
    wdKeyCategoryCommand = 1
    wdKeyCategoryMacro = 2
End Enum

Public Enum WdKey
    wdNoKey = 255
    wdKeyShift = 256
    wdKeyControl = 512
    wdKeyAlt = 1024
End Enum
