' Stand-in for the SimConnect managed API (Microsoft.FlightSimulator.SimConnect), which no
' registry serves: only the members that FSXSave calls. It talks to the simulator stand-in
' (stubs/Sim) over loopback, on the port in SIMCONNECT_PORT (default 50500), one tab-separated
' line a message.
Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms

Public Enum SIMCONNECT_DATATYPE
    INT32 = 1
    FLOAT64 = 4
    STRING256 = 8
End Enum

Public Enum SIMCONNECT_SIMOBJECT_TYPE
    USER = 0
End Enum

''' <summary>
''' This class has no dwSize, dwVersion or dwID fields, which the real SIMCONNECT_RECV carries.
''' </summary>
Public Class SIMCONNECT_RECV
End Class

Public Class SIMCONNECT_RECV_OPEN
    Inherits SIMCONNECT_RECV
End Class

Public Class SIMCONNECT_RECV_EVENT
    Inherits SIMCONNECT_RECV
    Public uGroupID As UInteger
    Public uEventID As UInteger
    Public dwData As UInteger
End Class

''' <summary>
''' Only dwException here; the real exception record also has dwSendID and dwIndex.
''' </summary>
Public Class SIMCONNECT_RECV_EXCEPTION
    Inherits SIMCONNECT_RECV
    Public dwException As UInteger
End Class

''' <summary>
''' Only dwRequestID and dwData here; the real record also carries the object ID, the define ID,
''' flags and entry counts.
''' </summary>
Public Class SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE
    Inherits SIMCONNECT_RECV
    Public dwRequestID As UInteger
    Public dwData() As Object
End Class

Public Class SimConnect
    Implements IDisposable

    Public Event OnRecvOpen(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_OPEN)
    Public Event OnRecvQuit(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV)
    Public Event OnRecvEvent(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_EVENT)
    Public Event OnRecvException(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_EXCEPTION)
    Public Event OnRecvSimobjectDataBytype(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE)

    Private client As TcpClient
    Private writer As StreamWriter
    Private window As IntPtr
    Private userMessage As Integer
    Private received As New Queue(Of String())
    Private definitions As New Dictionary(Of UInteger, List(Of SIMCONNECT_DATATYPE))
    Private structures As New Dictionary(Of UInteger, Type)

    ''' <summary>
    ''' hEventHandle and ConfigIndex are ignored and a loopback TCP socket is used, whereas the real
    ''' class uses ConfigIndex to choose an entry of SimConnect.cfg.
    ''' </summary>
    Public Sub New(ByVal szName As String, ByVal hWnd As IntPtr, ByVal UserEventWin32 As UInteger, ByVal hEventHandle As WaitHandle, ByVal ConfigIndex As UInteger)
        Dim port As String = Environment.GetEnvironmentVariable("SIMCONNECT_PORT")
        ' Throws when no simulator listens, as the real API does.
        client = New TcpClient("127.0.0.1", If(String.IsNullOrEmpty(port), 50500, CInt(port)))
        writer = New StreamWriter(client.GetStream()) With {.AutoFlush = True}
        window = hWnd
        userMessage = CInt(UserEventWin32)
        Dim reader As New Thread(AddressOf Listen) With {.IsBackground = True}
        reader.Start(New StreamReader(client.GetStream()))
        Send("OPEN", szName)
    End Sub

    Private Sub Send(ByVal ParamArray fields() As Object)
        SyncLock writer
            writer.WriteLine(String.Join(vbTab, fields))
        End SyncLock
    End Sub

    ' Queues each message of the simulator and posts the user message to the window, on its own thread.
    Private Sub Listen(ByVal reader As Object)
        Try
            Dim target As Control = Control.FromHandle(window)
            Dim wndProc As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim line As String = CType(reader, StreamReader).ReadLine()
            While line IsNot Nothing
                SyncLock received
                    received.Enqueue(line.Split(CChar(vbTab)))
                End SyncLock
                ' The user message reaches the form by calling its WndProc through reflection on
                ' the UI thread, not by posting a Windows message as the real API does.
                target.BeginInvoke(New MethodInvoker(Sub() wndProc.Invoke(target, New Object() {Message.Create(window, userMessage, IntPtr.Zero, IntPtr.Zero)})))
                line = CType(reader, StreamReader).ReadLine()
            End While
        Catch ex As Exception
            ' The connection or the window is gone: nothing more to deliver.
        End Try
    End Sub

    Public Sub ReceiveMessage()
        Dim fields() As String
        SyncLock received
            If received.Count = 0 Then Return
            fields = received.Dequeue()
        End SyncLock
        Select Case fields(0)
            Case "OPEN"
                RaiseEvent OnRecvOpen(Me, New SIMCONNECT_RECV_OPEN)
            Case "QUIT"
                RaiseEvent OnRecvQuit(Me, New SIMCONNECT_RECV)
            Case "EVENT"
                RaiseEvent OnRecvEvent(Me, New SIMCONNECT_RECV_EVENT With {.uGroupID = CUInt(fields(1)), .uEventID = CUInt(fields(2)), .dwData = CUInt(fields(3))})
            Case "EXCEPTION"
                RaiseEvent OnRecvException(Me, New SIMCONNECT_RECV_EXCEPTION With {.dwException = CUInt(fields(1))})
            Case "DATA"
                RaiseEvent OnRecvSimobjectDataBytype(Me, New SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE With {.dwRequestID = CUInt(fields(1)), .dwData = New Object() {Unpack(CUInt(fields(2)), fields)}})
        End Select
    End Sub

    ' Packs the values in the definition's order and types, then marshals them into the registered structure.
    Private Function Unpack(ByVal defineID As UInteger, ByVal fields() As String) As Object
        Dim bytes As New List(Of Byte)
        For i As Integer = 0 To definitions(defineID).Count - 1
            Select Case definitions(defineID)(i)
                Case SIMCONNECT_DATATYPE.FLOAT64
                    bytes.AddRange(BitConverter.GetBytes(Val(fields(i + 3))))
                Case SIMCONNECT_DATATYPE.INT32
                    bytes.AddRange(BitConverter.GetBytes(CInt(Val(fields(i + 3)))))
                Case SIMCONNECT_DATATYPE.STRING256
                    Dim chars(255) As Byte
                    Text.Encoding.Default.GetBytes(fields(i + 3), 0, Math.Min(255, fields(i + 3).Length), chars, 0)
                    bytes.AddRange(chars)
            End Select
        Next
        Dim pinned As GCHandle = GCHandle.Alloc(bytes.ToArray(), GCHandleType.Pinned)
        Try
            Return Marshal.PtrToStructure(pinned.AddrOfPinnedObject(), structures(defineID))
        Finally
            pinned.Free()
        End Try
    End Function

    Public Sub SubscribeToSystemEvent(ByVal EventID As [Enum], ByVal SystemEventName As String)
        Send("SUBSCRIBE", Convert.ToUInt32(EventID), SystemEventName)
    End Sub

    Public Sub MenuAddItem(ByVal szMenuItem As String, ByVal MenuEventID As [Enum], ByVal dwData As UInteger)
        Send("MENU", "", szMenuItem, Convert.ToUInt32(MenuEventID), dwData)
    End Sub

    Public Sub MenuAddSubItem(ByVal MenuEventID As [Enum], ByVal szMenuItem As String, ByVal SubMenuEventID As [Enum], ByVal dwData As UInteger)
        Send("MENU", Convert.ToUInt32(MenuEventID), szMenuItem, Convert.ToUInt32(SubMenuEventID), dwData)
    End Sub

    Public Sub AddToDataDefinition(ByVal DefineID As [Enum], ByVal DatumName As String, ByVal UnitsName As String, ByVal DatumType As SIMCONNECT_DATATYPE, ByVal fEpsilon As Single, ByVal DatumID As UInteger)
        Dim id As UInteger = Convert.ToUInt32(DefineID)
        If Not definitions.ContainsKey(id) Then definitions(id) = New List(Of SIMCONNECT_DATATYPE)
        definitions(id).Add(DatumType)
        Send("DEFINE", id, DatumName, UnitsName, DatumType)
    End Sub

    Public Sub RegisterDataDefineStruct(Of T)(ByVal dwID As [Enum])
        structures(Convert.ToUInt32(dwID)) = GetType(T)
    End Sub

    Public Sub RequestDataOnSimObjectType(ByVal RequestID As [Enum], ByVal DefineID As [Enum], ByVal dwRadiusMeters As UInteger, ByVal type As SIMCONNECT_SIMOBJECT_TYPE)
        Send("REQUEST", Convert.ToUInt32(RequestID), Convert.ToUInt32(DefineID), dwRadiusMeters, type)
    End Sub

    Public Sub FlightSave(ByVal szFileName As String, ByVal szTitle As String, ByVal szDescription As String, ByVal Flags As UInteger)
        Send("SAVE", szFileName, szTitle, szDescription, Flags)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        client.Close()
    End Sub

End Class
