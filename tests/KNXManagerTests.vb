Imports EmbeddedAutomation.mServer.Api
Imports EmbeddedAutomation.mHome.Api
Imports DPT_info.DPT_info
Imports TB.KNX.TB.KNX

' KNXManager as mServer drives it, in demo mode on 15/7/1; a second KNX client reads the bus.
Public Class KNXManagerTests
    ''' <summary>
    ''' Decodes raw bus bytes in the tests: DPT 9.001 values on 15/7/1 are compared as strings, and
    ''' Fahrenheit set-points are checked in centigrade.
    ''' </summary>
    Private ReadOnly convert As New DPT_conversion()

    ''' <summary>
    ''' Only KNX_THERMO gets a ThermostatDevice, so only it can be cast to IThermostat. Options and
    ''' Address both default to 15/7/1, the group the listener reads, so commands land where Sent
    ''' can see them.
    ''' </summary>
    Private Function Device(ByVal moduleName As String, Optional ByVal options As String = "15/7/1", Optional ByVal address As String = "15/7/1") As AbstractDevice
        Dim d As AbstractDevice = If(moduleName = "KNX_THERMO", CType(New ThermostatDevice(moduleName), AbstractDevice), New GenericDevice(moduleName))
        d.Name = moduleName
        d.Address = address
        d.Options = options
        Return d
    End Function

    ''' <summary>
    ''' Installs mControl on the common connection before Start. Devices are added before Start so
    ''' that Start can read each one's current bus value.
    ''' </summary>
    Private Function Started(ByVal ParamArray devices() As AbstractDevice) As KNXManager
        Installed("mControl", "Common")
        Dim driver As New KNXManager()
        For Each d As AbstractDevice In devices
            driver.DeviceAdded(d)
        Next
        driver.Start()
        Return driver
    End Function

    'sends the commands and answers the bus value after each
    Private Function Sent(ByVal driver As KNXManager, ByVal dev As AbstractDevice, ByVal ParamArray commands() As String) As Byte()
        ' A fresh listener is opened and closed for each call. After each command, only the first
        ' byte of the bus value on 15/7/1 is kept.
        Dim bus As KNX_connection = Listener()
        Dim ret As New List(Of Byte)
        For Each command As String In commands
            driver.SendCommand(dev, command, 0)
            ret.Add(CType(bus.read("15/7/1"), Byte())(0))
        Next
        bus.close()
        Return ret.ToArray()
    End Function

    <Fact>
    Public Sub StartReadsEachDeviceOrFailsWithoutConnection()
        ' This is put on the bus before Start so Start has a value to read: 128 of 255 is expected
        ' back as Level 50.
        GroupData.SendTelegram("15/7/1", "128", False)
        Dim dimmer As AbstractDevice = Device("KNX_MLSW")
        Dim driver As KNXManager = Started(dimmer)
        Assert.Equal(EAdapterState.adsRunning, driver.State)
        Assert.Equal(50, dimmer.Level)
        driver.Stop()
        Assert.Equal(EAdapterState.adsStopped, driver.State)
        ' After Stop, a 255 on the bus must leave the level at 50, because the stopped driver no
        ' longer listens.
        GroupData.SendTelegram("15/7/1", "255", False)
        Assert.Equal(50, dimmer.Level)
        ' Custom is chosen with no custom parameters saved, so there is no connection for Start to
        ' open and it ends in adsStartFailed.
        Installed("mControl", "Custom")
        driver = New KNXManager()
        driver.Start()
        Assert.Equal(EAdapterState.adsStartFailed, driver.State)
    End Sub

    <Fact>
    Public Sub SwitchAndDimmingCommands()
        Dim switch As AbstractDevice = Device("KNX_BINSW"), dimmer As AbstractDevice = Device("KNX_MLSW")
        Dim driver As KNXManager = Started(switch, dimmer)
        Assert.Equal(New Byte() {1, 0}, Sent(driver, switch, "ON", "OFF"))
        ' The expected bytes are percentages of 255: ON gives 255, "ON 40" gives 102 (40%), DIM
        ' gives 76 (about 30%), and BRIGHT gives 102 again, leaving Level at 40.
        Assert.Equal(New Byte() {255, 102, 76, 102}, Sent(driver, dimmer, "ON", "ON 40", "DIM", "BRIGHT"))
        Assert.Equal({40, 40}, {dimmer.Level, switch.Level})
        ' The second device was never passed to DeviceAdded, so SendCommand is expected to refuse
        ' it and return False.
        Assert.Equal({True, False}, {driver.SendCommand(switch, "ON", 0), driver.SendCommand(Device("KNX_BINSW", "1/1/1", "1/1/1"), "ON", 0)})
        driver.Stop()
    End Sub

    <Fact>
    Public Sub ShadeCommandsAndTheStepTimer()
        Dim shade As AbstractDevice = Device("KNX_SHADES3"), stepper As AbstractDevice = Device("KNX_SHADES1", "0.2|15/7/1")
        Dim driver As KNXManager = Started(shade, stepper)
        ' ALLDOWN sends 255, SHADEUP sends 230 and ALLUP sends 0.
        Assert.Equal(New Byte() {255, 230, 0}, Sent(driver, shade, "ALLDOWN", "SHADEUP", "ALLUP"))
        ' This device was never added and its address is 1/1/1, yet a 0 still reaches 15/7/1,
        ' taken from its Options.
        Assert.Equal(New Byte() {0}, Sent(driver, Device("KNX_SHADES1", "15/7/1", "1/1/1"), "SHADESTOP"))
        Dim bus As KNX_connection = Listener()
        ' The handler runs on the bus's event thread, so it collects bytes in a concurrent queue.
        Dim heard As New Concurrent.ConcurrentQueue(Of Byte)
        AddHandler bus.KNX_event, Sub(address As String, data As Object) heard.Enqueue(CType(data, Byte())(0))
        Assert.Equal(New Byte() {0}, Sent(driver, stepper, "STEPUPBIT"))
        driver.SendCommand(stepper, "STEPDOWNBIT", 0)
        ' The wait gives the step timer, set by the leading part of the stepper's Options, time to
        ' fire before the bus is checked.
        Threading.Thread.Sleep(1000)
        Assert.Equal(New Byte() {1}, bus.read("15/7/1"))
        'each step sends its own stop telegram once
        Assert.Equal(New Byte() {0, 1, 1, 1}, heard.ToArray())
        bus.close()
        driver.Stop()
    End Sub

    <Fact>
    Public Sub AudioAndSceneCommands()
        ' The audio device's Address is 1/1/1, so its commands reach 15/7/1 only through Options:
        ' PLAY and NEXT send 1, STOP and PREV send 0.
        Dim audio As AbstractDevice = Device("KNX_AUDIO1", "15/7/1|15/7/1", "1/1/1"), scene As AbstractDevice = Device("KNX_SCENE", "3")
        Dim driver As KNXManager = Started(audio, scene)
        Assert.Equal(New Byte() {1, 0, 1, 0}, Sent(driver, audio, "PLAY", "STOP", "NEXT", "PREV"))
        ' Scene 3 goes out as 2, and saving adds 128, giving 130.
        Assert.Equal(New Byte() {2, 130}, Sent(driver, scene, "SETSCENE", "SAVESCENE"))
        driver.Stop()
    End Sub

    <Fact>
    Public Sub ThermostatSetpointInCentigradeAndFahrenheit()
        ' The second Options part, 1/1/1, is not the bus address, so the set-point goes to the
        ' device Address, 15/7/1.
        Dim thermo As AbstractDevice = Device("KNX_THERMO", "-|1/1/1")
        Dim therm As IThermostat = CType(thermo, IThermostat)
        Dim driver As KNXManager = Started(thermo)
        Dim bus As KNX_connection = Listener()
        driver.SendCommand(thermo, "SETSPH 21.5", 0)
        Assert.Equal("21.5", convert.fromDPT("9.001", bus.read("15/7/1"), False))
        Assert.Equal(21.5, therm.HeatSpTemp)
        therm.TempScale = 0
        driver.SendCommand(thermo, "SETSPH 68", 0)
        ' With TempScale 0 the set-point is taken as Fahrenheit: (68 - 32) * 5 / 9 = 20 reaches
        ' the bus.
        Assert.Equal("20", convert.fromDPT("9.001", bus.read("15/7/1"), False))
        bus.close()
        driver.Stop()
    End Sub

    <Fact>
    Public Sub CommandThatSendsNothing()
        Dim thermo As AbstractDevice = Device("KNX_THERMO", "-|15/7/1")
        Dim driver As KNXManager = Started(thermo)
        ' SETMODE HEAT must write nothing. Sent then reads back &HC, the first byte of this
        ' earlier telegram, and CurrentTemp must be 21.
        GroupData.SendTelegram("15/7/1", "&H0C1A", False)
        Assert.Equal(New Byte() {&HC}, Sent(driver, thermo, "SETMODE HEAT"))
        Assert.Equal(21.0, CType(thermo, IThermostat).CurrentTemp)
        driver.Stop()
    End Sub

    <Fact>
    Public Sub BusTelegramUpdatesEveryDeviceListingItsAddress()
        Dim dimmer As AbstractDevice = Device("KNX_MLSW", "1/1/1, 15/7/1"), shade As AbstractDevice = Device("KNX_SHADES3")
        Dim other As AbstractDevice = Device("KNX_BINSW", "15/7/10", "1/1/1"), thermo As AbstractDevice = Device("KNX_THERMO", "-|1/1/1")
        Dim driver As KNXManager = Started(dimmer, shade, other, thermo)
        GroupData.SendTelegram("15/7/1", "255", False)
        ' The dimmer lists 15/7/1 in Options and the shade has it as Address, so both go to 100.
        ' The other device's 15/7/10 does not match, so it stays 0.
        Assert.Equal({100, 100, 0}, {dimmer.Level, shade.Level, other.Level})
        driver.Stop()
        thermo.Options = "-|15/7/1"
        driver = Started(thermo)
        CType(thermo, IThermostat).TempScale = 0
        ' Sent as 20 degrees centigrade, this should read back as 68 Fahrenheit: 20 * 9 / 5 + 32 =
        ' 68.
        GroupData.SendTelegram("15/7/1", convert.toDPT("9.001", "20"), False)
        Assert.Equal(68.0, CType(thermo, IThermostat).CurrentTemp)
        driver.Stop()
    End Sub

    <Fact>
    Public Sub DPTConversionsRoundTripThroughTheBus()
        Dim bus As KNX_connection = Listener()
        ' The last two values are the lowest and highest that 9.001 round-trips; 700000 is
        ' rejected below.
        For Each value As String In New String() {"0", "21.5", "-30.5", "-671088.64", "670760.96"}
            bus.write("15/7/1", convert.toDPT("9.001", value), False)
            Assert.Equal(value, convert.fromDPT("9.001", bus.read("15/7/1"), False))
        Next
        bus.close()
        Assert.Equal("100 %", convert.fromDPT("5.001", New Byte() {255}, True))
        Assert.Equal("1", convert.fromDPT("1.001", New Byte() {1}, False))
        Assert.Equal("|x| toDPT: Value out of range for DPT 9.001. (e2002)", Assert.Throws(Of Exception)(Function() convert.toDPT("9.001", "700000")).Message)
        ' toDPT has no 5.001 encoder, although fromDPT decodes 5.001 above.
        Assert.StartsWith("|x| toDPT: Unknown DPT '5.001'.", Assert.Throws(Of Exception)(Function() convert.toDPT("5.001", "1")).Message)
        Assert.StartsWith("|x| fromDPT: Unknown DPT '9.002'.", Assert.Throws(Of Exception)(Function() convert.fromDPT("9.002", New Byte() {1, 2}, False)).Message)
    End Sub
End Class
