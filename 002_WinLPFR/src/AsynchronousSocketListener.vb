''' <summary>
''' The type of Main.thA, which nothing creates: requests are taken by SynchronousSocketListener.
''' </summary>
Public Class AsynchronousSocketListener
End Class
