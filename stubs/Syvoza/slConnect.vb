' Stand-in for Syvoza.slConnect, the back-office program's connection library, which is not
' available here: only the connection settings that InterfaceSage and the other stand-ins use.
Imports System.Configuration
Imports System.Data.SqlClient

Namespace Syvoza.slConnect

    Public Class cDBConfigMgr
        Public server As String
        Public database As String
        Public UserName As String
        Public Password As String

        ''' <summary>
        ''' Starts from the calling program's saved settings (appSettings of its .config).
        ''' </summary>
        Public Sub New()
            server = ConfigurationManager.AppSettings("DBServer")
            database = ConfigurationManager.AppSettings("DBDatabase")
            UserName = ConfigurationManager.AppSettings("DBUser")
            Password = ConfigurationManager.AppSettings("DBPassword")
        End Sub

        Public Function GetConnectionString() As String
            Return New SqlConnectionStringBuilder With {.DataSource = server, .InitialCatalog = database,
                .UserID = UserName, .Password = Password}.ConnectionString
        End Function
    End Class

    Public Module defs
        Public gDBConfigMgr As New cDBConfigMgr
    End Module

End Namespace
