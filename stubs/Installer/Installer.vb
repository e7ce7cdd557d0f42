' Stand-in for the product's installer: writes under Registry.Users the keys that an install
' leaves and the suite then opens, the common connection chosen. It writes no licence: LicName and LicId
' stay empty, as an unlicensed install leaves them.
' Usage: mono Installer.exe <family> <product id> <version>, e.g. mControl mctl21 2.1.0
Imports Microsoft.Win32

Public Module Installer

    Public Function Main(ByVal args() As String) As Integer
        If args.Length <> 3 Then
            Console.WriteLine("Usage: Installer.exe <family> <product id> <version>")
            Return 1
        End If
        Install(args(0), args(1), args(2))
        Console.WriteLine("Installed " & args(0) & " (" & args(1) & ") " & args(2))
        Return 0
    End Function

    Public Sub Install(ByVal family As String, ByVal productId As String, ByVal version As String)
        Dim software As RegistryKey = Registry.Users.CreateSubKey("S-1-5-18\Software")
        software.CreateSubKey("GalriMex\KNX_Connection\" & family).SetValue("ConUsed", "Common")
        Dim license As RegistryKey = software.CreateSubKey("GalriMex\TB_License\" & family)
        license.SetValue("LicApp", productId)
        license.SetValue("LicName", "")
        license.SetValue("LicId", "")
        software.CreateSubKey("Torvozo Galteto\TB_License\" & family).SetValue("ProductVersion", version)
        software.Flush()
        software.Close()
    End Sub

End Module
