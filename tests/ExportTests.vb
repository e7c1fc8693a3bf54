' Exercises the Sage export classes against rows inserted directly into the database. Each test
' first calls Preparer, which sets the invariant culture, rebuilds the global configuration and
' truncates the tables. It then seeds stores, tills, tickets, account mappings and payments
' through the private helpers before calling a generator. Generators return a Boolean and fill a
' ByRef message, and the CSV they write under the temp folder is read back and compared line by
' line. With False as the third argument the expected message says the file was generated, whereas
' FtpTests omits that argument and expects it to be transferred.
Imports Syvoza.slBons

Public Class ExportTests

    Private Const LYON As Integer = 1

    ''' <summary>
    ''' Un magasin CC avec ses comptes, une caisse du jour et un ticket de 120 TTC (100 HT).
    ''' </summary>
    Private Sub MagasinAvecCaisse(idMag As Integer, idCaisse As Integer, cloturee As Boolean)
        ' FournMag type 1 marks the row as a store. The ticket reuses the till id as its own id,
        ' so each till gets exactly one ticket, and its single line of 60 × 2 gives the 120 TTC.
        Inserer("dbo.FournMag", "id, type, raison_sociale", idMag, 1, "Mag" & idMag)
        Inserer("dbo.Caisse", "id, idMag, date, closed, remiseEspecesBanque", idCaisse, idMag, Jour, cloturee, 40D)
        Inserer("dbo.Ticket", "id, idCaisse, montant", idCaisse, idCaisse, 120D)
        Inserer("dbo.TicketLigne", "idTicket, pVente, quantite, TVA", idCaisse, 60D, 2D, 20D)
    End Sub

    ''' <summary>
    ''' Arguments are read as name/number pairs; an odd count makes nomNum(i + 1) throw
    ''' IndexOutOfRangeException.
    ''' </summary>
    Private Sub Comptes(idMag As Integer, ParamArray nomNum As String())
        For i = 0 To nomNum.Length - 1 Step 2
            Inserer("dbo.OptCompta", "idMag, nomCompte, numCompte", idMag, nomNum(i), nomNum(i + 1))
        Next
    End Sub

    Private Sub Paiement(mode As String, montant As Decimal, Optional typeCB As String = "", Optional ref As String = "")
        ' Every payment is attached to till 10, which the first test creates for LYON.
        Inserer("dbo.Paiement", "idCaisse, mode, typeCB, ref, montant", 10, mode, typeCB, ref, montant)
    End Sub

    <Fact>
    Public Sub GenerateCA_ecrit_les_lignes_des_caisses_cloturees_des_magasins_CC()
        Preparer()
        MagasinAvecCaisse(LYON, 10, True)
        ' MAG_INTERNET gets a closed till and its own mapping, yet the expected file holds only
        ' Mag1 rows.
        MagasinAvecCaisse(def.MAG_INTERNET, 11, True)
        Comptes(LYON, "jnl", "VT", "anl", "A01", "ca", "706000", "caht", "707000", "tva", "445710", "esp", "530000",
                "dep", "625000", "ch", "511CH", "di", "511DI", "cb", "511CB", "av", "419AV", "ac", "419AC", "bq", "512000")
        Comptes(def.MAG_INTERNET, "jnl", "VT", "ca", "706119")
        Paiement("esp", 40D)
        Paiement("cb", 50D, "cb")
        Paiement("chq", 20D)
        Paiement("chqdiff", 10D)
        Paiement("dep", 3D)
        ' The expected file has a 3.00 row for dep but nothing for dep99.
        Paiement("dep99", 2D)
        ' Only the AV1 emitted credit note (credit 30.00) and the AC1 used deposit (debit 25.00)
        ' show up; the AC9 and AV7 payments produce no rows.
        Paiement("emis", -30D, ref:="AV1")
        Paiement("emis", 15D, ref:="AC9")
        Paiement("util", 25D, ref:="AC1")
        Paiement("util", -8D, ref:="AV7")

        Dim result = ""
        Assert.True(New SageGenerateCA().GenerateCA(result, Jour, False), result)

        ' avoirs émis 30, acomptes utilisés 25 : CA 120 - 5, HT 100 - 5 / 1,2 ; puis les remises en banque
        Dim fichier = Temp("SYVOZA_VTES_20260314.csv")
        Assert.Equal("Le fichier " & Path.GetTempPath() & "\SYVOZA_VTES_20260314.csv a été généré", result)
        ' TVA 19.17 is 115.00 − 95.83. Payment rows follow as debits, and each of esp, ch, di and
        ' cb is then moved to bank account 512000 as a credit/debit pair of the same amount.
        Assert.Equal({"Code journal;Date vente;Vide;Compte;Libelle;Debit;Credit;Ref Avoir;Code boutique;Code auxiliaire;Code analytique",
                      "VT;14/03/2026;;706000;ca Mag1;;115.00;;1;;A01",
                      "VT;14/03/2026;;707000;caht Mag1;;95.83;;1;;A01",
                      "VT;14/03/2026;;445710;tva Mag1;;19.17;;1;;A01",
                      "VT;14/03/2026;;530000;esp Mag1;40.00;;;1;;A01",
                      "VT;14/03/2026;;625000;dep Mag1;3.00;;;1;;A01",
                      "VT;14/03/2026;;511CH;ch Mag1;20.00;;;1;;A01",
                      "VT;14/03/2026;;511DI;di Mag1;10.00;;;1;;A01",
                      "VT;14/03/2026;;511CB;cb Mag1;50.00;;;1;;A01",
                      "VT;14/03/2026;;419AV;av Mag1;;30.00;AV1;1;;A01",
                      "VT;14/03/2026;;419AC;ac Mag1;25.00;;AC1;1;;A01",
                      "VT;14/03/2026;;530000;esp Mag1;;40.00;;1;;A01", "VT;14/03/2026;;512000;bq Mag1;40.00;;;1;;A01",
                      "VT;14/03/2026;;511CH;ch Mag1;;20.00;;1;;A01", "VT;14/03/2026;;512000;bq Mag1;20.00;;;1;;A01",
                      "VT;14/03/2026;;511DI;di Mag1;;10.00;;1;;A01", "VT;14/03/2026;;512000;bq Mag1;10.00;;;1;;A01",
                      "VT;14/03/2026;;511CB;cb Mag1;;50.00;;1;;A01", "VT;14/03/2026;;512000;bq Mag1;50.00;;;1;;A01"}, File.ReadAllLines(fichier))
    End Sub

    <Fact>
    Public Sub GenerateCA_refuse_une_caisse_non_cloturee_et_signale_un_jour_sans_caisse()
        Preparer()
        Dim result = ""
        ' With no till for the day the call succeeds and only reports that there is nothing to
        ' export.
        Assert.True(New SageGenerateCA().GenerateCA(result, Jour, False))
        Assert.Equal("Aucune information à exporter", result)

        MagasinAvecCaisse(LYON, 10, False)
        ' An open till makes the whole export fail; the message names the store by raison_sociale
        ' and gives the date as dd/MM/yyyy.
        Assert.False(New SageGenerateCA().GenerateCA(result, Jour, False))
        Assert.Contains("La caisse du 14/03/2026 pour le magasin Mag1 n'est pas clôturée. Export non effectué", result)
    End Sub

    <Fact>
    Public Sub Les_lignes_comptables_vont_au_credit_ou_au_debit_selon_le_compte_et_le_signe()
        Preparer()
        Comptes(LYON, "jnl", "VT", "ca", "706000", "esp", "530000")
        Dim opt As New cOptComptaCC(Jour, LYON, "Lyon")

        ' Sign picks the column: a positive ca amount goes to credit, a negative one to debit,
        ' both written as absolute values with two decimals. The label is the account name plus
        ' the store name given to the constructor, and the last field is empty because no anl
        ' account is mapped.
        Assert.Equal("VT;14/03/2026;;706000;ca Lyon;;10.50;;1;;", opt.GetLigneComptableVente("ca", 10.5))
        Assert.Equal("VT;14/03/2026;;706000;ca Lyon;10.50;;;1;;", opt.GetLigneComptableVente("ca", -10.5))
        ' esp runs the opposite way from ca: −3 lands in credit.
        Assert.Equal("VT;14/03/2026;;530000;esp Lyon;;3.00;;1;;", opt.GetLigneComptableVente("esp", -3))
        ' A zero amount and an account with no mapping (cb) both give an empty string instead of a
        ' line.
        Assert.Equal("", opt.GetLigneComptableVente("esp", 0))
        Assert.Equal("", opt.GetLigneComptableVente("cb", 5))
        ' With no av or ac account mapped, an emitted credit note yields no lines either.
        Assert.Equal("", opt.GetLignesAvAc(New Dictionary(Of String, Decimal) From {{"AV1", -4D}}, New Dictionary(Of String, Decimal)))
    End Sub

    <Fact>
    Public Sub GenerateCOGS_ecrit_le_cout_des_ventes_et_refuse_des_stats_manquantes()
        Preparer()
        MagasinAvecCaisse(LYON, 10, True)
        Comptes(LYON, "anl", "A01")
        Dim result = ""
        ' A closed till with no StatMag row for the day is refused.
        Assert.False(New SageGenerateCOGS().GenerateCOGS(result, Jour, False))
        Assert.Equal("Les stats vente de la journée n'ont pas toutes été validées. L'export ne peut pas s'effectuer", result)

        Inserer("dbo.StatMag", "idmag, date, totAchat", LYON, Jour, 321.5D)
        Assert.True(New SageGenerateCOGS().GenerateCOGS(result, Jour, False), result)
        ' The single row's totAchat becomes the amount, and the analytic code A01 fills the nom
        ' boutique column.
        Assert.Equal({"Date vente;Libelle;Montant;nom boutique", "14/03/2026;Cout des ventes du 14/03/2026;321.50;A01"},
                     File.ReadAllLines(Temp("SYVOZA_COGS_20260314.csv")))
    End Sub

    <Fact>
    Public Sub GeneratePMP_exporte_le_prix_moyen_des_articles_du_magasin_119()
        Preparer()
        Dim result = ""
        Assert.True(New SageGeneratePMP().GeneratePMP(result, Jour, False))
        Assert.Equal("Aucune information à exporter", result)

        ' Only store 119 is exported, and the article with id 0 is left out as well, so 5;12.30 is
        ' the sole data row.
        Inserer("dbo.StockMag", "idArt, idMag, prixAchatMoy", 5L, 119, 12.3D)
        Inserer("dbo.StockMag", "idArt, idMag, prixAchatMoy", 0L, 119, 8D)
        Inserer("dbo.StockMag", "idArt, idMag, prixAchatMoy", 6L, LYON, 9D)
        Assert.True(New SageGeneratePMP().GeneratePMP(result, Jour, False), result)
        Assert.Equal({"Code;PAM", "5;12.30"}, File.ReadAllLines(Temp("SYVOZA_PMP_20260314.csv")))
    End Sub

    <Fact>
    Public Sub GeneratePackingList_somme_les_lignes_par_categorie()
        Preparer()
        Inserer("dbo.FournMag", "id, type, raison_sociale", 7, 0, "Fournisseur SA")
        Inserer("dbo.LivraisonRetour", "id, numero, dateLivr, idFourn", 3, "BL26-1", Jour, 7)
        Inserer("dbo.LivraisonRetour", "id, dateLivr, idFourn", 4, Jour, 7)
        ' Category, sub-category, model and article share one id per category, so each article
        ' resolves to its category through that chain.
        For Each cat In {"Pulls", "Jupes"}
            Dim id = If(cat = "Pulls", 1, 2)
            Inserer("dbo.Categorie", "id, nom", id, cat)
            Inserer("dbo.SousCategorie", "id, idCategorie", id, id)
            Inserer("dbo.Model", "id, idSousCategorie", id, id)
            Inserer("dbo.Article", "id, idMod", CLng(id), id)
        Next
        ' Pulls in delivery 3: 2 × 10.5 + 1 × 4 = 25.00 for quantity 3; Jupes: 3 × 7.25 = 21.75.
        Inserer("dbo.LigneLivr", "idLivr, idArt, quantite, prixAchat", 3, 1L, 2D, 10.5D)
        Inserer("dbo.LigneLivr", "idLivr, idArt, quantite, prixAchat", 3, 1L, 1D, 4D)
        Inserer("dbo.LigneLivr", "idLivr, idArt, quantite, prixAchat", 3, 2L, 3D, 7.25D)
        Inserer("dbo.LigneLivr", "idLivr, idArt, quantite, prixAchat", 4, 2L, 1D, 7.25D)
        Dim dossier = Directory.CreateDirectory(Temp("bl")).FullName

        Dim packing As New SageGeneratePackingList
        packing.GeneratePackingList(3, dossier)
        packing.GeneratePackingList(4, dossier)

        ' Delivery 3 has a numero, so its file is named after it.
        Dim lignes = File.ReadAllLines(Path.Combine(dossier, "BL_BL26-1.csv"))
        Assert.Equal("Numéro;Date;Fournisseur;Catégorie;Quantité;Valorisation", lignes(0))
        ' Row order isn't asserted, hence the sort. The date is MM/dd/yyyy here under the
        ' invariant culture Preparer sets, unlike the dd/MM/yyyy in the Sage exports.
        Assert.Equal({"BL26-1;03/14/2026;Fournisseur SA;Jupes;3.00;21.75", "BL26-1;03/14/2026;Fournisseur SA;Pulls;3.00;25.00"},
                     lignes.Skip(1).OrderBy(Function(l) l))
        ' Delivery 4 has no numero: the file name falls back to the id and the first column is
        ' empty.
        Assert.Equal(";03/14/2026;Fournisseur SA;Jupes;1.00;7.25", File.ReadAllLines(Path.Combine(dossier, "BL_4.csv"))(1))
        ' An unknown delivery id throws InvalidOperationException rather than writing a file.
        Assert.Throws(Of InvalidOperationException)(Sub() packing.GeneratePackingList(99, dossier))
    End Sub

End Class
