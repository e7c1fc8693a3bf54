Imports System.ComponentModel
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

''' <summary>
''' Each row is tied to one Article through idArt, kept in step from both sides: the key column and
''' the Article reference.
''' </summary>
<Table(Name:="dbo.StatAchat")> _
Public Class StatAchat
    Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged

    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)

    Private _idArt As Long

    ''' <summary>
    ''' The reference starts empty. HasLoadedOrAssignedValue stays False until the Article is read
    ''' through the context or set through the property.
    ''' </summary>
    Private _Article As EntityRef(Of Article)

    Public Sub New()
        MyBase.New()
        Me._Article = New EntityRef(Of Article)
    End Sub

    <Column(Storage:="_idArt", DbType:="BigInt NOT NULL")> _
    Public Property idArt() As Long
        Get
            Return Me._idArt
        End Get
        Set(value As Long)
            If ((Me._idArt = value) _
                        = False) Then
                ' Once the reference has been loaded or assigned, changing the key on its own
                ' would leave the two disagreeing, so the setter throws. For example, after
                ' reading Article, setting idArt to another number throws, but setting the same
                ' number does nothing.
                If Me._Article.HasLoadedOrAssignedValue Then
                    Throw New ForeignKeyReferenceAlreadyHasValueException()
                End If
                Me.SendPropertyChanging()
                Me._idArt = value
                Me.SendPropertyChanged("idArt")
            End If
        End Set
    End Property

    <Association(Name:="Article_StatAchat", Storage:="_Article", ThisKey:="idArt", OtherKey:="id", IsForeignKey:=True)> _
    Public Property Article() As Article
        Get
            Return Me._Article.Entity
        End Get
        Set(value As Article)
            Dim previousValue As Article = Me._Article.Entity
            ' The body runs when the article differs, or when the reference was never loaded or
            ' assigned. A first assignment of Nothing therefore still marks it as assigned and
            ' sets idArt to 0.
            If ((Object.Equals(previousValue, value) _
                        = False) _
                        OrElse (Me._Article.HasLoadedOrAssignedValue = False)) Then
                Me.SendPropertyChanging()
                If (previousValue IsNot Nothing) Then
                    ' Entity is cleared before this row is removed from the old article's
                    ' StatAchat set. If that removal sets Article back to Nothing, the test above
                    ' then sees no change and the setter does not run a second time.
                    Me._Article.Entity = Nothing
                    previousValue.StatAchat.Remove(Me)
                End If
                Me._Article.Entity = value
                If (value IsNot Nothing) Then
                    ' The row joins the new article's set so both sides agree. The key is written
                    ' to the field directly, because the idArt setter would throw now that the
                    ' reference is assigned; an article with id 42 gives _idArt = 42.
                    value.StatAchat.Add(Me)
                    Me._idArt = value.id
                Else
                    ' With no article, the key becomes 0. The column is NOT NULL, so 0 is what
                    ' would be saved.
                    Me._idArt = CType(Nothing, Long)
                End If
                Me.SendPropertyChanged("Article")
            End If
        End Set
    End Property

    Public Event PropertyChanging As PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Overridable Sub SendPropertyChanging()
        ' There is no Nothing check here, unlike FournMag. In VB, RaiseEvent does nothing when no
        ' handler is attached, so the effect is the same.
        RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
    End Sub

    Protected Overridable Sub SendPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class

''' <summary>
''' StatVente uses the same two-sided link as StatAchat, to dbo.StatVente and to the Article's
''' StatVente set.
''' </summary>
<Table(Name:="dbo.StatVente")> _
Public Class StatVente
    Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged

    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)

    Private _idArt As Long

    Private _Article As EntityRef(Of Article)

    Public Sub New()
        MyBase.New()
        Me._Article = New EntityRef(Of Article)
    End Sub

    <Column(Storage:="_idArt", DbType:="BigInt NOT NULL")> _
    Public Property idArt() As Long
        Get
            Return Me._idArt
        End Get
        Set(value As Long)
            If ((Me._idArt = value) _
                        = False) Then
                ' The same rule as StatAchat applies: the key can no longer change on its own once
                ' Article has been loaded or assigned.
                If Me._Article.HasLoadedOrAssignedValue Then
                    Throw New ForeignKeyReferenceAlreadyHasValueException()
                End If
                Me.SendPropertyChanging()
                Me._idArt = value
                Me.SendPropertyChanged("idArt")
            End If
        End Set
    End Property

    <Association(Name:="Article_StatVente", Storage:="_Article", ThisKey:="idArt", OtherKey:="id", IsForeignKey:=True)> _
    Public Property Article() As Article
        Get
            Return Me._Article.Entity
        End Get
        Set(value As Article)
            Dim previousValue As Article = Me._Article.Entity
            If ((Object.Equals(previousValue, value) _
                        = False) _
                        OrElse (Me._Article.HasLoadedOrAssignedValue = False)) Then
                Me.SendPropertyChanging()
                If (previousValue IsNot Nothing) Then
                    ' Entity is cleared before the removal, as in StatAchat, so a callback that
                    ' resets Article finds nothing left to change.
                    Me._Article.Entity = Nothing
                    previousValue.StatVente.Remove(Me)
                End If
                Me._Article.Entity = value
                If (value IsNot Nothing) Then
                    value.StatVente.Add(Me)
                    ' The key is copied from the new article, bypassing the idArt setter, which
                    ' would now throw.
                    Me._idArt = value.id
                Else
                    Me._idArt = CType(Nothing, Long)
                End If
                Me.SendPropertyChanged("Article")
            End If
        End Set
    End Property

    Public Event PropertyChanging As PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Overridable Sub SendPropertyChanging()
        RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
    End Sub

    Protected Overridable Sub SendPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
