Partial Class FrmAkunDx
    Inherits Form

    Private txtQrzUser As New TextBox()
    Private txtQrzPass As New TextBox()
    Private txtHamUser As New TextBox()
    Private txtHamPass As New TextBox()
    Private chkCallook As New CheckBox()
    Private txtTes As New TextBox()
    Private lblHasil As New Label()
End Class
