Imports System.Data.Linq.Mapping
Imports System.Data.Linq
Imports System.ComponentModel

''' <summary>
''' Maps one row of dbo.FournMag, a store or a supplier, told apart by type. Its tills, sales stats
''' and stock rows point back to it through idMag.
''' </summary>
<Table(Name:="dbo.FournMag")> _
Public Class FournMag
    Implements INotifyPropertyChanging, INotifyPropertyChanged

    ''' <summary>
    ''' This one shared instance, with an empty property name, is raised before every change,
    ''' whether to a column or to an association. No change allocates new arguments, and listeners
    ''' learn only that this row is about to change, not which member.
    ''' </summary>
    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)

    Private _id As Integer

    Private _type As Integer

    Private _raison_sociale As String

    ''' <summary>
    ''' This set is created in the constructor and never replaced afterwards, because the Caisse
    ''' setter only calls Assign on it. The same holds for _StatMag and _StockMag.
    ''' </summary>
    Private _Caisse As EntitySet(Of Caisse)

    Private _StatMag As EntitySet(Of StatMag)

    Private _StockMag As EntitySet(Of StockMag)

#Region "Constructeurs"
    Public Sub New()
        MyBase.New()
        ' Each set gets callbacks that EntitySet calls whenever an item is added or removed.
        ' Through them the child's FournMag reference follows its membership in the set.
        Me._Caisse = New EntitySet(Of Caisse)(AddressOf Me.attach_Caisse, AddressOf Me.detach_Caisse)
        Me._StatMag = New EntitySet(Of StatMag)(AddressOf Me.attach_StatMag, AddressOf Me.detach_StatMag)
        Me._StockMag = New EntitySet(Of StockMag)(AddressOf Me.attach_StockMag, AddressOf Me.detach_StockMag)
    End Sub
#End Region

    ''' <summary>
    ''' The database generates id. With AutoSync.OnInsert, LINQ to SQL reads the new value back into
    ''' _id after the insert is submitted, so an id set before the insert is not written.
    ''' </summary>
    <Column(Storage:="_id", AutoSync:=AutoSync.OnInsert, DbType:="Int NOT NULL IDENTITY", IsPrimaryKey:=True, IsDbGenerated:=True)> _
    Public Property id As Integer
        Get
            Return Me._id
        End Get
        Set(value As Integer)
            ' Both events fire only when the value really differs, so assigning the current value
            ' leaves the row untouched for change tracking.
            If ((Me._id = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._id = value
                Me.SendPropertyChanged("id")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A value of slTierCC.FournMagType.
    ''' </summary>
    <Column(Storage:="_type", DbType:="Int NOT NULL")> _
    Public Property type As Integer
        Get
            Return Me._type
        End Get
        Set(value As Integer)
            If ((Me._type = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._type = value
                Me.SendPropertyChanged("type")
            End If
        End Set
    End Property

    <Column(Storage:="_raison_sociale", DbType:="VarChar(100)")> _
    Public Property raison_sociale As String
        Get
            Return Me._raison_sociale
        End Get
        Set(value As String)
            ' The shared String.Equals accepts Nothing on either side. Nothing to Nothing counts
            ' as no change, but Nothing to an empty string counts as a change.
            If (String.Equals(Me._raison_sociale, value) = False) Then
                Me.SendPropertyChanging()
                Me._raison_sociale = value
                Me.SendPropertyChanged("raison_sociale")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This holds the Caisse rows whose idMag equals this id. With the default deferred loading,
    ''' the context fetches them the first time the set is read.
    ''' </summary>
    <Association(Name:="FournMag_Caisse", Storage:="_Caisse", ThisKey:="id", OtherKey:="idMag")> _
    Public Property Caisse As EntitySet(Of Caisse)
        Get
            Return Me._Caisse
        End Get
        Set(value As EntitySet(Of Caisse))
            ' Assign replaces the contents of the set, not the set itself. The field keeps its
            ' attach and detach callbacks, and they run for each item added or removed.
            Me._Caisse.Assign(value)
        End Set
    End Property

    <Association(Name:="FournMag_StatMag", Storage:="_StatMag", ThisKey:="id", OtherKey:="idmag")> _
    Public Property StatMag As EntitySet(Of StatMag)
        Get
            Return Me._StatMag
        End Get
        Set(value As EntitySet(Of StatMag))
            Me._StatMag.Assign(value)
        End Set
    End Property

    <Association(Name:="FournMag_StockMag", Storage:="_StockMag", ThisKey:="id", OtherKey:="idMag")> _
    Public Property StockMag As EntitySet(Of StockMag)
        Get
            Return Me._StockMag
        End Get
        Set(value As EntitySet(Of StockMag))
            Me._StockMag.Assign(value)
        End Set
    End Property

    Public Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Overridable Sub SendPropertyChanging()
        ' PropertyChangingEvent is the delegate field that VB creates behind the event. It is
        ' Nothing while no handler is attached, and then nothing is raised.
        If (Not (Me.PropertyChangingEvent) Is Nothing) Then
            RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
        End If

    End Sub

    Protected Overridable Sub SendPropertyChanged(propertyName As String)
        If (Not (Me.PropertyChangedEvent) Is Nothing) Then
            ' Unlike the changing event, each call builds new arguments that carry the name of the
            ' changed property.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If

    End Sub

    ''' <summary>
    ''' Raising PropertyChanging first lets LINQ to SQL record this row as modified before the added
    ''' Caisse's reference is pointed at it.
    ''' </summary>
    Private Sub attach_Caisse(entity As Caisse)
        Me.SendPropertyChanging()
        entity.FournMag = Me
    End Sub

    ''' <summary>
    ''' A Caisse removed from the set has its FournMag reference cleared. What that does to its
    ''' idMag depends on the Caisse setter.
    ''' </summary>
    Private Sub detach_Caisse(entity As Caisse)
        Me.SendPropertyChanging()
        entity.FournMag = Nothing
    End Sub

    ''' <summary>
    ''' This follows the same pattern as attach_Caisse, applied to StatMag rows added to the set.
    ''' </summary>
    Private Sub attach_StatMag(entity As StatMag)
        Me.SendPropertyChanging()
        entity.FournMag = Me
    End Sub

    Private Sub detach_StatMag(entity As StatMag)
        Me.SendPropertyChanging()
        entity.FournMag = Nothing
    End Sub

    ''' <summary>
    ''' This follows the same pattern as attach_Caisse, applied to StockMag rows added to the set.
    ''' </summary>
    Private Sub attach_StockMag(entity As StockMag)
        Me.SendPropertyChanging()
        entity.FournMag = Me
    End Sub

    Private Sub detach_StockMag(entity As StockMag)
        Me.SendPropertyChanging()
        entity.FournMag = Nothing
    End Sub

End Class
