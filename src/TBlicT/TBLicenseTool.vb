Imports KNX_gateway

''' <summary>
''' Shows the licence state of a product family. Stays locked unless the constructor key matches,
''' like KNXConnectionTool.
''' </summary>
Public Class TBLicenseTool

    Private pKey As String = "softDesk"     'key needed to unlock the use of the component
    Private unlocked As Boolean = False     'becomes true if the key is correct

    Dim knx As New KNX_connection()         'KNX_connection object used to check the license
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
            'the product id registered for the family
            Dim prodId As String = CStr(knx.getInstalledVersion(prodFam))
            L_product.Text = prodFam & " (" & prodId & ")"
            Try
                L_state.Text = knx.checkLicense(pKey, prodFam, prodId)
            Catch ex As Exception
                L_state.Text = ex.Message
            End Try
        Else                                    'the key is wrong, tell the user that the component is locked
            Controls.Clear()
            Controls.Add(New Label() With {.Text = "Component locked!", .AutoSize = False, .TextAlign = ContentAlignment.MiddleCenter, _
                                          .Bounds = New Rectangle(CInt(Width / 2 - 50), CInt(Height / 2 - 10), 100, 20)})
        End If
    End Sub
End Class
