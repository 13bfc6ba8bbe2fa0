' Stand-in for Outlook and its interop assembly (Microsoft.Office.Interop.Outlook), which no registry
' serves: the interfaces that the add-in calls, and an Outlook application that a host connects the
' add-in to. Outlook hands out its explorer and selection as COM objects, which the add-in releases
' with Marshal.ReleaseComObject, so these are COM objects too, laid out in unmanaged memory.
Imports System.Runtime.InteropServices
Imports System.Threading

Public Interface _Application
    Function ActiveExplorer() As Explorer
End Interface

<ComImport(), Guid("2c47e414-0616-41eb-9796-d7383adb05ff"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface Explorer
    ReadOnly Property Selection As Selection
End Interface

<ComImport(), Guid("11db3ebe-b846-4bd3-8bcb-0c3d7b0634fb"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface Selection
    ReadOnly Property Count As Integer
End Interface

''' <summary>
''' Outlook as the add-in sees it: its Version, such as "16.0", and an explorer whose selection holds
''' the contacts that its host selected.
''' </summary>
Public Class Application
    Implements _Application

    Private Delegate Function PointerGetter(ByVal this As IntPtr, ByRef value As IntPtr) As Integer
    Private Delegate Function IntegerGetter(ByVal this As IntPtr, ByRef value As Integer) As Integer

    Public Property Version As String
    Public Property SelectedContacts As Integer

    Public Function ActiveExplorer() As Explorer Implements _Application.ActiveExplorer
        Return CType(New ComObject(GetType(Explorer).GUID, New PointerGetter(AddressOf GetSelection)).Wrap(), Explorer)
    End Function

    ''' <summary>Explorer.Selection: a new selection, its one reference handed to the caller.</summary>
    Private Function GetSelection(ByVal this As IntPtr, ByRef value As IntPtr) As Integer
        value = New ComObject(GetType(Selection).GUID, New IntegerGetter(AddressOf GetCount)).Pointer
        Return 0
    End Function

    Private Function GetCount(ByVal this As IntPtr, ByRef value As Integer) As Integer
        value = SelectedContacts
        Return 0
    End Function
End Class

''' <summary>
''' An IUnknown in unmanaged memory: a pointer to its vtable, then the vtable, whose slots after
''' QueryInterface, AddRef and Release are the interface's property getters in declaration order.
''' It frees itself when its last reference is released.
''' </summary>
Friend Class ComObject
    Private Delegate Function QueryInterfaceSlot(ByVal this As IntPtr, ByRef iid As Guid, ByRef ppv As IntPtr) As Integer
    Private Delegate Function ReferenceSlot(ByVal this As IntPtr) As Integer

    Private Const E_NOINTERFACE As Integer = &H80004002
    Private Shared ReadOnly IUnknown As New Guid("00000000-0000-0000-C000-000000000046")
    ''' <summary>Keeps each object's delegates referenced while it lives.</summary>
    Private Shared ReadOnly Alive As New List(Of ComObject)

    Private ReadOnly InterfaceId As Guid
    Private ReadOnly Slots As List(Of [Delegate])
    Private References As Integer = 1
    Public ReadOnly Pointer As IntPtr

    Public Sub New(ByVal interfaceId As Guid, ByVal ParamArray getters() As [Delegate])
        Me.InterfaceId = interfaceId
        Slots = New List(Of [Delegate]) From {New QueryInterfaceSlot(AddressOf QueryInterface),
            New ReferenceSlot(AddressOf AddRef), New ReferenceSlot(AddressOf Release)}
        Slots.AddRange(getters)
        Pointer = Marshal.AllocHGlobal(IntPtr.Size * (Slots.Count + 1))
        Marshal.WriteIntPtr(Pointer, Pointer + IntPtr.Size)
        For i As Integer = 0 To Slots.Count - 1
            Marshal.WriteIntPtr(Pointer, IntPtr.Size * (i + 1), Marshal.GetFunctionPointerForDelegate(Slots(i)))
        Next
        SyncLock Alive
            Alive.Add(Me)
        End SyncLock
    End Sub

    ''' <summary>The managed wrapper, which takes over the creator's reference.</summary>
    Public Function Wrap() As Object
        Wrap = Marshal.GetObjectForIUnknown(Pointer)
        Release(Pointer)
    End Function

    Private Function QueryInterface(ByVal this As IntPtr, ByRef iid As Guid, ByRef ppv As IntPtr) As Integer
        If iid <> IUnknown AndAlso iid <> InterfaceId Then
            ppv = IntPtr.Zero
            Return E_NOINTERFACE
        End If
        ppv = this
        AddRef(this)
        Return 0
    End Function

    Private Function AddRef(ByVal this As IntPtr) As Integer
        Return Interlocked.Increment(References)
    End Function

    Private Function Release(ByVal this As IntPtr) As Integer
        Release = Interlocked.Decrement(References)
        If Release = 0 Then
            Marshal.FreeHGlobal(Pointer)
            SyncLock Alive
                Alive.Remove(Me)
            End SyncLock
        End If
    End Function
End Class
