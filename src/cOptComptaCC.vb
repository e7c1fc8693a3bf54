''' <summary>
''' Les comptes d'un magasin (OptCompta : nomCompte -> numCompte) et les lignes comptables de ses
''' ventes, dans les colonnes du fichier des ventes.
''' </summary>
Public Class cOptComptaCC

    ' comptes portés au crédit ; les règlements et les dépenses vont au débit
    Private Shared ReadOnly comptesCredit As String() = {"ca", "caht", "tva"}

    Private ReadOnly _dateCaisse As Date
    Private ReadOnly _idMag As Integer
    Private ReadOnly _magName As String
    Private ReadOnly _comptes As Dictionary(Of String, String)

    Public Sub New(dateCaisse As Date, idMag As Integer, magName As String)
        _dateCaisse = dateCaisse
        _idMag = idMag
        _magName = magName
        Using db As New dcCCSageDataContext(gCxString)
            _comptes = (From o In db.OptCompta
                        Where o.idMag = idMag).ToDictionary(Function(x) x.nomCompte, Function(y) y.numCompte)
        End Using
    End Sub

    ''' <summary>
    ''' La ligne du compte nommé key, ou "" si le magasin n'a pas ce compte ou si le montant est nul.
    ''' </summary>
    Public Function GetLigneComptableVente(key As String, montant As Double) As String
        Return GetLigne(key, montant, "")
    End Function

    ''' <summary>
    ''' Les lignes des avoirs émis (compte "av") et des acomptes utilisés (compte "ac"), chacune avec
    ''' sa référence et terminée par un saut de ligne.
    ''' </summary>
    Public Function GetLignesAvAc(avDict As Dictionary(Of String, Decimal), acDict As Dictionary(Of String, Decimal)) As String
        Dim lignes As New Text.StringBuilder
        Dim lignesAvAc = avDict.Where(Function(f) f.Value < 0).Select(Function(av) GetLigne("av", av.Value, av.Key)).Concat(
                         acDict.Where(Function(f) f.Value > 0).Select(Function(ac) GetLigne("ac", ac.Value, ac.Key)))
        For Each ligne In lignesAvAc.Where(Function(l) l <> "")
            lignes.AppendLine(ligne)
        Next
        Return lignes.ToString
    End Function

    ''' <summary>
    ''' Les lignes de la remise en banque du règlement key : son compte au crédit et le compte de la
    ''' banque ("bq") au débit, chacune terminée par un saut de ligne.
    ''' </summary>
    Public Function GetLignesRemise(key As String, montant As Double) As String
        Dim lignes As New Text.StringBuilder
        For Each ligne In {GetLigne(key, -montant, ""), GetLigne("bq", montant, "")}.Where(Function(l) l <> "")
            lignes.AppendLine(ligne)
        Next
        Return lignes.ToString
    End Function

    Private Function GetLigne(key As String, montant As Double, refAvoir As String) As String
        If montant = 0 OrElse Not _comptes.ContainsKey(key) Then
            Return ""
        End If

        ' un montant négatif passe de l'autre côté, en valeur absolue
        Dim auCredit = comptesCredit.Contains(key) Xor montant < 0
        Dim mt = String.Format("{0:0.00}", Math.Abs(montant))
        Dim jnl As String = Nothing, anl As String = Nothing
        _comptes.TryGetValue("jnl", jnl)
        _comptes.TryGetValue("anl", anl)

        Return String.Format("{0};{1:dd/MM/yyyy};;{2};{3} {4};{5};{6};{7};{8};;{9}", jnl, _dateCaisse, _comptes(key),
                             key, _magName, If(auCredit, "", mt), If(auCredit, mt, ""), refAvoir, _idMag, anl)
    End Function

End Class
