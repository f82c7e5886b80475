Partial Class Form2
    Inherits Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

#Region "Komponen"
    Private txtCallsign As New TextBox
    Private txtNama As New TextBox
    Private txtKota As New TextBox
    Private txtProvinsi As New TextBox
    Private txtGrid As New TextBox
    Private txtCatatan As New TextBox
    Private btnSimpan As New Button
    Private btnHapus As New Button
    Private btnBersihkan As New Button
    Private txtCari As New TextBox
    Private btnImportCsv As New Button
    Private btnUpdateServer As New Button
    Private dgvCallbook As New DataGridView
    Private lblJumlah As New Label
#End Region

End Class
