' Stand-in for the Add-in Express library (AddinExpress.MSO), which sits between Outlook and the
' add-in module and which no registry serves. It holds only what the module calls and draws nothing:
' the host that loads the module calls OnConnection and OnBeginShutdown as Outlook would, and a
' user's click is PerformClick on a button.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Public Enum ADXOfficeHostApp
    ohaOutlook
End Enum
Public Enum ADXOlExplorerItemTypes
    olNone
    olContactItem
End Enum
Public Enum ADXOlInspectorItemTypes
    olcxContact
End Enum
Public Enum ADXMsoButtonStyle
    msoButtonIconAndCaption
End Enum
Public Enum ADXRibbons
    msrOutlookExplorer
    msrOutlookContact
End Enum
Public Enum ADXRibbonXControlSize
    RibbonControlSizeLarge
End Enum

Public Interface IRibbonControl
    ReadOnly Property Id As String
End Interface

''' <summary>
''' The module's base: Outlook's connection, shutdown and the add-in's entry in Outlook's add-in list.
''' </summary>
Public Class ADXAddinModule
    Inherits Component

    Private Const AddinsKey As String = "Software\Microsoft\Office\Outlook\Addins\"

    ''' <summary>The module that the host loaded last.</summary>
    Public Shared Property CurrentInstance As ADXAddinModule
    Public Property HostApplication As Object
    Public Property HostMajorVersion As Integer
    Public Property AddinName As String
    Public Property SupportedApps As ADXOfficeHostApp

    Public Event AddinInitialize As EventHandler
    Public Event AddinBeginShutdown As EventHandler

    Public Overridable Function GetContainer() As IContainer
        Return Nothing
    End Function
    Public Overridable Sub UninstallControls()
    End Sub

    ''' <summary>Called by the host when it loads the add-in; application has a Version such as "16.0".</summary>
    Public Sub OnConnection(ByVal application As Object)
        CurrentInstance = Me
        HostApplication = application
        HostMajorVersion = CInt(CStr(application.Version).Split("."c)(0))
        RaiseEvent AddinInitialize(Me, EventArgs.Empty)
    End Sub
    Public Sub OnBeginShutdown()
        RaiseEvent AddinBeginShutdown(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Lists the add-in where Outlook looks for COM add-ins to load at start-up.</summary>
    Public Shared Sub ADXRegister(ByVal t As Type)
        Dim addin As ADXAddinModule = CType(Activator.CreateInstance(t), ADXAddinModule)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(AddinsKey & Marshal.GenerateProgIdForType(t))
            key.SetValue("FriendlyName", addin.AddinName)
            key.SetValue("LoadBehavior", 3)
        End Using
    End Sub
    Public Shared Sub ADXUnregister(ByVal t As Type)
        Registry.CurrentUser.DeleteSubKey(AddinsKey & Marshal.GenerateProgIdForType(t), False)
    End Sub
End Class

''' <summary>A control of the module's designer; it joins the container it is made with.</summary>
Public MustInherit Class ADXComponent
    Inherits Component
    Public Sub New(ByVal container As IContainer)
        container.Add(Me)
    End Sub
    ''' <summary>The child controls, in the order added.</summary>
    Public ReadOnly Property Controls As New List(Of ADXComponent)
    Public Property Caption As String
    Public Property ImageTransparentColor As Color
End Class

Public MustInherit Class ADXCommandBar
    Inherits ADXComponent
    Public Sub New(ByVal container As IContainer)
        MyBase.New(container)
    End Sub
    Public Property CommandBarName As String
    Public Property CommandBarTag As String
    Public Property Temporary As Boolean
    Public Property UpdateCounter As Integer
    Public Property UseForRibbon As Boolean = True
End Class

Public Class ADXOlExplorerCommandBar
    Inherits ADXCommandBar
    Public Sub New(ByVal container As IContainer)
        MyBase.New(container)
    End Sub
    Public Property ItemTypes As ADXOlExplorerItemTypes
End Class

Public Class ADXOlInspectorCommandBar
    Inherits ADXCommandBar
    Public Sub New(ByVal container As IContainer)
        MyBase.New(container)
    End Sub
    Public Property ItemTypes As ADXOlInspectorItemTypes
End Class

Public Class ADXCommandBarButton
    Inherits ADXComponent
    Public Sub New(ByVal container As IContainer)
        MyBase.New(container)
    End Sub
    Public Property BeginGroup As Boolean
    Public Property ControlTag As String
    Public Property FaceID As Integer
    Public Property OlExplorerItemTypes As ADXOlExplorerItemTypes
    Public Property OlInspectorItemTypes As ADXOlInspectorItemTypes
    Public Property Style As ADXMsoButtonStyle
    Public Property Temporary As Boolean
    Public Property UpdateCounter As Integer
    Public Event Click(ByVal sender As Object)
    Public Sub PerformClick()
        RaiseEvent Click(Me)
    End Sub
End Class

Public MustInherit Class ADXRibbonComponent
    Inherits ADXComponent
    Implements IRibbonControl
    Public Sub New(ByVal container As IContainer)
        MyBase.New(container)
    End Sub
    Public Property Id As String Implements IRibbonControl.Id
    Public Property Ribbons As ADXRibbons
End Class

Public Class ADXRibbonTab
    Inherits ADXRibbonComponent
    Public Sub New(ByVal container As IContainer)
        MyBase.New(container)
    End Sub
    Public Property IdMso As String
End Class

Public Class ADXRibbonGroup
    Inherits ADXRibbonComponent
    Public Sub New(ByVal container As IContainer)
        MyBase.New(container)
    End Sub
End Class

Public Class ADXRibbonButton
    Inherits ADXRibbonComponent
    Public Sub New(ByVal container As IContainer)
        MyBase.New(container)
    End Sub
    Public Property ImageMso As String
    Public Property Size As ADXRibbonXControlSize
    Public Event OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean)
    ''' <summary>A user's click; the button is the control that the handler receives.</summary>
    Public Sub PerformClick()
        RaiseEvent OnClick(Me, Me, False)
    End Sub
End Class
