Imports System.Configuration

''' <summary>
''' Les paramètres FTP, lus dans les appSettings du programme appelant.
''' </summary>
Public Class cConfig
    Public Property FTPServer As String = ConfigurationManager.AppSettings("FTPServer")
    Public Property FTPPort As Integer = CInt(ConfigurationManager.AppSettings("FTPPort"))
    Public Property FTPUser As String = ConfigurationManager.AppSettings("FTPUser")
    Public Property FTPPassword As String = ConfigurationManager.AppSettings("FTPPassword")
    Public Property FTPUploadDirectory As String = ConfigurationManager.AppSettings("FTPUploadDirectory")
    ' le fichier known_hosts qui porte la clé publique du serveur
    Public Property FTPKnownHostsFile As String = ConfigurationManager.AppSettings("FTPKnownHostsFile")
End Class
