' Writes the average purchase price of each internet-store stock article to a semicolon-separated
' CSV in the temp folder, with a file name that carries genDate, then uploads it unless
' transferAfter is False. Status text goes back through the ByRef result argument. The Boolean
' return is False only when the upload fails, and True in every other case, including when there
' is nothing to export.
Imports System.Data.Linq.SqlClient
Imports System.Text
Imports System.IO
Imports Syvoza.slCaisse
Imports Syvoza.slBons

Public Class SageGeneratePMP
    ReadOnly _errorList As StringBuilder = New StringBuilder()

    Public Function GeneratePMP(ByRef result As String, genDate As Date, Optional transferAfter As Boolean = True) As Boolean
        Dim sb As New StringBuilder
        Using db As New dcCCSageDataContext(def.gCxString)
            ' Exports one line per article of the internet store with idArt above zero, written as
            ' "idArt;prixAchatMoy".
            Dim r = From s In db.StockMag
                    Where s.idMag = MAG_INTERNET And s.idArt > 0
                    Select New With {.idArt = s.idArt, .prixAchatMoy = s.prixAchatMoy}
            For Each m In r
                sb.AppendLine(String.Format("{0};{1}", m.idArt, m.prixAchatMoy))
            Next
        End Using
        ' With no rows, no file is written and True is still returned, so only the message in
        ' result tells this case apart from a success.
        If sb.Length = 0 Then
            result = "Aucune information à exporter"
            Return True
        End If
        Dim fileStr As String = "Code;PAM" & ControlChars.CrLf & sb.ToString()
        ' For example, a genDate of 5 March 2024 gives SYVOZA_PMP_20240305.csv, so a second run
        ' for the same date replaces the earlier file because append is False.
        Dim dest = String.Format("{0}\SYVOZA_PMP_{1:yyyyMMdd}.csv", IO.Path.GetTempPath(), genDate)
        My.Computer.FileSystem.WriteAllText(dest, fileStr, False, Encoding.Default)
        If transferAfter Then
            ' result is handed to Upload by reference, so on failure the caller receives whatever
            ' text Upload left in it.
            If RenvoriaFTP.Upload(dest, "Pmp", result) Then
                result = String.Format("Le fichier {0} a été transféré", dest)
            Else
                Return False
            End If
        Else
            result = String.Format("Le fichier {0} a été généré", dest)
        End If

        Return True
    End Function

End Class
