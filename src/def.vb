Imports Syvoza.slConnect.defs

Public Module def
    Public gConfig As New cConfig
    Public gCxString As String
    Public Const ROOT_DIR = "Prod"
    Public Const MAG_INTERNET As Integer = 119, MAG_TEST As Integer = 160
    ''' <summary>
    ''' A mutable list starting with both constant store numbers.
    ''' </summary>
    Public magIgnoreList As New List(Of Integer) From {MAG_INTERNET, MAG_TEST}

    ''' <summary>
    ''' Sets only the gDBConfigMgr fields; gCxString is not rebuilt here.
    ''' </summary>
    Public Sub ResetCxInfo()
        'Remet les valeurs de connections par défaut sans récupérer depuis les infos enregistrées
        gDBConfigMgr.server = "dbserver.example"
        gDBConfigMgr.database = "dtShopDb0001"
        gDBConfigMgr.UserName = "InterfaceUser"
        gDBConfigMgr.Password = "<password>"
    End Sub

End Module
