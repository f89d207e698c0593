' STAND-IN: not Microsoft.FlightSimulator.SimConnect. Only the members Terrain Sculptor calls, working
' on the in-memory sim of Sim.vb. The constructor connects and queues OnRecvOpen; data definitions are
' recorded; RequestDataOnSimObjectType queues the registered struct filled from the sim in definition
' order; SetDataOnSimObject moves the aircraft from a struct; the events mapped to "pause_on" and
' "pause_off" set the pause. Each queued message is announced as a real SimConnect does, by sending
' the user message id to the window given, and ReceiveMessage delivers what is queued.

Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace Microsoft.FlightSimulator.SimConnect

    Public Enum SIMCONNECT_DATATYPE
        FLOAT64 = 4
    End Enum

    Public Enum SIMCONNECT_SIMOBJECT_TYPE
        USER = 0
    End Enum

    Public Enum SIMCONNECT_EVENT_FLAG
        GROUPID_IS_PRIORITY = 16
    End Enum

    Public Class SIMCONNECT_RECV
    End Class

    Public Class SIMCONNECT_RECV_OPEN
        Inherits SIMCONNECT_RECV
    End Class

    Public Class SIMCONNECT_RECV_EXCEPTION
        Inherits SIMCONNECT_RECV
        Public dwException As UInteger
    End Class

    Public Class SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE
        Inherits SIMCONNECT_RECV
        Public dwRequestID As UInteger
        Public dwDefineID As UInteger
        Public dwData As Object()
    End Class

    Public Class SimConnect
        Implements IDisposable

        Public Delegate Sub RecvOpenEventHandler(sender As SimConnect, data As SIMCONNECT_RECV_OPEN)
        Public Delegate Sub RecvQuitEventHandler(sender As SimConnect, data As SIMCONNECT_RECV)
        Public Delegate Sub RecvExceptionEventHandler(sender As SimConnect, data As SIMCONNECT_RECV_EXCEPTION)
        Public Delegate Sub RecvSimobjectDataBytypeEventHandler(sender As SimConnect, data As SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE)

        Public Event OnRecvOpen As RecvOpenEventHandler
        Public Event OnRecvQuit As RecvQuitEventHandler
        Public Event OnRecvException As RecvExceptionEventHandler
        Public Event OnRecvSimobjectDataBytype As RecvSimobjectDataBytypeEventHandler

        Private ReadOnly hWnd As IntPtr
        Private ReadOnly iUserEvent As Integer
        Private ReadOnly queue As New Queue(Of SIMCONNECT_RECV)
        Private ReadOnly dictDefinitions As New Dictionary(Of UInteger, List(Of String))
        Private ReadOnly dictStructs As New Dictionary(Of UInteger, Type)
        Private ReadOnly dictEvents As New Dictionary(Of UInteger, String)
        Private bOpen As Boolean

        Public Sub New(szName As String, hWnd As IntPtr, UserEventWin32 As UInteger, hEventHandle As Threading.WaitHandle, ConfigIndex As UInteger)
            Me.hWnd = hWnd
            iUserEvent = CInt(UserEventWin32)
            bOpen = True
            Post(New SIMCONNECT_RECV_OPEN)
        End Sub

        Public Sub AddToDataDefinition(DefineID As [Enum], DatumName As String, UnitsName As String, DatumType As SIMCONNECT_DATATYPE, fEpsilon As Single, DatumID As UInteger)
            Dim id As UInteger = Convert.ToUInt32(DefineID)
            If Not dictDefinitions.ContainsKey(id) Then dictDefinitions(id) = New List(Of String)
            dictDefinitions(id).Add(DatumName)
        End Sub

        Public Sub RegisterDataDefineStruct(Of T)(dwID As [Enum])
            dictStructs(Convert.ToUInt32(dwID)) = GetType(T)
        End Sub

        Public Sub MapClientEventToSimEvent(EventID As [Enum], EventName As String)
            dictEvents(Convert.ToUInt32(EventID)) = EventName
        End Sub

        Public Sub RequestDataOnSimObjectType(RequestID As [Enum], DefineID As [Enum], dwRadiusMeters As UInteger, type As SIMCONNECT_SIMOBJECT_TYPE)
            CheckOpen()
            Dim id As UInteger = Convert.ToUInt32(DefineID)
            ' The struct is filled as SimConnect fills it: the variables' FLOAT64 values in
            ' definition order, packed, then marshalled to the registered struct.
            Dim ptr As IntPtr = Marshal.AllocHGlobal(8 * dictDefinitions(id).Count)
            For i As Integer = 0 To dictDefinitions(id).Count - 1
                Marshal.WriteInt64(ptr, 8 * i, BitConverter.DoubleToInt64Bits(SimStandIn.Sim.GetVar(dictDefinitions(id)(i))))
            Next
            Dim data As Object = Marshal.PtrToStructure(ptr, dictStructs(id))
            Marshal.FreeHGlobal(ptr)
            Post(New SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE With {.dwRequestID = Convert.ToUInt32(RequestID), .dwDefineID = id, .dwData = {data}})
        End Sub

        Public Sub SetDataOnSimObject(DefineID As [Enum], ObjectID As UInteger, Flags As UInteger, pDataSet As Object)
            CheckOpen()
            Dim id As UInteger = Convert.ToUInt32(DefineID)
            Dim fields = pDataSet.GetType.GetFields(BindingFlags.Public Or BindingFlags.Instance)
            For i As Integer = 0 To dictDefinitions(id).Count - 1
                SimStandIn.Sim.SetVar(dictDefinitions(id)(i), CDbl(fields(i).GetValue(pDataSet)))
            Next
        End Sub

        Public Sub TransmitClientEvent(ObjectID As UInteger, EventID As [Enum], dwData As UInteger, GroupID As [Enum], Flags As SIMCONNECT_EVENT_FLAG)
            CheckOpen()
            Dim sEvent As String = Nothing
            If dictEvents.TryGetValue(Convert.ToUInt32(EventID), sEvent) Then
                If sEvent.Equals("pause_on", StringComparison.OrdinalIgnoreCase) Then SimStandIn.Sim.Paused = True
                If sEvent.Equals("pause_off", StringComparison.OrdinalIgnoreCase) Then SimStandIn.Sim.Paused = False
            End If
        End Sub

        Public Sub ReceiveMessage()
            CheckOpen()
            Do While queue.Count > 0
                Dim msg As SIMCONNECT_RECV = queue.Dequeue
                If TypeOf msg Is SIMCONNECT_RECV_OPEN Then
                    RaiseEvent OnRecvOpen(Me, DirectCast(msg, SIMCONNECT_RECV_OPEN))
                ElseIf TypeOf msg Is SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE Then
                    RaiseEvent OnRecvSimobjectDataBytype(Me, DirectCast(msg, SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE))
                End If
            Loop
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            bOpen = False
            queue.Clear()
        End Sub

        Private Sub CheckOpen()
            If Not bOpen Then Throw New InvalidOperationException("SimConnect is closed")
        End Sub

        ''' <summary>
        ''' Queues a message and announces it to the window the way a sim does, with the user event
        ''' id as the window message; the window's handler then calls ReceiveMessage.
        ''' </summary>
        Private Sub Post(msg As SIMCONNECT_RECV)
            queue.Enqueue(msg)
            Dim ctl As Windows.Forms.Control = Windows.Forms.Control.FromHandle(hWnd)
            If ctl Is Nothing Then Return
            Dim wndProc As MethodInfo = GetType(Windows.Forms.Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim m As Windows.Forms.Message = Windows.Forms.Message.Create(hWnd, iUserEvent, IntPtr.Zero, IntPtr.Zero)
            ctl.BeginInvoke(New Action(Sub() wndProc.Invoke(ctl, New Object() {m})))
        End Sub

    End Class

End Namespace
