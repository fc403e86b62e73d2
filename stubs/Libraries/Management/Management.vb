' Stand-in for System.Management (WMI), a Windows host service this machine lacks; under Mono every
' member of the real assembly throws. The members the program calls: searches find no objects and
' the event watcher raises no events.
Imports System.Collections

Namespace System.Management

    Public Class ObjectQuery
        Public Property QueryString As String

        Public Sub New(ByVal query As String)
            QueryString = query
        End Sub
    End Class

    Public Class WqlEventQuery
        Inherits ObjectQuery

        Public Sub New(ByVal query As String)
            MyBase.New(query)
        End Sub
    End Class

    Public Class PropertyData
        Public Property Value As Object
    End Class

    Public Class ManagementBaseObject
        Public ReadOnly Property Properties As New Dictionary(Of String, PropertyData)

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return Properties(name).Value
            End Get
        End Property
    End Class

    Public Class ManagementObject
        Inherits ManagementBaseObject
    End Class

    Public Class ManagementObjectCollection
        Implements IEnumerable

        Private ReadOnly objects As New List(Of ManagementObject)

        Public ReadOnly Property Count As Integer
            Get
                Return objects.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return objects.GetEnumerator()
        End Function
    End Class

    Public Class ManagementObjectSearcher
        Public Property Query As ObjectQuery

        Public Sub New(ByVal query As String)
            Me.Query = New ObjectQuery(query)
        End Sub

        Public Sub New(ByVal query As ObjectQuery)
            Me.Query = query
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Return New ManagementObjectCollection()
        End Function
    End Class

    Public Class EventArrivedEventArgs
        Inherits EventArgs
        Public Property NewEvent As ManagementBaseObject
    End Class

    Public Delegate Sub EventArrivedEventHandler(ByVal sender As Object, ByVal e As EventArrivedEventArgs)

    Public Class ManagementEventWatcher
        Public Property Query As ObjectQuery
        Public Event EventArrived As EventArrivedEventHandler

        Public Sub Start()
        End Sub

        Public Sub [Stop]()
        End Sub

        ' No event ever arrives on this machine: the call waits as a watcher with no event does.
        Public Function WaitForNextEvent() As ManagementBaseObject
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
            Return Nothing
        End Function
    End Class
End Namespace
