Option Explicit On 
Option Strict On

Imports KNX_gateway

''' <summary>
''' Stays locked unless the constructor key matches; a locked panel replaces its controls on Load,
''' so nothing else here takes effect.
''' </summary>
Public Class KNXConnectionTool

    Private pKey As String = "softDesk"     'key needed to unlock the use of the component
    Private unlocked As Boolean = False     'becomes true if the key is correct

    Dim knx As New KNX_connection()         'KNX_connection object used to get/set the connection and used hardware
    Private prodFam As String               'the product family that tool set for

    Public Sub New(ByVal key As String, ByVal productFamily As String)
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If key = pKey Then                  'the key is correct
            unlocked = True                 'unlock the component
            ' The family is stored only when unlocked; a locked panel keeps it as Nothing.
            prodFam = productFamily         'set the product family that tool set for
        End If
    End Sub

    Private Sub init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If unlocked Then
            initForm()                          'initialize form

            ' VB treats Nothing as equal to "", so a Nothing family is also handled as the
            ' all-products case.
            If prodFam = "" Then                'tool set for all i-bus products
                R_customCon.Enabled = False     'disable custom connection 
                ' The designer already checks this button, so no CheckedChanged is raised; the
                ' custom button and label keep their designer-disabled state.
                R_commonCon.Checked = True      'use common connection
            Else
                R_customCon.Text = "Custom connection, unique for " + prodFam
                ' This must run before the check below, which compares against the exact text the
                ' catch in getSavedCon returns.
                L_customCon.Text = getSavedCon(prodFam)             'set the information about the connection used

                'if there are no hardware available, disable the custom connection option
                If L_customCon.Text = "< no connection found >" Then R_customCon.Enabled = False

                'get the connection used and set the radio button accordingly
                If getConUsed(prodFam) = "Common" Then
                    R_commonCon.Checked = True          'uses a common connection
                Else
                    ' Checking this unchecks the common button and raises CheckedChanged, which
                    ' swaps which button and label are enabled.
                    R_customCon.Checked = True          'uses a custom connection
                End If
            End If
            L_commonCon.Text = getSavedCon("")          'set the information about the common connection
        Else                                    'the key is wrong
            Controls.Clear()

            'tell the user that the component is locked
            Dim label As New Label()
            label.Text = "Component locked!"
            label.AutoSize = False
            label.TextAlign = ContentAlignment.MiddleCenter
            ' Centres the 100x20 label; at the designer size of 392x118 this gives (146, 49).
            label.SetBounds(CInt(Width / 2 - 50), CInt(Height / 2 - 10), 100, 20)

            Controls.Add(label)
        End If
    End Sub

    'gets the connection informations and returns them as a string
    Private Function getSavedCon(ByVal family As String) As String
        Dim ret As String                   'returned string

        Try
            ' Field 1 holds the interface description; fewer than two fields throws and ends in "<
            ' no connection found >".
            Dim conParam() As String = knx.getSavedConnection(family).Split("|"c)
            If conParam(1).StartsWith("COM") Then       'check for RS232 connection
                ret = "RS232, port: " + conParam(1)
            ElseIf conParam(1).Contains("Device") Then  'check for USB connection
                ret = "USB device"
            ElseIf conParam(1).Contains("IpAddr") Then  'check for IP connection
                Dim temps() As String = conParam(1).Split(";"c)
                If conParam(1).Contains("NIC") Then     'check for IP routing connection
                    ret = "IP routing"
                    'set multicast address
                    For i As Integer = 0 To temps.Length - 1
                        ' Keeps the text from the first apostrophe on, apostrophe included; an
                        ' entry without one makes Substring throw, so the whole result becomes "<
                        ' no connection found >".
                        If temps(i).Contains("IpAddr") Then ret = ret + ", mulitcast address: " + temps(i).Substring(temps(i).IndexOf("'"))
                    Next
                Else                                    'IP tunnel connection
                    ret = "IP"
                    'set IP address
                    For i As Integer = 0 To temps.Length - 1
                        If temps(i).Contains("IpAddr") Then ret = ret + ", address: " + temps(i).Substring(temps(i).IndexOf("'"))
                    Next
                End If
            Else                                    'no connection
                ret = "< no connection specified >"
            End If
        Catch ex As Exception
            ret = "< no connection found >"
        End Try
        Return ret
    End Function

    'returns the connection used for the specified product family
    Private Function getConUsed(ByVal family As String) As String
        Try
            ' Any failure to read falls back to "Common".
            Return knx.getUsedConnection(family)
        Catch ex As Exception
            'no wich connection is used, set default
            Return "Common"
        End Try
    End Function

    'set new connection for the common connection
    Private Sub B_commonCon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_commonCon.Click
        L_commonCon.Text = setCon("")
    End Sub

    'set new connection for custom connection
    Private Sub B_customCon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_customCon.Click
        L_customCon.Text = setCon(prodFam)
    End Sub

    'set the new connection specified by the user for the specified product family
    'returns the informations about the selected connection as a string
    Private Function setCon(ByVal family As String) As String
        Dim ret As String

        Try
            Dim conParam() As String = knx.getConnection().Split("|"c)
            'check for empty connection
            If conParam(0) <> "-" And conParam(1) <> "-" Then
                If conParam(1).StartsWith("COM") Then       'check for RS232 connection
                    ret = "RS232, port: " + conParam(1)
                ElseIf conParam(1).Contains("Device") Then  'check for USB connection
                    ret = "USB device"
                ElseIf conParam(1).Contains("IpAddr") Then  'check for IP connection
                    Dim temps() As String = conParam(1).Split(";"c)
                    If conParam(1).Contains("NIC") Then     'check for IP routing connection
                        ret = "IP routing"
                        'set multicast address
                        For i As Integer = 0 To temps.Length - 1
                            If temps(i).Contains("IpAddr") Then ret = ret + ", mulitcast address: " + temps(i).Substring(temps(i).IndexOf("'"))
                        Next
                    Else                                    'IP tunnel connection
                        ret = "IP"
                        'set IP address
                        For i As Integer = 0 To temps.Length - 1
                            If temps(i).Contains("IpAddr") Then ret = ret + ", address: " + temps(i).Substring(temps(i).IndexOf("'"))
                        Next
                    End If
                Else                                    'no connection
                    ret = "< no connection specified >"
                End If
                'save the new connection
                knx.setRegistry(family, conParam(0), conParam(1))
                ' If saving throws, the catch shows the connection that is still saved.
                Return ret
            Else
                Return "< no connection specified >"
            End If
        Catch ex As Exception
            Return getSavedCon(family)
        End Try
    End Function

    'sets the connection (common or custom) to use for the specified product family
    Public Sub setConUsed()
        ' The radio choice is stored only when the host calls this; a failure to store it is
        ' passed on to the host.
        If R_commonCon.Checked Then
            knx.setUsedConnection(prodFam, "Common")
        Else
            knx.setUsedConnection(prodFam, "Custom")
        End If
    End Sub

    'initialize the form by setting the forecolor of the button
    Private Sub initForm()
        B_commonCon.ForeColor = Color.FromArgb(0, 103, 178)
        B_customCon.ForeColor = Color.FromArgb(0, 103, 178)
    End Sub

    'enables and disables the connection where needed according to the selected radiobutton
    Private Sub R_Con_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles R_commonCon.CheckedChanged, R_customCon.CheckedChanged
        'if the common is checked
        If R_commonCon.Checked Then
            ' Both radios route here, so one switch runs this twice; it reads only R_commonCon's
            ' current state, so both runs give the same result.
            L_commonCon.Enabled = True
            B_commonCon.Enabled = True
            L_customCon.Enabled = False
            B_customCon.Enabled = False
        Else
            L_commonCon.Enabled = False
            B_commonCon.Enabled = False
            L_customCon.Enabled = True
            B_customCon.Enabled = True
        End If
    End Sub
End Class
