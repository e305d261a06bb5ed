' Stand-in for the OPCAutomation COM library and the OPC server "ZALDETIAControls.LinkOPC.1": a
' plain in-memory server. Every item ID holds the last value written to it, 0 before any write.
' Only the members the service calls are here. Arrays are 1-based, as OPC Automation passes them.
Imports System.Text.RegularExpressions

Namespace OPCAutomation

    Public Class OPCServer
        Friend Const OPC_E_INVALIDITEMID As Integer = -1073479672
        ' The server's item values, shared by every client object of this process.
        Friend Shared ReadOnly Store As New Dictionary(Of String, Object)

        Public ReadOnly Property OPCGroups As New OPCGroups

        ''' <summary>
        ''' The ProgID must be this exact string or a COMException is thrown, and Node is ignored:
        ''' this stub connects to no server or machine and only serves its in-memory store.
        ''' </summary>
        Public Sub Connect(ByVal ProgID As String, Optional ByVal Node As Object = Nothing)
            If ProgID <> "ZALDETIAControls.LinkOPC.1" Then
                Throw New Runtime.InteropServices.COMException("Invalid class string", &H800401F3)
            End If
        End Sub

        Friend Shared Function OneBased(ByVal elementType As Type, ByVal count As Integer) As Array
            Return Array.CreateInstance(elementType, New Integer() {count}, New Integer() {1})
        End Function
    End Class

    Public Class OPCGroups
        Private ReadOnly groups As New List(Of OPCGroup)

        Public Property DefaultGroupUpdateRate As Integer = 1000

        Public Function Add(ByVal Name As Object) As OPCGroup
            Dim group As New OPCGroup With {.Name = CStr(Name), .UpdateRate = DefaultGroupUpdateRate}
            groups.Add(group)
            Return group
        End Function

        Public Function Item(ByVal ItemSpecifier As Object) As OPCGroup
            Return groups.Find(Function(g) g.Name = CStr(ItemSpecifier))
        End Function

        Public Sub RemoveAll()
            groups.Clear()
        End Sub
    End Class

    Public Class OPCGroup
        Friend Name As String

        Public Property UpdateRate As Integer
        Public Property IsActive As Boolean
        Public Property IsSubscribed As Boolean
        Public ReadOnly Property OPCItems As New OPCItems

        ''' <summary>
        ''' Source is ignored in this stub: cache and device reads both return the stored value, or
        ''' 0 for an ID never written, and every Errors entry stays 0.
        ''' </summary>
        Public Sub SyncRead(ByVal Source As Short, ByVal NumItems As Integer, ByRef ServerHandles As Array, ByRef Values As Array, ByRef Errors As Array)
            Values = OPCServer.OneBased(GetType(Object), NumItems)
            Errors = OPCServer.OneBased(GetType(Integer), NumItems)
            For i As Integer = 1 To NumItems
                Dim value As Object = Nothing
                OPCItems.ByHandle(CInt(ServerHandles.GetValue(i))).Read(Source, value)
                Values.SetValue(value, i)
            Next
        End Sub

        ''' <summary>
        ''' Each value goes straight into the shared store and every Errors entry stays 0, so no
        ''' write ever reports a failure in this stub.
        ''' </summary>
        Public Sub SyncWrite(ByVal NumItems As Integer, ByRef ServerHandles As Array, ByRef Values As Array, ByRef Errors As Array)
            Errors = OPCServer.OneBased(GetType(Integer), NumItems)
            For i As Integer = 1 To NumItems
                Dim itemID As String = OPCItems.ByHandle(CInt(ServerHandles.GetValue(i))).ItemID
                SyncLock OPCServer.Store
                    OPCServer.Store(itemID) = Values.GetValue(i)
                End SyncLock
            Next
        End Sub
    End Class

    Public Class OPCItems
        ' Device.@Address.Object.Attribute#Instance, with a device part
        Private Shared ReadOnly ItemIDForm As New Regex("^[^.@#]+\.@\d+\.[^.#]+\.[^.#]+#\d+$")
        Private ReadOnly items As New List(Of OPCItem)
        Private nextHandle As Integer = 1

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Public Function Item(ByVal ItemSpecifier As Object) As OPCItem
            Return items(CInt(ItemSpecifier) - 1)
        End Function

        Friend Function ByHandle(ByVal serverHandle As Integer) As OPCItem
            Return items.Find(Function(it) it.ServerHandle = serverHandle)
        End Function

        Public Sub AddItems(ByVal NumItems As Integer, ByVal ItemIDs As Array, ByVal ClientHandles As Array, ByRef ServerHandles As Array, ByRef Errors As Array, Optional ByVal RequestedDataTypes As Object = Nothing, Optional ByVal AccessPaths As Object = Nothing)
            ServerHandles = OPCServer.OneBased(GetType(Integer), NumItems)
            Errors = OPCServer.OneBased(GetType(Integer), NumItems)
            For i As Integer = 1 To NumItems
                Dim itemID As String = CStr(ItemIDs.GetValue(i))
                If ItemIDForm.IsMatch(itemID) Then
                    items.Add(New OPCItem With {.ItemID = itemID, .ServerHandle = nextHandle})
                    ServerHandles.SetValue(nextHandle, i)
                    nextHandle += 1
                Else
                    Errors.SetValue(OPCServer.OPC_E_INVALIDITEMID, i)
                End If
            Next
        End Sub

        Public Sub Remove(ByVal NumItems As Integer, ByRef ServerHandles As Array, ByRef Errors As Array)
            For i As Integer = 1 To NumItems
                items.Remove(ByHandle(CInt(ServerHandles.GetValue(i))))
            Next
            Errors = OPCServer.OneBased(GetType(Integer), NumItems)
        End Sub
    End Class

    Public Class OPCItem
        Friend ItemID As String
        Friend ServerHandle As Integer

        Public Sub Read(ByVal Source As Short, ByRef Value As Object)
            SyncLock OPCServer.Store
                If Not OPCServer.Store.TryGetValue(ItemID, Value) Then Value = 0
            End SyncLock
        End Sub
    End Class

End Namespace
