' Writes a CSV summary of one delivery (idBL): one row per article category with its total
' quantity and its value, the sum of quantite times prixAchat. Each row repeats the delivery's
' number, date and supplier name.
Imports System.IO
Imports System.Linq
Imports System.Text


Public Class SageGeneratePackingList

	Public Sub GeneratePackingList(idBL As Integer, saveDirectory As String)
		Using db = New Syvoza.slBons.dcBonsDataContext(def.gCxString)
			' First throws when no delivery has the id idBL, so the file is never created in that
			' case.
			Dim entete = (From l In db.LivraisonRetours Where l.id = idBL Select New With {.numero = l.numero, .dateLivr = l.dateLivr, .raison_sociale = l.LivrFourn.raison_sociale}).First()
			Dim catList = (From li In db.LigneLivrs Where li.idLivr = idBL
						  Group By nom = li.Article.Model.SousCategorie.Categorie.nom Into qtt = Sum(li.quantite), valo = Sum(li.quantite * li.prixAchat))
			' When numero is empty, the id is used in the file name, so idBL 42 gives BL_42.csv.
			Dim num = IIf(String.IsNullOrEmpty(entete.numero), CStr(idBL), entete.numero)
			Dim filePath = String.Format("{0}\BL_{1}.csv", saveDirectory, num)
			Using sw = New StreamWriter(filePath, False, Encoding.UTF8)
				sw.WriteLine("Numéro;Date;Fournisseur;Catégorie;Quantité;Valorisation")
				Dim enteteFacture = String.Format("{0};{1:d};{2}", entete.numero, entete.dateLivr, entete.raison_sociale)
				For Each f In catList
					sw.WriteLine(String.Format("{0};{1};{2};{3:f2}", enteteFacture, f.nom, f.qtt, f.valo))
				Next
			End Using

		End Using
	End Sub
End Class
