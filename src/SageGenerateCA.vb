Imports Syvoza.slCaisse
Imports Syvoza.slCommun

Public Class SageGenerateCA

    ''' <summary>
    ''' Holds one message per register that is not closed; GenerateCA only checks it after the loop,
    ''' and nothing in this class clears it, so it spans every call on the same instance.
    ''' </summary>
    Private ReadOnly _errorList As New Text.StringBuilder
    ''' <summary>
    ''' Maps store id to company name for stores of type CC; it is rebuilt at each GenerateCA call
    ''' and read by GetExportStr to label errors and accounting lines.
    ''' </summary>
    Private _magList As Dictionary(Of Integer, String)

    Sub New()
        ' The shared VAT manager is created only once, with ResetCxInfo run before it;
        ' GetExportStr relies on gTVAMgr for the VAT base rate.
        If defs.gTVAMgr Is Nothing Then
            ResetCxInfo()
            defs.gTVAMgr = New Syvoza.slCommun.cTVA
        End If
    End Sub

    ''' <summary>
    ''' Genere les données comptables des caisse depuis la date indiquée
    ''' </summary>
    ''' <param name="result"></param>
    ''' <param name="genDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GenerateCA(ByRef result As String, ByVal genDate As DateTime,
                               Optional transferAfter As Boolean = True) As Boolean


        Dim exportStrList As New Text.StringBuilder
        Dim ret As Boolean

        Using dataBase As New dcCCSageDataContext(gCxString)

            ' liste des magasins
            _magList = (From m In dataBase.FournMag
                        Where m.type = slTierCC.FournMagType.CC Select m.id, m.raison_sociale).ToDictionary(Function(x) x.id, Function(y) y.raison_sociale)

            ' The join keeps only registers dated genDate that have at least one ticket, skipping
            ' stores in magIgnoreList; Distinct removes the repeats the join produces for each
            ' ticket.
            Dim caList = (From c In dataBase.Caisse
                          Join lt In dataBase.Ticket
                              On c.id Equals lt.idCaisse
                          Where c.date = genDate.Date And Not magIgnoreList.Contains(c.idMag)
                          Select c.id).Distinct.ToList

            For Each idCaisse In caList
                Using csInfo As New Syvoza.slCaisse.cCaisseInfo(idCaisse)
                    ' on rempli les données
                    csInfo.ProcessFullData(False)
                    ' An unclosed register adds to _errorList and returns an empty string, so it
                    ' contributes nothing to the file.
                    Dim exportStr = GetExportStr(csInfo)
                    exportStrList.Append(exportStr)
                End Using
            Next
        End Using

        ' ecriture du fichier à transférer
        If _errorList.Length <> 0 Then
            ' Any error wins over data: no file is written and False is returned, even if other
            ' registers produced lines.
            result = "Des erreurs se sont produites durant l'exportation:" + vbCrLf + _errorList.ToString
            ret = False
        ElseIf exportStrList.Length = 0 Then
            ' No register produced any line, which counts as success, and no file is written.
            result = "Aucune information à exporter"
            ret = True
        Else
            Dim fileHeader = "Code journal;Date vente;Vide;Compte;Libelle;Debit;Credit;Ref Avoir;Code boutique;Code auxiliaire;Code analytique" + vbCrLf
            Dim fileStr = fileHeader + exportStrList.ToString()
            ' The file goes to the temp folder, named with genDate in yyyyMMdd form, and is
            ' overwritten if it exists; Encoding.Default writes it in the system code page.
            Dim fullFN = String.Format("{0}\SYVOZA_VTES_{1:yyyyMMdd}.csv", IO.Path.GetTempPath(), genDate)
            My.Computer.FileSystem.WriteAllText(fullFN, fileStr, False, Text.Encoding.Default)

            ' transfert
            If transferAfter Then
                ' On failure, result keeps Upload's per-file log with the exception and False is
                ' returned; on success, it is replaced by the file path.
                If RenvoriaFTP.Upload(fullFN, "Ventes", result) Then
                    result = String.Format("Le fichier {0} a été transféré", fullFN)
                Else
                    Return False
                End If
            Else
                result = String.Format("Le fichier {0} a été généré", fullFN)
            End If

            Return True
        End If

        Return ret
    End Function


    Private Function GetExportStr(csInfo As cCaisseInfo) As String

        ' Throws KeyNotFoundException if the register's store is not a CC store, which aborts
        ' GenerateCA.
        Dim magName = _magList(csInfo.idMag)
        If Not csInfo.isClosed Then
            _errorList.AppendFormat("La caisse du {0:dd/MM/yyy} pour le magasin {1} n'est pas clôturée. Export non effectué", csInfo.dateCaisse, magName)
            _errorList.AppendLine()
            Return ""
        End If

        Dim retStr As New Text.StringBuilder
        Dim lStr As String

        Dim posDict As New Dictionary(Of String, Double)
        Dim optCC = New cOptComptaCC(csInfo.dateCaisse, csInfo.idMag, magName)

        Dim avDict = csInfo.GetAvAcEmis
        Dim acDict = csInfo.GetAvAcUtils

        ' on reprend le CA global Syvoza -> on enlève les avoirs (puisqu'il ne seront émis qu'en X3)
        ' on rajoute les acomptes utilisés
        Dim totAc = acDict.Where(Function(f) f.Value > 0).Sum(Function(x) x.Value)
        ' totAc sums the positive values of acDict; totAv negates the sum of the negative values
        ' of avDict, so both are positive amounts.
        Dim totAv = -avDict.Where(Function(f) f.Value < 0).Sum(Function(x) x.Value)

        Dim baseTVA = defs.gTVAMgr.GetBaseTVA

        Dim avAcDiff = totAc - totAv

        ' Worked example: acomptes used of 50 and avoirs of -30 give an avAcDiff of 20; with a
        ' base rate of 0.2, the ex-tax adjustment is CMoney(20 / 1.2), about 16.67, and the VAT
        ' line takes the remaining 3.33 of the difference.
        Dim ca = csInfo.CATTC + avAcDiff
        Dim caht = csInfo.CAHT + CV.CMoney((avAcDiff / (1 + baseTVA)))
        Dim tva = ca - caht

        posDict.Add("ca", ca)
        posDict.Add("caht", caht)
        posDict("tva") = tva

        posDict("esp") = csInfo.esp
        ' Expenses and cheques are each split, so the depenses99 and chqDiff parts get their own
        ' lines and the rest goes under dep and ch; the two parts add back to the totals.
        posDict("dep") = csInfo.depenses - csInfo.depenses99
        posDict("99dep") = csInfo.depenses99
        posDict("ch") = csInfo.chq - csInfo.chqDiff
        posDict("di") = csInfo.chqDiff

        ' Adds one entry per card key; a key equal to an existing one such as esp would overwrite
        ' it.
        For Each cbKey In csInfo.hashCB.Keys
            posDict(cbKey) = csInfo.hashCB(cbKey)
        Next

        For Each lp In posDict.Keys

            lStr = optCC.GetLigneComptableVente(lp, posDict(lp))
            ' Keys for which GetLigneComptableVente returns nothing or an empty string are left
            ' out of the file.
            If Not String.IsNullOrEmpty(lStr) Then
                retStr.AppendLine(lStr)
            End If
        Next

        lStr = optCC.GetLignesAvAc(avDict, acDict)

        If Not String.IsNullOrEmpty(lStr) Then
            retStr.Append(lStr)
        End If

        ' posDict is reused for the bank deposit lines: the cheque and card amounts are the same,
        ' but cash uses RemiseBanqueEspeces instead of esp, and there are no revenue, VAT or
        ' expense keys.
        posDict.Clear()

        ' on rajoute les remises banque
        posDict("esp") = csInfo.RemiseBanqueEspeces
        posDict("ch") = csInfo.chq - csInfo.chqDiff
        posDict("di") = csInfo.chqDiff
        For Each cbKey In csInfo.hashCB.Keys
            posDict(cbKey) = csInfo.hashCB(cbKey)
        Next
        For Each lp In posDict.Keys
            ' GetLignesRemise output is appended as it is, with no line break added, so it must
            ' carry its own.
            retStr.Append(optCC.GetLignesRemise(lp, posDict(lp)))
        Next

        Return retStr.ToString


    End Function


End Class
