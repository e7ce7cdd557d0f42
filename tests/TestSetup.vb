' Shared set-up: the registry is a fresh folder (MONO_REGISTRY_PATH) and the bus is the Falcon
' stand-in's, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestSetup
    Public ReadOnly stubId As String = "{" & ConnectionManager.InterfaceId.ToString() & "}"
    Public Const key As String = "softDesk"

    'installs a family as the installer does, saves the common connection and sets which one the family uses
    Public Function Installed(ByVal family As String, ByVal conUsed As String, Optional ByVal customParameters As String = Nothing) As KNX_connection
        Installer.Install(family, "mctl21", "2.1.0")
        Dim knx As New KNX_connection()
        knx.setRegistry("", stubId, "COM1")
        If customParameters IsNot Nothing Then knx.setRegistry(family, stubId, customParameters)
        knx.setUsedConnection(family, conUsed)
        Return knx
    End Function

    'a second KNX client on the bus, open on the common connection
    Public Function Listener() As KNX_connection
        Dim knx As KNX_connection = Installed("Listener", "Common")
        knx.open(key, "Listener", "mctl21")
        Return knx
    End Function

    'shows a control in a form, so that its Load runs
    Public Function Shown(ByVal panel As Control) As Form
        Dim f As New Form()
        f.Controls.Add(panel)
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    Public Function TextOf(ByVal panel As Control, ByVal name As String) As String
        Return panel.Controls.Find(name, True)(0).Text
    End Function
End Module
