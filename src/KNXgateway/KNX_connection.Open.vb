Imports System.Runtime.InteropServices
Imports EIBA.Interop.Falcon
Partial Public Class KNX_connection
#Region "Connect"
    ''' <summary>
    ''' Key check, license check, reading the saved connection and opening it run in that order; a
    ''' wrong key throws before any field changes. The saved text is "id|parameters": the id must
    ''' parse as a Guid and the parameters go to the interface as ASCII bytes. Failures are rethrown
    ''' as e1001 (no usable saved connection) or e1002 (the interface would not open), with the
    ''' inner message after a new line and "- ".
    ''' </summary>
    <ComVisible(True)> _
    Public Function open(ByVal key As String, ByVal famIn As String, ByVal prodID As String) As String
        If Not key = softKey Then
            Throw New Exception("|x| Open: Wrong key, component is locked!")
        End If
        prodFam = famIn
        produktIn = prodID
        ' Demo mode stays on unless the license is valid; a license check error counts as demo.
        Try
            licCheck = (checkLicense(key, famIn, prodID) = "VALID")
        Catch ex As Exception
            licCheck = False
        End Try
        demo = Not licCheck
        ' The family's own connection is used only when it is set to Custom; a missing or
        ' unreadable setting counts as Common.
        Dim conUsed As String = "Common"
        Try
            conUsed = getUsedConnection(famIn)
        Catch ex As Exception
        End Try
        Dim conParam() As String
        Try
            If conUsed = "Custom" Then
                str_con = getSavedConnection(famIn)
            Else
                str_con = getSavedConnection("")
            End If
            ' With no "|" in the saved text, conParam(1) throws at the Open call below, so the
            ' caller sees e1002 rather than e1001.
            conParam = str_con.Split("|"c)
            id = conParam(0)
            ' An id of "-" counts as no connection, like an empty one; the catch below turns this
            ' into e1001 followed by "- No connection specified.".
            If id = "" Or id = "-" Then
                Throw New Exception("No connection specified.")
            End If
        Catch ex As Exception
            Throw New Exception("|x| Open: No saved connection found. (e1001)" & vbNewLine & "- " & ex.Message)
        End Try
        Try
            c = New ConnectionObject()
            e_Open = c.Open(New Guid(id), System.Text.Encoding.ASCII.GetBytes(conParam(1)))
            If Not e_Open = DeviceOpenError.OpenOk Then
                Throw New Exception("Interface answered " & e_Open.ToString() & ".")
            End If
            ' The event handlers and the timer are attached only after the interface answered
            ' OpenOk, and statOpen is set last, so it stays False when any step in this block
            ' throws.
            g = New GroupData(c)
            AddHandler g.IndicationWrite, AddressOf g_IndicationWriteHandler
            AddHandler g.Status, AddressOf g_statusHandler
            AddHandler c.NewMessage, AddressOf c_NewMessageHandler
            ' checkKNXConnection then runs every 15000 ms (15 s) for as long as the timer keeps
            ' going.
            conCheck = New System.Timers.Timer(15000)
            AddHandler conCheck.Elapsed, AddressOf checkKNXConnection
            conCheck.Start()
            statOpen = True
        Catch ex As Exception
            Throw New Exception("|x| Open: Error opening connection to KNX. (e1002)" & vbNewLine & "- " & ex.Message)
        End Try
        ' Demo mode changes only the answer here; the connection is open in both cases.
        If demo Then
            Return "Connection to KNX opened in demo mode!"
        End If
        Return "Connection to KNX opened!"
    End Function
#End Region
End Class
