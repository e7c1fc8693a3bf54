' Exemple : ce que fait le programme de back-office avant d'appeler InterfaceSage (connexion,
' gestionnaire de TVA), puis le travail demandé :
'   Example ca|cogs|pmp <yyyy-MM-dd> [--no-transfer]
'   Example packinglist <id> <dossier>
Imports System.Globalization
Imports InterfaceSage
Imports Syvoza.slConnect

Module Program

    Function Main(args As String()) As Integer
        If args.Length < 2 OrElse (args(0) = "packinglist" AndAlso args.Length < 3) Then
            Console.WriteLine("Usage : Example ca|cogs|pmp <yyyy-MM-dd> [--no-transfer] | packinglist <id> <dossier>")
            Return 2
        End If

        ' les paramètres enregistrés du programme appelant (son .config)
        gDBConfigMgr = New cDBConfigMgr
        def.gCxString = gDBConfigMgr.GetConnectionString()
        Syvoza.slCommun.gTVAMgr = New Syvoza.slCommun.cTVA

        Dim result = ""
        Dim ok As Boolean
        If args(0) = "packinglist" Then
            Call New SageGeneratePackingList().GeneratePackingList(CInt(args(1)), args(2))
            result = String.Format("Bon de livraison {0} exporté dans {1}", args(1), args(2))
            ok = True
        Else
            Dim jour = Date.ParseExact(args(1), "yyyy-MM-dd", CultureInfo.InvariantCulture)
            Dim transfert = Not args.Contains("--no-transfer")
            Select Case args(0)
                Case "ca" : ok = New SageGenerateCA().GenerateCA(result, jour, transfert)
                Case "cogs" : ok = New SageGenerateCOGS().GenerateCOGS(result, jour, transfert)
                Case "pmp" : ok = New SageGeneratePMP().GeneratePMP(result, jour, transfert)
                Case Else : result = "Travail inconnu : " + args(0)
            End Select
        End If

        Console.WriteLine(result)
        Console.WriteLine(ok)
        Return If(ok, 0, 1)
    End Function

End Module
