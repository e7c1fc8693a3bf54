' Maps one row of dbo.Ticket for LINQ to SQL, with a database-generated id, a set of TicketLigne
' child rows and one Caisse parent. Column setters skip unchanged values; otherwise they raise
' PropertyChanging before writing and PropertyChanged after. Adding or removing a TicketLigne
' through the EntitySet runs the attach and detach callbacks, which set or clear that line's
' Ticket reference. The Caisse setter moves the ticket between Caisse.Ticket collections and
' copies the Caisse id into idCaisse.
Imports System.ComponentModel
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

<Table(Name:="dbo.Ticket")> _
Public Class Ticket
    Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Shared and reused for every PropertyChanging raise, so handlers are not told which member
    ''' changes.
    ''' </summary>
    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)

    Public Sub New()
        MyBase.New
        ' The callbacks make each add to or removal from TicketLigne update the line's own Ticket
        ' reference; the empty Caisse reference leaves idCaisse settable until a Caisse is
        ' attached.
        Me._TicketLigne = New EntitySet(Of TicketLigne)(AddressOf Me.attach_TicketLigne, AddressOf Me.detach_TicketLigne)
        Me._Caisse = New EntityRef(Of Caisse)
    End Sub

#Region "Table Properties"
    Private _id As Integer

    Private _idCaisse As Integer

    Private _idVendeur As Integer

    Private _montant As Decimal

    Private _nomClient As String

    Private _optionTicket As Integer?

    Private _heure As DateTime

	Private _idFidel As System.Nullable(Of Integer)

	Private _obs As String

    Private _detaxeInfo As String

	Private _idPreviousTicket As System.Nullable(Of Integer)

	Private _dateChange As System.Nullable(Of Date)

	Private _empreinte As String

#End Region

    Private _TicketLigne As EntitySet(Of TicketLigne)

    Private _Caisse As EntityRef(Of Caisse)

    ''' <summary>
    ''' The database identity supplies the value on insert and AutoSync copies it back into _id
    ''' afterwards, so before submission id keeps whatever it held.
    ''' </summary>
    <Column(Storage:="_id", AutoSync:=AutoSync.OnInsert, DbType:="Int NOT NULL IDENTITY", IsPrimaryKey:=true, IsDbGenerated:=true)> _
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal value As Integer)
            If ((Me._id = value) = false) Then
                Me.SendPropertyChanging
                Me._id = value
                Me.SendPropertyChanged("id")
            End If
        End Set
    End Property

    <Column(Storage:="_idCaisse", DbType:="Int NOT NULL")> _
    Public Property idCaisse() As Integer
        Get
            Return Me._idCaisse
        End Get
        Set(ByVal value As Integer)
            If ((Me._idCaisse = value) = false) Then
                ' Changing the raw key while a Caisse is loaded or assigned would split key and
                ' reference, so it throws; assign Caisse instead.
                If Me._Caisse.HasLoadedOrAssignedValue Then
                    Throw New System.Data.Linq.ForeignKeyReferenceAlreadyHasValueException()
                End If
                Me.SendPropertyChanging
                Me._idCaisse = value
                Me.SendPropertyChanged("idCaisse")
            End If
        End Set
    End Property

    <Column(Storage:="_idVendeur", DbType:="Int NOT NULL")> _
    Public Property idVendeur() As Integer
        Get
            Return Me._idVendeur
        End Get
        Set(ByVal value As Integer)
            If ((Me._idVendeur = value) = false) Then
                Me.SendPropertyChanging
                Me._idVendeur = value
                Me.SendPropertyChanged("idVendeur")
            End If
        End Set
    End Property

    <Column(Storage:="_montant", DbType:="Decimal(19,2) NOT NULL")> _
    Public Property montant() As Decimal
        Get
            Return Me._montant
        End Get
        Set(ByVal value As Decimal)
            If ((Me._montant = value) = false) Then
                Me.SendPropertyChanging
                Me._montant = value
                Me.SendPropertyChanged("montant")
            End If
        End Set
    End Property

    <Column(Storage:="_nomClient", DbType:="VarChar(30)")> _
    Public Property nomClient() As String
        Get
            Return Me._nomClient
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._nomClient, value) = false) Then
                Me.SendPropertyChanging
                Me._nomClient = value
                Me.SendPropertyChanged("nomClient")
            End If
        End Set
    End Property

    <Column(Storage:="_optionTicket", DbType:="Int")> _
    Public Property optionTicket() As Integer?
        Get
            Return Me._optionTicket
        End Get
        Set(ByVal value As Integer?)
            ' Nullable Equals counts Nothing to Nothing as no change and Nothing to 0 as a change,
            ' since an empty Integer? is not equal to 0.
            If Not Me._optionTicket.Equals(value) Then
                Me.SendPropertyChanging
                Me._optionTicket = value
                Me.SendPropertyChanged("optionTicket")
            End If
        End Set
    End Property

    <Column(Storage:="_heure", DbType:="DateTime NOT NULL")> _
    Public Property heure() As DateTime
        Get
            Return Me._heure
        End Get
        Set(ByVal value As DateTime)
            ' DateTime equality compares ticks only, so the same clock value with a different Kind
            ' raises no events.
            If ((Me._heure = value) = false) Then
                Me.SendPropertyChanging
                Me._heure = value
                Me.SendPropertyChanged("heure")
            End If
        End Set
    End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_idFidel", DbType:="Int")>  _
	Public Property idFidel() As System.Nullable(Of Integer)
		Get
			Return Me._idFidel
		End Get
		Set
			If (Me._idFidel.Equals(value) = false) Then
				Me.SendPropertyChanging
				Me._idFidel = value
				Me.SendPropertyChanged("idFidel")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_obs", DbType:="VarChar(255)")>  _
	Public Property obs() As String
		Get
			Return Me._obs
		End Get
		Set
			If (String.Equals(Me._obs, value) = false) Then
				Me.SendPropertyChanging
				Me._obs = value
				Me.SendPropertyChanged("obs")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_detaxeInfo", DbType:="VarChar(255)")>  _
	Public Property detaxeInfo() As String
		Get
			Return Me._detaxeInfo
		End Get
		Set
			If (String.Equals(Me._detaxeInfo, value) = false) Then
				Me.SendPropertyChanging
				Me._detaxeInfo = value
				Me.SendPropertyChanged("detaxeInfo")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_idPreviousTicket", DbType:="Int")>  _
	Public Property idPreviousTicket() As System.Nullable(Of Integer)
		Get
			Return Me._idPreviousTicket
		End Get
		Set
			If (Me._idPreviousTicket.Equals(value) = false) Then
				Me.SendPropertyChanging
				Me._idPreviousTicket = value
				Me.SendPropertyChanged("idPreviousTicket")
			End If
		End Set
	End Property

	''' <summary>
	''' The column is SmallDateTime, which stores times to the minute, so a value read back after
	''' saving can differ in seconds from the one assigned here.
	''' </summary>
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_dateChange", DbType:="SmallDateTime")>  _
	Public Property dateChange() As System.Nullable(Of Date)
		Get
			Return Me._dateChange
		End Get
		Set
			If (Me._dateChange.Equals(value) = false) Then
				Me.SendPropertyChanging
				Me._dateChange = value
				Me.SendPropertyChanged("dateChange")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_empreinte", DbType:="NVarChar(256)")>  _
	Public Property empreinte() As String
		Get
			Return Me._empreinte
		End Get
		Set
			If (String.Equals(Me._empreinte, value) = false) Then
				Me.SendPropertyChanging
				Me._empreinte = value
				Me.SendPropertyChanged("empreinte")
			End If
		End Set
	End Property

    ''' <summary>
    ''' One ticket, many lines: TicketLigne.idTicket matches id here, and the foreign key lives on
    ''' the line side.
    ''' </summary>
    <Association(Name:="Ticket_TicketLigne", Storage:="_TicketLigne", OtherKey:="idTicket", ThisKey:="id")> _
    Public Property TicketLigne() As EntitySet(Of TicketLigne)
        Get
            Return Me._TicketLigne
        End Get
        Set(ByVal value As EntitySet(Of TicketLigne))
            ' Assign replaces the contents of the existing set rather than the set itself, so the
            ' set wired in the constructor, with its callbacks, stays in place.
            Me._TicketLigne.Assign(value)
        End Set
    End Property

    <Association(Name:="Caisse_Ticket", Storage:="_Caisse", ThisKey:="idCaisse", OtherKey:="id", IsForeignKey:=true)> _
    Public Property Caisse() As Caisse
        Get
            Return Me._Caisse.Entity
        End Get
        Set(ByVal value As Caisse)
            Dim previousValue As Caisse = Me._Caisse.Entity
            ' An equal value still runs the body when the reference was never loaded or assigned,
            ' so assigning Nothing to a fresh ticket marks the link set and resets idCaisse.
            If ((Object.Equals(previousValue, value) = false) _
                        OrElse (Me._Caisse.HasLoadedOrAssignedValue = false)) Then
                Me.SendPropertyChanging
                ' The old link is cleared before leaving the old Caisse's Ticket collection, so a
                ' callback setting this property to Nothing finds no change and stops.
                If (Not (previousValue) Is Nothing) Then
                    Me._Caisse.Entity = Nothing
                    previousValue.Ticket.Remove(Me)
                End If
                Me._Caisse.Entity = value
                If (Not (value) Is Nothing) Then
                    value.Ticket.Add(Me)
                    ' Written straight to the field because the idCaisse setter would throw now
                    ' that the reference is assigned. Example: a Caisse with id 7 makes idCaisse
                    ' 7; assigning Nothing makes it 0.
                    Me._idCaisse = value.id
                Else
                    Me._idCaisse = CType(Nothing, Integer)
                End If
                Me.SendPropertyChanged("Caisse")
            End If
        End Set
    End Property

    Public Event PropertyChanging As PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Does nothing without a handler; it runs before every field write and from the TicketLigne
    ''' callbacks, so a tracker sees the ticket change when its line set changes.
    ''' </summary>
    Protected Overridable Sub SendPropertyChanging()
        If (Not (Me.PropertyChangingEvent) Is Nothing) Then
            RaiseEvent PropertyChanging(Me, Ticket.emptyChangingEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Called after each write with a new event object naming the property.
    ''' </summary>
    Protected Overridable Sub SendPropertyChanged(ByVal propertyName As String)
        If (Me.PropertyChangedEvent IsNot Nothing) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    ''' <summary>
    ''' Runs when a line is added to TicketLigne: it signals a change on this ticket, then points
    ''' the line's Ticket at this ticket so both sides agree.
    ''' </summary>
    Private Sub attach_TicketLigne(ByVal entity As TicketLigne)
        Me.SendPropertyChanging
        entity.Ticket = Me
    End Sub

    ''' <summary>
    ''' Runs when a line is removed: after signalling the change it sets the line's Ticket to
    ''' Nothing, which ends the link from the line side.
    ''' </summary>
    Private Sub detach_TicketLigne(ByVal entity As TicketLigne)
        Me.SendPropertyChanging
        entity.Ticket = Nothing
    End Sub

End Class
