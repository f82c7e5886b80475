''' <summary>
''' Provides a window for maintaining a local callsign directory: an entry panel at the top, a
''' search box and import/update buttons, and a read-only grid below. All controls are created and
''' placed in code by SusunForm, and the data is first loaded in the Load handler. Data flows in one
''' loop. MuatDaftar fetches rows from Database using the search text and binds them to the grid.
''' Clicking a row copies its cells into the text boxes. Save, delete, CSV import and server update
''' each write through Database or CallbookCsvIO and then call MuatDaftar again, so the grid and the
''' total label always show the stored state after an action.
''' </summary>
Public Class Form2

#Region "Warna & Font"
    Private ReadOnly warnaAksen As Color = Color.FromArgb(41, 128, 185)
    Private ReadOnly warnaTombol As Color = Color.FromArgb(174, 214, 241)
    Private ReadOnly warnaTombolHover As Color = Color.FromArgb(133, 193, 233)
    Private ReadOnly fontLabel As Font = New Font("Segoe UI", 8, FontStyle.Regular)
    Private ReadOnly fontInput As Font = New Font("Segoe UI", 9, FontStyle.Regular)
#End Region

#Region "Konstruktor"
    Public Sub New()
        Text = "Callbook - Database Callsign Lokal"
        AutoScaleMode = AutoScaleMode.None
        ClientSize = New Size(820, 620)
        StartPosition = FormStartPosition.CenterParent
        Font = New Font("Segoe UI", 9)
        BackColor = Color.FromArgb(235, 244, 253)
        MinimumSize = New Size(650, 450)
        IkonSyrenix.Pasang(Me)
        SusunForm()
        AddHandler Load, AddressOf Form2_Load
    End Sub

    Private Sub Form2_Load(sender As Object, e As EventArgs)
        MuatDaftar()
    End Sub

    Private Sub GayaTombol(btn As Button)
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderColor = warnaAksen
        btn.FlatAppearance.BorderSize = 1
        btn.FlatAppearance.MouseOverBackColor = warnaTombolHover
        btn.BackColor = warnaTombol
        btn.ForeColor = Color.FromArgb(21, 67, 96)
        btn.Cursor = Cursors.Hand
    End Sub
#End Region

#Region "Susun Form"
    Private Sub SusunForm()
        Dim grpForm As New GroupBox
        grpForm.Text = "Tambah / Edit Entry Callbook"
        grpForm.Left = 15 : grpForm.Top = 10 : grpForm.Width = 775 : grpForm.Height = 130
        grpForm.ForeColor = warnaAksen
        grpForm.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        grpForm.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpForm)

        TambahField(grpForm, "CALLSIGN", txtCallsign, 15, 25, 120)
        TambahField(grpForm, "NAMA", txtNama, 145, 25, 185)
        TambahField(grpForm, "KOTA", txtKota, 340, 25, 125)
        TambahField(grpForm, "PROVINSI", txtProvinsi, 475, 25, 100)
        TambahField(grpForm, "GRID", txtGrid, 585, 25, 60)
        txtGrid.CharacterCasing = CharacterCasing.Upper
        txtGrid.MaxLength = 6
        txtCallsign.CharacterCasing = CharacterCasing.Upper
        txtKota.CharacterCasing = CharacterCasing.Upper
        TambahField(grpForm, "CATATAN", txtCatatan, 15, 72, 630)

        btnSimpan.Text = "💾 Simpan"
        btnSimpan.Left = 655 : btnSimpan.Top = 20 : btnSimpan.Width = 105 : btnSimpan.Height = 26
        GayaTombol(btnSimpan)
        btnSimpan.BackColor = warnaAksen
        btnSimpan.ForeColor = Color.White
        grpForm.Controls.Add(btnSimpan)
        AddHandler btnSimpan.Click, AddressOf btnSimpan_Click

        btnHapus.Text = "Hapus"
        btnHapus.Left = 655 : btnHapus.Top = 52 : btnHapus.Width = 105 : btnHapus.Height = 26
        GayaTombol(btnHapus)
        grpForm.Controls.Add(btnHapus)
        AddHandler btnHapus.Click, AddressOf btnHapus_Click

        btnBersihkan.Text = "Bersihkan"
        btnBersihkan.Left = 655 : btnBersihkan.Top = 84 : btnBersihkan.Width = 105 : btnBersihkan.Height = 26
        GayaTombol(btnBersihkan)
        grpForm.Controls.Add(btnBersihkan)
        AddHandler btnBersihkan.Click, Sub() BersihkanInput()

        Dim lblCari As New Label
        lblCari.Text = "Cari..."
        lblCari.Left = 15 : lblCari.Top = 150 : lblCari.Width = 45
        lblCari.Anchor = AnchorStyles.Top Or AnchorStyles.Left

        Dim tt As New ToolTip()
        tt.SetToolTip(txtCari, "Cari berdasarkan Callsign, Nama, atau Kota")
        Controls.Add(lblCari)
        txtCari.Left = 65 : txtCari.Top = 147 : txtCari.Width = 220
        txtCari.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        Controls.Add(txtCari)
        AddHandler txtCari.TextChanged, Sub() MuatDaftar()

        btnImportCsv.Text = "↑ Import CSV (Excel)"
        btnImportCsv.Left = 375 : btnImportCsv.Top = 145 : btnImportCsv.Width = 170 : btnImportCsv.Height = 26
        btnImportCsv.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        GayaTombol(btnImportCsv)
        Controls.Add(btnImportCsv)
        AddHandler btnImportCsv.Click, AddressOf btnImportCsv_Click

        btnUpdateServer.Text = "🔄 Update Data dari Server"
        btnUpdateServer.Left = 560 : btnUpdateServer.Top = 145 : btnUpdateServer.Width = 200 : btnUpdateServer.Height = 26
        btnUpdateServer.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        GayaTombol(btnUpdateServer)
        btnUpdateServer.BackColor = warnaAksen
        btnUpdateServer.ForeColor = Color.White
        Controls.Add(btnUpdateServer)
        AddHandler btnUpdateServer.Click, AddressOf btnUpdateServer_Click

        dgvCallbook.Left = 15 : dgvCallbook.Top = 180 : dgvCallbook.Width = 775 : dgvCallbook.Height = 360
        dgvCallbook.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        dgvCallbook.ReadOnly = True
        dgvCallbook.AllowUserToAddRows = False
        dgvCallbook.AllowUserToDeleteRows = False
        dgvCallbook.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvCallbook.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgvCallbook.RowHeadersVisible = False
        dgvCallbook.BackgroundColor = Color.White
        dgvCallbook.BorderStyle = BorderStyle.None
        dgvCallbook.GridColor = Color.FromArgb(214, 234, 248)
        dgvCallbook.ColumnHeadersDefaultCellStyle.BackColor = warnaAksen
        dgvCallbook.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgvCallbook.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        dgvCallbook.ColumnHeadersHeight = 30
        dgvCallbook.EnableHeadersVisualStyles = False
        dgvCallbook.DefaultCellStyle.SelectionBackColor = warnaTombolHover
        dgvCallbook.DefaultCellStyle.SelectionForeColor = Color.FromArgb(21, 67, 96)
        dgvCallbook.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 250, 254)
        AddHandler dgvCallbook.CellClick, AddressOf dgvCallbook_CellClick
        AddHandler dgvCallbook.DataBindingComplete, Sub() AturKolom()
        Controls.Add(dgvCallbook)

        lblJumlah.Left = 15 : lblJumlah.Top = 550 : lblJumlah.Width = 600
        lblJumlah.ForeColor = Color.Gray
        lblJumlah.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.Add(lblJumlah)
    End Sub

    Private Sub TambahField(parent As Control, label As String, ctrl As Control, left As Integer, top As Integer, width As Integer)
        Dim lbl As New Label
        lbl.Text = label
        lbl.Left = left : lbl.Top = top : lbl.Width = width
        lbl.ForeColor = Color.Gray
        lbl.Font = fontLabel
        lbl.AutoSize = False
        lbl.Height = 15
        parent.Controls.Add(lbl)
        ctrl.Font = fontInput
        ctrl.Left = left : ctrl.Top = top + 18 : ctrl.Width = width
        ctrl.Height = 24
        parent.Controls.Add(ctrl)
    End Sub
#End Region

#Region "Aksi Tombol"
    Private Sub btnSimpan_Click(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtCallsign.Text) Then
            MessageBox.Show("Callsign wajib diisi.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtCallsign.Focus()
            Return
        End If
        Try
            Dim gridRapi = txtGrid.Text.Trim().ToUpper()
            If gridRapi <> "" AndAlso Database.RapikanGrid(gridRapi) = "" Then
                MessageBox.Show("Format Grid Locator tidak valid. Contoh benar: OI33 atau OI33AW.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtGrid.Focus()
                Return
            End If
            Database.SimpanCallbook(txtCallsign.Text.Trim(), txtNama.Text.Trim(), txtProvinsi.Text.Trim(), txtCatatan.Text.Trim(), txtKota.Text.Trim().ToUpper(), gridRapi)
            MuatDaftar()
            BersihkanInput()
        Catch ex As Exception
            MessageBox.Show("Gagal menyimpan: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnHapus_Click(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtCallsign.Text) Then Return
        Dim konfirmasi = MessageBox.Show("Hapus callsign " & txtCallsign.Text.Trim().ToUpper() & " dari Callbook?", "Konfirmasi", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If konfirmasi = DialogResult.Yes Then
            Database.HapusCallbook(txtCallsign.Text.Trim())
            MuatDaftar()
            BersihkanInput()
        End If
    End Sub

    Private Sub BersihkanInput()
        txtCallsign.Clear() : txtNama.Clear() : txtKota.Clear() : txtProvinsi.Clear() : txtGrid.Clear() : txtCatatan.Clear()
        txtCallsign.Focus()
    End Sub

    Private Sub dgvCallbook_CellClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then Return
        Dim row = dgvCallbook.Rows(e.RowIndex)
        txtCallsign.Text = Convert.ToString(row.Cells("Callsign").Value)
        txtNama.Text = Convert.ToString(row.Cells("Nama").Value)
        txtKota.Text = If(dgvCallbook.Columns.Contains("Kota"), Convert.ToString(row.Cells("Kota").Value), "")
        txtProvinsi.Text = Convert.ToString(row.Cells("Provinsi").Value)
        txtGrid.Text = If(dgvCallbook.Columns.Contains("Grid"), Convert.ToString(row.Cells("Grid").Value), "")
        txtCatatan.Text = Convert.ToString(row.Cells("Catatan").Value)
    End Sub

    Private Sub btnImportCsv_Click(sender As Object, e As EventArgs)
        Using ofd As New OpenFileDialog
            ofd.Filter = "CSV / Excel CSV (*.csv)|*.csv|Semua File (*.*)|*.*"
            If ofd.ShowDialog() = DialogResult.OK Then
                btnImportCsv.Enabled = False
                Dim kursorLama = Cursor : Cursor = Cursors.WaitCursor
                Try
                    Dim jumlah = CallbookCsvIO.ImporCallbookCsv(ofd.FileName)
                    MuatDaftar()
                    MessageBox.Show(jumlah & " entry berhasil diimpor ke Callbook.", "Import Berhasil", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show("Gagal import: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Finally
                    Cursor = kursorLama : btnImportCsv.Enabled = True
                End Try
            End If
        End Using
    End Sub

    Private Async Sub btnUpdateServer_Click(sender As Object, e As EventArgs)
        Dim jawab = MessageBox.Show("Ambil data Callbook terbaru dari server sekarang?" & vbCrLf &
            "Data yang sudah ada akan diperbarui/ditambah (data lama tidak hilang, kecuali callsign-nya cocok dan datanya berubah).",
            "Update Data", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If jawab <> DialogResult.Yes Then Exit Sub

        Me.btnUpdateServer.Enabled = False
        Dim kursorLama = Me.Cursor
        Me.Cursor = Cursors.WaitCursor
        lblJumlah.Text = "Sedang mengunduh & memasang data dari server..."

        Try
            Dim jumlah As Integer = Await CallbookCsvIO.UpdateCallbookDariServerAsync()
            MuatDaftar()
            MessageBox.Show(jumlah & " entry berhasil diperbarui dari server.",
                            "Update Berhasil", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Gagal update dari server: " & ex.Message & vbCrLf & vbCrLf &
                            "Pastikan koneksi internet aktif dan server bisa diakses. " &
                            "Kalau masih gagal, bisa pakai tombol 'Import CSV (Excel)' sebagai cadangan.",
                            "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            MuatDaftar()
        Finally
            Me.Cursor = kursorLama
            Me.btnUpdateServer.Enabled = True
        End Try
    End Sub

    Private Sub MuatDaftar()
        Dim dt = Database.AmbilSemuaCallbook(txtCari.Text.Trim())
        dgvCallbook.DataSource = dt
        lblJumlah.Text = "Total entry Callbook: " & Database.HitungCallbook()
    End Sub

    Private Sub AturKolom()
        Dim lebarKolom As New Dictionary(Of String, Single) From {
            {"Callsign", 70}, {"Nama", 150}, {"Kota", 95}, {"Provinsi", 85}, {"Grid", 50}, {"Catatan", 70}}
        For Each kv In lebarKolom
            If dgvCallbook.Columns.Contains(kv.Key) Then
                dgvCallbook.Columns(kv.Key).FillWeight = kv.Value
                dgvCallbook.Columns(kv.Key).MinimumWidth = 50
            End If
        Next
        If dgvCallbook.Columns.Contains("Callsign") Then
            dgvCallbook.Columns("Callsign").DefaultCellStyle.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        End If
    End Sub
#End Region

End Class
