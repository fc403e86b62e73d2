''' <summary>
''' Plain record of an item's PLU, sNaziv, Decimal price and sStopa, all assigned by its
''' constructor.
''' </summary>
Public Class Artikal
    Public iPLU As Integer
    Public sNaziv As String
    Public dCena As Decimal
    Public sStopa As String

    Public Sub New(_iPLU As Integer, _sNaziv As String, _dCena As Decimal, _sStopa As String)
        iPLU = _iPLU
        sNaziv = _sNaziv
        dCena = _dCena
        sStopa = _sStopa
    End Sub
End Class
