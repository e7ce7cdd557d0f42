' Stand-in for WMI (System.Management): Mono throws NotImplementedException for every query.
' It answers the two queries that the licence check makes from this machine's own identity, read
' at run time: Win32_OperatingSystem's SerialNumber from the machine id, and Win32_Processor's
' Family, Revision and ProcessorType from /proc/cpuinfo. It makes no licence key.
Imports System.Collections
Imports System.Collections.Generic
Imports System.IO

Public Class ManagementObjectSearcher
    Implements IDisposable

    Private ReadOnly query As String

    Public Sub New(ByVal queryString As String)
        query = queryString
    End Sub

    Public Function [Get]() As ManagementObjectCollection
        Dim found As New List(Of ManagementObject)
        ' Only the query's last word is taken as the class, so the selected property list and any
        ' WHERE clause are ignored, unlike System.Management.
        Dim table As String = query.Substring(query.LastIndexOf(" ") + 1)
        If table = "Win32_OperatingSystem" Then
            Dim serial As String = If(File.Exists("/etc/machine-id"), File.ReadAllText("/etc/machine-id").Trim(), Environment.MachineName)
            found.Add(New ManagementObject(New Dictionary(Of String, Object) From {{"SerialNumber", serial}}))
        ElseIf table = "Win32_Processor" Then
            'one entry a physical processor, as WMI gives them
            Dim seen As New List(Of String)
            For Each block As String In File.ReadAllText("/proc/cpuinfo").Split(New String() {vbLf & vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim cpu As New Dictionary(Of String, String)
                For Each line As String In block.Split(CChar(vbLf))
                    If line.Contains(":") Then cpu(line.Substring(0, line.IndexOf(":")).Trim()) = line.Substring(line.IndexOf(":") + 1).Trim()
                Next
                Dim physical As String = If(cpu.ContainsKey("physical id"), cpu("physical id"), "0")
                If Not seen.Contains(physical) Then
                    seen.Add(physical)
                    found.Add(New ManagementObject(New Dictionary(Of String, Object) From {
                        {"Family", CUShort(Val(valueOf(cpu, "cpu family")))},
                        {"Revision", CUShort(Val(valueOf(cpu, "model")) * 256 + Val(valueOf(cpu, "stepping")))},
                        {"ProcessorType", CUShort(3)}}))
                End If
            Next
        Else
            ' An unknown class throws NotSupportedException here, where System.Management throws
            ' ManagementException.
            Throw New NotSupportedException("Invalid class " & table)
        End If
        Return New ManagementObjectCollection(found)
    End Function

    Private Shared Function valueOf(ByVal cpu As Dictionary(Of String, String), ByVal name As String) As String
        Return If(cpu.ContainsKey(name), cpu(name), "0")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class ManagementObjectCollection
    Implements IEnumerable

    Private ReadOnly items As List(Of ManagementObject)

    Friend Sub New(ByVal found As List(Of ManagementObject))
        items = found
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return items.GetEnumerator()
    End Function
End Class

Public Class ManagementObject
    Implements IDisposable

    Private ReadOnly properties As Dictionary(Of String, Object)

    Friend Sub New(ByVal values As Dictionary(Of String, Object))
        properties = values
    End Sub

    Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
        Get
            ' A property that is not stored throws KeyNotFoundException, unlike
            ' System.Management's ManagementException.
            Return properties(propertyName)
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
