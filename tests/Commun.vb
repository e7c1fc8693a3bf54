Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Threading
Imports EnterpriseDT.Net.Ftp
Imports Syvoza.slConnect

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Ce que fait le programme appelant avant d'appeler la bibliothèque, et les données des tests,
''' mises dans la base au travers du stand-in TDS.
''' </summary>
Public Module Commun

    Public ReadOnly Jour As New Date(2026, 3, 14)
    Public ReadOnly DossierFTP As String = "/home/sagesftp/upload"

    Public Sub Preparer()
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        gDBConfigMgr = New cDBConfigMgr
        def.gCxString = gDBConfigMgr.GetConnectionString()
        def.gConfig = New cConfig
        Syvoza.slCommun.gTVAMgr = New Syvoza.slCommun.cTVA
        SecureFTPConnection.LicenseCheckSkippedByTests = False
        Executer("TRUNCATE dbo.FournMag, dbo.Caisse, dbo.Ticket, dbo.TicketLigne, dbo.StatMag, dbo.StockMag, dbo.OptCompta, " +
                 "dbo.Paiement, dbo.LivraisonRetour, dbo.LigneLivr, dbo.Article, dbo.Model, dbo.SousCategorie, dbo.Categorie")
    End Sub

    ''' <summary>
    ''' Insère une ligne : les colonnes séparées par des virgules, les valeurs en paramètres.
    ''' </summary>
    Public Sub Inserer(table As String, colonnes As String, ParamArray valeurs As Object())
        Dim noms = Enumerable.Range(0, valeurs.Length).Select(Function(i) "@v" & i).ToArray()
        Executer(String.Format("INSERT INTO {0} ({1}) VALUES ({2})", table, colonnes, String.Join(", ", noms)), valeurs)
    End Sub

    Public Sub Executer(sql As String, ParamArray valeurs As Object())
        Using cx As New SqlConnection(def.gCxString), cmd As New SqlCommand(sql, cx)
            For i = 0 To valeurs.Length - 1
                cmd.Parameters.AddWithValue("@v" & i, valeurs(i))
            Next
            cx.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Temp(nom As String) As String
        Return Path.Combine(Path.GetTempPath(), nom)
    End Function

End Module
