' Stand-in for Syvoza.slCommun, the back-office program's common library, which is not available
' here: the TVA manager and the money rounding that InterfaceSage calls.
Namespace Syvoza.slCommun

    Public Module defs
        Public gTVAMgr As cTVA
    End Module

    Public Class cTVA
        ' taux normal de la TVA française, en pourcentage
        Private Const TAUX_NORMAL As Double = 20

        ''' <summary>
        ''' Le taux normal en fraction : 0,2 pour 20 %.
        ''' </summary>
        Public Function GetBaseTVA() As Double
            Return TAUX_NORMAL / 100
        End Function
    End Class

    Public Module CV
        ''' <summary>
        ''' Arrondit un montant au centime.
        ''' </summary>
        Public Function CMoney(montant As Double) As Double
            Return Math.Round(montant, 2, MidpointRounding.AwayFromZero)
        End Function
    End Module

End Namespace
