' Stand-in for the KNX Falcon driver (namespace EIBA.Interop.Falcon) and the KNX bus behind it.
' There is no KNX interface here: the bus is kept in memory, in this process. A write keeps the
' group's value and is heard by every other open GroupData; SendTelegram plays another KNX device.
' Only the members that KNX_connection calls are here.
Imports System.Collections.Generic

Public Enum ConnectionState
    csClosed
    csOpenedOK
    csOpenedBroken
    csOpenedDriverOnly
End Enum

Public Enum Priority
    PrioritySystem
    PriorityHigh
    PriorityAlarm
    PriorityLow
End Enum

Public Enum InternalMessageType
    imUndefined
    imQueueOverflow
    imBcuReset
    imDummy
    imLifeTime
    imInit
End Enum

Public Enum DeviceOpenError
    OpenOk
    OpenFailed
End Enum

Public Enum DeviceWriteError
    WriteOk
    WriteFailed
End Enum

Public Structure FalconConnection
    Public guidEdi As Guid
    Public Parameters As FalconParameters
End Structure

'the interface's parameters as bytes, one a character
Public Class FalconParameters
    Private ReadOnly bytes() As Byte

    Public Sub New(ByVal data() As Byte)
        bytes = data
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As Byte
        Get
            Return bytes(index)
        End Get
    End Property

    Public ReadOnly Property Length() As Integer
        Get
            Return bytes.Length
        End Get
    End Property

    Public Shared Operator =(ByVal a As FalconParameters, ByVal b As FalconParameters) As Boolean
        Return a Is b
    End Operator

    Public Shared Operator <>(ByVal a As FalconParameters, ByVal b As FalconParameters) As Boolean
        Return a IsNot b
    End Operator
End Class

Public Structure FalconMessage
    Public rMessage As FalconRawMessage
End Structure

Public Structure FalconRawMessage
    Public cData() As Byte
End Structure

Public Class ConnectionManager
    'interface id of this stand-in driver
    Public Shared ReadOnly InterfaceId As New Guid("3c1f6b0e-2a57-4d8e-9b41-7f0d2c5e8a13")

    'asks the user for the interface's parameters; Cancel or an empty answer gives an empty connection
    Public Function GetConnection(ByVal title As String, ByVal flags As Integer) As FalconConnection
        Dim ret As New FalconConnection
        Dim answer As String = InputBox("Interface, e.g. COM1, Device or IpAddr='...'", "KNX interface " & title)
        If answer <> "" Then
            ret.guidEdi = InterfaceId
            ret.Parameters = New FalconParameters(System.Text.Encoding.ASCII.GetBytes(answer))
        End If
        Return ret
    End Function
End Class

Public Class ConnectionObject
    Implements IDisposable

    Public Event NewMessage(ByVal mess As FalconMessage)
    Private stateNow As ConnectionState = ConnectionState.csClosed
    Private modeNow As Integer

    'opens an interface of this driver that has parameters
    Public Function Open(ByVal edi As Guid, ByVal parameters() As Byte) As DeviceOpenError
        If edi <> ConnectionManager.InterfaceId OrElse parameters Is Nothing OrElse parameters.Length = 0 Then Return DeviceOpenError.OpenFailed
        stateNow = ConnectionState.csOpenedOK
        Return DeviceOpenError.OpenOk
    End Function

    Public ReadOnly Property State() As ConnectionState
        Get
            Return stateNow
        End Get
    End Property

    'mode 6, which the gateway sets on close, takes the connection off the bus
    Public Property Mode() As Integer
        Get
            Return modeNow
        End Get
        Set(ByVal value As Integer)
            modeNow = value
            If value = 6 Then stateNow = ConnectionState.csClosed
        End Set
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        stateNow = ConnectionState.csClosed
    End Sub
End Class

Public Class GroupData
    Implements IDisposable

    Public Event IndicationWrite(ByVal GroupAddress As Integer, ByVal RoutingCnt As Integer, ByVal Prio As Priority, ByVal data As Object)
    Public Event Status(ByVal messType As InternalMessageType, ByVal data As Integer)

    Private Shared ReadOnly values As New Dictionary(Of Integer, Byte())    'last value of each group
    Private Shared ReadOnly members As New List(Of GroupData)              'every GroupData on the bus
    Private ReadOnly con As ConnectionObject

    Public Sub New(ByVal connection As ConnectionObject)
        con = connection
        SyncLock members
            members.Add(Me)
        End SyncLock
    End Sub

    Private ReadOnly Property onBus() As Boolean
        Get
            Return con.State = ConnectionState.csOpenedOK
        End Get
    End Property

    'data is a bit when bits is True, else a number as text or "&H" and the value's bytes in hex
    Public Function Write(ByVal address As String, ByVal prio As Priority, ByVal routingCnt As Integer, ByVal bits As Boolean, ByVal data As Object) As DeviceWriteError
        If Not onBus Then Return DeviceWriteError.WriteFailed
        transmit(groupNumber(address), toBytes(CStr(data), bits), Me)
        Return DeviceWriteError.WriteOk
    End Function

    'answers the group's last value
    Public Function ReadSync(ByVal address As String, ByVal prio As Priority, ByVal routingCnt As Integer) As Object
        If Not onBus Then Throw New InvalidOperationException("Connection is not open.")
        SyncLock members
            Dim ret() As Byte = Nothing
            If Not values.TryGetValue(groupNumber(address), ret) Then Throw New TimeoutException("No answer from group " & address & ".")
            Return ret.Clone()
        End SyncLock
    End Function

    'another KNX device on the bus sends a telegram to the group
    Public Shared Sub SendTelegram(ByVal address As String, ByVal data As String, ByVal bits As Boolean)
        transmit(groupNumber(address), toBytes(data, bits), Nothing)
    End Sub

    Private Shared Sub transmit(ByVal group As Integer, ByVal data() As Byte, ByVal sender As GroupData)
        Dim hearers As List(Of GroupData)
        SyncLock members
            values(group) = data
            hearers = members.FindAll(Function(m) m IsNot sender AndAlso m.onBus)
        End SyncLock
        For Each m As GroupData In hearers
            m.hear(group, data.Clone())
        Next
    End Sub

    Private Sub hear(ByVal group As Integer, ByVal data As Object)
        RaiseEvent IndicationWrite(group, 6, Priority.PriorityLow, data)
    End Sub

    'main/middle/sub take 4/3/8 bits
    Private Shared Function groupNumber(ByVal address As String) As Integer
        Dim parts() As String = address.Split("/"c)
        Dim main As Integer = CInt(parts(0)), middle As Integer = CInt(parts(1)), subGroup As Integer = CInt(parts(2))
        If parts.Length <> 3 OrElse main > 15 OrElse middle > 7 OrElse subGroup > 255 OrElse Math.Min(main, Math.Min(middle, subGroup)) < 0 Then Throw New ArgumentException("Invalid group address " & address & ".")
        Return (main << 11) Or (middle << 8) Or subGroup
    End Function

    Private Shared Function toBytes(ByVal data As String, ByVal bits As Boolean) As Byte()
        If bits Then Return New Byte() {CByte(CInt(Val(data)) And 1)}
        If data.StartsWith("&H") Then
            Dim ret((data.Length - 2) \ 2 - 1) As Byte
            For i As Integer = 0 To ret.Length - 1
                ret(i) = Convert.ToByte(data.Substring(2 + 2 * i, 2), 16)
            Next
            Return ret
        End If
        Return New Byte() {CByte(Math.Round(Val(data)))}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock members
            members.Remove(Me)
        End SyncLock
    End Sub
End Class
