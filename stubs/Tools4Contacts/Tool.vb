' Stand-in for the Tools4Contacts tool, another program, which the add-in starts with a code saying
' what to print. It prints nothing: its window and standard output say what it was asked to print.
Imports System.Windows.Forms

Public Module Tool
    Public Sub Main(ByVal args() As String)
        ' First digit: 1 the contacts selected in Outlook, 2 the open contact; second: 0 envelopes, 1 labels.
        Dim code As String = args(0)
        Dim job As String = If(code.EndsWith("0"), "Envelopes", "Labels") & " for " &
            If(code.StartsWith("1"), "the contacts selected in Outlook", "the open contact")
        Console.WriteLine("Tools4Contacts " & code & ": " & job)
        Dim window As New Form With {.Text = "Tools4Contacts"}
        window.Controls.Add(New Label With {.Text = job, .Dock = DockStyle.Fill})
        Application.Run(window)
    End Sub
End Module
