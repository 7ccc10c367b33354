' Stand-in for Add-in Express (AddinExpress.MSO), the framework that hosts the add-ins in Office.
' It keeps the designer surface the add-ins use (module, command bars, buttons, popups, ribbon
' controls, keyboard shortcuts, host application events) and the host side of it: load an add-in
' into a host stand-in, fire its startup and shutdown, click a control by its caption, press a
' shortcut by its key text and raise OnKeyDown. Nothing is drawn; controls live in the module's
' components container.
Imports System.Reflection

Namespace AddinExpress.MSO

    Public Enum ADXOfficeHostApp
        ohaExcel = 1
        ohaWord = 2
        ohaPowerPoint = 8
    End Enum

    Public Enum ADXRibbons As Long
        msrExcelWorkbook = 2
        rbrMsWord = 16384
        msrPowerPointPresentation = 4194304
    End Enum

    Public Enum ADXMsoButtonStyle
        adxMsoButtonIcon = 1
        adxMsoButtonIconAndCaption = 3
        msoButtonIcon = 1
        msoButtonIconAndCaption = 3
    End Enum

    Public Enum ADXMsoBarProtection
        adxMsoBarNoCustomize = 1
        msoBarNoCustomize = 1
    End Enum

    Public Enum ADXRibbonXControlSize
        Regular = 0
        Large = 1
        xrsLarge = 1
    End Enum

    Public Enum ADXOlExplorerItemTypes
        olNone = 0
    End Enum

    Public Enum ADXOlInspectorItemTypes
        olNone = 0
    End Enum

    ''' <summary>The ribbon control a ribbon click comes from.</summary>
    Public Interface IRibbonControl
        ReadOnly Property Id() As String
    End Interface

    Public Class ADXHostBeforeActionEventArgs
        Inherits EventArgs
        Public ReadOnly HostObject As Object
        Public Cancel As Boolean
        Public Sub New(ByVal hostObj As Object, ByVal cancel As Boolean)
            Me.HostObject = hostObj
            Me.Cancel = cancel
        End Sub
    End Class

    Public Class ADXKeyDownEventArgs
        Inherits EventArgs
        Public ReadOnly VirtualKey As Integer
        Public ReadOnly Ctrl As Boolean
        Public ReadOnly Shift As Boolean
        Public ReadOnly Alt As Boolean
        Public Handled As Boolean
        Public Sub New(ByVal virtualKey As Integer, ByVal ctrl As Boolean, ByVal shift As Boolean, ByVal alt As Boolean)
            Me.VirtualKey = virtualKey
            Me.Ctrl = ctrl
            Me.Shift = shift
            Me.Alt = alt
        End Sub
    End Class

    ''' <summary>What every designer component shares: it adds itself to the container it is made with.</summary>
    Public MustInherit Class ADXComponent
        Inherits Component
        Public Sub New(ByVal container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub
        Public Property SupportedApps As ADXOfficeHostApp
        Public Property Temporary As Boolean
        Public Property UpdateCounter As Integer
        Public Property Enabled As Boolean = True
        Public Property Visible As Boolean = True
        Public Property Caption As String = ""
        Public Property TooltipText As String = ""
        Public Property Id As String = ""
        Public Property Ribbons As ADXRibbons
        Public Property Image As Integer = -1
        Public Property ImageList As System.Windows.Forms.ImageList
        Public Property ImageTransparentColor As System.Drawing.Color
        Public Property BeginGroup As Boolean
        Public Property ControlTag As String = ""
        Public ReadOnly Property Controls As New List(Of ADXComponent)
    End Class

    Public Class ADXCommandBar
        Inherits ADXComponent
        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub
        Public Property CommandBarName As String = ""
        Public Property CommandBarTag As String = ""
        Public Property Protection As ADXMsoBarProtection
        Public Property SupportedApp As ADXOfficeHostApp
    End Class

    Public Class ADXMainMenu
        Inherits ADXCommandBar
        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub
    End Class

    Public Class ADXCommandBarPopup
        Inherits ADXComponent
        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub
        Public Property OlExplorerItemTypes As ADXOlExplorerItemTypes
        Public Property OlInspectorItemTypes As ADXOlInspectorItemTypes
    End Class

    Public Class ADXCommandBarButton
        Inherits ADXComponent
        Public Event Click(ByVal sender As Object)
        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub
        Public Property Style As ADXMsoButtonStyle
        Friend Sub DoClick()
            RaiseEvent Click(Me)
        End Sub
    End Class

    Public Class ADXRibbonTab
        Inherits ADXComponent
        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub
        Public Property Activated As Boolean
        ''' <summary>
        ''' Activating only sets the Activated flag here. In Add-in Express it brings the tab
        ''' forward in the host's ribbon.
        ''' </summary>
        Public Sub Activate()
            Activated = True
        End Sub
    End Class

    Public Class ADXRibbonGroup
        Inherits ADXComponent
        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub
    End Class

    Public Class ADXRibbonMenu
        Inherits ADXComponent
        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub
    End Class

    Public Class ADXRibbonSeparator
        Inherits ADXComponent
        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub
    End Class

    Public Class ADXRibbonMenuSeparator
        Inherits ADXComponent
        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub
    End Class

    Public Class ADXRibbonButton
        Inherits ADXComponent
        Implements IRibbonControl
        Public Event OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean)
        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub
        Public Property Size As ADXRibbonXControlSize
        Private ReadOnly Property RibbonId() As String Implements IRibbonControl.Id
            Get
                Return Id
            End Get
        End Property
        Friend Sub DoClick()
            ' Pressed is always False here. In Add-in Express it carries the pressed state of a
            ' toggle button.
            RaiseEvent OnClick(Me, Me, False)
        End Sub
    End Class

    Public Class ADXKeyboardShortcut
        Inherits ADXComponent
        Public Event Action(ByVal sender As Object)
        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub
        Public Property ShortcutText As String = ""
        Friend Sub DoAction()
            RaiseEvent Action(Me)
        End Sub
    End Class

    ''' <summary>Base of the host event components: on connection each one sinks the host
    ''' application's .NET event of the same name.</summary>
    Public MustInherit Class ADXEventsBase
        Inherits ADXComponent
        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub
        Friend Sub Attach(ByVal host As Object, ByVal eventName As String, ByVal handlerName As String)
            Dim ev As EventInfo = host.GetType().GetEvent(eventName)
            If ev Is Nothing Then Return
            Dim mi As MethodInfo = Me.GetType().GetMethod(handlerName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
            ev.AddEventHandler(host, [Delegate].CreateDelegate(ev.EventHandlerType, Me, mi))
        End Sub
        Friend MustOverride Sub Connect(ByVal host As Object)
    End Class

    ''' <summary>
    ''' Only WorkbookBeforeClose is exposed here. Add-in Express's ADXExcelAppEvents offers many
    ''' more Excel application events.
    ''' </summary>
    Public Class ADXExcelAppEvents
        Inherits ADXEventsBase
        Public Event WorkbookBeforeClose(ByVal sender As Object, ByVal e As ADXHostBeforeActionEventArgs)
        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub
        Friend Overrides Sub Connect(ByVal host As Object)
            Attach(host, "WorkbookBeforeClose", "OnWorkbookBeforeClose")
        End Sub
        Private Sub OnWorkbookBeforeClose(ByVal wb As Object, ByRef cancel As Boolean)
            Dim e As New ADXHostBeforeActionEventArgs(wb, cancel)
            RaiseEvent WorkbookBeforeClose(Me, e)
            cancel = e.Cancel
        End Sub
    End Class

    ''' <summary>
    ''' Only PresentationClose is exposed here. Add-in Express's ADXPowerPointAppEvents offers many
    ''' more PowerPoint application events.
    ''' </summary>
    Public Class ADXPowerPointAppEvents
        Inherits ADXEventsBase
        Public Event PresentationClose(ByVal sender As Object, ByVal hostObj As Object)
        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub
        Friend Overrides Sub Connect(ByVal host As Object)
            Attach(host, "PresentationClose", "OnPresentationClose")
        End Sub
        Private Sub OnPresentationClose(ByVal pres As Object)
            RaiseEvent PresentationClose(Me, pres)
        End Sub
    End Class

    ''' <summary>
    ''' Only WindowActivate is exposed here. Add-in Express's ADXWordAppEvents offers many more Word
    ''' application events.
    ''' </summary>
    Public Class ADXWordAppEvents
        Inherits ADXEventsBase
        Public Event WindowActivate(ByVal sender As Object, ByVal hostObj As Object, ByVal window As Object)
        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub
        Friend Overrides Sub Connect(ByVal host As Object)
            Attach(host, "WindowActivate", "OnWindowActivate")
        End Sub
        Private Sub OnWindowActivate(ByVal doc As Object, ByVal wn As Object)
            RaiseEvent WindowActivate(Me, doc, wn)
        End Sub
    End Class

    ''' <summary>The add-in module base, and the host's side of loading one.</summary>
    Public Class ADXAddinModule
        Inherits Component

        Private Shared _current As ADXAddinModule

        Public Event AddinStartupComplete(ByVal sender As Object, ByVal e As EventArgs)
        Public Event AddinBeginShutdown(ByVal sender As Object, ByVal e As EventArgs)
        Public Event OnKeyDown(ByVal sender As Object, ByVal e As ADXKeyDownEventArgs)

        Public Sub New()
            _current = Me
        End Sub

        Public Shared ReadOnly Property CurrentInstance() As ADXAddinModule
            Get
                Return _current
            End Get
        End Property

        Public Property HostApplication As Object
        Public Property HandleShortcuts As Boolean
        Public Property RegisterForAllUsers As Boolean
        Public Property SupportedApps As ADXOfficeHostApp
        Public Property AddinName As String = ""
        Public Property Description As String = ""

        Private _container As IContainer

        Public Overridable Function GetContainer() As IContainer
            If _container Is Nothing Then _container = New Container
            Return _container
        End Function

        Public Overridable Sub UninstallControls()
        End Sub

        ''' <summary>
        ''' ADXRegister does nothing here. In Add-in Express it registers the add-in for Office when
        ''' its assembly is registered for COM, and ADXUnregister below, also empty here, removes
        ''' that registration. So running either one here changes nothing in the registry or in
        ''' Office.
        ''' </summary>
        Public Shared Sub ADXRegister(ByVal t As Type)
        End Sub

        Public Shared Sub ADXUnregister(ByVal t As Type)
        End Sub

        ' ---- the host's side ----

        ''' <summary>Finds the add-in class by its ProgId among the assemblies beside the host
        ''' program, creates it as Office would, hands it the host application and connects it.</summary>
        Public Shared Function Load(ByVal progId As String, ByVal host As Object) As ADXAddinModule
            Dim t As Type = FindProgId(progId)
            If t Is Nothing Then Throw New ArgumentException("No add-in is registered as " & progId)
            Dim m As ADXAddinModule = CType(Activator.CreateInstance(t), ADXAddinModule)
            m.HostApplication = host
            _current = m
            For Each ev As ADXEventsBase In m.Controls(Of ADXEventsBase)()
                ev.Connect(host)
            Next
            m.Startup()
            Return m
        End Function

        Private Shared Function FindProgId(ByVal progId As String) As Type
            Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
            For Each f As String In IO.Directory.GetFiles(dir, "*.dll")
                Try
                    Assembly.LoadFrom(f)
                Catch
                End Try
            Next
            For Each a As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                Dim types As Type()
                Try
                    types = a.GetTypes()
                Catch
                    Continue For
                End Try
                For Each t As Type In types
                    Dim p = CType(Attribute.GetCustomAttribute(t, GetType(Runtime.InteropServices.ProgIdAttribute)), Runtime.InteropServices.ProgIdAttribute)
                    If p IsNot Nothing AndAlso String.Equals(p.Value, progId, StringComparison.OrdinalIgnoreCase) AndAlso GetType(ADXAddinModule).IsAssignableFrom(t) Then Return t
                Next
            Next
            Return Nothing
        End Function

        Private Sub Startup()
            RaiseEvent AddinStartupComplete(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Office unloads the add-in: AddinBeginShutdown fires.</summary>
        Public Sub Unload()
            RaiseEvent AddinBeginShutdown(Me, EventArgs.Empty)
        End Sub

        ''' <summary>The module's components of one kind, in the order they were made.</summary>
        Public Function Controls(Of T)() As List(Of T)
            Dim list As New List(Of T)
            For Each c As Object In GetContainer().Components
                If TypeOf c Is T Then list.Add(CType(c, T))
            Next
            Return list
        End Function

        Private Shared Function Plain(ByVal s As String) As String
            Return s.Replace("&", "").Replace("...", "").Replace(" ", "").ToLowerInvariant()
        End Function

        ''' <summary>The name of the module's field that holds a component ("" when none).</summary>
        Private Function FieldName(ByVal c As Object) As String
            For Each f As FieldInfo In Me.GetType().GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                If f.GetValue(Me) Is c Then Return f.Name.TrimStart("_"c)
            Next
            Return ""
        End Function

        ''' <summary>Clicks the first visible, enabled button or ribbon button whose caption (or
        ''' field name in the module) fits; False when there is none.</summary>
        Public Function Click(ByVal caption As String) As Boolean
            Dim want As String = Plain(caption)
            For Each c As ADXComponent In Controls(Of ADXComponent)()
                If Not (c.Visible AndAlso c.Enabled) Then Continue For
                If Plain(c.Caption) <> want AndAlso Plain(FieldName(c)) <> want Then Continue For
                If TypeOf c Is ADXCommandBarButton Then
                    CType(c, ADXCommandBarButton).DoClick()
                    Return True
                ElseIf TypeOf c Is ADXRibbonButton Then
                    CType(c, ADXRibbonButton).DoClick()
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>Presses a keyboard shortcut by its key text (e.g. "Alt+Home"). The host gives
        ''' keys to the add-in's shortcuts only while HandleShortcuts is on; otherwise, and when no
        ''' shortcut has that text, the result is False.</summary>
        Public Function PressShortcut(ByVal keyText As String) As Boolean
            If Not HandleShortcuts Then Return False
            Dim want As String = Plain(keyText)
            For Each k As ADXKeyboardShortcut In Controls(Of ADXKeyboardShortcut)()
                If k.Enabled AndAlso Plain(k.ShortcutText) = want Then
                    k.DoAction()
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>A key goes down in the host: OnKeyDown fires; True when the add-in handled it.</summary>
        Public Function KeyDown(ByVal virtualKey As Integer, ByVal ctrl As Boolean, Optional ByVal shift As Boolean = False, Optional ByVal alt As Boolean = False) As Boolean
            Dim e As New ADXKeyDownEventArgs(virtualKey, ctrl, shift, alt)
            RaiseEvent OnKeyDown(Me, e)
            Return e.Handled
        End Function
    End Class

End Namespace
