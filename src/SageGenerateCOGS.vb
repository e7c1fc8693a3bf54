' Builds a daily cost-of-sales CSV from the Sage database and can upload it. GenerateCOGS takes
' the shops whose registers for the date have tickets, stops unless each has a StatMag row for
' that date, then writes one line per StatMag shop that also has an "anl" account number. The file
' goes to the temp folder and is sent by RenvoriaFTP.Upload when transferAfter is true, with
' result carrying the outcome message.
Imports System.Text
Imports System.IO
Imports InterfaceSage.def
Imports Syvoza.slCommun

Public Class SageGenerateCOGS

    Private ReadOnly _errorList As StringBuilder = New StringBuilder()
    Private _magList As Dictionary(Of Integer, String)

    Public Sub New()

        'créer un objet cTVA si besoin
        If gTVAMgr Is Nothing Then
            def.ResetCxInfo()
            gTVAMgr = New cTVA
        End If
    End Sub

    Public Function GenerateCOGS(ByRef result As String, genDate As Date, Optional transferAfter As Boolean = True) As Boolean

        Dim sBof = New StringBuilder()
        Using db As New dcCCSageDataContext(gCxString)

            'membres dans les mags
            Dim idMags = (From c In db.Caisse
                    Join lt In db.Ticket On c.id Equals lt.idCaisse
                    Where c.date = genDate.Date And Not (magIgnoreList.Contains(c.idMag))
                    Select c.idMag Distinct).ToList()

            'vérifier que les stats vente existent et sont validées
            Dim coutVentes = (From v In db.StatMag
                Where v.date = genDate.Date And Not (magIgnoreList.Contains(v.idmag))
                Select New With {.idmag = v.idmag, .totAchat = v.totAchat}).ToDictionary(Function(x) x.idmag, Function(y) y.totAchat)

            Dim magIntersect = idMags.Intersect(coutVentes.Keys)
            ' Both sides are distinct, so counts compare sets: tickets in shops 1, 2, 3 but stats
            ' only for 1 and 3 gives 2 against 3 and aborts with no file written.
            If magIntersect.Count() <> idMags.Count Then
                result = "Les stats vente de la journée n'ont pas toutes été validées. L'export ne peut pas s'effectuer"
                Return False
            End If

            Dim tiers = (From o In db.OptCompta
                        Where o.nomCompte = "anl"
                        Select New With {.idMag = o.idMag, .numCompte = o.numCompte}).ToDictionary(Function(x) x.idMag, Function(y) y.numCompte)
            ' Loops over stats rather than ticket shops, so a shop with stats but no tickets still
            ' gets a line, and shops without an "anl" account are silently skipped.
            For Each id In coutVentes.Keys

                'si le mag possède un numéro de tiers, générer une ligne, sinon passer
                If tiers.ContainsKey(id) Then

                    sBof.AppendLine(String.Format("{0:dd/MM/yyyy};Cout des ventes du {1:dd/MM/yyyy};{2};{3}", genDate, genDate, coutVentes.Item(id), tiers.Item(id)))
                End If

            Next
        End Using

        ' The header row is always written, so a day with no matching shops yields a header-only
        ' file.
        Dim final As String = String.Format("Date vente;Libelle;Montant;nom boutique" & vbCrLf & "{0}", sBof.ToString())
        Dim fileName As String = String.Format("{0}\SYVOZA_COGS_{1:yyyyMMdd}.csv", Path.GetTempPath(), genDate)
        ' Append is False, so regenerating the same date overwrites the earlier file.
        My.Computer.FileSystem.WriteAllText(fileName, final, False, System.Text.Encoding.Default)

        If transferAfter Then
            ' On failure result is not overwritten here, so it keeps whatever Upload left in it,
            ' and the local file remains.
            If RenvoriaFTP.Upload(fileName, "Cogs", result) Then
                result = String.Format("Le fichier {0} a été transféré", fileName)
            Else
                Return False
            End If
        Else
            result = String.Format("Le fichier {0} a été généré", fileName)
        End If
        Return True
    End Function
End Class
