Imports System.Windows.Forms

Partial Public Class FrmKartuQsl
    Inherits Form

    Private picPratinjau As New PictureBox
    Private rdoTerpilih As New RadioButton
    Private rdoSemua As New RadioButton
    Private txtJudul1 As New TextBox
    Private txtJudul2 As New TextBox
    Private txtSub As New TextBox
    Private txtLogo1 As New TextBox
    Private txtLogo2 As New TextBox
    Private txtRemarks As New TextBox
    Private txtLinkQr As New TextBox
    Private chkHeader As New CheckBox
    Private chkQr As New CheckBox
    Private chkWeb As New CheckBox
    Private lblLatar As New Label
    Private lblStatus As New Label
    Private WithEvents tmrPratinjau As New Timer With {.Interval = 450}
End Class
