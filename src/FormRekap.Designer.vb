Partial Class FormRekap
    Inherits System.Windows.Forms.Form

    ' --- kontrol filter ---
    Private dtpDari As New DateTimePicker
    Private dtpSampai As New DateTimePicker
    Private cboBand As New ComboBox
    Private cboMode As New ComboBox
    Private cboDupe As New ComboBox
    Private txtLokal As New TextBox

    ' --- panel band / mode ---
    Private pnlBand As New FlowLayoutPanel
    Private pnlMode As New FlowLayoutPanel

    Private lblLokalInfo As New Label

    ' --- daftar qso + status ---
    Private lblDaftar As New Label
    Private dgv As New DataGridView
    Private lblStatus As New Label
End Class
