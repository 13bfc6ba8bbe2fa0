' Outlook's part and no more: registers the add-in as its installer would, loads each add-in in
' Outlook's add-in list by its ProgId, connects it to the Outlook stand-in, clicks the buttons named
' on the command line, then begins shutdown.
' Usage: Example <Outlook version> <contacts selected> [<window>:<bar>:<caption> ...]
'   window: explorer or contact; bar: ribbon or commandbar; caption: Envelopes or Labels
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports AddinExpress.MSO
Imports Microsoft.Win32
Imports Outlook = Microsoft.Office.Interop.Outlook

Module Program
    Sub Main(ByVal args() As String)
        ' The installer's COM registration calls the method that the add-in marks ComRegisterFunction.
        For Each t As Type In Assembly.Load("Tools4Contacts").GetTypes()
            For Each method As MethodInfo In t.GetMethods()
                If method.IsDefined(GetType(ComRegisterFunctionAttribute), False) Then method.Invoke(Nothing, {t})
            Next
        Next
        Dim outlookApp As New Outlook.Application With {.Version = args(0), .SelectedContacts = CInt(args(1))}
        Using list As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\Outlook\Addins")
            For Each progId As String In list.GetSubKeyNames()
                If CInt(list.OpenSubKey(progId).GetValue("LoadBehavior")) <> 3 Then Continue For
                Dim addin As ADXAddinModule = CreateObject(progId)
                Console.WriteLine("Outlook " & args(0) & " loaded " & progId & " with " & args(1) & " contacts selected")
                addin.OnConnection(outlookApp)
                For Each button As String In args.Skip(2)
                    Click(addin, button.Split(":"c))
                Next
                Console.WriteLine("Shutdown")
                addin.OnBeginShutdown()
            Next
        End Using
    End Sub

    ''' <summary>A user's click on the button named window:bar:caption.</summary>
    Sub Click(ByVal addin As ADXAddinModule, ByVal name() As String)
        Dim components = addin.GetContainer().Components.OfType(Of ADXComponent)()
        Dim explorer As Boolean = name(0) = "explorer"
        Dim buttons As IEnumerable(Of ADXComponent) = components.OfType(Of ADXRibbonButton)().Where(
            Function(b) b.Ribbons = If(explorer, ADXRibbons.msrOutlookExplorer, ADXRibbons.msrOutlookContact))
        If name(1) = "commandbar" Then
            buttons = components.Single(Function(c) If(explorer, TypeOf c Is ADXOlExplorerCommandBar, TypeOf c Is ADXOlInspectorCommandBar)).Controls
        End If
        Console.WriteLine("Click: " & String.Join(" ", name))
        Dim button As Object = buttons.Single(Function(b) b.Caption = name(2))
        button.PerformClick()
        ' Gives a tool that the click started the time to start and print its line.
        Threading.Thread.Sleep(2000)
    End Sub
End Module
