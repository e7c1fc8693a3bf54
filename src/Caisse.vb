' Maps one row of dbo.Caisse to an object that LINQ to SQL can track, with each column in a
' private field behind a property. Each setter returns early on an unchanged value. Otherwise it
' raises PropertyChanging, writes the field, then raises PropertyChanged, so a listening change
' tracker sees the old state before it is replaced. A Caisse owns an EntitySet of Ticket rows
' joined by Ticket.idCaisse to id, and points to one FournMag through idMag. The association
' properties and the attach and detach callbacks keep both sides of those links in step with the
' key fields.
Imports System.Data.Linq.Mapping
Imports System.Data.Linq
Imports System.ComponentModel

<Table(Name:="dbo.Caisse")> _
Public Class Caisse
    Implements INotifyPropertyChanging, INotifyPropertyChanged

    ''' <summary>
    ''' Shared by all instances: the changing event always carries an empty property name, so
    ''' listeners learn that the row is about to change but not which column.
    ''' </summary>
    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)

    Private _id As Integer

    Private _idMag As Integer

    Private _date As Date

    Private _closed As Boolean

    Private _closedTime As System.Nullable(Of Date)

    Private _commentaire As String

    Private _fondCaisse As Decimal

    Private _empreinte As String

    Private _remiseEspecesBanque As Decimal

    ''' <summary>
    ''' Child tickets. The constructor creates this set with callbacks, so adding or removing a
    ''' Ticket also updates that ticket's back-reference.
    ''' </summary>
    Private _Ticket As EntitySet(Of Ticket)

    Private _FournMag As EntityRef(Of FournMag)

#Region "Constructeurs"
    Public Sub New()
        MyBase.New()
        Me._Ticket = New EntitySet(Of Ticket)(AddressOf Me.attach_Ticket, AddressOf Me.detach_Ticket)
        ' EntityRef is a structure, so this leaves it empty with HasLoadedOrAssignedValue False,
        ' which lets the first FournMag assignment through even when it is Nothing.
        Me._FournMag = Nothing
    End Sub
#End Region

    ''' <summary>
    ''' The database assigns this identity value, and AutoSync.OnInsert reads it back into _id after
    ''' an insert; before that it stays 0 unless set.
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

    <Column(Storage:="_idMag", DbType:="Int NOT NULL")> _
    Public Property idMag As Integer
        Get
            Return Me._idMag
        End Get
        Set(value As Integer)
            If ((Me._idMag = value) _
                        = False) Then
                ' Once a FournMag has been loaded or assigned, the key may only change through the
                ' FournMag property, which updates both together; changing it here would make the
                ' two disagree, so it throws.
                If Me._FournMag.HasLoadedOrAssignedValue Then
                    Throw New ForeignKeyReferenceAlreadyHasValueException()
                End If
                Me.SendPropertyChanging()
                Me._idMag = value
                Me.SendPropertyChanged("idMag")
            End If
        End Set
    End Property

    <Column(Name:="date", Storage:="_date", DbType:="DateTime NOT NULL")> _
    Public Property [date] As Date
        Get
            Return Me._date
        End Get
        Set(value As Date)
            If (Me._date <> value) Then
                Me.SendPropertyChanging()
                Me._date = value
                Me.SendPropertyChanged("date")
            End If
        End Set
    End Property

    <Column(Storage:="_closed", DbType:="Bit NOT NULL")> _
    Public Property closed As Boolean
        Get
            Return Me._closed
        End Get
        Set(value As Boolean)
            If ((Me._closed = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._closed = value
                Me.SendPropertyChanged("closed")
            End If
        End Set
    End Property

    <Column(Storage:="_closedTime", DbType:="DateTime")>
    Public Property closedTime As Date?
        Get
            Return Me._closedTime
        End Get
        Set(value As Date?)
            ' Nullable Equals counts two empty values as equal and an empty value as unequal to
            ' any date: going from Nothing to a date raises both events, while Nothing to Nothing
            ' raises none.
            If (Me._closedTime.Equals(value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._closedTime = value
                Me.SendPropertyChanged("closedTime")
            End If
        End Set
    End Property

    <Column(Storage:="_commentaire", DbType:="VarChar(250)")> _
    Public Property commentaire As String
        Get
            Return Me._commentaire
        End Get
        Set(value As String)
            ' The shared String.Equals accepts Nothing on either side, but Nothing and an empty
            ' string count as different and do raise the events.
            If (String.Equals(Me._commentaire, value) = False) Then
                Me.SendPropertyChanging()
                Me._commentaire = value
                Me.SendPropertyChanged("commentaire")
            End If
        End Set
    End Property

    <Column(Storage:="_fondCaisse", DbType:="Decimal(19,2) NOT NULL")> _
    Public Property fondCaisse As Decimal
        Get
            Return Me._fondCaisse
        End Get
        Set(value As Decimal)
            If ((Me._fondCaisse = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._fondCaisse = value
                Me.SendPropertyChanged("fondCaisse")
            End If
        End Set
    End Property

    <Column(Storage:="_empreinte", DbType:="NVarChar(256) NOT NULL", CanBeNull:=False)> _
    Public Property empreinte As String
        Get
            Return Me._empreinte
        End Get
        Set(value As String)
            If (String.Equals(Me._empreinte, value) = False) Then
                Me.SendPropertyChanging()
                Me._empreinte = value
                Me.SendPropertyChanged("empreinte")
            End If
        End Set
    End Property

    <Column(Storage:="_remiseEspecesBanque", DbType:="Decimal(19,2) NOT NULL")> _
    Public Property remiseEspecesBanque As Decimal
        Get
            Return Me._remiseEspecesBanque
        End Get
        Set(value As Decimal)
            If ((Me._remiseEspecesBanque = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._remiseEspecesBanque = value
                Me.SendPropertyChanged("remiseEspecesBanque")
            End If
        End Set
    End Property

    <Association(Name:="Caisse_Ticket", Storage:="_Ticket", ThisKey:="id", OtherKey:="idCaisse")> _
    Public Property Ticket As EntitySet(Of Ticket)
        Get
            Return Me._Ticket
        End Get
        Set(value As EntitySet(Of Ticket))
            ' Assign replaces the contents of the existing set rather than the set object, so the
            ' callbacks from the constructor still apply to the new members.
            Me._Ticket.Assign(value)
        End Set
    End Property

    <Association(Name:="FournMag_Caisse", Storage:="_FournMag", ThisKey:="idMag", OtherKey:="id", IsForeignKey:=True)> _
    Public Property FournMag As FournMag
        Get
            Return Me._FournMag.Entity
        End Get
        Set(value As FournMag)
            Dim previousValue As FournMag = Me._FournMag.Entity
            ' Goes ahead when the entity differs, or when nothing has been loaded or assigned yet,
            ' so a first assignment of Nothing is still recorded.
            If ((Object.Equals(previousValue, value) = False) _
                        OrElse (Me._FournMag.HasLoadedOrAssignedValue = False)) Then
                Me.SendPropertyChanging()
                If (Not (previousValue) Is Nothing) Then
                    ' The reference is cleared before the old parent's collection is changed. Any
                    ' call back into this setter during Remove then finds Nothing on both sides
                    ' and skips.
                    Me._FournMag.Entity = Nothing
                    previousValue.Caisse.Remove(Me)
                End If
                Me._FournMag.Entity = value
                If (value IsNot Nothing) Then
                    value.Caisse.Add(Me)
                    Me._idMag = value.id
                Else
                    ' Nothing assigned to an Integer stores 0, so a detached Caisse has idMag 0.
                    Me._idMag = Nothing
                End If
                Me.SendPropertyChanged("FournMag")
            End If
        End Set
    End Property

    Public Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Overridable Sub SendPropertyChanging()
        If (Not (Me.PropertyChangingEvent) Is Nothing) Then
            RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
        End If

    End Sub

    Protected Overridable Sub SendPropertyChanged(propertyName As String)
        If (Not (Me.PropertyChangedEvent) Is Nothing) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If

    End Sub

    ''' <summary>
    ''' Runs when a Ticket joins the set: it raises this row's changing event and points the ticket
    ''' back here.
    ''' </summary>
    Private Sub attach_Ticket(entity As Ticket)
        Me.SendPropertyChanging()
        entity.Caisse = Me
    End Sub

    ''' <summary>
    ''' Runs when a Ticket leaves the set and clears the ticket's back-reference.
    ''' </summary>
    Private Sub detach_Ticket(entity As Ticket)
        Me.SendPropertyChanging()
        entity.Caisse = Nothing
    End Sub

End Class
