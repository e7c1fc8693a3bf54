' Maps two SQL Server tables, dbo.Article and dbo.TicketLigne, to LINQ to SQL entity classes that
' a DataContext can query and save. Each column property's setter skips equal values; otherwise it
' raises PropertyChanging, stores the value, then raises PropertyChanged, so the change tracker
' records the old state before the first edit. Article holds a collection of each kind of child
' row, and TicketLigne holds single references to its Ticket and Article. Both sides of the
' Article–TicketLigne link are kept in step. Adding to or removing from Article.TicketLigne sets
' the line's Article property, and setting that property adds it to or removes it from the
' parent's collection, which also keeps idArticle aligned.
Imports System.ComponentModel
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

<Table(Name:="dbo.Article")> _
Public Class Article
    Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' One shared instance with an empty property name is reused for every PropertyChanging raise,
    ''' since the changing event here never names the property.
    ''' </summary>
    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)

    Private _id As Long

    Private _idMod As Integer

    Private _idCoul As Integer

    Private _idTail As Integer

    Private _idLong As System.Nullable(Of Integer)

    Private _dernierPA As Decimal

    Private _codeB_EAN As String

    Private _visible As System.Nullable(Of Boolean)

    Private _designation As String

    ''' <summary>
    ''' The four EntitySet fields are created in the constructor and only ever refilled through
    ''' Assign, so they are never Nothing for callers.
    ''' </summary>
    Private _StatAchat As EntitySet(Of StatAchat)

    Private _StatVente As EntitySet(Of StatVente)

    Private _StockMag As EntitySet(Of StockMag)

    Private _TicketLigne As EntitySet(Of TicketLigne)

    Public Sub New()
        MyBase.New()
        ' The attach and detach callbacks run when an entity is added to or removed from the set;
        ' each one sets the child's Article back-reference so the child's side matches the
        ' collection.
        Me._StatAchat = New EntitySet(Of StatAchat)(AddressOf Me.attach_StatAchat, AddressOf Me.detach_StatAchat)
        Me._StatVente = New EntitySet(Of StatVente)(AddressOf Me.attach_StatVente, AddressOf Me.detach_StatVente)
        Me._StockMag = New EntitySet(Of StockMag)(AddressOf Me.attach_StockMag, AddressOf Me.detach_StockMag)
        Me._TicketLigne = New EntitySet(Of TicketLigne)(AddressOf Me.attach_TicketLigne, AddressOf Me.detach_TicketLigne)
    End Sub

    ''' <summary>
    ''' Identity key filled by the database; AutoSync.OnInsert copies the generated value back into
    ''' _id after the insert, so a new Article reads 0 until then.
    ''' </summary>
    <Column(Storage:="_id", AutoSync:=AutoSync.OnInsert, DbType:="BigInt NOT NULL IDENTITY", IsPrimaryKey:=True, IsDbGenerated:=True)> _
    Public Property id() As Long
        Get
            Return Me._id
        End Get
        Set(value As Long)
            ' Equal assignments return early, so rewriting the same value neither raises events
            ' nor marks the entity as modified.
            If ((Me._id = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._id = value
                Me.SendPropertyChanged("id")
            End If
        End Set
    End Property

    <Column(Storage:="_idMod", DbType:="Int NOT NULL")> _
    Public Property idMod() As Integer
        Get
            Return Me._idMod
        End Get
        Set(value As Integer)
            If ((Me._idMod = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._idMod = value
                Me.SendPropertyChanged("idMod")
            End If
        End Set
    End Property

    <Column(Storage:="_idCoul", DbType:="Int NOT NULL")> _
    Public Property idCoul() As Integer
        Get
            Return Me._idCoul
        End Get
        Set(value As Integer)
            If ((Me._idCoul = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._idCoul = value
                Me.SendPropertyChanged("idCoul")
            End If
        End Set
    End Property

    <Column(Storage:="_idTail", DbType:="Int NOT NULL")> _
    Public Property idTail() As Integer
        Get
            Return Me._idTail
        End Get
        Set(value As Integer)
            If ((Me._idTail = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._idTail = value
                Me.SendPropertyChanged("idTail")
            End If
        End Set
    End Property

    <Column(Storage:="_idLong", DbType:="Int")> _
    Public Property idLong() As System.Nullable(Of Integer)
        Get
            Return Me._idLong
        End Get
        Set(value As System.Nullable(Of Integer))
            ' Nullable Equals treats two Nothing values as equal and Nothing versus 5 as
            ' different, so clearing a set value or setting a cleared one both raise the events.
            If (Me._idLong.Equals(value) = False) Then
                Me.SendPropertyChanging()
                Me._idLong = value
                Me.SendPropertyChanged("idLong")
            End If
        End Set
    End Property

    <Column(Storage:="_dernierPA", DbType:="Decimal(19,2) NOT NULL")> _
    Public Property dernierPA() As Decimal
        Get
            Return Me._dernierPA
        End Get
        Set(value As Decimal)
            ' Decimal equality ignores trailing zeros, so assigning 1.50 over a stored 1.5 is
            ' treated as no change.
            If ((Me._dernierPA = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._dernierPA = value
                Me.SendPropertyChanged("dernierPA")
            End If
        End Set
    End Property

    <Column(Storage:="_codeB_EAN", DbType:="VarChar(15)")> _
    Public Property codeB_EAN() As String
        Get
            Return Me._codeB_EAN
        End Get
        Set(value As String)
            ' String.Equals is ordinal and case-sensitive and handles Nothing; changing Nothing to
            ' an empty string, or "abc" to "ABC", counts as a change.
            If (String.Equals(Me._codeB_EAN, value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._codeB_EAN = value
                Me.SendPropertyChanged("codeB_EAN")
            End If
        End Set
    End Property

    <Column(Storage:="_visible", DbType:="Bit")> _
    Public Property visible() As System.Nullable(Of Boolean)
        Get
            Return Me._visible
        End Get
        Set(value As System.Nullable(Of Boolean))
            If (Me._visible.Equals(value) = False) Then
                Me.SendPropertyChanging()
                Me._visible = value
                Me.SendPropertyChanged("visible")
            End If
        End Set
    End Property

    <Column(Storage:="_designation", DbType:="VarChar(255)")> _
    Public Property designation() As String
        Get
            Return Me._designation
        End Get
        Set(value As String)
            If (String.Equals(Me._designation, value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._designation = value
                Me.SendPropertyChanged("designation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The children are the rows whose idArt equals this id; the setter copies the given items into
    ''' the existing set, so the attach and detach callbacks fire for each item added or dropped.
    ''' </summary>
    <Association(Name:="Article_StatAchat", Storage:="_StatAchat", ThisKey:="id", OtherKey:="idArt")> _
    Public Property StatAchat() As EntitySet(Of StatAchat)
        Get
            Return Me._StatAchat
        End Get
        Set(value As EntitySet(Of StatAchat))
            Me._StatAchat.Assign(value)
        End Set
    End Property

    <Association(Name:="Article_StatVente", Storage:="_StatVente", ThisKey:="id", OtherKey:="idArt")> _
    Public Property StatVente() As EntitySet(Of StatVente)
        Get
            Return Me._StatVente
        End Get
        Set(value As EntitySet(Of StatVente))
            Me._StatVente.Assign(value)
        End Set
    End Property

    <Association(Name:="Article_StockMag", Storage:="_StockMag", ThisKey:="id", OtherKey:="idArt")> _
    Public Property StockMag() As EntitySet(Of StockMag)
        Get
            Return Me._StockMag
        End Get
        Set(value As EntitySet(Of StockMag))
            Me._StockMag.Assign(value)
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other three associations, this one joins on the child's idArticle column.
    ''' </summary>
    <Association(Name:="Article_TicketLigne", Storage:="_TicketLigne", ThisKey:="id", OtherKey:="idArticle")> _
    Public Property TicketLigne() As EntitySet(Of TicketLigne)
        Get
            Return Me._TicketLigne
        End Get
        Set(value As EntitySet(Of TicketLigne))
            Me._TicketLigne.Assign(value)
        End Set
    End Property

    Public Event PropertyChanging As PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Overridable, so a subclass can hook or suppress notifications; every setter and attach or
    ''' detach callback goes through these two methods.
    ''' </summary>
    Protected Overridable Sub SendPropertyChanging()
        RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
    End Sub

    Protected Overridable Sub SendPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Raising PropertyChanging on the parent before changing the child lets the tracker note the
    ''' parent too; the reverse setter for TicketLigne is shown below.
    ''' </summary>
    Private Sub attach_StatAchat(entity As StatAchat)
        Me.SendPropertyChanging()
        entity.Article = Me
    End Sub

    ''' <summary>
    ''' For a TicketLigne this runs its Article setter with Nothing, which also resets idArticle to
    ''' 0.
    ''' </summary>
    Private Sub detach_StatAchat(entity As StatAchat)
        Me.SendPropertyChanging()
        entity.Article = Nothing
    End Sub

    Private Sub attach_StatVente(entity As StatVente)
        Me.SendPropertyChanging()
        entity.Article = Me
    End Sub

    Private Sub detach_StatVente(entity As StatVente)
        Me.SendPropertyChanging()
        entity.Article = Nothing
    End Sub

    Private Sub attach_StockMag(entity As StockMag)
        Me.SendPropertyChanging()
        entity.Article = Me
    End Sub

    Private Sub detach_StockMag(entity As StockMag)
        Me.SendPropertyChanging()
        entity.Article = Nothing
    End Sub

    Private Sub attach_TicketLigne(entity As TicketLigne)
        Me.SendPropertyChanging()
        entity.Article = Me
    End Sub

    Private Sub detach_TicketLigne(entity As TicketLigne)
        Me.SendPropertyChanging()
        entity.Article = Nothing
    End Sub
End Class

''' <summary>
''' Maps one row of dbo.TicketLigne, linked to a parent Ticket through idTicket and to an Article
''' through idArticle.
''' </summary>
<Table(Name:="dbo.TicketLigne")> _
Public Class TicketLigne
    Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged

    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)

    Private _id As Long

    Private _idTicket As Integer

    Private _idArticle As Long

    Private _pVente As Decimal

    Private _remise As System.Nullable(Of Decimal)

    Private _idTypeRemise As System.Nullable(Of Short)

    Private _TVA As Decimal

    Private _pAchat As Decimal

    Private _idAncienArticle As System.Nullable(Of Long)

    Private _quantite As Decimal

    ''' <summary>
    ''' Each EntityRef holds the single parent object; HasLoadedOrAssignedValue tells whether that
    ''' parent has been loaded or assigned, which the key setters and association setters both
    ''' check.
    ''' </summary>
    Private _Ticket As EntityRef(Of Ticket)

    Private _Article As EntityRef(Of Article)

    Public Sub New()
        MyBase.New()
        Me._Ticket = New EntityRef(Of Ticket)
        Me._Article = New EntityRef(Of Article)
    End Sub

    <Column(Storage:="_id", AutoSync:=AutoSync.OnInsert, DbType:="BigInt NOT NULL IDENTITY", IsPrimaryKey:=True, IsDbGenerated:=True)> _
    Public Property id() As Long
        Get
            Return Me._id
        End Get
        Set(value As Long)
            If ((Me._id = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._id = value
                Me.SendPropertyChanged("id")
            End If
        End Set
    End Property

    <Column(Storage:="_idTicket", DbType:="Int NOT NULL")> _
    Public Property idTicket() As Integer
        Get
            Return Me._idTicket
        End Get
        Set(value As Integer)
            If ((Me._idTicket = value) _
                        = False) Then
                ' Once the Ticket reference is loaded or assigned, changing the raw key would
                ' leave it disagreeing with the object, so the change is refused; set the Ticket
                ' property instead.
                If Me._Ticket.HasLoadedOrAssignedValue Then
                    Throw New ForeignKeyReferenceAlreadyHasValueException()
                End If
                Me.SendPropertyChanging()
                Me._idTicket = value
                Me.SendPropertyChanged("idTicket")
            End If
        End Set
    End Property

    <Column(Storage:="_idArticle", DbType:="BigInt NOT NULL")> _
    Public Property idArticle() As Long
        Get
            Return Me._idArticle
        End Get
        Set(value As Long)
            If ((Me._idArticle = value) _
                        = False) Then
                ' Same guard for the Article reference: after Article is loaded or assigned,
                ' change the line's article through the Article property.
                If Me._Article.HasLoadedOrAssignedValue Then
                    Throw New ForeignKeyReferenceAlreadyHasValueException()
                End If
                Me.SendPropertyChanging()
                Me._idArticle = value
                Me.SendPropertyChanged("idArticle")
            End If
        End Set
    End Property

    <Column(Storage:="_pVente", DbType:="Decimal(19,2) NOT NULL")> _
    Public Property pVente() As Decimal
        Get
            Return Me._pVente
        End Get
        Set(value As Decimal)
            If ((Me._pVente = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._pVente = value
                Me.SendPropertyChanged("pVente")
            End If
        End Set
    End Property

    <Column(Storage:="_remise", DbType:="Decimal(19,2)")> _
    Public Property remise() As System.Nullable(Of Decimal)
        Get
            Return Me._remise
        End Get
        Set(value As System.Nullable(Of Decimal))
            If (Me._remise.Equals(value) = False) Then
                Me.SendPropertyChanging()
                Me._remise = value
                Me.SendPropertyChanged("remise")
            End If
        End Set
    End Property

    <Column(Storage:="_idTypeRemise", DbType:="SmallInt")> _
    Public Property idTypeRemise() As System.Nullable(Of Short)
        Get
            Return Me._idTypeRemise
        End Get
        Set(value As System.Nullable(Of Short))
            If (Me._idTypeRemise.Equals(value) = False) Then
                Me.SendPropertyChanging()
                Me._idTypeRemise = value
                Me.SendPropertyChanged("idTypeRemise")
            End If
        End Set
    End Property

    <Column(Storage:="_TVA", DbType:="Decimal(5,2) NOT NULL")> _
    Public Property TVA() As Decimal
        Get
            Return Me._TVA
        End Get
        Set(value As Decimal)
            If ((Me._TVA = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._TVA = value
                Me.SendPropertyChanged("TVA")
            End If
        End Set
    End Property

    <Column(Storage:="_pAchat", DbType:="Decimal(19,2) NOT NULL")> _
    Public Property pAchat() As Decimal
        Get
            Return Me._pAchat
        End Get
        Set(value As Decimal)
            If ((Me._pAchat = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._pAchat = value
                Me.SendPropertyChanged("pAchat")
            End If
        End Set
    End Property

    <Column(Storage:="_idAncienArticle", DbType:="BigInt")> _
    Public Property idAncienArticle() As System.Nullable(Of Long)
        Get
            Return Me._idAncienArticle
        End Get
        Set(value As System.Nullable(Of Long))
            If (Me._idAncienArticle.Equals(value) = False) Then
                Me.SendPropertyChanging()
                Me._idAncienArticle = value
                Me.SendPropertyChanged("idAncienArticle")
            End If
        End Set
    End Property

    <Column(Storage:="_quantite", DbType:="Decimal(9,2) NOT NULL")> _
    Public Property quantite() As Decimal
        Get
            Return Me._quantite
        End Get
        Set(value As Decimal)
            If ((Me._quantite = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._quantite = value
                Me.SendPropertyChanged("quantite")
            End If
        End Set
    End Property

    ''' <summary>
    ''' DeleteOnNull means that setting Ticket to Nothing marks this line for deletion on the next
    ''' submit, rather than saving it with an empty key.
    ''' </summary>
    <Association(Name:="Ticket_TicketLigne", Storage:="_Ticket", ThisKey:="idTicket", OtherKey:="id", IsForeignKey:=True, DeleteRule:="CASCADE", DeleteOnNull:=True)> _
    Public Property Ticket() As Ticket
        Get
            Return Me._Ticket.Entity
        End Get
        Set(value As Ticket)
            Dim previousValue As Ticket = Me._Ticket.Entity
            ' The second test lets the first assignment through even when it equals the current
            ' value, for example Nothing, so the reference becomes marked as assigned.
            If ((Object.Equals(previousValue, value) _
                        = False) _
                        OrElse (Me._Ticket.HasLoadedOrAssignedValue = False)) Then
                Me.SendPropertyChanging()
                If (previousValue IsNot Nothing) Then
                    ' The reference is cleared before Remove so that any callback that sets Ticket
                    ' back to Nothing sees an equal, already-assigned value and returns at once.
                    Me._Ticket.Entity = Nothing
                    previousValue.TicketLigne.Remove(Me)
                End If
                Me._Ticket.Entity = value
                If (value IsNot Nothing) Then
                    value.TicketLigne.Add(Me)
                    Me._idTicket = value.id
                Else
                    ' CType(Nothing, Integer) is 0, so an orphaned line holds idTicket 0 until it
                    ' is deleted.
                    Me._idTicket = CType(Nothing, Integer)
                End If
                Me.SendPropertyChanged("Ticket")
            End If
        End Set
    End Property

    <Association(Name:="Article_TicketLigne", Storage:="_Article", ThisKey:="idArticle", OtherKey:="id", IsForeignKey:=True)> _
    Public Property Article() As Article
        Get
            Return Me._Article.Entity
        End Get
        Set(value As Article)
            ' Trace with old parent A and new parent B. A's Entity is cleared, then
            ' A.TicketLigne.Remove runs detach_TicketLigne, which sets Article to Nothing. That
            ' re-entry finds Nothing equal to Nothing and returns.
            Dim previousValue As Article = Me._Article.Entity
            If ((Object.Equals(previousValue, value) _
                        = False) _
                        OrElse (Me._Article.HasLoadedOrAssignedValue = False)) Then
                Me.SendPropertyChanging()
                If (previousValue IsNot Nothing) Then
                    Me._Article.Entity = Nothing
                    previousValue.TicketLigne.Remove(Me)
                End If
                ' Setting Entity before Add matters: Add runs attach_TicketLigne, which sets
                ' Article to the same parent, and that re-entry now finds an equal, assigned value
                ' and stops.
                Me._Article.Entity = value
                If (value IsNot Nothing) Then
                    value.TicketLigne.Add(Me)
                    ' The key is copied from the parent's current id, which for an Article that is
                    ' not yet inserted is 0 until its insert syncs the generated value.
                    Me._idArticle = value.id
                Else
                    ' Unlike Ticket, this association has no DeleteOnNull, so clearing Article
                    ' keeps the line and leaves idArticle at 0.
                    Me._idArticle = CType(Nothing, Long)
                End If
                Me.SendPropertyChanged("Article")
            End If
        End Set
    End Property

    Public Event PropertyChanging As PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' PropertyChanging is raised on this line before either key or reference changes, so the
    ''' tracker captures the original idTicket and idArticle.
    ''' </summary>
    Protected Overridable Sub SendPropertyChanging()
        RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
    End Sub

    Protected Overridable Sub SendPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
