Imports System.Data.Linq
Imports System.Data.Linq.Mapping

''' <summary>
''' The shop database, with the tables that the exports query.
''' </summary>
Partial Public Class dcCCSageDataContext
    Inherits System.Data.Linq.DataContext

    ''' <summary>
    ''' One AttributeMappingSource is shared by every context of this class. The mapping read from
    ''' the Table, Column and Association attributes is then built once, not once per new context.
    ''' </summary>
    Private Shared mappingSource As System.Data.Linq.Mapping.MappingSource = New AttributeMappingSource()

    ''' <summary>
    ''' The connection string is passed straight to DataContext. cOptComptaCC passes gCxString and
    ''' disposes each context after a single query.
    ''' </summary>
    Public Sub New(ByVal connection As String)
        MyBase.New(connection, mappingSource)
    End Sub

    Public ReadOnly Property FournMag() As System.Data.Linq.Table(Of FournMag)
        Get
            ' GetTable returns the context's table for the mapped class. A query on it runs only
            ' when enumerated, as ToDictionary does in cOptComptaCC.
            Return Me.GetTable(Of FournMag)()
        End Get
    End Property

    Public ReadOnly Property Caisse() As System.Data.Linq.Table(Of Caisse)
        Get
            Return Me.GetTable(Of Caisse)()
        End Get
    End Property

    Public ReadOnly Property Ticket() As System.Data.Linq.Table(Of Ticket)
        Get
            Return Me.GetTable(Of Ticket)()
        End Get
    End Property

    Public ReadOnly Property StatMag() As System.Data.Linq.Table(Of StatMag)
        Get
            Return Me.GetTable(Of StatMag)()
        End Get
    End Property

    Public ReadOnly Property StockMag() As System.Data.Linq.Table(Of StockMag)
        Get
            Return Me.GetTable(Of StockMag)()
        End Get
    End Property

    ''' <summary>
    ''' This table holds each store's accounts, one row per account name and number. cOptComptaCC
    ''' loads it by idMag.
    ''' </summary>
    Public ReadOnly Property OptCompta() As System.Data.Linq.Table(Of OptCompta)
        Get
            Return Me.GetTable(Of OptCompta)()
        End Get
    End Property
End Class
