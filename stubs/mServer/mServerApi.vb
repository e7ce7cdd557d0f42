' Stand-in for the mControl home-automation server's driver API (mServer), which loads driver
' plug-ins such as KNXManager. A plain stand-in: only what KNXManager uses, plus Start, Stop and
' Params for the host that plays mServer's part. Logging goes to the console.
Imports System.Collections.Generic

Namespace EmbeddedAutomation.mServer.Api

    Public Enum EAdapterState
        adsStopped
        adsStarting
        adsRunning
        adsStartFailed
        adsStopping
    End Enum

    'a device module as the driver definition names it
    Public Interface IKnownModule
        ReadOnly Property Name() As String
        ReadOnly Property IsThermostat() As Boolean
    End Interface

    Public MustInherit Class AbstractAdapterDriver
        Friend ReadOnly devices As New List(Of EmbeddedAutomation.mHome.Api.AbstractDevice)

        Public Property State() As EAdapterState = EAdapterState.adsStopped
        'the driver's parameters as the host sets them
        Public ReadOnly Property Params() As New Dictionary(Of String, String)
        Public Overridable Property Port() As String = ""

        Public MustOverride ReadOnly Property PluginName() As String
        Public MustOverride ReadOnly Property PluginVersion() As Version
        Protected MustOverride Sub InternalSetParams()
        Protected MustOverride Sub InternalStartup()
        Protected MustOverride Sub InternalShutdown()

        Public Sub Start()
            InternalSetParams()
            InternalStartup()
        End Sub

        Public Sub [Stop]()
            InternalShutdown()
        End Sub

        Protected Function GetParamInt(ByVal name As String, ByVal defaultValue As Integer) As Integer
            Dim value As String = Nothing
            If Params.TryGetValue(name, value) Then Return CInt(value)
            Return defaultValue
        End Function

        Public Overridable Function CreateDeviceForModule(ByVal devModule As IKnownModule) As EmbeddedAutomation.mHome.Api.AbstractDevice
            If devModule.IsThermostat Then Return New EmbeddedAutomation.mHome.Api.ThermostatDevice(devModule.Name)
            Return New EmbeddedAutomation.mHome.Api.GenericDevice(devModule.Name)
        End Function

        Public Overridable Sub DeviceAdded(ByVal devrec As EmbeddedAutomation.mHome.Api.AbstractDevice)
            SyncLock devices
                devices.Add(devrec)
            End SyncLock
        End Sub

        Public MustOverride Sub DeviceRemoved(ByVal devrec As EmbeddedAutomation.mHome.Api.AbstractDevice)
        Public MustOverride Sub InitDevice(ByVal devrec As EmbeddedAutomation.mHome.Api.AbstractDevice)
        Public MustOverride Sub QueryDevice(ByVal devrec As EmbeddedAutomation.mHome.Api.AbstractDevice)
        Public MustOverride Function SendCommand(ByVal devrec As EmbeddedAutomation.mHome.Api.AbstractDevice, ByVal command As String, ByVal repeatCount As Integer) As Boolean
        Public MustOverride Sub HourlyEvent()
        Public MustOverride Sub MidnightEvent()
        Public MustOverride Function AdditionalXml() As String
        Public MustOverride Function MaskedLogCommand(ByVal command As String) As String

        Public Overridable ReadOnly Property PortsList() As String
            Get
                Return ""
            End Get
        End Property

        Public Overridable ReadOnly Property DevicesAddressList() As String
            Get
                Return ""
            End Get
        End Property
    End Class

    Public NotInheritable Class SrvUtil
        Public Shared Property DebugLevel() As Integer = 0

        Public Shared Sub LogDebug(ByVal message As String)
            Console.WriteLine(Now.ToString("HH:mm:ss") & " DEBUG " & message)
        End Sub

        Public Shared Sub LogError(ByVal message As String)
            Console.WriteLine(Now.ToString("HH:mm:ss") & " ERROR " & message)
        End Sub

        'the driver's devices, as a copy that the caller may walk while devices change
        Public Shared Function GetDevicesEnumerator(ByVal driver As AbstractAdapterDriver) As IEnumerable(Of EmbeddedAutomation.mHome.Api.AbstractDevice)
            SyncLock driver.devices
                Return driver.devices.ToArray()
            End SyncLock
        End Function

        Public Shared Function ConvertToCentigrade(ByVal fahrenheit As Double) As Double
            Return (fahrenheit - 32) * 5 / 9
        End Function

        Public Shared Function ConvertToFahrenheit(ByVal centigrade As Double) As Double
            Return centigrade * 9 / 5 + 32
        End Function
    End Class

End Namespace

Namespace EmbeddedAutomation.mHome.Api

    Public MustInherit Class AbstractDevice
        Public Property Name() As String = ""
        Public Property Address() As String = "-"
        Public Property [Module]() As String
        Public Property Options() As String = ""
        Public Property Level() As Integer

        Protected Sub New(ByVal moduleName As String)
            [Module] = moduleName
        End Sub
    End Class

    Public Interface IThermostat
        'TempScale 0 is Fahrenheit, 1 is centigrade
        Property TempScale() As Integer
        Property HeatSpTemp() As Double
        Property CurrentTemp() As Double
    End Interface

    Public Class GenericDevice
        Inherits AbstractDevice

        Public Sub New(ByVal moduleName As String)
            MyBase.New(moduleName)
        End Sub
    End Class

    Public Class ThermostatDevice
        Inherits AbstractDevice
        Implements IThermostat

        Public Sub New(ByVal moduleName As String)
            MyBase.New(moduleName)
        End Sub

        Public Property TempScale() As Integer = 1 Implements IThermostat.TempScale
        Public Property HeatSpTemp() As Double = -999 Implements IThermostat.HeatSpTemp
        Public Property CurrentTemp() As Double = -999 Implements IThermostat.CurrentTemp
    End Class

End Namespace
