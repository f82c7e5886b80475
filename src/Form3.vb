Imports System.IO

''' <summary>
''' A modal Windows Forms dialog that lists logging events from `Database` in a read-only grid and
''' keeps a side panel of text boxes for adding, editing and deleting them. Selecting a grid row
''' copies its cells into the text boxes and records the row's Id in `idSedangDiedit`, and the Ubah
''' and Hapus buttons act on that Id. Each successful write calls `MuatDaftar`, which rebinds the
''' grid to a fresh table and clears the inputs. "Pilih &amp; Gunakan" copies the current grid row
''' into the public `KegiatanTerpilih*` properties and closes with DialogResult.OK, so a caller
''' reads those properties only after an OK result.
''' </summary>
Public Class Form3

    Inherits System.Windows.Forms.Form
    Private ReadOnly warnaAksen As Color = Color.FromArgb(41, 128, 185)
    Private ReadOnly warnaTombol As Color = Color.FromArgb(174, 214, 241)
    Private ReadOnly warnaTombolHover As Color = Color.FromArgb(133, 193, 233)

    Private txtNamaKegiatan As New TextBox()
    Private txtCallsignStasiun As New TextBox()
    Private txtCallsignOperator As New TextBox()
    Private txtGridLocator As New TextBox()
    Private btnPilihGunakan As New Button()
    Private btnTambah As New Button()
    Private btnUbah As New Button()
    Private btnHapus As New Button()
    Private btnBersihkan As New Button()
    Private dgvKegiatan As New DataGridView()
    Private lblJumlah As New Label()

    ''' <summary>
    ''' Holds the Id of the row last selected in the grid, or -1 for none. It is set only by
    ''' `dgvKegiatan_SelectionChanged` and reset by `BersihkanInput`, and Ubah and Hapus refuse to
    ''' run while it is -1.
    ''' </summary>
    Private idSedangDiedit As Integer = -1

    ''' <summary>
    ''' These keep their -1 and empty defaults unless `btnPilihGunakan_Click` fills them just before
    ''' the dialog closes with OK.
    ''' </summary>
    Public Property KegiatanTerpilihId As Integer = -1
    Public Property KegiatanTerpilihNama As String = ""
    Public Property KegiatanTerpilihCallsignStasiun As String = ""
    Public Property KegiatanTerpilihCallsignOperator As String = ""
    Public Property KegiatanTerpilihGrid As String = ""
    Private ReadOnly fontLabel As Font = New Font("Segoe UI", 8.0F, FontStyle.Regular)
    Private ReadOnly fontInput As Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)

    Public Sub New()
        Me.Text = "Buku Log Kegiatan"

        ' With scaling off, the fixed pixel positions set in `SusunForm` are used exactly as
        ' written and are not rescaled for font or DPI.
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None

        Me.ClientSize = New System.Drawing.Size(900, 620)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Font = New Font("Segoe UI", 9.0F)
        Me.BackColor = Color.FromArgb(235, 244, 253)
        Me.MinimumSize = New Size(700, 450)

        ' The icon is loaded only if the file sits beside the executable; otherwise the form keeps
        ' its default icon.
        Dim iconPath As String = Path.Combine(Application.StartupPath, "ina.ico")

        If File.Exists(iconPath) Then

            Me.Icon = New Icon(iconPath)

        End If

        SusunForm()
        ' The layout is built in the constructor, but the database is first read on Load, when the
        ' form is being shown.
        AddHandler Me.Load, AddressOf Form3_Load

    End Sub

    Private Sub Form3_Load(sender As Object, e As EventArgs)

        MuatDaftar()

    End Sub
    ''' <summary>
    ''' Sets the shared flat look. Callers that want a different fill or text colour must assign it
    ''' after this call, or it gets overwritten.
    ''' </summary>
    Private Sub GayaTombol(btn As Button)
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderColor = warnaAksen
        btn.FlatAppearance.BorderSize = 1
        btn.FlatAppearance.MouseOverBackColor = warnaTombolHover
        btn.BackColor = warnaTombol
        btn.ForeColor = Color.FromArgb(21, 67, 96)
        btn.Cursor = Cursors.Hand
    End Sub
    ''' <summary>
    ''' Places a grey caption at `top` and the input 18 px below it, 24 px tall. Each field
    ''' therefore spans 42 px, and the 48 px step used by callers leaves a 6 px gap: a field at 25
    ''' has its box at 43 to 67, and the next caption starts at 73.
    ''' </summary>
    Private Sub TambahField(parent As Control, label As String, ctrl As Control, left As Integer, top As Integer, width As Integer)
        Dim lbl As New Label() With {
            .Text = label,
            .Left = left,
            .Top = top,
            .Width = width,
            .ForeColor = Color.Gray,
            .Font = fontLabel,
            .AutoSize = False,
            .Height = 15
        }
        parent.Controls.Add(lbl)

        ctrl.Font = fontInput
        ctrl.Left = left
        ctrl.Top = top + 18
        ctrl.Width = width
        ctrl.Height = 24
        parent.Controls.Add(ctrl)
    End Sub

    Private Sub SusunForm()

        ' A doubled ampersand shows a literal "&", because a single one would mark a keyboard
        ' mnemonic.
        btnPilihGunakan.Text = "✓ PILIH && GUNAKAN"
        btnPilihGunakan.Left = 15
        btnPilihGunakan.Top = 10
        btnPilihGunakan.Width = 870 ' Full selebar form dikurangi margin
        btnPilihGunakan.Height = 42
        btnPilihGunakan.Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)
        ' Left and Right anchoring stretches the button with the form. The 870 width is the 900
        ' client width minus 15 px margins on each side.
        btnPilihGunakan.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        GayaTombol(btnPilihGunakan)
        btnPilihGunakan.BackColor = warnaAksen
        btnPilihGunakan.ForeColor = Color.White
        Me.Controls.Add(btnPilihGunakan)
        AddHandler btnPilihGunakan.Click, AddressOf btnPilihGunakan_Click

        Dim grpInput As New GroupBox() With {
            .Text = "Tambah / Edit Kegiatan",
            .Left = 15,
            .Top = 62,
            .Width = 260,
            .Height = 340,
            .ForeColor = warnaAksen,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        }
        Me.Controls.Add(grpInput)

        ' Fields start at 25, 73, 121 and 169 inside the group box. The button rows then sit at
        ' 224 and 262, ending at 292, within the 340 px box height.
        Dim yPos As Integer = 25

        TambahField(grpInput, "NAMA KEGIATAN", txtNamaKegiatan, 15, yPos, 230)
        yPos += 48
        TambahField(grpInput, "CALLSIGN STASIUN", txtCallsignStasiun, 15, yPos, 230)
        txtCallsignStasiun.CharacterCasing = CharacterCasing.Upper
        yPos += 48

        TambahField(grpInput, "CALLSIGN OPERATOR", txtCallsignOperator, 15, yPos, 230)
        txtCallsignOperator.CharacterCasing = CharacterCasing.Upper
        yPos += 48

        TambahField(grpInput, "GRID LOCATOR", txtGridLocator, 15, yPos, 230)
        txtGridLocator.CharacterCasing = CharacterCasing.Upper
        yPos += 55

        btnTambah.Text = "+ Tambah"
        btnTambah.Left = 15
        btnTambah.Top = yPos
        btnTambah.Width = 110
        btnTambah.Height = 30
        GayaTombol(btnTambah)
        btnTambah.BackColor = warnaAksen
        btnTambah.ForeColor = Color.White
        grpInput.Controls.Add(btnTambah)
        AddHandler btnTambah.Click, AddressOf btnTambah_Click

        btnUbah.Text = "Ubah"
        btnUbah.Left = 135
        btnUbah.Top = yPos
        btnUbah.Width = 110
        btnUbah.Height = 30
        GayaTombol(btnUbah)
        grpInput.Controls.Add(btnUbah)
        AddHandler btnUbah.Click, AddressOf btnUbah_Click

        yPos += 38

        btnHapus.Text = "Hapus"
        btnHapus.Left = 15
        btnHapus.Top = yPos
        btnHapus.Width = 110
        btnHapus.Height = 30
        GayaTombol(btnHapus)
        btnHapus.BackColor = Color.FromArgb(245, 183, 177)
        grpInput.Controls.Add(btnHapus)
        AddHandler btnHapus.Click, AddressOf btnHapus_Click

        btnBersihkan.Text = "Bersihkan"
        btnBersihkan.Left = 135
        btnBersihkan.Top = yPos
        btnBersihkan.Width = 110
        btnBersihkan.Height = 30
        GayaTombol(btnBersihkan)
        grpInput.Controls.Add(btnBersihkan)
        ' Clears the inputs and `idSedangDiedit` but not the grid's highlighted row. Ubah and
        ' Hapus then refuse until the selection changes, while Pilih & Gunakan still uses the
        ' highlighted row.
        AddHandler btnBersihkan.Click, Sub() BersihkanInput()
        ' Starts 15 px right of the 260 px group box (15 + 260 + 15 = 290). With width 595 its
        ' right edge is at 885, leaving the same 15 px margin.
        dgvKegiatan.Left = 290
        dgvKegiatan.Top = 62
        dgvKegiatan.Width = 595
        dgvKegiatan.Height = 340
        dgvKegiatan.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' Read-only, full-row, single selection means `CurrentRow` always names one event, which
        ' both the selection handler and Pilih & Gunakan rely on.
        dgvKegiatan.ReadOnly = True
        dgvKegiatan.AllowUserToAddRows = False
        dgvKegiatan.AllowUserToDeleteRows = False
        dgvKegiatan.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvKegiatan.MultiSelect = False
        dgvKegiatan.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgvKegiatan.RowHeadersVisible = False
        dgvKegiatan.BackgroundColor = Color.White
        dgvKegiatan.BorderStyle = BorderStyle.None
        dgvKegiatan.GridColor = Color.FromArgb(214, 234, 248)
        dgvKegiatan.ColumnHeadersDefaultCellStyle.BackColor = warnaAksen
        dgvKegiatan.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgvKegiatan.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
        dgvKegiatan.ColumnHeadersHeight = 30
        dgvKegiatan.EnableHeadersVisualStyles = False
        dgvKegiatan.DefaultCellStyle.SelectionBackColor = warnaTombolHover
        dgvKegiatan.DefaultCellStyle.SelectionForeColor = Color.FromArgb(21, 67, 96)
        dgvKegiatan.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 250, 254)
        AddHandler dgvKegiatan.SelectionChanged, AddressOf dgvKegiatan_SelectionChanged
        ' A click on the row that is already current changes no selection, so it fills the inputs
        ' here.
        AddHandler dgvKegiatan.CellClick, AddressOf dgvKegiatan_SelectionChanged
        Me.Controls.Add(dgvKegiatan)
        lblJumlah.Left = 15
        ' Sits 10 px below the bottom of the grid and group box (62 + 340).
        lblJumlah.Top = 412
        lblJumlah.Width = 260
        lblJumlah.ForeColor = Color.Gray
        lblJumlah.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Me.Controls.Add(lblJumlah)
    End Sub

    ''' <summary>
    ''' Rebinds the grid to a new table on every call, then renames headers only for columns the
    ''' table actually has. If rebinding raises SelectionChanged, the fields it fills are cleared
    ''' again by the final `BersihkanInput`.
    ''' </summary>
    Private Sub MuatDaftar()
        Dim tabel = Database.GetKegiatanList()
        dgvKegiatan.DataSource = tabel
        ' The count comes from the bound table's rows, so it matches what the grid shows.
        lblJumlah.Text = "Jumlah Kegiatan: " & tabel.Rows.Count
        SetHeaderJikaAda("Id", "Id")
        SetHeaderJikaAda("NamaKegiatan", "Kegiatan")
        SetHeaderJikaAda("CallsignStasiun", "Callsign Stasiun")
        SetHeaderJikaAda("CallsignOperator", "Callsign Operator")
        SetHeaderJikaAda("GridLocator", "Grid")
        SetHeaderJikaAda("TanggalDibuat", "Dibuat")
        SetHeaderJikaAda("JumlahQso", "QSO")
        If dgvKegiatan.Columns.Contains("Id") Then dgvKegiatan.Columns("Id").Width = 40
        If dgvKegiatan.Columns.Contains("JumlahQso") Then dgvKegiatan.Columns("JumlahQso").Width = 50
        BersihkanInput()
    End Sub
    Private Sub SetHeaderJikaAda(namaKolom As String, headerBaru As String)
        ' The Contains check lets a table without a given column pass without an exception.
        If dgvKegiatan.Columns.Contains(namaKolom) Then dgvKegiatan.Columns(namaKolom).HeaderText = headerBaru
    End Sub
    Private Sub BersihkanInput()
        idSedangDiedit = -1
        txtNamaKegiatan.Clear()
        txtCallsignStasiun.Clear()
        txtCallsignOperator.Clear()
        txtGridLocator.Clear()
    End Sub
    Private Sub dgvKegiatan_SelectionChanged(sender As Object, e As EventArgs)
        ' `CurrentRow` is Nothing when the grid is empty or nothing is current, so the inputs are
        ' left as they are.
        If dgvKegiatan.CurrentRow Is Nothing Then Return
        Dim row = dgvKegiatan.CurrentRow
        ' Reads cells by column name, so the table must have Id, NamaKegiatan, CallsignStasiun,
        ' CallsignOperator and GridLocator columns. DBNull text cells become empty strings through
        ' `Convert.ToString`.
        idSedangDiedit = Convert.ToInt32(row.Cells("Id").Value)
        txtNamaKegiatan.Text = Convert.ToString(row.Cells("NamaKegiatan").Value)
        txtCallsignStasiun.Text = Convert.ToString(row.Cells("CallsignStasiun").Value)
        txtCallsignOperator.Text = Convert.ToString(row.Cells("CallsignOperator").Value)
        txtGridLocator.Text = Convert.ToString(row.Cells("GridLocator").Value)
    End Sub
    Private Sub btnTambah_Click(sender As Object, e As EventArgs)
        ' Only the event name is required. Callsigns and grid may be empty and are passed as
        ' typed, already uppercased by the text boxes.
        If String.IsNullOrWhiteSpace(txtNamaKegiatan.Text) Then
            MessageBox.Show("Nama Kegiatan wajib diisi.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txtNamaKegiatan.Focus()
            Return
        End If
        Try
            ' Ignores `idSedangDiedit`, so pressing Tambah while a row is selected inserts a new
            ' event rather than changing that row.
            Database.InsertKegiatan(
                txtNamaKegiatan.Text,
                txtCallsignStasiun.Text,
                txtCallsignOperator.Text,
                txtGridLocator.Text
            )
            MuatDaftar()
        Catch ex As Exception
            ' On failure the inputs are kept, so the user can correct them and retry. On success
            ' `MuatDaftar` has already cleared them.
            MessageBox.Show("Gagal menyimpan kegiatan: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub btnUbah_Click(sender As Object, e As EventArgs)
        ' A selection is checked before the name, so with no row chosen the user sees the
        ' selection message first.
        If idSedangDiedit = -1 Then
            MessageBox.Show("Pilih kegiatan yang mau diubah dari daftar dulu.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        If String.IsNullOrWhiteSpace(txtNamaKegiatan.Text) Then
            MessageBox.Show("Nama Kegiatan wajib diisi.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        Try
            Database.UpdateKegiatan(
                idSedangDiedit,
                txtNamaKegiatan.Text,
                txtCallsignStasiun.Text,
                txtCallsignOperator.Text,
                txtGridLocator.Text
            )
            MuatDaftar()
        Catch ex As Exception
            MessageBox.Show("Gagal mengubah kegiatan: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub btnHapus_Click(sender As Object, e As EventArgs)
        If idSedangDiedit = -1 Then
            MessageBox.Show("Pilih kegiatan yang mau dihapus dari daftar dulu.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        ' The name in the prompt comes from the text box, which may hold unsaved edits rather than
        ' the stored name.
        Dim hasil = MessageBox.Show(
            "Hapus kegiatan """ & txtNamaKegiatan.Text & """ beserta SELURUH QSO yang tercatat di dalamnya?" & vbCrLf &
            "Tindakan ini tidak bisa dibatalkan.",
            "Konfirmasi", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
        ' Any answer other than Yes leaves the data and the inputs untouched.
        If hasil = DialogResult.Yes Then
            Try
                Database.DeleteKegiatan(idSedangDiedit)
                MuatDaftar()
            Catch ex As Exception
                MessageBox.Show("Gagal menghapus kegiatan: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Reads the grid's current row, not the text boxes, so unsaved edits in the inputs are not
    ''' carried into the selected event.
    ''' </summary>
    Private Sub btnPilihGunakan_Click(sender As Object, e As EventArgs)
        If dgvKegiatan.CurrentRow Is Nothing Then
            MessageBox.Show("Pilih salah satu kegiatan dari daftar dulu (atau tambah kegiatan baru kalau belum ada).",
                            "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        Dim row = dgvKegiatan.CurrentRow
        KegiatanTerpilihId = Convert.ToInt32(row.Cells("Id").Value)
        KegiatanTerpilihNama = Convert.ToString(row.Cells("NamaKegiatan").Value)
        KegiatanTerpilihCallsignStasiun = Convert.ToString(row.Cells("CallsignStasiun").Value)
        KegiatanTerpilihCallsignOperator = Convert.ToString(row.Cells("CallsignOperator").Value)
        KegiatanTerpilihGrid = Convert.ToString(row.Cells("GridLocator").Value)
        ' Setting DialogResult lets a caller of ShowDialog see OK and then read the
        ' `KegiatanTerpilih*` properties.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
