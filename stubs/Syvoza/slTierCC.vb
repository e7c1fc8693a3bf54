' Stand-in for Syvoza.slTierCC, the back-office program's third-party library, which is not
' available here: the store type that GenerateCA filters on (the value of dbo.FournMag.type).
Namespace Syvoza.slTierCC

    Public Enum FournMagType
        CC = 1
    End Enum

End Namespace
