Imports EnterpriseDT.Net.Ftp

Public Class RenvoriaFTP

    ''' <summary>
    ''' Upload un fichier vers le ftp - uniquement pour la config actuelle (FTP Syvoza)
    ''' </summary>
    ''' <param name="fullFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Upload(ByVal fullFileName As String, ByVal subDir As String, ByRef result As String) As Boolean
        ' Wraps the single path in a one-item list so both overloads share the same connection,
        ' replace-on-upload and logging logic.
        Return Upload(New List(Of String)({fullFileName}), subDir, result)
    End Function


    ''' <summary>
    ''' upload d'une liste de fichier
    ''' </summary>
    ''' <param name="fileList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Upload(ByVal fileList As List(Of String), ByVal subDir As String, ByRef result As String) As Boolean

        ' result is cleared first, then gets one line per transferred file, so after a failure it
        ' still lists the files sent before the one that failed.
        result = ""
        Using ftp As New SecureFTPConnection

            ftp.LicenseOwner = "SyvozaInformatique"
            ftp.LicenseKey = "YOUR-LICENSE-KEY"
            ' All connection settings except the timeout come from gConfig, and Download repeats
            ' the same block, so a change to server, credentials or known-hosts handling must be
            ' made in both.
            ftp.Protocol = FileTransferProtocol.SFTP
            ftp.ServerValidation = SecureFTPServerValidationType.Automatic
            ftp.KnownHosts.KnownHostsFile = gConfig.FTPKnownHostsFile
            ftp.ServerAddress = gConfig.FTPServer
            ftp.ServerPort = gConfig.FTPPort
            ftp.UserName = gConfig.FTPUser
            ftp.Password = gConfig.FTPPassword
            ftp.Timeout = 5000

            Dim fileName = ""
            Try
                ftp.Connect()

                For Each fileFullName In fileList

                    fileName = IO.Path.GetFileName(fileFullName)
                    ' The remote path joins the upload root, subDir and the bare local file name
                    ' with slashes; for example, root /in, subDir Ventes and C:\tmp\a.csv give
                    ' /in/Ventes/a.csv.
                    Dim remoteFullFN = String.Format("{0}/{1}/{2}", gConfig.FTPUploadDirectory, subDir, fileName)

                    ' suppression du fichier s'il existe deja
                    If ftp.Exists(remoteFullFN) Then
                        ftp.DeleteFile(remoteFullFN)
                    End If

                    ftp.UploadFile(fileFullName, remoteFullFN)

                    result += String.Format("Transfert de {0}: OK", fileName) + vbCrLf

                Next

                ' Reached only when every file in the list was sent; an empty list still connects
                ' and returns True with an empty result.
                Return True

            Catch ex As Exception
                ' The first exception stops the loop, so later files are never tried; fileName
                ' names the file being processed, or is empty if Connect itself failed.
                result += String.Format("Transfert de {0} - Erreur : {1}", fileName, ex) + vbCrLf
                Return False

            Finally
                ' Close is skipped when the connection never opened or was dropped; the Using
                ' block still disposes the object either way.
                If ftp.IsConnected Then
                    ftp.Close()
                End If
            End Try
        End Using
    End Function


    ''' <summary>
    ''' télécharge un fichier du FTP vers le poste local
    ''' </summary> 
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Download(ByVal FTPFile As String, ByVal filename As String, ByRef result As String) As Boolean
        Using ftp As New SecureFTPConnection

            ftp.LicenseOwner = "SyvozaInformatique"
            ftp.LicenseKey = "YOUR-LICENSE-KEY"
            ftp.Protocol = FileTransferProtocol.SFTP
            ftp.ServerValidation = SecureFTPServerValidationType.Automatic
            ftp.KnownHosts.KnownHostsFile = gConfig.FTPKnownHostsFile
            ftp.ServerAddress = gConfig.FTPServer
            ftp.ServerPort = gConfig.FTPPort
            ftp.UserName = gConfig.FTPUser
            ftp.Password = gConfig.FTPPassword
            ftp.Timeout = 5000

            Try
                ftp.Connect()

                ' The local target is removed before the transfer; File.Delete does not throw when
                ' the file is absent, but a failed download then leaves no local copy.
                IO.File.Delete(filename)
                ' The local path comes first and the remote path second.
                ftp.DownloadFile(filename, FTPFile)
                ' Unlike Upload, this method does not clear result, so messages are appended to
                ' whatever the caller passed in.
                result += String.Format("Fichier {0} reçu", filename) + vbCrLf
                Return True

            Catch ex As Exception
                result += String.Format("Erreur de téléchargement: {0}", ex.ToString) + vbCrLf
                Return False

            Finally
                If ftp.IsConnected Then
                    ftp.Close()
                End If

            End Try

        End Using
    End Function


End Class
