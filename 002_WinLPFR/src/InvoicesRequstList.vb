''' <summary>
''' Holds one request's values, set together by the constructor and exposed through plain get/set
''' properties, five strings plus an untyped handler object. InvoicesRequstList is a list that
''' raises OnAdd after each Add and OnRemove after each Remove. Remove finds entries by sUnique, so
''' it needs items of type InvoicesRequstUser.
''' </summary>
Public Class InvoicesRequstUser
    Private _sUnique As String
    Private _handler As Object
    Private _Metoda As String
    Private _sJSON As String
    Private _sPAC As String
    Private _sRequestId As String
    Property sUnique() As String
        Get
            Return Me._sUnique
        End Get
        Set(ByVal value As String)
            Me._sUnique = value
        End Set
    End Property
    Property handler() As Object
        Get
            Return Me._handler
        End Get
        Set(ByVal value As Object)
            Me._handler = value
        End Set
    End Property
    Property Metoda() As String
        Get
            Return Me._Metoda
        End Get
        Set(ByVal value As String)
            Me._Metoda = value
        End Set
    End Property
    Property sjson() As String
        Get
            Return Me._sJSON
        End Get
        Set(ByVal value As String)
            Me._sJSON = value
        End Set
    End Property
    Property sPAC() As String
        Get
            Return Me._sPAC
        End Get
        Set(ByVal value As String)
            Me._sPAC = value
        End Set
    End Property
    Property sRequestId() As String
        Get
            Return Me._sRequestId
        End Get
        Set(ByVal value As String)
            Me._sRequestId = value
        End Set
    End Property
    Public Sub New(ByVal x_sUnique As String, ByVal x_handler As Object, ByVal x_Metoda As String, ByVal x_sJSON As String, ByVal x_sPAC As String, ByVal x_sRequestId As String)
        Me._sUnique = x_sUnique
        Me._handler = x_handler
        Me._Metoda = x_Metoda
        Me._sJSON = x_sJSON
        Me._sPAC = x_sPAC
        Me._sRequestId = x_sRequestId
    End Sub
End Class

Public Class InvoicesRequstList(Of T)
    Inherits List(Of T)

    Public Event OnAdd As EventHandler
    Public Event OnRemove As EventHandler

    ''' <summary>
    ''' Overloads hides the base Add without overriding it, so Add called through a List(Of T)
    ''' reference, or AddRange, raises no OnAdd.
    ''' </summary>
    Public Overloads Sub Add(ByVal item As T)
        MyBase.Add(item)
        ' The event args are Nothing, so handlers read the list through sender.
        RaiseEvent OnAdd(Me, Nothing)
    End Sub


    Public Overloads Sub Remove(ByVal item As T)
        Dim iIndex As Integer = -1
        ' The scan does not stop at the first match, so with duplicate sUnique values the last
        ' match is removed.
        For i As Integer = 0 To Me.Count - 1
            ' Both sides go through CObj before the cast, so any T other than InvoicesRequstUser
            ' throws InvalidCastException here.
            If DirectCast(CObj(Me.Item(i)), InvoicesRequstUser).sUnique = DirectCast(CObj(item), InvoicesRequstUser).sUnique Then
                iIndex = i
            End If
        Next
        ' With no match iIndex stays -1, and RemoveAt throws ArgumentOutOfRangeException before
        ' OnRemove is raised.
        Me.RemoveAt(iIndex)
        RaiseEvent OnRemove(Me, Nothing)
    End Sub

End Class
