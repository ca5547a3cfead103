' Stand-in for WMI (System.Management): Mono's System.Management throws NotImplementedException.
' Answers the three classes the program queries from this machine: Win32_DiskDrive and
' Win32_PhysicalMedia from the block devices in /sys/block, Win32_OperatingSystem from
' /etc/os-release and the kernel version.
Imports System.Collections
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions

Namespace System.Management

    Public Class ManagementObject
        Private ReadOnly _values As Dictionary(Of String, Object)

        Friend Sub New(values As Dictionary(Of String, Object))
            _values = New Dictionary(Of String, Object)(values, StringComparer.OrdinalIgnoreCase)
        End Sub

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Dim value As Object = Nothing
                If _values.TryGetValue(propertyName, value) Then Return value
                Throw New ManagementException("Not found")
            End Get
        End Property
    End Class

    Public Class ManagementException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ManagementObjectCollection
        Implements IEnumerable

        Private ReadOnly _objects As List(Of ManagementObject)

        Friend Sub New(objects As List(Of ManagementObject))
            _objects = objects
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _objects.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _objects.GetEnumerator()
        End Function
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly _query As String

        Public Sub New(queryString As String)
            _query = queryString
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            ' Only the class after FROM and at most one trailing WHERE name = value test are read,
            ' and the selected property list is ignored. Every row therefore carries all of its
            ' properties here, whereas real WMI returns only the properties named in SELECT.
            Dim m = Regex.Match(_query, "FROM\s+(\w+)(?:\s+WHERE\s+(\w+)\s*=\s*'?([^']*?)'?\s*)?$", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New ManagementException("Invalid query")
            Dim rows As List(Of Dictionary(Of String, Object))
            Select Case m.Groups(1).Value.ToLowerInvariant()
                Case "win32_diskdrive"
                    ' These rows carry only Index, DeviceID and Model, so reading any other
                    ' Win32_DiskDrive property throws ManagementException here, whereas real WMI
                    ' returns it.
                    rows = Disks().Select(Function(d, i) New Dictionary(Of String, Object) From {
                        {"Index", CUInt(i)}, {"DeviceID", "\\.\PHYSICALDRIVE" & i}, {"Model", d.Item1}}).ToList()
                Case "win32_physicalmedia"
                    rows = Disks().Select(Function(d, i) New Dictionary(Of String, Object) From {
                        {"Tag", "\\.\PHYSICALDRIVE" & i}, {"SerialNumber", d.Item2}}).ToList()
                Case "win32_operatingsystem"
                    rows = New List(Of Dictionary(Of String, Object)) From {
                        New Dictionary(Of String, Object) From {{"Caption", OsName()}, {"Version", Environment.OSVersion.Version.ToString()}}}
                Case Else
                    Throw New ManagementException("Invalid class")
            End Select
            If m.Groups(2).Success Then
                rows = rows.Where(Function(r) r.ContainsKey(m.Groups(2).Value) AndAlso
                    String.Equals(Convert.ToString(r(m.Groups(2).Value)), m.Groups(3).Value, StringComparison.OrdinalIgnoreCase)).ToList()
            End If
            Return New ManagementObjectCollection(rows.Select(Function(r) New ManagementObject(r)).ToList())
        End Function

        ' (device name, serial number) of each whole disk, in name order.
        Private Shared Function Disks() As List(Of Tuple(Of String, String))
            Dim result As New List(Of Tuple(Of String, String))
            If Not Directory.Exists("/sys/block") Then Return result
            For Each folder In Directory.GetDirectories("/sys/block").OrderBy(Function(d) d, StringComparer.Ordinal)
                Dim name = Path.GetFileName(folder)
                If Regex.IsMatch(name, "^(loop|ram|zram|dm-|sr|md)") Then Continue For
                Dim serial = ""
                For Each f In {"serial", "device/serial", "device/wwid"}
                    Dim p = Path.Combine(folder, f)
                    If File.Exists(p) Then serial = File.ReadAllText(p).Trim()
                    If serial <> "" Then Exit For
                Next
                result.Add(Tuple.Create(name, serial))
            Next
            Return result
        End Function

        Private Shared Function OsName() As String
            If File.Exists("/etc/os-release") Then
                For Each line In File.ReadAllLines("/etc/os-release")
                    If line.StartsWith("PRETTY_NAME=") Then Return line.Substring(12).Trim(""""c)
                Next
            End If
            Return Environment.OSVersion.VersionString
        End Function
    End Class

End Namespace
