' Summarizes the QSO log of one activity: every QSO is loaded once into memory, then each filter
' change recounts totals, duplicates, same-city and other-city contacts, Indonesian prefix groups
' and call areas. The constructor builds the controls, MuatData fills the shared list semua and
' the band and mode choices, and Hitung filters semua into rows, marks dupes and statuses, and
' writes the clickable counters and band/mode chips. A click on a counter or chip goes to Pilih,
' which remembers the key in pilihan and refills the grid from rows through Cocok. The clipboard
' summary reads the counter labels and the CSV export reads rows, so both follow the filters of
' the most recent Hitung.
Imports System.Text.RegularExpressions

Public Class FormRekap

    ' ============================================================
    ' REKAP LOG  -- per kegiatan
    ' Desain mengikuti gaya Form Kegiatan (biru tua + aksen biru).
    ' PFX  = prefiks Indonesia (YB/YE, YC/YF, YD/YG, YH)
    ' CA   = call area: nomor pada call (sesudah "/0"), mis. YC8KDT/0 -> 8
    ' Lokal kalau kota = kota acara (dari Lokal Callbook stasiun /
    ' operator - diisi otomatis, bisa diubah).
    ' ============================================================

    Private Shared ReadOnly BANDS As String() =
        {"2190M", "630M", "160M", "80M", "60M", "40M", "30M", "20M", "17M", "15M",
         "12M", "10M", "6M", "4M", "2M", "1.25M", "70CM", "23CM", "13CM", "3CM"}

    Private ReadOnly kegiatanId As Integer
    Private ReadOnly namaKegiatan As String
    Private ReadOnly stasiun As String
    Private ReadOnly operatorCall As String

    ''' <summary>
    ''' Maps a counter key to the label that shows its number. BarisAngka fills it, SetAngka writes
    ''' to it, and Pilih reaches each counter's panel through the label's Parent. Keys are plain
    ''' words ("all", "dupe", ...) or "p:" and "ca:" plus a value, and the same strings must be used
    ''' in Hitung, Cocok, JudulPilihan and SalinRekap.
    ''' </summary>
    Private ReadOnly angka As New Dictionary(Of String, Label)

    ''' <summary>
    ''' Every loaded QSO that has a callsign, ordered by date, time and Id. MuatData fills it and
    ''' later code only reads it.
    ''' </summary>
    Private semua As New List(Of Baris)
    ''' <summary>
    ''' The QSOs that pass the current date, band and mode filters, in the same order as semua. They
    ''' are the same Baris objects, so Hitung also overwrites Dupe, Pfx, Ca and Status on the
    ''' entries of semua.
    ''' </summary>
    Private rows As New List(Of Baris)
    ''' <summary>
    ''' Key of the current grid selection, kept across recounts so Hitung can show the same
    ''' selection again.
    ''' </summary>
    Private pilihan As String = "all"

    ''' <summary>
    ''' One QSO. Dasar is the base callsign from CallDasar; dupe keys, callbook lookups and
    ''' unique-call counts use it. InfoIndonesia sets Pfx and Ca, and every Hitung recomputes Dupe
    ''' and Status for the active filter.
    ''' </summary>
    Private Class Baris
        Public Id As Long
        Public Tanggal As String = ""
        Public Jam As String = ""
        Public Callsign As String = ""
        Public Dasar As String = ""
        Public Band As String = ""
        Public Mode As String = ""
        Public Nama As String = ""
        Public Kota As String = ""
        Public Provinsi As String = ""
        Public Pfx As String = ""
        Public Ca As String = ""
        Public Dupe As Boolean
        Public Status As String = ""
    End Class

    ' tema (sama dengan Form Kegiatan - biru tua + aksen biru)
    Private ReadOnly Tua As Color = Color.FromArgb(21, 67, 96)
    Private ReadOnly Aksen As Color = Color.FromArgb(41, 128, 185)
    Private ReadOnly Latar As Color = Color.FromArgb(235, 244, 253)
    Private ReadOnly WarnaTombol As Color = Color.FromArgb(174, 214, 241)
    Private ReadOnly WarnaTombolHover As Color = Color.FromArgb(133, 193, 233)
    Private ReadOnly WarnaPilih As Color = Color.FromArgb(214, 234, 248)
    ''' <summary>
    ''' These four colours mark the same categories in the counter numbers and in the grid's Status
    ''' column.
    ''' </summary>
    Private ReadOnly WarnaDupe As Color = Color.FromArgb(192, 57, 43)
    Private ReadOnly WarnaSama As Color = Color.FromArgb(30, 132, 73)
    Private ReadOnly WarnaLain As Color = Color.FromArgb(202, 111, 30)
    Private ReadOnly WarnaDx As Color = Color.FromArgb(125, 60, 152)

    Public Sub New(idKegiatan As Integer, nama As String,
                   callStasiun As String, callOperator As String)
        kegiatanId = idKegiatan
        ' Null arguments become empty strings, and callsigns are upper-cased before CallDasar and
        ' the titles use them.
        namaKegiatan = If(nama, "")
        stasiun = If(callStasiun, "").ToUpper()
        operatorCall = If(callOperator, "").ToUpper()

        Me.Text = "Rekap Log - " & namaKegiatan
        ' ukuran tidak berubah walau Windows pakai DPI di-scale
        Me.AutoScaleMode = AutoScaleMode.None
        Me.ClientSize = New Size(960, 690)
        Me.MinimumSize = New Size(900, 600)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Font = New Font("Segoe UI", 9.75!)
        Me.BackColor = Latar
        Me.DoubleBuffered = True
        IkonSyrenix.Pasang(Me)

        ' Order matters here. The filter controls and counter labels must exist before MuatData
        ' fills the combo boxes. The recounts fired while MuatData sets those boxes run with an
        ' empty local city, so this final Hitung runs once the callbook city is in txtLokal.
        SusunTampilan()
        MuatData()
        Hitung()
    End Sub

    ' =========================================================
    '  TAMPILAN
    ' =========================================================

    Private Function BuatPanel(judul As String, x As Integer, y As Integer,
                               w As Integer, h As Integer) As GroupBox
        ' The group box is added straight to the form. Its bold font is inherited by child
        ' controls that do not set their own, which is why the filter inputs get a regular font
        ' later.
        Dim g As New GroupBox With {
            .Text = "  " & judul,
            .Location = New Point(x, y),
            .Size = New Size(w, h)
        }
        g.BackColor = Color.White
        g.ForeColor = Tua
        g.Font = New Font(Me.Font, FontStyle.Bold)
        Me.Controls.Add(g)
        Return g
    End Function

    Private Sub LabelKecil(parent As Control, teks As String, x As Integer, y As Integer)
        With parent.Controls
            .Add(New Label With {
                .Text = teks, .Location = New Point(x, y), .AutoSize = True,
                .Font = New Font("Segoe UI", 8.25!, FontStyle.Bold), .ForeColor = Tua})
        End With
    End Sub

    ''' <summary>
    ''' Builds every control from top to bottom at absolute pixel positions. y carries the vertical
    ''' position from one block to the next: 112 for counters, 346 for chips, 416 for the list
    ''' heading and 444 for the grid.
    ''' </summary>
    Private Sub SusunTampilan()
        ' --- filter ---
        Dim p As GroupBox = BuatPanel("Rekap Log  -  " & namaKegiatan &
            "  (" & stasiun & ")", 12, 8, 936, 96)
        p.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        LabelKecil(p, "DARI TANGGAL", 10, 24)
        ' An unchecked picker means no date bound; Hitung applies a bound only when the picker's
        ' checkbox is ticked.
        dtpDari.Location = New Point(10, 42) : dtpDari.Width = 120
        dtpDari.Format = DateTimePickerFormat.Custom : dtpDari.CustomFormat = "yyyy-MM-dd"
        dtpDari.ShowCheckBox = True : dtpDari.Checked = False
        p.Controls.Add(dtpDari)

        LabelKecil(p, "SAMPAI", 138, 24)
        dtpSampai.Location = New Point(138, 42) : dtpSampai.Width = 120
        dtpSampai.Format = DateTimePickerFormat.Custom : dtpSampai.CustomFormat = "yyyy-MM-dd"
        dtpSampai.ShowCheckBox = True : dtpSampai.Checked = False
        p.Controls.Add(dtpSampai)

        LabelKecil(p, "BAND", 266, 24)
        cboBand.Location = New Point(266, 42) : cboBand.Width = 100
        cboBand.DropDownStyle = ComboBoxStyle.DropDownList
        p.Controls.Add(cboBand)

        LabelKecil(p, "MODE", 374, 24)
        cboMode.Location = New Point(374, 42) : cboMode.Width = 100
        cboMode.DropDownStyle = ComboBoxStyle.DropDownList
        p.Controls.Add(cboMode)

        LabelKecil(p, "HITUNG DUPE JIKA SAMA", 482, 24)
        cboDupe.Location = New Point(482, 42) : cboDupe.Width = 166
        cboDupe.DropDownStyle = ComboBoxStyle.DropDownList
        ' The item order is the dupe-rule index that Hitung reads: 0 is callsign+band, 1 is
        ' callsign+band+mode, 2 is callsign only and 3 is callsign+date. Reordering these strings
        ' changes which key each choice builds.
        cboDupe.Items.AddRange({"Callsign + Band", "Callsign + Band + Mode",
                                "Callsign saja", "Callsign + Tanggal"})
        ' This is set before the SelectedIndexChanged handler is attached further down, so it does
        ' not trigger a recount.
        cboDupe.SelectedIndex = 0
        p.Controls.Add(cboDupe)

        LabelKecil(p, "LOKAL SAYA (KOTA/KAB)", 656, 24)
        txtLokal.Location = New Point(656, 42) : txtLokal.Width = 142
        txtLokal.CharacterCasing = CharacterCasing.Upper
        p.Controls.Add(txtLokal)

        ' Resets the inputs to a regular font instead of the bold one inherited from the group
        ' box.
        For Each c As Control In New Control() {dtpDari, dtpSampai, cboBand,
                                                cboMode, cboDupe, txtLokal}
            c.Font = New Font("Segoe UI", 9.75!)
        Next

        ' tombol cepat
        Dim bx As Integer = 806
        ' Four quick-range buttons form a 2x2 block at the panel's right edge. They are anchored
        ' right so they stay there when the form widens.
        Dim bSemua As New Button With {.Text = "Semua", .Location = New Point(bx, 14), .Size = New Size(58, 26)}
        Dim bHari As New Button With {.Text = "Hari ini", .Location = New Point(bx + 62, 14), .Size = New Size(62, 26)}
        Dim b7 As New Button With {.Text = "7 hari", .Location = New Point(bx, 44), .Size = New Size(58, 26)}
        Dim bBulan As New Button With {.Text = "Bulan ini", .Location = New Point(bx + 62, 44), .Size = New Size(62, 26)}
        For Each bq As Button In {bSemua, bHari, b7, bBulan}
            GayaTombol(bq, False)
            bq.Font = New Font("Segoe UI", 8.25!, FontStyle.Bold)
            bq.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            p.Controls.Add(bq)
        Next
        ' Each button passes a range name that Rentang matches exactly.
        AddHandler bSemua.Click, Sub() Rentang("semua")
        AddHandler bHari.Click, Sub() Rentang("hari")
        AddHandler b7.Click, Sub() Rentang("7")
        AddHandler bBulan.Click, Sub() Rentang("bulan")

        Dim tip As New ToolTip()
        tip.SetToolTip(dtpDari, "Centang kotak kecil untuk memakai batas tanggal (UTC)")
        tip.SetToolTip(dtpSampai, "Centang kotak kecil untuk memakai batas tanggal (UTC)")
        tip.SetToolTip(txtLokal, "QSO dengan kota/kab yang sama dihitung ""Lokal sama"" (KOTA CILEGON = CILEGON)")
        ' Pickers and combo boxes recount at once. The local-city box recounts only when focus
        ' leaves it or Enter is pressed, not on each keystroke.
        AddHandler dtpDari.ValueChanged, Sub() Hitung()
        AddHandler dtpSampai.ValueChanged, Sub() Hitung()
        AddHandler cboBand.SelectedIndexChanged, Sub() Hitung()
        AddHandler cboMode.SelectedIndexChanged, Sub() Hitung()
        AddHandler cboDupe.SelectedIndexChanged, Sub() Hitung()
        AddHandler txtLokal.Leave, Sub() Hitung()
        ' SuppressKeyPress keeps the Enter key from reaching the text box before the recount runs.
        AddHandler txtLokal.KeyDown, Sub(s, ev)
                                         If ev.KeyCode = Keys.Enter Then ev.SuppressKeyPress = True : Hitung()
                                     End Sub

        ' --- statistik angka ---
        Dim y As Integer = 112

        ' Large counter rows step 28 pixels and small ones 24, with a 30-pixel step where the
        ' small group starts.
        Dim pT As GroupBox = BuatPanel("Jumlah QSO", 12, y, 300, 226)
        Dim sy As Integer = 24
        BarisAngka(pT, "all", "Jumlah QSO (Total)", sy, True, Tua)
        sy += 28 : BarisAngka(pT, "dupe", "Jumlah QSO (DUPE)", sy, True, WarnaDupe)
        sy += 28 : BarisAngka(pT, "same", "Jumlah QSO (Lokal sama)", sy, True, WarnaSama)
        sy += 28 : BarisAngka(pT, "other", "Jumlah QSO (Lokal lain)", sy, True, WarnaLain)
        sy += 30 : BarisAngka(pT, "valid", "QSO valid (tanpa dupe)", sy, False, Tua)
        sy += 24 : BarisAngka(pT, "dx", "DX / luar negeri", sy, False, WarnaDx)
        sy += 24 : BarisAngka(pT, "unk", "Kota belum diketahui", sy, False, Tua)

        Dim pP As GroupBox = BuatPanel("Jumlah PFX", 320, y, 250, 226)
        sy = 24
        BarisAngka(pP, "p:YB", "Jumlah PFX (YB/YE)", sy, True, Tua)
        sy += 28 : BarisAngka(pP, "p:YC", "(YC/YF)", sy, True, Tua)
        sy += 28 : BarisAngka(pP, "p:YD", "(YD/YG)", sy, True, Tua)
        sy += 28 : BarisAngka(pP, "p:YH", "(YH)", sy, True, Tua)
        sy += 30 : BarisAngka(pP, "ucall", "Callsign unik", sy, False, Tua)

        Dim pC As GroupBox = BuatPanel("Jumlah CA (Call Area)", 578, y, 370, 226)
        pC.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ' Lays out the ten call-area counters in two columns of five. For example, i=2 puts "ca:2"
        ' at y 24+2*28=80 on the left (x 10) and "ca:7" on the same line on the right (x 190),
        ' each 165 pixels wide.
        For i As Integer = 0 To 4
            BarisAngka(pC, "ca:" & i, If(i = 0, "Jumlah CA 0", "CA " & i),
                       24 + i * 28, True, Tua, 10, 165)
            BarisAngka(pC, "ca:" & (i + 5), "CA " & (i + 5),
                       24 + i * 28, True, Tua, 190, 165)
        Next
        ' kolom kecil untuk info lokal
        lblLokalInfo.Location = New Point(10, 172)
        ' Sits below the fifth counter row, which ends at 24+4*28+26=162.
        lblLokalInfo.Size = New Size(350, 46)
        lblLokalInfo.Font = New Font("Segoe UI", 8.25!, FontStyle.Regular)
        lblLokalInfo.ForeColor = Tua
        pC.Controls.Add(lblLokalInfo)

        ' --- per band / per mode ---
        y += 234
        ' Both chip strips sit in one group box, and IsiChip refills them on each recount.
        Dim pBm As GroupBox = BuatPanel("Per band  /  per mode (QSO valid)", 12, y, 936, 62)
        pBm.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        pnlBand.Location = New Point(10, 22) : pnlBand.Size = New Size(455, 34)
        pnlMode.Location = New Point(470, 22) : pnlMode.Size = New Size(455, 34)
        pnlMode.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ' With no wrapping and no scrolling, chips beyond the strip width are clipped instead of
        ' moving to a second line.
        For Each f As FlowLayoutPanel In {pnlBand, pnlMode}
            f.WrapContents = False : f.AutoScroll = False : f.BackColor = Color.Transparent
            pBm.Controls.Add(f)
        Next

        ' --- daftar QSO ---
        y += 70
        ' The list heading also works as a button that returns the grid to all QSOs.
        lblDaftar.Location = New Point(14, y) : lblDaftar.AutoSize = True
        lblDaftar.Font = New Font("Segoe UI", 10.0!, FontStyle.Bold)
        lblDaftar.ForeColor = Tua : lblDaftar.BackColor = Color.Transparent
        lblDaftar.Cursor = Cursors.Hand
        AddHandler lblDaftar.Click, Sub() Pilih("all")
        Me.Controls.Add(lblDaftar)

        ' --- tombol bawah ---
        Dim btnTutup As New Button With {.Text = "Tutup", .Size = New Size(80, 28)}
        Dim btnCsv As New Button With {.Text = "Ekspor CSV", .Size = New Size(100, 28)}
        Dim btnSalin As New Button With {.Text = "Salin Rekap", .Size = New Size(105, 28)}
        ' Buttons are placed right to left from x 868. That 80-pixel button ends at 948, like the
        ' 936-wide panels that start at 12. Each next button sits 6 pixels further left, so the
        ' CSV button starts at 762 and the copy button at 651.
        btnTutup.Location = New Point(868, y - 4)
        btnCsv.Location = New Point(btnTutup.Left - 6 - btnCsv.Width, y - 4)
        btnSalin.Location = New Point(btnCsv.Left - 6 - btnSalin.Width, y - 4)
        For Each bb As Button In New Button() {btnSalin, btnCsv, btnTutup}
            ' Only the copy button gets the filled primary style.
            GayaTombol(bb, bb Is btnSalin)
            bb.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            Me.Controls.Add(bb)
        Next
        AddHandler btnTutup.Click, Sub() Me.Close()
        AddHandler btnCsv.Click, Sub() EksporCsv()
        AddHandler btnSalin.Click, Sub() SalinRekap()
        tip.SetToolTip(btnSalin, "Salin rekap untuk WhatsApp / Telegram")

        ' --- grid daftar ---
        y += 28
        dgv.Location = New Point(12, y)
        ' y is 444 here (112+234+70+28), so the grid starts 690-444-30=216 pixels tall and then
        ' grows with the form through its bottom anchor.
        dgv.Size = New Size(936, ClientSize.Height - y - 30)
        dgv.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        GayaTabel(dgv)
        dgv.AutoGenerateColumns = False
        ' The column order must match the argument order of dgv.Rows.Add in Pilih, and
        ' dgv_CellFormatting looks for the name "Status".
        dgv.Columns.Add(Kol("No", "#", 40, True))
        dgv.Columns.Add(Kol("Tgl", "Tanggal", 90, True))
        dgv.Columns.Add(Kol("Jam", "UTC", 55, True))
        dgv.Columns.Add(Kol("Call", "Callsign", 95, True))
        dgv.Columns.Add(Kol("Band", "Band", 55, True))
        dgv.Columns.Add(Kol("Mode", "Mode", 55, True))
        dgv.Columns.Add(Kol("Nama", "Nama", 0, False))
        dgv.Columns.Add(Kol("Kota", "Kota / Kab", 0, False))
        dgv.Columns.Add(Kol("Pfx", "PFX", 55, True))
        dgv.Columns.Add(Kol("Ca", "CA", 35, True))
        dgv.Columns.Add(Kol("Status", "Status", 95, True))
        dgv.Columns("Call").DefaultCellStyle.Font = New Font("Segoe UI", 9.0!, FontStyle.Bold)
        ' The two fill columns share the remaining width in a 160:110 ratio.
        dgv.Columns("Nama").FillWeight = 160 : dgv.Columns("Kota").FillWeight = 110
        AddHandler dgv.CellFormatting, AddressOf dgv_CellFormatting
        Me.Controls.Add(dgv)

        ' --- status bar ---
        lblStatus.AutoSize = True
        ' Placed relative to the starting client height and anchored to the bottom so it stays
        ' under the grid.
        lblStatus.Location = New Point(14, ClientSize.Height - 22)
        lblStatus.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        lblStatus.ForeColor = Color.FromArgb(93, 109, 126)
        lblStatus.BackColor = Color.Transparent
        lblStatus.Font = New Font("Segoe UI", 8.25!, FontStyle.Italic)
        lblStatus.Text = "Klik angka mana saja untuk melihat daftar QSO-nya. " &
                         "PFX, CA & lokal dihitung dari QSO valid (tanpa dupe)."
        Me.Controls.Add(lblStatus)
    End Sub

    ''' <summary>
    ''' Fixed columns take the given width. Fill columns ignore lebar, take a share of the leftover
    ''' width and never shrink below 80 pixels. Sorting is off for each column built here, so rows
    ''' stay in the order Pilih adds them.
    ''' </summary>
    Private Function Kol(nama As String, judul As String, lebar As Integer,
                         tetap As Boolean) As DataGridViewTextBoxColumn
        Dim c As New DataGridViewTextBoxColumn With {
            .Name = nama, .HeaderText = judul,
            .SortMode = DataGridViewColumnSortMode.NotSortable}
        If tetap Then
            c.AutoSizeMode = DataGridViewAutoSizeColumnMode.None : c.Width = lebar
        Else
            c.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill : c.MinimumWidth = 80
        End If
        Return c
    End Function

    ''' <summary>Baris angka yang bisa diklik. lebar=0 -> mengikuti lebar panel.</summary>
    Private Sub BarisAngka(parent As Control, kunci As String, judul As String,
                           y As Integer, besar As Boolean, warna As Color,
                           Optional x As Integer = 10, Optional lebar As Integer = 0)
        ' A width of zero means the panel width minus a 10-pixel margin on each side. In the
        ' 300-wide "Jumlah QSO" box that gives 280, which puts the 70-pixel value label at x 206.
        If lebar = 0 Then lebar = parent.Width - 20

        Dim pnl As New Panel With {
            .Location = New Point(x, y),
            .Size = New Size(lebar, If(besar, 26, 22)),
            .Cursor = Cursors.Hand, .BackColor = Color.Transparent,
            .Tag = kunci
        }
        Dim lbl As New Label With {
            .Text = judul, .AutoSize = True,
            .Location = New Point(4, If(besar, 4, 3)),
            .Font = New Font("Segoe UI", If(besar, 9.75!, 8.75!), FontStyle.Regular),
            .ForeColor = If(besar, Tua, Color.FromArgb(93, 109, 126)),
            .Cursor = Cursors.Hand}
        ' The number is right-aligned in a fixed box at the row's right end, so counts of
        ' different lengths line up.
        Dim val As New Label With {
            .Text = "0", .AutoSize = False, .Size = New Size(70, pnl.Height),
            .Location = New Point(lebar - 74, 0),
            .TextAlign = ContentAlignment.MiddleRight,
            .Font = New Font("Consolas", If(besar, 13.0!, 10.5!), FontStyle.Bold),
            .ForeColor = warna, .Cursor = Cursors.Hand}
        pnl.Controls.Add(lbl) : pnl.Controls.Add(val)
        parent.Controls.Add(pnl)
        ' Registers the value label under its key; a repeated key would replace the earlier label
        ' in angka.
        angka(kunci) = val

        ' The handler is attached to the panel and to both labels, because a click on a child
        ' label does not reach the panel.
        For Each c As Control In New Control() {pnl, lbl, val}
            AddHandler c.Click, Sub() Pilih(kunci)
        Next
    End Sub

    ' =========================================================
    '  GAYA
    ' =========================================================

    Private Sub GayaTombol(b As Button, utama As Boolean)
        ' Gives buttons a shared flat look with an accent border. utama selects the filled accent
        ' style; otherwise the light style is used.
        b.FlatStyle = FlatStyle.Flat
        b.FlatAppearance.BorderColor = Aksen
        b.FlatAppearance.BorderSize = 1
        b.Cursor = Cursors.Hand
        If utama Then
            b.BackColor = Aksen : b.ForeColor = Color.White
            b.FlatAppearance.MouseOverBackColor = Color.FromArgb(31, 97, 141)
            b.Font = New Font("Segoe UI", 9.0!, FontStyle.Bold)
        Else
            b.BackColor = WarnaTombol : b.ForeColor = Tua
            b.FlatAppearance.MouseOverBackColor = WarnaTombolHover
        End If
    End Sub

    Private Sub GayaTabel(d As DataGridView)
        d.AllowUserToAddRows = False : d.AllowUserToDeleteRows = False
        d.AllowUserToResizeRows = False : d.ReadOnly = True
        d.MultiSelect = False : d.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        d.RowHeadersVisible = False : d.BackgroundColor = Color.White
        d.BorderStyle = BorderStyle.FixedSingle
        d.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        d.GridColor = Color.FromArgb(214, 234, 248)
        d.EnableHeadersVisualStyles = False
        d.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
        d.ColumnHeadersDefaultCellStyle.BackColor = Aksen
        d.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        d.ColumnHeadersDefaultCellStyle.SelectionBackColor = Aksen
        d.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9.0!, FontStyle.Bold)
        d.ColumnHeadersDefaultCellStyle.Padding = New Padding(4, 0, 0, 0)
        d.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        d.ColumnHeadersHeight = 30 : d.RowTemplate.Height = 24
        d.DefaultCellStyle.Font = New Font("Segoe UI", 9.0!)
        d.DefaultCellStyle.Padding = New Padding(4, 0, 2, 0)
        d.DefaultCellStyle.ForeColor = Tua : d.DefaultCellStyle.SelectionBackColor = WarnaTombolHover
        d.DefaultCellStyle.SelectionForeColor = Tua
        d.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 250, 254)
        ' DoubleBuffered is not public on DataGridView, so it is set through reflection to reduce
        ' flicker when Pilih clears and refills rows. If the property is not found, the grid is
        ' left as it is.
        Dim dp = GetType(DataGridView).GetProperty(
            "DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        If dp IsNot Nothing Then dp.SetValue(d, True, Nothing)
    End Sub

    ' =========================================================
    '  DATA
    ' =========================================================

    ''' <summary>Kota dari Lokal Callbook (kosong kalau tak ada).</summary>
    Private Shared Function GetKotaCallbook(cs As String) As String
        ' Returns "" for an empty call, for no callbook row, for a missing or null Kota column and
        ' for any exception, so callers only check for "".
        If String.IsNullOrEmpty(cs) Then Return ""
        Try
            Dim r = Database.CariCallbook(cs)
            If r Is Nothing OrElse Not r.Table.Columns.Contains("Kota") OrElse r.IsNull("Kota") Then Return ""
            Return Convert.ToString(r("Kota")).Trim()
        Catch
            Return ""
        End Try
    End Function

    Private Sub MuatData()
        semua.Clear()
        ' Only the activity id narrows this query. Date, band and mode filtering happens later in
        ' Hitung on the in-memory list.
        Dim dt As DataTable = Database.AmbilSemuaQSO(kegiatanId, "", "", "")

        ' Kota dari Lokal Callbook -- lookupnya tidak murah,
        ' jadi dicache per call dasar supaya hitung per filter tetap cepat.
        Dim cacheKota As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        For Each rw As DataRow In dt.Rows
            Dim b As New Baris
            b.Callsign = Teks(rw, "Callsign").ToUpper()
            ' Rows without a callsign are dropped, so they appear in no count and not in the
            ' export.
            If b.Callsign = "" Then Continue For
            b.Dasar = CallDasar(b.Callsign)
            ' A non-numeric Id leaves 0, which only affects the order between QSOs with the same
            ' date and time.
            Long.TryParse(Teks(rw, "Id"), b.Id)
            ' Dates and times are normalized to "yyyy-MM-dd" and "HH:mm" text, so the ordinal sort
            ' below and the date filters in Hitung compare them correctly.
            b.Tanggal = TanggalIso(Teks(rw, "TanggalUTC"))
            b.Jam = JamPendek(Teks(rw, "WaktuUTC"))
            b.Band = Teks(rw, "Band")
            b.Mode = Teks(rw, "Mode").ToUpper()
            b.Nama = Teks(rw, "Nama")
            b.Kota = Teks(rw, "Kota")
            b.Provinsi = Teks(rw, "Provinsi")

            ' Isi kota dari Lokal Callbook bila input kosong.
            If b.Kota = "" Then
                ' Empty results are cached too, so a base call missing from the callbook is looked
                ' up only once.
                If Not cacheKota.ContainsKey(b.Dasar) Then
                    Dim k As String = ""
                    Try
                        k = GetKotaCallbook(b.Dasar)
                    Catch
                    End Try
                    cacheKota(b.Dasar) = k
                End If
                b.Kota = cacheKota(b.Dasar)
            End If
            semua.Add(b)
        Next

        ' Hitung depends on this chronological order: the first QSO with a given dupe key stays
        ' valid and later ones become DUPE. The sort key is "yyyy-MM-dd HH:mm" compared ordinally,
        ' with ties broken by Id.
        semua = semua.OrderBy(Function(q) q.Tanggal & " " & q.Jam, StringComparer.Ordinal) _
                     .ThenBy(Function(q) q.Id).ToList()

        cboBand.Items.Clear() : cboBand.Items.Add("Semua band")
        ' Bands follow the BANDS order through UrutBand, so "20M" (index 7) comes before "2M"
        ' (index 14). Unknown bands get 99 and follow in first-seen order. The case-insensitive
        ' Distinct keeps the first spelling it meets.
        For Each v As String In semua.Select(Function(q) q.Band) _
                                     .Where(Function(b) b <> "") _
                                     .Distinct(StringComparer.OrdinalIgnoreCase) _
                                     .OrderBy(Function(b) UrutBand(b))
            cboBand.Items.Add(v)
        Next
        cboBand.SelectedIndex = 0

        cboMode.Items.Clear() : cboMode.Items.Add("Semua mode")
        ' Modes are already upper-cased, so this list is alphabetical and has no duplicates that
        ' differ only in case.
        For Each v As String In semua.Select(Function(q) q.Mode) _
                                     .Where(Function(m) m <> "") _
                                     .Distinct(StringComparer.OrdinalIgnoreCase) _
                                     .OrderBy(Function(m) m)
            cboMode.Items.Add(v)
        Next
        cboMode.SelectedIndex = 0

        ' The default local city is the callbook city of the station's base call, or the
        ' operator's if that is empty. It is normalized so it compares like the per-QSO cities in
        ' Hitung, and the user may overwrite it.
        Dim kotaStasiun As String = ""
        Try
            kotaStasiun = GetKotaCallbook(CallDasar(stasiun))
            If kotaStasiun = "" Then kotaStasiun = GetKotaCallbook(CallDasar(operatorCall))
        Catch
        End Try
        txtLokal.Text = NormKota(kotaStasiun)
    End Sub

    ''' <summary>
    ''' Ranges use the UTC date, matching the UTC log dates. "7" covers today and the six days
    ''' before, seven days inclusive, and "bulan" starts on the first day of the current month.
    ''' </summary>
    Private Sub Rentang(jenis As String)
        Dim today As Date = Date.UtcNow.Date
        Select Case jenis
            Case "semua" : dtpDari.Checked = False : dtpSampai.Checked = False
            Case "hari" : dtpDari.Value = today : dtpSampai.Value = today
                dtpDari.Checked = True : dtpSampai.Checked = True
            Case "7" : dtpDari.Value = today.AddDays(-6) : dtpSampai.Value = today
                dtpDari.Checked = True : dtpSampai.Checked = True
            Case "bulan" : dtpDari.Value = New Date(today.Year, today.Month, 1)
                dtpSampai.Value = today : dtpDari.Checked = True : dtpSampai.Checked = True
        End Select
        ' This explicit recount refreshes the totals even when no picker value changed, such as
        ' "semua" with both boxes already unchecked.
        Hitung()
    End Sub

    ''' <summary>Hitung angka + daftar berdasarkan filter.</summary>
    Private Sub Hitung()
        ' Skips recounts fired while MuatData is still filling the combo boxes, since setting the
        ' band selection fires Hitung before the mode list has any items.
        If cboBand.Items.Count = 0 OrElse cboMode.Items.Count = 0 Then Return

        ' Bounds are "yyyy-MM-dd" strings compared ordinally with Tanggal and are inclusive at
        ' both ends; an unchecked picker gives "" and no bound. Index 0 of the band and mode lists
        ' is the "all" entry, so only a later index sets a filter.
        Dim dari As String = If(dtpDari.Checked, dtpDari.Value.ToString("yyyy-MM-dd"), "")
        Dim sampai As String = If(dtpSampai.Checked, dtpSampai.Value.ToString("yyyy-MM-dd"), "")
        Dim bandF As String = If(cboBand.SelectedIndex > 0, cboBand.SelectedItem.ToString(), "")
        Dim modeF As String = If(cboMode.SelectedIndex > 0, cboMode.SelectedItem.ToString(), "")
        ' An index of -1 (no selection) falls back to rule 0, callsign+band.
        Dim nDupe As Integer = Math.Max(0, cboDupe.SelectedIndex)
        ' Normalized once, so "KOTA CILEGON" typed here equals "CILEGON" stored on a QSO.
        Dim lokalN As String = NormKota(txtLokal.Text)

        rows.Clear()

        ' Dupe keys are checked only among QSOs that pass the filters, in chronological order. A
        ' contact hidden by the date or band filter therefore does not turn a later one into a
        ' dupe. For example, with the default rule, YC8KDT on 40M twice builds "YC8KDT|40M" twice,
        ' so the second QSO is DUPE.
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each q As Baris In semua
            If dari <> "" AndAlso String.CompareOrdinal(q.Tanggal, dari) < 0 Then Continue For
            If sampai <> "" AndAlso String.CompareOrdinal(q.Tanggal, sampai) > 0 Then Continue For
            If bandF <> "" AndAlso Not String.Equals(q.Band, bandF, StringComparison.OrdinalIgnoreCase) Then Continue For
            If modeF <> "" AndAlso Not String.Equals(q.Mode, modeF, StringComparison.OrdinalIgnoreCase) Then Continue For

            Dim key As String
            Select Case nDupe
                ' Mode needs no ToUpper because MuatData already upper-cased it; band case may
                ' vary, so the band is upper-cased here.
                Case 1 : key = q.Dasar & "|" & q.Band.ToUpper() & "|" & q.Mode
                Case 2 : key = q.Dasar
                Case 3 : key = q.Dasar & "|" & q.Tanggal
                Case Else : key = q.Dasar & "|" & q.Band.ToUpper()
            End Select
            ' HashSet.Add returns False when the key is already present, which marks the QSO as a
            ' dupe.
            q.Dupe = Not seen.Add(key)

            InfoIndonesia(q)
            ' Status priority runs DUPE first, then DX for a base call without an Indonesian
            ' prefix, then SAMA when the normalized city equals the local city. Everything else is
            ' LAIN, including Indonesian QSOs with no known city and all QSOs when the local city
            ' is empty.
            If q.Dupe Then
                q.Status = "DUPE"
            ElseIf q.Pfx = "" Then
                q.Status = "DX"
            ElseIf lokalN <> "" AndAlso NormKota(q.Kota) = lokalN Then
                q.Status = "SAMA"
            Else
                q.Status = "LAIN"
            End If
            rows.Add(q)
        Next

        ' PFX / CA / lokal only from valid QSOs (not duplicates).
        Dim valid = rows.Where(Function(q) Not q.Dupe).ToList()

        ' Dupes get status DUPE, so the same, other and dx counts taken from rows already leave
        ' them out.
        SetAngka("all", rows.Count)
        SetAngka("dupe", rows.Where(Function(q) q.Dupe).Count)
        SetAngka("same", rows.Where(Function(q) q.Status = "SAMA").Count)
        SetAngka("other", rows.Where(Function(q) q.Status = "LAIN").Count)
        SetAngka("valid", valid.Count)
        SetAngka("dx", rows.Where(Function(q) q.Status = "DX").Count)
        ' Counts valid Indonesian QSOs whose city is unknown, neither typed nor found in the
        ' callbook.
        SetAngka("unk", valid.Where(Function(q) q.Pfx <> "" AndAlso q.Kota = "").Count)

        For Each pr As String In {"YB", "YC", "YD", "YH"}
            SetAngka("p:" & pr, valid.Where(Function(q) q.Pfx = pr).Count)
        Next
        ' Counts distinct base calls, so YC8KDT and YC8KDT/P count once.
        SetAngka("ucall", valid.Select(Function(q) q.Dasar).Distinct(StringComparer.OrdinalIgnoreCase).Count)

        ' Ca holds a single digit, so counters 0 to 9 cover each valid Indonesian QSO; DX QSOs
        ' have an empty Pfx and are left out.
        For ca As Integer = 0 To 9
            Dim caStr As String = ca.ToString()
            SetAngka("ca:" & ca, valid.Where(Function(q) q.Pfx <> "" AndAlso q.Ca = caStr).Count)
        Next

        ' Band chips follow the BANDS order, and mode chips are sorted by count, largest first. An
        ' empty band or mode forms its own group, shown as "-".
        IsiChip(pnlBand, "b:",
                valid.GroupBy(Function(q) q.Band, StringComparer.OrdinalIgnoreCase).OrderBy(Function(g) UrutBand(g.Key)))
        IsiChip(pnlMode, "m:",
                valid.GroupBy(Function(q) q.Mode).OrderByDescending(Function(g) g.Count))

        lblLokalInfo.Text = If(lokalN <> "",
            "Lokal saya: " & lokalN & "  -  QSO dengan stasiun dari kota/kab yang sama dihitung ""Lokal sama"".",
            "Isi ""Lokal saya"" supaya Lokal sama / lain bisa dihitung.")

        ' Reapplies the previous selection to the new rows when it is a counter key or a band/mode
        ' chip key. A chip key whose chip has disappeared simply lists no QSOs, and any other key
        ' falls back to "all".
        Pilih(If(angka.ContainsKey(pilihan) OrElse pilihan.StartsWith("b:") OrElse _
                 pilihan.StartsWith("m:"), pilihan, "all"))
    End Sub

    ''' <summary>
    ''' Keys without a registered label are ignored.
    ''' </summary>
    Private Sub SetAngka(kunci As String, n As Integer)
        If angka.ContainsKey(kunci) Then angka(kunci).Text = n.ToString()
    End Sub

    Private Sub IsiChip(f As FlowLayoutPanel, awalan As String,
                        grup As IEnumerable(Of IGrouping(Of String, Baris)))
        ' The old chips and their own fonts are released; the placeholder label shares the strip's.
        For Each c As Control In f.Controls.Cast(Of Control)().ToArray()
            If TypeOf c Is Button Then c.Font.Dispose()
            c.Dispose()
        Next
        ' Layout is suspended while chips are added, so the strip arranges itself once at
        ' ResumeLayout.
        f.SuspendLayout() : f.Controls.Clear()
        For Each g In grup
            Dim kunci = awalan & g.Key
            ' The chip text is the group name followed by its count, for example "40M  12". The
            ' key is "b:" or "m:" plus the group key.
            Dim btn As New Button With {
                .Text = (If(g.Key = "", "-", g.Key)) & "  " & g.Count(),
                .AutoSize = True, .Height = 26, .Margin = New Padding(0, 0, 6, 0)}
            GayaTombol(btn, False)
            btn.Font = New Font("Segoe UI", 9.0!, FontStyle.Bold)
            ' kunci is declared inside the loop, so each lambda keeps its own chip key.
            AddHandler btn.Click, Sub() Pilih(kunci)
            f.Controls.Add(btn)
        Next
        ' An empty strip shows a lone "-" label instead of nothing.
        If f.Controls.Count = 0 Then
            f.Controls.Add(New Label With {.Text = "-", .AutoSize = True, .ForeColor = Tua})
        End If
        f.ResumeLayout()
    End Sub

    Private Sub Pilih(kunci As String)
        pilihan = kunci
        ' Highlights only the counter whose key matches; "all" and chip keys leave every counter
        ' unhighlighted.
        For Each kv As KeyValuePair(Of String, Label) In angka
            kv.Value.Parent.BackColor = If(kv.Key = kunci AndAlso kunci <> "all",
                                           WarnaPilih, Color.Transparent)
        Next

        Dim q As IEnumerable(Of Baris) = rows.Where(Function(r) Cocok(r, kunci))
        ' Keeps only the first row of each base call. seenD is filled as a side effect of the
        ' filter, so the query is turned into a list right away and never runs a second time
        ' against an already full set.
        If kunci = "ucall" Then
            Dim seenD As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            q = q.Where(Function(r) seenD.Add(r.Dasar)).ToList()
        End If
        Dim hasil = q.ToList()
        dgv.SuspendLayout() : dgv.Rows.Clear()
        Dim no As Integer = 0
        For Each r As Baris In hasil
            no += 1
            ' The city column falls back to the province, then to "?" for Indonesian calls with
            ' neither; DX rows stay blank here and in the PFX and CA columns.
            dgv.Rows.Add(no, r.Tanggal, r.Jam, r.Callsign, r.Band, r.Mode,
                r.Nama, If(r.Kota <> "", r.Kota, If(r.Provinsi <> "", r.Provinsi,
                If(r.Pfx <> "", "?", ""))), NamaPfx(r.Pfx), If(r.Pfx <> "", r.Ca, ""),
                NamaStatus(r.Status))
        Next
        dgv.ResumeLayout()
        ' Builds the heading, for example "DAFTAR QSO  -  CA 8: 5 QSO", and adds the click-for-all
        ' hint when a selection other than "all" is active.
        lblDaftar.Text = "DAFTAR QSO  -  " & JudulPilihan(kunci) & ": " &
                         hasil.Count & " QSO" &
                         If(kunci <> "all", "   (klik di sini untuk semua)", "")
    End Sub

    ''' <summary>
    ''' Named counter keys are matched first. Any other key rejects dupes and is read as type:value:
    ''' "ca:8" gives type "ca" and value "8" and matches valid Indonesian QSOs whose Ca is "8". A
    ''' key without a colon, or with an unknown type, matches every valid QSO.
    ''' </summary>
    Private Function Cocok(r As Baris, k As String) As Boolean
        Select Case k
            Case "all" : Return True
            Case "dupe" : Return r.Dupe
            Case "same" : Return r.Status = "SAMA"
            Case "other" : Return r.Status = "LAIN"
            Case "valid", "ucall" : Return Not r.Dupe
            Case "dx" : Return r.Status = "DX"
            Case "unk" : Return Not r.Dupe AndAlso r.Pfx <> "" AndAlso r.Kota = ""
        End Select
        If r.Dupe Then Return False
        Dim ci As Integer = k.IndexOf(":"c)
        If ci < 0 Then Return True
        Dim tipe = k.Substring(0, ci), val = k.Substring(ci + 1)
        Select Case tipe
            Case "p" : Return r.Pfx = val
            Case "ca" : Return r.Pfx <> "" AndAlso r.Ca = val
            Case "b" : Return String.Equals(r.Band, val, StringComparison.OrdinalIgnoreCase)
            Case "m" : Return String.Equals(r.Mode, val, StringComparison.OrdinalIgnoreCase)
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Uses the same key parsing as Cocok to turn keys into headings, for example "p:YC" into "PFX
    ''' YC/YF".
    ''' </summary>
    Private Function JudulPilihan(k As String) As String
        Select Case k
            Case "all" : Return "Semua QSO"
            Case "dupe" : Return "DUPE"
            Case "same" : Return "Lokal sama"
            Case "other" : Return "Lokal lain"
            Case "valid" : Return "QSO valid"
            Case "dx" : Return "DX"
            Case "unk" : Return "Kota belum diketahui"
            Case "ucall" : Return "Callsign unik"
        End Select
        Dim ci As Integer = k.IndexOf(":"c)
        If ci < 0 Then Return k
        Dim tipe = k.Substring(0, ci), val = k.Substring(ci + 1)
        Select Case tipe
            Case "p" : Return "PFX " & NamaPfx(val)
            Case "ca" : Return "CA " & val
            Case "b" : Return "Band " & val
            Case "m" : Return "Mode " & val
            Case Else : Return k
        End Select
    End Function

    ' =========================================================
    '  FORMAT SEL (WARNA)
    ' =========================================================

    Private Sub dgv_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Ignores header cells (RowIndex -1) and every column except Status.
        If e.RowIndex < 0 Then Exit Sub
        If dgv.Columns(e.ColumnIndex).Name <> "Status" Then Exit Sub
        ' Values arriving here are the display names from NamaStatus, so local statuses come as
        ' "LOKAL SAMA" and "LOKAL LAIN".
        Dim st As String = Convert.ToString(e.Value)
        e.CellStyle.Font = New Font("Segoe UI", 8.25!, FontStyle.Bold)
        Select Case st
            Case "DUPE" : e.CellStyle.ForeColor = WarnaDupe
            Case "LOKAL SAMA" : e.CellStyle.ForeColor = WarnaSama
            Case "LOKAL LAIN" : e.CellStyle.ForeColor = WarnaLain
            Case "DX" : e.CellStyle.ForeColor = WarnaDx
        End Select
        ' A dupe greys out its whole row, not only the Status cell.
        If st = "DUPE" Then dgv.Rows(e.RowIndex).DefaultCellStyle.ForeColor =
            Color.FromArgb(150, 160, 170)
    End Sub

    ' =========================================================
    '  SALIN REKAP / EKSPOR CSV
    ' =========================================================

    Private Function Periode() As String
        ' An open end shows as "...", and equal start and end dates, as after "Hari ini", show a
        ' single date.
        If Not dtpDari.Checked AndAlso Not dtpSampai.Checked Then Return "Semua"
        Dim a As String = If(dtpDari.Checked, dtpDari.Value.ToString("dd/MM/yyyy"), "...")
        Dim b As String = If(dtpSampai.Checked, dtpSampai.Value.ToString("dd/MM/yyyy"), "...")
        Return If(a = b, a, a & " s/d " & b)
    End Function

    Private Sub SalinRekap()
        ' Reads the numbers shown on the counters, so the summary matches the last Hitung; a
        ' missing key yields "0".
        Dim a As Func(Of String, String) = Function(k) If(angka.ContainsKey(k), angka(k).Text, "0")
        Dim sb As New Text.StringBuilder()
        ' Asterisks and underscores are the bold and italic markers of common chat apps. The title
        ' uses the station call, or the operator call when that is empty.
        sb.AppendLine("*REKAP LOG " & If(stasiun <> "", stasiun, operatorCall) & "*")
        sb.AppendLine("Kegiatan: " & namaKegiatan)
        sb.AppendLine("Periode : " & Periode() &
            If(cboBand.SelectedIndex > 0, " · " & cboBand.SelectedItem.ToString(), "") &
            If(cboMode.SelectedIndex > 0, " · " & cboMode.SelectedItem.ToString(), ""))
        sb.AppendLine("Lokal   : " & If(NormKota(txtLokal.Text) <> "", NormKota(txtLokal.Text), "-"))
        sb.AppendLine()
        sb.AppendLine("Jumlah QSO (Total)      : " & a("all"))
        sb.AppendLine("Jumlah QSO (DUPE)       : " & a("dupe"))
        sb.AppendLine("Jumlah QSO (Lokal sama) : " & a("same"))
        sb.AppendLine("Jumlah QSO (Lokal lain) : " & a("other"))
        sb.AppendLine("DX / luar negeri        : " & a("dx"))
        sb.AppendLine()
        sb.AppendLine("PFX YB/YE : " & a("p:YB"))
        sb.AppendLine("PFX YC/YF : " & a("p:YC"))
        sb.AppendLine("PFX YD/YG : " & a("p:YD"))
        sb.AppendLine("PFX YH    : " & a("p:YH"))
        sb.AppendLine()
        ' Pads the left half to 13 characters so the second column lines up: "CA 0: 12" is padded
        ' to 13 characters before "CA 5: 3" follows.
        For i As Integer = 0 To 4
            sb.AppendLine(("CA " & i & ": " & a("ca:" & i)).PadRight(13) & "CA " & (i + 5) & ": " & a("ca:" & (i + 5)))
        Next
        sb.AppendLine()
        sb.Append("_WDL Logger_")
        ' Clipboard access can throw, for example while another program holds the clipboard, and
        ' the error is then shown in a message box.
        Try
            Clipboard.SetText(sb.ToString())
            lblStatus.Text = "Rekap disalin. Buka chat WhatsApp / Telegram lalu tekan Ctrl+V untuk menempel."
        Catch ex As Exception
            MessageBox.Show("Gagal menyalin: " & ex.Message, "Rekap Log",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Exports rows, the whole filtered list including dupes, whatever counter or chip the grid is
    ''' showing.
    ''' </summary>
    Private Sub EksporCsv()
        Using fi As New SaveFileDialog()
            fi.Filter = "CSV (Excel) (*.csv)|*.csv"
            ' Runs of characters other than letters, digits, underscore and hyphen become one "_".
            ' Station YC8KDT with activity "Hari Radio" suggests "rekap_YC8KDT_Hari_Radio.csv".
            Dim aman As String = Regex.Replace((If(stasiun <> "", stasiun, "rekap")) &
                                               "_" & namaKegiatan, "[^A-Za-z0-9_\-]+", "_")
            fi.FileName = "rekap_" & aman & ".csv"
            If fi.ShowDialog(Me) <> DialogResult.OK Then Return
            ' Each text field is quoted and embedded quotes are doubled, so commas and quotes
            ' inside names stay in their column.
            Dim esc As Func(Of String, String) = Function(v) """" &
                (If(v, "")).Replace("""", """""") & """"
            Dim sb As New Text.StringBuilder()
            sb.AppendLine("No,Tanggal,UTC,Callsign,Band,Mode,Nama,Kota,Provinsi,PFX,CA,Status")
            Dim no As Integer = 0
            For Each r As Baris In rows
                no += 1
                sb.AppendLine(String.Join(",",
                    no.ToString(), esc(r.Tanggal), esc(r.Jam), esc(r.Callsign), esc(r.Band),
                    esc(r.Mode), esc(r.Nama), esc(r.Kota), esc(r.Provinsi),
                    esc(NamaPfx(r.Pfx)), esc(If(r.Pfx <> "", r.Ca, "")), esc(NamaStatus(r.Status))))
            Next
            Try
                ' UTF8Encoding(True) writes a byte-order mark, which lets spreadsheet programs
                ' detect UTF-8 for accented names.
                IO.File.WriteAllText(fi.FileName, sb.ToString(), New Text.UTF8Encoding(True))
                lblStatus.Text = "CSV disimpan: " & fi.FileName
            Catch ex As Exception
                MessageBox.Show("Gagal menyimpan CSV: " & ex.Message, "Rekap Log",
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ' =========================================================
    '  HELPER
    ' =========================================================

    Private Shared Function Teks(r As DataRow, kolom As String) As String
        ' Missing columns and database nulls both read as "", and values are trimmed.
        If Not r.Table.Columns.Contains(kolom) OrElse r.IsNull(kolom) Then Return ""
        Return Convert.ToString(r(kolom)).Trim()
    End Function

    ''' <summary>
    ''' Picks the longest "/"-separated part that has both a letter and a digit, keeping the earlier
    ''' one on equal length. "YC8KDT/P" and "YC8KDT/0" both give "YC8KDT", since "P" lacks a digit
    ''' and "0" lacks a letter. If no part qualifies, the whole call comes back upper-cased and
    ''' trimmed.
    ''' </summary>
    Private Shared Function CallDasar(c As String) As String
        Dim utama As String = ""
        For Each bagian In (If(c, "")).ToUpper().Split("/"c)
            If bagian.Any(Function(ch) Char.IsDigit(ch)) AndAlso bagian.Any(Function(ch) Char.IsLetter(ch)) AndAlso
               bagian.Length > utama.Length Then utama = bagian
        Next
        If utama = "" Then Return If(c, "").ToUpper().Trim()
        Return utama
    End Function

    ''' <summary>
    ''' A call counts as Indonesian when its base call starts with Y, then a letter from B to H,
    ''' then a digit; other calls keep an empty Pfx and Ca and are treated as DX. B/E, C/F and D/G
    ''' pair up, leaving H on its own. CA is the digit after the prefix unless the full call ends in
    ''' "/digit": YC8KDT gives YC and 8, while YC8KDT/5 gives YC and 5.
    ''' </summary>
    Private Shared Sub InfoIndonesia(q As Baris)
        q.Pfx = "" : q.Ca = ""
        Dim m = Regex.Match(q.Dasar, "^Y([B-H])(\d)")
        If Not m.Success Then Exit Sub
        Select Case m.Groups(1).Value
            Case "B", "E" : q.Pfx = "YB"
            Case "C", "F" : q.Pfx = "YC"
            Case "D", "G" : q.Pfx = "YD"
            Case Else : q.Pfx = "YH"
        End Select
        Dim mc = Regex.Match(q.Callsign, "/(\d)$")
        q.Ca = If(mc.Success, mc.Groups(1).Value, m.Groups(2).Value)
    End Sub

    ''' <summary>
    ''' Display form of the prefix group; empty for DX.
    ''' </summary>
    Private Shared Function NamaPfx(p As String) As String
        Select Case p
            Case "YB" : Return "YB/YE"
            Case "YC" : Return "YC/YF"
            Case "YD" : Return "YD/YG"
            Case "YH" : Return "YH"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Only the local statuses get longer display names; DUPE and DX pass through unchanged.
    ''' </summary>
    Private Shared Function NamaStatus(s As String) As String
        Select Case s
            Case "SAMA" : Return "LOKAL SAMA"
            Case "LAIN" : Return "LOKAL LAIN"
            Case Else : Return s
        End Select
    End Function

    ''' <summary>
    ''' Keeps the text before the first comma and upper-cases it. It then expands "KAB" or "KAB."
    ''' before a space to "KABUPATEN ", drops a leading "KOTA " and collapses spaces. "Kota Cilegon,
    ''' Banten" gives "CILEGON", and "Kab. Serang" gives "KABUPATEN SERANG".
    ''' </summary>
    Private Shared Function NormKota(k As String) As String
        Dim b As String = (If(k, "")).ToUpper().Split(","c)(0)
        b = Regex.Replace(b, "\bKAB\.?\s+", "KABUPATEN ")
        b = Regex.Replace(b, "^\s*KOTA\s+", "")
        b = Regex.Replace(b, "\s+", " ")
        Return b.Trim()
    End Function

    ''' <summary>
    ''' Tries a normal date parse under the current culture first. It then falls back to the first
    ''' eight digits, read as year, month and day. Shorter input is returned unchanged and sorts by
    ''' its raw text.
    ''' </summary>
    Private Shared Function TanggalIso(t As String) As String
        Dim d As Date
        If Date.TryParse(t, d) Then Return d.ToString("yyyy-MM-dd")
        Dim dg As String = Regex.Replace(t, "[^0-9]", "")
        If dg.Length >= 8 Then Return dg.Substring(0, 4) & "-" & dg.Substring(4, 2) & "-" & dg.Substring(6, 2)
        Return t
    End Function

    ''' <summary>
    ''' Takes the first four digits as hours and minutes, so "1432" and "14:32:05" both give
    ''' "14:32"; fewer digits return the input unchanged.
    ''' </summary>
    Private Shared Function JamPendek(t As String) As String
        Dim dg As String = Regex.Replace(t, "[^0-9]", "")
        If dg.Length >= 4 Then Return dg.Substring(0, 2) & ":" & dg.Substring(2, 2)
        Return t
    End Function

    ''' <summary>
    ''' Returns the position in BANDS, which runs from the longest wavelength to the shortest. Case
    ''' is ignored, and unknown or empty bands get 99, which places them after all known ones.
    ''' </summary>
    Private Shared Function UrutBand(b As String) As Integer
        Dim i As Integer = Array.IndexOf(BANDS, (If(b, "")).ToUpper())
        Return If(i >= 0, i, 99)
    End Function
End Class
