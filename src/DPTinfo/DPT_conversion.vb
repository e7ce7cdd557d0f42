Namespace DPT_info
    ''' <summary>
    ''' Converts values to and from KNX datapoint types: 1.001 (switch), 5.001 (0..255 on the bus,
    ''' 0..100 % for the device) and 9.001 (2-byte float, °C). Bus data is the bytes of the
    ''' telegram; data sent is text: "&H" and the value's bytes in hex.
    ''' </summary>
    Public Class DPT_conversion

        'converts a value to the data sent to the bus
        Public Function toDPT(ByVal dpt As String, ByVal value As String) As String
            Select Case dpt
                Case "9.001"
                    ' value * 100 = mantissa * 2^exponent, the mantissa in 12 bits with its sign
                    Dim v As Double = Val(value) * 100
                    Dim exponent As Integer = 0
                    Dim mantissa As Integer = CInt(Math.Round(v))
                    Do While mantissa < -2048 Or mantissa > 2047
                        exponent += 1
                        mantissa = CInt(Math.Round(v / 2 ^ exponent))
                    Loop
                    If exponent > 15 Then
                        Throw New Exception("|x| toDPT: Value out of range for DPT 9.001. (e2002)")
                    End If
                    Dim raw As Integer = mantissa And &HFFF
                    Dim high As Integer = ((raw >> 11) << 7) Or (exponent << 3) Or ((raw >> 8) And 7)
                    Return "&H" & high.ToString("X2") & (raw And &HFF).ToString("X2")
                Case Else
                    Throw New Exception("|x| toDPT: Unknown DPT '" & dpt & "'. (e2001)")
            End Select
        End Function

        'converts the bytes of a telegram to the value as text, with its unit when withUnit is set
        Public Function fromDPT(ByVal dpt As String, ByVal data As Object, ByVal withUnit As Boolean) As String
            Dim b() As Byte = CType(data, Byte())
            Select Case dpt
                Case "1.001"
                    Return CStr(b(0) And 1)
                Case "5.001"
                    Return CStr(Math.Round(b(0) * 100 / 255, 1)) & If(withUnit, " %", "")
                Case "9.001"
                    Dim mantissa As Integer = ((b(0) And 7) << 8) Or b(1)
                    If (b(0) And &H80) <> 0 Then
                        mantissa -= 2048
                    End If
                    Dim exponent As Integer = (b(0) >> 3) And &HF
                    Return CStr(Math.Round(0.01 * mantissa * 2 ^ exponent, 2)) & If(withUnit, " °C", "")
                Case Else
                    Throw New Exception("|x| fromDPT: Unknown DPT '" & dpt & "'. (e2011)")
            End Select
        End Function
    End Class
End Namespace
