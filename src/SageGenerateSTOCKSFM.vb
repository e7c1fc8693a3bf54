' Keeps an error buffer, a store dictionary and a fixed list of ids. The constructor creates the
' shared gTVAMgr only if it is still Nothing, after calling ResetCxInfo.
Imports System.Collections.Generic
Imports System.Text
Imports Syvoza.slCaisse
Imports System.Data.Linq.SqlClient
Imports Syvoza.slCommun

Public Class SageGenerateSTOCKSFM
    ReadOnly _errorList As StringBuilder = New StringBuilder()
    Private _magList As Dictionary(Of Integer, String)
    Dim horsStockCC As List(Of Integer) = New List(Of Integer) From {46, 55, 68, 113, 121}

    Public Sub New()
        MyBase.New()
        If gTVAMgr Is Nothing Then
            ResetCxInfo()
            gTVAMgr = New cTVA
        End If
    End Sub

End Class
