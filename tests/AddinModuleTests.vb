Imports System.Reflection
Imports AddinExpress.MSO
Imports Microsoft.Win32
Imports Tools4Contacts
Imports Xunit
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class AddinModuleTests
    ''' <summary>Loads the add-in as Outlook does: a new module, connected to Outlook.</summary>
    Private Shared Function Connect(ByVal version As String, Optional ByVal selected As Integer = 0) As AddinModule
        Dim addin As New AddinModule()
        addin.OnConnection(New Outlook.Application With {.Version = version, .SelectedContacts = selected})
        Return addin
    End Function

    Private Shared Function RibbonButton(ByVal addin As AddinModule, ByVal ribbons As ADXRibbons, ByVal caption As String) As ADXRibbonButton
        Return addin.GetContainer().Components.OfType(Of ADXRibbonButton)().Single(Function(b) b.Ribbons = ribbons AndAlso b.Caption = caption)
    End Function

    Private Shared Function CommandBarButton(Of TBar As ADXCommandBar)(ByVal addin As AddinModule, ByVal caption As String) As ADXCommandBarButton
        Return addin.GetContainer().Components.OfType(Of TBar)().Single().Controls.OfType(Of ADXCommandBarButton)().Single(Function(b) b.Caption = caption)
    End Function

    ''' <summary>The tool process that the add-in started last, or Nothing.</summary>
    Private Shared Function StartedTool(ByVal addin As AddinModule) As Process
        Return CType(GetType(AddinModule).GetField("ToolsObj", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(addin), Process)
    End Function

    ''' <summary>Clicks, checks that the tool was started with the code, and closes it.</summary>
    Private Shared Sub AssertClickStartsTool(ByVal addin As AddinModule, ByVal click As Action, ByVal code As String)
        click()
        Dim tool As Process = StartedTool(addin)
        ' Killing in Finally ends the tool, which stays open in its window until closed, even when
        ' an assertion fails.
        Try
            Assert.EndsWith("Tools4Contacts.exe", tool.StartInfo.FileName)
            Assert.Equal(code, tool.StartInfo.Arguments)
            Assert.False(tool.HasExited)
        Finally
            tool.Kill()
            tool.WaitForExit()
        End Try
    End Sub

    ''' <summary>
    ''' OnConnection takes the major version from the text before the first dot, so "16.0" gives 16
    ''' and "12.0" gives 12.
    ''' </summary>
    <Theory, InlineData("16.0", False), InlineData("12.0", True)>
    Public Sub ExplorerCommandBarIsKeptOffTheRibbonAboveVersion12(ByVal version As String, ByVal used As Boolean)
        Dim bar = Connect(version).GetContainer().Components.OfType(Of ADXOlExplorerCommandBar)().Single()
        Assert.Equal(used, bar.UseForRibbon)
    End Sub

    <Fact>
    Public Sub ExplorerButtonsStartTheToolForTheSelectedContacts()
        Dim addin = Connect("16.0", 2)
        ' The tool's code has a first digit of 1 for the selected contacts and a second digit of 0
        ' for envelopes or 1 for labels, so Envelopes gives "10" and Labels gives "11".
        AssertClickStartsTool(addin, AddressOf RibbonButton(addin, ADXRibbons.msrOutlookExplorer, "Envelopes").PerformClick, "10")
        AssertClickStartsTool(addin, AddressOf CommandBarButton(Of ADXOlExplorerCommandBar)(addin, "Labels").PerformClick, "11")
    End Sub

    <Fact>
    Public Sub ExplorerButtonStartsNothingWithNoContactSelected()
        Dim addin = Connect("16.0", 0)
        RibbonButton(addin, ADXRibbons.msrOutlookExplorer, "Envelopes").PerformClick()
        Assert.Null(StartedTool(addin))
    End Sub

    <Fact>
    Public Sub ContactWindowButtonsStartTheToolForTheOpenContact()
        Dim addin = Connect("16.0")
        ' A first digit of 2 means the open contact, so Envelopes gives "20" and Labels gives
        ' "21".
        AssertClickStartsTool(addin, AddressOf CommandBarButton(Of ADXOlInspectorCommandBar)(addin, "Envelopes").PerformClick, "20")
        AssertClickStartsTool(addin, AddressOf RibbonButton(addin, ADXRibbons.msrOutlookContact, "Labels").PerformClick, "21")
    End Sub

    <Fact>
    Public Sub RegistrationListsTheAddinForOutlookToLoad()
        Const Listed As String = "Software\Microsoft\Office\Outlook\Addins\FirstAddIn.AddinModule"
        ' The example host loads only add-ins whose LoadBehavior is 3.
        AddinModule.AddinRegister(GetType(AddinModule))
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(Listed)
            Assert.Equal(3, key.GetValue("LoadBehavior"))
        End Using
        AddinModule.AddinUnregister(GetType(AddinModule))
        Assert.Null(Registry.CurrentUser.OpenSubKey(Listed))
    End Sub

    <Fact>
    Public Sub ShutdownClosesTheToolStartedLast()
        Dim addin = Connect("16.0")
        addin.OnBeginShutdown() ' with no tool started, shutdown goes on
        CommandBarButton(Of ADXOlInspectorCommandBar)(addin, "Envelopes").PerformClick()
        Dim tool As Process = StartedTool(addin)
        addin.OnBeginShutdown()
        ' Waits up to 10 seconds, then kills the tool so that no process outlives a failing test.
        Dim closed As Boolean = tool.WaitForExit(10000)
        If Not closed Then tool.Kill()
        Assert.True(closed)
    End Sub
End Class
