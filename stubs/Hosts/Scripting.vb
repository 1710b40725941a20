' Stand-in for the Windows Script Runtime (Scripting.FileSystemObject, a COM server not to be
' had here): GetDrive and the serial number of the file system that holds a path, which here
' is the device number of that file system.
Namespace Scripting

    Public Interface IDrive
        ReadOnly Property SerialNumber As Integer
    End Interface

    Public Interface FileSystemObject
        Function GetDrive(ByVal path As String) As IDrive
    End Interface

    Public Class FileSystemObjectClass
        Implements FileSystemObject

        Private Declare Function stat Lib "libc" (ByVal path As String, ByVal buffer As Byte()) As Integer

        Public Function GetDrive(ByVal path As String) As IDrive Implements FileSystemObject.GetDrive
            ' struct stat begins with st_dev, the device of the file system holding the path.
            Dim buffer(255) As Byte
            If stat(path, buffer) <> 0 Then Throw New IO.DriveNotFoundException(path)
            Return New Drive(BitConverter.ToInt32(buffer, 0))
        End Function

        Private Class Drive
            Implements IDrive
            Private ReadOnly m_Serial As Integer
            Public Sub New(ByVal serial As Integer)
                m_Serial = serial
            End Sub
            Public ReadOnly Property SerialNumber As Integer Implements IDrive.SerialNumber
                Get
                    Return m_Serial
                End Get
            End Property
        End Class
    End Class

End Namespace
