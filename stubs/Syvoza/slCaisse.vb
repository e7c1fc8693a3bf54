' Stand-in for Syvoza.slCaisse, the back-office program's till library, which is not available
' here: cCaisseInfo reads one till's figures from the shop database (dbo.Caisse, dbo.Ticket,
' dbo.TicketLigne and the payments table dbo.Paiement) through gDBConfigMgr.
Imports System.Data.SqlClient
Imports Syvoza.slCommun

Namespace Syvoza.slCaisse

    Public Class cCaisseInfo
        Implements IDisposable

        Private ReadOnly _idCaisse As Integer
        Private _cx As SqlConnection
        Private ReadOnly _avAcEmis As New Dictionary(Of String, Decimal)
        Private ReadOnly _avAcUtils As New Dictionary(Of String, Decimal)

        Public Property idMag As Integer
        Public Property dateCaisse As Date
        Public Property isClosed As Boolean
        Public Property RemiseBanqueEspeces As Decimal
        Public Property CATTC As Decimal
        Public Property CAHT As Decimal
        Public Property esp As Decimal
        Public Property chq As Decimal
        Public Property chqDiff As Decimal
        Public Property depenses As Decimal
        Public Property depenses99 As Decimal
        Public ReadOnly Property hashCB As New Dictionary(Of String, Decimal)

        Public Sub New(idCaisse As Integer)
            _idCaisse = idCaisse
        End Sub

        ''' <summary>
        ''' Charge les chiffres de la caisse. Le stand-in lit toujours tout, avec ou sans détail.
        ''' </summary>
        Public Sub ProcessFullData(avecDetail As Boolean)
            _cx = New SqlConnection(slConnect.gDBConfigMgr.GetConnectionString())
            _cx.Open()

            Using rd = Lire("SELECT idMag, [date], closed, remiseEspecesBanque FROM dbo.Caisse WHERE id = @id")
                If Not rd.Read() Then
                    Throw New InvalidOperationException(String.Format("Caisse {0} introuvable", _idCaisse))
                End If
                idMag = rd.GetInt32(0)
                dateCaisse = rd.GetDateTime(1)
                isClosed = rd.GetBoolean(2)
                RemiseBanqueEspeces = rd.GetDecimal(3)
            End Using

            Using rd = Lire("SELECT montant FROM dbo.Ticket WHERE idCaisse = @id")
                While rd.Read()
                    CATTC += rd.GetDecimal(0)
                End While
            End Using

            ' le HT de chaque ligne : son montant TTC net de sa TVA
            Using rd = Lire("SELECT l.pVente * l.quantite - COALESCE(l.remise, 0), l.TVA FROM dbo.TicketLigne l " +
                            "JOIN dbo.Ticket t ON t.id = l.idTicket WHERE t.idCaisse = @id")
                While rd.Read()
                    CAHT += CDec(CMoney(rd.GetDecimal(0) / (1 + rd.GetDecimal(1) / 100)))
                End While
            End Using

            Using rd = Lire("SELECT mode, typeCB, ref, montant FROM dbo.Paiement WHERE idCaisse = @id")
                While rd.Read()
                    Dim montant = rd.GetDecimal(3)
                    Select Case rd.GetString(0)
                        Case "esp" : esp += montant
                        Case "chq" : chq += montant
                        Case "chqdiff" : chq += montant : chqDiff += montant
                        Case "dep" : depenses += montant
                        Case "dep99" : depenses += montant : depenses99 += montant
                        Case "cb" : Cumuler(hashCB, rd.GetString(1), montant)
                        Case "emis" : Cumuler(_avAcEmis, rd.GetString(2), montant)
                        Case "util" : Cumuler(_avAcUtils, rd.GetString(2), montant)
                    End Select
                End While
            End Using
        End Sub

        ''' <summary>
        ''' Avoirs émis (montants négatifs) et acomptes reçus (positifs), par référence.
        ''' </summary>
        Public Function GetAvAcEmis() As Dictionary(Of String, Decimal)
            Return _avAcEmis
        End Function

        ''' <summary>
        ''' Acomptes utilisés (montants positifs) et avoirs utilisés (négatifs), par référence.
        ''' </summary>
        Public Function GetAvAcUtils() As Dictionary(Of String, Decimal)
            Return _avAcUtils
        End Function

        Private Function Lire(sql As String) As SqlDataReader
            Dim cmd As New SqlCommand(sql, _cx)
            cmd.Parameters.AddWithValue("@id", _idCaisse)
            Return cmd.ExecuteReader()
        End Function

        Private Shared Sub Cumuler(dict As Dictionary(Of String, Decimal), cle As String, montant As Decimal)
            Dim total As Decimal
            dict.TryGetValue(cle, total)
            dict(cle) = total + montant
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _cx IsNot Nothing Then
                _cx.Dispose()
            End If
        End Sub
    End Class

End Namespace
