' Maps one row of dbo.StatMag: a date, a set of decimal amounts, integer and decimal counts and an
' optional comment, linked to one FournMag through idmag. Every column follows the same pattern.
' The setter skips unchanged values, raises PropertyChanging before writing the field and raises
' PropertyChanged with the property name afterwards, which lets a LINQ to SQL change tracker
' capture the original value. The only link to another object is the FournMag reference. Its
' setter moves this row between FournMag.StatMag collections and copies the parent's id into
' idmag, while the idmag setter refuses changes once that reference is set.
Imports System.Data.Linq.Mapping
Imports System.Data.Linq
Imports System.ComponentModel

<Table(Name:="dbo.StatMag")> _
Public Class StatMag
    Implements INotifyPropertyChanging, INotifyPropertyChanged

    ''' <summary>
    ''' Shared by all instances and reused on every change, so the changing event always carries an
    ''' empty property name and listeners cannot tell which column is about to change.
    ''' </summary>
    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)

    Private _id As Integer

    Private _idmag As Integer

    Private _date As Date

    Private _totVente As Decimal

    Private _totAchat As Decimal

    Private _totRemise As Decimal

    Private _especes As Decimal

    Private _cheque As Decimal

    Private _carte As Decimal

    Private _depense As Decimal

    Private _nbrVente As Integer

    ''' <summary>
    ''' A Decimal rather than an Integer like _nbrVente, so a fractional count such as 2.5 can be
    ''' held.
    ''' </summary>
    Private _nbrArticle As Decimal

    Private _reelTotVente As Decimal

    Private _reelNbrVente As Integer

    Private _reelNbrArticle As Decimal

    Private _totVenteHT As Decimal

    Private _nbrPassage As Integer

    Private _commentaire As String

    Private _montantTVA1 As Decimal

    Private _montantTVA2 As Decimal

    Private _montantTVA3 As Decimal

    Private _montantTVA4 As Decimal

    Private _montantTVA5 As Decimal

    ''' <summary>
    ''' Parent reference. Its HasLoadedOrAssignedValue flag decides whether idmag may still be set
    ''' directly.
    ''' </summary>
    Private _FournMag As EntityRef(Of FournMag)

#Region "Constructeurs"
    Public Sub New()
        MyBase.New()
        ' EntityRef is a structure, so this leaves it empty; HasLoadedOrAssignedValue starts False
        ' and the first FournMag assignment always goes through.
        Me._FournMag = Nothing
    End Sub
#End Region

    ''' <summary>
    ''' Identity column filled by the database. AutoSync.OnInsert copies the generated value back
    ''' into _id after an insert, so a new row shows 0 until then.
    ''' </summary>
    <Column(Storage:="_id", AutoSync:=AutoSync.OnInsert, DbType:="Int NOT NULL IDENTITY", IsPrimaryKey:=True, IsDbGenerated:=True)> _
    Public Property id As Integer
        Get
            Return Me._id
        End Get
        Set(value As Integer)
            If ((Me._id = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._id = value
                Me.SendPropertyChanged("id")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The association's ThisKey names this member as idmag, in lower case, so it is the key the
    ''' FournMag reference is joined on.
    ''' </summary>
    <Column(Storage:="_idmag", DbType:="Int NOT NULL")> _
    Public Property idmag As Integer
        Get
            Return Me._idmag
        End Get
        Set(value As Integer)
            If ((Me._idmag = value) _
                        = False) Then
                ' Once a FournMag has been loaded or assigned, the key may only change through the
                ' FournMag property, which sets both at once; a direct change would split them, so
                ' it throws instead.
                If Me._FournMag.HasLoadedOrAssignedValue Then
                    Throw New ForeignKeyReferenceAlreadyHasValueException()
                End If
                Me.SendPropertyChanging()
                Me._idmag = value
                Me.SendPropertyChanged("idmag")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The brackets let the property be called date despite the Visual Basic keyword, and
    ''' Name:="date" maps it to the column of that name.
    ''' </summary>
    <Column(Name:="date", Storage:="_date", DbType:="DateTime NOT NULL")> _
    Public Property [date] As Date
        Get
            Return Me._date
        End Get
        Set(value As Date)
            ' Date equality compares ticks only, so two values with the same ticks but a different
            ' Kind count as equal and raise no events.
            If (Me._date <> value) Then
                Me.SendPropertyChanging()
                Me._date = value
                Me.SendPropertyChanged("date")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The amount columns here are Decimal(19,2): two digits after the point, with at most
    ''' 99999999999999999.99 overall.
    ''' </summary>
    <Column(Storage:="_totVente", DbType:="Decimal(19,2) NOT NULL")> _
    Public Property totVente As Decimal
        Get
            Return Me._totVente
        End Get
        Set(value As Decimal)
            ' Decimal equality ignores trailing zeros, so setting 10.00 over a stored 10.0 changes
            ' nothing and raises no events.
            If ((Me._totVente = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._totVente = value
                Me.SendPropertyChanged("totVente")
            End If
        End Set
    End Property

    <Column(Storage:="_totAchat", DbType:="Decimal(19,2) NOT NULL")> _
    Public Property totAchat As Decimal
        Get
            Return Me._totAchat
        End Get
        Set(value As Decimal)
            If ((Me._totAchat = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._totAchat = value
                Me.SendPropertyChanged("totAchat")
            End If
        End Set
    End Property

    <Column(Storage:="_totRemise", DbType:="Decimal(19,2) NOT NULL")> _
    Public Property totRemise As Decimal
        Get
            Return Me._totRemise
        End Get
        Set(value As Decimal)
            If ((Me._totRemise = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._totRemise = value
                Me.SendPropertyChanged("totRemise")
            End If
        End Set
    End Property

    <Column(Storage:="_especes", DbType:="Decimal(19,2) NOT NULL")> _
    Public Property especes As Decimal
        Get
            Return Me._especes
        End Get
        Set(value As Decimal)
            If ((Me._especes = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._especes = value
                Me.SendPropertyChanged("especes")
            End If
        End Set
    End Property

    <Column(Storage:="_cheque", DbType:="Decimal(19,2) NOT NULL")> _
    Public Property cheque As Decimal
        Get
            Return Me._cheque
        End Get
        Set(value As Decimal)
            If ((Me._cheque = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._cheque = value
                Me.SendPropertyChanged("cheque")
            End If
        End Set
    End Property

    <Column(Storage:="_carte", DbType:="Decimal(19,2) NOT NULL")> _
    Public Property carte As Decimal
        Get
            Return Me._carte
        End Get
        Set(value As Decimal)
            If ((Me._carte = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._carte = value
                Me.SendPropertyChanged("carte")
            End If
        End Set
    End Property

    <Column(Storage:="_depense", DbType:="Decimal(19,2) NOT NULL")> _
    Public Property depense As Decimal
        Get
            Return Me._depense
        End Get
        Set(value As Decimal)
            If ((Me._depense = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._depense = value
                Me.SendPropertyChanged("depense")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Counts of this kind are plain Int columns, unlike the article counts, which are decimals.
    ''' </summary>
    <Column(Storage:="_nbrVente", DbType:="Int NOT NULL")> _
    Public Property nbrVente As Integer
        Get
            Return Me._nbrVente
        End Get
        Set(value As Integer)
            If ((Me._nbrVente = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._nbrVente = value
                Me.SendPropertyChanged("nbrVente")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Decimal(9,2) allows seven digits before the point, so the largest value the column holds is
    ''' 9999999.99.
    ''' </summary>
    <Column(Storage:="_nbrArticle", DbType:="Decimal(9,2) NOT NULL")> _
    Public Property nbrArticle As Decimal
        Get
            Return Me._nbrArticle
        End Get
        Set(value As Decimal)
            If ((Me._nbrArticle = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._nbrArticle = value
                Me.SendPropertyChanged("nbrArticle")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The reel columns mirror totVente, nbrVente and nbrArticle with the same types. Each has its
    ''' own setter, and nothing in this class derives one value from another.
    ''' </summary>
    <Column(Storage:="_reelTotVente", DbType:="Decimal(19,2) NOT NULL")> _
    Public Property reelTotVente As Decimal
        Get
            Return Me._reelTotVente
        End Get
        Set(value As Decimal)
            If ((Me._reelTotVente = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._reelTotVente = value
                Me.SendPropertyChanged("reelTotVente")
            End If
        End Set
    End Property

    <Column(Storage:="_reelNbrVente", DbType:="Int NOT NULL")> _
    Public Property reelNbrVente As Integer
        Get
            Return Me._reelNbrVente
        End Get
        Set(value As Integer)
            If ((Me._reelNbrVente = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._reelNbrVente = value
                Me.SendPropertyChanged("reelNbrVente")
            End If
        End Set
    End Property

    <Column(Storage:="_reelNbrArticle", DbType:="Decimal(9,2) NOT NULL")> _
    Public Property reelNbrArticle As Decimal
        Get
            Return Me._reelNbrArticle
        End Get
        Set(value As Decimal)
            If ((Me._reelNbrArticle = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._reelNbrArticle = value
                Me.SendPropertyChanged("reelNbrArticle")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Another Decimal(19,2) amount set on its own. This class computes no relation between it and
    ''' totVente or the montantTVA columns.
    ''' </summary>
    <Column(Storage:="_totVenteHT", DbType:="Decimal(19,2) NOT NULL")> _
    Public Property totVenteHT As Decimal
        Get
            Return Me._totVenteHT
        End Get
        Set(value As Decimal)
            If ((Me._totVenteHT = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._totVenteHT = value
                Me.SendPropertyChanged("totVenteHT")
            End If
        End Set
    End Property

    <Column(Storage:="_nbrPassage", DbType:="Int NOT NULL")> _
    Public Property nbrPassage As Integer
        Get
            Return Me._nbrPassage
        End Get
        Set(value As Integer)
            If ((Me._nbrPassage = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._nbrPassage = value
                Me.SendPropertyChanged("nbrPassage")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The only nullable column besides the database-generated id handling. The shared
    ''' String.Equals accepts Nothing on either side, but Nothing and an empty string still count as
    ''' different.
    ''' </summary>
    <Column(Storage:="_commentaire", DbType:="VarChar(250)")> _
    Public Property commentaire As String
        Get
            Return Me._commentaire
        End Get
        Set(value As String)
            If (String.Equals(Me._commentaire, value) = False) Then
                Me.SendPropertyChanging()
                Me._commentaire = value
                Me.SendPropertyChanged("commentaire")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The five montantTVA columns use Decimal(19,4), four digits after the point instead of two:
    ''' 0.1234 is kept whole here but has more decimals than the totals columns hold.
    ''' </summary>
    <Column(Storage:="_montantTVA1", DbType:="Decimal(19,4) NOT NULL")> _
    Public Property montantTVA1 As Decimal
        Get
            Return Me._montantTVA1
        End Get
        Set(value As Decimal)
            If ((Me._montantTVA1 = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._montantTVA1 = value
                Me.SendPropertyChanged("montantTVA1")
            End If
        End Set
    End Property

    <Column(Storage:="_montantTVA2", DbType:="Decimal(19,4) NOT NULL")> _
    Public Property montantTVA2 As Decimal
        Get
            Return Me._montantTVA2
        End Get
        Set(value As Decimal)
            If ((Me._montantTVA2 = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._montantTVA2 = value
                Me.SendPropertyChanged("montantTVA2")
            End If
        End Set
    End Property

    <Column(Storage:="_montantTVA3", DbType:="Decimal(19,4) NOT NULL")> _
    Public Property montantTVA3 As Decimal
        Get
            Return Me._montantTVA3
        End Get
        Set(value As Decimal)
            If ((Me._montantTVA3 = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._montantTVA3 = value
                Me.SendPropertyChanged("montantTVA3")
            End If
        End Set
    End Property

    <Column(Storage:="_montantTVA4", DbType:="Decimal(19,4) NOT NULL")> _
    Public Property montantTVA4 As Decimal
        Get
            Return Me._montantTVA4
        End Get
        Set(value As Decimal)
            If ((Me._montantTVA4 = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._montantTVA4 = value
                Me.SendPropertyChanged("montantTVA4")
            End If
        End Set
    End Property

    <Column(Storage:="_montantTVA5", DbType:="Decimal(19,4) NOT NULL")> _
    Public Property montantTVA5 As Decimal
        Get
            Return Me._montantTVA5
        End Get
        Set(value As Decimal)
            If ((Me._montantTVA5 = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._montantTVA5 = value
                Me.SendPropertyChanged("montantTVA5")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Foreign-key side of the link. ThisKey idmag matches OtherKey id on FournMag, and the setter
    ''' below keeps _idmag equal to that id.
    ''' </summary>
    <Association(Name:="FournMag_StatMag", Storage:="_FournMag", ThisKey:="idmag", OtherKey:="id", IsForeignKey:=True)> _
    Public Property FournMag As FournMag
        Get
            Return Me._FournMag.Entity
        End Get
        Set(value As FournMag)
            Dim previousValue As FournMag = Me._FournMag.Entity
            ' Goes ahead when the entity differs, or when nothing has been loaded or assigned yet,
            ' so even a first assignment of Nothing is recorded.
            If ((Object.Equals(previousValue, value) = False) _
                        OrElse (Me._FournMag.HasLoadedOrAssignedValue = False)) Then
                Me.SendPropertyChanging()
                If (Not (previousValue) Is Nothing) Then
                    ' The reference is cleared before the old parent's collection is changed. Any
                    ' call back into this setter during Remove then sees Nothing on both sides and
                    ' skips.
                    Me._FournMag.Entity = Nothing
                    previousValue.StatMag.Remove(Me)
                End If
                Me._FournMag.Entity = value
                If (value IsNot Nothing) Then
                    value.StatMag.Add(Me)
                    ' Copies the parent's key so idmag agrees with the reference. Writing the
                    ' field directly bypasses the idmag setter, which would throw now that a value
                    ' is assigned.
                    Me._idmag = value.id
                Else
                    ' Nothing assigned to an Integer stores 0, so a row with no parent has idmag
                    ' 0.
                    Me._idmag = Nothing
                End If
                Me.SendPropertyChanged("FournMag")
            End If
        End Set
    End Property

    Public Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Called by every setter before its field is written; with no subscribed handler nothing is
    ''' raised.
    ''' </summary>
    Protected Overridable Sub SendPropertyChanging()
        If (Not (Me.PropertyChangingEvent) Is Nothing) Then
            RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
        End If

    End Sub

    ''' <summary>
    ''' Raised after the write with the property's own name, for example "montantTVA3" from that
    ''' setter.
    ''' </summary>
    Protected Overridable Sub SendPropertyChanged(propertyName As String)
        If (Not (Me.PropertyChangedEvent) Is Nothing) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If

    End Sub

End Class
