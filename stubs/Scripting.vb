' Stand-in for the Windows Scripting Runtime (scrrun.dll, COM), which does not exist off Windows.
' Only the members that zenvozoAttiv.verifAttiv calls: the drive of a path and its serial number.
Imports System.IO
Imports System.Text

Namespace Global.Scripting

    Public Class FileSystemObject
        ''' <summary>
        ''' The drive of a path is its root, "/" here.
        ''' </summary>
        Public Function GetDriveName(ByVal path As String) As String
            Return IO.Path.GetPathRoot(IO.Path.GetFullPath(path))
        End Function

        Public Function GetDrive(ByVal driveSpec As String) As Drive
            Return New Drive(driveSpec)
        End Function
    End Class

    Public Class Drive
        Private ReadOnly mRoot As String

        Friend Sub New(ByVal root As String)
            mRoot = root
        End Sub

        ''' <summary>
        ''' Identifies the volume on this machine and stays the same from run to run: a 31-bit FNV-1a
        ''' hash of the machine id and the device that holds the drive's root, from /proc/self/mountinfo.
        ''' </summary>
        Public ReadOnly Property SerialNumber As Integer
            Get
                Dim id As String = Environment.MachineName
                For Each f As String In {"/etc/machine-id", "/var/lib/dbus/machine-id"}
                    If File.Exists(f) Then
                        id = File.ReadAllText(f).Trim()
                        Exit For
                    End If
                Next
                If File.Exists("/proc/self/mountinfo") Then
                    For Each riga As String In File.ReadAllLines("/proc/self/mountinfo")
                        ' Fields: mount ID, parent ID, major:minor, root, mount point, ...
                        Dim campi() As String = riga.Split(" "c)
                        If campi.Length > 4 AndAlso campi(4) = mRoot Then
                            id &= "|" & campi(2)
                            Exit For
                        End If
                    Next
                End If
                Dim h As UInteger = 2166136261UI
                For Each b As Byte In Encoding.UTF8.GetBytes(id)
                    h = CUInt((CULng(h Xor b) * 16777619UL) And &HFFFFFFFFUL)
                Next
                Return CInt(h And &H7FFFFFFFUI)
            End Get
        End Property
    End Class

End Namespace
