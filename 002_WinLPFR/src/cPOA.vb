''' <summary>
''' Holds three Boolean flags, _bLast, _bPOA and _bNeposlate, set by the constructor.
''' </summary>
Public Class cPOA
    Public _bLast, _bPOA, _bNeposlate As Boolean

    Public Sub New(bLast As Boolean, bPOA As Boolean, bNeposlate As Boolean)
        _bLast = bLast
        _bPOA = bPOA
        _bNeposlate = bNeposlate
    End Sub
End Class
