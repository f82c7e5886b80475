''' <summary>
''' Setelan ekspor Cabrillo 3.0. Hidup selama Form1 terbuka (tidak disimpan ke file).
''' </summary>
Public Class SetelanCabrillo
    Public Contest As String = ""
    Public Nama As String = ""
    Public Alamat As String = ""
    Public Email As String = ""
    ''' <summary>
    ''' These category defaults are what the dialog's combo boxes show first. Whatever the user
    ''' picks or types is written back trimmed and uppercased.
    ''' </summary>
    Public KategoriOperator As String = "SINGLE-OP"
    Public KategoriBand As String = "ALL"
    Public KategoriMode As String = "MIXED"
    Public KategoriPower As String = "LOW"
    ''' <summary>True: exchange dikirim berupa nomor urut 001, 002, ...</summary>
    Public ExchKirimNomorUrut As Boolean
    ''' <summary>Exchange tetap yang dikirim bila tidak memakai nomor urut.</summary>
    Public ExchKirim As String = ""
    ''' <summary>Exchange diterima: 0 tidak ada, 1 Provinsi QSO, 2 Catatan QSO.</summary>
    Public ExchTerimaDari As Integer = 1
End Class

''' <summary>Dialog pengisi SetelanCabrillo; OK menulis balik ke objek yang diberikan.</summary>
Public Class FormCabrillo
    Inherits Form

    ''' <summary>
    ''' The object passed in is changed only in Simpan, which runs only on OK. Batal or closing the
    ''' window leaves it as it was.
    ''' </summary>
    Private ReadOnly setelan As SetelanCabrillo
    Private ReadOnly txtContest As New TextBox()
    Private ReadOnly txtNama As New TextBox()
    Private ReadOnly txtAlamat As New TextBox()
    Private ReadOnly txtEmail As New TextBox()
    Private ReadOnly cboOperator As New ComboBox()
    Private ReadOnly cboBand As New ComboBox()
    Private ReadOnly cboMode As New ComboBox()
    Private ReadOnly cboPower As New ComboBox()
    Private ReadOnly chkNomorUrut As New CheckBox()
    Private ReadOnly txtExchKirim As New TextBox()
    Private ReadOnly cboExchTerima As New ComboBox()

    Public Sub New(setelan As SetelanCabrillo)
        Me.setelan = setelan
        Dim btnOk As New Button()
        GayaDialog.SiapkanDialog(Me, "Setelan Export Cabrillo", 470, 480, btnOk, "OK")

        ' y is the top of the next row. Each BarisIsian or Pilihan call places one row and returns
        ' y + 30.
        Dim y As Integer = 14
        y = GayaDialog.BarisIsian(Me, "CONTEST", txtContest, y, 260)
        txtContest.CharacterCasing = CharacterCasing.Upper
        y = GayaDialog.BarisIsian(Me, "Nama operator", txtNama, y, 260)
        y = GayaDialog.BarisIsian(Me, "Alamat", txtAlamat, y, 260)
        y = GayaDialog.BarisIsian(Me, "Email", txtEmail, y, 260)
        y += 6
        y = Pilihan("CATEGORY-OPERATOR", cboOperator, {"SINGLE-OP", "MULTI-OP", "CHECKLOG"}, setelan.KategoriOperator, y)
        y = Pilihan("CATEGORY-BAND", cboBand, {"ALL", "160M", "80M", "40M", "20M", "15M", "10M", "6M", "2M", "222", "432", "902", "1.2G"}, setelan.KategoriBand, y)
        y = Pilihan("CATEGORY-MODE", cboMode, {"MIXED", "CW", "SSB", "DIGI", "RTTY", "FM"}, setelan.KategoriMode, y)
        y = Pilihan("CATEGORY-POWER", cboPower, {"LOW", "HIGH", "QRP"}, setelan.KategoriPower, y)
        y += 6
        chkNomorUrut.Text = "Exchange dikirim: nomor urut (001, 002, ...)"
        chkNomorUrut.AutoSize = True
        chkNomorUrut.Location = New Point(14, y)
        Controls.Add(chkNomorUrut)
        y += 28
        y = GayaDialog.BarisIsian(Me, "Exchange dikirim tetap", txtExchKirim, y, 120)
        txtExchKirim.CharacterCasing = CharacterCasing.Upper
        ' Ticking the sequence-number box disables the fixed-exchange box. Its text is kept and
        ' still saved.
        AddHandler chkNomorUrut.CheckedChanged, Sub() txtExchKirim.Enabled = Not chkNomorUrut.Checked
        cboExchTerima.DropDownStyle = ComboBoxStyle.DropDownList
        ' Item order matches the ExchTerimaDari values 0, 1 and 2, because the index is stored
        ' directly.
        cboExchTerima.Items.AddRange(New Object() {"(tidak ada)", "Provinsi QSO", "Catatan QSO"})
        ' This is the last row, so the returned y is not needed.
        GayaDialog.BarisIsian(Me, "Exchange diterima dari", cboExchTerima, y, 160)

        txtContest.Text = setelan.Contest
        txtNama.Text = setelan.Nama
        txtAlamat.Text = setelan.Alamat
        txtEmail.Text = setelan.Email
        chkNomorUrut.Checked = setelan.ExchKirimNomorUrut
        txtExchKirim.Text = setelan.ExchKirim
        ' Set explicitly because setting Checked to False on an unchecked box raises no
        ' CheckedChanged, so the handler would not run.
        txtExchKirim.Enabled = Not setelan.ExchKirimNomorUrut
        ' Clamps the stored value to 0..2 so it always selects an item: 5 becomes 2 and -1 becomes
        ' 0.
        cboExchTerima.SelectedIndex = Math.Max(0, Math.Min(2, setelan.ExchTerimaDari))

        ' OK copies the fields into the settings object first, then sets DialogResult and closes.
        AddHandler btnOk.Click, Sub()
                                    Simpan()
                                    DialogResult = DialogResult.OK : Close()
                                End Sub
    End Sub

    ''' <summary>
    ''' Adds a labelled combo box, fills it with the suggested values and shows the current value,
    ''' then returns the next y.
    ''' </summary>
    Private Function Pilihan(judul As String, cbo As ComboBox, isi As String(), nilai As String, y As Integer) As Integer
        ' Boleh diketik bila kategori yang dibutuhkan kontes tidak ada di daftar.
        cbo.DropDownStyle = ComboBoxStyle.DropDown
        cbo.Items.AddRange(isi)
        ' Setting Text shows the stored value even when it is not in the list.
        cbo.Text = nilai
        Return GayaDialog.BarisIsian(Me, judul, cbo, y, 160)
    End Function

    Private Sub Simpan()
        setelan.Contest = txtContest.Text.Trim()
        setelan.Nama = txtNama.Text.Trim()
        setelan.Alamat = txtAlamat.Text.Trim()
        setelan.Email = txtEmail.Text.Trim()
        ' Free-typed categories are normalized, so " single-op" becomes "SINGLE-OP".
        setelan.KategoriOperator = cboOperator.Text.Trim().ToUpper()
        setelan.KategoriBand = cboBand.Text.Trim().ToUpper()
        setelan.KategoriMode = cboMode.Text.Trim().ToUpper()
        setelan.KategoriPower = cboPower.Text.Trim().ToUpper()
        setelan.ExchKirimNomorUrut = chkNomorUrut.Checked
        setelan.ExchKirim = txtExchKirim.Text.Trim()
        ' The list is DropDownList and its index was set in the constructor, so this index stays
        ' in 0..2.
        setelan.ExchTerimaDari = cboExchTerima.SelectedIndex
    End Sub
End Class
