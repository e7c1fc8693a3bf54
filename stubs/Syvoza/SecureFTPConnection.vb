' Stand-in for EnterpriseDT.Net.Ftp (edtFTPnet/PRO), the commercial secure FTP component, which is
' not served: SecureFTPConnection with the members that RenvoriaFTP uses, handing the SFTP transfer
' on to SSH.NET. The component's licence check stays in force: no key is valid here, and only a
' test's own call may let a connection past it (LicenseCheckSkippedByTests).
Imports System.IO
Imports Renci.SshNet

Namespace EnterpriseDT.Net.Ftp

    Public Enum FileTransferProtocol
        SFTP
    End Enum

    Public Enum SecureFTPServerValidationType
        None
    End Enum

    Public Class SecureFTPConnection
        Implements IDisposable

        ''' <summary>
        ''' Set by the tests alone, never by a program, a setting or a script.
        ''' </summary>
        Public Shared LicenseCheckSkippedByTests As Boolean

        Private _client As SftpClient

        Public Property LicenseOwner As String
        Public Property LicenseKey As String
        Public Property Protocol As FileTransferProtocol
        Public Property ServerValidation As SecureFTPServerValidationType
        Public Property ServerAddress As String
        Public Property ServerPort As Integer
        Public Property UserName As String
        Public Property Password As String
        Public Property Timeout As Integer

        Public Sub Connect()
            ' no key was made for this stand-in, so none is valid
            If Not LicenseCheckSkippedByTests Then
                Throw New InvalidOperationException(String.Format("License refused: the license key of '{0}' is not valid", LicenseOwner))
            End If
            _client = New SftpClient(ServerAddress, ServerPort, UserName, Password)
            _client.ConnectionInfo.Timeout = TimeSpan.FromMilliseconds(Timeout)
            _client.Connect()
        End Sub

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return _client IsNot Nothing AndAlso _client.IsConnected
            End Get
        End Property

        Public Function Exists(remoteFile As String) As Boolean
            Return _client.Exists(remoteFile)
        End Function

        Public Sub DeleteFile(remoteFile As String)
            _client.DeleteFile(remoteFile)
        End Sub

        Public Sub UploadFile(localPath As String, remoteFile As String)
            Using fs = File.OpenRead(localPath)
                _client.UploadFile(fs, remoteFile)
            End Using
        End Sub

        Public Sub DownloadFile(localPath As String, remoteFile As String)
            Using fs = File.Create(localPath)
                _client.DownloadFile(remoteFile, fs)
            End Using
        End Sub

        Public Sub Close()
            _client.Disconnect()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _client IsNot Nothing Then
                _client.Dispose()
            End If
        End Sub
    End Class

End Namespace
