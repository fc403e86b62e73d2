''' <summary>
''' Cclass koji sadrži definicije žkomadne koje korisnik šaje fiskalnoj kasi. One se čuvaju lokalno
''' i izvršavaju u tačno određeno vreme, radi dobijanja nekog rizultata recimo Z izveštaj.
''' </summary>
''' <remarks></remarks>
Public Class FPUserCommand

    ''' <summary>
    ''' Plain property bag. After the empty constructor, iBrojac is 0 and both strings are Nothing
    ''' until they are set.
    ''' </summary>
    Private _iBrojac As Integer
    Private _sCommand As String
    Private _sResponse As String

    Public Property iBrojac() As Integer
        Get
            Return _iBrojac
        End Get
        Set(ByVal value As Integer)
            _iBrojac = value
        End Set
    End Property

    Public Property sCommand() As String
        Get
            Return _sCommand
        End Get
        Set(ByVal value As String)
            _sCommand = value
        End Set
    End Property

    Public Property sResponse() As String
        Get
            Return _sResponse
        End Get
        Set(ByVal value As String)
            _sResponse = value
        End Set
    End Property

    Public Sub New()

    End Sub


End Class
