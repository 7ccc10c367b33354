Partial Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

    Private components As System.ComponentModel.IContainer
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents ImageList32x32 As System.Windows.Forms.ImageList
    Friend WithEvents cbFusionBar As AddinExpress.MSO.ADXCommandBar
    Friend WithEvents cbbOpen As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cbbOpenGet As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cbbRestoreSource As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cbbCopySource As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cbbExpand As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cbbShrink As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cbbCSNG As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cbbCSPG As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cbbClose As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cbbCS As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cbbSearchText As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cbbNewTranslation As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cbbCleanUp As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cbbCompanion As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cbbProfileOptions As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents mmFusion As AddinExpress.MSO.ADXMainMenu
    Friend WithEvents cbFusionMenu As AddinExpress.MSO.ADXCommandBarPopup
    Friend WithEvents mbOpen As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents mbOpenGet As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents smCopyAndRestore As AddinExpress.MSO.ADXCommandBarPopup
    Friend WithEvents mbRestoreSource As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents mbCopySource As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents smSegment As AddinExpress.MSO.ADXCommandBarPopup
    Friend WithEvents mbExpand As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents mbShrink As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents mbNextSegment As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents mbPrevSegment As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents mbClose As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents mbCloseSave As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents mbSearchText As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents mbNewTranslation As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents smView As AddinExpress.MSO.ADXCommandBarPopup
    Friend WithEvents mbCompanion As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents mbProfileOptions As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents smTools As AddinExpress.MSO.ADXCommandBarPopup
    Friend WithEvents mbAnalyse As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents mbPretranslate As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents mbCleanup As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents smMisc As AddinExpress.MSO.ADXCommandBarPopup
    Friend WithEvents mbActivateSC As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents mbDisableSC As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents mbRestoreShape As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents mbRestoreSlide As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents mbClearRefs As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cbFixPres As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents rtFusion As AddinExpress.MSO.ADXRibbonTab
    Friend WithEvents rgCommon As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents rbCSNG As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents mbCSPG As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents AdxRibbonSeparator1 As AddinExpress.MSO.ADXRibbonSeparator
    Friend WithEvents rbCS As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents AdxRibbonSeparator2 As AddinExpress.MSO.ADXRibbonSeparator
    Friend WithEvents rbResore As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents AdxRibbonSeparator3 As AddinExpress.MSO.ADXRibbonSeparator
    Friend WithEvents rbNewTranslation As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents AdxRibbonSeparator4 As AddinExpress.MSO.ADXRibbonSeparator
    Friend WithEvents rbSearch As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rmCommonMore As AddinExpress.MSO.ADXRibbonMenu
    Friend WithEvents rbOpen As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbClose As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rgSegment As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents rbExpand As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbShrink As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rgCopy As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents rbCopySource As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rgTools As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents rbCleanup As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbAnalyyse As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbPretranslate As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rgView As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents rbCompanion As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbProfileOptions As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rgMisc As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents rbFixPres As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbShortcuts As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbActivateSC As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbDisableSC As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbRestoreShape As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbRestoreSlide As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbClearRefs As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents AdxRibbonSeparator5 As AddinExpress.MSO.ADXRibbonSeparator
    Friend WithEvents AdxRibbonSeparator6 As AddinExpress.MSO.ADXRibbonSeparator
    Friend WithEvents adxPowerPointEvents As AddinExpress.MSO.ADXPowerPointAppEvents
    Friend WithEvents ALT_P As AddinExpress.MSO.ADXKeyboardShortcut
    Friend WithEvents ALT_DOWN As AddinExpress.MSO.ADXKeyboardShortcut
    Friend WithEvents CTRL_ALT_HOME As AddinExpress.MSO.ADXKeyboardShortcut
    Friend WithEvents ALT_HOME As AddinExpress.MSO.ADXKeyboardShortcut
    Friend WithEvents ALT_UP As AddinExpress.MSO.ADXKeyboardShortcut
    Friend WithEvents ALT_DEL As AddinExpress.MSO.ADXKeyboardShortcut
    Friend WithEvents ALT_INSERT As AddinExpress.MSO.ADXKeyboardShortcut
    Friend WithEvents ALT_SHIFT_N As AddinExpress.MSO.ADXKeyboardShortcut
    Friend WithEvents ALT_SUBTRACT As AddinExpress.MSO.ADXKeyboardShortcut
    Friend WithEvents SHIFT_ALT_END As AddinExpress.MSO.ADXKeyboardShortcut
    Friend WithEvents ALT_END As AddinExpress.MSO.ADXKeyboardShortcut
    Friend WithEvents ALT_ADD As AddinExpress.MSO.ADXKeyboardShortcut
    Friend WithEvents CTRL_ALT_H As AddinExpress.MSO.ADXKeyboardShortcut
    Friend WithEvents CTRL_SHIFT_O As AddinExpress.MSO.ADXKeyboardShortcut
    Friend WithEvents rgStart As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents rbOpenPres As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents AdxRibbonSeparator7 As AddinExpress.MSO.ADXRibbonSeparator
    Friend WithEvents mbStartTranslation As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cbbStartTranslation As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents AdxRibbonButton1 As AddinExpress.MSO.ADXRibbonButton

    'NOTE: The following procedure is required by Add-in Express
    'It can be modified using Add-in Express User Interface
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AddinModule))
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.ImageList32x32 = New System.Windows.Forms.ImageList(Me.components)
        Me.cbFusionBar = New AddinExpress.MSO.ADXCommandBar(Me.components)
        Me.cbbStartTranslation = New AddinExpress.MSO.ADXCommandBarButton(components)
        Me.cbbOpen = New AddinExpress.MSO.ADXCommandBarButton(components)
        Me.cbbOpenGet = New AddinExpress.MSO.ADXCommandBarButton(components)
        Me.cbbRestoreSource = New AddinExpress.MSO.ADXCommandBarButton(components)
        Me.cbbCopySource = New AddinExpress.MSO.ADXCommandBarButton(components)
        Me.cbbExpand = New AddinExpress.MSO.ADXCommandBarButton(components)
        Me.cbbShrink = New AddinExpress.MSO.ADXCommandBarButton(components)
        Me.cbbCSNG = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbCSPG = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbClose = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbCS = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbSearchText = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbNewTranslation = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbCleanUp = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbCompanion = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbProfileOptions = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mmFusion = New AddinExpress.MSO.ADXMainMenu(Me.components)
        Me.cbFusionMenu = New AddinExpress.MSO.ADXCommandBarPopup(Me.components)
        Me.mbStartTranslation = New AddinExpress.MSO.ADXCommandBarButton(components)
        Me.mbOpen = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbOpenGet = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.smCopyAndRestore = New AddinExpress.MSO.ADXCommandBarPopup(Me.components)
        Me.mbRestoreSource = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbCopySource = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.smSegment = New AddinExpress.MSO.ADXCommandBarPopup(Me.components)
        Me.mbExpand = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbShrink = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbNextSegment = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbPrevSegment = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbClose = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbCloseSave = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbSearchText = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbNewTranslation = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.smView = New AddinExpress.MSO.ADXCommandBarPopup(Me.components)
        Me.mbCompanion = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbProfileOptions = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.smTools = New AddinExpress.MSO.ADXCommandBarPopup(Me.components)
        Me.mbAnalyse = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbPretranslate = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbCleanup = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.smMisc = New AddinExpress.MSO.ADXCommandBarPopup(Me.components)
        Me.mbActivateSC = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbDisableSC = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbRestoreShape = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbRestoreSlide = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mbClearRefs = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbFixPres = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.rtFusion = New AddinExpress.MSO.ADXRibbonTab(Me.components)
        Me.rgStart = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbOpenPres = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rgCommon = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbCSNG = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.mbCSPG = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxRibbonSeparator1 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
        Me.rbCS = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxRibbonSeparator2 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
        Me.rbResore = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxRibbonSeparator3 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
        Me.rbNewTranslation = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxRibbonSeparator4 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
        Me.rbSearch = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxRibbonSeparator7 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
        Me.rmCommonMore = New AddinExpress.MSO.ADXRibbonMenu(Me.components)
        Me.rbOpen = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbClose = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rgSegment = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbExpand = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbShrink = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rgCopy = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbCopySource = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rgTools = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbAnalyyse = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbPretranslate = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbCleanup = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rgView = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbCompanion = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbProfileOptions = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rgMisc = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbShortcuts = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbActivateSC = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbDisableSC = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxRibbonSeparator5 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
        Me.rbRestoreShape = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbRestoreSlide = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxRibbonSeparator6 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
        Me.rbClearRefs = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbFixPres = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxRibbonButton1 = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.adxPowerPointEvents = New AddinExpress.MSO.ADXPowerPointAppEvents(Me.components)
        Me.ALT_P = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_DOWN = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.CTRL_ALT_HOME = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_HOME = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_UP = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_DEL = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_INSERT = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_SHIFT_N = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_SUBTRACT = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.SHIFT_ALT_END = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_END = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_ADD = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.CTRL_ALT_H = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.CTRL_SHIFT_O = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        '
        'ImageList1
        '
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
        '
        'ImageList32x32
        '
        Me.ImageList32x32.ImageStream = CType(resources.GetObject("ImageList32x32.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList32x32.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList32x32.Images.SetKeyName(0, "AddAsNewTranslation 32x32.png")
        Me.ImageList32x32.Images.SetKeyName(1, "CloseSegment 32x32.png")
        Me.ImageList32x32.Images.SetKeyName(2, "NextSegment 32x32.png")
        Me.ImageList32x32.Images.SetKeyName(3, "PreviousSegment 32x32.png")
        Me.ImageList32x32.Images.SetKeyName(4, "SegmentSearch 32x32.png")
        Me.ImageList32x32.Images.SetKeyName(5, "RestoreSegment 32x32.png")
        Me.ImageList32x32.Images.SetKeyName(6, "Translate.png")
        '
        'cbFusionBar
        '
        resources.ApplyResources(Me.cbFusionBar, "cbFusionBar")
        Me.cbFusionBar.CommandBarTag = "2bbb5155-90ca-4769-8bc1-5792640c39a4"
        Me.cbFusionBar.Controls.Add(Me.cbbStartTranslation)
        Me.cbFusionBar.Controls.Add(Me.cbbOpen)
        Me.cbFusionBar.Controls.Add(Me.cbbOpenGet)
        Me.cbFusionBar.Controls.Add(Me.cbbRestoreSource)
        Me.cbFusionBar.Controls.Add(Me.cbbCopySource)
        Me.cbFusionBar.Controls.Add(Me.cbbExpand)
        Me.cbFusionBar.Controls.Add(Me.cbbShrink)
        Me.cbFusionBar.Controls.Add(Me.cbbCSNG)
        Me.cbFusionBar.Controls.Add(Me.cbbCSPG)
        Me.cbFusionBar.Controls.Add(Me.cbbClose)
        Me.cbFusionBar.Controls.Add(Me.cbbCS)
        Me.cbFusionBar.Controls.Add(Me.cbbSearchText)
        Me.cbFusionBar.Controls.Add(Me.cbbNewTranslation)
        Me.cbFusionBar.Controls.Add(Me.cbbCleanUp)
        Me.cbFusionBar.Controls.Add(Me.cbbCompanion)
        Me.cbFusionBar.Controls.Add(Me.cbbProfileOptions)
        Me.cbFusionBar.Protection = AddinExpress.MSO.ADXMsoBarProtection.msoBarNoCustomize
        Me.cbFusionBar.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaPowerPoint
        Me.cbFusionBar.Temporary = True
        Me.cbFusionBar.UpdateCounter = 31
        '
        'cbbStartTranslation
        '
        resources.ApplyResources(Me.cbbStartTranslation, "cbbStartTranslation")
        Me.cbbStartTranslation.ControlTag = "755171ac-8966-4778-8bd1-e4f57ff947be"
        Me.cbbStartTranslation.Image = 31
        Me.cbbStartTranslation.ImageList = Me.ImageList1
        Me.cbbStartTranslation.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.cbbStartTranslation.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbStartTranslation.Temporary = True
        Me.cbbStartTranslation.UpdateCounter = 10
        '
        'cbbOpen
        '
        Me.cbbOpen.BeginGroup = True
        resources.ApplyResources(Me.cbbOpen, "cbbOpen")
        Me.cbbOpen.ControlTag = "caa09e93-74fb-4675-99d6-77224a306959"
        Me.cbbOpen.Image = 9
        Me.cbbOpen.ImageList = Me.ImageList1
        Me.cbbOpen.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbOpen.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbOpen.Temporary = True
        Me.cbbOpen.UpdateCounter = 20
        '
        'cbbOpenGet
        '
        resources.ApplyResources(Me.cbbOpenGet, "cbbOpenGet")
        Me.cbbOpenGet.ControlTag = "783258b1-7b35-4fb9-9026-fa3b5173b763"
        Me.cbbOpenGet.Image = 8
        Me.cbbOpenGet.ImageList = Me.ImageList1
        Me.cbbOpenGet.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbOpenGet.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbOpenGet.Temporary = True
        Me.cbbOpenGet.UpdateCounter = 19
        '
        'cbbRestoreSource
        '
        Me.cbbRestoreSource.BeginGroup = True
        resources.ApplyResources(Me.cbbRestoreSource, "cbbRestoreSource")
        Me.cbbRestoreSource.ControlTag = "84657b2e-fc7e-45cc-859a-f0df6df7c782"
        Me.cbbRestoreSource.Image = 14
        Me.cbbRestoreSource.ImageList = Me.ImageList1
        Me.cbbRestoreSource.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbRestoreSource.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbRestoreSource.Temporary = True
        Me.cbbRestoreSource.UpdateCounter = 19
        '
        'cbbCopySource
        '
        resources.ApplyResources(Me.cbbCopySource, "cbbCopySource")
        Me.cbbCopySource.ControlTag = "5ddf1b09-8f6c-4a95-807d-e54281caa661"
        Me.cbbCopySource.Image = 5
        Me.cbbCopySource.ImageList = Me.ImageList1
        Me.cbbCopySource.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbCopySource.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbCopySource.Temporary = True
        Me.cbbCopySource.UpdateCounter = 18
        '
        'cbbExpand
        '
        Me.cbbExpand.BeginGroup = True
        resources.ApplyResources(Me.cbbExpand, "cbbExpand")
        Me.cbbExpand.ControlTag = "27885c1f-6204-48df-a770-88b2b6664742"
        Me.cbbExpand.Image = 6
        Me.cbbExpand.ImageList = Me.ImageList1
        Me.cbbExpand.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbExpand.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbExpand.Temporary = True
        Me.cbbExpand.UpdateCounter = 19
        '
        'cbbShrink
        '
        resources.ApplyResources(Me.cbbShrink, "cbbShrink")
        Me.cbbShrink.ControlTag = "b17b9570-5383-4375-bc1d-af9727c83d87"
        Me.cbbShrink.Image = 13
        Me.cbbShrink.ImageList = Me.ImageList1
        Me.cbbShrink.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbShrink.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbShrink.Temporary = True
        Me.cbbShrink.UpdateCounter = 18
        '
        'cbbCSNG
        '
        Me.cbbCSNG.BeginGroup = True
        resources.ApplyResources(Me.cbbCSNG, "cbbCSNG")
        Me.cbbCSNG.ControlTag = "581146ad-e7af-49a4-9534-8bc20d7f456d"
        Me.cbbCSNG.Image = 7
        Me.cbbCSNG.ImageList = Me.ImageList1
        Me.cbbCSNG.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbCSNG.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbCSNG.Temporary = True
        Me.cbbCSNG.UpdateCounter = 21
        '
        'cbbCSPG
        '
        resources.ApplyResources(Me.cbbCSPG, "cbbCSPG")
        Me.cbbCSPG.ControlTag = "b240ddc5-c726-4f3f-8dd0-c45b378c3f7c"
        Me.cbbCSPG.Image = 12
        Me.cbbCSPG.ImageList = Me.ImageList1
        Me.cbbCSPG.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbCSPG.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbCSPG.Temporary = True
        Me.cbbCSPG.UpdateCounter = 18
        '
        'cbbClose
        '
        Me.cbbClose.BeginGroup = True
        resources.ApplyResources(Me.cbbClose, "cbbClose")
        Me.cbbClose.ControlTag = "51875632-9689-44cb-8c6e-e23fe4d16cdb"
        Me.cbbClose.Image = 4
        Me.cbbClose.ImageList = Me.ImageList1
        Me.cbbClose.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbClose.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbClose.Temporary = True
        Me.cbbClose.UpdateCounter = 19
        '
        'cbbCS
        '
        resources.ApplyResources(Me.cbbCS, "cbbCS")
        Me.cbbCS.ControlTag = "d15650e5-8224-4d2f-b527-e38f7d4701b2"
        Me.cbbCS.Image = 3
        Me.cbbCS.ImageList = Me.ImageList1
        Me.cbbCS.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbCS.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbCS.Temporary = True
        Me.cbbCS.UpdateCounter = 19
        '
        'cbbSearchText
        '
        resources.ApplyResources(Me.cbbSearchText, "cbbSearchText")
        Me.cbbSearchText.ControlTag = "c9edda06-ec7f-45cc-853e-685cb796728f"
        Me.cbbSearchText.Image = 16
        Me.cbbSearchText.ImageList = Me.ImageList1
        Me.cbbSearchText.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbSearchText.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbSearchText.Temporary = True
        Me.cbbSearchText.UpdateCounter = 20
        '
        'cbbNewTranslation
        '
        Me.cbbNewTranslation.BeginGroup = True
        resources.ApplyResources(Me.cbbNewTranslation, "cbbNewTranslation")
        Me.cbbNewTranslation.ControlTag = "e78d2078-5152-4570-bb9f-d36bd927cb1a"
        Me.cbbNewTranslation.Image = 0
        Me.cbbNewTranslation.ImageList = Me.ImageList1
        Me.cbbNewTranslation.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbNewTranslation.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbNewTranslation.Temporary = True
        Me.cbbNewTranslation.UpdateCounter = 18
        '
        'cbbCleanUp
        '
        Me.cbbCleanUp.BeginGroup = True
        resources.ApplyResources(Me.cbbCleanUp, "cbbCleanUp")
        Me.cbbCleanUp.ControlTag = "0b6a4e66-f161-4fe0-87f6-804a946d1782"
        Me.cbbCleanUp.Image = 2
        Me.cbbCleanUp.ImageList = Me.ImageList1
        Me.cbbCleanUp.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbCleanUp.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbCleanUp.Temporary = True
        Me.cbbCleanUp.UpdateCounter = 18
        '
        'cbbCompanion
        '
        Me.cbbCompanion.BeginGroup = True
        resources.ApplyResources(Me.cbbCompanion, "cbbCompanion")
        Me.cbbCompanion.ControlTag = "b673beda-680b-445b-a720-0b24976f16f8"
        Me.cbbCompanion.Image = 30
        Me.cbbCompanion.ImageList = Me.ImageList1
        Me.cbbCompanion.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.cbbCompanion.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbCompanion.Temporary = True
        Me.cbbCompanion.UpdateCounter = 18
        '
        'cbbProfileOptions
        '
        resources.ApplyResources(Me.cbbProfileOptions, "cbbProfileOptions")
        Me.cbbProfileOptions.ControlTag = "737ce0ab-0bd5-428c-b669-ad4552e9e9aa"
        Me.cbbProfileOptions.Image = 10
        Me.cbbProfileOptions.ImageList = Me.ImageList1
        Me.cbbProfileOptions.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbProfileOptions.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.cbbProfileOptions.Temporary = True
        Me.cbbProfileOptions.UpdateCounter = 17
        '
        'mmFusion
        '
        resources.ApplyResources(Me.mmFusion, "mmFusion")
        Me.mmFusion.CommandBarTag = "47e0a7c2-bc6c-4208-8e4c-9c08a1cbdb5e"
        Me.mmFusion.Controls.Add(Me.cbFusionMenu)
        Me.mmFusion.SupportedApp = AddinExpress.MSO.ADXOfficeHostApp.ohaPowerPoint
        Me.mmFusion.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaPowerPoint
        Me.mmFusion.Temporary = True
        Me.mmFusion.UpdateCounter = 23
        '
        'cbFusionMenu
        '
        resources.ApplyResources(Me.cbFusionMenu, "cbFusionMenu")
        Me.cbFusionMenu.Controls.Add(Me.mbStartTranslation)
        Me.cbFusionMenu.Controls.Add(Me.mbOpen)
        Me.cbFusionMenu.Controls.Add(Me.mbOpenGet)
        Me.cbFusionMenu.Controls.Add(Me.smCopyAndRestore)
        Me.cbFusionMenu.Controls.Add(Me.smSegment)
        Me.cbFusionMenu.Controls.Add(Me.mbNextSegment)
        Me.cbFusionMenu.Controls.Add(Me.mbPrevSegment)
        Me.cbFusionMenu.Controls.Add(Me.mbClose)
        Me.cbFusionMenu.Controls.Add(Me.mbCloseSave)
        Me.cbFusionMenu.Controls.Add(Me.mbSearchText)
        Me.cbFusionMenu.Controls.Add(Me.mbNewTranslation)
        Me.cbFusionMenu.Controls.Add(Me.smView)
        Me.cbFusionMenu.Controls.Add(Me.smTools)
        Me.cbFusionMenu.Controls.Add(Me.smMisc)
        Me.cbFusionMenu.ControlTag = "3af1d052-d2f6-4a71-b7c8-207f7e45754e"
        Me.cbFusionMenu.OlExplorerItemTypes = CType(0, AddinExpress.MSO.ADXOlExplorerItemTypes)
        Me.cbFusionMenu.OlInspectorItemTypes = CType(0, AddinExpress.MSO.ADXOlInspectorItemTypes)
        Me.cbFusionMenu.Temporary = True
        Me.cbFusionMenu.UpdateCounter = 6
        '
        'mbStartTranslation
        '
        resources.ApplyResources(Me.mbStartTranslation, "mbStartTranslation")
        Me.mbStartTranslation.ControlTag = "f4afbe45-82b7-47e6-936e-f290765bcfc1"
        Me.mbStartTranslation.Image = 31
        Me.mbStartTranslation.ImageList = Me.ImageList1
        Me.mbStartTranslation.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mbStartTranslation.Temporary = True
        Me.mbStartTranslation.UpdateCounter = 13
        '
        'mbOpen
        '
        Me.mbOpen.BeginGroup = True
        resources.ApplyResources(Me.mbOpen, "mbOpen")
        Me.mbOpen.ControlTag = "4e35d888-ee5c-428b-9581-a75d6dbbb29e"
        Me.mbOpen.Image = 9
        Me.mbOpen.ImageList = Me.ImageList1
        Me.mbOpen.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbOpen.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbOpen.Temporary = True
        Me.mbOpen.UpdateCounter = 25
        '
        'mbOpenGet
        '
        resources.ApplyResources(Me.mbOpenGet, "mbOpenGet")
        Me.mbOpenGet.ControlTag = "622ce6cd-1a74-472a-91cd-f0d8c1bd9643"
        Me.mbOpenGet.Image = 8
        Me.mbOpenGet.ImageList = Me.ImageList1
        Me.mbOpenGet.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbOpenGet.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbOpenGet.Temporary = True
        Me.mbOpenGet.UpdateCounter = 24
        '
        'smCopyAndRestore
        '
        Me.smCopyAndRestore.BeginGroup = True
        resources.ApplyResources(Me.smCopyAndRestore, "smCopyAndRestore")
        Me.smCopyAndRestore.Controls.Add(Me.mbRestoreSource)
        Me.smCopyAndRestore.Controls.Add(Me.mbCopySource)
        Me.smCopyAndRestore.ControlTag = "85e7dc57-77d1-43af-ad35-e290e0e6594a"
        Me.smCopyAndRestore.Temporary = True
        Me.smCopyAndRestore.UpdateCounter = 7
        '
        'mbRestoreSource
        '
        resources.ApplyResources(Me.mbRestoreSource, "mbRestoreSource")
        Me.mbRestoreSource.ControlTag = "a428c74d-0e61-499a-a34b-c75fa3072d4b"
        Me.mbRestoreSource.Image = 14
        Me.mbRestoreSource.ImageList = Me.ImageList1
        Me.mbRestoreSource.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbRestoreSource.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbRestoreSource.Temporary = True
        Me.mbRestoreSource.UpdateCounter = 26
        '
        'mbCopySource
        '
        resources.ApplyResources(Me.mbCopySource, "mbCopySource")
        Me.mbCopySource.ControlTag = "ebe38a85-6e8b-4058-bba6-1cfb2f6494f7"
        Me.mbCopySource.Image = 5
        Me.mbCopySource.ImageList = Me.ImageList1
        Me.mbCopySource.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbCopySource.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbCopySource.Temporary = True
        Me.mbCopySource.UpdateCounter = 22
        '
        'smSegment
        '
        resources.ApplyResources(Me.smSegment, "smSegment")
        Me.smSegment.Controls.Add(Me.mbExpand)
        Me.smSegment.Controls.Add(Me.mbShrink)
        Me.smSegment.ControlTag = "9c231c31-9cad-4e8a-aa40-5e2cda66b4f8"
        Me.smSegment.Temporary = True
        Me.smSegment.UpdateCounter = 4
        '
        'mbExpand
        '
        resources.ApplyResources(Me.mbExpand, "mbExpand")
        Me.mbExpand.ControlTag = "8266f9b4-fb1a-42bc-9dca-2df800465f9e"
        Me.mbExpand.Image = 6
        Me.mbExpand.ImageList = Me.ImageList1
        Me.mbExpand.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbExpand.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbExpand.Temporary = True
        Me.mbExpand.UpdateCounter = 24
        '
        'mbShrink
        '
        resources.ApplyResources(Me.mbShrink, "mbShrink")
        Me.mbShrink.ControlTag = "c3964866-3061-4f66-b781-a0fb2ec0ce97"
        Me.mbShrink.Image = 13
        Me.mbShrink.ImageList = Me.ImageList1
        Me.mbShrink.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbShrink.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbShrink.Temporary = True
        Me.mbShrink.UpdateCounter = 22
        '
        'mbNextSegment
        '
        resources.ApplyResources(Me.mbNextSegment, "mbNextSegment")
        Me.mbNextSegment.ControlTag = "4c0ca4d4-b28a-45ca-8415-bf57b6c564cb"
        Me.mbNextSegment.Image = 7
        Me.mbNextSegment.ImageList = Me.ImageList1
        Me.mbNextSegment.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbNextSegment.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbNextSegment.Temporary = True
        Me.mbNextSegment.UpdateCounter = 23
        '
        'mbPrevSegment
        '
        resources.ApplyResources(Me.mbPrevSegment, "mbPrevSegment")
        Me.mbPrevSegment.ControlTag = "2523aaea-3c17-4878-bc53-4cc9fce22ac9"
        Me.mbPrevSegment.Image = 12
        Me.mbPrevSegment.ImageList = Me.ImageList1
        Me.mbPrevSegment.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbPrevSegment.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbPrevSegment.Temporary = True
        Me.mbPrevSegment.UpdateCounter = 26
        '
        'mbClose
        '
        Me.mbClose.BeginGroup = True
        resources.ApplyResources(Me.mbClose, "mbClose")
        Me.mbClose.ControlTag = "9f5719cc-d178-41f3-9408-a32258db775c"
        Me.mbClose.Image = 4
        Me.mbClose.ImageList = Me.ImageList1
        Me.mbClose.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbClose.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbClose.Temporary = True
        Me.mbClose.UpdateCounter = 23
        '
        'mbCloseSave
        '
        resources.ApplyResources(Me.mbCloseSave, "mbCloseSave")
        Me.mbCloseSave.ControlTag = "e419b911-dcac-49f8-8d0e-a08a76e99509"
        Me.mbCloseSave.Image = 3
        Me.mbCloseSave.ImageList = Me.ImageList1
        Me.mbCloseSave.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbCloseSave.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbCloseSave.Temporary = True
        Me.mbCloseSave.UpdateCounter = 22
        '
        'mbSearchText
        '
        Me.mbSearchText.BeginGroup = True
        resources.ApplyResources(Me.mbSearchText, "mbSearchText")
        Me.mbSearchText.ControlTag = "5621b217-5bd9-4b3b-821f-15c9fbe2c4bf"
        Me.mbSearchText.Image = 16
        Me.mbSearchText.ImageList = Me.ImageList1
        Me.mbSearchText.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbSearchText.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbSearchText.Temporary = True
        Me.mbSearchText.UpdateCounter = 23
        '
        'mbNewTranslation
        '
        Me.mbNewTranslation.BeginGroup = True
        resources.ApplyResources(Me.mbNewTranslation, "mbNewTranslation")
        Me.mbNewTranslation.ControlTag = "06be2a86-2dc4-4aa8-aacb-96a726e06cbf"
        Me.mbNewTranslation.Image = 0
        Me.mbNewTranslation.ImageList = Me.ImageList1
        Me.mbNewTranslation.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbNewTranslation.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbNewTranslation.Temporary = True
        Me.mbNewTranslation.UpdateCounter = 23
        '
        'smView
        '
        Me.smView.BeginGroup = True
        resources.ApplyResources(Me.smView, "smView")
        Me.smView.Controls.Add(Me.mbCompanion)
        Me.smView.Controls.Add(Me.mbProfileOptions)
        Me.smView.ControlTag = "e89bf607-2cc2-401c-adb3-d733baa9386e"
        Me.smView.Temporary = True
        Me.smView.UpdateCounter = 6
        '
        'mbCompanion
        '
        Me.mbCompanion.BeginGroup = True
        resources.ApplyResources(Me.mbCompanion, "mbCompanion")
        Me.mbCompanion.ControlTag = "5634a7ee-1f43-4da5-bf13-c8f8d1edc7c9"
        Me.mbCompanion.Image = 30
        Me.mbCompanion.ImageList = Me.ImageList1
        Me.mbCompanion.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mbCompanion.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbCompanion.Temporary = True
        Me.mbCompanion.UpdateCounter = 22
        '
        'mbProfileOptions
        '
        resources.ApplyResources(Me.mbProfileOptions, "mbProfileOptions")
        Me.mbProfileOptions.ControlTag = "1bf22a65-1011-4b83-8977-2d447398ed88"
        Me.mbProfileOptions.Image = 10
        Me.mbProfileOptions.ImageList = Me.ImageList1
        Me.mbProfileOptions.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbProfileOptions.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbProfileOptions.Temporary = True
        Me.mbProfileOptions.UpdateCounter = 21
        '
        'smTools
        '
        Me.smTools.BeginGroup = True
        resources.ApplyResources(Me.smTools, "smTools")
        Me.smTools.Controls.Add(Me.mbAnalyse)
        Me.smTools.Controls.Add(Me.mbPretranslate)
        Me.smTools.Controls.Add(Me.mbCleanup)
        Me.smTools.ControlTag = "4a708802-5cc4-4d0e-bf07-b3a46441c0e5"
        Me.smTools.Temporary = True
        Me.smTools.UpdateCounter = 6
        '
        'mbAnalyse
        '
        resources.ApplyResources(Me.mbAnalyse, "mbAnalyse")
        Me.mbAnalyse.ControlTag = "0de27f98-696b-452e-a36a-e7bc1f1b206f"
        Me.mbAnalyse.Image = 1
        Me.mbAnalyse.ImageList = Me.ImageList1
        Me.mbAnalyse.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbAnalyse.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbAnalyse.Temporary = True
        Me.mbAnalyse.UpdateCounter = 16
        '
        'mbPretranslate
        '
        resources.ApplyResources(Me.mbPretranslate, "mbPretranslate")
        Me.mbPretranslate.ControlTag = "113ddb5f-a19e-455f-94cd-3fe5c299ea8a"
        Me.mbPretranslate.Image = 11
        Me.mbPretranslate.ImageList = Me.ImageList1
        Me.mbPretranslate.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbPretranslate.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbPretranslate.Temporary = True
        Me.mbPretranslate.UpdateCounter = 18
        '
        'mbCleanup
        '
        resources.ApplyResources(Me.mbCleanup, "mbCleanup")
        Me.mbCleanup.ControlTag = "5d999c6b-2ff8-4122-82ac-90e7c94987fe"
        Me.mbCleanup.Image = 2
        Me.mbCleanup.ImageList = Me.ImageList1
        Me.mbCleanup.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbCleanup.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mbCleanup.Temporary = True
        Me.mbCleanup.UpdateCounter = 21
        '
        'smMisc
        '
        resources.ApplyResources(Me.smMisc, "smMisc")
        Me.smMisc.Controls.Add(Me.mbActivateSC)
        Me.smMisc.Controls.Add(Me.mbDisableSC)
        Me.smMisc.Controls.Add(Me.mbRestoreShape)
        Me.smMisc.Controls.Add(Me.mbRestoreSlide)
        Me.smMisc.Controls.Add(Me.mbClearRefs)
        Me.smMisc.Controls.Add(Me.cbFixPres)
        Me.smMisc.ControlTag = "d375e624-906d-4d67-b767-a38aa5b24702"
        Me.smMisc.Temporary = True
        Me.smMisc.UpdateCounter = 5
        '
        'mbActivateSC
        '
        resources.ApplyResources(Me.mbActivateSC, "mbActivateSC")
        Me.mbActivateSC.ControlTag = "51983ac3-4e5e-45a5-8fcf-00c33d1aa7a4"
        Me.mbActivateSC.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mbActivateSC.Temporary = True
        Me.mbActivateSC.UpdateCounter = 5
        '
        'mbDisableSC
        '
        resources.ApplyResources(Me.mbDisableSC, "mbDisableSC")
        Me.mbDisableSC.ControlTag = "39c09805-a638-47bb-b35e-9442afa63014"
        Me.mbDisableSC.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mbDisableSC.Temporary = True
        Me.mbDisableSC.UpdateCounter = 5
        '
        'mbRestoreShape
        '
        Me.mbRestoreShape.BeginGroup = True
        resources.ApplyResources(Me.mbRestoreShape, "mbRestoreShape")
        Me.mbRestoreShape.ControlTag = "55ed7422-fcd7-4b69-8ab8-3e74fd993906"
        Me.mbRestoreShape.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mbRestoreShape.Temporary = True
        Me.mbRestoreShape.UpdateCounter = 6
        '
        'mbRestoreSlide
        '
        resources.ApplyResources(Me.mbRestoreSlide, "mbRestoreSlide")
        Me.mbRestoreSlide.ControlTag = "f8984e40-02da-47d9-95e7-522a42b99f73"
        Me.mbRestoreSlide.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mbRestoreSlide.Temporary = True
        Me.mbRestoreSlide.UpdateCounter = 5
        '
        'mbClearRefs
        '
        resources.ApplyResources(Me.mbClearRefs, "mbClearRefs")
        Me.mbClearRefs.ControlTag = "5123833d-1d46-4a82-944f-d24df2e92a18"
        Me.mbClearRefs.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mbClearRefs.Temporary = True
        Me.mbClearRefs.UpdateCounter = 5
        '
        'cbFixPres
        '
        resources.ApplyResources(Me.cbFixPres, "cbFixPres")
        Me.cbFixPres.ControlTag = "d25828c7-1e1a-495e-90eb-ee4f4a560207"
        Me.cbFixPres.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.cbFixPres.Temporary = True
        Me.cbFixPres.UpdateCounter = 6
        '
        'rtFusion
        '
        resources.ApplyResources(Me.rtFusion, "rtFusion")
        Me.rtFusion.Controls.Add(Me.rgStart)
        Me.rtFusion.Controls.Add(Me.rgCommon)
        Me.rtFusion.Controls.Add(Me.rgSegment)
        Me.rtFusion.Controls.Add(Me.rgCopy)
        Me.rtFusion.Controls.Add(Me.rgTools)
        Me.rtFusion.Controls.Add(Me.rgView)
        Me.rtFusion.Controls.Add(Me.rgMisc)
        Me.rtFusion.Id = "adxRibbonTab_622e58d5303347d39225fd0963e9d724"
        Me.rtFusion.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rgStart
        '
        resources.ApplyResources(Me.rgStart, "rgStart")
        Me.rgStart.Controls.Add(Me.rbOpenPres)
        Me.rgStart.Id = "adxRibbonGroup_2a6a9c173b1945bcb16660891992b27e"
        Me.rgStart.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rgStart.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rbOpenPres
        '
        resources.ApplyResources(Me.rbOpenPres, "rbOpenPres")
        Me.rbOpenPres.Id = "adxRibbonButton_9c1c664c925f442aafcfa1d439ff9d9c"
        Me.rbOpenPres.Image = 6
        Me.rbOpenPres.ImageList = Me.ImageList32x32
        Me.rbOpenPres.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbOpenPres.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        Me.rbOpenPres.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'rgCommon
        '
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
        Me.rgCommon.Controls.Add(Me.AdxRibbonSeparator7)
        Me.rgCommon.Controls.Add(Me.rmCommonMore)
        Me.rgCommon.Id = "adxRibbonGroup_2998fa6eb6a34b3e8d7ad76b1bcc83c8"
        Me.rgCommon.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rgCommon.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rbCSNG
        '
        resources.ApplyResources(Me.rbCSNG, "rbCSNG")
        Me.rbCSNG.Id = "adxRibbonButton_c931aa5fe76d4212b239387359d73278"
        Me.rbCSNG.Image = 2
        Me.rbCSNG.ImageList = Me.ImageList32x32
        Me.rbCSNG.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbCSNG.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        Me.rbCSNG.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'mbCSPG
        '
        resources.ApplyResources(Me.mbCSPG, "mbCSPG")
        Me.mbCSPG.Id = "adxRibbonButton_96fdcf6414d2487cbf1a551de8c16a49"
        Me.mbCSPG.Image = 3
        Me.mbCSPG.ImageList = Me.ImageList32x32
        Me.mbCSPG.ImageTransparentColor = System.Drawing.Color.Silver
        Me.mbCSPG.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        Me.mbCSPG.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'AdxRibbonSeparator1
        '
        Me.AdxRibbonSeparator1.Id = "adxRibbonSeparator_85d74617e04941d8aad7482bcee5ad34"
        Me.AdxRibbonSeparator1.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rbCS
        '
        resources.ApplyResources(Me.rbCS, "rbCS")
        Me.rbCS.Id = "adxRibbonButton_582fb827675d4b2e80adec0301f5e6ca"
        Me.rbCS.Image = 1
        Me.rbCS.ImageList = Me.ImageList32x32
        Me.rbCS.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbCS.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        Me.rbCS.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'AdxRibbonSeparator2
        '
        Me.AdxRibbonSeparator2.Id = "adxRibbonSeparator_ee7f9a10aa4746269f94d501d6f7fe25"
        Me.AdxRibbonSeparator2.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rbResore
        '
        resources.ApplyResources(Me.rbResore, "rbResore")
        Me.rbResore.Id = "adxRibbonButton_615d4970acce4d72af3b927b55232fb7"
        Me.rbResore.Image = 5
        Me.rbResore.ImageList = Me.ImageList32x32
        Me.rbResore.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbResore.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        Me.rbResore.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'AdxRibbonSeparator3
        '
        Me.AdxRibbonSeparator3.Id = "adxRibbonSeparator_987787ee8b0d48969eb0a3916eec781b"
        Me.AdxRibbonSeparator3.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rbNewTranslation
        '
        resources.ApplyResources(Me.rbNewTranslation, "rbNewTranslation")
        Me.rbNewTranslation.Id = "adxRibbonButton_4f48c345d5644e6eb44136370c063bfc"
        Me.rbNewTranslation.Image = 0
        Me.rbNewTranslation.ImageList = Me.ImageList32x32
        Me.rbNewTranslation.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbNewTranslation.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        Me.rbNewTranslation.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'AdxRibbonSeparator4
        '
        Me.AdxRibbonSeparator4.Id = "adxRibbonSeparator_fadeb10a4a144d009fe1a36ca1cf9e62"
        Me.AdxRibbonSeparator4.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rbSearch
        '
        resources.ApplyResources(Me.rbSearch, "rbSearch")
        Me.rbSearch.Id = "adxRibbonButton_62651a2c162643f691fb1c1cd1567774"
        Me.rbSearch.Image = 4
        Me.rbSearch.ImageList = Me.ImageList32x32
        Me.rbSearch.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbSearch.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        Me.rbSearch.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'AdxRibbonSeparator7
        '
        Me.AdxRibbonSeparator7.Id = "adxRibbonSeparator_f0f2a66995b241bfbf139d0b8ac5359b"
        Me.AdxRibbonSeparator7.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rmCommonMore
        '
        resources.ApplyResources(Me.rmCommonMore, "rmCommonMore")
        Me.rmCommonMore.Controls.Add(Me.rbOpen)
        Me.rmCommonMore.Controls.Add(Me.rbClose)
        Me.rmCommonMore.Id = "adxRibbonMenu_e4fb5b0c68ba4bdbbeda0b8562bf3d83"
        Me.rmCommonMore.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rmCommonMore.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rbOpen
        '
        resources.ApplyResources(Me.rbOpen, "rbOpen")
        Me.rbOpen.Id = "adxRibbonButton_9ea29889e0514829a102f483b507bbd5"
        Me.rbOpen.Image = 9
        Me.rbOpen.ImageList = Me.ImageList1
        Me.rbOpen.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbOpen.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rbClose
        '
        resources.ApplyResources(Me.rbClose, "rbClose")
        Me.rbClose.Id = "adxRibbonButton_31e0071629fe49d5a43986132f2cf357"
        Me.rbClose.Image = 4
        Me.rbClose.ImageList = Me.ImageList1
        Me.rbClose.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbClose.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rgSegment
        '
        resources.ApplyResources(Me.rgSegment, "rgSegment")
        Me.rgSegment.Controls.Add(Me.rbExpand)
        Me.rgSegment.Controls.Add(Me.rbShrink)
        Me.rgSegment.Id = "adxRibbonGroup_aeebfd70fe524f0f940cb13eeafac657"
        Me.rgSegment.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rgSegment.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rbExpand
        '
        resources.ApplyResources(Me.rbExpand, "rbExpand")
        Me.rbExpand.Id = "adxRibbonButton_8f79603874a943768ae58914ece24f62"
        Me.rbExpand.Image = 6
        Me.rbExpand.ImageList = Me.ImageList1
        Me.rbExpand.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbExpand.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rbShrink
        '
        resources.ApplyResources(Me.rbShrink, "rbShrink")
        Me.rbShrink.Id = "adxRibbonButton_d060bcb727954ac7b3bdc34a722f938a"
        Me.rbShrink.Image = 13
        Me.rbShrink.ImageList = Me.ImageList1
        Me.rbShrink.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbShrink.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rgCopy
        '
        resources.ApplyResources(Me.rgCopy, "rgCopy")
        Me.rgCopy.Controls.Add(Me.rbCopySource)
        Me.rgCopy.Id = "adxRibbonGroup_fb0fc701ccda47edb1f9496cd2a7c649"
        Me.rgCopy.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rgCopy.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rbCopySource
        '
        resources.ApplyResources(Me.rbCopySource, "rbCopySource")
        Me.rbCopySource.Id = "adxRibbonButton_21441f14cada43efba66590bc03efa38"
        Me.rbCopySource.Image = 5
        Me.rbCopySource.ImageList = Me.ImageList1
        Me.rbCopySource.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbCopySource.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rgTools
        '
        resources.ApplyResources(Me.rgTools, "rgTools")
        Me.rgTools.Controls.Add(Me.rbAnalyyse)
        Me.rgTools.Controls.Add(Me.rbPretranslate)
        Me.rgTools.Controls.Add(Me.rbCleanup)
        Me.rgTools.Id = "adxRibbonGroup_a2d79246030b4c298fed6363ded60c39"
        Me.rgTools.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rgTools.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rbAnalyyse
        '
        resources.ApplyResources(Me.rbAnalyyse, "rbAnalyyse")
        Me.rbAnalyyse.Id = "adxRibbonButton_5ea0fdae29e645e6a734d5a874a5845d"
        Me.rbAnalyyse.Image = 1
        Me.rbAnalyyse.ImageList = Me.ImageList1
        Me.rbAnalyyse.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbAnalyyse.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rbPretranslate
        '
        resources.ApplyResources(Me.rbPretranslate, "rbPretranslate")
        Me.rbPretranslate.Id = "adxRibbonButton_7b9f7ed9618048ee8057c8e54c718b40"
        Me.rbPretranslate.Image = 11
        Me.rbPretranslate.ImageList = Me.ImageList1
        Me.rbPretranslate.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbPretranslate.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rbCleanup
        '
        resources.ApplyResources(Me.rbCleanup, "rbCleanup")
        Me.rbCleanup.Id = "adxRibbonButton_583241b6b4ac45c48bb1b1f31a3266b0"
        Me.rbCleanup.Image = 2
        Me.rbCleanup.ImageList = Me.ImageList1
        Me.rbCleanup.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbCleanup.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rgView
        '
        resources.ApplyResources(Me.rgView, "rgView")
        Me.rgView.Controls.Add(Me.rbCompanion)
        Me.rgView.Controls.Add(Me.rbProfileOptions)
        Me.rgView.Id = "adxRibbonGroup_843ba5942c1d4497af29c322dc9eea84"
        Me.rgView.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rgView.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rbCompanion
        '
        resources.ApplyResources(Me.rbCompanion, "rbCompanion")
        Me.rbCompanion.Id = "adxRibbonButton_5ba1584fc3274a2684b87ac7d6fc175f"
        Me.rbCompanion.Image = 30
        Me.rbCompanion.ImageList = Me.ImageList1
        Me.rbCompanion.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbCompanion.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rbProfileOptions
        '
        resources.ApplyResources(Me.rbProfileOptions, "rbProfileOptions")
        Me.rbProfileOptions.Id = "adxRibbonButton_eb0eee5aa69c4f778c730a08498fafc8"
        Me.rbProfileOptions.Image = 10
        Me.rbProfileOptions.ImageList = Me.ImageList1
        Me.rbProfileOptions.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbProfileOptions.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rgMisc
        '
        resources.ApplyResources(Me.rgMisc, "rgMisc")
        Me.rgMisc.Controls.Add(Me.rbShortcuts)
        Me.rgMisc.Controls.Add(Me.rbActivateSC)
        Me.rgMisc.Controls.Add(Me.rbDisableSC)
        Me.rgMisc.Controls.Add(Me.AdxRibbonSeparator5)
        Me.rgMisc.Controls.Add(Me.rbRestoreShape)
        Me.rgMisc.Controls.Add(Me.rbRestoreSlide)
        Me.rgMisc.Controls.Add(Me.AdxRibbonSeparator6)
        Me.rgMisc.Controls.Add(Me.rbClearRefs)
        Me.rgMisc.Controls.Add(Me.rbFixPres)
        Me.rgMisc.Controls.Add(Me.AdxRibbonButton1)
        Me.rgMisc.Id = "adxRibbonGroup_4be64a4cded543b287092f89a5444f41"
        Me.rgMisc.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rgMisc.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rbShortcuts
        '
        resources.ApplyResources(Me.rbShortcuts, "rbShortcuts")
        Me.rbShortcuts.Enabled = False
        Me.rbShortcuts.Id = "adxRibbonButton_611a2e463df44a73af35b58ba3316d39"
        Me.rbShortcuts.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbShortcuts.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        Me.rbShortcuts.Visible = False
        '
        'rbActivateSC
        '
        resources.ApplyResources(Me.rbActivateSC, "rbActivateSC")
        Me.rbActivateSC.Id = "adxRibbonButton_829eb2ef5f364f6fa5c2ea0f5bb5ac75"
        Me.rbActivateSC.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbActivateSC.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rbDisableSC
        '
        resources.ApplyResources(Me.rbDisableSC, "rbDisableSC")
        Me.rbDisableSC.Id = "adxRibbonButton_d7e3e4291bbb4defb9af63d5705f1727"
        Me.rbDisableSC.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbDisableSC.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'AdxRibbonSeparator5
        '
        Me.AdxRibbonSeparator5.Id = "adxRibbonSeparator_380ac5bd776d45c1a9c8b24e454fb1aa"
        Me.AdxRibbonSeparator5.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rbRestoreShape
        '
        resources.ApplyResources(Me.rbRestoreShape, "rbRestoreShape")
        Me.rbRestoreShape.Id = "adxRibbonButton_b7039c0c919346f1bc29862eb7c3e853"
        Me.rbRestoreShape.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbRestoreShape.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rbRestoreSlide
        '
        resources.ApplyResources(Me.rbRestoreSlide, "rbRestoreSlide")
        Me.rbRestoreSlide.Id = "adxRibbonButton_f939a13ae2eb4474a34a8830a7795ce7"
        Me.rbRestoreSlide.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbRestoreSlide.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'AdxRibbonSeparator6
        '
        Me.AdxRibbonSeparator6.Id = "adxRibbonSeparator_5e6b7a0dcf844ca8971e3cc5e08035df"
        Me.AdxRibbonSeparator6.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rbClearRefs
        '
        resources.ApplyResources(Me.rbClearRefs, "rbClearRefs")
        Me.rbClearRefs.Id = "adxRibbonButton_348c4d560a224ecb89ecfe1f13581059"
        Me.rbClearRefs.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbClearRefs.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'rbFixPres
        '
        resources.ApplyResources(Me.rbFixPres, "rbFixPres")
        Me.rbFixPres.Id = "adxRibbonButton_c0874992777442d389df2b962ef2d7ce"
        Me.rbFixPres.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbFixPres.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        '
        'AdxRibbonButton1
        '
        resources.ApplyResources(Me.AdxRibbonButton1, "AdxRibbonButton1")
        Me.AdxRibbonButton1.Id = "adxRibbonButton_f5df72a765a7419ba5a9e4484cfd4879"
        Me.AdxRibbonButton1.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.AdxRibbonButton1.Ribbons = CType(4194304L, AddinExpress.MSO.ADXRibbons)
        Me.AdxRibbonButton1.Visible = False
        '
        'adxPowerPointEvents
        '
        '
        'ALT_P
        '
        resources.ApplyResources(Me.ALT_P, "ALT_P")
        Me.ALT_P.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaPowerPoint
        '
        'ALT_DOWN
        '
        resources.ApplyResources(Me.ALT_DOWN, "ALT_DOWN")
        Me.ALT_DOWN.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaPowerPoint
        '
        'CTRL_ALT_HOME
        '
        resources.ApplyResources(Me.CTRL_ALT_HOME, "CTRL_ALT_HOME")
        Me.CTRL_ALT_HOME.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaPowerPoint
        '
        'ALT_HOME
        '
        resources.ApplyResources(Me.ALT_HOME, "ALT_HOME")
        Me.ALT_HOME.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaPowerPoint
        '
        'ALT_UP
        '
        resources.ApplyResources(Me.ALT_UP, "ALT_UP")
        Me.ALT_UP.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaPowerPoint
        '
        'ALT_DEL
        '
        resources.ApplyResources(Me.ALT_DEL, "ALT_DEL")
        Me.ALT_DEL.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaPowerPoint
        '
        'ALT_INSERT
        '
        resources.ApplyResources(Me.ALT_INSERT, "ALT_INSERT")
        Me.ALT_INSERT.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaPowerPoint
        '
        'ALT_SHIFT_N
        '
        resources.ApplyResources(Me.ALT_SHIFT_N, "ALT_SHIFT_N")
        Me.ALT_SHIFT_N.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaPowerPoint
        '
        'ALT_SUBTRACT
        '
        resources.ApplyResources(Me.ALT_SUBTRACT, "ALT_SUBTRACT")
        Me.ALT_SUBTRACT.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaPowerPoint
        '
        'SHIFT_ALT_END
        '
        resources.ApplyResources(Me.SHIFT_ALT_END, "SHIFT_ALT_END")
        Me.SHIFT_ALT_END.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaPowerPoint
        '
        'ALT_END
        '
        resources.ApplyResources(Me.ALT_END, "ALT_END")
        Me.ALT_END.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaPowerPoint
        '
        'ALT_ADD
        '
        resources.ApplyResources(Me.ALT_ADD, "ALT_ADD")
        Me.ALT_ADD.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaPowerPoint
        '
        'CTRL_ALT_H
        '
        resources.ApplyResources(Me.CTRL_ALT_H, "CTRL_ALT_H")
        Me.CTRL_ALT_H.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaPowerPoint
        '
        'CTRL_SHIFT_O
        '
        resources.ApplyResources(Me.CTRL_SHIFT_O, "CTRL_SHIFT_O")
        Me.CTRL_SHIFT_O.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaPowerPoint
        '
        'AddinModule
        '
        resources.ApplyResources(Me, "$this")
        Me.HandleShortcuts = True
        Me.RegisterForAllUsers = True
        Me.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaPowerPoint

    End Sub

#Region "Add-in Express automatic code"

    'Required by Add-in Express - do not modify
    'the methods within this region

    Public Overrides Function GetContainer() As System.ComponentModel.IContainer
        If components Is Nothing Then
            components = New System.ComponentModel.Container
        End If
        Return components
    End Function

    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub AddinRegister(ByVal t As System.Type)
        AddinExpress.MSO.ADXAddinModule.ADXRegister(t)
    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub AddinUnregister(ByVal t As System.Type)
        AddinExpress.MSO.ADXAddinModule.ADXUnregister(t)
    End Sub

    Public Overrides Sub UninstallControls()
        MyBase.UninstallControls()
    End Sub

#End Region

End Class
