''' <summary>
''' Drives KNX_connection against the in-memory Falcon bus, where GroupData.SendTelegram plays
''' another KNX device and a write from one open connection is heard by every other one. Each test
''' builds its connection with Installed under its own family name, sometimes changes the saved
''' connection with setRegistry, and then checks open's answers and error codes. The checks cover
''' the key lock, choosing the common or the custom connection, demo mode limiting traffic to
''' 15/7/1, events arriving until close, and the license answers.
''' </summary>
Public Class GatewayTests

    <Fact>
    Public Sub OpenRefusesAWrongKeyOrAMissingOrFailingConnection()
        Dim knx As KNX_connection = Installed("NoCon", "Custom")
        Assert.Equal("|x| Open: Wrong key, component is locked!", Assert.Throws(Of Exception)(Function() knx.open("wrong", "NoCon", "mctl21")).Message)
        ' The right key gets past the lock, so this failure comes from reading the saved
        ' connection and is reported as e1001.
        Assert.StartsWith("|x| Open: No saved connection found. (e1001)", Assert.Throws(Of Exception)(Function() knx.open(key, "NoCon", "mctl21")).Message)
        knx.setRegistry("NoCon", "{" & Guid.NewGuid().ToString() & "}", "COM2")
        ' A random Guid never equals the bus's InterfaceId, so ConnectionObject.Open answers
        ' OpenFailed and open reports e1002.
        Assert.StartsWith("|x| Open: Error opening connection to KNX. (e1002)", Assert.Throws(Of Exception)(Function() knx.open(key, "NoCon", "mctl21")).Message)
    End Sub

    <Fact>
    Public Sub OpenUsesTheCommonOrTheCustomConnection()
        Dim knx As KNX_connection = Installed("Common1", "Common", "bad")
        Assert.Equal("Connection to KNX opened in demo mode!", knx.open(key, "Common1", "mctl21"))
        Assert.True(knx.getDemo())
        Assert.Equal("Connection Opened OK", knx.getKXNConnectionStatus())
        Assert.Equal("Connection to KNX closed!", knx.close())
        knx.Dispose()
        knx = Installed("Custom1", "Custom", "Device")
        ' The common connection now holds a random Guid that would fail to open, so open
        ' succeeding proves that the Custom family read its own saved connection.
        knx.setRegistry("", "{" & Guid.NewGuid().ToString() & "}", "COM1")
        Assert.Equal("Connection to KNX opened in demo mode!", knx.open(key, "Custom1", "mctl21"))
        knx.close()
    End Sub

    <Fact>
    Public Sub DemoModeLetsTrafficThroughOnlyOn15_7_1()
        Dim knx As KNX_connection = Installed("Demo", "Common")
        knx.open(key, "Demo", "mctl21")
        Assert.StartsWith("|x| Write: Demo mode active. Traffic restricted to address '15/7/1'. (e1201)", Assert.Throws(Of Exception)(Function() knx.write("1/1/1", "1", True)).Message)
        Assert.StartsWith("|x| Read: Demo mode active. Traffic restricted to address '15/7/1'. (e1211)", Assert.Throws(Of Exception)(Function() knx.read("1/1/1")).Message)
        Assert.StartsWith("|x| Activate date & time: Demo mode active.", Assert.Throws(Of Exception)(Sub() knx.activateDateTime("15/7/1", "15/7/1", 1, True)).Message)
        ' With bits False, "102" is not in "&H" form, so the bus stores it as one byte,
        ' Round(Val("102")) = 102, which read then gives back.
        Assert.Equal("Telegram sent Ok!", knx.write("15/7/1", "102", False))
        Assert.Equal(New Byte() {102}, knx.read("15/7/1"))
        knx.close()
    End Sub

    <Fact>
    Public Sub BusTelegramsRaiseKNXEventOn15_7_1UntilClosed()
        Dim knx As KNX_connection = Installed("Events", "Common")
        Dim heard As New List(Of String)
        AddHandler knx.KNX_event, Sub(address As String, data As Object) heard.Add(address & "=" & CType(data, Byte())(0))
        knx.open(key, "Events", "mctl21")
        GroupData.SendTelegram("15/7/1", "1", True)
        ' This telegram is not on 15/7/1, and heard is expected to hold only the two 15/7/1
        ' values.
        GroupData.SendTelegram("1/2/3", "1", True)
        Dim other As KNX_connection = Listener()
        ' transmit delivers to every open GroupData except the sender, so this write from the
        ' second connection reaches knx's handler.
        other.write("15/7/1", "77", False)
        other.close()
        Assert.Equal(New String() {"15/7/1=1", "15/7/1=77"}, heard.ToArray())
        knx.close()
        GroupData.SendTelegram("15/7/1", "0", True)
        Assert.Equal(2, heard.Count)
        ' After close, the telegram above no longer reaches knx, and a second close fails with
        ' e1011.
        Assert.StartsWith("|x| Close: Error closing connection to KNX. (e1011)", Assert.Throws(Of Exception)(Function() knx.close()).Message)
    End Sub

    <Fact>
    Public Sub CheckLicenseAnswersLockedInvalidOrDemo()
        Dim knx As KNX_connection = Installed("Lic", "Common")
        Assert.Equal("|x| Open: Wrong key, component is locked!", Assert.Throws(Of Exception)(Function() knx.checkLicense("wrong", "Lic", "mctl21")).Message)
        ' A product id that does not match gives INVALID PRODUCT ID, while the matching one gives
        ' DEMO MODE.
        Assert.Equal("INVALID PRODUCT ID", knx.checkLicense(key, "Lic", "other"))
        Assert.Equal("DEMO MODE", knx.checkLicense(key, "Lic", "mctl21"))
        Assert.Equal("Connection to KNX opened in demo mode!", knx.open(key, "Lic", "mctl21"))
        knx.close()
    End Sub
End Class
