' Sends text to an attached debugger through the Windows OutputDebugString API via platform
' invoke.
Imports System.Runtime.InteropServices

Public Class DebugOutput
    ''' <summary>
    ''' Unicode marshaling makes the runtime bind the wide-character export.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function OutputDebugString(ByVal lpOutputString As String) As Boolean
    End Function
    Public Shared Sub SendDebugString(ByVal message As String)
        OutputDebugString(message)
    End Sub
End Class
