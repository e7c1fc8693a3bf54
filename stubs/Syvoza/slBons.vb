' Stand-in for Syvoza.slBons, the back-office program's delivery-note library, which is not
' available here: a LINQ to SQL data context with only the members that GeneratePackingList reads.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

Namespace Syvoza.slBons

    Public Class dcBonsDataContext
        Inherits DataContext

        Private Shared mappingSource As MappingSource = New AttributeMappingSource()

        Public Sub New(connection As String)
            MyBase.New(connection, mappingSource)
        End Sub

        Public ReadOnly Property LivraisonRetours As Table(Of LivraisonRetour)
            Get
                Return Me.GetTable(Of LivraisonRetour)()
            End Get
        End Property

        Public ReadOnly Property LigneLivrs As Table(Of LigneLivr)
            Get
                Return Me.GetTable(Of LigneLivr)()
            End Get
        End Property
    End Class

    <Table(Name:="dbo.LivraisonRetour")>
    Public Class LivraisonRetour
        <Column(DbType:="Int NOT NULL", IsPrimaryKey:=True)>
        Public Property id As Integer
        <Column(DbType:="VarChar(20)")>
        Public Property numero As String
        <Column(DbType:="DateTime NOT NULL")>
        Public Property dateLivr As Date
        <Column(DbType:="Int NOT NULL")>
        Public Property idFourn As Integer
        <Association(Name:="FournMag_LivraisonRetour", ThisKey:="idFourn", OtherKey:="id", IsForeignKey:=True)>
        Public Property LivrFourn As FournMag
    End Class

    <Table(Name:="dbo.FournMag")>
    Public Class FournMag
        <Column(DbType:="Int NOT NULL", IsPrimaryKey:=True)>
        Public Property id As Integer
        <Column(DbType:="VarChar(100)")>
        Public Property raison_sociale As String
    End Class

    <Table(Name:="dbo.LigneLivr")>
    Public Class LigneLivr
        <Column(DbType:="Int NOT NULL", IsPrimaryKey:=True)>
        Public Property id As Integer
        <Column(DbType:="Int NOT NULL")>
        Public Property idLivr As Integer
        <Column(DbType:="BigInt NOT NULL")>
        Public Property idArt As Long
        <Column(DbType:="Decimal(9,2) NOT NULL")>
        Public Property quantite As Decimal
        <Column(DbType:="Decimal(19,2) NOT NULL")>
        Public Property prixAchat As Decimal
        <Association(Name:="Article_LigneLivr", ThisKey:="idArt", OtherKey:="id", IsForeignKey:=True)>
        Public Property Article As Article
    End Class

    <Table(Name:="dbo.Article")>
    Public Class Article
        <Column(DbType:="BigInt NOT NULL", IsPrimaryKey:=True)>
        Public Property id As Long
        <Column(DbType:="Int NOT NULL")>
        Public Property idMod As Integer
        <Association(Name:="Model_Article", ThisKey:="idMod", OtherKey:="id", IsForeignKey:=True)>
        Public Property Model As Model
    End Class

    <Table(Name:="dbo.Model")>
    Public Class Model
        <Column(DbType:="Int NOT NULL", IsPrimaryKey:=True)>
        Public Property id As Integer
        <Column(DbType:="Int NOT NULL")>
        Public Property idSousCategorie As Integer
        <Association(Name:="SousCategorie_Model", ThisKey:="idSousCategorie", OtherKey:="id", IsForeignKey:=True)>
        Public Property SousCategorie As SousCategorie
    End Class

    <Table(Name:="dbo.SousCategorie")>
    Public Class SousCategorie
        <Column(DbType:="Int NOT NULL", IsPrimaryKey:=True)>
        Public Property id As Integer
        <Column(DbType:="Int NOT NULL")>
        Public Property idCategorie As Integer
        <Association(Name:="Categorie_SousCategorie", ThisKey:="idCategorie", OtherKey:="id", IsForeignKey:=True)>
        Public Property Categorie As Categorie
    End Class

    <Table(Name:="dbo.Categorie")>
    Public Class Categorie
        <Column(DbType:="Int NOT NULL", IsPrimaryKey:=True)>
        Public Property id As Integer
        <Column(DbType:="VarChar(50)")>
        Public Property nom As String
    End Class

End Namespace
