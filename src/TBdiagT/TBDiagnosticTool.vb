Imports KNX_gateway

''' <summary>
''' Tests the KNX connection of a product family: opens it, lists the answers and closes it again.
''' Stays locked unless the constructor key matches, like KNXConnectionTool.
''' </summary>
Public Class TBDiagnosticTool

    Private pKey As String = "softDesk"     'key needed to unlock the use of the component
    Private unlocked As Boolean = False     'becomes true if the key is correct
    Private prodFam As String               'the product family that tool set for

    Public Sub New(ByVal key As String, ByVal productFamily As String)
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        unlocked = (key = pKey)
        If unlocked Then prodFam = productFamily
    End Sub

    Private Sub init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If unlocked Then
            B_test.ForeColor = Color.FromArgb(0, 103, 178)
        Else                                    'the key is wrong, tell the user that the component is locked
            Controls.Clear()
            Controls.Add(New Label() With {.Text = "Component locked!", .AutoSize = False, .TextAlign = ContentAlignment.MiddleCenter, _
                                          .Bounds = New Rectangle(CInt(Width / 2 - 50), CInt(Height / 2 - 10), 100, 20)})
        End If
    End Sub

    'opens the family's connection, lists the answer and the connection status, and closes it
    Private Sub B_test_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_test.Click
        Dim knx As New KNX_connection()
        Try
            LB_diag.Items.Add(knx.open(pKey, prodFam, CStr(knx.getInstalledVersion(prodFam))))
            LB_diag.Items.Add(knx.getKXNConnectionStatus())
            LB_diag.Items.Add(knx.close())
        Catch ex As Exception
            LB_diag.Items.AddRange(ex.Message.Split(New String() {vbNewLine}, StringSplitOptions.None))
        End Try
    End Sub
End Class
