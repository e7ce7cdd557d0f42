' Hosts three embedded tool controls (connection, license and diagnostic) on separate tabs of a
' setup form. All three are built with the same key string and a program name taken from the
' executable's own file name. On load the name is parsed first, and the labels and controls are
' built only when it is non-empty. Each control is created in its own Try block, with a flag
' recording success. Closing disposes only the controls whose flag is set.
Imports System.IO.Ports
Imports Microsoft.Win32

Public Class TB_SetupTools

    ' Main Variables
    ' ************************************************************************************************
    Private pKey As String = "softDesk"
    Private appPath As String
    Private knxCon As TBKNXconT.KNXConnectionTool
    Private tbLic As TBlicT.TBLicenseTool
    Private tbDiag As TBdiagT.TBDiagnosticTool
    Private progName As String
    Private conOpened As Boolean = False
    Private licOpened As Boolean = False
    Private diagOpened As Boolean = False

    ' Main Functions
    ' ************************************************************************************************

    ' Main Initialization Function
    Private Sub init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        appPath = My.Application.Info.DirectoryPath & "\"

        ' Fetch PName/
        Try
            Dim pTemp As String = Application.ExecutablePath
            ' Keep only the file name. After the first "-", trim and drop ".exe": "Setup-Foo.exe"
            ' gives "Foo". Without a "-" or with nothing after it, the app closes without
            ' creating the panels.
            pTemp = System.IO.Path.GetFileName(pTemp)
            If pTemp.Contains("-") Then
                pTemp = pTemp.Substring(pTemp.IndexOf("-") + 1).Trim()
                ' Replace is case-sensitive, so "Setup-Foo.EXE" keeps its extension and yields
                ' "Foo.EXE".
                pTemp = pTemp.Replace(".exe", "")
                If Not pTemp = "" Then
                    progName = pTemp
                Else
                    MsgBox("Error: Missing arguments, application will close!")
                    Me.Close()
                End If
            Else
                MsgBox("Error: Missing arguments, application will close!")
                Me.Close()
            End If
        Catch ex As Exception
            MsgBox("Error finding arguments, application will close!")
            Me.Close()
        End Try

        ' A progName that was never assigned is Nothing, which VB treats as equal to "". So after
        ' a parse failure initForm is skipped, since Close only requests closing and Load still
        ' runs to the end.
        If Not progName = "" Then initForm()
    End Sub

    Private Function getMSIVersion(ByVal fam As String) As String
        Dim version As String
        Dim users As RegistryKey = Registry.Users
        Try
            ' Opens the key read-only under HKEY_USERS for the local system account (S-1-5-18). If
            ' the key is missing, OpenSubKey returns Nothing and the next line throws, which the
            ' Catch turns into "".
            Dim userKey As RegistryKey = users.OpenSubKey("S-1-5-18\Software\Torvozo Galteto\TB_License\" + fam, False)
            ' GetValue returns Nothing for an absent value, so the label then shows "Product
            ' version: " with no number.
            version = userKey.GetValue("ProductVersion")
            userKey.Close()
            userKey = Nothing

            Return version
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Sub initForm()
        L_sv.Text = "Setup version: " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & "." & My.Application.Info.Version.Revision
        L_app.Text = progName
        L_pv.Text = "Product version: " & getMSIVersion(progName)

        ' Initiate connection interface
        Try
            knxCon = New TBKNXconT.KNXConnectionTool(pKey, progName)
            ' Places the control at the tab's top-left corner, keeping the size the control chose
            ' for itself.
            knxCon.SetBounds(0, 0, knxCon.Size.Width, knxCon.Size.Height)
            Tab_conKNX.Controls.Add(knxCon)
            ' Set only after the control is added; if the constructor throws, knxCon stays Nothing
            ' and the flag stays False, so closing skips it.
            conOpened = True
        Catch ex_con As Exception
            conOpened = False
            MsgBox("|x| Error creating connection interface (e1001)" & vbCrLf & "Exception: " & ex_con.Message)
        End Try

        ' Initiate license interface
        Try
            tbLic = New TBlicT.TBLicenseTool(pKey, progName)
            tbLic.SetBounds(0, 0, tbLic.Size.Width, tbLic.Size.Height)
            Tab_licMain.Controls.Add(tbLic)
            licOpened = True
        Catch ex_lic As Exception
            licOpened = False
            MsgBox("|x| Error creating license interface (e1002)" & vbCrLf & "Exception: " & ex_lic.Message)
        End Try

        ' Initiate diagnostic interface
        Try
            tbDiag = New TBdiagT.TBDiagnosticTool(pKey, progName)
            tbDiag.SetBounds(0, 0, tbDiag.Size.Width, tbDiag.Size.Height)
            Tab_diagMain.Controls.Add(tbDiag)
            diagOpened = True
        Catch ex_diag As Exception
            diagOpened = False
            MsgBox("|x| Error creating diagnostic interface (e1003)" & vbCrLf & "Exception: " & ex_diag.Message)
        End Try
    End Sub

    ' Exit Cmd
    Private Sub SetupClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Cleanup errors are swallowed so the form still closes, but an exception in one step
        ' skips the disposals after it.
        Try
            ' Connection tool
            If conOpened = True Then
                ' The connection control gets setConUsed before Dispose; the other two controls
                ' are only disposed.
                knxCon.setConUsed()
                knxCon.Dispose()
            End If

            ' License tool
            If licOpened = True Then
                tbLic.Dispose()
            End If

            ' Diagnostic tool
            If diagOpened = True Then
                tbDiag.Dispose()
            End If

        Catch ex As Exception
            ' Nothing to do here
        End Try
    End Sub

End Class
