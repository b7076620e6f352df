' Stand-in for System.Management (WMI, a Windows host service), which Mono does not implement.
' Only what FileFinder calls: ManagementClass("Win32_LogicalDisk").GetInstances() gives one
' ManagementObject per drive, DeviceID its root folder and DriveType the Win32 number (3 is a
' local disk). The drives are the folders named in LOCAL_DRIVES (separated by
' Path.PathSeparator), each a local disk; without it, the machine's own drives.
Imports System.Collections.Generic
Imports System.IO

Namespace System.Management

    Public Class ManagementClass
        Public Sub New(ByVal path As String)
        End Sub

        Public Function GetInstances() As List(Of ManagementObject)
            Dim drives As New List(Of ManagementObject)
            Dim named As String = Environment.GetEnvironmentVariable("LOCAL_DRIVES")
            If String.IsNullOrEmpty(named) Then
                ' System.IO.DriveType numbers its kinds as Win32_LogicalDisk does.
                For Each drive As DriveInfo In DriveInfo.GetDrives()
                    drives.Add(New ManagementObject(drive.Name, CUInt(drive.DriveType)))
                Next
            Else
                For Each folder As String In named.Split(Path.PathSeparator)
                    drives.Add(New ManagementObject(folder, 3UI))
                Next
            End If
            Return drives
        End Function
    End Class

    Public Class ManagementObject
        Friend Properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal deviceId As String, ByVal driveType As UInteger)
            Properties("DeviceID") = deviceId
            Properties("DriveType") = driveType
        End Sub

        Public Function GetPropertyValue(ByVal propertyName As String) As Object
            Return Properties(propertyName)
        End Function
    End Class

End Namespace
