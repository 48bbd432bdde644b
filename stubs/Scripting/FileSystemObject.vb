' Stand-in for Windows' Scripting.FileSystemObject (COM), reached by CreateObject through its
' ProgId: only Drives, each with DriveType, DriveLetter and SerialNumber. The serial number is
' computed from this machine's id and the volume's name, so it is stable here and differs elsewhere.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("Scripting.FileSystemObject")>
Public Class FileSystemObject
    Public ReadOnly Property Drives As List(Of Drive)
        Get
            Return DriveInfo.GetDrives.Select(Function(D) New Drive(D)).ToList
        End Get
    End Property
End Class

Public Class Drive
    ReadOnly Info As DriveInfo

    Friend Sub New(Volume As DriveInfo)
        Info = Volume
    End Sub

    ''' <summary>The Windows numbering: 0 unknown, 1 removable, 2 fixed, 3 network, 4 CD-ROM, 5 RAM disk.</summary>
    Public ReadOnly Property DriveType As Integer
        Get
            Return Math.Max(0, CInt(Info.DriveType) - 1)
        End Get
    End Property

    Public ReadOnly Property DriveLetter As String
        Get
            Return Info.Name.Substring(0, 1)
        End Get
    End Property

    Public ReadOnly Property SerialNumber As Integer
        Get
            Dim Machine As String = Environment.MachineName
            If File.Exists("/etc/machine-id") Then Machine = File.ReadAllText("/etc/machine-id").Trim
            Dim Hash As UInteger = 2166136261UI
            For Each C As Char In Machine & Info.Name
                Hash = CUInt((CULng(Hash Xor AscW(C)) * 16777619UL) And &HFFFFFFFFUL)
            Next
            Return CInt(Hash >> 1) Or 1
        End Get
    End Property
End Class
