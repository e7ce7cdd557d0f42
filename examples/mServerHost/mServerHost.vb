' Example host: plays the mControl server's (mServer's) part for the KNXManager driver and no
' more. It reads commands from standard input, one a line:
'   param NAME VALUE                      set a driver parameter
'   add NAME MODULE ADDRESS [OPTIONS]     add a device, e.g. add lamp KNX_MLSW 15/7/1 15/7/1
'   scale NAME 0|1                        a thermostat's scale: 0 Fahrenheit, 1 centigrade
'   start | stop                          start or stop the driver
'   send NAME COMMAND                     send a command to a device, e.g. send lamp ON 40
'   bus ADDRESS VALUE [bit]               another KNX device sends a telegram
'   show                                  each device's level and temperatures
'   quit
Imports EmbeddedAutomation.mServer.Api
Imports EmbeddedAutomation.mHome.Api
Imports EIBA.Interop.Falcon

Module mServerHost

    Private Class KnownModule
        Implements IKnownModule
        Public Property Name() As String Implements IKnownModule.Name
        Public ReadOnly Property IsThermostat() As Boolean Implements IKnownModule.IsThermostat
            Get
                Return Name = "KNX_THERMO"
            End Get
        End Property
    End Class

    Sub Main()
        SrvUtil.DebugLevel = 5
        Dim driver As New TB.KNX.TB.KNX.KNXManager()
        Dim devices As New Dictionary(Of String, AbstractDevice)
        Console.WriteLine("Driver " & driver.PluginName & " " & driver.PluginVersion.ToString() & " loaded.")
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing AndAlso line.Trim() <> "quit"
            Dim w() As String = line.Trim().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Try
                Select Case If(w.Length = 0, "", w(0))
                    Case "param"
                        driver.Params(w(1)) = w(2)
                    Case "add"
                        Dim dev As AbstractDevice = driver.CreateDeviceForModule(New KnownModule With {.Name = w(2)})
                        dev.Name = w(1)
                        dev.Address = w(3)
                        If w.Length > 4 Then dev.Options = w(4)
                        devices(dev.Name) = dev
                        driver.DeviceAdded(dev)
                    Case "scale"
                        CType(devices(w(1)), IThermostat).TempScale = CInt(w(2))
                    Case "start"
                        driver.Start()
                        Console.WriteLine("Driver state: " & driver.State.ToString())
                    Case "stop"
                        driver.Stop()
                        Console.WriteLine("Driver state: " & driver.State.ToString())
                    Case "send"
                        driver.SendCommand(devices(w(1)), String.Join(" ", w, 2, w.Length - 2), 0)
                    Case "bus"
                        GroupData.SendTelegram(w(1), w(2), w.Length > 3 AndAlso w(3) = "bit")
                    Case "show"
                        For Each dev As AbstractDevice In devices.Values
                            Dim text As String = dev.Name & " (" & dev.Module & ", " & dev.Address & "): level " & dev.Level
                            If TypeOf dev Is IThermostat Then
                                Dim therm As IThermostat = CType(dev, IThermostat)
                                text &= ", temperature " & therm.CurrentTemp & ", setpoint " & therm.HeatSpTemp & If(therm.TempScale = 0, " F", " C")
                            End If
                            Console.WriteLine(text)
                        Next
                    Case ""
                    Case Else
                        Console.WriteLine("Unknown command: " & w(0))
                End Select
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.Message)
            End Try
            line = Console.ReadLine()
        Loop
        If driver.State = EAdapterState.adsRunning Then driver.Stop()
    End Sub

End Module
