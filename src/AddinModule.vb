Imports AddinExpress.MSO
Imports System.ComponentModel
Imports Microsoft.Office.Interop.Outlook
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Diagnostics.Process

''' <summary>
''' The Guid and ProgId are the add-in's COM identity; changing either registers it as a different
''' add-in.
''' </summary>
<Guid("B473BA21-3CFE-4FF5-9945-798F294E476A"), ProgId("FirstAddIn.AddinModule")> _
Public Class AddinModule
    Inherits ADXAddinModule

    ''' <summary>
    ''' Adds Envelopes and Labels buttons to Outlook's contact views and starts an external
    ''' Tools4Contacts.exe with a two-character code when one is clicked. The views get command bars
    ''' for older hosts and ribbon groups for newer ones. Explorer buttons go through GetSelection,
    ''' which starts the tool only when items are selected. Inspector buttons go through GetContact,
    ''' which starts it unconditionally. Each start overwrites ToolsObj, and AddinBeginShutdown uses
    ''' that field to ask the last started tool to close.
    ''' </summary>
    Friend WithEvents ExplorerCommandBar As AddinExpress.MSO.ADXOlExplorerCommandBar
    Friend WithEvents BtnCommandBarEnv1 As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents BtnCommandBarLabels1 As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents ExplorerRibbonTab As AddinExpress.MSO.ADXRibbonTab
    Friend WithEvents AdxRibbonGroup1 As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents BtnRibbonEnv1 As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents BtnRibbonLabel1 As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents InspectorRibbonTab As AddinExpress.MSO.ADXRibbonTab
    Friend WithEvents AdxRibbonGroup2 As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents BtnRibbonEnv2 As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents BtnRibbonLabel2 As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents InspectorCommandBar As AddinExpress.MSO.ADXOlInspectorCommandBar
    Friend WithEvents BtnCommandBarEnv2 As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents BtnCommandBarLabels2 As AddinExpress.MSO.ADXCommandBarButton

    ''' <summary>
    ''' The tool is expected in LocalApplicationData\Tools4Contacts\, and the trailing backslash
    ''' lets the exe name be appended directly.
    ''' </summary>
    Private CorePath As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) & "\" & "Tools4Contacts" & "\"
    ''' <summary>
    ''' Holds only the most recently started tool process, because each click overwrites it;
    ''' shutdown closes just that one.
    ''' </summary>
    Dim ToolsObj As System.Diagnostics.Process

    ''' <summary>
    ''' Every control built in InitializeComponent is constructed with this container, so the
    ''' container owns them all; GetContainer hands the same instance to the base class.
    ''' </summary>
    Private components As IContainer

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ExplorerCommandBar = New AddinExpress.MSO.ADXOlExplorerCommandBar(Me.components)
        Me.BtnCommandBarEnv1 = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.BtnCommandBarLabels1 = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.ExplorerRibbonTab = New AddinExpress.MSO.ADXRibbonTab(Me.components)
        Me.AdxRibbonGroup1 = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.BtnRibbonEnv1 = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.BtnRibbonLabel1 = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.InspectorRibbonTab = New AddinExpress.MSO.ADXRibbonTab(Me.components)
        Me.AdxRibbonGroup2 = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.BtnRibbonEnv2 = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.BtnRibbonLabel2 = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.InspectorCommandBar = New AddinExpress.MSO.ADXOlInspectorCommandBar(Me.components)
        Me.BtnCommandBarEnv2 = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.BtnCommandBarLabels2 = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        '
        'ExplorerCommandBar
        '
        Me.ExplorerCommandBar.CommandBarName = "NonStandard"
        Me.ExplorerCommandBar.CommandBarTag = "7b92a153-ecf6-49b0-8a84-21885b4a5413"
        Me.ExplorerCommandBar.Controls.Add(Me.BtnCommandBarEnv1)
        Me.ExplorerCommandBar.Controls.Add(Me.BtnCommandBarLabels1)
        Me.ExplorerCommandBar.ItemTypes = AddinExpress.MSO.ADXOlExplorerItemTypes.olContactItem
        Me.ExplorerCommandBar.Temporary = True
        Me.ExplorerCommandBar.UpdateCounter = 23
        '
        'BtnCommandBarEnv1
        '
        Me.BtnCommandBarEnv1.BeginGroup = True
        Me.BtnCommandBarEnv1.Caption = "Envelopes"
        Me.BtnCommandBarEnv1.ControlTag = "fac39d44-604e-4d2e-a620-89368117286c"
        Me.BtnCommandBarEnv1.FaceID = 1978
        Me.BtnCommandBarEnv1.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.BtnCommandBarEnv1.OlExplorerItemTypes = AddinExpress.MSO.ADXOlExplorerItemTypes.olContactItem
        Me.BtnCommandBarEnv1.OlInspectorItemTypes = AddinExpress.MSO.ADXOlInspectorItemTypes.olcxContact
        Me.BtnCommandBarEnv1.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.BtnCommandBarEnv1.Temporary = True
        Me.BtnCommandBarEnv1.UpdateCounter = 19
        '
        'BtnCommandBarLabels1
        '
        Me.BtnCommandBarLabels1.Caption = "Labels"
        Me.BtnCommandBarLabels1.ControlTag = "6abba584-ed25-4458-a25d-fd5395e3e68b"
        Me.BtnCommandBarLabels1.FaceID = 544
        Me.BtnCommandBarLabels1.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.BtnCommandBarLabels1.OlExplorerItemTypes = AddinExpress.MSO.ADXOlExplorerItemTypes.olContactItem
        Me.BtnCommandBarLabels1.OlInspectorItemTypes = AddinExpress.MSO.ADXOlInspectorItemTypes.olcxContact
        Me.BtnCommandBarLabels1.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.BtnCommandBarLabels1.Temporary = True
        Me.BtnCommandBarLabels1.UpdateCounter = 14
        '
        'ExplorerRibbonTab
        '
        Me.ExplorerRibbonTab.Caption = "Tools4Contacts"
        Me.ExplorerRibbonTab.Controls.Add(Me.AdxRibbonGroup1)
        Me.ExplorerRibbonTab.Id = "adxRibbonTab_b3cb79f5f81a450099f44e26673b8ad4"
        Me.ExplorerRibbonTab.IdMso = "TabContacts"
        Me.ExplorerRibbonTab.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        '
        'AdxRibbonGroup1
        '
        Me.AdxRibbonGroup1.Caption = "Tools4Contacts"
        Me.AdxRibbonGroup1.Controls.Add(Me.BtnRibbonEnv1)
        Me.AdxRibbonGroup1.Controls.Add(Me.BtnRibbonLabel1)
        Me.AdxRibbonGroup1.Id = "adxRibbonGroup_63f4ff0fd68d48a490a69f9c736acda2"
        Me.AdxRibbonGroup1.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.AdxRibbonGroup1.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        '
        'BtnRibbonEnv1
        '
        Me.BtnRibbonEnv1.Caption = "Envelopes"
        Me.BtnRibbonEnv1.Id = "adxRibbonButton_f0b3ed76ba2448f29b001032e683b715"
        Me.BtnRibbonEnv1.ImageMso = "EnvelopesAndLabels"
        Me.BtnRibbonEnv1.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.BtnRibbonEnv1.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        Me.BtnRibbonEnv1.Size = AddinExpress.MSO.ADXRibbonXControlSize.RibbonControlSizeLarge
        '
        'BtnRibbonLabel1
        '
        Me.BtnRibbonLabel1.Caption = "Labels"
        Me.BtnRibbonLabel1.Id = "adxRibbonButton_b2d0e5b72ace4f12906cdf3d0ece76a6"
        Me.BtnRibbonLabel1.ImageMso = "CreateLabels"
        Me.BtnRibbonLabel1.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.BtnRibbonLabel1.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        Me.BtnRibbonLabel1.Size = AddinExpress.MSO.ADXRibbonXControlSize.RibbonControlSizeLarge
        '
        'InspectorRibbonTab
        '
        Me.InspectorRibbonTab.Caption = "AdxRibbonTab1"
        Me.InspectorRibbonTab.Controls.Add(Me.AdxRibbonGroup2)
        Me.InspectorRibbonTab.Id = "adxRibbonTab_b3cb79f5f81a450099f44e26673b8ad4"
        Me.InspectorRibbonTab.IdMso = "TabContact"
        Me.InspectorRibbonTab.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookContact
        '
        'AdxRibbonGroup2
        '
        Me.AdxRibbonGroup2.Caption = "Tools4Contacts"
        Me.AdxRibbonGroup2.Controls.Add(Me.BtnRibbonEnv2)
        Me.AdxRibbonGroup2.Controls.Add(Me.BtnRibbonLabel2)
        Me.AdxRibbonGroup2.Id = "adxRibbonGroup_63f4ff0fd68d48a490a69f9c736acda2"
        Me.AdxRibbonGroup2.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.AdxRibbonGroup2.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookContact
        '
        'BtnRibbonEnv2
        '
        Me.BtnRibbonEnv2.Caption = "Envelopes"
        Me.BtnRibbonEnv2.Id = "adxRibbonButton_f0b3ed76ba2448f29b001032e683b715"
        Me.BtnRibbonEnv2.ImageMso = "EnvelopesAndLabels"
        Me.BtnRibbonEnv2.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.BtnRibbonEnv2.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookContact
        Me.BtnRibbonEnv2.Size = AddinExpress.MSO.ADXRibbonXControlSize.RibbonControlSizeLarge
        '
        'BtnRibbonLabel2
        '
        Me.BtnRibbonLabel2.Caption = "Labels"
        Me.BtnRibbonLabel2.Id = "adxRibbonButton_b2d0e5b72ace4f12906cdf3d0ece76a6"
        Me.BtnRibbonLabel2.ImageMso = "CreateLabels"
        Me.BtnRibbonLabel2.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.BtnRibbonLabel2.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookContact
        Me.BtnRibbonLabel2.Size = AddinExpress.MSO.ADXRibbonXControlSize.RibbonControlSizeLarge
        '
        'InspectorCommandBar
        '
        Me.InspectorCommandBar.CommandBarName = "AdxOlInspectorCommandBar1"
        Me.InspectorCommandBar.CommandBarTag = "397610d8-0fea-4b23-8622-b9a7929451ea"
        Me.InspectorCommandBar.Controls.Add(Me.BtnCommandBarEnv2)
        Me.InspectorCommandBar.Controls.Add(Me.BtnCommandBarLabels2)
        Me.InspectorCommandBar.ItemTypes = AddinExpress.MSO.ADXOlInspectorItemTypes.olcxContact
        Me.InspectorCommandBar.Temporary = True
        Me.InspectorCommandBar.UpdateCounter = 11
        '
        'BtnCommandBarEnv2
        '
        Me.BtnCommandBarEnv2.Caption = "Envelopes"
        Me.BtnCommandBarEnv2.ControlTag = "9e3602ba-f9ac-428a-99b7-ab5ceaa754aa"
        Me.BtnCommandBarEnv2.FaceID = 1978
        Me.BtnCommandBarEnv2.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.BtnCommandBarEnv2.OlExplorerItemTypes = AddinExpress.MSO.ADXOlExplorerItemTypes.olNone
        Me.BtnCommandBarEnv2.OlInspectorItemTypes = AddinExpress.MSO.ADXOlInspectorItemTypes.olcxContact
        Me.BtnCommandBarEnv2.Temporary = True
        Me.BtnCommandBarEnv2.UpdateCounter = 13
        '
        'BtnCommandBarLabels2
        '
        Me.BtnCommandBarLabels2.Caption = "Labels"
        Me.BtnCommandBarLabels2.ControlTag = "89b13ad7-0573-4997-9cdf-3927d4fed41f"
        Me.BtnCommandBarLabels2.FaceID = 544
        Me.BtnCommandBarLabels2.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.BtnCommandBarLabels2.OlExplorerItemTypes = AddinExpress.MSO.ADXOlExplorerItemTypes.olNone
        Me.BtnCommandBarLabels2.OlInspectorItemTypes = AddinExpress.MSO.ADXOlInspectorItemTypes.olcxContact
        Me.BtnCommandBarLabels2.Temporary = True
        Me.BtnCommandBarLabels2.UpdateCounter = 11
        '
        'AddinModule
        '
        Me.AddinName = "Tools4Contacts"
        Me.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaOutlook

    End Sub
    ''' <summary>
    ''' Creates the container on demand so callers never receive Nothing.
    ''' </summary>
    Public Overrides Function GetContainer() As System.ComponentModel.IContainer
        If components Is Nothing Then
            components = New Container()
        End If
        GetContainer = components
    End Function
    ''' <summary>
    ''' Runs when the assembly is registered for COM and passes the registered type to ADXRegister,
    ''' which writes the add-in's registration; AddinUnregister below undoes it the same way.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub AddinRegister(ByVal t As Type)
        ADXRegister(t)
    End Sub
    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub AddinUnregister(ByVal t As Type)
        ADXUnregister(t)
    End Sub
    Public Overrides Sub UninstallControls()
        MyBase.UninstallControls()
    End Sub

    ''' <summary>
    ''' EnableVisualStyles runs before any control exists so forms shown later use themed rendering.
    ''' InitializeComponent assigns the WithEvents fields here, and that assignment is what connects
    ''' their Handles clauses, so no button handler is active until it has run.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        System.Windows.Forms.Application.EnableVisualStyles()
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' CType throws InvalidCastException if the framework's current instance is not an AddinModule.
    ''' </summary>
    Public Shared ReadOnly Property CurrentInstance() As AddinModule
        Get
            Return CType(AddinExpress.MSO.ADXAddinModule.CurrentInstance, AddinModule)
        End Get
    End Property

    ''' <summary>
    ''' SupportedApps is set to Outlook only, so the host object is expected to be Outlook's
    ''' Application and the cast is made directly.
    ''' </summary>
    Public ReadOnly Property OutlookApp() As Microsoft.Office.Interop.Outlook._Application
        Get
            Return CType(Me.HostApplication, Microsoft.Office.Interop.Outlook._Application)
        End Get
    End Property

    Private Sub AddinModule_AddinInitialize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.AddinInitialize
        ' Versions above 12 use the ribbon, so the explorer command bar is kept off there and the
        ' ribbon tab's buttons take its place.
        If HostMajorVersion > 12 Then
            Me.ExplorerCommandBar.UseForRibbon = False
        End If
    End Sub
    Private Sub BtnCommandBarEnv1_Click(ByVal sender As Object) Handles BtnCommandBarEnv1.Click
        ' The argument tells the tool what to print: 10 and 11 are envelopes and labels for the
        ' explorer selection, and 20 and 21 are the same for an open contact.
        GetSelection("10")
    End Sub
    Private Sub BtnCommandBarLabels1_Click(ByVal sender As Object) Handles BtnCommandBarLabels1.Click
        GetSelection("11")
    End Sub
    Private Sub BtnCommandBarEnv2_Click(ByVal sender As Object) Handles BtnCommandBarEnv2.Click
        GetContact("20")
    End Sub
    Private Sub BtnCommandBarLabels2_Click(ByVal sender As Object) Handles BtnCommandBarLabels2.Click
        GetContact("21")
    End Sub

    ''' <summary>
    ''' Each ribbon handler passes the same code as its command-bar counterpart, so either interface
    ''' leads to an identical launch.
    ''' </summary>
    Private Sub BtnRibbonEnv1_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles BtnRibbonEnv1.OnClick
        GetSelection("10")
    End Sub

    Private Sub BtnRibbonLabel1_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles BtnRibbonLabel1.OnClick
        GetSelection("11")
    End Sub

    Private Sub BtnRibbonEnv2_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles BtnRibbonEnv2.OnClick
        GetContact("20")
    End Sub

    Private Sub BtnRibbonLabel2_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles BtnRibbonLabel2.OnClick
        GetContact("21")
    End Sub

    ''' <summary>
    ''' Starts the tool only when the active explorer has at least one selected item; an empty or
    ''' unreadable selection does nothing.
    ''' </summary>
    Private Sub GetSelection(ByVal Source As String)

        ' ActiveExplorer returns Nothing when Outlook has no explorer window open. In that case
        ' reading appExp.Selection below throws a NullReferenceException, the Catch logs it, and
        ' selObj stays Nothing, so the Else branch runs and no tool is started.
        Dim appExp As Microsoft.Office.Interop.Outlook.Explorer = OutlookApp().ActiveExplorer()
        Dim selObj As Microsoft.Office.Interop.Outlook.Selection = Nothing

        DebugOutput.SendDebugString("AIX: Clicked Explorer")

        Try
            selObj = appExp.Selection
        Catch
            DebugOutput.SendDebugString("AIX: GetSelection Error")
        End Try
        ' For example, selecting three contacts gives a Count of 3 and the tool starts, while a
        ' Count of 0 takes the Else branch. Both branches release whichever COM references were
        ' actually obtained.
        If Not selObj Is Nothing AndAlso selObj.Count > 0 Then
            ' The tool receives only the code, not the items, so the add-in releases its Selection
            ' and Explorer references before starting it.
            Runtime.InteropServices.Marshal.ReleaseComObject(selObj)
            If Not appExp Is Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(appExp)
            ' The path becomes the LocalApplicationData folder, then
            ' Tools4Contacts\Tools4Contacts.exe, and the argument is the code, such as "10". Any
            ' exception from Process.Start is not caught here, so it surfaces in the click
            ' handler.
            ToolsObj = System.Diagnostics.Process.Start(CorePath & "Tools4Contacts.exe", Source)
        Else
            If Not selObj Is Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(selObj)
            If Not appExp Is Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(appExp)
        End If
    End Sub

    ''' <summary>
    ''' Nothing is read from the open contact; the tool starts with the code alone.
    ''' </summary>
    Private Sub GetContact(ByVal Source As String)
        ' No check is made that a contact is open because these buttons are configured to appear
        ' only on contact inspectors (olcxContact).
        DebugOutput.SendDebugString("AIX: Clicked Inspector")
        ToolsObj = System.Diagnostics.Process.Start(CorePath & "Tools4Contacts.exe", Source)
    End Sub

    Private Sub AddinModule_AddinBeginShutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.AddinBeginShutdown
        ' ToolsObj is Nothing if no tool was started, and the process may already have exited;
        ' both errors are ignored so shutdown continues. CloseMainWindow asks the tool to close
        ' rather than killing it.
        On Error Resume Next
        ' Only the most recent process receives the close request; earlier tool windows started by
        ' previous clicks stay open.
        ToolsObj.CloseMainWindow()
    End Sub

End Class
