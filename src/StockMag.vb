' Maps one row of dbo.StockMag for LINQ to SQL, keyed by the pair idArt and idMag, and links it to
' one Article and one FournMag through EntityRef fields. Each column setter does nothing when the
' value is unchanged. Otherwise it raises PropertyChanging before writing the field and
' PropertyChanged after, so a tracking DataContext can record the prior state. The two association
' setters keep both sides of a link in step: they move the row between the parents' StockMag
' collections and copy the parent's id into the matching key field.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

<Table(Name:="dbo.StockMag")> _
Public Class StockMag
    Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' One shared instance serves every PropertyChanging raise of every StockMag, so handlers learn
    ''' only that some member of the sender is about to change, not which one.
    ''' </summary>
    Private Shared emptyChangingEventArgs As New System.ComponentModel.PropertyChangingEventArgs(String.Empty)

#Region "Propriétés de table"

    Private _idArt As Long

    Private _idMag As Integer

    Private _quantite As Decimal

    Private _prixAchatMoy As Decimal

    Private _prixVente As Decimal

    Private _PVSolde As Decimal

    Private _alarm1 As Integer

    Private _alarm2 As Integer

    Private _alarm3 As Integer

    Private _stoTheo As System.Nullable(Of Decimal)

    Private _stoInv As System.Nullable(Of Decimal)

    Private _plcAllee As String

    Private _plcRangee As String

    Private _plcHauteur As String

#End Region

    Private _FournMag As EntityRef(Of FournMag)

    Private _Article As EntityRef(Of Article)

	''' <summary>
	''' Both references start empty, so HasLoadedOrAssignedValue is false and idArt and idMag can be
	''' set directly until an Article or FournMag is attached.
	''' </summary>
	Public Sub New()
		MyBase.New
		Me._FournMag = New EntityRef(Of FournMag)
		Me._Article = New EntityRef(Of Article)
	End Sub

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_idArt", DbType:="BigInt NOT NULL", IsPrimaryKey:=true)>  _
	Public Property idArt() As Long
		Get
			Return Me._idArt
		End Get
		Set
			' Writing the same key again does nothing and raises no events, so reassigning an
			' unchanged id never trips the guard below, even with Article loaded.
			If ((Me._idArt = value)  _
						= false) Then
				' Once Article is loaded or assigned, changing idArt alone would leave the key and
				' the referenced object disagreeing, so the change is refused; assign Article
				' instead.
				If Me._Article.HasLoadedOrAssignedValue Then
					Throw New System.Data.Linq.ForeignKeyReferenceAlreadyHasValueException()
				End If
				Me.SendPropertyChanging
				Me._idArt = value
				Me.SendPropertyChanged("idArt")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_idMag", DbType:="Int NOT NULL", IsPrimaryKey:=true)>  _
	Public Property idMag() As Integer
		Get
			Return Me._idMag
		End Get
		Set
			If ((Me._idMag = value)  _
						= false) Then
				If Me._FournMag.HasLoadedOrAssignedValue Then
					Throw New System.Data.Linq.ForeignKeyReferenceAlreadyHasValueException()
				End If
				Me.SendPropertyChanging
				Me._idMag = value
				Me.SendPropertyChanged("idMag")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_quantite", DbType:="Decimal(9,2) NOT NULL")>  _
	Public Property quantite() As Decimal
		Get
			Return Me._quantite
		End Get
		Set
			' Decimal equality is by value, so changing 5.0 to 5.00 counts as no change and raises
			' no events even though the scale differs.
			If ((Me._quantite = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._quantite = value
				Me.SendPropertyChanged("quantite")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_prixAchatMoy", DbType:="Decimal(19,2) NOT NULL")>  _
	Public Property prixAchatMoy() As Decimal
		Get
			Return Me._prixAchatMoy
		End Get
		Set
			If ((Me._prixAchatMoy = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._prixAchatMoy = value
				Me.SendPropertyChanged("prixAchatMoy")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_prixVente", DbType:="Decimal(19,2) NOT NULL")>  _
	Public Property prixVente() As Decimal
		Get
			Return Me._prixVente
		End Get
		Set
			If ((Me._prixVente = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._prixVente = value
				Me.SendPropertyChanged("prixVente")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_PVSolde", DbType:="Decimal(19,2) NOT NULL")>  _
	Public Property PVSolde() As Decimal
		Get
			Return Me._PVSolde
		End Get
		Set
			If ((Me._PVSolde = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._PVSolde = value
				Me.SendPropertyChanged("PVSolde")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_alarm1", DbType:="Int NOT NULL")>  _
	Public Property alarm1() As Integer
		Get
			Return Me._alarm1
		End Get
		Set
			If ((Me._alarm1 = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._alarm1 = value
				Me.SendPropertyChanged("alarm1")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_alarm2", DbType:="Int NOT NULL")>  _
	Public Property alarm2() As Integer
		Get
			Return Me._alarm2
		End Get
		Set
			If ((Me._alarm2 = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._alarm2 = value
				Me.SendPropertyChanged("alarm2")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_alarm3", DbType:="Int NOT NULL")>  _
	Public Property alarm3() As Integer
		Get
			Return Me._alarm3
		End Get
		Set
			If ((Me._alarm3 = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._alarm3 = value
				Me.SendPropertyChanged("alarm3")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_stoTheo", DbType:="Decimal(9,2)")>  _
	Public Property stoTheo() As System.Nullable(Of Decimal)
		Get
			Return Me._stoTheo
		End Get
		Set
			' Nullable Equals treats two Nothing values as equal and Nothing against any number as
			' different, so clearing stoTheo from 3 to Nothing raises both events while Nothing to
			' Nothing raises none.
			If (Me._stoTheo.Equals(value) = false) Then
				Me.SendPropertyChanging
				Me._stoTheo = value
				Me.SendPropertyChanged("stoTheo")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_stoInv", DbType:="Decimal(9,2)")>  _
	Public Property stoInv() As System.Nullable(Of Decimal)
		Get
			Return Me._stoInv
		End Get
		Set
			If (Me._stoInv.Equals(value) = false) Then
				Me.SendPropertyChanging
				Me._stoInv = value
				Me.SendPropertyChanged("stoInv")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_plcAllee", DbType:="VarChar(50)")>  _
	Public Property plcAllee() As String
		Get
			Return Me._plcAllee
		End Get
		Set
			' The shared String.Equals accepts Nothing on either side and compares ordinally, so
			' changing only the case of a letter still counts as a change.
			If (String.Equals(Me._plcAllee, value) = false) Then
				Me.SendPropertyChanging
				Me._plcAllee = value
				Me.SendPropertyChanged("plcAllee")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_plcRangee", DbType:="VarChar(50)")>  _
	Public Property plcRangee() As String
		Get
			Return Me._plcRangee
		End Get
		Set
			If (String.Equals(Me._plcRangee, value) = false) Then
				Me.SendPropertyChanging
				Me._plcRangee = value
				Me.SendPropertyChanged("plcRangee")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_plcHauteur", DbType:="VarChar(50)")>  _
	Public Property plcHauteur() As String
		Get
			Return Me._plcHauteur
		End Get
		Set
			If (String.Equals(Me._plcHauteur, value) = false) Then
				Me.SendPropertyChanging
				Me._plcHauteur = value
				Me.SendPropertyChanged("plcHauteur")
			End If
		End Set
	End Property

	''' <summary>
	''' Many StockMag rows point to one FournMag: idMag here matches id there, and this side holds
	''' the foreign key.
	''' </summary>
	<Global.System.Data.Linq.Mapping.AssociationAttribute(Name:="FournMag_StockMag", Storage:="_FournMag", ThisKey:="idMag", OtherKey:="id", IsForeignKey:=true)>  _
	Public Property FournMag() As FournMag
		Get
			Return Me._FournMag.Entity
		End Get
		Set
			Dim previousValue As FournMag = Me._FournMag.Entity
			' An equal value still runs the body when the reference was never loaded or assigned,
			' so assigning Nothing to a fresh instance marks it assigned and resets idMag.
			If ((Object.Equals(previousValue, value) = false)  _
						OrElse (Me._FournMag.HasLoadedOrAssignedValue = false)) Then
				Me.SendPropertyChanging
				' The reference is cleared before leaving the old parent's collection, so if that
				' removal calls back into this setter with Nothing, the equality test finds no
				' change and stops.
				If ((previousValue Is Nothing)  _
							= false) Then
					Me._FournMag.Entity = Nothing
					previousValue.StockMag.Remove(Me)
				End If
				Me._FournMag.Entity = value
				If ((value Is Nothing)  _
							= false) Then
					value.StockMag.Add(Me)
					' Written straight to the field because the idMag setter would now throw on
					' the assigned reference, and no idMag event is raised. Example: a FournMag
					' with id 4 leaves idMag at 4, while Nothing leaves 0.
					Me._idMag = value.id
				Else
					Me._idMag = CType(Nothing, Integer)
				End If
				Me.SendPropertyChanged("FournMag")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.AssociationAttribute(Name:="Article_StockMag", Storage:="_Article", ThisKey:="idArt", OtherKey:="id", IsForeignKey:=true)>  _
	Public Property Article() As Article
		Get
			Return Me._Article.Entity
		End Get
		Set
			' Same sequence as FournMag: detach from the old Article's StockMag collection, attach
			' to the new one, then copy its id, or 0 as a Long when Nothing is assigned.
			Dim previousValue As Article = Me._Article.Entity
			If ((Object.Equals(previousValue, value) = false)  _
						OrElse (Me._Article.HasLoadedOrAssignedValue = false)) Then
				Me.SendPropertyChanging
				If ((previousValue Is Nothing)  _
							= false) Then
					Me._Article.Entity = Nothing
					previousValue.StockMag.Remove(Me)
				End If
				Me._Article.Entity = value
				If ((value Is Nothing)  _
							= false) Then
					value.StockMag.Add(Me)
					Me._idArt = value.id
				Else
					Me._idArt = CType(Nothing, Long)
				End If
				Me.SendPropertyChanged("Article")
			End If
		End Set
	End Property

	Public Event PropertyChanging As Global.System.ComponentModel.PropertyChangingEventHandler Implements Global.System.ComponentModel.INotifyPropertyChanging.PropertyChanging

	Public Event PropertyChanged As Global.System.ComponentModel.PropertyChangedEventHandler Implements Global.System.ComponentModel.INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' Fires only when a handler is attached, read through the event's hidden backing field; every
	''' setter calls it before writing so a handler can still read the old value.
	''' </summary>
	Protected Overridable Sub SendPropertyChanging()
		If (Not (Me.PropertyChangingEvent) Is Nothing) Then
			RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
		End If
	End Sub

	''' <summary>
	''' Raised after the field is written, with a fresh event object naming the property.
	''' </summary>
	Protected Overridable Sub SendPropertyChanged(ByVal propertyName As [String])
		If (Not (Me.PropertyChangedEvent) Is Nothing) Then
			RaiseEvent PropertyChanged(Me, New Global.System.ComponentModel.PropertyChangedEventArgs(propertyName))
		End If
	End Sub
End Class
