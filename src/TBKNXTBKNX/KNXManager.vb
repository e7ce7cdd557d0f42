Imports EmbeddedAutomation.mServer.Api
Imports EmbeddedAutomation.mHome.Api
Imports KNX_gateway
Imports DPT_info.DPT_info
Imports System.Timers


<System.Runtime.InteropServices.Guid("800998c4-5803-4f4a-92ca-a3c85585e29d")>
Public Class KNXManager
	Inherits AbstractAdapterDriver
	Const _driverName As String = "KNX_A" ' Driver name
	Private Shared _version As Version = New Version(1, 0, 0)
	Public Overrides ReadOnly Property PluginName() As String
		Get
			Return _driverName
		End Get
	End Property
	Public Overrides ReadOnly Property PluginVersion() As Version
		Get
			Return _version
		End Get
	End Property
	Private prodFam As String = "mControl"
	Private prodID As String = "mctl21"

	Public WithEvents knx_con As New KNX_connection ' new KNX gateway connection
	Public knx_convert As New DPT_conversion ' KNX conversion

	Private saveAddr As String
	Dim WithEvents tid As Timers.Timer ' Used for roller shade connected to multiple KNX telegrams
	Private stepAddr As New System.Collections.Concurrent.ConcurrentDictionary(Of Object, String) ' Stop address of each pending step timer
	Private demoMin As Integer = 5 ' When demonstration the adapter is restricted to address "15/7/1" for five minutes
	Dim WithEvents demoTid As Timers.Timer
	Private conRepetitions As Integer = 0

	Private Const DEF_RESP_TIMEOUT As Integer = 1500
	Private Const MAX_RESP_TIMEOUT As Integer = 50000
	Dim _iTimeout As Integer

	''' <summary>Called after startup or restart to re-read parameters.</summary>
	Protected Overrides Sub InternalSetParams()
		_iTimeout = GetParamInt("ResponseTimeout", DEF_RESP_TIMEOUT)

		' The accepted range is 0 to 50000 ms.
		If _iTimeout < 0 OrElse _iTimeout > MAX_RESP_TIMEOUT Then
			SrvUtil.LogError(String.Format("{0}: invalid response timeout parameter; reset to default.", PluginName))
		End If
	End Sub

	''' <summary>Called just before Start After the panel has been activated.</summary>
	Protected Overrides Sub InternalStartup()
		State = EAdapterState.adsStarting

		' Assigning a new instance to the WithEvents field moves the Handles event handlers
		' onto it.
		knx_con = New KNX_connection ' new KNX gateway connection
		Dim readValue As String
		Try
			readValue = knx_con.open("softDesk", prodFam, prodID, False)
		Catch ex As Exception
			readValue = ex.Message
		End Try
		' The gateway reports failure as text starting with "|x|".
		If readValue.StartsWith("|x|") Then ' Error
			SrvUtil.LogDebug("KNX connection: " + readValue)
			State = EAdapterState.adsStartFailed
		Else
			SrvUtil.LogDebug("KNX connection: " + readValue)
			' After connecting, each device's state is read once from the bus.
			For Each devrec As AbstractDevice In SrvUtil.GetDevicesEnumerator(Me)
				UpdateStatus(devrec)
			Next
			If knx_con.getDemo() Then ' Installation in demo mode
				demoTid = New Timers.Timer()
				AddHandler demoTid.Elapsed, AddressOf tid_Demo
				' Ticks once a minute; with demoMin at 5 the elapsed message is logged on the
				' sixth tick.
				demoTid.Interval = 60000 ' One minute
				demoTid.Enabled = True
				demoTid.Start()
				SrvUtil.LogDebug("KNX connection: Bus traffic limited to address '15/7/1' for a total of 5 minutes")
			End If
			State = EAdapterState.adsRunning
		End If
	End Sub

	''' <summary>Called just before Stop Before the panel is taken down.</summary>
	Protected Overrides Sub InternalShutdown()
		State = EAdapterState.adsStopping
		' The demo and step timers stop with the driver; a restart starts a new demo timer.
		If Not demoTid Is Nothing Then demoTid.Dispose()
		If Not tid Is Nothing Then tid.Dispose()
		Try
			Dim readValue = knx_con.close()
			SrvUtil.LogDebug("KNX connection: " + readValue)
		Catch ex As Exception
			SrvUtil.LogDebug("KNX connection: " + ex.Message)
		End Try
		State = EAdapterState.adsStopped
	End Sub

	''' <summary>Create special device wrapper class for specific device.</summary>
	''' <param name="devModule">Device hardware module holds configuration info.</param>
	''' <returns></returns>
	Public Overrides Function CreateDeviceForModule(devModule As IKnownModule) As AbstractDevice
		Return MyBase.CreateDeviceForModule(devModule)
	End Function

	''' <summary>Called when device record is added to database.</summary>
	''' <param name="devrec">Device record.</param>
	Public Overrides Sub DeviceAdded(devrec As AbstractDevice)
		' Reads the device state before the base class handles the addition.
		UpdateStatus(devrec)
		MyBase.DeviceAdded(devrec)
	End Sub

	''' <summary>Called when device record is removed from database.</summary>
	''' <param name="devrec">Device record.</param>
	Public Overrides Sub DeviceRemoved(devrec As AbstractDevice)
		' No action
	End Sub

	''' <summary>Called mServer at startup to initialize device state.</summary>
	''' <param name="devrec">Device record.</param>
	Public Overrides Sub InitDevice(devrec As AbstractDevice)
	End Sub

	''' <summary>
	''' Process query request.
	''' </summary>
	''' <param name="devrec">Device record.</param>
	Public Overrides Sub QueryDevice(devrec As AbstractDevice)
	End Sub

	''' <summary>
	''' Send specific text command to device @command.
	''' </summary>
	''' <param name="devrec">Device record.</param>
	''' <param name="command">Text command to be sent to the devrecice.</param>
	''' <param name="repeatCount">The number of times to repeat that command.</param>
	Public Overloads Overrides Function SendCommand(devrec As AbstractDevice, command As String, repeatCount As Integer) As Boolean
		Dim curAddr As String = "-" ' KNX address to be sent to
		Dim readStatus As Boolean ' True when status shall be interrogated
		Dim sendValue As String = "-" ' Data to be sent to the KNX address
		Dim readValue As String = "-" ' Value to update mControl with after sending
		curAddr = devrec.Address ' Read KNX address to be sent to
		Dim writeResult As String ' Status returned from KNX gateway
		If command = "ON" Then
			' Multilevel switches get full 0-255 brightness and report 100; other modules send
			' a single bit.
			If devrec.Module = "KNX_MLSW" Then
				readStatus = False
				sendValue = "255"
				readValue = "100"
			Else
				readStatus = True
				sendValue = "1"
			End If

		ElseIf command.StartsWith("ON") Then ' Data in command after the ON
			readStatus = False
			sendValue = command.Substring(3)
			readValue = sendValue
			' Takes the text after "ON" plus one separator as a 0-100 percent and scales it to
			' 0-255, e.g. "ON 40" reports 40 and sends 102.
			sendValue = CStr(CDbl(sendValue) * 255 / 100)

		ElseIf command = "OFF" Then
			If devrec.Module = "KNX_MLSW" Then
				readStatus = False
				sendValue = "0"
			Else
				readStatus = True
				sendValue = "0"
			End If

		Else
			Dim retStr As Array
			If command = "DIM" Then
				readStatus = False
				Dim l As Integer ' Level at which to set dimmer
				' Each DIM, BRIGHT, SHADEUP or SHADEDOWN moves 10 points from the current
				' level, held within 0-100, e.g. level 50 dims to 40 and sends 102.
				l = devrec.Level - 10
				If l < 0 Then ' Keep within limits
					l = 0
				ElseIf l > 100 Then
					l = 100
				End If
				readValue = CStr(l) ' value to update mControl with
				sendValue = CStr(l * 255 / 100) ' convert from 0-100% to 0-255 value

			ElseIf command = "BRIGHT" Then
				readStatus = False
				Dim l As Integer ' Level at which to set dimmer
				l = devrec.Level + 10
				If l < 0 Then ' Keep within limits
					l = 0
				ElseIf l > 100 Then
					l = 100
				End If
				readValue = CStr(l) ' value to update mControl with
				sendValue = CStr(l * 255 / 100) ' convert from 0-100% to 0-255 value

			ElseIf command = "ALLUP" Then 'When roller shades is controlled with constant widths
				' KNX_SHADES3 takes a 0-255 position; other shade modules take a single
				' up/down bit.
				If devrec.Module = "KNX_SHADES3" Then
					readStatus = False
					sendValue = "0"
				Else
					readStatus = True
					sendValue = "0"
				End If
			ElseIf command = "ALLDOWN" Then 'When roller shades is controlled with constant widths
				If devrec.Module = "KNX_SHADES3" Then
					readStatus = False
					sendValue = "255"
					readValue = "100"
				Else
					readStatus = True
					sendValue = "1"
				End If

			ElseIf command = "SHADEUP" Then 'When roller shades is controlled with different heights
				readStatus = False
				Dim l As Integer ' Level at which to set junction
				l = devrec.Level - 10
				If l < 0 Then ' Keep within limits
					l = 0
				ElseIf l > 100 Then
					l = 100
				End If
				readValue = CStr(l) ' value to update mControl with
				sendValue = CStr(l * 255 / 100) ' convert from 0-100% to 0-255 value

			ElseIf command = "SHADEDOWN" Then 'When roller shades is controlled with different heights
				readStatus = False
				Dim l As Integer ' Level at which to set junction
				l = devrec.Level + 10
				If l < 0 Then ' Keep within limits
					l = 0
				ElseIf l > 100 Then
					l = 100
				End If
				readValue = CStr(l) ' value to update mControl with
				sendValue = CStr(l * 255 / 100) ' convert from 0-100% to 0-255 value

			ElseIf command = "SHADESTOP" Then ' Shade stop when moves
				readStatus = True
				sendValue = "0"				 ' Value which shall be sent
				retStr = devrec.Options.Split("|"c) ' Read node/group addresses
				' The stop telegram goes to the first option field, not to the device address.
				curAddr = retStr(0) ' KNX address to be sent stop value to (move stop)

			ElseIf command = "STEPUPBIT" Then ' Shade up one step
				readStatus = True
				sendValue = "0"				 ' Value which shall be sent
				retStr = devrec.Options.Split("|"c) ' Read node/group addresses 
				' saveAddr and tid hold the latest step; stepAddr keeps each pending timer's own
				' stop address.
				saveAddr = CStr(retStr(1)) ' Adress to stop telegram
				tid = New Timers.Timer()
				stepAddr(tid) = saveAddr
				AddHandler tid.Elapsed, AddressOf tid_Shades
				' The first option field is the travel time in seconds, e.g. "2.5|1/2/3" sends
				' the stop telegram to 1/2/3 after 2500 ms.
				tid.Interval = Val(retStr(0)) * 1000
				tid.Enabled = True
				tid.Start()

			ElseIf command = "STEPDOWNBIT" Then ' Shade down one step
				readStatus = True
				sendValue = "1" ' Value which shall be sent
				retStr = devrec.Options.Split("|"c)
				saveAddr = CStr(retStr(1)) ' Adress to start downdirection
				tid = New Timers.Timer()
				stepAddr(tid) = saveAddr
				AddHandler tid.Elapsed, AddressOf tid_Shades
				tid.Interval = Val(retStr(0)) * 1000
				tid.Enabled = True
				tid.Start()

			ElseIf command = "PLAY" Then ' Audio
				If devrec.Module = "KNX_AUDIO1" Then
					' Audio modules play and stop on the second option field; PREV and NEXT
					' use the first.
					retStr = devrec.Options.Split("|"c) ' Read node/group addresses
					curAddr = CStr(retStr(1)) ' KNX address to be sent to
				End If
				readStatus = True
				sendValue = "1"
			ElseIf command = "STOP" Then ' Audio
				If devrec.Module = "KNX_AUDIO1" Then
					retStr = devrec.Options.Split("|"c) ' Read node/group addresses
					curAddr = CStr(retStr(1)) ' KNX address to be sent to
				End If
				readStatus = True
				sendValue = "0"
			ElseIf command = "PREV" Then ' Audio
				retStr = devrec.Options.Split("|"c) ' Read node/group addresses
				curAddr = CStr(retStr(0)) ' KNX address to be sent to
				readStatus = True
				sendValue = "0"
			ElseIf command = "NEXT" Then ' Audio
				retStr = devrec.Options.Split("|"c) ' Read node/group addresses
				curAddr = CStr(retStr(0)) ' KNX address to be sent to
				readStatus = True
				sendValue = "1"

			ElseIf command = "SETSCENE" Then ' Set scene
				Dim s = CInt(Val(devrec.Options))
				readStatus = False
				sendValue = CStr(s - 1) ' Send number directly
			ElseIf command = "SAVESCENE" Then ' Save current values in scene
				' Options holds a 1-based scene number sent 0-based; the &H80 bit tells saving
				' from recalling, e.g. Options "3" sends 2 for SETSCENE and 130 for SAVESCENE.
				Dim s = CInt(Val(devrec.Options) + &H80)
				readStatus = False
				sendValue = CStr(s - 1) ' Send number directly

			ElseIf command.StartsWith("SETMODE") Then ' Running mode, src=99999
				readStatus = True
				' "-" as send value means nothing is written to the bus for this command.
				sendValue = "-"
			ElseIf command.StartsWith("SETSPH") Then ' Running mode, src=99999
				readStatus = False
				' Skips the seven characters "SETSPH " so the rest is the setpoint; -999
				' passes through without scale conversion or storing.
				sendValue = command.Substring(7)
				' Convert to centigrade
				Dim therm As IThermostat = DirectCast(devrec, IThermostat)
				If CDbl(sendValue) <> -999 Then
					' A TempScale of 0 means the entered value is Fahrenheit; it is turned
					' into centigrade before DPT 9.001 encoding.
					If therm.TempScale = 0 Then
						sendValue = CStr(SrvUtil.ConvertToCentigrade(CDbl(sendValue)))
					End If
					therm.HeatSpTemp = CDbl(sendValue)
				End If
				readValue = sendValue
				sendValue = knx_convert.toDPT("9.001", sendValue)
			End If
		End If
		' When no separate status value was set, the device is updated with exactly the value
		' sent, e.g. "0" for OFF.
		If readValue = "-" Then
			readValue = sendValue
		End If
		' Commands not matched above leave sendValue as "-" and reach neither the bus nor the
		' device state.
		If Not (sendValue = "-") And Not (curAddr = "-") Then
			Try
				writeResult = knx_con.write(curAddr, sendValue, readStatus)
			Catch ex As Exception
				writeResult = ex.Message
			End Try
			If writeResult.StartsWith("|x|") Then ' Error
				SrvUtil.LogDebug("KNX connection: " + writeResult)
			Else
				SrvUtil.LogDebug("KNX telegram to bus: [" + curAddr + ", " + sendValue + "] for device [" + devrec.Name + "]")
				SendCommand = True ' Only a telegram the gateway accepted counts as sent
			End If
			If Not (readValue = "-") Then ' Write device status
				' Status is applied by address to every device whose listening addresses
				' contain it, not only to devrec.
				UpdateAtSend(curAddr, readValue)
			End If
		End If
	End Function

	''' <summary>
	''' Perform whatever activity needed each hour.
	''' </summary>
	Public Overrides Sub HourlyEvent()
	End Sub

	''' <summary>
	''' Perform whatever activity needed every day at midnight.
	''' </summary>
	Public Overrides Sub MidnightEvent()
	End Sub

	Public Overrides Property Port() As String
		Get
			Return MyBase.Port
		End Get
		Set(value As String)
			MyBase.Port = value
		End Set
	End Property

	Public Overrides ReadOnly Property PortsList() As String
		Get
			Return MyBase.PortsList
		End Get
	End Property

	''' <summary>
	''' Optional list of device addresses owned by driver, used by UI editor; format is driver-dependent.
	''' </summary>
	Public Overrides ReadOnly Property DevicesAddressList() As String
		Get
			Return MyBase.DevicesAddressList
		End Get
	End Property

	''' <summary>
	''' Provide additional XML to be saved with driver definitions XML.
	''' </summary>
	''' <returns>XML string</returns>
	Public Overrides Function AdditionalXml() As String
		Return Nothing
	End Function

	''' <summary>
	''' Allow mask out of critical parts of command so it is no shown in Log/Console.
	''' </summary>
	''' <param name="command"></param>
	''' <returns></returns>
	Public Overrides Function MaskedLogCommand(command As String) As String
		Return command
	End Function


	Private Sub Status_Event_Handler(type As String, data As String) Handles knx_con.Status_event
		If type = "ConnectionStatus" Then
			Select Case (data)
				Case "Connection Closed"
					If SrvUtil.DebugLevel >= 2 Then SrvUtil.LogDebug("KNX connection: Connection lost")
				Case "Connection Opened Broken"
					If SrvUtil.DebugLevel >= 2 Then SrvUtil.LogDebug("KNX connection: Connection lost")
				Case "Connection Opened Driver Only"
					If SrvUtil.DebugLevel >= 2 Then SrvUtil.LogDebug("KNX connection: Only driver opened")
				Case "Connection Opened OK"
					' Logs one OK message for every 40 received, then the count starts again.
					conRepetitions += 1 ' Print message once in every 40 ok messages
					If conRepetitions = 40 Then
						conRepetitions = 0
						If SrvUtil.DebugLevel >= 2 Then SrvUtil.LogDebug("KNX connection: Connection OK")
					End If
			End Select
		End If
	End Sub

	''' <summary>
	''' Only counts minutes and logs; nothing is sent to the gateway from here.
	''' </summary>
	Private Sub tid_Demo(sender As Object, e As ElapsedEventArgs)
		If demoMin = 0 Then
			demoTid.Stop()
			SrvUtil.LogDebug("KNX connection: Demo time has elapsed")
			demoTid.Enabled = False ' Trigger only once
			demoTid.Dispose()
		Else
			demoMin -= 1
		End If
	End Sub

	Private Sub tid_Shades(sender As Object, e As ElapsedEventArgs) ' Shade stop when moves
		' Telegram when stop roller shade is to be sent; sender is the step's own timer
		sender.Stop()
		' The value "1" is sent to the address in the second option field once the timer
		' elapses.
		Dim stopAddr As String = Nothing
		stepAddr.TryRemove(sender, stopAddr)
		knx_con.write(stopAddr, "1", True)
		SrvUtil.LogDebug("KNX telegram to bus: [" + stopAddr + ", 1]")
		sender.Enabled = False ' Trigger only once
		sender.Dispose()
	End Sub

	' Event handler when a KNX publish message has arrived from the KNX system (bus)

	Private Sub KNX_EventHandler(adress As String, data As Object) Handles knx_con.KNX_event
		' Check if address exists on multiple devices
		Dim devStr As String = ""
		Dim retStr As Array
		Dim matchFound As Boolean = False
		For Each devrec As AbstractDevice In SrvUtil.GetDevicesEnumerator(Me)
			If devrec.Module = "KNX_BINSW" Or devrec.Module = "KNX_MLSW" Or
			devrec.Module = "KNX_SHADES3" Or devrec.Module = "KNX_AUDIO1" Then
				retStr = devrec.Options.Split("|"c) ' Read node/group addresses
				' Commas on both ends let a comma-separated list match whole addresses only,
				' e.g. ",1/1/1,1/1/2," holds 1/1/1 but not 1/1/10.
				devStr = "," & retStr(0).Trim & ","
			ElseIf devrec.Module = "KNX_THERMO" Then
				retStr = devrec.Options.Split("|"c) ' Read node/group addresses
				' Thermostats listen on the second option field; all other listed modules use
				' the first.
				devStr = "," & retStr(1).Trim & ","
			Else
				devStr = ""
			End If
			devStr = devStr.Replace(" ", "")
			If devStr.Contains("," + adress + ",") Then ' Address found
				Dim v As String
				' 5.001 decodes a percentage, 9.001 a temperature and 1.001 a switch bit.
				If devrec.Module = "KNX_MLSW" Then
					v = knx_convert.fromDPT("5.001", data, False)
				ElseIf devrec.Module = "KNX_SHADES3" Then
					v = knx_convert.fromDPT("5.001", data, False)
				ElseIf devrec.Module = "KNX_AUDIO1" Then
					v = knx_convert.fromDPT("5.001", data, False)
				ElseIf devrec.Module = "KNX_THERMO" Then
					v = knx_convert.fromDPT("9.001", data, False)
				Else
					v = knx_convert.fromDPT("1.001", data, False)
				End If
				matchFound = True
				If SrvUtil.DebugLevel >= 2 Then SrvUtil.LogDebug("KNX telegram from bus: [" + adress + ", " + v + "]")
				' There is no exit after a match, so all devices sharing the address are
				' updated.
				Update_mControl(devrec, v)
			End If
		Next
		If Not matchFound AndAlso SrvUtil.DebugLevel >= 5 Then SrvUtil.LogDebug("KNX telegram from bus: [" + adress + "] - No match in mControl")
	End Sub

	Private Sub UpdateAtSend(adress As String, data As String)
		For Each devrec As AbstractDevice In SrvUtil.GetDevicesEnumerator(Me)
			Dim retStr As Array
			Dim devStr As String
			If devrec.Module = "KNX_BINSW" Or devrec.Module = "KNX_MLSW" Or
			devrec.Module = "KNX_SHADES3" Or devrec.Module = "KNX_AUDIO1" Then
				retStr = devrec.Options.Split("|"c) ' Read node/group addresses
				devStr = "," & retStr(0).Trim & ","
			ElseIf devrec.Module = "KNX_THERMO" Then
				retStr = devrec.Options.Split("|"c) ' Read node/group addresses
				devStr = "," & retStr(1).Trim & ","
			Else
				devStr = ""
			End If
			' Modules not listed above leave devStr empty and are never matched.
			If devStr.Contains(",") Then
				devStr = devStr.Replace(" ", "")
				If devStr.Contains("," + adress + ",") Then
					Update_mControl(devrec, data)
				End If
			End If
		Next
	End Sub

	Private Sub UpdateStatus(devrec As AbstractDevice)
		Dim adress As String = "-"
		Dim readValue As String = "-"
		adress = devrec.Address
		' An address of "-" skips the read; the device then logs as having no data.
		If adress <> "-" Then
			' A failed read or conversion keeps readValue at "-", so Update_mControl only
			' logs.
			Try
				Dim data As Object = knx_con.read(adress)
				If devrec.Module = "KNX_MLSW" Or devrec.Module = "KNX_SHADES3" Or devrec.Module = "KNX_AUDIO1" Then
					readValue = knx_convert.fromDPT("5.001", data, False)
				ElseIf devrec.Module = "KNX_THERMO" Then
					readValue = knx_convert.fromDPT("9.001", data, False)
				Else
					readValue = knx_convert.fromDPT("1.001", data, False)
				End If
			Catch ex As Exception
			End Try
		End If
		Update_mControl(devrec, readValue)
	End Sub

	Private Sub Update_mControl(devrec As AbstractDevice, data As Object)
		Dim attr As String
		' "-" marks "no value" throughout this driver.
		If data <> "-" Then
			If devrec.Module = "KNX_THERMO" Then
				attr = "TEMP " & data
				Dim therm As IThermostat = DirectCast(devrec, IThermostat)
				Try
					' -999 marks no reading; with TempScale 0 the centigrade bus value is
					' shown in Fahrenheit, the reverse of SETSPH.
					If data <> -999 Then
						If therm.TempScale = 0 Then
							data = SrvUtil.ConvertToFahrenheit(CDbl(data))
						End If
						therm.CurrentTemp = CDbl(data)
					End If
				Catch ex As Exception
				End Try
			ElseIf data = "1" Then
				attr = "ON"
				devrec.Level = 100
			ElseIf data = "0" Then
				attr = "OFF"
				devrec.Level = 0
			Else
				attr = CStr(data)
				' Rounds a decimal percent to a whole level, e.g. "49.8" gives 50.
				devrec.Level = Convert.ToInt32(CDec(data))
			End If
			If SrvUtil.DebugLevel >= 2 Then SrvUtil.LogDebug("KNX status updated: [" + devrec.Address + ", " + attr + "] for device [" + devrec.Name + "]")
		Else
			If SrvUtil.DebugLevel >= 2 Then SrvUtil.LogDebug("KNX status: No data read on [" + devrec.Address + "] for device [" + devrec.Name + "]")
		End If
	End Sub
End Class
