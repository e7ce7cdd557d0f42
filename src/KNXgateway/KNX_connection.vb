' Wraps the Falcon KNX library in a COM-visible class that opens a bus connection, reads and
' writes group addresses, and republishes incoming telegrams and status messages as .NET events.
' Connection choices and license data are kept in registry keys under the LocalSystem user hive
' (HKEY_USERS\S-1-5-18). The license check compares a value derived from the OS serial number and
' processor data with the stored license name. While demo is set, reads, writes and incoming
' telegrams are limited to one group address, and the date/time broadcaster refuses to start.
' Failures are mostly rethrown as plain exceptions whose message starts with "|x|" and carries an
' error code.
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Management
Imports Microsoft.Win32
Imports EIBA.Interop.Falcon
<Guid("e8abe797-9051-4f4b-8c33-804018bf7d62"), ComVisible(True)> Partial Public Class KNX_connection
    Implements IDisposable
    ''' <summary>
    ''' checkLicense accepts a caller only when its key argument equals this value; any other key
    ''' throws "component is locked".
    ''' </summary>
    Private softKey As String = "softDesk"
    Private e_Open As DeviceOpenError
    Private e_Write As DeviceWriteError
    Private WithEvents g As GroupData
    Private c As ConnectionObject
    Private ClassCreatorObj As Object
    Private id As String = ""
    Private str_con As String = ""
    Private produkt As String
    Private produktIn As String
    Private prodFam As String
    Private licCheck As Boolean = False
    ''' <summary>
    ''' Starts True, so read, write and the incoming-telegram handler only pass demoAdress until
    ''' this flag is cleared.
    ''' </summary>
    Private demo As Boolean = True
    Private demoAdress As String = "15/7/1"
    Private debugging As Boolean = False
#Region "KNX"
#Region "Connection"
    ''' <summary>
    ''' Its Elapsed event is handled by checkKNXConnection, which raises a "ConnectionStatus"
    ''' Status_event on a thread-pool thread.
    ''' </summary>
    Private WithEvents conCheck As System.Timers.Timer
    Private statOpen As Boolean = False
#End Region
#End Region
#Region "RealTime"
    Private WithEvents dtTim As System.Timers.Timer
    Private dtInterval As Integer
    Private dtDateAdr As String
    Private dtTimeAdr As String
#End Region
#Region "Events"
    <ComVisible(True)> _
    Public Delegate Sub KNXDel(ByVal adress As String, ByVal data As Object)
    Public Delegate Sub StatusDel(ByVal type As String, ByVal data As String)
    ''' <summary>
    ''' Raised with the group address in "main/middle/sub" form and the telegram payload.
    ''' </summary>
    Public Event KNX_event As KNXDel
    ''' <summary>
    ''' The type argument is one of "ConnectionMess", "CommunicationMess" or "ConnectionStatus",
    ''' telling the listener how to read data.
    ''' </summary>
    Public Event Status_event As StatusDel
#End Region
#Region "Connect"
    <ComVisible(True)> _
    Public Function open(ByVal key As String, ByVal famIn As String, ByVal prodID As String, ByVal debug As Boolean) As String
        debugging = debug
        Try
            Return open(key, famIn, prodID)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    <ComVisible(True)> _
    Public Function close() As String
        Try
            c.Mode = 6
            statOpen = False
            conCheck.Stop()
            conCheck.Dispose()
            g = Nothing
            c = Nothing
            Return "Connection to KNX closed!"
        Catch ex As Exception
            Throw New Exception("|x| Close: Error closing connection to KNX. (e1011)" & vbNewLine & "- " & ex.Message)
        End Try
    End Function
#End Region
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        ' Before open or after close c and g are Nothing; the timers are stopped with them.
        If Not conCheck Is Nothing Then conCheck.Dispose()
        ' deactivateDateTime checks for a missing timer itself, so this call works whether or not
        ' a broadcast was started.
        deactivateDateTime()
        If Not c Is Nothing Then c.Dispose()
        If Not g Is Nothing Then g.Dispose()
    End Sub
    <ComVisible(True)> _
    Public Function getDemo() As Boolean
        Return demo
    End Function
#Region "Registry"
    <ComVisible(True)> _
    Public Function getUsedConnection(ByVal famIn As String) As String
        If Not famIn = "" Then
            Try
                Dim User As RegistryKey
                Dim ret As String
                User = Registry.Users
                Dim k As RegistryKey = User.OpenSubKey("S-1-5-18\Software\GalriMex\KNX_Connection\" & famIn)
                ret = k.GetValue("ConUsed")
                k.Close()
                k = Nothing
                Return ret
            Catch ex As Exception
                Throw New Exception("|x| GetUsedConnection: Error reading used connection. (e1104)" & vbNewLine & "- " & ex.Message)
            End Try
        Else
            Throw New Exception("|x| GetUsedConnection: Error reading used connection. (e1105)" & vbNewLine & "- Incorrect product name.")
        End If
    End Function
    <ComVisible(True)> _
    Public Sub setUsedConnection(ByVal famIn As String, ByVal conUsed As String)
        Dim User As RegistryKey
        User = Registry.Users
        Dim k As RegistryKey
        If Not famIn = "" Then
            Try
                k = User.OpenSubKey("S-1-5-18\Software\GalriMex\KNX_Connection\" & famIn, True)
                k.SetValue("ConUsed", conUsed)
                k.Flush()
                k.Close()
                k = Nothing
            Catch ex As Exception
                Throw New Exception("|x| SetUsedConnection: Error writing registry keys. (e1106)" & vbNewLine & "- " & ex.Message)
            End Try
        Else
            Throw New Exception("|x| SetUsedConnection: Error writing used connection. (e1107)" & vbNewLine & "- Incorrect product name.")
        End If
    End Sub
    <ComVisible(True)> _
    Public Function getSavedConnection(ByVal famIn As String) As String
        Try
            Dim User As RegistryKey
            Dim ret1, ret2 As String
            User = Registry.Users
            Dim k As RegistryKey
            If famIn = "" Then
                k = User.OpenSubKey("S-1-5-18\Software\GalriMex\KNX_Connection")
            Else
                k = User.OpenSubKey("S-1-5-18\Software\GalriMex\KNX_Connection\" & famIn)
            End If
            ret1 = k.GetValue("ConId")
            ret2 = k.GetValue("ConParameters")
            k.Close()
            k = Nothing
            Return ret1 & "|" & ret2
        Catch ex As Exception
            Throw New Exception("|x| GetSavedConnection: Error reading saved connection. (e1101)" & vbNewLine & "- " & ex.Message)
        End Try
    End Function
    <ComVisible(True)> _
    Public Function getConnection() As String
        Try
            Dim ConMgr As New ConnectionManager
            Dim c As FalconConnection = ConMgr.GetConnection("", -1)
            Dim ret1, ret2 As String
            If c.guidEdi = Nothing Or c.Parameters = Nothing Then
                ret1 = "-"
                ret2 = "-"
            Else
                ret2 = ""
                Dim i As Integer
                For i = 0 To c.Parameters.Length - 1
                    ret2 = ret2 & Convert.ToChar(c.Parameters(i))
                Next
                ret1 = "{" & c.guidEdi.ToString & "}"
            End If
            Return ret1 & "|" & ret2
        Catch ex As Exception
            Throw New Exception("|x| GetConnection: Error opening connection manager. (e1102)" & vbNewLine & "- " & ex.Message)
        End Try
    End Function
    <ComVisible(True)> _
    Public Sub setRegistry(ByVal fam As String, ByVal id_in As String, ByVal par_in As String)
        Dim User As RegistryKey
        User = Registry.Users
        Try
            Dim k As RegistryKey
            If fam = "" Then
                k = User.OpenSubKey("S-1-5-18\Software\GalriMex\KNX_Connection", True)
            Else
                k = User.OpenSubKey("S-1-5-18\Software\GalriMex\KNX_Connection\" & fam, True)
            End If
            k.SetValue("ConId", id_in)
            k.SetValue("ConParameters", par_in)
            k.Flush()
            k.Close()
            k = Nothing
        Catch ex As Exception
            Throw New Exception("|x| SetRegistry: Error writing registry keys. (e1103)" & vbNewLine & "- " & ex.Message)
        End Try
    End Sub
#End Region
#Region "checkLicense"
    <ComVisible(True)> _
    Public Function checkLicense(ByVal key As String, ByVal family As String, ByVal productId As String) As String
        If key = softKey Then
            Try
                If productId = getInstalledVersion(family) Then
                    Return (checkLic(family, productId))
                Else
                    Return ("INVALID PRODUCT ID")
                End If
            Catch ex As Exception
                Throw New Exception("|x| License check: Error checking license. (e1302)" & vbNewLine & "- " & ex.Message)
            End Try
        Else
            Throw New Exception("|x| Open: Wrong key, component is locked!")
        End If
    End Function
    ''' <summary>
    ''' Builds a machine fingerprint, then decodes the stored "LicId" with evalLic and compares the
    ''' result with "LicName". A match gives "VALID" and any other result gives "DEMO MODE". The
    ''' fingerprint is the OS serial number after its last "-", followed by Family, Revision and
    ''' ProcessorType for each processor.
    ''' </summary>
    Private Function checkLic(ByVal prodFamily As String, ByVal prodId As String) As String
        Dim User As RegistryKey
        Dim k As RegistryKey
        Dim keyReg As String = ""
        Dim idReg As String = ""
        Dim idCPU As String = ""
        Dim cpuBios As String = ""
        User = Registry.Users
        Dim searcher As ManagementObjectSearcher
        Dim Prop As ManagementObject
        Dim collection As ManagementObjectCollection
        searcher = New ManagementObjectSearcher("Select * From Win32_OperatingSystem")
        collection = searcher.Get
        For Each Prop In collection
            cpuBios = Prop("SerialNumber")
        Next
        ' If the serial has no "-", LastIndexOf gives -1 and the whole serial is kept.
        cpuBios = cpuBios.Substring(cpuBios.LastIndexOf("-") + 1)
        searcher = New ManagementObjectSearcher("Select * From Win32_Processor")
        collection = searcher.Get
        For Each Prop In collection
            cpuBios = cpuBios & Prop("Family") & Prop("Revision") & Prop("ProcessorType")
        Next
        searcher.Dispose()
        searcher = Nothing
        Prop.Dispose()
        Prop = Nothing
        idCPU = cpuBios
        Try
            k = User.OpenSubKey("S-1-5-18\Software\GalriMex\TB_License\" & prodFamily, False)
            keyReg = k.GetValue("LicName")
            idReg = k.GetValue("LicId")
            k.Close()
            k = Nothing
        Catch ex As Exception
            Throw New Exception("|x| License check: Error checking license. (e1301)" & vbNewLine & "- " & ex.Message)
        End Try
        If evalLic(idCPU, idReg, prodId) = keyReg Then
            Return ("VALID")
        Else
            Return ("DEMO MODE")
        End If
    End Function
    ''' <summary>
    ''' Splits the stored id on "-" and turns each segment into one character. For the first six
    ''' segments, the segment is divided by a fingerprint digit and the code of the matching prodId
    ''' character is subtracted. For later segments, only the division is done. For example, segment
    ''' "390" with digit 3 and prodId char "A" (65) gives 130 - 65 = 65, which is "A". A non-numeric
    ''' segment, a too-short prodId or an out-of-range code becomes "-".
    ''' </summary>
    Private Function evalLic(ByVal cpuId As String, ByVal nyckel As String, ByVal prodId As String) As String
        Dim idIn(7) As Integer
        Dim i As Integer
        Dim char_In As String
        Dim str_Out As String = ""
        idIn = getId(cpuId)
        Dim nyckl As Array = nyckel.Split("-")
        Dim prId As Array = prodId.ToCharArray
        Dim k As Integer = 0
        For i = 0 To nyckl.Length - 1
            Try
                If i < 6 Then
                    char_In = Chr(Val(nyckl(i) / idIn(k)) - Asc(prId(i)))
                Else
                    char_In = Chr(Val(nyckl(i)) / idIn(k))
                End If
            Catch
                char_In = "-"
            End Try
            str_Out = str_Out & char_In
            ' Cycles the fingerprint digit index 0..7, so segment 8 reuses digit 0.
            If k = 7 Then
                k = 0
            Else
                k = k + 1
            End If
        Next
        Return str_Out
    End Function
    ''' <summary>
    ''' Reads the first eight fingerprint characters as hex digits, so the fingerprint must have at
    ''' least eight characters. A digit value of 0 is replaced by 1 so that evalLic never divides by
    ''' zero.
    ''' </summary>
    Private Function getId(ByVal idIn As String) As Array
        Dim writeid(7) As Integer
        Dim idw As Array = idIn.ToCharArray
        Dim ctr
        For ctr = 0 To 7
            writeid(ctr) = Val("&h" & idw(ctr))
            If writeid(ctr) = 0 Then
                writeid(ctr) = 1
            End If
        Next
        Return writeid
    End Function
#End Region
#Region "KNXOperations"
#Region "Read/Write"
    <ComVisible(True)> _
    Public Function write(ByVal address As String, ByVal data As String, ByVal bits As Boolean) As String
        If Not demo Or address = demoAdress Then
            Try
                e_Write = g.Write(address, Priority.PriorityLow, 6, bits, data)
                If e_Write <> 0 Then
                    Throw New Exception("|x| Write: Error sending data to KNX bus. (e1202)")
                End If
                Return "Telegram sent Ok!"
            Catch ex As Exception
                Throw New Exception("|x| Write: Error sending data to KNX bus. (e1203)" & vbNewLine & "- " & ex.Message)
            End Try
        Else
            Throw New Exception("|x| Write: Demo mode active. Traffic restricted to address '15/7/1'. (e1201)")
        End If
    End Function
    <ComVisible(True)> _
    Public Function read(ByVal address As String)
        If Not demo Or address = demoAdress Then
            Try
                Return g.ReadSync(address, Priority.PriorityLow, 6)
            Catch ex As Exception
                Throw New Exception("|x| Read: Error reading data from KNX. (e1212)" & vbNewLine & "- " & ex.Message)
            End Try
        Else
            Throw New Exception("|x| Read: Demo mode active. Traffic restricted to address '15/7/1'. (e1211)")
        End If
    End Function
    ''' <summary>
    ''' Converts the numeric group address to text before the demo filter, because demoAdress is
    ''' compared as a string. For example, 0x7F01 becomes "15/7/1".
    ''' </summary>
    Public Sub g_IndicationWriteHandler(ByVal GroupAddress As Integer, ByVal RoutingCnt As Integer, ByVal Prio As Priority, ByVal data As Object)
        Dim address As String = getAddress(Hex(GroupAddress))
        If Not demo Or address = demoAdress Then
            trigEvent(address, data)
        End If

    End Sub
#End Region
#Region "Events"
    ''' <summary>
    ''' Concatenates every element of the message data. If the data is missing, the error is ignored
    ''' and the event still fires with whatever was collected, possibly an empty string.
    ''' </summary>
    Public Sub c_NewMessageHandler(ByVal mess As FalconMessage)
        Dim str As String = ""
        Dim i As Integer
        Try
            For i = 0 To mess.rMessage.cData.Length - 1
                str &= mess.rMessage.cData(i)
            Next
        Catch ex As Exception

        End Try
        RaiseEvent Status_event("ConnectionMess", str)
    End Sub
    ''' <summary>
    ''' Maps each Falcon internal message type to a readable name and reports it as "name : data";
    ''' unlisted values become "UnknownMessage".
    ''' </summary>
    Public Sub g_statusHandler(ByVal messType As InternalMessageType, ByVal data As Integer)
        Dim messt As String = ""
        Select Case messType
            Case InternalMessageType.imQueueOverflow
                messt = "InternalMessageQueueOverflow"
            Case InternalMessageType.imBcuReset
                messt = "InternalMessageTypeBcuResetReceived"
            Case InternalMessageType.imDummy
                messt = "InternalMessageTypeDummyMessage"
            Case InternalMessageType.imLifeTime
                messt = "InternalMessageTypeLifeTimeInfo"
            Case InternalMessageType.imInit
                messt = "InternalMessageTypeReinitializeBcu"
            Case InternalMessageType.imUndefined
                messt = "InternalMessageTypeUndefined"
            Case Else
                messt = "UnknownMessage"
        End Select
        RaiseEvent Status_event("CommunicationMess", messt & " : " & data)
    End Sub
    <ComVisible(True)> _
    Public Sub trigEvent(ByVal address As String, ByVal data As Object)
        RaiseEvent KNX_event(address, data)
    End Sub
    Private Sub checkKNXConnection(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Dim mess As String = getKXNConnectionStatus()
        RaiseEvent Status_event("ConnectionStatus", mess)
    End Sub
#End Region
    <ComVisible(True)> _
    Public Function getKXNConnectionStatus()
        Dim status As String
        Select Case c.State
            Case ConnectionState.csClosed
                status = "Connection Closed"
            Case ConnectionState.csOpenedBroken
                status = "Connection Opened Broken"
            Case ConnectionState.csOpenedDriverOnly
                status = "Connection Opened Driver Only"
            Case ConnectionState.csOpenedOK
                status = "Connection Opened OK"
            Case Else
                status = "Unknown connection status"
        End Select
        Return status
    End Function
#End Region
#Region "RealTime"
    <ComVisible(True)> _
    Public Sub activateDateTime(ByVal dateAddress As String, ByVal timeAddress As String, ByVal sendAtStart As Boolean)
        Try
            ' The three-argument form sends every 60 minutes.
            activateDateTime(dateAddress, timeAddress, 60, sendAtStart)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub
    <ComVisible(True)> _
    Public Sub activateDateTime(ByVal dateAddress As String, ByVal timeAddress As String, ByVal minutes As Integer, ByVal sendAtStart As Boolean)
        If Not demo Then
            Try
                dtDateAdr = dateAddress
                dtTimeAdr = timeAddress
                ' A new timer is created on every call; the one from an earlier call is stopped
                ' first.
                deactivateDateTime()
                dtTim = New System.Timers.Timer()
                AddHandler dtTim.Elapsed, AddressOf dtTimElapsed
                dtTim.Interval = minutes * 60000
                dtTim.Enabled = True
                dtTim.Start()
                ' When sendAtStart is set, the first broadcast goes out immediately instead of
                ' waiting a full interval.
                If sendAtStart Then
                    dtSend()
                End If
            Catch ex As Exception
                Throw New Exception("|x| Activate date & time: Error activating. (e1401)" & vbNewLine & "- " & ex.Message)
            End Try
        Else
            Throw New Exception("|x| Activate date & time: Demo mode active. Activation not possible. (e1402)")
        End If
    End Sub
    Private Sub dtTimElapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        dtSend()
    End Sub
    Private Sub dtSend()
        ' Date as DPT 11.001 (day, month, year) and time of day as DPT 10.001 (weekday and
        ' hour, minutes, seconds), each byte in hex behind "&H".
        Try
            Dim n As Date = Now
            write(dtDateAdr, "&H" & n.Day.ToString("X2") & n.Month.ToString("X2") & (n.Year Mod 100).ToString("X2"), False)
            ' The weekday (Monday = 1) is placed in the top three bits of the hour byte. For
            ' example, Wednesday 14:05:09 gives 3*32 + 14 = 110 = 6E, so the value is "&H6E0509".
            ' Both writes share one Try, so a failed date write also skips the time write. Errors
            ' are swallowed so they never escape the timer thread.
            write(dtTimeAdr, "&H" & (Weekday(n, FirstDayOfWeek.Monday) * 32 + n.Hour).ToString("X2") & n.Minute.ToString("X2") & n.Second.ToString("X2"), False)
        Catch
        End Try
    End Sub
    <ComVisible(True)> _
    Public Sub deactivateDateTime()
        ' Does nothing unless activateDateTime started a timer.
        If dtTim Is Nothing Then Return
        ' The handler is removed before disposal so a disposed timer cannot call dtTimElapsed
        ' again.
        dtTim.Stop()
        RemoveHandler dtTim.Elapsed, AddressOf dtTimElapsed
        dtTim.Enabled = False
        dtTim.Dispose()
        dtTim = Nothing
    End Sub
#End Region
#Region "shared commands"
    ''' <summary>
    ''' Returns the "LicApp" value for the family, or "-" when the key or value cannot be read.
    ''' </summary>
    Public Function getInstalledVersion(ByVal fam As String)
        Dim User As RegistryKey
        Dim k As RegistryKey
        Dim ret As String
        User = Registry.Users
        Try
            k = User.OpenSubKey("S-1-5-18\Software\GalriMex\TB_License\" & fam, False)
            ret = k.GetValue("LicApp")
            k.Close()
            k = Nothing
        Catch ex As Exception
            ret = "-"
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Expects a 16-bit address in hex. Bit 15 is ignored, bits 14-11 give the main group, bits
    ''' 10-8 the middle group and bits 7-0 the sub group. Padding is needed because Hex drops
    ''' leading zeros. For example, "7F01" becomes 0111111100000001, which splits into 1111, 111 and
    ''' 00000001, giving "15/7/1".
    ''' </summary>
    Private Function getAddress(ByVal adr As String) As String
        Dim hexaddrBin As String
        Dim ReturnAdr As String
        hexaddrBin = HexToBin(adr)
        hexaddrBin = StrDup(16 - hexaddrBin.Length, "0") & hexaddrBin
        ReturnAdr = BinToDec(hexaddrBin.Substring(1, 4)) & _
                    "/" & BinToDec(hexaddrBin.Substring(5, 3)) & _
                    "/" & BinToDec(hexaddrBin.Substring(8, 8))
        Return ReturnAdr
    End Function
    ''' <summary>
    ''' Expands each hex character into four bits, in order. An unknown character stops the
    ''' conversion with a wrapped error.
    ''' </summary>
    Private Function HexToBin(ByVal HexCode As String) As String
        Dim a As Integer, L As Long, G As String
        L = Len(HexCode)
        G = ""
        For a = 1 To L
            Try
                G = G & HexToBinChart(Mid(HexCode, a, 1))
            Catch ex As Exception
                Throw New Exception("|x| HexToBin: Error converting address" & vbNewLine & "- " & ex.Message)
            End Try
        Next a
        Return G
    End Function
    Private Function HexToBinChart(ByVal Hex As String) As String
        ' UCase makes lower-case hex digits map the same as upper-case ones.
        Select Case UCase(Hex)
            Case "0" : Return "0000"
            Case "1" : Return "0001"
            Case "2" : Return "0010"
            Case "3" : Return "0011"
            Case "4" : Return "0100"
            Case "5" : Return "0101"
            Case "6" : Return "0110"
            Case "7" : Return "0111"
            Case "8" : Return "1000"
            Case "9" : Return "1001"
            Case "A" : Return "1010"
            Case "B" : Return "1011"
            Case "C" : Return "1100"
            Case "D" : Return "1101"
            Case "E" : Return "1110"
            Case "F" : Return "1111"
            Case Else : Throw New Exception("|x| HexToBinChart: Unknown hex number")
        End Select
    End Function
    ''' <summary>
    ''' Adds each bit times two to the power of its distance from the right end; for example, "111"
    ''' gives 4 + 2 + 1 = 7.
    ''' </summary>
    Private Function BinToDec(ByVal BinCode As String) As Long
        Dim a As Integer, L As Long, C As Long, G As Long
        Dim S As String
        L = Len(BinCode)
        G = 0
        For a = L To 1 Step -1
            S = Mid(BinCode, a, 1)
            C = CLng(S) * (2 ^ (L - a))
            G = G + C
        Next a
        Return G
    End Function
#End Region
End Class
