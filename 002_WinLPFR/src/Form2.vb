' Lets the user pick a printer: on load, WMI lists every installed printer and their names fill a
' one-column grid. Double-clicking a row puts its name in sPrinter and closes with OK, while
' Button1 closes with Cancel and leaves sPrinter unchanged.
Imports System.Management

Public Class Form2
    Public sPrinter As String = ""
    Private Sub Form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadPrinters()
    End Sub

    Sub LoadPrinters()

        Dim query As New ManagementObjectSearcher("SELECT * from Win32_Printer")
        Dim dtX As New DataTable
        dtX.Columns.Add("Printer", GetType(String))

        ' Status, default and network values are read for each printer, but only the name goes
        ' into the table.
        For Each Printer In query.Get
            Dim name = Printer.GetPropertyValue("Name")
            Dim status = Printer.GetPropertyValue("Status")
            Dim isDefault = Printer.GetPropertyValue("Default")
            Dim isNetworkPrinter = Printer.GetPropertyValue("Network")
            Dim row = dtX.NewRow()
            row(0) = name
            dtX.Rows.Add(row)

        Next

        dgvSuma.DataSource = dtX

        dgvSuma.Columns(0).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click


        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()


    End Sub


    Private Sub dgvSuma_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvSuma.CellContentClick

    End Sub

    Private Sub dgvSuma_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvSuma.CellDoubleClick

        ' Double-clicking the header row gives RowIndex -1, which would otherwise index outside
        ' Rows.
        If e.RowIndex < 0 Then Exit Sub
        sPrinter = CStr(dgvSuma.Rows(e.RowIndex).Cells(0).Value)
        DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub
End Class
