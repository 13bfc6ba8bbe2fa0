Imports AddinExpress.MSO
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

    <Theory, InlineData("16.0", False), InlineData("12.0", True)>
    Public Sub ExplorerCommandBarIsKeptOffTheRibbonAboveVersion12(ByVal version As String, ByVal used As Boolean)
        Dim bar = Connect(version).GetContainer().Components.OfType(Of ADXOlExplorerCommandBar)().Single()
        Assert.Equal(used, bar.UseForRibbon)
    End Sub
End Class
