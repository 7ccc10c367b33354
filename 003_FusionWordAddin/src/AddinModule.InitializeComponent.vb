Imports System.ComponentModel
Imports AddinExpress.Forms
Imports AddinExpress.MSO
Imports AddinExpress.MSO.ADXAddinModule
Imports AddinExpress.MSO.ADXEventsBase
Imports System.Runtime.InteropServices.Marshal

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

#Region " Component Designer generated code "
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AddinModule))
        Me.cbFusionBar = New AddinExpress.MSO.ADXCommandBar(Me.components)
        Me.cbbOpen = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.cbbOpenGet = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbGetTranslation = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbRestoreSource = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbCopySource = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbExpand = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbShrink = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbCSNG = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbCSPG = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbClose = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbCS = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbFuzzy = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbSearchText = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbNewTranslation = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbCleanUp = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbCompanion = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbProfileOptions = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbFusionMenu = New AddinExpress.MSO.ADXCommandBarPopup(Me.components)
        Me.mbOpen = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbOpenGet = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbGetTranslation = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.smCopyAndRestore = New AddinExpress.MSO.ADXCommandBarPopup(Me.components)
        Me.mbRestoreSource = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbCopySource = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbCopyField = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbCopyHyperlink = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbCopyObject = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.smSegment = New AddinExpress.MSO.ADXCommandBarPopup(Me.components)
        Me.mbExpand = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbShrink = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbNextSegment = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbPrevSegment = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbClose = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbCloseSave = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbSearchText = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.smReview = New AddinExpress.MSO.ADXCommandBarPopup(Me.components)
        Me.mbCSNG_Review = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbCSPG_Review = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbClose_Review = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbCS_Review = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbOpenNextForReview = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbNewTranslation = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbFuzzy = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.smMore = New AddinExpress.MSO.ADXCommandBarPopup(Me.components)
        Me.mbCSN = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbCNG = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbCN = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbCSP = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbCPG = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbCP = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.smGuard = New AddinExpress.MSO.ADXCommandBarPopup(Me.components)
        Me.mbGuard = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbUnguard = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbUnguardAll = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.smView = New AddinExpress.MSO.ADXCommandBarPopup(Me.components)
        Me.mbViewFusion = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbCompanion = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbProfileOptions = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.smTools = New AddinExpress.MSO.ADXCommandBarPopup(Me.components)
        Me.mbAnalyse = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbPretranslate = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbQuickPretranslate = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbCleanup = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbWordCount = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.smMisc = New AddinExpress.MSO.ADXCommandBarPopup(Me.components)
        Me.mbFixDocument = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbToggleProtection = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbShortcuts = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.rtFusion = New AddinExpress.MSO.ADXRibbonTab(Me.components)
        Me.rgCommon = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbCSNG = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.ImageList32x32 = New System.Windows.Forms.ImageList(Me.components)
        Me.mbCSPG = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxRibbonSeparator1 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
        Me.rbCS = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxRibbonSeparator2 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
        Me.rbResore = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxRibbonSeparator3 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
        Me.rbNewTranslation = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxRibbonSeparator4 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
        Me.rbSearch = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rmCommonMore = New AddinExpress.MSO.ADXRibbonMenu(Me.components)
        Me.rbOpen = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbOpenGet = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbGetNextResult = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbClose = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxRibbonMenuSeparator1 = New AddinExpress.MSO.ADXRibbonMenuSeparator(Me.components)
        Me.rbCSN = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbCNG = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbCN = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxRibbonMenuSeparator2 = New AddinExpress.MSO.ADXRibbonMenuSeparator(Me.components)
        Me.rbCSP = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbCPG = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbCP = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxRibbonMenuSeparator4 = New AddinExpress.MSO.ADXRibbonMenuSeparator(Me.components)
        Me.rbTranslateFuzzy = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rgSegment = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbExpand = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbShrink = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rgCopy = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbCopySource = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rmCopyMore = New AddinExpress.MSO.ADXRibbonMenu(Me.components)
        Me.rbCopyHyperlink = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbCopyImage = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbCopyField = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rgReview = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbCSNG_Review = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbOpenNextReview = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rmReviewMore = New AddinExpress.MSO.ADXRibbonMenu(Me.components)
        Me.rbCSPG_Review = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbClose_Review = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbCS_Review = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rgGuard = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbGuard = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbUnguard = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbUnguardAll = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rgTools = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbCleanup = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rmToolsMore = New AddinExpress.MSO.ADXRibbonMenu(Me.components)
        Me.rbAnalyyse = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbPretranslate = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbQuickPretranslate = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxRibbonMenuSeparator3 = New AddinExpress.MSO.ADXRibbonMenuSeparator(Me.components)
        Me.rbWordCount = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rgView = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbCompanion = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbProfileOptions = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbFusion = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rgMisc = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbFixDoc = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbToggleProtection = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbShortcuts = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxRibbonButton1 = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.ALT_DOWN = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_UP = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.CTL_ALT_HOME = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_HOME = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.SHIFT_ALT_END = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_END = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.CTRL_ALT_H = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_MULTIPLY = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_SHIFT_N = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_DELETE = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_INSERT = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_SHIFT_L = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_SHIFT_H = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_SHIFT_Y = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_ADD = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_SUBTRACT = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_SHIFT_O = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.CTRL_ALT_F12 = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_Q = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.CTRL_ALT_DOWN = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.CTRL_ALT_UP = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_G = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_U = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_SHIFT_DOWN = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_SHIFT_UP = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_C = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_M = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_R = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_1 = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_2 = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_3 = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_4 = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_5 = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_6 = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_7 = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_8 = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_9 = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.mmFusion = New AddinExpress.MSO.ADXMainMenu(Me.components)
        Me.adxWordEvents = New AddinExpress.MSO.ADXWordAppEvents(Me.components)
        'cbFusionBar
        resources.ApplyResources(Me.cbFusionBar, "cbFusionBar")
        Me.cbFusionBar.CommandBarTag = "2bbb5155-90ca-4769-8bc1-5792640c39a4"
        Me.cbFusionBar.Controls.Add(Me.cbbOpen)
        Me.cbFusionBar.Controls.Add(Me.cbbOpenGet)
        Me.cbFusionBar.Controls.Add(Me.cbbGetTranslation)
        Me.cbFusionBar.Controls.Add(Me.cbbRestoreSource)
        Me.cbFusionBar.Controls.Add(Me.cbbCopySource)
        Me.cbFusionBar.Controls.Add(Me.cbbExpand)
        Me.cbFusionBar.Controls.Add(Me.cbbShrink)
        Me.cbFusionBar.Controls.Add(Me.cbbCSNG)
        Me.cbFusionBar.Controls.Add(Me.cbbCSPG)
        Me.cbFusionBar.Controls.Add(Me.cbbClose)
        Me.cbFusionBar.Controls.Add(Me.cbbCS)
        Me.cbFusionBar.Controls.Add(Me.cbbFuzzy)
        Me.cbFusionBar.Controls.Add(Me.cbbSearchText)
        Me.cbFusionBar.Controls.Add(Me.cbbNewTranslation)
        Me.cbFusionBar.Controls.Add(Me.cbbCleanUp)
        Me.cbFusionBar.Controls.Add(Me.cbbCompanion)
        Me.cbFusionBar.Controls.Add(Me.cbbProfileOptions)
        Me.cbFusionBar.Protection = AddinExpress.MSO.ADXMsoBarProtection.msoBarNoCustomize
        Me.cbFusionBar.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        Me.cbFusionBar.Temporary = True
        Me.cbFusionBar.UpdateCounter = 30
        'cbbOpen
        resources.ApplyResources(Me.cbbOpen, "cbbOpen")
        Me.cbbOpen.ControlTag = "caa09e93-74fb-4675-99d6-77224a306959"
        Me.cbbOpen.Image = 9
        Me.cbbOpen.ImageList = Me.ImageList1
        Me.cbbOpen.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbOpen.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbOpen.Temporary = True
        Me.cbbOpen.UpdateCounter = 11
        'ImageList1
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "AddAsNewTranslation.bmp")
        Me.ImageList1.Images.SetKeyName(1, "Analyse.bmp")
        Me.ImageList1.Images.SetKeyName(2, "Cleanup.bmp")
        Me.ImageList1.Images.SetKeyName(3, "CloseSegment.bmp")
        Me.ImageList1.Images.SetKeyName(4, "CloseSegmentNoSave.bmp")
        Me.ImageList1.Images.SetKeyName(5, "CopySource.bmp")
        Me.ImageList1.Images.SetKeyName(6, "ExpandSegment.bmp")
        Me.ImageList1.Images.SetKeyName(7, "NextSegment.bmp")
        Me.ImageList1.Images.SetKeyName(8, "OpenSegment.bmp")
        Me.ImageList1.Images.SetKeyName(9, "OpenSegmentNoGet.bmp")
        Me.ImageList1.Images.SetKeyName(10, "options.bmp")
        Me.ImageList1.Images.SetKeyName(11, "Pretranslate.bmp")
        Me.ImageList1.Images.SetKeyName(12, "PreviousSegment.bmp")
        Me.ImageList1.Images.SetKeyName(13, "ReduceSegment.bmp")
        Me.ImageList1.Images.SetKeyName(14, "RestoreSegment.bmp")
        Me.ImageList1.Images.SetKeyName(15, "WordCount.bmp")
        Me.ImageList1.Images.SetKeyName(16, "SegmentSearch.bmp")
        Me.ImageList1.Images.SetKeyName(17, "TranslateToFuzzy3.bmp")
        Me.ImageList1.Images.SetKeyName(18, "OpenNextForReview.bmp")
        Me.ImageList1.Images.SetKeyName(19, "CS_Review.bmp")
        Me.ImageList1.Images.SetKeyName(20, "Close_Review.bmp")
        Me.ImageList1.Images.SetKeyName(21, "CSPG_Review.bmp")
        Me.ImageList1.Images.SetKeyName(22, "CSNG_Review.bmp")
        Me.ImageList1.Images.SetKeyName(23, "UnguardAll.bmp")
        Me.ImageList1.Images.SetKeyName(24, "Unguard.bmp")
        Me.ImageList1.Images.SetKeyName(25, "Guard.bmp")
        Me.ImageList1.Images.SetKeyName(26, "enableShortcuts.bmp")
        Me.ImageList1.Images.SetKeyName(27, "ToggleTagProtection.bmp")
        Me.ImageList1.Images.SetKeyName(28, "QuickPretranslate.bmp")
        Me.ImageList1.Images.SetKeyName(29, "GetTranslation.bmp")
        Me.ImageList1.Images.SetKeyName(30, "Companion.bmp")
        Me.ImageList1.Images.SetKeyName(31, "OpenPresentation.bmp")
        'cbbOpenGet
        resources.ApplyResources(Me.cbbOpenGet, "cbbOpenGet")
        Me.cbbOpenGet.ControlTag = "783258b1-7b35-4fb9-9026-fa3b5173b763"
        Me.cbbOpenGet.Image = 8
        Me.cbbOpenGet.ImageList = Me.ImageList1
        Me.cbbOpenGet.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbOpenGet.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbOpenGet.Temporary = True
        Me.cbbOpenGet.UpdateCounter = 11
        'cbbGetTranslation
        resources.ApplyResources(Me.cbbGetTranslation, "cbbGetTranslation")
        Me.cbbGetTranslation.ControlTag = "8974226f-88c9-4a38-9dab-ff44ccd332e5"
        Me.cbbGetTranslation.Image = 29
        Me.cbbGetTranslation.ImageList = Me.ImageList1
        Me.cbbGetTranslation.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbGetTranslation.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbGetTranslation.Temporary = True
        Me.cbbGetTranslation.UpdateCounter = 14
        'cbbRestoreSource
        Me.cbbRestoreSource.BeginGroup = True
        resources.ApplyResources(Me.cbbRestoreSource, "cbbRestoreSource")
        Me.cbbRestoreSource.ControlTag = "84657b2e-fc7e-45cc-859a-f0df6df7c782"
        Me.cbbRestoreSource.Image = 14
        Me.cbbRestoreSource.ImageList = Me.ImageList1
        Me.cbbRestoreSource.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbRestoreSource.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbRestoreSource.Temporary = True
        Me.cbbRestoreSource.UpdateCounter = 11
        'cbbCopySource
        resources.ApplyResources(Me.cbbCopySource, "cbbCopySource")
        Me.cbbCopySource.ControlTag = "5ddf1b09-8f6c-4a95-807d-e54281caa661"
        Me.cbbCopySource.Image = 5
        Me.cbbCopySource.ImageList = Me.ImageList1
        Me.cbbCopySource.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbCopySource.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbCopySource.Temporary = True
        Me.cbbCopySource.UpdateCounter = 10
        'cbbExpand
        Me.cbbExpand.BeginGroup = True
        resources.ApplyResources(Me.cbbExpand, "cbbExpand")
        Me.cbbExpand.ControlTag = "27885c1f-6204-48df-a770-88b2b6664742"
        Me.cbbExpand.Image = 6
        Me.cbbExpand.ImageList = Me.ImageList1
        Me.cbbExpand.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbExpand.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbExpand.Temporary = True
        Me.cbbExpand.UpdateCounter = 11
        'cbbShrink
        resources.ApplyResources(Me.cbbShrink, "cbbShrink")
        Me.cbbShrink.ControlTag = "b17b9570-5383-4375-bc1d-af9727c83d87"
        Me.cbbShrink.Image = 13
        Me.cbbShrink.ImageList = Me.ImageList1
        Me.cbbShrink.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbShrink.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbShrink.Temporary = True
        Me.cbbShrink.UpdateCounter = 10
        'cbbCSNG
        Me.cbbCSNG.BeginGroup = True
        resources.ApplyResources(Me.cbbCSNG, "cbbCSNG")
        Me.cbbCSNG.ControlTag = "581146ad-e7af-49a4-9534-8bc20d7f456d"
        Me.cbbCSNG.Image = 7
        Me.cbbCSNG.ImageList = Me.ImageList1
        Me.cbbCSNG.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbCSNG.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbCSNG.Temporary = True
        Me.cbbCSNG.UpdateCounter = 12
        'cbbCSPG
        resources.ApplyResources(Me.cbbCSPG, "cbbCSPG")
        Me.cbbCSPG.ControlTag = "b240ddc5-c726-4f3f-8dd0-c45b378c3f7c"
        Me.cbbCSPG.Image = 12
        Me.cbbCSPG.ImageList = Me.ImageList1
        Me.cbbCSPG.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbCSPG.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbCSPG.Temporary = True
        Me.cbbCSPG.UpdateCounter = 10
        'cbbClose
        Me.cbbClose.BeginGroup = True
        resources.ApplyResources(Me.cbbClose, "cbbClose")
        Me.cbbClose.ControlTag = "51875632-9689-44cb-8c6e-e23fe4d16cdb"
        Me.cbbClose.Image = 4
        Me.cbbClose.ImageList = Me.ImageList1
        Me.cbbClose.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbClose.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbClose.Temporary = True
        Me.cbbClose.UpdateCounter = 11
        'cbbCS
        resources.ApplyResources(Me.cbbCS, "cbbCS")
        Me.cbbCS.ControlTag = "d15650e5-8224-4d2f-b527-e38f7d4701b2"
        Me.cbbCS.Image = 3
        Me.cbbCS.ImageList = Me.ImageList1
        Me.cbbCS.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbCS.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbCS.Temporary = True
        Me.cbbCS.UpdateCounter = 11
        'cbbFuzzy
        Me.cbbFuzzy.BeginGroup = True
        resources.ApplyResources(Me.cbbFuzzy, "cbbFuzzy")
        Me.cbbFuzzy.ControlTag = "b2c9bc27-8475-49fb-aef0-fe2caf6c3156"
        Me.cbbFuzzy.Image = 17
        Me.cbbFuzzy.ImageList = Me.ImageList1
        Me.cbbFuzzy.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbFuzzy.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbFuzzy.Temporary = True
        Me.cbbFuzzy.UpdateCounter = 11
        'cbbSearchText
        resources.ApplyResources(Me.cbbSearchText, "cbbSearchText")
        Me.cbbSearchText.ControlTag = "c9edda06-ec7f-45cc-853e-685cb796728f"
        Me.cbbSearchText.Image = 16
        Me.cbbSearchText.ImageList = Me.ImageList1
        Me.cbbSearchText.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbSearchText.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbSearchText.Temporary = True
        Me.cbbSearchText.UpdateCounter = 12
        'cbbNewTranslation
        Me.cbbNewTranslation.BeginGroup = True
        resources.ApplyResources(Me.cbbNewTranslation, "cbbNewTranslation")
        Me.cbbNewTranslation.ControlTag = "e78d2078-5152-4570-bb9f-d36bd927cb1a"
        Me.cbbNewTranslation.Image = 0
        Me.cbbNewTranslation.ImageList = Me.ImageList1
        Me.cbbNewTranslation.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbNewTranslation.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbNewTranslation.Temporary = True
        Me.cbbNewTranslation.UpdateCounter = 10
        'cbbCleanUp
        Me.cbbCleanUp.BeginGroup = True
        resources.ApplyResources(Me.cbbCleanUp, "cbbCleanUp")
        Me.cbbCleanUp.ControlTag = "0b6a4e66-f161-4fe0-87f6-804a946d1782"
        Me.cbbCleanUp.Image = 2
        Me.cbbCleanUp.ImageList = Me.ImageList1
        Me.cbbCleanUp.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbCleanUp.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbCleanUp.Temporary = True
        Me.cbbCleanUp.UpdateCounter = 10
        'cbbCompanion
        Me.cbbCompanion.BeginGroup = True
        resources.ApplyResources(Me.cbbCompanion, "cbbCompanion")
        Me.cbbCompanion.ControlTag = "b673beda-680b-445b-a720-0b24976f16f8"
        Me.cbbCompanion.Image = 30
        Me.cbbCompanion.ImageList = Me.ImageList1
        Me.cbbCompanion.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.cbbCompanion.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbCompanion.Temporary = True
        Me.cbbCompanion.UpdateCounter = 10
        'cbbProfileOptions
        resources.ApplyResources(Me.cbbProfileOptions, "cbbProfileOptions")
        Me.cbbProfileOptions.ControlTag = "737ce0ab-0bd5-428c-b669-ad4552e9e9aa"
        Me.cbbProfileOptions.Image = 10
        Me.cbbProfileOptions.ImageList = Me.ImageList1
        Me.cbbProfileOptions.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbProfileOptions.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbProfileOptions.Temporary = True
        Me.cbbProfileOptions.UpdateCounter = 9
        'cbFusionMenu
        resources.ApplyResources(Me.cbFusionMenu, "cbFusionMenu")
        Me.cbFusionMenu.Controls.Add(Me.mbOpen)
        Me.cbFusionMenu.Controls.Add(Me.mbOpenGet)
        Me.cbFusionMenu.Controls.Add(Me.mbGetTranslation)
        Me.cbFusionMenu.Controls.Add(Me.smCopyAndRestore)
        Me.cbFusionMenu.Controls.Add(Me.smSegment)
        Me.cbFusionMenu.Controls.Add(Me.mbNextSegment)
        Me.cbFusionMenu.Controls.Add(Me.mbPrevSegment)
        Me.cbFusionMenu.Controls.Add(Me.mbClose)
        Me.cbFusionMenu.Controls.Add(Me.mbCloseSave)
        Me.cbFusionMenu.Controls.Add(Me.mbSearchText)
        Me.cbFusionMenu.Controls.Add(Me.smReview)
        Me.cbFusionMenu.Controls.Add(Me.mbNewTranslation)
        Me.cbFusionMenu.Controls.Add(Me.mbFuzzy)
        Me.cbFusionMenu.Controls.Add(Me.smMore)
        Me.cbFusionMenu.Controls.Add(Me.smGuard)
        Me.cbFusionMenu.Controls.Add(Me.smView)
        Me.cbFusionMenu.Controls.Add(Me.smTools)
        Me.cbFusionMenu.Controls.Add(Me.smMisc)
        Me.cbFusionMenu.ControlTag = "3af1d052-d2f6-4a71-b7c8-207f7e45754e"
        Me.cbFusionMenu.OlExplorerItemTypes = AddinExpress.MSO.ADXOlExplorerItemTypes.olNone
        Me.cbFusionMenu.OlInspectorItemTypes = AddinExpress.MSO.ADXOlInspectorItemTypes.olNone
        Me.cbFusionMenu.Temporary = True
        Me.cbFusionMenu.UpdateCounter = 4
        'mbOpen
        resources.ApplyResources(Me.mbOpen, "mbOpen")
        Me.mbOpen.ControlTag = "4e35d888-ee5c-428b-9581-a75d6dbbb29e"
        Me.mbOpen.Image = 9
        Me.mbOpen.ImageList = Me.ImageList1
        Me.mbOpen.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbOpen.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbOpen.Temporary = True
        Me.mbOpen.UpdateCounter = 15
        'mbOpenGet
        resources.ApplyResources(Me.mbOpenGet, "mbOpenGet")
        Me.mbOpenGet.ControlTag = "622ce6cd-1a74-472a-91cd-f0d8c1bd9643"
        Me.mbOpenGet.Image = 8
        Me.mbOpenGet.ImageList = Me.ImageList1
        Me.mbOpenGet.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbOpenGet.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbOpenGet.Temporary = True
        Me.mbOpenGet.UpdateCounter = 15
        'mbGetTranslation
        resources.ApplyResources(Me.mbGetTranslation, "mbGetTranslation")
        Me.mbGetTranslation.ControlTag = "aeb88f0e-3607-4768-9447-962691860006"
        Me.mbGetTranslation.Image = 29
        Me.mbGetTranslation.ImageList = Me.ImageList1
        Me.mbGetTranslation.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbGetTranslation.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbGetTranslation.Temporary = True
        Me.mbGetTranslation.UpdateCounter = 13
        'smCopyAndRestore
        Me.smCopyAndRestore.BeginGroup = True
        resources.ApplyResources(Me.smCopyAndRestore, "smCopyAndRestore")
        Me.smCopyAndRestore.Controls.Add(Me.mbRestoreSource)
        Me.smCopyAndRestore.Controls.Add(Me.mbCopySource)
        Me.smCopyAndRestore.Controls.Add(Me.mbCopyField)
        Me.smCopyAndRestore.Controls.Add(Me.mbCopyHyperlink)
        Me.smCopyAndRestore.Controls.Add(Me.mbCopyObject)
        Me.smCopyAndRestore.ControlTag = "85e7dc57-77d1-43af-ad35-e290e0e6594a"
        Me.smCopyAndRestore.Temporary = True
        Me.smCopyAndRestore.UpdateCounter = 5
        'mbRestoreSource
        resources.ApplyResources(Me.mbRestoreSource, "mbRestoreSource")
        Me.mbRestoreSource.ControlTag = "a428c74d-0e61-499a-a34b-c75fa3072d4b"
        Me.mbRestoreSource.Image = 14
        Me.mbRestoreSource.ImageList = Me.ImageList1
        Me.mbRestoreSource.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbRestoreSource.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbRestoreSource.Temporary = True
        Me.mbRestoreSource.UpdateCounter = 15
        'mbCopySource
        resources.ApplyResources(Me.mbCopySource, "mbCopySource")
        Me.mbCopySource.ControlTag = "ebe38a85-6e8b-4058-bba6-1cfb2f6494f7"
        Me.mbCopySource.Image = 5
        Me.mbCopySource.ImageList = Me.ImageList1
        Me.mbCopySource.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbCopySource.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbCopySource.Temporary = True
        Me.mbCopySource.UpdateCounter = 13
        'mbCopyField
        Me.mbCopyField.BeginGroup = True
        resources.ApplyResources(Me.mbCopyField, "mbCopyField")
        Me.mbCopyField.ControlTag = "ae8770d3-3460-4cac-bb22-2522f67752fd"
        Me.mbCopyField.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mbCopyField.Temporary = True
        Me.mbCopyField.UpdateCounter = 7
        'mbCopyHyperlink
        resources.ApplyResources(Me.mbCopyHyperlink, "mbCopyHyperlink")
        Me.mbCopyHyperlink.ControlTag = "cb3d8b64-9118-4a61-9992-a44a978045b0"
        Me.mbCopyHyperlink.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mbCopyHyperlink.Temporary = True
        Me.mbCopyHyperlink.UpdateCounter = 6
        'mbCopyObject
        resources.ApplyResources(Me.mbCopyObject, "mbCopyObject")
        Me.mbCopyObject.ControlTag = "a0847a88-6451-4ca6-a049-69073b4bfcba"
        Me.mbCopyObject.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mbCopyObject.Temporary = True
        Me.mbCopyObject.UpdateCounter = 6
        'smSegment
        resources.ApplyResources(Me.smSegment, "smSegment")
        Me.smSegment.Controls.Add(Me.mbExpand)
        Me.smSegment.Controls.Add(Me.mbShrink)
        Me.smSegment.ControlTag = "9c231c31-9cad-4e8a-aa40-5e2cda66b4f8"
        Me.smSegment.Temporary = True
        Me.smSegment.UpdateCounter = 2
        'mbExpand
        resources.ApplyResources(Me.mbExpand, "mbExpand")
        Me.mbExpand.ControlTag = "8266f9b4-fb1a-42bc-9dca-2df800465f9e"
        Me.mbExpand.Image = 6
        Me.mbExpand.ImageList = Me.ImageList1
        Me.mbExpand.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbExpand.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbExpand.Temporary = True
        Me.mbExpand.UpdateCounter = 15
        'mbShrink
        resources.ApplyResources(Me.mbShrink, "mbShrink")
        Me.mbShrink.ControlTag = "c3964866-3061-4f66-b781-a0fb2ec0ce97"
        Me.mbShrink.Image = 13
        Me.mbShrink.ImageList = Me.ImageList1
        Me.mbShrink.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbShrink.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbShrink.Temporary = True
        Me.mbShrink.UpdateCounter = 13
        'mbNextSegment
        resources.ApplyResources(Me.mbNextSegment, "mbNextSegment")
        Me.mbNextSegment.ControlTag = "4c0ca4d4-b28a-45ca-8415-bf57b6c564cb"
        Me.mbNextSegment.Image = 7
        Me.mbNextSegment.ImageList = Me.ImageList1
        Me.mbNextSegment.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbNextSegment.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbNextSegment.Temporary = True
        Me.mbNextSegment.UpdateCounter = 15
        'mbPrevSegment
        resources.ApplyResources(Me.mbPrevSegment, "mbPrevSegment")
        Me.mbPrevSegment.ControlTag = "2523aaea-3c17-4878-bc53-4cc9fce22ac9"
        Me.mbPrevSegment.Image = 12
        Me.mbPrevSegment.ImageList = Me.ImageList1
        Me.mbPrevSegment.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbPrevSegment.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbPrevSegment.Temporary = True
        Me.mbPrevSegment.UpdateCounter = 18
        'mbClose
        Me.mbClose.BeginGroup = True
        resources.ApplyResources(Me.mbClose, "mbClose")
        Me.mbClose.ControlTag = "9f5719cc-d178-41f3-9408-a32258db775c"
        Me.mbClose.Image = 4
        Me.mbClose.ImageList = Me.ImageList1
        Me.mbClose.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbClose.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbClose.Temporary = True
        Me.mbClose.UpdateCounter = 14
        'mbCloseSave
        resources.ApplyResources(Me.mbCloseSave, "mbCloseSave")
        Me.mbCloseSave.ControlTag = "e419b911-dcac-49f8-8d0e-a08a76e99509"
        Me.mbCloseSave.Image = 3
        Me.mbCloseSave.ImageList = Me.ImageList1
        Me.mbCloseSave.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbCloseSave.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbCloseSave.Temporary = True
        Me.mbCloseSave.UpdateCounter = 13
        'mbSearchText
        Me.mbSearchText.BeginGroup = True
        resources.ApplyResources(Me.mbSearchText, "mbSearchText")
        Me.mbSearchText.ControlTag = "5621b217-5bd9-4b3b-821f-15c9fbe2c4bf"
        Me.mbSearchText.Image = 16
        Me.mbSearchText.ImageList = Me.ImageList1
        Me.mbSearchText.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbSearchText.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbSearchText.Temporary = True
        Me.mbSearchText.UpdateCounter = 14
        'smReview
        Me.smReview.BeginGroup = True
        resources.ApplyResources(Me.smReview, "smReview")
        Me.smReview.Controls.Add(Me.mbCSNG_Review)
        Me.smReview.Controls.Add(Me.mbCSPG_Review)
        Me.smReview.Controls.Add(Me.mbClose_Review)
        Me.smReview.Controls.Add(Me.mbCS_Review)
        Me.smReview.Controls.Add(Me.mbOpenNextForReview)
        Me.smReview.ControlTag = "c256a15e-5ef2-42fc-9aac-89ed298bb434"
        Me.smReview.Temporary = True
        Me.smReview.UpdateCounter = 5
        'mbCSNG_Review
        resources.ApplyResources(Me.mbCSNG_Review, "mbCSNG_Review")
        Me.mbCSNG_Review.ControlTag = "5a5e244f-cd97-4886-98e3-5a9e1d71ae2b"
        Me.mbCSNG_Review.Image = 22
        Me.mbCSNG_Review.ImageList = Me.ImageList1
        Me.mbCSNG_Review.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbCSNG_Review.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbCSNG_Review.Temporary = True
        Me.mbCSNG_Review.UpdateCounter = 11
        'mbCSPG_Review
        resources.ApplyResources(Me.mbCSPG_Review, "mbCSPG_Review")
        Me.mbCSPG_Review.ControlTag = "f848fc98-e937-4ea1-8629-ff70499a6573"
        Me.mbCSPG_Review.Image = 21
        Me.mbCSPG_Review.ImageList = Me.ImageList1
        Me.mbCSPG_Review.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbCSPG_Review.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbCSPG_Review.Temporary = True
        Me.mbCSPG_Review.UpdateCounter = 11
        'mbClose_Review
        resources.ApplyResources(Me.mbClose_Review, "mbClose_Review")
        Me.mbClose_Review.ControlTag = "0a4bc7cc-f95e-404c-aa92-9b9a0e8301ae"
        Me.mbClose_Review.Image = 20
        Me.mbClose_Review.ImageList = Me.ImageList1
        Me.mbClose_Review.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbClose_Review.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbClose_Review.Temporary = True
        Me.mbClose_Review.UpdateCounter = 10
        'mbCS_Review
        resources.ApplyResources(Me.mbCS_Review, "mbCS_Review")
        Me.mbCS_Review.ControlTag = "daff91dc-9d6a-4d90-8e3c-04dbbc6388da"
        Me.mbCS_Review.Image = 19
        Me.mbCS_Review.ImageList = Me.ImageList1
        Me.mbCS_Review.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbCS_Review.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbCS_Review.Temporary = True
        Me.mbCS_Review.UpdateCounter = 10
        'mbOpenNextForReview
        resources.ApplyResources(Me.mbOpenNextForReview, "mbOpenNextForReview")
        Me.mbOpenNextForReview.ControlTag = "bc4a3908-7134-4f44-931b-170242a34a9b"
        Me.mbOpenNextForReview.Image = 18
        Me.mbOpenNextForReview.ImageList = Me.ImageList1
        Me.mbOpenNextForReview.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbOpenNextForReview.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbOpenNextForReview.Temporary = True
        Me.mbOpenNextForReview.UpdateCounter = 10
        'mbNewTranslation
        Me.mbNewTranslation.BeginGroup = True
        resources.ApplyResources(Me.mbNewTranslation, "mbNewTranslation")
        Me.mbNewTranslation.ControlTag = "06be2a86-2dc4-4aa8-aacb-96a726e06cbf"
        Me.mbNewTranslation.Image = 0
        Me.mbNewTranslation.ImageList = Me.ImageList1
        Me.mbNewTranslation.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbNewTranslation.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbNewTranslation.Temporary = True
        Me.mbNewTranslation.UpdateCounter = 14
        'mbFuzzy
        resources.ApplyResources(Me.mbFuzzy, "mbFuzzy")
        Me.mbFuzzy.ControlTag = "491f7b92-2c07-4125-a3f5-6fb98b6eb18d"
        Me.mbFuzzy.Image = 17
        Me.mbFuzzy.ImageList = Me.ImageList1
        Me.mbFuzzy.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbFuzzy.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbFuzzy.Temporary = True
        Me.mbFuzzy.UpdateCounter = 13
        'smMore
        Me.smMore.BeginGroup = True
        resources.ApplyResources(Me.smMore, "smMore")
        Me.smMore.Controls.Add(Me.mbCSN)
        Me.smMore.Controls.Add(Me.mbCNG)
        Me.smMore.Controls.Add(Me.mbCN)
        Me.smMore.Controls.Add(Me.mbCSP)
        Me.smMore.Controls.Add(Me.mbCPG)
        Me.smMore.Controls.Add(Me.mbCP)
        Me.smMore.ControlTag = "973783b6-2ee6-45ba-97d4-b4348fcb0a6a"
        Me.smMore.Temporary = True
        Me.smMore.UpdateCounter = 4
        'mbCSN
        resources.ApplyResources(Me.mbCSN, "mbCSN")
        Me.mbCSN.ControlTag = "2c56373a-abb1-4a77-9b3c-6fccd33ed15b"
        Me.mbCSN.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mbCSN.Temporary = True
        Me.mbCSN.UpdateCounter = 7
        'mbCNG
        resources.ApplyResources(Me.mbCNG, "mbCNG")
        Me.mbCNG.ControlTag = "f33b19a9-8ac1-4737-bc0a-eb59551f41a3"
        Me.mbCNG.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mbCNG.Temporary = True
        Me.mbCNG.UpdateCounter = 6
        'mbCN
        resources.ApplyResources(Me.mbCN, "mbCN")
        Me.mbCN.ControlTag = "8ba84ec6-7731-460b-bc04-720d5c13637f"
        Me.mbCN.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mbCN.Temporary = True
        Me.mbCN.UpdateCounter = 7
        'mbCSP
        Me.mbCSP.BeginGroup = True
        resources.ApplyResources(Me.mbCSP, "mbCSP")
        Me.mbCSP.ControlTag = "f0794711-d64f-42dd-94c7-bb8a5f2f6fdc"
        Me.mbCSP.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mbCSP.Temporary = True
        Me.mbCSP.UpdateCounter = 8
        'mbCPG
        resources.ApplyResources(Me.mbCPG, "mbCPG")
        Me.mbCPG.ControlTag = "1efe182f-49be-400c-8faa-0a722a346752"
        Me.mbCPG.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mbCPG.Temporary = True
        Me.mbCPG.UpdateCounter = 7
        'mbCP
        resources.ApplyResources(Me.mbCP, "mbCP")
        Me.mbCP.ControlTag = "92ca6727-3d4a-4aec-b5d8-e8f51ea4c55f"
        Me.mbCP.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mbCP.Temporary = True
        Me.mbCP.UpdateCounter = 6
        'smGuard
        Me.smGuard.BeginGroup = True
        resources.ApplyResources(Me.smGuard, "smGuard")
        Me.smGuard.Controls.Add(Me.mbGuard)
        Me.smGuard.Controls.Add(Me.mbUnguard)
        Me.smGuard.Controls.Add(Me.mbUnguardAll)
        Me.smGuard.ControlTag = "a0041e48-bddb-4630-9d1d-0c53a12ddee3"
        Me.smGuard.Temporary = True
        Me.smGuard.UpdateCounter = 4
        'mbGuard
        resources.ApplyResources(Me.mbGuard, "mbGuard")
        Me.mbGuard.ControlTag = "9d89157d-9963-4d02-ac18-f341d7b97c08"
        Me.mbGuard.Image = 25
        Me.mbGuard.ImageList = Me.ImageList1
        Me.mbGuard.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbGuard.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbGuard.Temporary = True
        Me.mbGuard.UpdateCounter = 10
        'mbUnguard
        resources.ApplyResources(Me.mbUnguard, "mbUnguard")
        Me.mbUnguard.ControlTag = "0f3f7d69-63ae-4516-9caa-527c2bfb13ec"
        Me.mbUnguard.Image = 24
        Me.mbUnguard.ImageList = Me.ImageList1
        Me.mbUnguard.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbUnguard.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbUnguard.Temporary = True
        Me.mbUnguard.UpdateCounter = 10
        'mbUnguardAll
        resources.ApplyResources(Me.mbUnguardAll, "mbUnguardAll")
        Me.mbUnguardAll.ControlTag = "ea939eea-545d-43a2-ba90-272a4a6b1491"
        Me.mbUnguardAll.Image = 23
        Me.mbUnguardAll.ImageList = Me.ImageList1
        Me.mbUnguardAll.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbUnguardAll.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbUnguardAll.Temporary = True
        Me.mbUnguardAll.UpdateCounter = 9
        'smView
        Me.smView.BeginGroup = True
        resources.ApplyResources(Me.smView, "smView")
        Me.smView.Controls.Add(Me.mbViewFusion)
        Me.smView.Controls.Add(Me.mbCompanion)
        Me.smView.Controls.Add(Me.mbProfileOptions)
        Me.smView.ControlTag = "e89bf607-2cc2-401c-adb3-d733baa9386e"
        Me.smView.Temporary = True
        Me.smView.UpdateCounter = 4
        'mbViewFusion
        resources.ApplyResources(Me.mbViewFusion, "mbViewFusion")
        Me.mbViewFusion.ControlTag = "069a8269-18f1-4186-b712-4a0c97313341"
        Me.mbViewFusion.Image = 31
        Me.mbViewFusion.ImageList = Me.ImageList1
        Me.mbViewFusion.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mbViewFusion.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbViewFusion.Temporary = True
        Me.mbViewFusion.UpdateCounter = 7
        'mbCompanion
        Me.mbCompanion.BeginGroup = True
        resources.ApplyResources(Me.mbCompanion, "mbCompanion")
        Me.mbCompanion.ControlTag = "5634a7ee-1f43-4da5-bf13-c8f8d1edc7c9"
        Me.mbCompanion.Image = 30
        Me.mbCompanion.ImageList = Me.ImageList1
        Me.mbCompanion.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mbCompanion.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbCompanion.Temporary = True
        Me.mbCompanion.UpdateCounter = 13
        'mbProfileOptions
        resources.ApplyResources(Me.mbProfileOptions, "mbProfileOptions")
        Me.mbProfileOptions.ControlTag = "1bf22a65-1011-4b83-8977-2d447398ed88"
        Me.mbProfileOptions.Image = 10
        Me.mbProfileOptions.ImageList = Me.ImageList1
        Me.mbProfileOptions.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbProfileOptions.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbProfileOptions.Temporary = True
        Me.mbProfileOptions.UpdateCounter = 13
        'smTools
        Me.smTools.BeginGroup = True
        resources.ApplyResources(Me.smTools, "smTools")
        Me.smTools.Controls.Add(Me.mbAnalyse)
        Me.smTools.Controls.Add(Me.mbPretranslate)
        Me.smTools.Controls.Add(Me.mbQuickPretranslate)
        Me.smTools.Controls.Add(Me.mbCleanup)
        Me.smTools.Controls.Add(Me.mbWordCount)
        Me.smTools.ControlTag = "4a708802-5cc4-4d0e-bf07-b3a46441c0e5"
        Me.smTools.Temporary = True
        Me.smTools.UpdateCounter = 4
        'mbAnalyse
        resources.ApplyResources(Me.mbAnalyse, "mbAnalyse")
        Me.mbAnalyse.ControlTag = "0de27f98-696b-452e-a36a-e7bc1f1b206f"
        Me.mbAnalyse.Image = 1
        Me.mbAnalyse.ImageList = Me.ImageList1
        Me.mbAnalyse.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbAnalyse.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbAnalyse.Temporary = True
        Me.mbAnalyse.UpdateCounter = 8
        'mbPretranslate
        resources.ApplyResources(Me.mbPretranslate, "mbPretranslate")
        Me.mbPretranslate.ControlTag = "113ddb5f-a19e-455f-94cd-3fe5c299ea8a"
        Me.mbPretranslate.Image = 11
        Me.mbPretranslate.ImageList = Me.ImageList1
        Me.mbPretranslate.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbPretranslate.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbPretranslate.Temporary = True
        Me.mbPretranslate.UpdateCounter = 10
        'mbQuickPretranslate
        resources.ApplyResources(Me.mbQuickPretranslate, "mbQuickPretranslate")
        Me.mbQuickPretranslate.ControlTag = "bfd89afd-a47a-4238-9175-54a726975c81"
        Me.mbQuickPretranslate.Image = 28
        Me.mbQuickPretranslate.ImageList = Me.ImageList1
        Me.mbQuickPretranslate.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbQuickPretranslate.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbQuickPretranslate.Temporary = True
        Me.mbQuickPretranslate.UpdateCounter = 10
        'mbCleanup
        resources.ApplyResources(Me.mbCleanup, "mbCleanup")
        Me.mbCleanup.ControlTag = "5d999c6b-2ff8-4122-82ac-90e7c94987fe"
        Me.mbCleanup.Image = 2
        Me.mbCleanup.ImageList = Me.ImageList1
        Me.mbCleanup.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbCleanup.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbCleanup.Temporary = True
        Me.mbCleanup.UpdateCounter = 13
        'mbWordCount
        Me.mbWordCount.BeginGroup = True
        resources.ApplyResources(Me.mbWordCount, "mbWordCount")
        Me.mbWordCount.ControlTag = "7fc34986-fed6-45a1-865a-737e32ddb926"
        Me.mbWordCount.Image = 15
        Me.mbWordCount.ImageList = Me.ImageList1
        Me.mbWordCount.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbWordCount.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbWordCount.Temporary = True
        Me.mbWordCount.UpdateCounter = 10
        'smMisc
        resources.ApplyResources(Me.smMisc, "smMisc")
        Me.smMisc.Controls.Add(Me.mbFixDocument)
        Me.smMisc.Controls.Add(Me.mbToggleProtection)
        Me.smMisc.Controls.Add(Me.mbShortcuts)
        Me.smMisc.ControlTag = "d375e624-906d-4d67-b767-a38aa5b24702"
        Me.smMisc.Temporary = True
        Me.smMisc.UpdateCounter = 3
        'mbFixDocument
        resources.ApplyResources(Me.mbFixDocument, "mbFixDocument")
        Me.mbFixDocument.ControlTag = "556327b0-3bea-469e-a0d5-29e4fcaa6955"
        Me.mbFixDocument.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mbFixDocument.Temporary = True
        Me.mbFixDocument.UpdateCounter = 5
        'mbToggleProtection
        resources.ApplyResources(Me.mbToggleProtection, "mbToggleProtection")
        Me.mbToggleProtection.ControlTag = "75fa5aaa-bbe6-46c1-81b2-26839934ba82"
        Me.mbToggleProtection.Image = 27
        Me.mbToggleProtection.ImageList = Me.ImageList1
        Me.mbToggleProtection.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbToggleProtection.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbToggleProtection.Temporary = True
        Me.mbToggleProtection.UpdateCounter = 10
        'mbShortcuts
        resources.ApplyResources(Me.mbShortcuts, "mbShortcuts")
        Me.mbShortcuts.ControlTag = "c906a3d1-c224-4b80-b215-a185d67b6150"
        Me.mbShortcuts.Enabled = False
        Me.mbShortcuts.Image = 26
        Me.mbShortcuts.ImageList = Me.ImageList1
        Me.mbShortcuts.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbShortcuts.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbShortcuts.Temporary = True
        Me.mbShortcuts.UpdateCounter = 11
        Me.mbShortcuts.Visible = False
        'rtFusion
        resources.ApplyResources(Me.rtFusion, "rtFusion")
        Me.rtFusion.Controls.Add(Me.rgCommon)
        Me.rtFusion.Controls.Add(Me.rgSegment)
        Me.rtFusion.Controls.Add(Me.rgCopy)
        Me.rtFusion.Controls.Add(Me.rgReview)
        Me.rtFusion.Controls.Add(Me.rgGuard)
        Me.rtFusion.Controls.Add(Me.rgTools)
        Me.rtFusion.Controls.Add(Me.rgView)
        Me.rtFusion.Controls.Add(Me.rgMisc)
        Me.rtFusion.Id = "adxRibbonTab_622e58d5303347d39225fd0963e9d724"
        Me.rtFusion.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rgCommon
        resources.ApplyResources(Me.rgCommon, "rgCommon")
        Me.rgCommon.Controls.Add(Me.rbCSNG)
        Me.rgCommon.Controls.Add(Me.mbCSPG)
        Me.rgCommon.Controls.Add(Me.AdxRibbonSeparator1)
        Me.rgCommon.Controls.Add(Me.rbCS)
        Me.rgCommon.Controls.Add(Me.AdxRibbonSeparator2)
        Me.rgCommon.Controls.Add(Me.rbResore)
        Me.rgCommon.Controls.Add(Me.AdxRibbonSeparator3)
        Me.rgCommon.Controls.Add(Me.rbNewTranslation)
        Me.rgCommon.Controls.Add(Me.AdxRibbonSeparator4)
        Me.rgCommon.Controls.Add(Me.rbSearch)
        Me.rgCommon.Controls.Add(Me.rmCommonMore)
        Me.rgCommon.Id = "adxRibbonGroup_2998fa6eb6a34b3e8d7ad76b1bcc83c8"
        Me.rgCommon.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rgCommon.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbCSNG
        resources.ApplyResources(Me.rbCSNG, "rbCSNG")
        Me.rbCSNG.Id = "adxRibbonButton_c931aa5fe76d4212b239387359d73278"
        Me.rbCSNG.Image = 2
        Me.rbCSNG.ImageList = Me.ImageList32x32
        Me.rbCSNG.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbCSNG.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        Me.rbCSNG.Size = AddinExpress.MSO.ADXRibbonXControlSize.xrsLarge
        'ImageList32x32
        Me.ImageList32x32.ImageStream = CType(resources.GetObject("ImageList32x32.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList32x32.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList32x32.Images.SetKeyName(0, "AddAsNewTranslation 32x32.png")
        Me.ImageList32x32.Images.SetKeyName(1, "CloseSegment 32x32.png")
        Me.ImageList32x32.Images.SetKeyName(2, "NextSegment 32x32.png")
        Me.ImageList32x32.Images.SetKeyName(3, "PreviousSegment 32x32.png")
        Me.ImageList32x32.Images.SetKeyName(4, "SegmentSearch 32x32.png")
        Me.ImageList32x32.Images.SetKeyName(5, "RestoreSegment 32x32.png")
        'mbCSPG
        resources.ApplyResources(Me.mbCSPG, "mbCSPG")
        Me.mbCSPG.Id = "adxRibbonButton_96fdcf6414d2487cbf1a551de8c16a49"
        Me.mbCSPG.Image = 3
        Me.mbCSPG.ImageList = Me.ImageList32x32
        Me.mbCSPG.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbCSPG.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        Me.mbCSPG.Size = AddinExpress.MSO.ADXRibbonXControlSize.xrsLarge
        'AdxRibbonSeparator1
        Me.AdxRibbonSeparator1.Id = "adxRibbonSeparator_85d74617e04941d8aad7482bcee5ad34"
        Me.AdxRibbonSeparator1.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbCS
        resources.ApplyResources(Me.rbCS, "rbCS")
        Me.rbCS.Id = "adxRibbonButton_582fb827675d4b2e80adec0301f5e6ca"
        Me.rbCS.Image = 1
        Me.rbCS.ImageList = Me.ImageList32x32
        Me.rbCS.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbCS.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        Me.rbCS.Size = AddinExpress.MSO.ADXRibbonXControlSize.xrsLarge
        'AdxRibbonSeparator2
        Me.AdxRibbonSeparator2.Id = "adxRibbonSeparator_ee7f9a10aa4746269f94d501d6f7fe25"
        Me.AdxRibbonSeparator2.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbResore
        resources.ApplyResources(Me.rbResore, "rbResore")
        Me.rbResore.Id = "adxRibbonButton_615d4970acce4d72af3b927b55232fb7"
        Me.rbResore.Image = 5
        Me.rbResore.ImageList = Me.ImageList32x32
        Me.rbResore.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbResore.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        Me.rbResore.Size = AddinExpress.MSO.ADXRibbonXControlSize.xrsLarge
        'AdxRibbonSeparator3
        Me.AdxRibbonSeparator3.Id = "adxRibbonSeparator_987787ee8b0d48969eb0a3916eec781b"
        Me.AdxRibbonSeparator3.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbNewTranslation
        resources.ApplyResources(Me.rbNewTranslation, "rbNewTranslation")
        Me.rbNewTranslation.Id = "adxRibbonButton_4f48c345d5644e6eb44136370c063bfc"
        Me.rbNewTranslation.Image = 0
        Me.rbNewTranslation.ImageList = Me.ImageList32x32
        Me.rbNewTranslation.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbNewTranslation.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        Me.rbNewTranslation.Size = AddinExpress.MSO.ADXRibbonXControlSize.xrsLarge
        'AdxRibbonSeparator4
        Me.AdxRibbonSeparator4.Id = "adxRibbonSeparator_fadeb10a4a144d009fe1a36ca1cf9e62"
        Me.AdxRibbonSeparator4.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbSearch
        resources.ApplyResources(Me.rbSearch, "rbSearch")
        Me.rbSearch.Id = "adxRibbonButton_62651a2c162643f691fb1c1cd1567774"
        Me.rbSearch.Image = 4
        Me.rbSearch.ImageList = Me.ImageList32x32
        Me.rbSearch.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbSearch.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        Me.rbSearch.Size = AddinExpress.MSO.ADXRibbonXControlSize.xrsLarge
        'rmCommonMore
        resources.ApplyResources(Me.rmCommonMore, "rmCommonMore")
        Me.rmCommonMore.Controls.Add(Me.rbOpen)
        Me.rmCommonMore.Controls.Add(Me.rbOpenGet)
        Me.rmCommonMore.Controls.Add(Me.rbGetNextResult)
        Me.rmCommonMore.Controls.Add(Me.rbClose)
        Me.rmCommonMore.Controls.Add(Me.AdxRibbonMenuSeparator1)
        Me.rmCommonMore.Controls.Add(Me.rbCSN)
        Me.rmCommonMore.Controls.Add(Me.rbCNG)
        Me.rmCommonMore.Controls.Add(Me.rbCN)
        Me.rmCommonMore.Controls.Add(Me.AdxRibbonMenuSeparator2)
        Me.rmCommonMore.Controls.Add(Me.rbCSP)
        Me.rmCommonMore.Controls.Add(Me.rbCPG)
        Me.rmCommonMore.Controls.Add(Me.rbCP)
        Me.rmCommonMore.Controls.Add(Me.AdxRibbonMenuSeparator4)
        Me.rmCommonMore.Controls.Add(Me.rbTranslateFuzzy)
        Me.rmCommonMore.Id = "adxRibbonMenu_e4fb5b0c68ba4bdbbeda0b8562bf3d83"
        Me.rmCommonMore.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rmCommonMore.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbOpen
        resources.ApplyResources(Me.rbOpen, "rbOpen")
        Me.rbOpen.Id = "adxRibbonButton_9ea29889e0514829a102f483b507bbd5"
        Me.rbOpen.Image = 9
        Me.rbOpen.ImageList = Me.ImageList1
        Me.rbOpen.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbOpen.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbOpenGet
        resources.ApplyResources(Me.rbOpenGet, "rbOpenGet")
        Me.rbOpenGet.Id = "adxRibbonButton_931b5656d21c49779bd5163ffa8818f9"
        Me.rbOpenGet.Image = 8
        Me.rbOpenGet.ImageList = Me.ImageList1
        Me.rbOpenGet.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbOpenGet.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbGetNextResult
        resources.ApplyResources(Me.rbGetNextResult, "rbGetNextResult")
        Me.rbGetNextResult.Id = "adxRibbonButton_2f8d377c118a4246837cf7ef01a6ee96"
        Me.rbGetNextResult.Image = 29
        Me.rbGetNextResult.ImageList = Me.ImageList1
        Me.rbGetNextResult.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbGetNextResult.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbClose
        resources.ApplyResources(Me.rbClose, "rbClose")
        Me.rbClose.Id = "adxRibbonButton_31e0071629fe49d5a43986132f2cf357"
        Me.rbClose.Image = 4
        Me.rbClose.ImageList = Me.ImageList1
        Me.rbClose.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbClose.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'AdxRibbonMenuSeparator1
        resources.ApplyResources(Me.AdxRibbonMenuSeparator1, "AdxRibbonMenuSeparator1")
        Me.AdxRibbonMenuSeparator1.Id = "adxRibbonMenuSeparator_0dd38bda06bd4e83a2d6495c0f6ff269"
        Me.AdxRibbonMenuSeparator1.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbCSN
        resources.ApplyResources(Me.rbCSN, "rbCSN")
        Me.rbCSN.Id = "adxRibbonButton_fcd50c9486ca43c9944e6d75e53ed1be"
        Me.rbCSN.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbCSN.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbCNG
        resources.ApplyResources(Me.rbCNG, "rbCNG")
        Me.rbCNG.Id = "adxRibbonButton_636ae2665cbe41b0b9bb016861e12254"
        Me.rbCNG.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbCNG.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbCN
        resources.ApplyResources(Me.rbCN, "rbCN")
        Me.rbCN.Id = "adxRibbonButton_5c2b49ac10e04a63ba484d810fe4f550"
        Me.rbCN.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbCN.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'AdxRibbonMenuSeparator2
        resources.ApplyResources(Me.AdxRibbonMenuSeparator2, "AdxRibbonMenuSeparator2")
        Me.AdxRibbonMenuSeparator2.Id = "adxRibbonMenuSeparator_206624fdc05d4f6e9c1b8677e4374607"
        Me.AdxRibbonMenuSeparator2.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbCSP
        resources.ApplyResources(Me.rbCSP, "rbCSP")
        Me.rbCSP.Id = "adxRibbonButton_6f32d44770ef4bff88ad5f1c06deb340"
        Me.rbCSP.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbCSP.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbCPG
        resources.ApplyResources(Me.rbCPG, "rbCPG")
        Me.rbCPG.Id = "adxRibbonButton_929e8f2862604b668abc3575143d460f"
        Me.rbCPG.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbCPG.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbCP
        resources.ApplyResources(Me.rbCP, "rbCP")
        Me.rbCP.Id = "adxRibbonButton_30f9ba0fe6104f81875558ed4288f744"
        Me.rbCP.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbCP.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'AdxRibbonMenuSeparator4
        resources.ApplyResources(Me.AdxRibbonMenuSeparator4, "AdxRibbonMenuSeparator4")
        Me.AdxRibbonMenuSeparator4.Id = "adxRibbonMenuSeparator_01d459346d6a445eb1cb03cb3a8bfe34"
        Me.AdxRibbonMenuSeparator4.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbTranslateFuzzy
        resources.ApplyResources(Me.rbTranslateFuzzy, "rbTranslateFuzzy")
        Me.rbTranslateFuzzy.Id = "adxRibbonButton_dcf85494e3904f15b4c75a12230fd720"
        Me.rbTranslateFuzzy.Image = 17
        Me.rbTranslateFuzzy.ImageList = Me.ImageList1
        Me.rbTranslateFuzzy.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbTranslateFuzzy.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rgSegment
        resources.ApplyResources(Me.rgSegment, "rgSegment")
        Me.rgSegment.Controls.Add(Me.rbExpand)
        Me.rgSegment.Controls.Add(Me.rbShrink)
        Me.rgSegment.Id = "adxRibbonGroup_aeebfd70fe524f0f940cb13eeafac657"
        Me.rgSegment.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rgSegment.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbExpand
        resources.ApplyResources(Me.rbExpand, "rbExpand")
        Me.rbExpand.Id = "adxRibbonButton_8f79603874a943768ae58914ece24f62"
        Me.rbExpand.Image = 6
        Me.rbExpand.ImageList = Me.ImageList1
        Me.rbExpand.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbExpand.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbShrink
        resources.ApplyResources(Me.rbShrink, "rbShrink")
        Me.rbShrink.Id = "adxRibbonButton_d060bcb727954ac7b3bdc34a722f938a"
        Me.rbShrink.Image = 13
        Me.rbShrink.ImageList = Me.ImageList1
        Me.rbShrink.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbShrink.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rgCopy
        resources.ApplyResources(Me.rgCopy, "rgCopy")
        Me.rgCopy.Controls.Add(Me.rbCopySource)
        Me.rgCopy.Controls.Add(Me.rmCopyMore)
        Me.rgCopy.Id = "adxRibbonGroup_fb0fc701ccda47edb1f9496cd2a7c649"
        Me.rgCopy.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rgCopy.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbCopySource
        resources.ApplyResources(Me.rbCopySource, "rbCopySource")
        Me.rbCopySource.Id = "adxRibbonButton_21441f14cada43efba66590bc03efa38"
        Me.rbCopySource.Image = 5
        Me.rbCopySource.ImageList = Me.ImageList1
        Me.rbCopySource.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbCopySource.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rmCopyMore
        resources.ApplyResources(Me.rmCopyMore, "rmCopyMore")
        Me.rmCopyMore.Controls.Add(Me.rbCopyHyperlink)
        Me.rmCopyMore.Controls.Add(Me.rbCopyImage)
        Me.rmCopyMore.Controls.Add(Me.rbCopyField)
        Me.rmCopyMore.Id = "adxRibbonMenu_0136a43eed89461a93633694a739b256"
        Me.rmCopyMore.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rmCopyMore.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbCopyHyperlink
        resources.ApplyResources(Me.rbCopyHyperlink, "rbCopyHyperlink")
        Me.rbCopyHyperlink.Id = "adxRibbonButton_b83a0f133afb4ab29915063bdfa289ab"
        Me.rbCopyHyperlink.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbCopyHyperlink.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbCopyImage
        resources.ApplyResources(Me.rbCopyImage, "rbCopyImage")
        Me.rbCopyImage.Id = "adxRibbonButton_453f8d43b64b4b0b8128e8405b44a6f7"
        Me.rbCopyImage.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbCopyImage.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbCopyField
        resources.ApplyResources(Me.rbCopyField, "rbCopyField")
        Me.rbCopyField.Id = "adxRibbonButton_05425e2377e8411b8854404cb85865a5"
        Me.rbCopyField.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbCopyField.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rgReview
        resources.ApplyResources(Me.rgReview, "rgReview")
        Me.rgReview.Controls.Add(Me.rbCSNG_Review)
        Me.rgReview.Controls.Add(Me.rbOpenNextReview)
        Me.rgReview.Controls.Add(Me.rmReviewMore)
        Me.rgReview.Id = "adxRibbonGroup_739971babadb454ab17c8ef5dd99c301"
        Me.rgReview.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rgReview.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbCSNG_Review
        resources.ApplyResources(Me.rbCSNG_Review, "rbCSNG_Review")
        Me.rbCSNG_Review.Id = "adxRibbonButton_3e011f3f6d684ba1a8089be7e117c4c5"
        Me.rbCSNG_Review.Image = 22
        Me.rbCSNG_Review.ImageList = Me.ImageList1
        Me.rbCSNG_Review.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbCSNG_Review.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbOpenNextReview
        resources.ApplyResources(Me.rbOpenNextReview, "rbOpenNextReview")
        Me.rbOpenNextReview.Id = "adxRibbonButton_7df3e7e6172344ff8e0f19b0fa14b814"
        Me.rbOpenNextReview.Image = 18
        Me.rbOpenNextReview.ImageList = Me.ImageList1
        Me.rbOpenNextReview.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbOpenNextReview.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rmReviewMore
        resources.ApplyResources(Me.rmReviewMore, "rmReviewMore")
        Me.rmReviewMore.Controls.Add(Me.rbCSPG_Review)
        Me.rmReviewMore.Controls.Add(Me.rbClose_Review)
        Me.rmReviewMore.Controls.Add(Me.rbCS_Review)
        Me.rmReviewMore.Id = "adxRibbonMenu_07259bc0ab4a4c28a004244c715361d3"
        Me.rmReviewMore.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rmReviewMore.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbCSPG_Review
        resources.ApplyResources(Me.rbCSPG_Review, "rbCSPG_Review")
        Me.rbCSPG_Review.Id = "adxRibbonButton_22e1dca417fb45e790aa80ce4ddaac85"
        Me.rbCSPG_Review.Image = 21
        Me.rbCSPG_Review.ImageList = Me.ImageList1
        Me.rbCSPG_Review.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbCSPG_Review.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbClose_Review
        resources.ApplyResources(Me.rbClose_Review, "rbClose_Review")
        Me.rbClose_Review.Id = "adxRibbonButton_d203c60d2faf470090ee88e993815401"
        Me.rbClose_Review.Image = 20
        Me.rbClose_Review.ImageList = Me.ImageList1
        Me.rbClose_Review.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbClose_Review.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbCS_Review
        resources.ApplyResources(Me.rbCS_Review, "rbCS_Review")
        Me.rbCS_Review.Id = "adxRibbonButton_5c71130c437b4c4995bff4eef6d2b896"
        Me.rbCS_Review.Image = 19
        Me.rbCS_Review.ImageList = Me.ImageList1
        Me.rbCS_Review.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbCS_Review.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rgGuard
        resources.ApplyResources(Me.rgGuard, "rgGuard")
        Me.rgGuard.Controls.Add(Me.rbGuard)
        Me.rgGuard.Controls.Add(Me.rbUnguard)
        Me.rgGuard.Controls.Add(Me.rbUnguardAll)
        Me.rgGuard.Id = "adxRibbonGroup_d7fd431de52a4749915db51b3dc7b3b5"
        Me.rgGuard.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rgGuard.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbGuard
        resources.ApplyResources(Me.rbGuard, "rbGuard")
        Me.rbGuard.Id = "adxRibbonButton_a36cb8cfe81f4bbcb1077f3384f1b716"
        Me.rbGuard.Image = 25
        Me.rbGuard.ImageList = Me.ImageList1
        Me.rbGuard.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbGuard.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbUnguard
        resources.ApplyResources(Me.rbUnguard, "rbUnguard")
        Me.rbUnguard.Id = "adxRibbonButton_219f2cfdce164878af51fc3b1aacefad"
        Me.rbUnguard.Image = 24
        Me.rbUnguard.ImageList = Me.ImageList1
        Me.rbUnguard.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbUnguard.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbUnguardAll
        resources.ApplyResources(Me.rbUnguardAll, "rbUnguardAll")
        Me.rbUnguardAll.Id = "adxRibbonButton_2d0d084132a847c099b589387e6c5e71"
        Me.rbUnguardAll.Image = 23
        Me.rbUnguardAll.ImageList = Me.ImageList1
        Me.rbUnguardAll.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbUnguardAll.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rgTools
        resources.ApplyResources(Me.rgTools, "rgTools")
        Me.rgTools.Controls.Add(Me.rbCleanup)
        Me.rgTools.Controls.Add(Me.rmToolsMore)
        Me.rgTools.Id = "adxRibbonGroup_a2d79246030b4c298fed6363ded60c39"
        Me.rgTools.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rgTools.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbCleanup
        resources.ApplyResources(Me.rbCleanup, "rbCleanup")
        Me.rbCleanup.Id = "adxRibbonButton_583241b6b4ac45c48bb1b1f31a3266b0"
        Me.rbCleanup.Image = 2
        Me.rbCleanup.ImageList = Me.ImageList1
        Me.rbCleanup.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbCleanup.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rmToolsMore
        resources.ApplyResources(Me.rmToolsMore, "rmToolsMore")
        Me.rmToolsMore.Controls.Add(Me.rbAnalyyse)
        Me.rmToolsMore.Controls.Add(Me.rbPretranslate)
        Me.rmToolsMore.Controls.Add(Me.rbQuickPretranslate)
        Me.rmToolsMore.Controls.Add(Me.AdxRibbonMenuSeparator3)
        Me.rmToolsMore.Controls.Add(Me.rbWordCount)
        Me.rmToolsMore.Id = "adxRibbonMenu_78057b28fb7e4703a67319fefdd7a8de"
        Me.rmToolsMore.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rmToolsMore.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbAnalyyse
        resources.ApplyResources(Me.rbAnalyyse, "rbAnalyyse")
        Me.rbAnalyyse.Id = "adxRibbonButton_5ea0fdae29e645e6a734d5a874a5845d"
        Me.rbAnalyyse.Image = 1
        Me.rbAnalyyse.ImageList = Me.ImageList1
        Me.rbAnalyyse.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbAnalyyse.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbPretranslate
        resources.ApplyResources(Me.rbPretranslate, "rbPretranslate")
        Me.rbPretranslate.Id = "adxRibbonButton_7b9f7ed9618048ee8057c8e54c718b40"
        Me.rbPretranslate.Image = 11
        Me.rbPretranslate.ImageList = Me.ImageList1
        Me.rbPretranslate.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbPretranslate.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbQuickPretranslate
        resources.ApplyResources(Me.rbQuickPretranslate, "rbQuickPretranslate")
        Me.rbQuickPretranslate.Id = "adxRibbonButton_71a709a8f87a40e5ba04baa724cf700f"
        Me.rbQuickPretranslate.Image = 28
        Me.rbQuickPretranslate.ImageList = Me.ImageList1
        Me.rbQuickPretranslate.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbQuickPretranslate.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'AdxRibbonMenuSeparator3
        resources.ApplyResources(Me.AdxRibbonMenuSeparator3, "AdxRibbonMenuSeparator3")
        Me.AdxRibbonMenuSeparator3.Id = "adxRibbonMenuSeparator_c07b5bac40c8488fa31a417da15a1965"
        Me.AdxRibbonMenuSeparator3.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbWordCount
        resources.ApplyResources(Me.rbWordCount, "rbWordCount")
        Me.rbWordCount.Id = "adxRibbonButton_8a83f8b3874c451aab18c833c0821422"
        Me.rbWordCount.Image = 15
        Me.rbWordCount.ImageList = Me.ImageList1
        Me.rbWordCount.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbWordCount.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rgView
        resources.ApplyResources(Me.rgView, "rgView")
        Me.rgView.Controls.Add(Me.rbCompanion)
        Me.rgView.Controls.Add(Me.rbProfileOptions)
        Me.rgView.Controls.Add(Me.rbFusion)
        Me.rgView.Id = "adxRibbonGroup_843ba5942c1d4497af29c322dc9eea84"
        Me.rgView.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rgView.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbCompanion
        resources.ApplyResources(Me.rbCompanion, "rbCompanion")
        Me.rbCompanion.Id = "adxRibbonButton_5ba1584fc3274a2684b87ac7d6fc175f"
        Me.rbCompanion.Image = 30
        Me.rbCompanion.ImageList = Me.ImageList1
        Me.rbCompanion.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbCompanion.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbProfileOptions
        resources.ApplyResources(Me.rbProfileOptions, "rbProfileOptions")
        Me.rbProfileOptions.Id = "adxRibbonButton_eb0eee5aa69c4f778c730a08498fafc8"
        Me.rbProfileOptions.Image = 10
        Me.rbProfileOptions.ImageList = Me.ImageList1
        Me.rbProfileOptions.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbProfileOptions.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbFusion
        resources.ApplyResources(Me.rbFusion, "rbFusion")
        Me.rbFusion.Id = "adxRibbonButton_6b03fba9de7c4296a49005dd0676477b"
        Me.rbFusion.Image = 31
        Me.rbFusion.ImageList = Me.ImageList1
        Me.rbFusion.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbFusion.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rgMisc
        resources.ApplyResources(Me.rgMisc, "rgMisc")
        Me.rgMisc.Controls.Add(Me.rbFixDoc)
        Me.rgMisc.Controls.Add(Me.rbToggleProtection)
        Me.rgMisc.Controls.Add(Me.rbShortcuts)
        Me.rgMisc.Controls.Add(Me.AdxRibbonButton1)
        Me.rgMisc.Id = "adxRibbonGroup_4be64a4cded543b287092f89a5444f41"
        Me.rgMisc.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rgMisc.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbFixDoc
        resources.ApplyResources(Me.rbFixDoc, "rbFixDoc")
        Me.rbFixDoc.Id = "adxRibbonButton_c0874992777442d389df2b962ef2d7ce"
        Me.rbFixDoc.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbFixDoc.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbToggleProtection
        resources.ApplyResources(Me.rbToggleProtection, "rbToggleProtection")
        Me.rbToggleProtection.Id = "adxRibbonButton_ddb6f860d3e44d7694b2420c97a0c156"
        Me.rbToggleProtection.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbToggleProtection.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        'rbShortcuts
        resources.ApplyResources(Me.rbShortcuts, "rbShortcuts")
        Me.rbShortcuts.Enabled = False
        Me.rbShortcuts.Id = "adxRibbonButton_611a2e463df44a73af35b58ba3316d39"
        Me.rbShortcuts.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbShortcuts.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        Me.rbShortcuts.Visible = False
        'AdxRibbonButton1
        resources.ApplyResources(Me.AdxRibbonButton1, "AdxRibbonButton1")
        Me.AdxRibbonButton1.Id = "adxRibbonButton_a2f5031493074c0cade3e11ce59bb13e"
        Me.AdxRibbonButton1.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.AdxRibbonButton1.Ribbons = AddinExpress.MSO.ADXRibbons.rbrMsWord
        Me.AdxRibbonButton1.Visible = False
        'ALT_DOWN
        resources.ApplyResources(Me.ALT_DOWN, "ALT_DOWN")
        Me.ALT_DOWN.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_UP
        resources.ApplyResources(Me.ALT_UP, "ALT_UP")
        Me.ALT_UP.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'CTL_ALT_HOME
        resources.ApplyResources(Me.CTL_ALT_HOME, "CTL_ALT_HOME")
        Me.CTL_ALT_HOME.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_HOME
        resources.ApplyResources(Me.ALT_HOME, "ALT_HOME")
        Me.ALT_HOME.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'SHIFT_ALT_END
        resources.ApplyResources(Me.SHIFT_ALT_END, "SHIFT_ALT_END")
        Me.SHIFT_ALT_END.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_END
        resources.ApplyResources(Me.ALT_END, "ALT_END")
        Me.ALT_END.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'CTRL_ALT_H
        resources.ApplyResources(Me.CTRL_ALT_H, "CTRL_ALT_H")
        Me.CTRL_ALT_H.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_MULTIPLY
        resources.ApplyResources(Me.ALT_MULTIPLY, "ALT_MULTIPLY")
        Me.ALT_MULTIPLY.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_SHIFT_N
        resources.ApplyResources(Me.ALT_SHIFT_N, "ALT_SHIFT_N")
        Me.ALT_SHIFT_N.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_DELETE
        resources.ApplyResources(Me.ALT_DELETE, "ALT_DELETE")
        Me.ALT_DELETE.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_INSERT
        resources.ApplyResources(Me.ALT_INSERT, "ALT_INSERT")
        Me.ALT_INSERT.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_SHIFT_L
        resources.ApplyResources(Me.ALT_SHIFT_L, "ALT_SHIFT_L")
        Me.ALT_SHIFT_L.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_SHIFT_H
        resources.ApplyResources(Me.ALT_SHIFT_H, "ALT_SHIFT_H")
        Me.ALT_SHIFT_H.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_SHIFT_Y
        resources.ApplyResources(Me.ALT_SHIFT_Y, "ALT_SHIFT_Y")
        Me.ALT_SHIFT_Y.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_ADD
        resources.ApplyResources(Me.ALT_ADD, "ALT_ADD")
        Me.ALT_ADD.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_SUBTRACT
        resources.ApplyResources(Me.ALT_SUBTRACT, "ALT_SUBTRACT")
        Me.ALT_SUBTRACT.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_SHIFT_O
        resources.ApplyResources(Me.ALT_SHIFT_O, "ALT_SHIFT_O")
        Me.ALT_SHIFT_O.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'CTRL_ALT_F12
        resources.ApplyResources(Me.CTRL_ALT_F12, "CTRL_ALT_F12")
        Me.CTRL_ALT_F12.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_Q
        resources.ApplyResources(Me.ALT_Q, "ALT_Q")
        Me.ALT_Q.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'CTRL_ALT_DOWN
        resources.ApplyResources(Me.CTRL_ALT_DOWN, "CTRL_ALT_DOWN")
        Me.CTRL_ALT_DOWN.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'CTRL_ALT_UP
        resources.ApplyResources(Me.CTRL_ALT_UP, "CTRL_ALT_UP")
        Me.CTRL_ALT_UP.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_G
        resources.ApplyResources(Me.ALT_G, "ALT_G")
        Me.ALT_G.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_U
        resources.ApplyResources(Me.ALT_U, "ALT_U")
        Me.ALT_U.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_SHIFT_DOWN
        resources.ApplyResources(Me.ALT_SHIFT_DOWN, "ALT_SHIFT_DOWN")
        Me.ALT_SHIFT_DOWN.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_SHIFT_UP
        resources.ApplyResources(Me.ALT_SHIFT_UP, "ALT_SHIFT_UP")
        Me.ALT_SHIFT_UP.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_C
        resources.ApplyResources(Me.ALT_C, "ALT_C")
        Me.ALT_C.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_M
        resources.ApplyResources(Me.ALT_M, "ALT_M")
        Me.ALT_M.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_R
        resources.ApplyResources(Me.ALT_R, "ALT_R")
        Me.ALT_R.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_1
        resources.ApplyResources(Me.ALT_1, "ALT_1")
        Me.ALT_1.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_2
        resources.ApplyResources(Me.ALT_2, "ALT_2")
        Me.ALT_2.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_3
        resources.ApplyResources(Me.ALT_3, "ALT_3")
        Me.ALT_3.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_4
        resources.ApplyResources(Me.ALT_4, "ALT_4")
        Me.ALT_4.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_5
        resources.ApplyResources(Me.ALT_5, "ALT_5")
        Me.ALT_5.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_6
        resources.ApplyResources(Me.ALT_6, "ALT_6")
        Me.ALT_6.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_7
        resources.ApplyResources(Me.ALT_7, "ALT_7")
        Me.ALT_7.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_8
        resources.ApplyResources(Me.ALT_8, "ALT_8")
        Me.ALT_8.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'ALT_9
        resources.ApplyResources(Me.ALT_9, "ALT_9")
        Me.ALT_9.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        'mmFusion
        resources.ApplyResources(Me.mmFusion, "mmFusion")
        Me.mmFusion.CommandBarTag = "47e0a7c2-bc6c-4208-8e4c-9c08a1cbdb5e"
        Me.mmFusion.Controls.Add(Me.cbFusionMenu)
        Me.mmFusion.SupportedApp = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        Me.mmFusion.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
        Me.mmFusion.Temporary = True
        Me.mmFusion.UpdateCounter = 11
        '$this
        resources.ApplyResources(Me, "$this")
        Me.HandleShortcuts = True
        Me.RegisterForAllUsers = True
        Me.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord
    End Sub
#End Region
End Class
