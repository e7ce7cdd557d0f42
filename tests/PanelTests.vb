Imports System.Runtime.InteropServices

' The setup program's window and its three panels.
Public Class PanelTests

    ''' <summary>
    ''' Replaces the runtime's command-line arguments, so Environment.GetCommandLineArgs returns the
    ''' path the setup window reads its product from.
    ''' </summary>
    <DllImport("__Internal")>
    Private Shared Function mono_runtime_set_main_args(ByVal argc As Integer, ByVal argv() As String) As Integer
    End Function

    <Fact>
    Public Sub PanelsAreLockedWithAWrongKey()
        ' With a wrong key, each panel holds one control, a label reading "Component locked!".
        For Each panel As Control In New Control() {New TBKNXconT.KNXConnectionTool("wrong", "Locked"), New TBlicT.TBLicenseTool("wrong", "Locked"), New TBdiagT.TBDiagnosticTool("wrong", "Locked")}
            Dim f As Form = Shown(panel)
            Assert.Equal("Component locked!", panel.Controls.Cast(Of Control)().Single().Text)
            f.Close()
        Next
    End Sub

    <Fact>
    Public Sub ConnectionPanelShowsTheSavedConnectionsAndStoresTheChoice()
        ' Stores "Device" as the custom parameters, which the panel shows as "USB device". The
        ' common connection uses COM1 and shows as RS232.
        Dim knx As KNX_connection = Installed("Panel", "Custom", "Device")
        Dim panel As New TBKNXconT.KNXConnectionTool(key, "Panel")
        Dim f As Form = Shown(panel)
        Assert.Equal({"RS232, port: COM1", "USB device", "True"}, {TextOf(panel, "L_commonCon"), TextOf(panel, "L_customCon"), CType(panel.Controls("R_customCon"), RadioButton).Checked.ToString()})
        CType(panel.Controls("R_commonCon"), RadioButton).Checked = True
        ' setConUsed saves the checked radio button as the family's used connection, which is read
        ' back after the form closes.
        panel.setConUsed()
        f.Close()
        Assert.Equal("Common", knx.getUsedConnection("Panel"))
    End Sub

    <Fact>
    Public Sub LicensePanelShowsTheLicenseStateOfTheFamily()
        Dim panel As New TBlicT.TBLicenseTool(key, "Unregistered")
        Dim f As Form = Shown(panel)
        ' The Unregistered family was never installed, so the license check fails with e1302.
        Assert.StartsWith("|x| License check: Error checking license. (e1302)", TextOf(panel, "L_state"))
        f.Close()
        Installed("Licensed", "Common")
        panel = New TBlicT.TBLicenseTool(key, "Licensed")
        f = Shown(panel)
        Assert.Equal({"Licensed (mctl21)", "DEMO MODE"}, {TextOf(panel, "L_product"), TextOf(panel, "L_state")})
        f.Close()
    End Sub

    <Fact>
    Public Sub DiagnosticPanelListsTheConnectionTest()
        Installed("Diag", "Custom")
        Dim panel As New TBdiagT.TBDiagnosticTool(key, "Diag")
        Dim f As Form = Shown(panel)
        Dim button As Button = CType(panel.Controls("B_test"), Button)
        Dim list As ListBox = CType(panel.Controls("LB_diag"), ListBox)
        button.PerformClick()
        ' The Custom connection has no saved parameters, so the test fails when opening, with
        ' e1001.
        Assert.Equal("|x| Open: No saved connection found. (e1001)", list.Items(0))
        list.Items.Clear()
        Installed("Diag", "Common")
        button.PerformClick()
        Assert.Equal({"Connection to KNX opened in demo mode!", "Connection Opened OK", "Connection to KNX closed!"}, list.Items.Cast(Of String)().ToArray())
        f.Close()
    End Sub

    <Fact>
    Public Sub SetupWindowReadsTheProductFromItsFileName()
        Dim args() As String = Environment.GetCommandLineArgs()
        Installed("mControl", "Custom")
        ' The directory name also holds a hyphen, yet "mControl" is expected, so the product comes
        ' from the file name alone.
        mono_runtime_set_main_args(1, New String() {"/tmp/x-y/Setup-mControl.exe"})
        Try
            Dim setup As New TB_SetupTools.TB_SetupTools()
            setup.Show()
            Application.DoEvents()
            Assert.Equal({"mControl", "Product version: 2.1.0"}, {TextOf(setup, "L_app"), TextOf(setup, "L_pv")})
            Assert.StartsWith("Setup version: ", TextOf(setup, "L_sv"))
            ' Each of the three tabs must hold exactly one panel.
            Assert.Equal(3, {"Tab_conKNX", "Tab_licMain", "Tab_diagMain"}.Count(Function(tab) setup.Controls.Find(tab, True)(0).Controls.Count = 1))
            CType(setup.Controls.Find("R_commonCon", True)(0), RadioButton).Checked = True
            setup.Close()
        Finally
            ' Restores the real arguments even if an assertion failed.
            mono_runtime_set_main_args(args.Length, args)
        End Try
        ' The choice checked before Close must now be persisted for mControl.
        Assert.Equal("Common", New KNX_connection().getUsedConnection("mControl"))
    End Sub
End Class
