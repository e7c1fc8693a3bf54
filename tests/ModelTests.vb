Imports System.Data.Linq
Imports Syvoza.slConnect
Imports Syvoza.slCommun

Public Class ModelTests

    <Fact>
    Public Sub Les_associations_gardent_cles_et_collections_en_phase()
        Dim ticket As New Ticket With {.id = 5}
        Dim ligne As New TicketLigne
        ' Adding the line to the ticket's collection also sets the line's Ticket reference and
        ' copies the ticket id 5 into idTicket.
        ticket.TicketLigne.Add(ligne)
        Assert.Same(ticket, ligne.Ticket)
        Assert.Equal(5, ligne.idTicket)
        ' Once the Ticket reference is set, assigning the foreign key directly throws instead of
        ' moving the line to ticket 9.
        Assert.Throws(Of ForeignKeyReferenceAlreadyHasValueException)(Sub() ligne.idTicket = 9)

        Dim mag As New FournMag With {.id = 3}
        ' Setting the reference from the other side adds the register to the store's collection
        ' and copies id 3.
        Dim caisse As New Caisse With {.FournMag = mag}
        Assert.Contains(caisse, mag.Caisse)
        Assert.Equal(3, caisse.idMag)
        ' Removing from the collection clears the reference as well.
        mag.Caisse.Remove(caisse)
        Assert.Null(caisse.FournMag)

        Dim article As New Article With {.id = 8}
        Dim stat As New StatAchat
        article.StatAchat.Add(stat)
        ' idArt is compared as a Long, so the literal must be 8L for Assert.Equal to match.
        Assert.Equal(8L, stat.idArt)
    End Sub

    <Fact>
    Public Sub Sans_gestionnaire_de_TVA_les_constructeurs_remettent_la_connexion_par_defaut()
        Preparer()
        Try
            For Each creer In New Func(Of Object)() {Function() New SageGenerateCA, Function() New SageGenerateCOGS, Function() New SageGenerateSTOCKSFM}
                ' With gTVAMgr cleared, each constructor is expected to create a manager and
                ' replace the server with the default connection values.
                gTVAMgr = Nothing
                gDBConfigMgr.server = "127.0.0.1,14330"
                creer()
                Assert.NotNull(gTVAMgr)
                Assert.Equal({"dbserver.example", "dtShopDb0001", "InterfaceUser", "<password>"},
                             {gDBConfigMgr.server, gDBConfigMgr.database, gDBConfigMgr.UserName, gDBConfigMgr.Password})
                ' On the second call gTVAMgr is already set, so the server value must stay as set.
                gDBConfigMgr.server = "127.0.0.1,14330"
                creer()
                Assert.Equal("127.0.0.1,14330", gDBConfigMgr.server)
            Next
        Finally
            ' Preparer runs again here so it still runs when an assertion fails.
            Preparer()
        End Try
    End Sub

End Class
