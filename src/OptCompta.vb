' Maps one row of dbo.OptCompta. The pair idMag and nomCompte identifies the row, and numCompte is
' the value held for that pair; there are no associations. Each setter does nothing on an
' unchanged value. Otherwise it raises PropertyChanging, writes the field and raises
' PropertyChanged with the property's name, which lets a LINQ to SQL change tracker capture the
' original value first.
Imports System.Data.Linq.Mapping
Imports System.Data.Linq
Imports System.ComponentModel

<Table(Name:="dbo.OptCompta")> _
Public Class OptCompta
    Implements INotifyPropertyChanging, INotifyPropertyChanged

    ''' <summary>
    ''' One args object with an empty name is reused for every changing notification, so listeners
    ''' are not told which column is about to change.
    ''' </summary>
    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)

    Private _idMag As Integer

    Private _nomCompte As String

    Private _numCompte As String

#Region "Constructeurs"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

    ''' <summary>
    ''' First half of the composite key. Unlike idMag in the other mapped rows, no entity reference
    ''' backs it, so this setter never throws.
    ''' </summary>
    <Column(Storage:="_idMag", DbType:="Int NOT NULL", IsPrimaryKey:=True)> _
    Public Property idMag As Integer
        Get
            Return Me._idMag
        End Get
        Set(value As Integer)
            If ((Me._idMag = value) _
                        = False) Then
                Me.SendPropertyChanging()
                Me._idMag = value
                Me.SendPropertyChanged("idMag")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Second key column, limited by its VarChar(15) mapping to 15 characters; together with idMag
    ''' it identifies the row.
    ''' </summary>
    <Column(Storage:="_nomCompte", DbType:="VarChar(15) NOT NULL", CanBeNull:=False, IsPrimaryKey:=True)> _
    Public Property nomCompte As String
        Get
            Return Me._nomCompte
        End Get
        Set(value As String)
            If (String.Equals(Me._nomCompte, value) = False) Then
                Me.SendPropertyChanging()
                Me._nomCompte = value
                Me.SendPropertyChanged("nomCompte")
            End If
        End Set
    End Property

    <Column(Storage:="_numCompte", DbType:="VarChar(50) NOT NULL", CanBeNull:=False)> _
    Public Property numCompte As String
        Get
            Return Me._numCompte
        End Get
        Set(value As String)
            ' The shared String.Equals tolerates Nothing, so comparing an unset account number
            ' raises no exception.
            If (String.Equals(Me._numCompte, value) = False) Then
                Me.SendPropertyChanging()
                Me._numCompte = value
                Me.SendPropertyChanged("numCompte")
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

End Class
