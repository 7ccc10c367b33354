Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports AddinExpress.MSO
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel


''' <summary>
''' The Guid and ProgId identify this add-in in COM registration, so changing either registers it as
''' a different add-in. AutoDual also puts every public member, including the Ext_ entry points, on
''' the class's COM interface.
''' </summary>
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
<Guid("02593C80-B7A3-4094-ABDA-DDA0CD0E5B60")> _
<ProgId("FusionExcelAddin.AddinModule")> _
Public Class AddinModule
    Inherits ADXAddinModule

    ''' <summary>
    ''' The Image properties in InitializeComponent are indexes into these lists, so reordering the
    ''' images changes the icons. The 32x32 list is used only by the large ribbon buttons.
    ''' </summary>
    Friend WithEvents ImageList16x16 As System.Windows.Forms.ImageList
    Friend WithEvents ImageList32x32 As System.Windows.Forms.ImageList
    ''' <summary>
    ''' Toolbar with seven icon-only buttons. Temporary = True means Office does not keep it between
    ''' sessions, and adxMsoBarNoCustomize stops users from rearranging it. BeginGroup on
    ''' cbbOpenCell and cbbDisplayPair splits it into three groups: open book, cell actions, and
    ''' display.
    ''' </summary>
    Friend WithEvents cbExcelBar As AddinExpress.MSO.ADXCommandBar
    Friend WithEvents cbOpenForTranslation As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cbbOpenCell As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cbbCloseCell As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cbbRestoreCell As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cbbDisplayPair As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cbbCompanion As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cbbProfileOptions As AddinExpress.MSO.ADXCommandBarButton
    ''' <summary>
    ''' Classic main menu entry. Its only child is the cbFusionMenu popup, which holds the commands
    ''' plus the nested Tools and Misc popups, in the order they are added in InitializeComponent.
    ''' </summary>
    Friend WithEvents mmExcel As AddinExpress.MSO.ADXMainMenu
    Friend WithEvents cbFusionMenu As AddinExpress.MSO.ADXCommandBarPopup
    Friend WithEvents cmbStartTranslation As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cmbOpenSelection As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cmbClose As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cmbRestore As AddinExpress.MSO.ADXCommandBarButton
    ''' <summary>
    ''' Submenu with Analyse, Pretranslate, Cleanup and Word count. BeginGroup on cmbWordCount puts
    ''' a separator before the last item.
    ''' </summary>
    Friend WithEvents cmmTools As AddinExpress.MSO.ADXCommandBarPopup
    Friend WithEvents cmbAnalyse As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cmbPretranslate As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cmbCleanup As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cmbWordCount As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cmmMisc As AddinExpress.MSO.ADXCommandBarPopup
    ''' <summary>
    ''' Unlike the other menu buttons, no Image, ImageList or Style is set for this item, so its
    ''' look comes only from the resource file and the framework defaults.
    ''' </summary>
    Friend WithEvents cmbClearRef As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cmbShowPair As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cmbCompanion As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents cmbProfileOptions As AddinExpress.MSO.ADXCommandBarButton
    ''' <summary>
    ''' Ribbon tab holding five groups. Ribbons is msrExcelWorkbook on the tab, each group and each
    ''' button, so all of it appears only in the workbook ribbon.
    ''' </summary>
    Friend WithEvents rtExcel As AddinExpress.MSO.ADXRibbonTab
    Friend WithEvents rgStart As AddinExpress.MSO.ADXRibbonGroup
    ''' <summary>
    ''' The only button in the Start group. It is Large and takes index 0 of the 32x32 list with
    ''' Black as its transparent colour, while the other large buttons use Silver or Transparent.
    ''' </summary>
    Friend WithEvents rbOpenTranslation As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rgTranslate As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents rbOpenSelection As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbClose As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbRestore As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rgTools As AddinExpress.MSO.ADXRibbonGroup
    ''' <summary>
    ''' The Tools and Display buttons take their images from the 16x16 list and set no Size, so they
    ''' use the ribbon's default button size.
    ''' </summary>
    Friend WithEvents rbAnalyse As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbPrestranslate As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbCleanup As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbWordCount As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rgDisplay As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents rbDisplayPair As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbCompanion As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbProfileOptions As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rgMiscellaneous As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents rbClearRef As AddinExpress.MSO.ADXRibbonButton
    ''' <summary>
    ''' Excel application event source. In this class only WorkbookBeforeClose is handled.
    ''' </summary>
    Friend WithEvents adxExcelEvents As AddinExpress.MSO.ADXExcelAppEvents
    ''' <summary>
    ''' The key combinations come from the resource file, not from code. They fire only because
    ''' HandleShortcuts is set to True in InitializeComponent.
    ''' </summary>
    Friend WithEvents ALT_P As AddinExpress.MSO.ADXKeyboardShortcut
    ''' <summary>
    ''' Raises the same handler as the Open selection menu item.
    ''' </summary>
    Friend WithEvents ALT_HOME As AddinExpress.MSO.ADXKeyboardShortcut
    ''' <summary>
    ''' Raises the same handler as the Close menu item.
    ''' </summary>
    Friend WithEvents ALT_END As AddinExpress.MSO.ADXKeyboardShortcut
    ''' <summary>
    ''' Raises the same handler as the Restore menu item.
    ''' </summary>
    Friend WithEvents ALT_DELETE As AddinExpress.MSO.ADXKeyboardShortcut
    ''' <summary>
    ''' Raises the same handler as the Show pair menu item, so it calls DisplayBookPair(True).
    ''' </summary>
    Friend WithEvents ALT_Y As AddinExpress.MSO.ADXKeyboardShortcut
    ''' <summary>
    ''' Raises the same handler as the Companion menu item.
    ''' </summary>
    Friend WithEvents ALT_SHIT_O As AddinExpress.MSO.ADXKeyboardShortcut

    ''' <summary>
    ''' Every component is created with this container, so it is disposed together with the module.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AddinModule))
        Me.ImageList16x16 = New System.Windows.Forms.ImageList(Me.components)
        Me.ImageList32x32 = New System.Windows.Forms.ImageList(Me.components)
        Me.cbExcelBar = New AddinExpress.MSO.ADXCommandBar(Me.components)
        Me.cbOpenForTranslation = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbOpenCell = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbCloseCell = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbRestoreCell = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbDisplayPair = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbCompanion = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cbbProfileOptions = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mmExcel = New AddinExpress.MSO.ADXMainMenu(Me.components)
        Me.cbFusionMenu = New AddinExpress.MSO.ADXCommandBarPopup(Me.components)
        Me.cmbStartTranslation = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cmbOpenSelection = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cmbClose = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cmbRestore = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cmmTools = New AddinExpress.MSO.ADXCommandBarPopup(Me.components)
        Me.cmbAnalyse = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cmbPretranslate = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cmbCleanup = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cmbWordCount = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cmmMisc = New AddinExpress.MSO.ADXCommandBarPopup(Me.components)
        Me.cmbClearRef = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cmbShowPair = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cmbCompanion = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.cmbProfileOptions = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.rtExcel = New AddinExpress.MSO.ADXRibbonTab(Me.components)
        Me.rgStart = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbOpenTranslation = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rgTranslate = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbOpenSelection = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbClose = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbRestore = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rgTools = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbAnalyse = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbPrestranslate = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbCleanup = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbWordCount = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rgDisplay = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbDisplayPair = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbCompanion = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbProfileOptions = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rgMiscellaneous = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbClearRef = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.adxExcelEvents = New AddinExpress.MSO.ADXExcelAppEvents(Me.components)
        Me.ALT_P = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_HOME = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_END = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_DELETE = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_Y = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.ALT_SHIT_O = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        '
        'ImageList16x16
        '
        Me.ImageList16x16.ImageStream = CType(resources.GetObject("ImageList16x16.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList16x16.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList16x16.Images.SetKeyName(0, "Translate 16x16.png")
        Me.ImageList16x16.Images.SetKeyName(1, "Analyse.bmp")
        Me.ImageList16x16.Images.SetKeyName(2, "Cleanup.bmp")
        Me.ImageList16x16.Images.SetKeyName(3, "CloseSegmentNoSave.bmp")
        Me.ImageList16x16.Images.SetKeyName(4, "Companion.bmp")
        Me.ImageList16x16.Images.SetKeyName(5, "DisplayBookPair.bmp")
        Me.ImageList16x16.Images.SetKeyName(6, "OpenCell 16x16.png")
        Me.ImageList16x16.Images.SetKeyName(7, "options.bmp")
        Me.ImageList16x16.Images.SetKeyName(8, "Pretranslate.bmp")
        Me.ImageList16x16.Images.SetKeyName(9, "RestoreSegment.bmp")
        Me.ImageList16x16.Images.SetKeyName(10, "WordCount.bmp")
        '
        'ImageList32x32
        '
        Me.ImageList32x32.ImageStream = CType(resources.GetObject("ImageList32x32.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList32x32.TransparentColor = System.Drawing.Color.Silver
        Me.ImageList32x32.Images.SetKeyName(0, "Translate.png")
        Me.ImageList32x32.Images.SetKeyName(1, "OpenCell 32x32.png")
        Me.ImageList32x32.Images.SetKeyName(2, "CloseSegment 32x32.png")
        Me.ImageList32x32.Images.SetKeyName(3, "RestoreSegment 32x32.png")
        '
        'cbExcelBar
        '
        resources.ApplyResources(Me.cbExcelBar, "cbExcelBar")
        Me.cbExcelBar.CommandBarTag = "1af2eb47-7212-4285-a7b2-58fb91975523"
        Me.cbExcelBar.Controls.Add(Me.cbOpenForTranslation)
        Me.cbExcelBar.Controls.Add(Me.cbbOpenCell)
        Me.cbExcelBar.Controls.Add(Me.cbbCloseCell)
        Me.cbExcelBar.Controls.Add(Me.cbbRestoreCell)
        Me.cbExcelBar.Controls.Add(Me.cbbDisplayPair)
        Me.cbExcelBar.Controls.Add(Me.cbbCompanion)
        Me.cbExcelBar.Controls.Add(Me.cbbProfileOptions)
        Me.cbExcelBar.Protection = AddinExpress.MSO.ADXMsoBarProtection.adxMsoBarNoCustomize
        Me.cbExcelBar.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaExcel
        Me.cbExcelBar.Temporary = True
        Me.cbExcelBar.UpdateCounter = 14
        '
        'cbOpenForTranslation
        '
        resources.ApplyResources(Me.cbOpenForTranslation, "cbOpenForTranslation")
        Me.cbOpenForTranslation.ControlTag = "b2af5080-d19e-42b0-9db7-554d4cc0998b"
        Me.cbOpenForTranslation.Image = 0
        Me.cbOpenForTranslation.ImageList = Me.ImageList16x16
        Me.cbOpenForTranslation.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbOpenForTranslation.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIcon
        Me.cbOpenForTranslation.Temporary = True
        Me.cbOpenForTranslation.UpdateCounter = 16
        '
        'cbbOpenCell
        '
        Me.cbbOpenCell.BeginGroup = True
        resources.ApplyResources(Me.cbbOpenCell, "cbbOpenCell")
        Me.cbbOpenCell.ControlTag = "be74f6a9-6439-4feb-9237-138d9f37a1f3"
        Me.cbbOpenCell.Image = 6
        Me.cbbOpenCell.ImageList = Me.ImageList16x16
        Me.cbbOpenCell.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbOpenCell.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIcon
        Me.cbbOpenCell.Temporary = True
        Me.cbbOpenCell.UpdateCounter = 17
        '
        'cbbCloseCell
        '
        resources.ApplyResources(Me.cbbCloseCell, "cbbCloseCell")
        Me.cbbCloseCell.ControlTag = "8bb1ca6d-09b0-428e-88f7-83a85159bd7d"
        Me.cbbCloseCell.Image = 3
        Me.cbbCloseCell.ImageList = Me.ImageList16x16
        Me.cbbCloseCell.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbCloseCell.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIcon
        Me.cbbCloseCell.Temporary = True
        Me.cbbCloseCell.UpdateCounter = 17
        '
        'cbbRestoreCell
        '
        resources.ApplyResources(Me.cbbRestoreCell, "cbbRestoreCell")
        Me.cbbRestoreCell.ControlTag = "709c6a25-b299-4f2f-9180-94ad0e811f8d"
        Me.cbbRestoreCell.Image = 9
        Me.cbbRestoreCell.ImageList = Me.ImageList16x16
        Me.cbbRestoreCell.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbRestoreCell.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIcon
        Me.cbbRestoreCell.Temporary = True
        Me.cbbRestoreCell.UpdateCounter = 16
        '
        'cbbDisplayPair
        '
        Me.cbbDisplayPair.BeginGroup = True
        resources.ApplyResources(Me.cbbDisplayPair, "cbbDisplayPair")
        Me.cbbDisplayPair.ControlTag = "76bfc6bb-45e5-4cac-aaa1-7f6f1a52f0ae"
        Me.cbbDisplayPair.Image = 5
        Me.cbbDisplayPair.ImageList = Me.ImageList16x16
        Me.cbbDisplayPair.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbDisplayPair.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIcon
        Me.cbbDisplayPair.Temporary = True
        Me.cbbDisplayPair.UpdateCounter = 16
        '
        'cbbCompanion
        '
        resources.ApplyResources(Me.cbbCompanion, "cbbCompanion")
        Me.cbbCompanion.ControlTag = "50d41557-66b2-4fdf-8c0c-088fde79c39f"
        Me.cbbCompanion.Image = 4
        Me.cbbCompanion.ImageList = Me.ImageList16x16
        Me.cbbCompanion.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbCompanion.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIcon
        Me.cbbCompanion.Temporary = True
        Me.cbbCompanion.UpdateCounter = 13
        '
        'cbbProfileOptions
        '
        resources.ApplyResources(Me.cbbProfileOptions, "cbbProfileOptions")
        Me.cbbProfileOptions.ControlTag = "702405de-c279-48b2-a318-7c060cf57fbb"
        Me.cbbProfileOptions.Image = 7
        Me.cbbProfileOptions.ImageList = Me.ImageList16x16
        Me.cbbProfileOptions.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cbbProfileOptions.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIcon
        Me.cbbProfileOptions.Temporary = True
        Me.cbbProfileOptions.UpdateCounter = 12
        '
        'mmExcel
        '
        resources.ApplyResources(Me.mmExcel, "mmExcel")
        Me.mmExcel.CommandBarTag = "c8c4ea64-6264-4b14-b1d1-e6b8b62e03b6"
        Me.mmExcel.Controls.Add(Me.cbFusionMenu)
        Me.mmExcel.SupportedApp = AddinExpress.MSO.ADXOfficeHostApp.ohaExcel
        Me.mmExcel.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaExcel
        Me.mmExcel.Temporary = True
        Me.mmExcel.UpdateCounter = 10
        '
        'cbFusionMenu
        '
        resources.ApplyResources(Me.cbFusionMenu, "cbFusionMenu")
        Me.cbFusionMenu.Controls.Add(Me.cmbStartTranslation)
        Me.cbFusionMenu.Controls.Add(Me.cmbOpenSelection)
        Me.cbFusionMenu.Controls.Add(Me.cmbClose)
        Me.cbFusionMenu.Controls.Add(Me.cmbRestore)
        Me.cbFusionMenu.Controls.Add(Me.cmmTools)
        Me.cbFusionMenu.Controls.Add(Me.cmmMisc)
        Me.cbFusionMenu.Controls.Add(Me.cmbShowPair)
        Me.cbFusionMenu.Controls.Add(Me.cmbCompanion)
        Me.cbFusionMenu.Controls.Add(Me.cmbProfileOptions)
        Me.cbFusionMenu.ControlTag = "826182b8-b60e-4292-b967-d5fd06d145f7"
        Me.cbFusionMenu.Temporary = True
        Me.cbFusionMenu.UpdateCounter = 2
        '
        'cmbStartTranslation
        '
        resources.ApplyResources(Me.cmbStartTranslation, "cmbStartTranslation")
        Me.cmbStartTranslation.ControlTag = "74ec2eda-806a-46c6-b872-e183bf7eb706"
        Me.cmbStartTranslation.Image = 0
        Me.cmbStartTranslation.ImageList = Me.ImageList16x16
        Me.cmbStartTranslation.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cmbStartTranslation.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIconAndCaption
        Me.cmbStartTranslation.Temporary = True
        Me.cmbStartTranslation.UpdateCounter = 11
        '
        'cmbOpenSelection
        '
        Me.cmbOpenSelection.BeginGroup = True
        resources.ApplyResources(Me.cmbOpenSelection, "cmbOpenSelection")
        Me.cmbOpenSelection.ControlTag = "6a272764-e42f-4ab7-8a58-8e0394982f26"
        Me.cmbOpenSelection.Image = 6
        Me.cmbOpenSelection.ImageList = Me.ImageList16x16
        Me.cmbOpenSelection.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cmbOpenSelection.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIconAndCaption
        Me.cmbOpenSelection.Temporary = True
        Me.cmbOpenSelection.UpdateCounter = 11
        '
        'cmbClose
        '
        resources.ApplyResources(Me.cmbClose, "cmbClose")
        Me.cmbClose.ControlTag = "72bed5ef-37f4-4d4e-9635-538112338536"
        Me.cmbClose.Image = 3
        Me.cmbClose.ImageList = Me.ImageList16x16
        Me.cmbClose.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cmbClose.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIconAndCaption
        Me.cmbClose.Temporary = True
        Me.cmbClose.UpdateCounter = 10
        '
        'cmbRestore
        '
        resources.ApplyResources(Me.cmbRestore, "cmbRestore")
        Me.cmbRestore.ControlTag = "9d41be12-cd3a-4f0b-8ad5-31fb60f23521"
        Me.cmbRestore.Image = 9
        Me.cmbRestore.ImageList = Me.ImageList16x16
        Me.cmbRestore.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cmbRestore.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIconAndCaption
        Me.cmbRestore.Temporary = True
        Me.cmbRestore.UpdateCounter = 12
        '
        'cmmTools
        '
        Me.cmmTools.BeginGroup = True
        resources.ApplyResources(Me.cmmTools, "cmmTools")
        Me.cmmTools.Controls.Add(Me.cmbAnalyse)
        Me.cmmTools.Controls.Add(Me.cmbPretranslate)
        Me.cmmTools.Controls.Add(Me.cmbCleanup)
        Me.cmmTools.Controls.Add(Me.cmbWordCount)
        Me.cmmTools.ControlTag = "86e5711b-e53d-4d2d-9633-130b9dba9079"
        Me.cmmTools.Temporary = True
        Me.cmmTools.UpdateCounter = 4
        '
        'cmbAnalyse
        '
        resources.ApplyResources(Me.cmbAnalyse, "cmbAnalyse")
        Me.cmbAnalyse.ControlTag = "9b1ebb65-40fc-48a0-89a6-36baa9f596f1"
        Me.cmbAnalyse.Image = 1
        Me.cmbAnalyse.ImageList = Me.ImageList16x16
        Me.cmbAnalyse.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cmbAnalyse.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIconAndCaption
        Me.cmbAnalyse.Temporary = True
        Me.cmbAnalyse.UpdateCounter = 8
        '
        'cmbPretranslate
        '
        resources.ApplyResources(Me.cmbPretranslate, "cmbPretranslate")
        Me.cmbPretranslate.ControlTag = "b264a70e-fdc1-467a-bb89-5dd33ad583b0"
        Me.cmbPretranslate.Image = 8
        Me.cmbPretranslate.ImageList = Me.ImageList16x16
        Me.cmbPretranslate.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cmbPretranslate.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIconAndCaption
        Me.cmbPretranslate.Temporary = True
        Me.cmbPretranslate.UpdateCounter = 9
        '
        'cmbCleanup
        '
        resources.ApplyResources(Me.cmbCleanup, "cmbCleanup")
        Me.cmbCleanup.ControlTag = "42862fd7-32ec-4e4d-bc9a-46fec5d4af87"
        Me.cmbCleanup.Image = 2
        Me.cmbCleanup.ImageList = Me.ImageList16x16
        Me.cmbCleanup.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cmbCleanup.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIconAndCaption
        Me.cmbCleanup.Temporary = True
        Me.cmbCleanup.UpdateCounter = 9
        '
        'cmbWordCount
        '
        Me.cmbWordCount.BeginGroup = True
        resources.ApplyResources(Me.cmbWordCount, "cmbWordCount")
        Me.cmbWordCount.ControlTag = "0438bcf4-b948-4e53-8968-7c211ed895f4"
        Me.cmbWordCount.Image = 10
        Me.cmbWordCount.ImageList = Me.ImageList16x16
        Me.cmbWordCount.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cmbWordCount.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIconAndCaption
        Me.cmbWordCount.Temporary = True
        Me.cmbWordCount.UpdateCounter = 10
        '
        'cmmMisc
        '
        Me.cmmMisc.BeginGroup = True
        resources.ApplyResources(Me.cmmMisc, "cmmMisc")
        Me.cmmMisc.Controls.Add(Me.cmbClearRef)
        Me.cmmMisc.ControlTag = "0021ce6e-0bcc-4c8e-a9b6-c64c952ff358"
        Me.cmmMisc.Temporary = True
        Me.cmmMisc.UpdateCounter = 4
        '
        'cmbClearRef
        '
        resources.ApplyResources(Me.cmbClearRef, "cmbClearRef")
        Me.cmbClearRef.ControlTag = "3a11824b-7d97-44b1-9327-6c3e29cc7645"
        Me.cmbClearRef.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.cmbClearRef.Temporary = True
        Me.cmbClearRef.UpdateCounter = 5
        '
        'cmbShowPair
        '
        Me.cmbShowPair.BeginGroup = True
        resources.ApplyResources(Me.cmbShowPair, "cmbShowPair")
        Me.cmbShowPair.ControlTag = "09d5f70f-7d90-45f7-adf2-06bc5cd8bae0"
        Me.cmbShowPair.Image = 5
        Me.cmbShowPair.ImageList = Me.ImageList16x16
        Me.cmbShowPair.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cmbShowPair.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIconAndCaption
        Me.cmbShowPair.Temporary = True
        Me.cmbShowPair.UpdateCounter = 12
        '
        'cmbCompanion
        '
        Me.cmbCompanion.BeginGroup = True
        resources.ApplyResources(Me.cmbCompanion, "cmbCompanion")
        Me.cmbCompanion.ControlTag = "934d116c-a9f6-4b54-8cb1-a26569186d9a"
        Me.cmbCompanion.Image = 4
        Me.cmbCompanion.ImageList = Me.ImageList16x16
        Me.cmbCompanion.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cmbCompanion.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIconAndCaption
        Me.cmbCompanion.Temporary = True
        Me.cmbCompanion.UpdateCounter = 11
        '
        'cmbProfileOptions
        '
        resources.ApplyResources(Me.cmbProfileOptions, "cmbProfileOptions")
        Me.cmbProfileOptions.ControlTag = "b0239654-fcc9-4e88-9065-2d06d6a7f9d9"
        Me.cmbProfileOptions.Image = 7
        Me.cmbProfileOptions.ImageList = Me.ImageList16x16
        Me.cmbProfileOptions.ImageTransparentColor = System.Drawing.Color.Silver
        Me.cmbProfileOptions.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIconAndCaption
        Me.cmbProfileOptions.Temporary = True
        Me.cmbProfileOptions.UpdateCounter = 11
        '
        'rtExcel
        '
        resources.ApplyResources(Me.rtExcel, "rtExcel")
        Me.rtExcel.Controls.Add(Me.rgStart)
        Me.rtExcel.Controls.Add(Me.rgTranslate)
        Me.rtExcel.Controls.Add(Me.rgTools)
        Me.rtExcel.Controls.Add(Me.rgDisplay)
        Me.rtExcel.Controls.Add(Me.rgMiscellaneous)
        Me.rtExcel.Id = "adxRibbonTab_9e92c5fafe6642388e1e36ee43aac3c2"
        Me.rtExcel.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'rgStart
        '
        resources.ApplyResources(Me.rgStart, "rgStart")
        Me.rgStart.Controls.Add(Me.rbOpenTranslation)
        Me.rgStart.Id = "adxRibbonGroup_3a348c3715404bfabe48dbe188d68e60"
        Me.rgStart.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rgStart.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'rbOpenTranslation
        '
        resources.ApplyResources(Me.rbOpenTranslation, "rbOpenTranslation")
        Me.rbOpenTranslation.Id = "adxRibbonButton_b89c054ee47944b084c7c967f346945c"
        Me.rbOpenTranslation.Image = 0
        Me.rbOpenTranslation.ImageList = Me.ImageList32x32
        Me.rbOpenTranslation.ImageTransparentColor = System.Drawing.Color.Black
        Me.rbOpenTranslation.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbOpenTranslation.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'rgTranslate
        '
        resources.ApplyResources(Me.rgTranslate, "rgTranslate")
        Me.rgTranslate.Controls.Add(Me.rbOpenSelection)
        Me.rgTranslate.Controls.Add(Me.rbClose)
        Me.rgTranslate.Controls.Add(Me.rbRestore)
        Me.rgTranslate.Id = "adxRibbonGroup_07ea4305c53c4128a0089d15084c8a0e"
        Me.rgTranslate.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rgTranslate.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'rbOpenSelection
        '
        resources.ApplyResources(Me.rbOpenSelection, "rbOpenSelection")
        Me.rbOpenSelection.Id = "adxRibbonButton_b458ce30a87848b09de9ddd27317770f"
        Me.rbOpenSelection.Image = 1
        Me.rbOpenSelection.ImageList = Me.ImageList32x32
        Me.rbOpenSelection.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbOpenSelection.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbOpenSelection.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'rbClose
        '
        resources.ApplyResources(Me.rbClose, "rbClose")
        Me.rbClose.Id = "adxRibbonButton_addaa740e4cb46279f38362992e54829"
        Me.rbClose.Image = 2
        Me.rbClose.ImageList = Me.ImageList32x32
        Me.rbClose.ImageTransparentColor = System.Drawing.Color.Silver
        Me.rbClose.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbClose.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'rbRestore
        '
        resources.ApplyResources(Me.rbRestore, "rbRestore")
        Me.rbRestore.Id = "adxRibbonButton_cd3fef26b12f421ea40dad14ac87a49c"
        Me.rbRestore.Image = 3
        Me.rbRestore.ImageList = Me.ImageList32x32
        Me.rbRestore.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbRestore.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbRestore.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'rgTools
        '
        resources.ApplyResources(Me.rgTools, "rgTools")
        Me.rgTools.Controls.Add(Me.rbAnalyse)
        Me.rgTools.Controls.Add(Me.rbPrestranslate)
        Me.rgTools.Controls.Add(Me.rbCleanup)
        Me.rgTools.Controls.Add(Me.rbWordCount)
        Me.rgTools.Id = "adxRibbonGroup_f448a39d89264620b1e6b6f4272ab01c"
        Me.rgTools.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rgTools.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'rbAnalyse
        '
        resources.ApplyResources(Me.rbAnalyse, "rbAnalyse")
        Me.rbAnalyse.Id = "adxRibbonButton_2aa31df55d284184b3c54530055bd567"
        Me.rbAnalyse.Image = 1
        Me.rbAnalyse.ImageList = Me.ImageList16x16
        Me.rbAnalyse.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbAnalyse.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'rbPrestranslate
        '
        resources.ApplyResources(Me.rbPrestranslate, "rbPrestranslate")
        Me.rbPrestranslate.Id = "adxRibbonButton_099efa25aa624ee0842c5e39594cd811"
        Me.rbPrestranslate.Image = 8
        Me.rbPrestranslate.ImageList = Me.ImageList16x16
        Me.rbPrestranslate.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbPrestranslate.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'rbCleanup
        '
        resources.ApplyResources(Me.rbCleanup, "rbCleanup")
        Me.rbCleanup.Id = "adxRibbonButton_95ba8b22bd844af5a87456df24bade64"
        Me.rbCleanup.Image = 2
        Me.rbCleanup.ImageList = Me.ImageList16x16
        Me.rbCleanup.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbCleanup.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'rbWordCount
        '
        resources.ApplyResources(Me.rbWordCount, "rbWordCount")
        Me.rbWordCount.Id = "adxRibbonButton_a4f2d8edede54c669e14113c5e93af37"
        Me.rbWordCount.Image = 10
        Me.rbWordCount.ImageList = Me.ImageList16x16
        Me.rbWordCount.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbWordCount.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'rgDisplay
        '
        resources.ApplyResources(Me.rgDisplay, "rgDisplay")
        Me.rgDisplay.Controls.Add(Me.rbDisplayPair)
        Me.rgDisplay.Controls.Add(Me.rbCompanion)
        Me.rgDisplay.Controls.Add(Me.rbProfileOptions)
        Me.rgDisplay.Id = "adxRibbonGroup_77bfe23a2efc451090c1ff1de2a31e83"
        Me.rgDisplay.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rgDisplay.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'rbDisplayPair
        '
        resources.ApplyResources(Me.rbDisplayPair, "rbDisplayPair")
        Me.rbDisplayPair.Id = "adxRibbonButton_a4137e8865464a189143a4a34ad0958f"
        Me.rbDisplayPair.Image = 5
        Me.rbDisplayPair.ImageList = Me.ImageList16x16
        Me.rbDisplayPair.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbDisplayPair.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'rbCompanion
        '
        resources.ApplyResources(Me.rbCompanion, "rbCompanion")
        Me.rbCompanion.Id = "adxRibbonButton_ed207909dd4d4b1f8e463befce2844f6"
        Me.rbCompanion.Image = 4
        Me.rbCompanion.ImageList = Me.ImageList16x16
        Me.rbCompanion.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbCompanion.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'rbProfileOptions
        '
        resources.ApplyResources(Me.rbProfileOptions, "rbProfileOptions")
        Me.rbProfileOptions.Id = "adxRibbonButton_735b77ba481a4b338a63458974b66a70"
        Me.rbProfileOptions.Image = 7
        Me.rbProfileOptions.ImageList = Me.ImageList16x16
        Me.rbProfileOptions.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbProfileOptions.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'rgMiscellaneous
        '
        resources.ApplyResources(Me.rgMiscellaneous, "rgMiscellaneous")
        Me.rgMiscellaneous.Controls.Add(Me.rbClearRef)
        Me.rgMiscellaneous.Id = "adxRibbonGroup_12e7ea4cabd3472881beed62aa68791a"
        Me.rgMiscellaneous.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rgMiscellaneous.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'rbClearRef
        '
        resources.ApplyResources(Me.rbClearRef, "rbClearRef")
        Me.rbClearRef.Id = "adxRibbonButton_3b69819bad4547c1a74e80c5b7ffe105"
        Me.rbClearRef.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbClearRef.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'ALT_P
        '
        resources.ApplyResources(Me.ALT_P, "ALT_P")
        Me.ALT_P.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaExcel
        '
        'ALT_HOME
        '
        resources.ApplyResources(Me.ALT_HOME, "ALT_HOME")
        Me.ALT_HOME.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaExcel
        '
        'ALT_END
        '
        resources.ApplyResources(Me.ALT_END, "ALT_END")
        Me.ALT_END.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaExcel
        '
        'ALT_DELETE
        '
        resources.ApplyResources(Me.ALT_DELETE, "ALT_DELETE")
        Me.ALT_DELETE.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaExcel
        '
        'ALT_Y
        '
        resources.ApplyResources(Me.ALT_Y, "ALT_Y")
        Me.ALT_Y.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaExcel
        '
        'ALT_SHIT_O
        '
        resources.ApplyResources(Me.ALT_SHIT_O, "ALT_SHIT_O")
        Me.ALT_SHIT_O.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaExcel
        '
        'AddinModule
        '
        resources.ApplyResources(Me, "$this")
        Me.HandleShortcuts = True
        Me.RegisterForAllUsers = True
        Me.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaExcel

    End Sub

    ''' <summary>
    ''' Creates the container on demand, so the caller gets a container even if InitializeComponent
    ''' has not run yet.
    ''' </summary>
    Public Overrides Function GetContainer() As System.ComponentModel.IContainer
        If components Is Nothing Then
            components = New System.ComponentModel.Container
        End If
        GetContainer = components
    End Function

#Region " ADX Add-in Root Registration -- Generated by ADX "
    ''' <summary>
    ''' COM registration calls this when the assembly is registered, and the add-in framework writes
    ''' the Office registration for it.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunctionAttribute()> _
   Public Shared Sub AddinRegister(ByVal t As Type)
        ' The framework receives the type being registered and writes the add-in's registration.
        ' RegisterForAllUsers, set in InitializeComponent, affects where that registration goes.
        AddinExpress.MSO.ADXAddinModule.ADXRegister(t)
    End Sub
    ''' <summary>
    ''' Counterpart of AddinRegister. It runs when the assembly is unregistered from COM.
    ''' </summary>
    <System.Runtime.InteropServices.ComUnregisterFunctionAttribute()> _
    Public Shared Sub AddinUnregister(ByVal t As Type)
        AddinExpress.MSO.ADXAddinModule.ADXUnregister(t)
    End Sub
    ''' <summary>
    ''' Adds nothing to the base behaviour. It only calls the base class.
    ''' </summary>
    Public Overrides Sub UninstallControls()
        MyBase.UninstallControls()
    End Sub
#End Region

    ''' <summary>
    ''' Visual styles are enabled before InitializeComponent, so the controls built afterwards get
    ''' them.
    ''' </summary>
    Public Sub New()
        ' The base module is built first, so the components InitializeComponent creates attach to
        ' an initialised add-in module.
        MyBase.New()
        'NO REMOVE OR MOVE THE FOLLOWING LINE!
        'ADX GENERATED (ADXStartupAddinCollection)
        'If you don't need to add the handling code here, simply delete this constructor.
        System.Windows.Forms.Application.EnableVisualStyles()
        ' Builds every control, command bar, ribbon element and shortcut, and sets
        ' HandleShortcuts, RegisterForAllUsers and SupportedApps on the module.
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' Shadows the base property to return the derived type. DirectCast throws if the current
    ''' instance is not an AddinModule.
    ''' </summary>
    Public Shared Shadows ReadOnly Property CurrentInstance() As AddinModule
        Get
            ' DirectCast of Nothing gives Nothing, so callers get Nothing rather than an exception
            ' when the base has no current instance.
            Return DirectCast(ADXAddinModule.CurrentInstance, AddinModule)
        End Get
    End Property
    ''' <summary>
    ''' SupportedApps is set to Excel only, so the host is cast straight to the Excel application.
    ''' </summary>
    Public ReadOnly Property ExcelApp() As Microsoft.Office.Interop.Excel._Application
        Get
            ' CType throws InvalidCastException if HostApplication is not an Excel application
            ' object.
            Return CType(Me.HostApplication, _Application)
        End Get
    End Property
    ''' <summary>
    ''' Drops the stored book pair when the closing workbook's name matches either book of the pair.
    ''' The comparison ignores case.
    ''' </summary>
    Private Sub adxExcelEvents_WorkbookBeforeClose(ByVal sender As Object, ByVal e As AddinExpress.MSO.ADXHostBeforeActionEventArgs) Handles adxExcelEvents.WorkbookBeforeClose
        ' HostObject is the workbook that is about to close. Its Name is compared with the stored
        ' pair below.
        Dim wb As Workbook = e.HostObject
        ' The Catch is empty, so any error inside, such as a pair book that can no longer be read,
        ' is ignored and the handler returns normally. Example: fusBook.Name is "Book1.xlsx" and
        ' the closing workbook is named "BOOK1.XLSX". StrComp with CompareMethod.Text returns 0,
        ' so both stored books are released and cleared.
        Try
            ' Both books must be non-null, because their names are read below.
            If isSet() AndAlso fusBook IsNot Nothing AndAlso oriBook IsNot Nothing Then
                ' Or evaluates both comparisons. That is harmless here, since both books were
                ' checked for Nothing.
                If StrComp(wb.Name, fusBook.Name, CompareMethod.Text) = 0 Or _
             StrComp(wb.Name, oriBook.Name, CompareMethod.Text) = 0 Then
                    ' Both references are released and then cleared. Later checks of fusBook and
                    ' oriBook then see no pair instead of a released COM object.
                    ReleaseObject(oriBook)
                    ' Closing either book of the pair drops both references. A pair is never left
                    ' half set by this handler.
                    ReleaseObject(fusBook)

                    oriBook = Nothing
                    fusBook = Nothing
                End If
            End If

        Catch
            ' The closing workbook is the event's own reference, so it is not released here.
        End Try
    End Sub
    ''' <summary>
    ''' Toolbar, menu, ribbon and keyboard shortcut each call the same routine for a task. A change
    ''' in behaviour belongs in the routine, not in these handlers.
    ''' </summary>
    Private Sub cbOpenForTranslation_Click(ByVal sender As System.Object) Handles cbOpenForTranslation.Click
        OpenBookFusionManual()
    End Sub
    ''' <summary>
    ''' Same routine as the Open selection menu item, the ALT_HOME shortcut and the rbOpenSelection
    ''' ribbon button.
    ''' </summary>
    Private Sub cbbOpenCell_Click(ByVal sender As System.Object) Handles cbbOpenCell.Click
        OpenSelection()
    End Sub
    ''' <summary>
    ''' Same routine as cmbClose, ALT_END and rbClose.
    ''' </summary>
    Private Sub cbbCloseCell_Click(ByVal sender As System.Object) Handles cbbCloseCell.Click
        CloseManual()
    End Sub
    ''' <summary>
    ''' Same routine as cmbRestore, ALT_DELETE and rbRestore. Ext_RestoreSource does not come here;
    ''' it calls DoRestoreSource.
    ''' </summary>
    Private Sub cbbRestoreCell_Click(ByVal sender As System.Object) Handles cbbRestoreCell.Click
        RestoreSource()
    End Sub
    Private Sub cbbDisplayPair_Click(ByVal sender As System.Object) Handles cbbDisplayPair.Click
        DisplayBookPair(True)
    End Sub
    ''' <summary>
    ''' Same routine as cmbCompanion, ALT_SHIT_O and rbCompanion.
    ''' </summary>
    Private Sub cbbCompanion_Click(ByVal sender As System.Object) Handles cbbCompanion.Click
        Companion()
    End Sub
    ''' <summary>
    ''' ProfileOptions has a toolbar button, a menu item and a ribbon button but no keyboard
    ''' shortcut.
    ''' </summary>
    Private Sub cbbProfileOptions_Click(ByVal sender As System.Object) Handles cbbProfileOptions.Click
        ProfileOptions()
    End Sub
    ''' <summary>
    ''' This handler also runs for the ALT_P shortcut, so the menu item and the key do exactly the
    ''' same thing.
    ''' </summary>
    Private Sub cmbStartTranslation_Click(ByVal sender As System.Object) Handles cmbStartTranslation.Click, ALT_P.Action
        OpenBookFusionManual()
    End Sub
    ''' <summary>
    ''' Also raised by ALT_HOME.
    ''' </summary>
    Private Sub cmbOpenSelection_Click(ByVal sender As System.Object) Handles cmbOpenSelection.Click, ALT_HOME.Action
        OpenSelection()
    End Sub
    ''' <summary>
    ''' Also raised by ALT_END.
    ''' </summary>
    Private Sub cmbClose_Click(ByVal sender As System.Object) Handles cmbClose.Click, ALT_END.Action
        CloseManual()
    End Sub
    ''' <summary>
    ''' Also raised by ALT_DELETE.
    ''' </summary>
    Private Sub cmbRestore_Click(ByVal sender As System.Object) Handles cmbRestore.Click, ALT_DELETE.Action
        RestoreSource()
    End Sub
    ''' <summary>
    ''' Analyse, PreTranslate, Cleanup and WordCount can be reached only from the Tools menu and the
    ''' Tools ribbon group. They have no toolbar button and no shortcut.
    ''' </summary>
    Private Sub cmbAnalyse_Click(ByVal sender As System.Object) Handles cmbAnalyse.Click
        Analyse()
    End Sub
    Private Sub cmbPretranslate_Click(ByVal sender As System.Object) Handles cmbPretranslate.Click
        PreTranslate()
    End Sub
    Private Sub cmbCleanup_Click(ByVal sender As System.Object) Handles cmbCleanup.Click
        Cleanup()
    End Sub
    Private Sub cmbWordCount_Click(ByVal sender As System.Object) Handles cmbWordCount.Click
        WordCount()
    End Sub
    ''' <summary>
    ''' ClearMappingInfo is reached only from the Misc menu and the Miscellaneous ribbon group.
    ''' </summary>
    Private Sub cmbClearRef_Click(ByVal sender As System.Object) Handles cmbClearRef.Click
        ClearMappingInfo()
    End Sub
    ''' <summary>
    ''' Every caller shown passes True to DisplayBookPair.
    ''' </summary>
    Private Sub cmbShowPair_Click(ByVal sender As System.Object) Handles cmbShowPair.Click, ALT_Y.Action
        DisplayBookPair(True)
    End Sub
    ''' <summary>
    ''' Also raised by ALT_SHIT_O.
    ''' </summary>
    Private Sub cmbCompanion_Click(ByVal sender As System.Object) Handles cmbCompanion.Click, ALT_SHIT_O.Action
        Companion()
    End Sub
    Private Sub cmbProfileOptions_Click(ByVal sender As System.Object) Handles cmbProfileOptions.Click
        ProfileOptions()
    End Sub
    ''' <summary>
    ''' The ribbon handlers ignore control and pressed. Every click simply runs the routine.
    ''' </summary>
    Private Sub rbOpenSelection_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbOpenSelection.OnClick
        OpenSelection()
    End Sub
    Private Sub rbClose_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbClose.OnClick
        CloseManual()
    End Sub
    Private Sub rbRestore_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbRestore.OnClick
        RestoreSource()
    End Sub
    Private Sub rbAnalyse_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbAnalyse.OnClick
        Analyse()
    End Sub
    Private Sub rbPrestranslate_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbPrestranslate.OnClick
        PreTranslate()
    End Sub
    Private Sub rbCleanup_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCleanup.OnClick
        Cleanup()
    End Sub
    Private Sub rbWordCount_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbWordCount.OnClick
        WordCount()
    End Sub
    Private Sub rbDisplayPair_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbDisplayPair.OnClick
        DisplayBookPair(True)
    End Sub
    Private Sub rbCompanion_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbCompanion.OnClick
        Companion()
    End Sub
    Private Sub rbProfileOptions_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbProfileOptions.OnClick
        ProfileOptions()
    End Sub
    Private Sub rbClearRef_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbClearRef.OnClick
        ClearMappingInfo()
    End Sub
    ''' <summary>
    ''' This handler comes last in the class, but its button is the only one in the first ribbon
    ''' group, Start.
    ''' </summary>
    Private Sub rbOpenTranslation_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbOpenTranslation.OnClick
        OpenBookFusionManual()
    End Sub
    ''' <summary>
    ''' The Ext_ members are the entry points for outside callers and only forward to the internal
    ''' routines.
    ''' </summary>
    Public Sub Ext_DisplayBookPair()
        DisplayBookPair(True)
    End Sub
    ''' <summary>
    ''' This calls DoRestoreSource, not the RestoreSource used by the buttons.
    ''' </summary>
    Public Sub Ext_RestoreSource()
        DoRestoreSource()
    End Sub
    ''' <summary>
    ''' dir is passed on unchanged, so OpenNextCellFusion alone decides which values are accepted.
    ''' </summary>
    Public Sub Ext_OpenNextCellFusion(ByVal dir As String)
        OpenNextCellFusion(dir)
    End Sub
    ''' <summary>
    ''' Both strings reach CloseChartFusion unchanged. No checks are made here.
    ''' </summary>
    Public Sub Ext_CloseChartFusion(ByVal resStr As String, ByVal mapStr As String)
        CloseChartFusion(resStr, mapStr)
    End Sub
    ''' <summary>
    ''' The argument order is kept: resStr, then dir, then mapStr.
    ''' </summary>
    Public Sub Ext_CloseCellFusion(ByVal resStr As String, ByVal dir As String, ByVal mapStr As String)
        CloseCellFusion(resStr, dir, mapStr)
    End Sub
    ''' <summary>
    ''' Same pass-through as Ext_CloseChartFusion, but for CloseTBoxFusion.
    ''' </summary>
    Public Sub Ext_CloseTBoxFusion(ByVal resStr As String, ByVal mapStr As String)
        CloseTBoxFusion(resStr, mapStr)
    End Sub
    ''' <summary>
    ''' This calls FusionAnalyse, not the Analyse routine that the menu and ribbon use.
    ''' </summary>
    Public Sub Ext_FusionAnalyse()
        FusionAnalyse()
    End Sub
    ''' <summary>
    ''' This calls FusionTranslate, not the PreTranslate routine that the buttons use.
    ''' </summary>
    Public Sub Ext_FusionTranslate()
        FusionTranslate()
    End Sub
    ''' <summary>
    ''' This calls FusionCleanup, not the Cleanup routine that the buttons use.
    ''' </summary>
    Public Sub Ext_FusionCleanup()
        FusionCleanup()
    End Sub
    ''' <summary>
    ''' Returns whatever SaveAsText returns.
    ''' </summary>
    Public Function Ext_SaveAsText(ByVal sourceFileName As String, ByVal targetFileName As String, ByVal importHidden As Boolean) As Boolean
        ' The flag is inverted before it is passed on. A caller passing importHidden = True makes
        ' SaveAsText receive False, and False becomes True.
        Return SaveAsText(sourceFileName, targetFileName, Not importHidden)
    End Function
End Class
