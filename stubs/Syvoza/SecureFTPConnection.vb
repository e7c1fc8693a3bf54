' Stand-in for EnterpriseDT.Net.Ftp (edtFTPnet/PRO), the commercial secure FTP component, which is
' not served: SecureFTPConnection with the members that RenvoriaFTP uses, handing the SFTP transfer
' on to SSH.NET; with ServerValidation Automatic the server's host key must stand in the known_hosts
' file of KnownHosts. The component's licence check stays in force: no key is valid here, and only a
' test's own call may let a connection past it (LicenseCheckSkippedByTests).
Imports System.IO
Imports Renci.SshNet

Namespace EnterpriseDT.Net.Ftp

    Public Enum FileTransferProtocol
        SFTP
    End Enum

    Public Enum SecureFTPServerValidationType
        None
        Automatic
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
        Public ReadOnly Property KnownHosts As New Ssh.KnownHostsManager

        Public Sub Connect()
            ' no key was made for this stand-in, so none is valid
            If Not LicenseCheckSkippedByTests Then
                Throw New InvalidOperationException(String.Format("License refused: the license key of '{0}' is not valid", LicenseOwner))
            End If
            _client = New SftpClient(ServerAddress, ServerPort, UserName, Password)
            _client.ConnectionInfo.Timeout = TimeSpan.FromMilliseconds(Timeout)
            If ServerValidation = SecureFTPServerValidationType.Automatic Then
                Dim keys = KnownHosts.GetKeys(ServerAddress, ServerPort)
                AddHandler _client.HostKeyReceived, Sub(s, e) e.CanTrust = keys.Contains(e.HostKeyName & " " & Convert.ToBase64String(e.HostKey))
            End If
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

Namespace EnterpriseDT.Net.Ftp.Ssh

    Public Class KnownHostsManager

        ''' <summary>
        ''' An OpenSSH known_hosts file: a line a key, "names type base64", the names separated by
        ''' commas, a host on another port than 22 written "[host]:port".
        ''' </summary>
        Public Property KnownHostsFile As String

        ''' <summary>
        ''' The keys ("type base64") that the file holds for the host.
        ''' </summary>
        Public Function GetKeys(host As String, port As Integer) As List(Of String)
            Dim name = If(port = 22, host, String.Format("[{0}]:{1}", host, port))
            Return (From l In File.ReadAllLines(KnownHostsFile)
                    Let f = l.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                    Where f.Length >= 3 AndAlso f(0).Split(","c).Contains(name)
                    Select f(1) & " " & f(2)).ToList()
        End Function

    End Class

End Namespace
