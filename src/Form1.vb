' Runs the main logging window: it builds every panel in code, asks for an active activity through
' a picker dialog, and then adds, edits, deletes and lists QSOs for that activity only, through
' the shared Database module. Typing a callsign starts a debounced lookup chain that fills name,
' city, province and grid: the local callbook first, then an Indonesian callsign service for
' Indonesian calls, then DX services. A history label warns about earlier contacts with the same
' call. An optional serial CAT link polls the radio on a timer, and its replies arrive on a
' background thread and are marshalled to the UI. Frequency and mode sync in both directions, with
' flags and a short ignore window keeping the two sides from overwriting each other. The rest
' writes the activity's rows to ADIF or Cabrillo files, reads ADIF files back while skipping
' duplicates, and hands rows to the summary, map, QSL-card and QSL-sending dialogs.
Imports System.IO

Public Class Form1
    ' ===== Konteks kegiatan (field) yang sedang aktif =====
    Private kegiatanId As Integer = -1
    ''' <summary>
    ''' Filled from the picker dialog together with kegiatanId, which starts at -1 and stays there
    ''' until a choice is made. Every QSO action checks for that -1 and stops. These strings feed
    ''' the header labels, the ADIF and Cabrillo headers, the suggested export file names and the
    ''' summary, map and QSL dialogs, so changing the activity changes all of them at once.
    ''' </summary>
    Private kegiatanNama As String = ""
    Private kegiatanCallsignStasiun As String = ""
    Private kegiatanCallsignOperator As String = ""
    Private kegiatanGrid As String = ""

    ' Komponen header
    Private lblKegiatanNama As New Label()
    Private lblKegiatanInfo As New Label()
    Private btnGantiKegiatan As New Button()
    Private btnKeluar As New Button()
    Private lblJamUtc As New Label()
    Private lblJamLokal As New Label()
    Private tmrJamUtc As New Timer()
    Private picRoda As New PictureBox()
    Private tmrRoda As New Timer()
    ''' <summary>
    ''' Stays Nothing when roda.png is missing from the startup folder. picRoda_Paint then draws
    ''' nothing, while the spin timer keeps invalidating the empty box.
    ''' </summary>
    Private gambarRoda As Image = Nothing
    ''' <summary>
    ''' Rotation in degrees. tmrRoda_Tick adds 6 per tick and subtracts 360 once it reaches 360.
    ''' </summary>
    Private sudutRoda As Single = 0

    ' Form input QSO
    Private txtCallsign As New TextBox()
    Private btnCariCallsign As New Button()
    Private cboBand As New ComboBox()
    Private txtFreq As New TextBox()
    Private cboMode As New ComboBox()
    Private dtpTanggal As New DateTimePicker()
    Private dtpWaktu As New DateTimePicker()
    ' Apakah waktu yang tampil masih otomatis (UTC sekarang) atau sudah diedit manual?
    Private waktuManual As Boolean = False
    ''' <summary>
    ''' Set only inside SetWaktuSekarang, so the pickers' ValueChanged handlers can tell a program
    ''' update from a user edit. Without it, every one-second clock refresh would set waktuManual,
    ''' and the pickers would stop following UTC after the first tick.
    ''' </summary>
    Private sedangSetWaktu As Boolean = False ' menahan event ValueChanged saat program yang set waktu
    Private txtRSTSent As New TextBox()
    Private txtRSTRcvd As New TextBox()
    Private txtNama As New TextBox()
    Private txtProvinsi As New TextBox()
    Private txtKota As New TextBox()
    Private txtGrid As New TextBox()
    Private txtCatatan As New TextBox()
    Private btnLogQSO As New Button()
    Private btnWaktuSekarang As New Button()
    Private btnBersihkan As New Button()
    ' Id QSO yang sedang diedit (-1 = mode tambah baru)
    Private idSedangDiedit As Integer = -1

    Private btnCallbook As New Button()
    Private btnKirimQsl As New Button()
    Private btnPanduan As New Button()
    Private btnRekap As New Button()
    Private btnQslCard As New Button()
    Private btnPeta As New Button()
    ' Mode Offline (paksa): saat dicentang, pencarian HANYA pakai Callbook lokal
    ' dan pengecekan koneksi internet dimatikan
    Private chkModeOffline As New CheckBox()
    ' Pengecek status koneksi internet (periodik)
    Private timerKoneksi As New Timer()

    ' Pencarian callsign otomatis (debounce) + riwayat dupe
    Private tmrCariCallsign As New Timer() With {.Interval = 400}
    Private lblRiwayat As New Label()
    Private lblSuffix As New Label()
    ' Mode "Callsign ditutup suffix": kalau ON, user mengetik karakternya dari
    ' belakang (suffix dulu); setelah suffix 3 huruf terisi, kursor otomatis
    ' melompat ke ujung depan untuk mulai menulis prefix.
    Private suffixAktif As Boolean = False
    ''' <summary>
    ''' Latch that lets the automatic jump to the front happen only once per callsign. It is cleared
    ''' when the box becomes empty or suffix mode is toggled. Without it, moving the caret back to
    ''' the end of a three-letter text would jump again.
    ''' </summary>
    Private suffixSudahLompat As Boolean = False
    ''' <summary>
    ''' One shared ToolTip serves the header name, exit button, suffix label, radio settings button
    ''' and the radio diagnosis label. TampilkanStatusRadio rewrites the last of these on every
    ''' tick.
    ''' </summary>
    Private tip As New ToolTip()

    ' Radio CAT real-time (opsional)
    Private radio As New RadioCat()
    ''' <summary>
    ''' Loaded once when the form is created. BukaPengaturanRadio passes this same object to the
    ''' settings dialog and reads its fields again afterwards without assigning a new one.
    ''' </summary>
    Private pengaturanRadio As RadioSetting = RadioSetting.Muat()
    Private tmrRadio As New Timer()
    ''' <summary>
    ''' Counts poll ticks since the port was opened. HubungkanRadio resets it to 0, and
    ''' tmrRadio_Tick uses it to interleave mode and frequency requests.
    ''' </summary>
    Private pollCounter As Integer = 0
    ' Saat form mengirim frekuensi/mode ke radio, abaikan baliknya dari radio
    ' sejenak agar tidak terjadi tarik-menarik
    Private abaikanRadioSampai As Date = Date.MinValue
    ' Menandai perubahan frekuensi/mode berasal dari radio (jangan kirim balik)
    Private sedangIsiOtomatis As Boolean = False
    ' User sedang mengetik FREQ manual (supaya tidak ditimpa radio saat sync)
    Private freqDiketikUser As Boolean = False
    ' Status radio di header
    Private lblRadioDot As New Label()
    Private lblRadioNama As New Label()
    Private lblRadioStatus As New Label()
    Private lblLcdFreq As New Label()
    Private lblLcdMode As New Label()
    Private btnRadio As New Button()
    Private btnRadioSetting As New Button()

    ' Daftar log & filter
    Private txtCari As New TextBox()
    Private cboFilterBand As New ComboBox()
    Private cboFilterMode As New ComboBox()
    Private btnExportAdif As New Button()
    Private btnImportAdif As New Button()
    Private btnExportCabrillo As New Button()
    ''' <summary>
    ''' Bound directly to the DataTable returned by Database.AmbilSemuaQSO in MuatDaftarLog. Its
    ''' hidden Id column is what edit, delete and the context menu read back from the selected row.
    ''' </summary>
    Private dgvLog As New DataGridView()
    Private statusBar As New StatusStrip()
    Private lblKoneksi As New ToolStripStatusLabel()
    Private lblStatus As New ToolStripStatusLabel()
    Private lblTotalQsoNilai As New ToolStripStatusLabel()
    Private lblCallsignUnikNilai As New ToolStripStatusLabel()
    Private lblBandUnikNilai As New ToolStripStatusLabel()
    Private lblFooter As New ToolStripStatusLabel()
    ' Tombol akun DX (kanan bawah) untuk membuka FrmAkunDx
    Private lblAkunDx As New ToolStripStatusLabel()

    ' ===== Palet warna soft & profesional =====
    Private ReadOnly warnaLatar As Color = Color.FromArgb(235, 244, 253)   ' biru muda pucat
    Private ReadOnly warnaAksen As Color = Color.FromArgb(41, 128, 185)    ' biru utama
    Private ReadOnly warnaTombol As Color = Color.FromArgb(174, 214, 241)  ' biru soft
    Private ReadOnly warnaTombolHover As Color = Color.FromArgb(133, 193, 233)
    Private ReadOnly warnaKotak As Color = Color.White
    Private ReadOnly warnaTeksGelap As Color = Color.FromArgb(21, 67, 96)  ' biru tua
    ''' <summary>
    ''' fontLabel is used by every caption that TambahField creates, and fontInput (next line) by
    ''' every input it places, so changing either restyles all form fields together.
    ''' </summary>
    Private ReadOnly fontLabel As Font = New Font("Segoe UI", 8, FontStyle.Regular)
    Private ReadOnly fontInput As Font = New Font("Segoe UI", 9, FontStyle.Regular)
    ' Lebar awal form (layar laptop 1000 px); form bisa di-resize/maximize.
    Private Const LEBAR_AWAL As Integer = 1000

    ' Frekuensi standar umum (FT8 / SSB) per (band|mode) dalam MHz.
    ' Diisi otomatis saat band/mode dipilih dan user belum override.
    Private ReadOnly frekuensiUmum As New Dictionary(Of String, String) From {
        {"160M|FT8", "1.840"}, {"160M|FT4", "1.840"}, {"160M|SSB", "1.900"}, {"160M|CW", "1.810"},
        {"80M|FT8", "3.573"}, {"80M|FT4", "3.575"}, {"80M|SSB", "3.750"}, {"80M|CW", "3.510"},
        {"40M|FT8", "7.074"}, {"40M|FT4", "7.0475"}, {"40M|SSB", "7.130"}, {"40M|CW", "7.020"},
        {"20M|FT8", "14.074"}, {"20M|FT4", "14.080"}, {"20M|SSB", "14.200"}, {"20M|CW", "14.020"},
        {"30M|FT8", "10.136"}, {"30M|FT4", "10.140"}, {"30M|CW", "10.120"},
        {"17M|FT8", "18.100"}, {"17M|FT4", "18.104"}, {"17M|SSB", "18.130"}, {"17M|CW", "18.080"},
        {"15M|FT8", "21.074"}, {"15M|FT4", "21.140"}, {"15M|SSB", "21.300"}, {"15M|CW", "21.020"},
        {"12M|FT8", "24.915"}, {"12M|FT4", "24.919"}, {"12M|SSB", "24.950"}, {"12M|CW", "24.900"},
        {"10M|FT8", "28.074"}, {"10M|FT4", "28.180"}, {"10M|SSB", "28.400"}, {"10M|CW", "28.020"},
        {"6M|FT8", "50.313"}, {"6M|FT4", "50.318"}, {"6M|SSB", "50.150"}, {"6M|CW", "50.100"},
        {"2M|FT8", "144.174"}, {"2M|SSB", "144.200"}, {"2M|CW", "144.050"},
        {"70CM|FT8", "432.174"}, {"70CM|SSB", "432.100"}, {"70CM|CW", "432.050"}
    }

    ' Pesan diagnosa logo & alamat panduan online
    Private pesanLogo As String = ""
    ''' <summary>
    ''' Fallback target for BukaPanduan. Its search loop compares the target against this constant
    ''' to know whether a local guide file has replaced it.
    ''' </summary>
    Private Const URL_PANDUAN As String = "https://app.qsolog.example/qso_logg/panduan.html"

    ' Pengaturan khusus ekspor Cabrillo
    Private cabrilloSetelan As New SetelanCabrillo()

    ' Diagnosa radio (ditampilkan setelah dibuka)
    Private diagnosaTerakhir As String = ""
    ''' <summary>
    ''' Set when the port opens. For the first 2.5 seconds after this, TampilkanStatusRadio shows a
    ''' plain connecting message instead of a diagnosis. diagnosaTerakhir above holds the last
    ''' diagnosis sent to the status bar, so an unchanged one is not posted again on every tick.
    ''' </summary>
    Private waktuHubungRadio As Date = Date.MinValue

    ''' <summary>
    ''' Builds the whole interface in code from the Susun* builders and then wires the events.
    ''' Opening the database, choosing the activity and loading rows are left to Form1_Load, so
    ''' apart from the radio settings read in the field initializer nothing here touches stored
    ''' data.
    ''' </summary>
    Public Sub New()
        Me.Text = "SYRENIX LOGGER"
        ' Pakai layout manual agar bisa diatur posisinya lewat Left/Top
        ' Lebar awal fleksibel (LEBAR_AWAL); bisa di-resize/maximize oleh user.
        Me.AutoScaleMode = AutoScaleMode.None
        ' With AutoScaleMode None and fixed pixel coordinates in the builders, all positions
        ' assume unscaled pixels. Panels start 1000 px wide (LEBAR_AWAL), and only right-anchored
        ' controls or AturPosisiJam follow later resizes.
        Me.ClientSize = New Size(LEBAR_AWAL, 710)
        Me.MinimumSize = New Size(900, 580)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Font = New Font("Segoe UI", 9.0!)
        Me.BackColor = warnaLatar
        Me.DoubleBuffered = True
        ' Pasang icon SYRENIX dari orari.ico (dipakai juga sebagai logo di header)
        IkonSyrenix.Pasang(Me)

        ' 1) Header proyek
        Dim headerPanel As Panel = SusunHeader()
        ' 1b) Kontrol radio (di bawah header)
        Dim radioPanel As Panel = SusunRadio()
        ' 2) Input QSO
        Dim inputPanel As Panel = SusunInput()
        ' 3) Filter
        Dim filterPanel As Panel = SusunFilter()
        ' 4) Grid data (Fill)
        Dim gridPanel As Panel = SusunGrid()
        ' 5) Status bar
        SusunStatusBar()

        ' Urutan penambahan menentukan posisi dock (Top dari atas, Fill di comot terakhir)
        Me.Controls.Add(gridPanel)
        Me.Controls.Add(filterPanel)
        Me.Controls.Add(inputPanel)
        Me.Controls.Add(radioPanel)
        Me.Controls.Add(headerPanel)
        Me.Controls.Add(statusBar)
        ' WinForms lays out docked children from the end of the Controls collection backward.
        ' statusBar, added last, therefore takes the bottom first, and header, radio, input and
        ' filter then stack downward from the top. BringToFront moves gridPanel to index 0, so its
        ' Fill is laid out last and gets only the space that is left.
        gridPanel.BringToFront()

        ' ----- Koneksi event -----
        ' Pencarian callsign (debounce)
        AddHandler txtCallsign.TextChanged, AddressOf txtCallsign_TextChanged
        ' The debounce timer's Tick is wired only once, here. txtCallsign_TextChanged only stops
        ' and restarts the timer.
        AddHandler tmrCariCallsign.Tick, AddressOf tmrCariCallsign_Tick
        ' These handlers are attached after SusunInput has already chosen the default band and
        ' mode, so the initial frequency is not filled here. Form1_Load calls
        ' PerbaruiFrekuensiOtomatis explicitly for that.
        AddHandler cboBand.SelectedIndexChanged, AddressOf PerbaruiFrekuensiOtomatis
        AddHandler cboMode.SelectedIndexChanged, AddressOf PerbaruiFrekuensiOtomatis

        AddHandler Me.Load, AddressOf Form1_Load

        ' Radio: event dari thread background -> marshal ke UI
        AddHandler radio.FrekuensiDiterima, AddressOf Radio_FrekuensiDiterima
        ' RadioCat raises these events on its background thread. The handlers only queue work onto
        ' the UI thread with BeginInvoke.
        AddHandler radio.ModeDiterima, AddressOf Radio_ModeDiterima
        AddHandler tmrRadio.Tick, AddressOf tmrRadio_Tick

        ' Saat user edit FREQ manual (atau ganti band/mode), kirim ke radio
        AddHandler txtFreq.TextChanged, Sub()
                                            ' Only a change made while the box has focus counts as
                                            ' user typing. Radio and edit-load updates run under
                                            ' sedangIsiOtomatis, and table fills come from combo
                                            ' changes while the box is not focused, so none of
                                            ' them set the flag.
                                            If Not sedangIsiOtomatis AndAlso txtFreq.Focused Then freqDiketikUser = True
                                        End Sub
        AddHandler txtFreq.Validated, Sub()
                                          ' The value is sent when the user leaves the box, not on
                                          ' every keystroke, so a half-typed value such as 7.0 is
                                          ' never tuned on the way to 7.074. Only the frequency is
                                          ' sent, because kirimMode is False.
                                          If freqDiketikUser Then
                                              freqDiketikUser = False
                                              KirimFormKeRadio(False)
                                          End If
                                      End Sub

        AddHandler FormClosing, Sub()
                                    ' The poll timer is stopped before the port is closed, so no
                                    ' further tick polls a port that is being shut.
                                    tmrRadio.Stop()
                                    radio.Tutup()
                                End Sub
    End Sub

    ''' <summary>
    ''' Cleans the text, runs the suffix-mode jump, shows dupe history and restarts the lookup
    ''' debounce. Assigning the cleaned text raises TextChanged again, and the nested call, where
    ''' the text now equals its cleaned form, does all the work. The Exit Sub keeps the steps below
    ''' from running a second time. Example: pasting "ab-1c" becomes "AB1C", and a caret at 5 is
    ''' clamped to 4.
    ''' </summary>
    Private Sub txtCallsign_TextChanged(sender As Object, e As EventArgs)
        Dim posisi As Integer = txtCallsign.SelectionStart
        Dim murni As String = System.Text.RegularExpressions.Regex.Replace(txtCallsign.Text.ToUpper(), "[^A-Z0-9]", "")
        If murni <> txtCallsign.Text Then
            txtCallsign.Text = murni
            If posisi > murni.Length Then posisi = murni.Length
            txtCallsign.SelectionStart = posisi
            CekLompatSuffix()
            Exit Sub
        End If

        ' ---- Mode suffix dulu ----
        ' Kalau kotak kosong (baru mulai mengetik callsign) -> aktifkan lagi
        ' kuncinya, supaya target berikutnya bisa melompat lagi.
        If murni.Length = 0 Then suffixSudahLompat = False
        CekLompatSuffix()

        ' ---- Cek riwayat dupe ----
        ' Mode suffix: hanya jalankan riwayat kalau suffix sudah lengkap (ada angka).
        Dim boleh As Boolean = True
        ' In suffix mode, the text stays incomplete until the prefix with its digit is typed in
        ' front, so history and lookup are skipped while no digit is present. Example: "ABC" only
        ' updates the status, and typing "1" at the front gives "1ABC", which contains a digit and
        ' is processed normally.
        If suffixAktif AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(murni, "[0-9]") Then boleh = False
        If boleh Then
            CekRiwayatCallsign(murni)
        Else
            lblRiwayat.Text = ""
        End If

        ' ---- Trigger pencarian callsign otomatis ----
        tmrCariCallsign.Stop()
        ' Lookups need at least 3 characters. Shorter text, or an empty box outside suffix mode,
        ' shows the idle status, which is the recorded logo problem message if there is one.
        If murni.Length >= 3 AndAlso boleh Then
            tmrCariCallsign.Start()
        ElseIf Not boleh AndAlso murni.Length > 0 Then
            SetStatus("Mode Suffix: suffix " & murni & " tercatat, sekarang ketik prefix.")
        Else
            SetStatus(If(pesanLogo <> "", pesanLogo, "Siap."))
        End If
    End Sub

    ' Saat suffix sudah 3 huruf penuh (mode suffix ON) DAN kursor berada di akhir
    ' teks, lompat kursor ke depan supaya user bisa langsung mengetik prefix.
    ' Mis. ketik SYRENIX -> kursor pindah ke paling depan (awal), siap tulis YD1.
    Private Sub CekLompatSuffix()
        If Not suffixAktif OrElse suffixSudahLompat Then Exit Sub
        ' The caret must be at the end, so editing inside an existing three-letter text does not
        ' jump. Letters only, so "AB1" never jumps. Example: typing A, B, C leaves "ABC" with the
        ' caret at 3, and the caret moves to 0, ready for the prefix.
        Dim t As String = txtCallsign.Text
        ' Hanya saat suffix pas 3 huruf (format SYRENIX / EP3 dst).
        ' Suffix 1-2 huruf + angka: user cukup tekan Spasi buat lompat ('W1','AA1').
        If t.Length = 3 AndAlso txtCallsign.SelectionStart = t.Length AndAlso
           System.Text.RegularExpressions.Regex.IsMatch(t, "^[A-Z]+$") Then
            LompatKeAwal()
        End If
    End Sub

    ' Lompat kursor ke posisi paling depan. Dipakai otomatis (suffix 3 huruf)
    ' maupun manual dengan tombol Spasi (suffix 1-2 huruf).
    Private Sub LompatKeAwal()
        ' The latch is set first so the automatic check in CekLompatSuffix cannot fire again for
        ' this callsign. A zero selection length keeps the prefix being typed from replacing the
        ' suffix.
        suffixSudahLompat = True
        txtCallsign.SelectionStart = 0
        txtCallsign.SelectionLength = 0
    End Sub

    ' Tekan Spasi di kotak callsign (mode suffix ON) -> kursor pindah ke depan
    ' untuk mulai menulis prefix. Berguna saat suffix 1-2 huruf (mis. 'W1',
    ' 'AA1'): setelah huruf terakhir diketik, user tekan Spasi, lalu lanjut
    ' prefix tanpa klik mouse.
    Private Sub txtCallsign_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Space AndAlso suffixAktif Then
            ' Suppressing the key keeps the space out of the box entirely. Otherwise the space
            ' would be inserted, then stripped by the TextChanged cleaning, which would run the
            ' history and debounce logic again for nothing.
            e.SuppressKeyPress = True
            ' Hanya pindah kalau kotak sudah ada isinya (tidak pindah untuk
            ' spasi di awal kosong)
            If txtCallsign.Text.Length > 0 Then LompatKeAwal()
        End If
    End Sub

    ' Toggle ON/OFF mode suffix (label SFX di samping CALLSIGN)
    Private Sub lblSuffix_Click(sender As Object, e As EventArgs)
        suffixAktif = Not suffixAktif
        TampilkanSuffix()
        If suffixAktif Then
            SetStatus("Suffix ON: ketik suffix dulu, kursor auto ke depan untuk prefix. jika 2 Huruf pakai Spasi.")
        Else
            SetStatus("Suffix OFF: pengetikan callsign normal.")
        End If
        ' Toggling in either direction clears the latch, so the next callsign can jump. The caret
        ' is then placed at the end of the existing text so typing continues from there.
        suffixSudahLompat = False
        ' Pindahkan fokus ke callsign agar langsung bisa diketik
        txtCallsign.Focus()
        txtCallsign.SelectionStart = txtCallsign.Text.Length
    End Sub

    ''' <summary>
    ''' Only the label's text and colour show the mode. The flag itself is read by TextChanged,
    ''' CekLompatSuffix and the Space handler.
    ''' </summary>
    Private Sub TampilkanSuffix()
        If suffixAktif Then
            lblSuffix.Text = "SFX ON"
            lblSuffix.BackColor = Color.FromArgb(230, 126, 34)
            lblSuffix.ForeColor = Color.White
        Else
            lblSuffix.Text = "SFX OFF"
            lblSuffix.BackColor = Color.FromArgb(214, 219, 223)
            lblSuffix.ForeColor = Color.FromArgb(90, 90, 90)
        End If
    End Sub

    ' Cek apakah callsign sudah pernah dicatat sebelumnya dan tampilkan peringatan
    Private Sub CekRiwayatCallsign(ByVal callsign As String)
        ' The count and the history row are queried by callsign alone, with no activity id, so
        ' contacts logged under other activities also raise the warning. The label shows band,
        ' mode and day of the single row AmbilRiwayatCallsign returns with a limit of 1, plus the
        ' count. Example: 3 earlier QSOs whose returned row is 40M SSB give "🔁 DUPE 40M SSB
        ' (dd/MM) • 3x QSO".
        If callsign.Length < 3 Then
            lblRiwayat.Text = ""
            Exit Sub
        End If

        Dim jumlah As Integer = Database.HitungRiwayatCallsign(callsign)

        If jumlah = 0 Then
            lblRiwayat.Text = ""
            Exit Sub
        End If

        Dim dtRiwayat As DataTable = Database.AmbilRiwayatCallsign(callsign, 1)

        If dtRiwayat.Rows.Count > 0 Then
            Dim baris As DataRow = dtRiwayat.Rows(0)

            ' A stored date that does not parse is shown exactly as stored instead of dd/MM.
            Dim tanggalStr As String = Convert.ToString(baris("TanggalUTC"))
            Dim tgl As Date
            If Date.TryParse(tanggalStr, tgl) Then
                tanggalStr = tgl.ToString("dd/MM")
            End If

            lblRiwayat.Text = "🔁 DUPE " & Convert.ToString(baris("Band")) & " " &
                              Convert.ToString(baris("Mode")) & " (" & tanggalStr & ") • " &
                              jumlah & "x QSO"
        End If
    End Sub

    ' ===== Pencarian callsign: panggil otomatis (debounce selesai) =====
    Private Async Sub tmrCariCallsign_Tick(sender As Object, e As EventArgs)
        ' The timer is stopped first so it does not fire again 400 ms later while the lookup is
        ' still awaiting. The text is read at tick time, and that is the value the lookup's
        ' stale-result checks compare against.
        tmrCariCallsign.Stop()
        Await LakukanPencarianCallsign(txtCallsign.Text)
    End Sub

    ''' <summary>
    ''' Fills FREQ from the frekuensiUmum table, keyed "BAND|MODE", and falls back to the band's FT8
    ''' entry. Examples: 20M + SSB gives 14.200, 30M + SSB has no entry so 30M|FT8 gives 10.136, and
    ''' 40M + FM gives 7.074. Any typed frequency is overwritten whenever band or mode changes.
    ''' While sedangIsiOtomatis is set (radio sync or loading a QSO for edit) it does nothing, so
    ''' those changes keep their own frequency.
    ''' </summary>
    Private Sub PerbaruiFrekuensiOtomatis(sender As Object, e As EventArgs)
        If sedangIsiOtomatis Then Exit Sub
        Dim kunci As String = cboBand.Text & "|" & cboMode.Text
        If frekuensiUmum.ContainsKey(kunci) Then
            txtFreq.Text = frekuensiUmum(kunci)
        Else
            ' Fallback ke FT8 kalau kombinasi band|mode belum terdaftar
            Dim kunciFt8 As String = cboBand.Text & "|FT8"
            If frekuensiUmum.ContainsKey(kunciFt8) Then txtFreq.Text = frekuensiUmum(kunciFt8)
        End If
        ' Band/mode berubah: kirim konfigurasi ke radio bila form berwenang
        KirimFormKeRadio(True)
    End Sub

    ''' <summary>
    ''' Order matters: the database must exist before the picker lists activities, and the activity
    ''' must be known before the list, counters and defaults are filled. A cancelled picker leaves
    ''' kegiatanId at -1, and the form closes before any timer or radio is started.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs)
        Try
            Database.InitializeDatabase()
            PilihKegiatan()
            If kegiatanId = -1 Then
                ' Kalau tidak ada kegiatan, tutup form (instalasi/setup dibatalkan)
                Me.Close()
                Exit Sub
            End If

            ' These are the defaults every fresh QSO starts with: current UTC time, the table
            ' frequency for the default 40M SSB (7.130), and 59 in both RST fields. BersihkanForm
            ' restores the time and RST later, but not the frequency.
            SetWaktuSekarang()
            PerbaruiFrekuensiOtomatis(Nothing, Nothing)
            txtRSTSent.Text = "59"
            txtRSTRcvd.Text = "59"

            MuatDaftarLog()
            PerbaruiStatistik()
            SetStatus("Siap.")

            ' Pengecek koneksi internet otomatis (latar belakang, tidak memblokir)
            timerKoneksi.Interval = 15000
            AddHandler timerKoneksi.Tick, AddressOf PeriksaKoneksi
            timerKoneksi.Start()
            ' Checking immediately means the status bar does not show "Mengecek..." for the first
            ' 15 seconds.
            PeriksaKoneksi(Nothing, Nothing)

            TampilkanStatusRadio()
            ' Auto-connect passes tampilkanError False. A missing or busy port at startup then
            ' only writes to the status bar, without a message box or the settings dialog.
            If pengaturanRadio.AutoConnect AndAlso Not String.IsNullOrEmpty(pengaturanRadio.PortName) Then
                HubungkanRadio(False)
            End If
        Catch ex As Exception
            MessageBox.Show("Gagal menyiapkan database: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the activity picker modally. On Cancel nothing changes, so a cancelled switch keeps
    ''' the current activity, while at startup kegiatanId stays -1 and Form1_Load closes the window.
    ''' On OK all activity fields and header labels are replaced, and the grid and counters reload
    ''' for the new id once the window handle exists.
    ''' </summary>
    Private Sub PilihKegiatan()
        Using dlg As New Form3()
            IkonSyrenix.Pasang(dlg)
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                kegiatanId = dlg.KegiatanTerpilihId
                kegiatanNama = dlg.KegiatanTerpilihNama
                kegiatanCallsignStasiun = dlg.KegiatanTerpilihCallsignStasiun
                kegiatanCallsignOperator = dlg.KegiatanTerpilihCallsignOperator
                kegiatanGrid = dlg.KegiatanTerpilihGrid

                lblKegiatanNama.Text = kegiatanNama
                ' Tooltip menampilkan nama penuh (untuk nama panjang yang di-ellipsis)
                tip.SetToolTip(lblKegiatanNama, kegiatanNama)
                lblKegiatanInfo.Text = "Stasiun: " & kegiatanCallsignStasiun & "    ·    Operator: " & kegiatanCallsignOperator & "    ·    Grid: " & kegiatanGrid
                If Me.IsHandleCreated Then
                    MuatDaftarLog()
                    PerbaruiStatistik()
                    SetStatus("Kegiatan aktif: " & kegiatanNama)
                End If
            End If
        End Using
    End Sub

    Private Sub btnKeluar_Click(sender As Object, e As EventArgs)
        If MessageBox.Show("Keluar dari SYRENIX Logger?", "Keluar", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            Me.Close()
        End If
    End Sub

    Private Sub btnGantiKegiatan_Click(sender As Object, e As EventArgs)
        PilihKegiatan()
    End Sub

    Private Sub tmrJamUtc_Tick(sender As Object, e As EventArgs)
        PerbaruiJam()
    End Sub

    ''' <summary>
    ''' Maps the machine's current UTC offset to the three Indonesian zone names: +7 WIB, +8 WITA,
    ''' +9 WIT. Any other offset, including a fractional one such as +5.5, shows LOKAL. The offset
    ''' is taken at Date.Now, so a daylight-saving shift, where one applies, is included.
    ''' </summary>
    Private Function NamaZonaLokal() As String
        Dim jamLokal As Double = TimeZoneInfo.Local.GetUtcOffset(Date.Now).TotalHours

        If jamLokal = 7 Then
            Return "WIB"
        ElseIf jamLokal = 8 Then
            Return "WITA"
        ElseIf jamLokal = 9 Then
            Return "WIT"
        Else
            Return "LOKAL"
        End If
    End Function

    ''' <summary>
    ''' Runs every second from tmrJamUtc and also once while the header is being built.
    ''' AturPosisiJam runs on each call so the clocks are placed from the AutoSize labels' current
    ''' widths.
    ''' </summary>
    Private Sub PerbaruiJam()
        lblJamUtc.Text = "UTC " & Date.UtcNow.ToString("HH:mm:ss")
        lblJamLokal.Text = NamaZonaLokal() & " " & Date.Now.ToString("HH:mm:ss")

        AturPosisiJam()

        ' Kalau belum mode edit dan waktu QSO belum diubah manual,
        ' waktu di form ikut berjalan mengikuti UTC sekarang.
        If idSedangDiedit = -1 AndAlso Not waktuManual AndAlso
           Not dtpWaktu.Focused AndAlso Not dtpTanggal.Focused Then
            ' Keeps a new QSO's time live. It stops following UTC after a manual edit
            ' (waktuManual), while a QSO is being edited, and while either picker has focus, so a
            ' change the user is making is not overwritten mid-edit.
            SetWaktuSekarang()
        End If
    End Sub

    ''' <summary>
    ''' Lays out the header from right to left using the panel's current width: exit button 12 px
    ''' from the edge, change-activity button 8 px to its left, then the local clock, the UTC clock
    ''' with 14 px gaps, and the wheel. The activity labels get the width that is left, never under
    ''' 100 px. Example: a 1000 px panel puts the 32 px exit button at x 956. Before
    ''' btnGantiKegiatan is added to the header its Parent is Nothing, and the method returns
    ''' without doing anything.
    ''' </summary>
    Private Sub AturPosisiJam()
        Dim hp As Control = btnGantiKegiatan.Parent
        If hp Is Nothing Then Exit Sub

        Dim tinggiPanel = hp.ClientSize.Height

        ' Susun dari posisi paling kanan:
        ' tombol keluar - ganti kegiatan - jam lokal - jam UTC - roda
        Dim xKeluar = hp.ClientSize.Width - 12 - btnKeluar.Width
        btnKeluar.Left = xKeluar

        Dim xGanti = xKeluar - 8 - btnGantiKegiatan.Width
        btnGantiKegiatan.Left = xGanti

        lblJamLokal.Left = xGanti - 14 - lblJamLokal.Width
        lblJamLokal.Top = (tinggiPanel - lblJamLokal.Height) \ 2

        lblJamUtc.Left = lblJamLokal.Left - 14 - lblJamUtc.Width
        lblJamUtc.Top = lblJamLokal.Top

        ' Roda di ujung kiri - agar tidak menumpuk / tabrakan
        picRoda.Left = lblJamUtc.Left - 6 - picRoda.Width
        picRoda.Top = (tinggiPanel - picRoda.Height) \ 2

        ' Nama dan callsign kegiatan dibatasi lebarnya, di-ellipsis (...)
        ' kalau terlalu panjang, dan diletakkan di kiri
        lblKegiatanNama.Width = Math.Max(100, picRoda.Left - 12 - lblKegiatanNama.Left)
        lblKegiatanInfo.Width = Math.Max(100, picRoda.Left - 12 - lblKegiatanInfo.Left)
    End Sub

    ''' <summary>
    ''' With the 40 ms interval set in SusunHeader, 6 degrees per tick is 150 degrees per second, a
    ''' full turn in 60 ticks (2.4 s). Subtracting 360 keeps the angle between 0 and 354.
    ''' </summary>
    Private Sub tmrRoda_Tick(sender As Object, e As EventArgs)
        sudutRoda += 6
        If sudutRoda >= 360 Then sudutRoda -= 360
        picRoda.Invalidate()
    End Sub

    ''' <summary>
    ''' Rotates the image about the box centre: move the origin to the centre, rotate, then draw the
    ''' image offset by half its size so its middle sits on the new origin. ResetTransform leaves
    ''' the Graphics unrotated for anything painted afterwards in the same pass.
    ''' </summary>
    Private Sub picRoda_Paint(sender As Object, e As PaintEventArgs)
        If gambarRoda Is Nothing Then Exit Sub

        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

        Dim pusatX = picRoda.Width / 2.0F
        Dim pusatY = picRoda.Height / 2.0F

        e.Graphics.TranslateTransform(pusatX, pusatY)
        e.Graphics.RotateTransform(sudutRoda)
        e.Graphics.DrawImage(gambarRoda, -pusatX, -pusatY, picRoda.Width, picRoda.Height)
        e.Graphics.ResetTransform()
    End Sub

    ''' <summary>
    ''' Common flat style for buttons. Callers that want a highlighted button change BackColor or
    ''' the border after this call, so it must run before those overrides or it would undo them.
    ''' </summary>
    Private Sub GayaTombol(btn As Button)
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderColor = warnaAksen
        btn.FlatAppearance.BorderSize = 1
        btn.FlatAppearance.MouseOverBackColor = warnaTombolHover
        btn.BackColor = warnaTombol
        btn.ForeColor = warnaTeksGelap
        btn.Cursor = Cursors.Hand
    End Sub

    ''' <summary>
    ''' Places a 15 px grey caption at (left, top) and the input 17 px below it with the same width
    ''' and a 24 px height. One call per field keeps captions and inputs aligned on a row, and
    ''' SusunInput spaces its rows 48 to 50 px apart for this.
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
        ctrl.Top = top + 17
        ctrl.Width = width
        ctrl.Height = 24
        parent.Controls.Add(ctrl)
    End Sub

    ''' <summary>
    ''' Tries each candidate name in the startup folder, then in up to three parent folders (four
    ''' folders in all), and returns the first file that exists. Candidate order sets priority, so
    ''' orari.png wins over orari.ico in the same folder. An empty string means not found, which
    ''' SusunHeader records in pesanLogo.
    ''' </summary>
    Private Function CariFileLogo() As String
        Dim kandidat() As String =
            {"orari.png", "orari.png.png", "orari.jpg", "orari.jpeg", "orari.gif", "orari.bmp", "orari.ico", "logo.png"}

        Dim dir As String = Application.StartupPath
        Dim n As Integer = 0

        ' Naik hingga 3 level: dari bin\Debug ke folder proyek
        Do While Not String.IsNullOrEmpty(dir)
            For Each nama In kandidat
                Dim p As String = Path.Combine(dir, nama)
                If File.Exists(p) Then Return p
            Next

            Dim parent = Directory.GetParent(dir)
            If parent Is Nothing Then Exit Do
            dir = parent.FullName

            n += 1
            If n > 3 Then Exit Do
        Loop

        Return ""
    End Function

    ''' <summary>
    ''' Builds the 72 px header: top and bottom colour bars, an optional logo, the activity name and
    ''' info labels, the spinning wheel, two clocks, and the exit and change-activity buttons. The
    ''' right-hand group is placed again by AturPosisiJam on every panel resize and every clock
    ''' tick, so the coordinates set here are only starting values.
    ''' </summary>
    Private Function SusunHeader() As Panel
        Dim panel As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 72,
            .Width = LEBAR_AWAL,
            .BackColor = warnaAksen
        }

        Dim garisAtas As New Label() With {
            .Dock = DockStyle.Top,
            .Height = 3,
            .BackColor = Color.FromArgb(21, 67, 96)
        }

        Dim garisBawah As New Label() With {
            .Dock = DockStyle.Bottom,
            .Height = 3,
            .BackColor = Color.FromArgb(241, 196, 15)
        }

        panel.Controls.Add(garisAtas)
        panel.Controls.Add(garisBawah)

        Dim xTeks = 14
        Dim pathLogo As String = CariFileLogo()
        If pathLogo <> "" Then
            Dim picLogo As New PictureBox() With {
                .Left = 12,
                .Width = 56,
                .Height = 56,
                .Top = 8,
                .SizeMode = PictureBoxSizeMode.Zoom,
                .BackColor = warnaAksen
            }
            Try
                ' The file is copied into a new Bitmap inside Using, so the file is closed as soon
                ' as it is loaded. If anything fails, the logo is left out and xTeks stays 14, so
                ' the labels start near the left edge.
                Using img As Image = Image.FromFile(pathLogo)
                    picLogo.Image = New Bitmap(img)
                End Using
                panel.Controls.Add(picLogo)
                xTeks = picLogo.Right + 12
            Catch ex As Exception
                pesanLogo = "Logo tidak bisa dibaca (" & pathLogo & "): " & ex.Message
            End Try
        Else
            pesanLogo = "Logo tidak tampil: file orari.png tidak ditemukan di " & Application.StartupPath
        End If

        ' Nama kegiatan: teratur 1 baris, panjang di-ellipsis otomatis
        lblKegiatanNama.Text = "(belum dipilih)"
        lblKegiatanNama.AutoSize = False
        lblKegiatanNama.AutoEllipsis = True
        lblKegiatanNama.Font = New Font("Segoe UI", 13, FontStyle.Bold)
        lblKegiatanNama.ForeColor = Color.White
        lblKegiatanNama.TextAlign = ContentAlignment.BottomLeft
        lblKegiatanNama.Left = xTeks
        lblKegiatanNama.Top = 8
        lblKegiatanNama.Width = 520
        lblKegiatanNama.Height = 30
        panel.Controls.Add(lblKegiatanNama)

        ' Info kegiatan: teratur 1 baris di bawah nama, panjang di-ellipsis
        lblKegiatanInfo.AutoSize = False
        lblKegiatanInfo.AutoEllipsis = True
        lblKegiatanInfo.Font = New Font("Segoe UI", 9.5, FontStyle.Regular)
        lblKegiatanInfo.ForeColor = Color.FromArgb(214, 234, 248)
        lblKegiatanInfo.TextAlign = ContentAlignment.TopLeft
        lblKegiatanInfo.Left = xTeks + 1
        lblKegiatanInfo.Top = 40
        lblKegiatanInfo.Width = 520
        lblKegiatanInfo.Height = 20
        panel.Controls.Add(lblKegiatanInfo)

        ' Muat file gambar roda (gearwheel) dan mulai animasi
        Dim pathRoda As String = Path.Combine(Application.StartupPath, "roda.png")
        ' Unlike the logo, the wheel image is looked up only in the startup folder, and the loaded
        ' Image is kept in gambarRoda for the whole life of the form.
        If File.Exists(pathRoda) Then
            gambarRoda = Image.FromFile(pathRoda)
        End If

        ' Starting position only. Further down, the anchor is set to None and AturPosisiJam places
        ' the wheel to the left of the UTC clock.
        picRoda.Left = 612
        picRoda.Top = 7
        picRoda.Width = 26
        picRoda.Height = 26
        picRoda.BackColor = warnaAksen
        picRoda.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler picRoda.Paint, AddressOf picRoda_Paint
        panel.Controls.Add(picRoda)

        tmrRoda.Interval = 40
        AddHandler tmrRoda.Tick, AddressOf tmrRoda_Tick
        tmrRoda.Start()

        ' Jam dibuat teratur - sejajar vertikal, font yang sama
        Dim fontJam As New Font("Consolas", 10, FontStyle.Bold)

        lblJamUtc.AutoSize = True
        lblJamUtc.Font = fontJam
        lblJamUtc.ForeColor = Color.White
        panel.Controls.Add(lblJamUtc)

        lblJamLokal.AutoSize = True
        lblJamLokal.Font = fontJam
        lblJamLokal.ForeColor = Color.FromArgb(171, 235, 198)
        panel.Controls.Add(lblJamLokal)

        ' Jangan terlalu pakai anchor karena kita atur sendiri di AturPosisiJam
        picRoda.Anchor = AnchorStyles.None
        ' Every header resize reflows the right-hand group, because the wheel is no longer
        ' anchored and the clocks are never anchored.
        AddHandler panel.Resize, Sub() AturPosisiJam()

        ' At this point btnGantiKegiatan has no parent yet, so this first call only sets the clock
        ' texts. The explicit AturPosisiJam after both buttons are added does the first real
        ' layout.
        PerbaruiJam()
        tmrJamUtc.Interval = 1000
        AddHandler tmrJamUtc.Tick, AddressOf tmrJamUtc_Tick
        tmrJamUtc.Start()

        ' Tombol tutup (X) panel paling kanan - menampilkan pesan konfirmasi
        btnKeluar.Text = "✕"
        btnKeluar.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        btnKeluar.Width = 32
        btnKeluar.Height = 28
        ' Computed from LEBAR_AWAL because the panel is not yet on the form. Right anchoring and
        ' AturPosisiJam keep the button at the edge after that.
        btnKeluar.Left = LEBAR_AWAL - 12 - btnKeluar.Width
        btnKeluar.Top = 22
        btnKeluar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnKeluar.FlatStyle = FlatStyle.Flat
        btnKeluar.FlatAppearance.BorderSize = 1
        btnKeluar.FlatAppearance.BorderColor = Color.White
        btnKeluar.FlatAppearance.MouseOverBackColor = Color.FromArgb(231, 76, 60)
        btnKeluar.BackColor = Color.FromArgb(192, 57, 43)
        btnKeluar.ForeColor = Color.White
        btnKeluar.Cursor = Cursors.Hand
        btnKeluar.TabStop = False
        panel.Controls.Add(btnKeluar)
        AddHandler btnKeluar.Click, AddressOf btnKeluar_Click
        tip.SetToolTip(btnKeluar, "Keluar dari SYRENIX Logger")

        ' Tombol Ganti Kegiatan (di kiri tombol X) dengan lebar supaya
        ' teks tidak terpotong
        btnGantiKegiatan.Text = "📖 Ganti Kegiatan"
        btnGantiKegiatan.AutoSize = True
        btnGantiKegiatan.AutoSizeMode = AutoSizeMode.GrowAndShrink
        btnGantiKegiatan.Padding = New Padding(4, 0, 4, 0)
        btnGantiKegiatan.MinimumSize = New Size(0, 28)
        btnGantiKegiatan.Height = 28
        btnGantiKegiatan.Top = 22
        ' PreferredSize is used because AutoSize has not resized the button yet when Left is
        ' computed here, so Width would still be the default.
        btnGantiKegiatan.Left = btnKeluar.Left - 8 - btnGantiKegiatan.PreferredSize.Width
        btnGantiKegiatan.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        GayaTombol(btnGantiKegiatan)
        ' BackColor putih + teks biru tampak menonjol dari area header biru
        btnGantiKegiatan.BackColor = Color.White
        btnGantiKegiatan.ForeColor = warnaAksen
        btnGantiKegiatan.FlatAppearance.BorderColor = Color.White
        btnGantiKegiatan.FlatAppearance.MouseOverBackColor = warnaTombol
        btnGantiKegiatan.TabStop = False
        panel.Controls.Add(btnGantiKegiatan)

        AturPosisiJam()
        AddHandler btnGantiKegiatan.Click, AddressOf btnGantiKegiatan_Click

        Return panel
    End Function

    ''' <summary>
    ''' Builds three rows: QSO identity and time, contact details, and action buttons. Per-field
    ''' behaviour is wired here, while band and mode frequency changes are wired in the constructor.
    ''' </summary>
    Private Function SusunInput() As Panel
        Dim panel As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 142,
            .Width = LEBAR_AWAL,
            .BackColor = warnaLatar
        }

        Dim baris1 As Integer = 6
        TambahField(panel, "CALLSIGN", txtCallsign, 12, baris1, 120)
        txtCallsign.CharacterCasing = CharacterCasing.Upper
        AddHandler txtCallsign.KeyDown, AddressOf txtCallsign_KeyDown

        ' Indikator mode suffix (klik untuk ON/OFF). Sebesar kotak input biar
        ' sejajar dengan field lain.
        lblSuffix.AutoSize = False
        lblSuffix.TextAlign = ContentAlignment.MiddleCenter
        lblSuffix.Font = New Font("Segoe UI", 6.75!, FontStyle.Bold)
        lblSuffix.Padding = New Padding(0)
        ' Sits on the CALLSIGN caption row, inside that caption's 120 px width. BringToFront keeps
        ' it drawn above the caption label added earlier.
        lblSuffix.Left = 76
        lblSuffix.Top = baris1
        lblSuffix.Width = 48
        lblSuffix.Height = 16
        lblSuffix.Cursor = Cursors.Hand
        TampilkanSuffix()
        panel.Controls.Add(lblSuffix)
        lblSuffix.BringToFront()
        AddHandler lblSuffix.Click, AddressOf lblSuffix_Click
        tip.SetToolTip(lblSuffix, "Mode Suffix ON: ketik suffix dulu (mis. SYRENIX), kursor otomatis" & vbCrLf &
                                        "pindah ke depan untuk mengetik prefix (mis. YD1)." & vbCrLf &
                                        "Untuk suffix 1-2 huruf, tekan Spasi untuk pindah ke depan.")

        btnCariCallsign.Text = "Cari"
        btnCariCallsign.Left = 136
        btnCariCallsign.Top = baris1 + 17
        btnCariCallsign.Width = 50
        btnCariCallsign.Height = 25
        btnCariCallsign.TabStop = False
        GayaTombol(btnCariCallsign)
        panel.Controls.Add(btnCariCallsign)
        AddHandler btnCariCallsign.Click, AddressOf btnCariCallsign_Click

        cboBand.DropDownStyle = ComboBoxStyle.DropDownList
        cboBand.Items.AddRange({"160M", "80M", "40M", "30M", "20M", "17M", "15M", "12M", "10M", "6M", "2M", "70CM"})
        ' Index 2 selects 40M here, and index 2 of cboMode selects SSB. Form1_Load relies on this
        ' pair when it fills the first frequency.
        cboBand.SelectedIndex = 2
        TambahField(panel, "BAND", cboBand, 196, baris1, 70)

        cboMode.DropDownStyle = ComboBoxStyle.DropDownList
        cboMode.Items.AddRange({"FT8", "FT4", "SSB", "CW", "FM", "AM", "RTTY", "PSK31"})
        cboMode.SelectedIndex = 2
        TambahField(panel, "MODE", cboMode, 274, baris1, 70)

        TambahField(panel, "FREQ (MHz)", txtFreq, 352, baris1, 80)

        dtpTanggal.Format = DateTimePickerFormat.Custom
        dtpTanggal.CustomFormat = "yyyy-MM-dd"
        TambahField(panel, "TANGGAL UTC", dtpTanggal, 440, baris1, 100)

        dtpWaktu.Format = DateTimePickerFormat.Custom
        dtpWaktu.CustomFormat = "HH:mm:ss"
        dtpWaktu.ShowUpDown = True
        TambahField(panel, "WAKTU UTC", dtpWaktu, 548, baris1, 80)

        ' Deteksi kalau user mengubah waktu secara manual -> berhenti otomatis
        ' mengikuti UTC sekarang.
        AddHandler dtpTanggal.ValueChanged, Sub()
                                                ' Any user change to the date or time marks the time
                                                ' as manual. Program updates go through
                                                ' SetWaktuSekarang, which raises sedangSetWaktu so
                                                ' these handlers ignore them.
                                                If Not sedangSetWaktu Then waktuManual = True
                                            End Sub
        AddHandler dtpWaktu.ValueChanged, Sub()
                                              If Not sedangSetWaktu Then waktuManual = True
                                          End Sub

        TambahField(panel, "RST S", txtRSTSent, 636, baris1, 50)
        TambahField(panel, "RST R", txtRSTRcvd, 694, baris1, 50)

        ' Indikator riwayat dupe (muncul kalau callsign pernah dicatat)
        lblRiwayat.Left = 756
        lblRiwayat.Top = baris1 + 21
        lblRiwayat.Width = 232
        lblRiwayat.Height = 20
        lblRiwayat.AutoEllipsis = True
        lblRiwayat.Font = New Font("Segoe UI", 8.5, FontStyle.Bold)
        lblRiwayat.ForeColor = Color.FromArgb(230, 126, 34)
        lblRiwayat.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        panel.Controls.Add(lblRiwayat)

        Dim baris2 As Integer = 54
        TambahField(panel, "NAMA", txtNama, 12, baris2, 200)
        TambahField(panel, "KOTA", txtKota, 220, baris2, 140)
        TambahField(panel, "PROVINSI", txtProvinsi, 368, baris2, 130)
        TambahField(panel, "GRID", txtGrid, 506, baris2, 70)
        txtGrid.CharacterCasing = CharacterCasing.Upper
        ' Six characters hold a full locator of field, square and subsquare, and the ADIF import
        ' also cuts grids to 6.
        txtGrid.MaxLength = 6
        TambahField(panel, "CATATAN", txtCatatan, 584, baris2, 160)

        Dim baris3 As Integer = 104
        btnLogQSO.Text = "+ Log QSO"
        btnWaktuSekarang.Text = "Waktu Sekarang"
        btnBersihkan.Text = "Bersihkan"
        btnCallbook.Text = "📖 Callbook"
        btnKirimQsl.Text = "📨 Send QSL"
        btnPanduan.Text = "❓ Panduan"
        btnRekap.Text = "📊 Rekap"
        btnPeta.Text = "🗺 Peta"
        btnQslCard.Text = "🎴 QSL Card"
        Dim tombolAksi As Button() = {btnLogQSO, btnWaktuSekarang, btnBersihkan,
                                   btnCallbook, btnKirimQsl, btnQslCard,
                                   btnRekap, btnPeta, btnPanduan}
        ' One width per button in the same order as `tombolAksi`; both arrays must have the same
        ' length.
        Dim lebarTiap As Integer() = {110, 112, 80, 96, 96, 96, 78, 70, 84}
        ' Running x-position: each pass advances by the button's width plus 6 px. The nine widths
        ' total 822 px, so with nine gaps kiriTombol ends at 12 + 822 + 54 = 888, and the offline
        ' check box is placed at 896.
        Dim kiriTombol As Integer = 12
        For i = 0 To tombolAksi.Length - 1
            tombolAksi(i).Left = kiriTombol
            tombolAksi(i).Top = baris3
            tombolAksi(i).Width = lebarTiap(i)
            tombolAksi(i).Height = 28
            GayaTombol(tombolAksi(i))
            panel.Controls.Add(tombolAksi(i))
            kiriTombol += lebarTiap(i) + 6
        Next
        ' Log QSO (aksi utama) ditonjolkan dengan warna solid supaya diketahui cara logging
        btnLogQSO.BackColor = warnaAksen
        btnLogQSO.ForeColor = Color.White
        btnLogQSO.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        AddHandler btnLogQSO.Click, AddressOf btnLogQSO_Click
        ' This button also clears waktuManual through SetWaktuSekarang, so the pickers follow live
        ' UTC again after a manual edit.
        AddHandler btnWaktuSekarang.Click, Sub() SetWaktuSekarang()
        AddHandler btnBersihkan.Click, Sub() BersihkanForm()
        AddHandler btnCallbook.Click, AddressOf btnCallbook_Click
        AddHandler btnKirimQsl.Click, Sub() BukaKirimQslku()
        AddHandler btnPanduan.Click, Sub() BukaPanduan()
        AddHandler btnRekap.Click, Sub() BukaRekapPeta("rekap")
        AddHandler btnPeta.Click, Sub() BukaRekapPeta("peta")
        AddHandler btnQslCard.Click, Sub() BukaKartuQsl()

        ' Penjelasan tombol (kalau diklik belum tahu fungsinya)
        Dim ttRekapPetaKartu As New ToolTip()
        ttRekapPetaKartu.SetToolTip(btnRekap, "Rekap Log kegiatan ini: jumlah QSO, DUPE, Lokal, PFX, Call Area, per band/mode")
        ttRekapPetaKartu.SetToolTip(btnQslCard, "Buat QSL Card (JPG) untuk QSO yang dipilih atau semua QSO, bisa langsung dibagikan ke WA")
        ttRekapPetaKartu.SetToolTip(btnPeta, "Peta Indonesia: garis QSO dari stasiun Anda ke lawan (tanpa internet)")
        Dim ttPanduan As New ToolTip()
        ttPanduan.SetToolTip(btnPanduan, "Buka panduan cara menggunakan SYRENIX Logger (F1)")

        ' Tombol Send QSL (menuju menu KirimQslku) dibuat menonjol / kuning
        btnKirimQsl.BackColor = Color.FromArgb(241, 196, 15)
        btnKirimQsl.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        ' Tombol Panduan dibuat menonjol (oranye) supaya mudah ditemukan
        btnPanduan.BackColor = Color.FromArgb(230, 126, 34)
        btnPanduan.ForeColor = Color.White
        btnPanduan.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        btnPanduan.FlatAppearance.BorderColor = Color.FromArgb(211, 84, 0)
        btnPanduan.FlatAppearance.MouseOverBackColor = Color.FromArgb(211, 84, 0)

        ' Kotak ceklis Offline (di sebelah kanan tombol Panduan)
        chkModeOffline.Text = "Offline (paksa)"
        ttRekapPetaKartu.SetToolTip(chkModeOffline, "Mode Offline (paksa): pencarian hanya memakai Callbook lokal")
        ' `kiriTombol` has moved past the last button, so the check box starts right after it.
        chkModeOffline.Left = kiriTombol + 8
        chkModeOffline.Top = baris3 + 5
        chkModeOffline.AutoSize = True
        chkModeOffline.ForeColor = warnaTeksGelap
        panel.Controls.Add(chkModeOffline)
        AddHandler chkModeOffline.CheckedChanged, AddressOf chkModeOffline_CheckedChanged

        ' Pada input QSO, tekan Enter langsung = Log QSO
        Dim ctrlInput() As Control = {txtCallsign, cboBand, txtFreq, cboMode, dtpTanggal, dtpWaktu,
                                      txtRSTSent, txtRSTRcvd, txtNama, txtKota, txtProvinsi, txtGrid, txtCatatan}
        ' Enter in any of these inputs logs or updates the QSO. The action buttons, filters and
        ' search box are not in the list, so Enter keeps its normal behaviour there.
        For Each ctrl In ctrlInput
            AddHandler ctrl.KeyDown, AddressOf InputEnter_KeyDown
        Next

        Dim pemisah As New Label() With {
            .Dock = DockStyle.Bottom,
            .Height = 1,
            .BackColor = warnaTombol
        }
        panel.Controls.Add(pemisah)

        Return panel
    End Function

    Private Function SusunFilter() As Panel
        Dim panel As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 38,
            .Width = LEBAR_AWAL,
            .BackColor = warnaLatar
        }

        Dim lblCari As New Label() With {
            .Text = "Cari:",
            .Left = 12,
            .Top = 12,
            .AutoSize = True,
            .ForeColor = warnaTeksGelap
        }
        panel.Controls.Add(lblCari)

        txtCari.Left = lblCari.Left + lblCari.PreferredWidth + 8
        txtCari.Top = 8
        txtCari.Width = 150
        panel.Controls.Add(txtCari)
        ' Every keystroke in the search box, like every filter change below, reloads the grid from
        ' the database with no debounce.
        AddHandler txtCari.TextChanged, Sub() MuatDaftarLog()

        Dim lblBand As New Label() With {.Text = "Band:", .Left = txtCari.Left + txtCari.Width + 20, .Top = 12, .AutoSize = True, .ForeColor = warnaTeksGelap}
        panel.Controls.Add(lblBand)
        cboFilterBand.DropDownStyle = ComboBoxStyle.DropDownList
        cboFilterBand.Items.Add("Semua Band")
        cboFilterBand.Items.AddRange({"160M", "80M", "40M", "30M", "20M", "17M", "15M", "12M", "10M", "6M", "2M", "70CM"})
        cboFilterBand.SelectedIndex = 0
        cboFilterBand.Left = lblBand.Left + lblBand.PreferredWidth + 10
        cboFilterBand.Top = 8
        cboFilterBand.Width = 100
        panel.Controls.Add(cboFilterBand)
        AddHandler cboFilterBand.SelectedIndexChanged, Sub() MuatDaftarLog()

        Dim lblMode As New Label() With {.Text = "Mode:", .Left = cboFilterBand.Left + cboFilterBand.Width + 20, .Top = 12, .AutoSize = True, .ForeColor = warnaTeksGelap}
        panel.Controls.Add(lblMode)
        cboFilterMode.DropDownStyle = ComboBoxStyle.DropDownList
        cboFilterMode.Items.Add("Semua Mode")
        cboFilterMode.Items.AddRange({"FT8", "FT4", "SSB", "CW", "FM", "AM", "RTTY", "PSK31"})
        cboFilterMode.SelectedIndex = 0
        cboFilterMode.Left = lblMode.Left + lblMode.PreferredWidth + 10
        cboFilterMode.Top = 8
        cboFilterMode.Width = 100
        panel.Controls.Add(cboFilterMode)
        AddHandler cboFilterMode.SelectedIndexChanged, Sub() MuatDaftarLog()

        ' Tombol import ADIF ditambahkan lebih dulu agar di kanan
        btnImportAdif.Text = "↑ Import ADIF"
        btnImportAdif.Width = 120
        btnImportAdif.Height = 26
        ' Right-anchored buttons are first placed from the right edge of the 1000 px starting
        ' width: Import at 868, Export ADIF at 742 and Export Cabrillo at 606.
        btnImportAdif.Left = LEBAR_AWAL - 12 - btnImportAdif.Width
        btnImportAdif.Top = 6
        btnImportAdif.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        GayaTombol(btnImportAdif)
        panel.Controls.Add(btnImportAdif)
        AddHandler btnImportAdif.Click, AddressOf btnImportAdif_Click

        btnExportAdif.Text = "↓ Export ADIF"
        btnExportAdif.Width = 120
        btnExportAdif.Height = 26
        btnExportAdif.Left = btnImportAdif.Left - 6 - btnExportAdif.Width
        btnExportAdif.Top = 6
        btnExportAdif.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        GayaTombol(btnExportAdif)
        panel.Controls.Add(btnExportAdif)
        AddHandler btnExportAdif.Click, AddressOf btnExportAdif_Click

        btnExportCabrillo.Text = "↓ Export Cabrillo"
        btnExportCabrillo.Width = 130
        btnExportCabrillo.Height = 26
        btnExportCabrillo.Left = btnExportAdif.Left - 6 - btnExportCabrillo.Width
        btnExportCabrillo.Top = 6
        btnExportCabrillo.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        GayaTombol(btnExportCabrillo)
        panel.Controls.Add(btnExportCabrillo)
        AddHandler btnExportCabrillo.Click, AddressOf btnExportCabrillo_Click

        Return panel
    End Function

    Private Function SusunGrid() As Panel
        Dim panel As New Panel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(12, 0, 12, 8),
            .BackColor = warnaLatar
        }

        dgvLog.Dock = DockStyle.Fill
        ' The grid is read-only with single full-row selection. Changes go through the form,
        ' opened by double-click or the context menu, so every write passes through
        ' btnLogQSO_Click.
        dgvLog.ReadOnly = True
        dgvLog.AllowUserToAddRows = False
        dgvLog.AllowUserToDeleteRows = False
        dgvLog.AllowUserToResizeRows = False
        dgvLog.MultiSelect = False
        dgvLog.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvLog.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgvLog.RowHeadersVisible = False
        dgvLog.BackgroundColor = warnaKotak
        dgvLog.BorderStyle = BorderStyle.FixedSingle
        dgvLog.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        dgvLog.GridColor = Color.FromArgb(214, 234, 248)
        dgvLog.EnableHeadersVisualStyles = False
        dgvLog.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
        dgvLog.ColumnHeadersDefaultCellStyle.BackColor = warnaAksen
        dgvLog.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgvLog.ColumnHeadersDefaultCellStyle.SelectionBackColor = warnaAksen
        dgvLog.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        dgvLog.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False
        dgvLog.ColumnHeadersDefaultCellStyle.Padding = New Padding(4, 0, 0, 0)
        dgvLog.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgvLog.ColumnHeadersHeight = 30
        dgvLog.RowTemplate.Height = 24
        dgvLog.DefaultCellStyle.Padding = New Padding(4, 0, 2, 0)
        dgvLog.DefaultCellStyle.WrapMode = DataGridViewTriState.False
        dgvLog.DefaultCellStyle.ForeColor = warnaTeksGelap
        dgvLog.DefaultCellStyle.SelectionBackColor = warnaTombolHover
        dgvLog.DefaultCellStyle.SelectionForeColor = warnaTeksGelap
        dgvLog.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 250, 254)

        ' DoubleBuffered is a protected property of DataGridView, so it is set through reflection
        ' to reduce flicker when the grid reloads. If the property is not found, the grid just
        ' stays single-buffered.
        Dim propDoubleBuffer = GetType(DataGridView).GetProperty("DoubleBuffered", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        If propDoubleBuffer IsNot Nothing Then
            propDoubleBuffer.SetValue(dgvLog, True, Nothing)
        End If

        panel.Controls.Add(dgvLog)

        ' Menu klik-kanan pada daftar log: Edit / Hapus QSO yang dipilih
        Dim ctxMenu As New ContextMenuStrip()
        Dim miEdit As New ToolStripMenuItem("✏ Edit QSO ini")
        AddHandler miEdit.Click, AddressOf EditQsoTerpilih
        ctxMenu.Items.Add(miEdit)

        Dim miHapus As New ToolStripMenuItem("Hapus QSO ini")
        AddHandler miHapus.Click, AddressOf HapusQsoTerpilih
        ctxMenu.Items.Add(miHapus)

        ctxMenu.Items.Add(New ToolStripSeparator())
        Dim miHapusSemua As New ToolStripMenuItem("Hapus SEMUA QSO di kegiatan ini...")
        miHapusSemua.ForeColor = Color.FromArgb(192, 57, 43)
        AddHandler miHapusSemua.Click, AddressOf btnHapusSemua_Click
        ctxMenu.Items.Add(miHapusSemua)

        ctxMenu.Items.Add(New ToolStripSeparator())
        Dim miKirimQsl As New ToolStripMenuItem("📨 Kirim QSL Card QSO ini ke QSLku")
        AddHandler miKirimQsl.Click, Sub() BukaKirimQslku()
        ctxMenu.Items.Add(miKirimQsl)

        Dim miKartuQsl As New ToolStripMenuItem("🎴 Buat QSL Card QSO ini")
        AddHandler miKartuQsl.Click, Sub() BukaKartuQsl()
        ctxMenu.Items.Add(miKartuQsl)
        dgvLog.ContextMenuStrip = ctxMenu

        ' Klik-kanan juga langsung memilih baris tersebut (bukan baris sebelumnya)
        AddHandler dgvLog.CellMouseDown, AddressOf dgvLog_CellMouseDown
        AddHandler dgvLog.CellDoubleClick, Sub(s, ev)
                                               ' A double-click on the column header row gives
                                               ' RowIndex -1 and is ignored, so only data rows open
                                               ' the editor.
                                               If ev.RowIndex >= 0 Then EditQsoTerpilih(s, EventArgs.Empty)
                                           End Sub

        Return panel
    End Function

    ' Saat klik-kanan di sel, pilih dulu baris tersebut supaya menu
    ' konteks yang muncul berlaku untuk QSO yang diklik.
    Private Sub dgvLog_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs)
        If e.Button = MouseButtons.Right AndAlso e.RowIndex >= 0 Then
            dgvLog.ClearSelection()
            dgvLog.Rows(e.RowIndex).Selected = True
            ' ColumnIndex is -1 in the row-header area. Row headers are hidden here, but the check
            ' still keeps CurrentCell from being given a column that does not exist.
            If e.ColumnIndex >= 0 Then
                dgvLog.CurrentCell = dgvLog.Rows(e.RowIndex).Cells(e.ColumnIndex)
            End If
        End If
    End Sub

    Private Sub SusunStatusBar()
        statusBar.BackColor = Color.White
        statusBar.Font = New Font("Segoe UI", 9)
        statusBar.SizingGrip = True

        ' Indikator koneksi internet (● Mengecek / Online / Offline)
        lblKoneksi.Text = "● Mengecek..."
        lblKoneksi.ForeColor = Color.Gray
        lblKoneksi.Font = New Font("Segoe UI", 9, FontStyle.Bold)

        lblStatus.Text = "Siap."
        ' Spring lets the status text take all spare width, pushing the DX link, the three
        ' counters and the footer to the right. The AddRange order below is the left-to-right
        ' order.
        lblStatus.Spring = True
        lblStatus.TextAlign = ContentAlignment.MiddleLeft
        lblStatus.ForeColor = Color.DimGray

        For Each label As ToolStripStatusLabel In {lblTotalQsoNilai, lblCallsignUnikNilai, lblBandUnikNilai, lblFooter}
            label.BorderSides = ToolStripStatusLabelBorderSides.Left
            label.BorderStyle = Border3DStyle.Etched
            label.Padding = New Padding(6, 0, 6, 0)
        Next

        lblTotalQsoNilai.Text = "QSO: 0"
        lblTotalQsoNilai.ForeColor = warnaAksen
        lblTotalQsoNilai.Font = New Font("Segoe UI", 9, FontStyle.Bold)

        lblCallsignUnikNilai.Text = "Callsign: 0"
        lblCallsignUnikNilai.ForeColor = warnaTeksGelap

        lblBandUnikNilai.Text = "Band: 0"
        lblBandUnikNilai.ForeColor = warnaTeksGelap

        lblFooter.Text = "SYRENIX Logger V2.2 by budiman"
        lblFooter.ForeColor = warnaAksen
        lblFooter.Font = New Font("Segoe UI", 8, FontStyle.Bold Or FontStyle.Italic)

        ' Tombol akun DX dipresentasikan sebagai link di status bar kanan bawah
        lblAkunDx.Text = "🌐 Akun DX"
        lblAkunDx.IsLink = True
        lblAkunDx.LinkColor = warnaAksen
        lblAkunDx.ToolTipText = "Akun QRZ.com / HamQTH / callook untuk mencari callsign luar negeri"
        lblAkunDx.BorderSides = ToolStripStatusLabelBorderSides.Left
        lblAkunDx.BorderStyle = Border3DStyle.Etched
        lblAkunDx.Padding = New Padding(6, 0, 6, 0)
        ' Buka dialog akun DX (QRZ.com / HamQTH / Callsook)
        AddHandler lblAkunDx.Click, Sub()
                                        ' The styling delegate is assigned on every click before
                                        ' the dialog is created, so FrmAkunDx styles its buttons
                                        ' with this form's palette. A True "utama" argument gives
                                        ' the accent (primary) look.
                                        FrmAkunDx.AturTombol = Sub(b As Button, utama As Boolean)
                                                                   b.FlatStyle = FlatStyle.Flat
                                                                   b.BackColor = If(utama, warnaAksen, Color.FromArgb(174, 214, 241))
                                                                   b.ForeColor = If(utama, Color.White, warnaTeksGelap)
                                                                   b.FlatAppearance.BorderColor = warnaAksen
                                                               End Sub
                                        Using dlg As New FrmAkunDx()
                                            IkonSyrenix.Pasang(dlg)
                                            dlg.ShowDialog(Me)
                                        End Using
                                    End Sub

        ' Susunan: koneksi di kiri, lalu Status memenuhi sisa (Spring), lalu akun DX,
        ' QSO/Callsign/Band di kanan dengan pemisah tipis, footer paling kanan.
        statusBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {
            lblKoneksi, lblStatus, lblAkunDx,
            lblTotalQsoNilai, lblCallsignUnikNilai, lblBandUnikNilai, lblFooter
        })
    End Sub

    Private Sub SetWaktuSekarang()
        Dim utc As Date = Date.UtcNow
        sedangSetWaktu = True
        Try
            ' The same UTC instant goes into both pickers. Only the date part of dtpTanggal and
            ' the time part of dtpWaktu are shown and later formatted. The flag is cleared in
            ' Finally, so an exception cannot leave ValueChanged ignored for good.
            dtpTanggal.Value = utc
            dtpWaktu.Value = utc
        Finally
            sedangSetWaktu = False
        End Try
        ' Setel ulang waktu manual -> waktu akan ikut UTC sekarang lagi
        waktuManual = False
    End Sub

    Private Sub BersihkanForm()
        ' Back to add mode: the contact fields are cleared while band, mode and frequency are kept
        ' for the next QSO. Clearing the callsign raises TextChanged, which stops the lookup
        ' debounce, resets the suffix latch and clears the history label before the final status
        ' message replaces the status text.
        txtCallsign.Clear()
        txtNama.Clear()
        txtKota.Clear()
        txtGrid.Clear()
        txtProvinsi.Clear()
        txtCatatan.Clear()
        txtRSTSent.Text = "59"
        txtRSTRcvd.Text = "59"
        lblRiwayat.Text = ""
        SetWaktuSekarang()
        idSedangDiedit = -1
        btnLogQSO.Text = "+ Log QSO"
        btnLogQSO.BackColor = warnaAksen
        txtCallsign.Focus()
        SetStatus("Form dibersihkan.")
    End Sub

    ''' <summary>
    ''' Loads the selected row by its hidden Id and switches to edit mode. From the assignment of
    ''' idSedangDiedit on, clock ticks and radio updates leave the form alone until BersihkanForm
    ''' sets it back to -1. Kota and Grid are read only if the row has those columns, so older
    ''' tables without them still load.
    ''' </summary>
    Private Sub EditQsoTerpilih(sender As Object, e As EventArgs)
        If dgvLog.SelectedRows.Count = 0 Then
            MessageBox.Show("Pilih dulu QSO yang mau diedit dari tabel.", "Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim id As Integer = Convert.ToInt32(dgvLog.SelectedRows(0).Cells("Id").Value)
        Dim data = Database.AmbilSatuQSO(id)
        If data Is Nothing Then Exit Sub

        idSedangDiedit = id

        ' Band, mode and frequency are set under this flag so the band/mode handlers neither
        ' replace the stored frequency with the table value nor send anything to the radio.
        sedangIsiOtomatis = True
        Try
            txtCallsign.Text = Convert.ToString(data("Callsign"))
            ' The loaded name, city and province are kept: no callbook lookup for this text.
            tmrCariCallsign.Stop()
            cboBand.Text = Convert.ToString(data("Band"))
            cboMode.Text = Convert.ToString(data("Mode"))
            txtFreq.Text = Convert.ToString(data("Freq"))
        Finally
            sedangIsiOtomatis = False
        End Try

        Dim tgl As Date
        ' A stored date or time that does not parse leaves that picker at its previous value.
        ' Either assignment also marks waktuManual, which BersihkanForm resets later.
        If Date.TryParse(Convert.ToString(data("TanggalUTC")), tgl) Then dtpTanggal.Value = tgl
        Dim waktu As Date
        If Date.TryParse(Convert.ToString(data("WaktuUTC")), waktu) Then dtpWaktu.Value = waktu

        txtRSTSent.Text = Convert.ToString(data("RSTSent"))
        txtRSTRcvd.Text = Convert.ToString(data("RSTRcvd"))
        txtNama.Text = Convert.ToString(data("Nama"))
        txtProvinsi.Text = Convert.ToString(data("Provinsi"))
        txtKota.Text = If(data.Table.Columns.Contains("Kota"), Convert.ToString(data("Kota")), "")
        txtGrid.Text = If(data.Table.Columns.Contains("Grid"), Convert.ToString(data("Grid")), "")
        txtCatatan.Text = Convert.ToString(data("Catatan"))

        btnLogQSO.Text = "💾 Update QSO"
        btnLogQSO.BackColor = Color.FromArgb(230, 126, 34)
        SetStatus("Mode edit: ubah data lalu klik ""Update QSO"" (atau ""Bersihkan"" untuk batal).")
        txtCallsign.Focus()
    End Sub

    ' ============ Callbook: lookup callsign saat diinput (1 hasil per tampilan) ============
    Private Async Sub btnCariCallsign_Click(sender As Object, e As EventArgs)
        Await LakukanPencarianCallsign(txtCallsign.Text)
    End Sub

    ' Pencarian utama: dipanggil oleh tombol Cari manual MAUPUN otomatis (debounce)
    ' saat user selesai mengetik callsign.
    Private Async Function LakukanPencarianCallsign(ByVal callsign As String) As Task
        callsign = callsign.Trim().ToUpper()
        ' Calls shorter than 3 characters are never looked up, the same threshold TextChanged uses
        ' for starting the debounce.
        If callsign.Length < 3 Then Exit Function

        ' Mode Offline (paksa): pencarian HANYA pakai Callbook lokal, tanpa internet
        If chkModeOffline.Checked Then
            ' CariDiCallbookLokal writes its own "found" status, so only a miss needs the
            ' offline-specific message here.
            If Not CariDiCallbookLokal(callsign) Then
                SetStatus("Callsign " & callsign & " tidak ditemukan di Callbook lokal (mode offline).")
            End If
            Exit Function
        End If

        Dim ditemukanLokal As Boolean = CariDiCallbookLokal(callsign)

        ' A local hit has already filled the fields, and the DX lookup still runs so an internet
        ' result can overwrite them. In that mode a DX miss stays silent.
        If ditemukanLokal Then
            Await CariDxAsync(callsign, True)
            Exit Function
        End If

        ' Indonesian calls are asked from the ORARI callsign API first; a miss goes on to DX.
        If DxLookup.IsIndonesia(callsign) Then
            ' Reached only after a local miss, for calls that DxLookup.IsIndonesia accepts. A
            ' result that is not found falls through to the DX lookup below.
            Dim orari As CallsignResult = Await CallsignLookup.CariCallsignAsync(callsign)
            ' A result for a callsign no longer in the box (changed, or the form cleared) is dropped.
            If txtCallsign.Text.Trim().ToUpper() <> callsign Then Exit Function
            If orari.Ditemukan Then
                If orari.Nama <> "" Then txtNama.Text = orari.Nama
                If orari.Provinsi <> "" Then txtProvinsi.Text = orari.Provinsi
                If orari.Kota <> "" Then txtKota.Text = orari.Kota
                If orari.Grid <> "" Then txtGrid.Text = orari.Grid
                SetStatus("Ditemukan: " & callsign & " → " & orari.Nama & "  [ORARI]")
                ' A failed write to the local callbook is ignored. The fields are already filled,
                ' and the result is only missing from offline reuse.
                Try
                    Database.SimpanHasilCariKeCallbook(callsign, orari.Nama, orari.Provinsi, orari.Kota, orari.Grid)
                Catch
                End Try
                Exit Function
            End If
        End If

        SetStatus("Mencari " & callsign & " ke DX (QRZ/HamQTH/Callsook)...")
        Await CariDxAsync(callsign, False)
    End Function

    ''' <summary>
    ''' Runs DxLookup.Cari on a worker thread so the window stays responsive, then continues on the
    ''' UI thread. A found result overwrites the form with its non-empty fields, including values
    ''' just taken from the local callbook, and only its grid is saved back. With ditemukanLokal
    ''' True, a miss or an error changes nothing, so the local result and its status stay. Otherwise
    ''' the status shows the error text or a not-found message.
    ''' </summary>
    Private Async Function CariDxAsync(ByVal callsign As String, ByVal ditemukanLokal As Boolean) As Task
        Dim salah As String = Nothing
        Dim hasil As HasilDx
        Try
            hasil = Await Task.Run(Function() DxLookup.Cari(callsign))
        Catch ex As Exception
            salah = ex.Message
            hasil = Nothing
        End Try

        ' Dropped when the callsign box has changed meanwhile, as after the ORARI lookup.
        If txtCallsign.Text.Trim().ToUpper() <> callsign Then Exit Function
        If hasil IsNot Nothing AndAlso hasil.DitemukanInternet Then
            If hasil.Nama <> "" Then txtNama.Text = hasil.Nama
            If hasil.Provinsi <> "" Then txtProvinsi.Text = hasil.Provinsi
            If hasil.Kota <> "" Then txtKota.Text = hasil.Kota
            If hasil.Grid <> "" Then txtGrid.Text = hasil.Grid
            SetStatus("Ditemukan: " & callsign & " → " & hasil.Nama & "  [" & hasil.Sumber & "]")
            ' Saves whatever txtGrid now holds after RapikanGrid, which is the grid just written
            ' from the DX result.
            If hasil.Grid <> "" Then SimpanGridKeCallbook(callsign)
            Exit Function
        End If

        If ditemukanLokal Then Exit Function

        If salah IsNot Nothing Then
            SetStatus("Tidak ditemukan " & callsign & " (internet: " & salah & ")")
        Else
            SetStatus("Callsign " & callsign & " tidak ditemukan di QRZ / HamQTH / Callsook.")
        End If
    End Function

    ' Isi/perbarui grid callbook lokal dengan hasil "Cari" agar ditemukan ulang
    ' secara offline ke depan
    Private Sub SimpanGridKeCallbook(ByVal callsign As String)
        ' Stores only the grid, passing empty name, province and city. An empty normalised grid
        ' writes nothing, and write errors are swallowed, so saving a QSO never fails because of
        ' the callbook.
        Dim grid As String = Database.RapikanGrid(txtGrid.Text)
        If grid = "" Then Exit Sub
        Try
            Database.SimpanHasilCariKeCallbook(callsign, "", "", "", grid)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' On a hit, name and province are always overwritten, even with empty values, while city and
    ''' grid change only when those columns exist and are not NULL. The status line is set on both
    ''' outcomes, and callers may replace it.
    ''' </summary>
    Private Function CariDiCallbookLokal(ByVal callsign As String) As Boolean
        Dim data = Database.CariCallbook(callsign)
        If data IsNot Nothing Then
            txtNama.Text = Convert.ToString(data("Nama"))
            txtProvinsi.Text = Convert.ToString(data("Provinsi"))
            If data.Table.Columns.Contains("Kota") AndAlso Not data.IsNull("Kota") Then
                txtKota.Text = Convert.ToString(data("Kota"))
            End If
            If data.Table.Columns.Contains("Grid") AndAlso Not data.IsNull("Grid") Then
                txtGrid.Text = Convert.ToString(data("Grid"))
            End If
            SetStatus("Ditemukan di Callbook lokal: " & Convert.ToString(data("Nama")))
            Return True
        Else
            SetStatus("Callsign " & callsign & " tidak ditemukan di Callbook lokal.")
            Return False
        End If
    End Function

    Private Sub btnCallbook_Click(sender As Object, e As EventArgs)
        Using dlg As New Form2()
            IkonSyrenix.Pasang(dlg)
            dlg.ShowDialog(Me)
        End Using
    End Sub

    ' ============ Mode Offline (paksa) ============
    Private Sub chkModeOffline_CheckedChanged(sender As Object, e As EventArgs)
        ' Forced offline stops the periodic check so it cannot replace the "Offline (paksa)"
        ' label. Unchecking restarts the timer and checks at once instead of waiting 15 seconds.
        If chkModeOffline.Checked Then
            timerKoneksi.Stop()
            lblKoneksi.Text = "● Offline (paksa)"
            lblKoneksi.ForeColor = Color.FromArgb(230, 126, 34)
        Else
            timerKoneksi.Start()
            PeriksaKoneksi(Nothing, Nothing)
        End If
    End Sub

    ' ============ Pengecek koneksi Internet (periodik, non-blocking) ============
    Private Async Sub PeriksaKoneksi(sender As Object, e As EventArgs)
        ' GetIsNetworkAvailable only reports whether some network interface is up, not whether any
        ' lookup service answers, so "Online" does not promise that a DX lookup will succeed. The
        ' label update after the await runs back on the UI thread.
        Dim online As Boolean = Await Task.Run(New Func(Of Boolean)(AddressOf System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable))
        If online Then
            lblKoneksi.Text = "● Online"
            lblKoneksi.ForeColor = Color.FromArgb(39, 174, 96)
        Else
            lblKoneksi.Text = "● Offline"
            lblKoneksi.ForeColor = Color.FromArgb(231, 76, 60)
        End If
    End Sub

    Private Sub InputEnter_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ' Suppressing the key stops Enter from reaching the control, so there is no beep,
            ' before the Log button logic runs.
            e.SuppressKeyPress = True
            btnLogQSO_Click(sender, EventArgs.Empty)
        End If
    End Sub

    Private Sub btnLogQSO_Click(sender As Object, e As EventArgs)
        If kegiatanId = -1 Then
            MessageBox.Show("Belum ada kegiatan aktif. Pilih kegiatan dulu lewat tombol ""Ganti Kegiatan"".", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' Validates the activity and the callsign, then either updates the QSO being edited, with
        ' no duplicate check, or adds a new one after a duplicate check. Both paths save the grid
        ' to the callbook, reload the list and counters and clear the form. On a database error
        ' the message box appears and the form keeps its values for another try.
        If String.IsNullOrWhiteSpace(txtCallsign.Text) Then
            MessageBox.Show("Callsign wajib diisi.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtCallsign.Focus()
            Exit Sub
        End If

        Dim callsign As String = txtCallsign.Text.Trim().ToUpper()

        ' Jika user belum mengubah waktu, setel ke waktu saat ini (UTC)
        If idSedangDiedit = -1 AndAlso Not waktuManual Then SetWaktuSekarang()

        ' Dates are stored as yyyy-MM-dd text and times as HH:mm:ss text. The export, import and
        ' QSL code in this class strips them to digits, so 07:05:30 becomes 070530.
        Dim tanggalStr As String = dtpTanggal.Value.ToString("yyyy-MM-dd")

        ' ---------- MODE EDIT: perbarui QSO yang sudah ada ----------
        ' (Cek duplikat dilewati saat mengedit; user sudah melihat info riwayat)
        If idSedangDiedit <> -1 Then
            ' Update log utama
            Try
                ' The update writes every field, including band and mode, under the original Id
                ' and activity. The edited row keeps its place in the activity even if its
                ' callsign changes.
                Database.UpdateQSO(idSedangDiedit, callsign, cboBand.Text, txtFreq.Text.Trim(),
                                  cboMode.Text, tanggalStr, dtpWaktu.Value.ToString("HH:mm:ss"),
                                  txtRSTSent.Text.Trim(), txtRSTRcvd.Text.Trim(),
                                  txtNama.Text.Trim(), txtProvinsi.Text.Trim(), txtCatatan.Text.Trim(),
                                  txtKota.Text.Trim().ToUpper(), Database.RapikanGrid(txtGrid.Text))
                SimpanGridKeCallbook(callsign)
                MuatDaftarLog()
                PerbaruiStatistik()
                BersihkanForm()
                SetStatus("QSO berhasil diperbarui.")
            Catch ex As Exception
                MessageBox.Show("Gagal memperbarui QSO: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            Exit Sub
        End If

        ' ---------- MODE TAMBAH: cek duplikat sebelum simpan ----------
        Dim duplikat = Database.CekDuplikatQSO(kegiatanId, callsign, cboBand.Text, cboMode.Text, tanggalStr)
        ' The duplicate check matches activity, callsign, band, mode and date but not the time, so
        ' two contacts hours apart on the same day, band and mode also ask for confirmation. Yes
        ' saves anyway.
        If duplikat IsNot Nothing Then
            Dim jamDupe As String = Convert.ToString(duplikat("WaktuUTC"))
            Dim pesan As String = "QSO dengan " & callsign & " di band " & cboBand.Text &
                                 " mode " & cboMode.Text & " pada tanggal " & tanggalStr &
                                 " SUDAH dicatat sebelumnya (jam " & jamDupe & " UTC) di kegiatan ini." & vbCrLf & vbCrLf &
                                 "Tetap simpan ini sebagai QSO baru (duplikat)?"
            Dim jawab = MessageBox.Show(pesan, "QSO Duplikat Terdeteksi",
                                        MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If jawab = DialogResult.No Then
                SetStatus("Penyimpanan dibatalkan (duplikat).")
                Exit Sub
            End If
        End If

        ' ---------- Simpan QSO baru (mode tambah) ----------
        Try
            ' The callsign is trimmed and upper-cased exactly as in the duplicate check. City is
            ' upper-cased and the grid goes through RapikanGrid before storage.
            Database.TambahQSO(kegiatanId, txtCallsign.Text.Trim().ToUpper(), cboBand.Text, txtFreq.Text.Trim(),
                              cboMode.Text, dtpTanggal.Value.ToString("yyyy-MM-dd"),
                              dtpWaktu.Value.ToString("HH:mm:ss"), txtRSTSent.Text.Trim(),
                              txtRSTRcvd.Text.Trim(), txtNama.Text.Trim(),
                              txtProvinsi.Text.Trim(), txtCatatan.Text.Trim(),
                              txtKota.Text.Trim().ToUpper(), Database.RapikanGrid(txtGrid.Text))
            SimpanGridKeCallbook(callsign)
            MuatDaftarLog()
            PerbaruiStatistik()
            BersihkanForm()
            SetStatus("QSO berhasil disimpan.")
        Catch ex As Exception
            MessageBox.Show("Gagal menyimpan QSO: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnHapusSemua_Click(sender As Object, e As EventArgs)
        If kegiatanId = -1 Then Exit Sub
        ' Only Yes proceeds. The delete is limited to kegiatanId, and the list and counters reload
        ' afterwards.
        Dim jawab = MessageBox.Show("Yakin mau hapus SEMUA data QSO pada kegiatan """ & kegiatanNama & """? (QSO di kegiatan lain tidak akan terpengaruh.) Tindakan ini tidak bisa dibatalkan.", "Konfirmasi", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
        If jawab <> DialogResult.Yes Then Exit Sub

        Database.HapusSemuaQSO(kegiatanId)
        MuatDaftarLog()
        PerbaruiStatistik()
        SetStatus("Semua data QSO pada kegiatan ini telah dihapus.")
    End Sub

    Private Sub HapusQsoTerpilih(sender As Object, e As EventArgs)
        If dgvLog.SelectedRows.Count = 0 Then Exit Sub
        ' The Id is read before the question, so the deleted row is the one selected when the menu
        ' opened. The right-click handler makes that the row under the mouse.
        Dim id As Integer = Convert.ToInt32(dgvLog.SelectedRows(0).Cells("Id").Value)
        Dim jawab = MessageBox.Show("Hapus QSO ini?", "Konfirmasi", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If jawab <> DialogResult.Yes Then Exit Sub

        Database.HapusQSO(id)
        MuatDaftarLog()
        PerbaruiStatistik()
        SetStatus("QSO dihapus.")
    End Sub

    Private Sub btnExportAdif_Click(sender As Object, e As EventArgs)
        If kegiatanId = -1 Then Exit Sub

        ' Empty search, band and mode mean every QSO of the activity is exported, whatever the
        ' grid is currently filtering.
        Dim dt As DataTable = Database.AmbilSemuaQSO(kegiatanId, "", "", "")
        If dt.Rows.Count = 0 Then
            MessageBox.Show("Belum ada data QSO untuk diekspor pada kegiatan ini.", "Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Using dlg As New SaveFileDialog()
            dlg.Filter = "ADIF File (*.adi)|*.adi|Semua File (*.*)|*.*"
            ' The suggested name is the station callsign cut to A-Z and 0-9, or SYRENIX if nothing
            ' is left, plus today's UTC date. Example: "ab-1cd" gives AB1CD_yyyy-MM-dd.adi.
            Dim callBersih As String = System.Text.RegularExpressions.Regex.Replace(kegiatanCallsignStasiun.ToUpper(), "[^A-Z0-9]", "")
            If callBersih = "" Then callBersih = "SYRENIX"
            dlg.FileName = callBersih & "_" & Date.UtcNow.ToString("yyyy-MM-dd") & ".adi"

            If dlg.ShowDialog() = DialogResult.OK Then
                Try
                    Dim jumlah = TulisAdif(dt, dlg.FileName)
                    SetStatus(jumlah & " QSO berhasil diekspor.")
                    MessageBox.Show(jumlah & " QSO berhasil diekspor ke:" & vbCrLf & dlg.FileName, "Export Berhasil", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show("Gagal export ADIF: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        End Using
    End Sub

    Private Function TulisAdif(dt As DataTable, namaFile As String) As Integer
        ' Header ADIF (gaya WSJT-X): komentar judul, hak cipta, identitas logbook
        Dim sb As New System.Text.StringBuilder()
        Dim utc As Date = Date.UtcNow

        ' Writes a free-text header ended by <EOH>, then one record per QSO sorted by date and
        ' time, each field as <NAME:length>value and each record ended by <EOR>. Returns the
        ' number of records written. Text before <EOH> is not parsed as fields, which is also how
        ' BacaFileAdif treats it.
        sb.Append("ADIF Export from SYRENIX Logger" & vbCrLf)
        sb.Append("Copyright (c) " & utc.Year.ToString() & vbCrLf)
        sb.Append("----------------------------------" & vbCrLf)
        sb.Append("Logbook Name      : " & kegiatanNama & vbCrLf)
        sb.Append("Station Callsign  : " & kegiatanCallsignStasiun & vbCrLf)
        sb.Append("Operator Callsign : " & kegiatanCallsignOperator & vbCrLf)
        sb.Append("Grid              : " & kegiatanGrid & vbCrLf)
        sb.Append("ADIF Created on   : " & utc.ToString("M/d/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "  " & utc.ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " UTC" & vbCrLf)
        sb.Append("<EOH>" & vbCrLf & vbCrLf)

        ' Susun QSO diurutkan berdasarkan tanggal & waktu
        Dim dv As New DataView(dt)
        If dt.Columns.Contains("TanggalUTC") AndAlso dt.Columns.Contains("WaktuUTC") Then
            ' A text sort is enough because yyyy-MM-dd and HH:mm:ss are fixed-width. If either
            ' column is missing, rows stay in query order.
            dv.Sort = "TanggalUTC ASC, WaktuUTC ASC"
        End If

        Dim jumlahQso As Integer = 0
        For Each view As DataRowView In dv
            Dim r As DataRow = view.Row
            ' Date and time are reduced to digits, giving yyyyMMdd and HHmmss. DateTime or
            ' TimeSpan columns are formatted directly below instead.
            Dim tgl As String = HanyaAngka(Kolom(r, "TanggalUTC"))
            Dim waktu As String = HanyaAngka(Kolom(r, "WaktuUTC"))

            ' Jika kolom bertipe DateTime, paksa format yyyyMMdd dan HHmmss
            If dt.Columns.Contains("TanggalUTC") AndAlso TypeOf r("TanggalUTC") Is Date Then
                tgl = CDate(r("TanggalUTC")).ToString("yyyyMMdd")
            End If
            If dt.Columns.Contains("WaktuUTC") AndAlso TypeOf r("WaktuUTC") Is Date Then
                waktu = CDate(r("WaktuUTC")).ToString("HHmmss")
            ElseIf dt.Columns.Contains("WaktuUTC") AndAlso TypeOf r("WaktuUTC") Is TimeSpan Then
                Dim ts As TimeSpan = CType(r("WaktuUTC"), TimeSpan)
                waktu = ts.Hours.ToString("00") & ts.Minutes.ToString("00") & ts.Seconds.ToString("00")
            End If

            If tgl.Length > 8 Then tgl = tgl.Substring(0, 8)
            ' A 4-digit time gets 00 seconds and longer digit strings are cut. Example: "07:05"
            ' gives "0705", which becomes "070500", and a date longer than 8 digits keeps only its
            ' first 8.
            If waktu.Length = 4 Then waktu &= "00"
            If waktu.Length > 6 Then waktu = waktu.Substring(0, 6)

            sb.Append("  ")
            ' Urutan tag mengikuti gaya WSJT-X
            sb.Append(FieldAdif("QSO_DATE", tgl))
            sb.Append(FieldAdif("TIME_ON", waktu))
            ' TIME_OFF repeats TIME_ON because only one time is stored per QSO.
            sb.Append(FieldAdif("TIME_OFF", waktu))
            sb.Append(FieldAdif("CALL", Kolom(r, "Callsign").ToUpper()))
            sb.Append(FieldAdif("FREQ", Kolom(r, "Freq")))
            ' Band is written lower-case (20m), and mode, callsign and station fields upper-case.
            sb.Append(FieldAdif("BAND", Kolom(r, "Band").ToLower()))
            sb.Append(FieldAdif("MODE", Kolom(r, "Mode").ToUpper()))
            sb.Append(FieldAdif("RST_SENT", Kolom(r, "RSTSent")))
            sb.Append(FieldAdif("RST_RCVD", Kolom(r, "RSTRcvd")))
            ' Info stasiun (tetap + ekstra)
            sb.Append(FieldAdif("STATION_CALLSIGN", kegiatanCallsignStasiun.ToUpper()))
            sb.Append(FieldAdif("OPERATOR", kegiatanCallsignOperator.ToUpper()))
            sb.Append(FieldAdif("MY_GRIDSQUARE", kegiatanGrid.ToUpper()))
            sb.Append(FieldAdif("GRIDSQUARE", Kolom(r, "Grid")))
            sb.Append(FieldAdif("NAME", Kolom(r, "Nama")))
            ' QTH carries only the city. On import, a QTH without a comma becomes the city again,
            ' with the province left empty.
            sb.Append(FieldAdif("QTH", Kolom(r, "Kota")))
            sb.Append("<EOR>" & vbCrLf & vbCrLf)
            jumlahQso += 1
        Next

        ' Tulis tanpa BOM agar kompatibel
        File.WriteAllText(namaFile, sb.ToString(), New System.Text.UTF8Encoding(False))
        Return jumlahQso
    End Function

    Private Function FieldAdif(nama As String, isi As String) As String
        ' Builds one field with its length counted in UTF-8 bytes of the trimmed value, so a
        ' reader that skips by the declared length lands right after the value. Example: ("BAND",
        ' "20m") gives "<BAND:3>20m ", and a 4-letter name with one accented letter declares 5. An
        ' empty or Nothing value still writes the tag, with length 0.
        Dim nilai As String = If(isi, "").Trim()
        ' Panjang byte UTF-8 (ADIF menghitung panjang dalam byte)
        Dim panjangByte As Integer = System.Text.Encoding.UTF8.GetByteCount(nilai)
        Return "<" & nama & ":" & panjangByte.ToString() & ">" & nilai & " "
    End Function

    Private Function Kolom(r As DataRow, nama As String) As String
        ' Returns "" for a missing column or DBNull, otherwise the trimmed text. The export and
        ' mapping code can then run on tables without optional columns such as Kota or Grid.
        If Not r.Table.Columns.Contains(nama) OrElse r.IsNull(nama) Then Return ""
        Return Convert.ToString(r(nama)).Trim()
    End Function

    Private Function HanyaAngka(s As String) As String
        ' Example: "07:05:30" gives "070530". Regex.Replace throws on Nothing, and every caller
        ' here passes the output of Kolom, which is never Nothing.
        Return System.Text.RegularExpressions.Regex.Replace(s, "[^0-9]", "")
    End Function

    ' ================== REKAP LOG & PETA KONTAK QSO ==================

    ' Membuka Rekap Log ("rekap") atau Peta QSO ("peta") untuk kegiatan aktif.
    Private Sub BukaRekapPeta(halaman As String)
        ' Only the exact string "rekap" opens the summary. Every other value, including "peta",
        ' goes to the map branch.
        If kegiatanId = -1 Then
            MessageBox.Show("Belum ada kegiatan aktif.", "Rekap / Peta", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' --- Rekap Log ---
        If halaman = "rekap" Then
            Try
                Using dlg As New FormRekap(kegiatanId, kegiatanNama, kegiatanCallsignStasiun, kegiatanCallsignOperator)
                    dlg.ShowDialog(Me)
                End Using
            Catch ex As Exception
                MessageBox.Show("Gagal membuka Rekap Log: " & ex.Message, "Rekap Log", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
            Exit Sub
        End If

        ' --- Peta ---
        Try
            Cursor = Cursors.WaitCursor

            ' Cari koordinat dari Callbook (isi otomatis jika data grid belum lengkap)
            Dim ambilKoordinat As Func(Of String, DataRow) =
                Function(cs) Database.CariCallbook(cs)

            ' PetaGeo receives the callbook lookup as a delegate, so callbook queries run inside
            ' these two calls. An exception from any of them is caught below and reported as a map
            ' failure.
            Dim qsoList As List(Of QsoPeta) = PetaGeo.DariTabel(Database.AmbilSemuaQSO(kegiatanId, "", "", ""), ambilKoordinat)
            Dim gridStasiun As String = PetaGeo.GridStasiun(kegiatanGrid, kegiatanCallsignStasiun, kegiatanCallsignOperator, ambilKoordinat)

            Using dlg As New FormPeta(qsoList, kegiatanNama, kegiatanCallsignStasiun, gridStasiun, "SYRENIX Logger V2.2")
                ' The wait cursor is reset before the modal map opens so the map is not shown with
                ' an hourglass, and Finally resets it again on errors.
                Cursor = Cursors.Default
                dlg.ShowDialog(Me)
            End Using
        Catch ex As Exception
            MessageBox.Show("Gagal membuka Peta QSO: " & ex.Message, "Peta QSO", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ' Membuka panduan penggunaan. Prioritas: file panduan lokal di folder aplikasi
    ' (kalau ada) -> kalau tidak ada, buka halaman panduan online.
    Private Sub BukaPanduan()
        Dim target As String = URL_PANDUAN
        Dim dir As String = Application.StartupPath
        Dim n As Integer = 0
        ' Looks for the HTML guide, then the PDF, in the startup folder and up to three parents,
        ' four folders in all. The first file found ends the search, otherwise the online address
        ' is kept.
        Do While Not String.IsNullOrEmpty(dir)
            Dim kandidat() As String = {"Panduan_SYRENIX_Logger.html", "Panduan_SYRENIX_Logger.pdf"}
            For Each x In kandidat
                Dim p As String = IO.Path.Combine(dir, x)
                If IO.File.Exists(p) Then
                    target = p
                    Exit For
                End If
            Next
            ' target changes only when a file was found, so comparing it with URL_PANDUAN tells
            ' the loop whether to stop climbing.
            If target <> URL_PANDUAN Then Exit Do
            Dim parent = IO.Directory.GetParent(dir)
            If parent Is Nothing Then Exit Do
            dir = parent.FullName
            n += 1
            If n > 3 Then Exit Do
        Loop

        Try
            ' Process.Start is handed either a file path or a web address. Any failure to open it
            ' ends in the message box rather than an unhandled error.
            Process.Start(target)
            SetStatus("Panduan dibuka: " & target)
        Catch ex As Exception
            MessageBox.Show("Tidak bisa membuka panduan: " & ex.Message, "Panduan", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' F1 di mana saja pada form -> buka panduan
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' ProcessCmdKey sees the key before the focused control, so F1 works from any input, and
        ' returning True marks it handled. A combination such as Shift+F1 does not equal Keys.F1
        ' and passes through.
        If keyData = Keys.F1 Then
            BukaPanduan()
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ' Membuka form Kirim QSL ke aplikasi QSLku (transfer data QSO).
    Private Sub BukaKirimQslku()
        If kegiatanId = -1 Then Exit Sub

        ' Kumpulkan seluruh QSO kegiatan ini, urut dari yang pertama -> terakhir
        Dim daftar As New List(Of QsoKirim)
        ' Sends the whole activity in date and time order. The selected row is passed separately
        ' as the starting point, as a new QsoKirim built from the same row, not the instance in
        ' the list.
        Dim dt = Database.AmbilSemuaQSO(kegiatanId, "", "", "")
        Dim dv As New DataView(dt)
        If dt.Columns.Contains("TanggalUTC") AndAlso dt.Columns.Contains("WaktuUTC") Then
            dv.Sort = "TanggalUTC ASC, WaktuUTC ASC"
        End If
        For Each drv As DataRowView In dv
            daftar.Add(QsoKirimDariBaris(drv.Row))
        Next

        ' QSO terpilih di grid -> posisi awal kursor pada menu QSLku
        Dim terpilih As QsoKirim = Nothing
        If dgvLog.SelectedRows.Count > 0 Then
            ' DataBoundItem is a DataRowView because the grid is bound to a DataTable. TryCast
            ' leaves the starting point empty for any other case.
            Dim drv = TryCast(dgvLog.SelectedRows(0).DataBoundItem, DataRowView)
            If drv IsNot Nothing Then terpilih = QsoKirimDariBaris(drv.Row)
        End If

        Using dlg As New FrmKirimQslku(daftar, terpilih, kegiatanId, kegiatanCallsignStasiun.ToUpper())
            IkonSyrenix.Pasang(dlg)
            dlg.ShowDialog(Me)
        End Using
    End Sub

    ' Petakan satu baris QSO grid ke struktur data kirim ke QSLku.
    Private Function QsoKirimDariBaris(r As DataRow) As QsoKirim
        Dim q As New QsoKirim()
        ' Every field goes through Kolom, so missing columns become empty strings. Callsign, band
        ' and mode are upper-cased.
        q.KeCall = Kolom(r, "Callsign").ToUpper()
        q.Band = Kolom(r, "Band").ToUpper()
        q.Mode = Kolom(r, "Mode").ToUpper()
        q.RstSent = Kolom(r, "RSTSent")
        q.RstRcvd = Kolom(r, "RSTRcvd")
        q.Nama = Kolom(r, "Nama")
        ' Strukturkan tanggal -> yyyy-MM-dd agar konsisten di menu QSLku
        Dim tgl As String = HanyaAngka(Kolom(r, "TanggalUTC"))
        If r.Table.Columns.Contains("TanggalUTC") AndAlso TypeOf r("TanggalUTC") Is Date Then
            tgl = CDate(r("TanggalUTC")).ToString("yyyyMMdd")
        End If
        ' Eight or more digits are rebuilt as yyyy-MM-dd from the first eight, and fewer digits
        ' leave the stored text as it is.
        q.Tanggal = If(tgl.Length < 8, Kolom(r, "TanggalUTC"),
                       tgl.Substring(0, 4) & "-" & tgl.Substring(4, 2) & "-" & tgl.Substring(6, 2))
        ' Strukturkan jam -> HH:mm agar konsisten di menu QSLku
        Dim waktu As String = HanyaAngka(Kolom(r, "WaktuUTC"))
        If r.Table.Columns.Contains("WaktuUTC") AndAlso TypeOf r("WaktuUTC") Is Date Then
            waktu = CDate(r("WaktuUTC")).ToString("HHmm")
        End If
        ' Time keeps hours and minutes only: "07:05:30" gives "070530", then "07:05". Fewer than
        ' four digits leave the stored text.
        q.Jam = If(waktu.Length >= 4, waktu.Substring(0, 2) & ":" & waktu.Substring(2, 2), Kolom(r, "WaktuUTC"))
        Return q
    End Function

    ' Membuka form QSL Card untuk QSO kegiatan ini.
    Private Sub BukaKartuQsl()
        If kegiatanId = -1 Then Exit Sub
        Try
            ' Nama operator untuk kop kartu (dari callbook stasiun, kalau ada)
            Dim opNama As String = ""
            Try
                ' The card header's operator name comes from the callbook entry of the operator
                ' callsign, or of the station callsign when no operator is set. A failed lookup
                ' leaves it empty without stopping the dialog.
                Dim op = Database.CariCallbook(If(kegiatanCallsignOperator <> "", kegiatanCallsignOperator, kegiatanCallsignStasiun))
                If op IsNot Nothing Then opNama = Kolom(op, "Nama")
            Catch
            End Try

            ' Seluruh QSO kegiatan ini (urut per tanggal/waktu)
            Dim daftar As New List(Of DataKartuQsl)
            Dim dt = Database.AmbilSemuaQSO(kegiatanId, "", "", "")
            Dim dv As New DataView(dt)
            If dt.Columns.Contains("TanggalUTC") AndAlso dt.Columns.Contains("WaktuUTC") Then
                dv.Sort = "TanggalUTC ASC, WaktuUTC ASC"
            End If
            ' Every card shares the same operator name and activity fields. Only the contact
            ' fields differ from card to card.
            For Each drv As DataRowView In dv
                daftar.Add(KartuDariBaris(drv.Row, opNama))
            Next

            ' QSO yang dipilih di grid -> kartu yang tampil pertama
            Dim terpilih As DataKartuQsl = Nothing
            If dgvLog.SelectedRows.Count > 0 Then
                Dim drv = TryCast(dgvLog.SelectedRows(0).DataBoundItem, DataRowView)
                If drv IsNot Nothing Then terpilih = KartuDariBaris(drv.Row, opNama)
            End If

            Using dlg As New FrmKartuQsl(daftar, terpilih, kegiatanCallsignStasiun, kegiatanNama)
                IkonSyrenix.Pasang(dlg)
                dlg.ShowDialog(Me)
            End Using
        Catch ex As Exception
            MessageBox.Show("Gagal membuka QSL Card: " & ex.Message, "QSL Card", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' Petakan satu baris QSO grid ke data kartu QSL (tanggal/jam & RST terstruktur).
    Private Function KartuDariBaris(r As DataRow, opNama As String) As DataKartuQsl
        ' Only RSTSent goes on the card (Rst). The date becomes yyyy-MM-dd, and the time becomes
        ' HH:mm:ss with six digits, HH:mm with four or five, or stays raw otherwise. Example:
        ' "07:05" gives "0705" and then "07:05".
        Dim k As New DataKartuQsl()
        k.StasiunCall = kegiatanCallsignStasiun.ToUpper()
        k.OpCall = kegiatanCallsignOperator.ToUpper()
        k.OpNama = opNama
        k.Kegiatan = kegiatanNama
        k.KeCall = Kolom(r, "Callsign").ToUpper()
        k.Nama = Kolom(r, "Nama")
        k.Band = Kolom(r, "Band").ToUpper()
        k.Freq = Kolom(r, "Freq")
        k.Mode = Kolom(r, "Mode").ToUpper()
        k.Rst = Kolom(r, "RSTSent")
        k.Remarks = Kolom(r, "Catatan")
        ' Tanggal -> yyyy-MM-dd, jam -> HH:mm:ss (untuk ditampilkan di kartu)
        Dim tgl As String = HanyaAngka(Kolom(r, "TanggalUTC"))
        If r.Table.Columns.Contains("TanggalUTC") AndAlso TypeOf r("TanggalUTC") Is Date Then
            tgl = CDate(r("TanggalUTC")).ToString("yyyyMMdd")
        End If
        ' Kartu QSL -> pakai yyyy-MM-dd
        k.Tanggal = If(tgl.Length < 8, Kolom(r, "TanggalUTC"),
                       tgl.Substring(0, 4) & "-" & tgl.Substring(4, 2) & "-" & tgl.Substring(6, 2))
        Dim jam As String = HanyaAngka(Kolom(r, "WaktuUTC"))
        If r.Table.Columns.Contains("WaktuUTC") AndAlso TypeOf r("WaktuUTC") Is Date Then
            jam = CDate(r("WaktuUTC")).ToString("HHmmss")
        End If
        ' Kartu -> jam HH:mm:ss
        If jam.Length >= 6 Then
            k.Jam = jam.Substring(0, 2) & ":" & jam.Substring(2, 2) & ":" & jam.Substring(4, 2)
        ElseIf jam.Length >= 4 Then
            k.Jam = jam.Substring(0, 2) & ":" & jam.Substring(2, 2)
        Else
            k.Jam = Kolom(r, "WaktuUTC")
        End If
        Return k
    End Function

    ' Export Cabrillo: tampilkan dialog setelan khusus Cabrillo (Kategori, Exchange,
    ' Nama, dst), lalu simpan ke file.
    Private Sub btnExportCabrillo_Click(sender As Object, e As EventArgs)
        ' cabrilloSetelan lives as long as the form, so the settings dialog reopens with the last
        ' entries. CONTEST is filled with the upper-cased activity name only while it is empty.
        ' Cancelling the settings dialog ends the export before the save dialog appears.
        If kegiatanId = -1 Then Exit Sub

        Dim dt As DataTable = Database.AmbilSemuaQSO(kegiatanId, "", "", "")
        If dt.Rows.Count = 0 Then
            MessageBox.Show("Belum ada data QSO untuk diekspor pada kegiatan ini.", "Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Isi otomatis CONTEST dengan nama kegiatan kalau belum diisi
        If String.IsNullOrEmpty(cabrilloSetelan.Contest) Then cabrilloSetelan.Contest = kegiatanNama.ToUpper()

        ' Tampilkan dialog pengisi setelan khusus Cabrillo
        Using dlg As New FormCabrillo(cabrilloSetelan)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
        End Using

        Using dlg As New SaveFileDialog()
            dlg.Filter = "Cabrillo File (*.log)|*.log|Cabrillo File (*.cbr)|*.cbr|Semua File (*.*)|*.*"
            Dim callBersih As String = System.Text.RegularExpressions.Regex.Replace(kegiatanCallsignStasiun.ToUpper(), "[^A-Z0-9]", "")
            If callBersih = "" Then callBersih = "SYRENIX"
            dlg.FileName = callBersih & "_" & Date.UtcNow.ToString("yyyy-MM-dd") & ".log"

            If dlg.ShowDialog() = DialogResult.OK Then
                Try
                    Dim jumlah = TulisCabrillo(dt, dlg.FileName, cabrilloSetelan)
                    SetStatus(jumlah & " QSO berhasil diekspor ke Cabrillo.")
                    MessageBox.Show(jumlah & " QSO berhasil diekspor ke:" & vbCrLf & dlg.FileName, "Export Cabrillo Berhasil", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show("Gagal export Cabrillo: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        End Using
    End Sub

    Private Function TulisCabrillo(dt As DataTable, namaFile As String, st As SetelanCabrillo) As Integer
        ' Writes a Cabrillo 3.0 log: header tags from the activity and the settings, then one QSO:
        ' line per contact in date and time order, then END-OF-LOG:. Each line holds frequency,
        ' mode code, date, HHmm time, own call, sent RST and exchange, worked call, received RST
        ' and exchange, padded so the columns line up. Returns the number of contacts.
        Dim sb As New System.Text.StringBuilder()

        ' Callsign huruf besar
        Dim myCall As String = kegiatanCallsignStasiun.Trim().ToUpper()

        ' --- HEADER CABRILLO (WSJT-X style) ---
        sb.Append("START-OF-LOG: 3.0" & vbCrLf)
        sb.Append("CREATED-BY: SYRENIX Logger V2.2" & vbCrLf)
        sb.Append("CONTEST: " & st.Contest.Trim().ToUpper() & vbCrLf)
        sb.Append("CALLSIGN: " & myCall & vbCrLf)
        ' GRID-LOCATOR is written only when the activity has a grid. NAME, ADDRESS and EMAIL below
        ' are also left out when empty.
        If kegiatanGrid.Trim() <> "" Then sb.Append("GRID-LOCATOR: " & kegiatanGrid.Trim().ToUpper() & vbCrLf)
        sb.Append("CATEGORY-OPERATOR: " & st.KategoriOperator & vbCrLf)
        sb.Append("CATEGORY-ASSISTED: NON-ASSISTED" & vbCrLf)
        sb.Append("CATEGORY-BAND: " & st.KategoriBand & vbCrLf)
        sb.Append("CATEGORY-MODE: " & st.KategoriMode & vbCrLf)
        sb.Append("CATEGORY-POWER: " & st.KategoriPower & vbCrLf)
        sb.Append("CATEGORY-STATION: FIXED" & vbCrLf)
        sb.Append("CATEGORY-TRANSMITTER: ONE" & vbCrLf)
        sb.Append("CLAIMED-SCORE: 0" & vbCrLf)
        sb.Append("OPERATORS: " & kegiatanCallsignOperator.Trim().ToUpper() & vbCrLf)
        If st.Nama.Trim() <> "" Then sb.Append("NAME: " & st.Nama.Trim() & vbCrLf)
        If st.Alamat.Trim() <> "" Then sb.Append("ADDRESS: " & st.Alamat.Trim() & vbCrLf)
        If st.Email.Trim() <> "" Then sb.Append("EMAIL: " & st.Email.Trim() & vbCrLf)
        sb.Append("SOAPBOX: Log dibuat dengan SYRENIX Logger V2.2 by YB0ABC" & vbCrLf)

        ' --- QSO ---
        Dim dv As New DataView(dt)
        If dt.Columns.Contains("TanggalUTC") AndAlso dt.Columns.Contains("WaktuUTC") Then
            dv.Sort = "TanggalUTC ASC, WaktuUTC ASC"
        End If

        Dim jumlahQso As Integer = 0
        For Each drv As DataRowView In dv
            Dim r As DataRow = drv.Row
            ' The counter goes up before it is used, so serial-number exchanges start at 001 and
            ' follow the sorted order: the tenth line sends 010.
            jumlahQso += 1

            Dim tgl As String = HanyaAngka(Kolom(r, "TanggalUTC"))
            Dim jam As String = HanyaAngka(Kolom(r, "WaktuUTC"))
            If dt.Columns.Contains("TanggalUTC") AndAlso TypeOf r("TanggalUTC") Is Date Then
                tgl = CDate(r("TanggalUTC")).ToString("yyyyMMdd")
            End If
            If dt.Columns.Contains("WaktuUTC") AndAlso TypeOf r("WaktuUTC") Is Date Then
                jam = CDate(r("WaktuUTC")).ToString("HHmmss")
            End If
            If tgl.Length >= 8 Then tgl = tgl.Substring(0, 4) & "-" & tgl.Substring(4, 2) & "-" & tgl.Substring(6, 2)
            ' Example: "07:05:30" gives "070530" and keeps the first four digits, "0705". PadRight
            ' only matters for values shorter than four digits.
            jam = jam.PadRight(4, "0"c).Substring(0, 4)  ' Jadikan HHmm

            ' Exchange dikirim (nomor urut / kode tetap) dan diterima
            Dim exchKirim As String
            ' With serial numbering the fixed exchange text is ignored. Otherwise every line sends
            ' the same upper-cased code.
            If st.ExchKirimNomorUrut Then
                exchKirim = jumlahQso.ToString("000")
            Else
                exchKirim = st.ExchKirim.Trim().ToUpper()
            End If
            Dim exchTerima As String = ""
            ' ExchTerimaDari 1 takes the received exchange from the province column and 2 from the
            ' notes column. Any other value leaves it empty, and the line ends after the received
            ' RST.
            Select Case st.ExchTerimaDari
                Case 1 : exchTerima = Kolom(r, "Provinsi").ToUpper()
                Case 2 : exchTerima = Kolom(r, "Catatan").ToUpper()
            End Select

            ' Hilangkan spasi di exchange agar tetap satu kolom
            exchKirim = exchKirim.Replace(" ", "")
            exchTerima = exchTerima.Replace(" ", "")

            Dim rstS As String = Kolom(r, "RSTSent")
            Dim rstR As String = Kolom(r, "RSTRcvd")
            ' An empty RST becomes 59 in both directions, so the RST columns are never missing
            ' from a line.
            If rstS = "" Then rstS = "59"
            If rstR = "" Then rstR = "59"

            ' Baris QSO (Cabrillo v3): sejajar kolom standar
            Dim qsoLine As New System.Text.StringBuilder("QSO: ")
            ' Frekuensi (kHz, rata kanan 5 digit)
            qsoLine.Append(FrekCabrillo(Kolom(r, "Freq"), Kolom(r, "Band")).PadLeft(5))
            ' Mode
            qsoLine.Append(" " & ModeCabrillo(Kolom(r, "Mode")))
            ' Tanggal UTC
            qsoLine.Append(" " & tgl)
            ' Jam UTC
            qsoLine.Append(" " & jam)
            ' Callsign stasiun dikirim
            qsoLine.Append(" " & myCall.PadRight(13))
            ' RST dikirim
            qsoLine.Append(" " & rstS.PadLeft(3))
            ' Exchange dikirim (nomor urut/kode yang kita beri)
            If exchKirim <> "" Then
                ' An empty sent exchange is left out entirely, and the columns that follow start 7
                ' characters further left.
                qsoLine.Append(" " & exchKirim.PadRight(6))
            End If
            ' Callsign stasiun yang diterima
            qsoLine.Append(" " & Kolom(r, "Callsign").ToUpper().PadRight(13))
            ' RST diterima
            qsoLine.Append(" " & rstR.PadLeft(3))
            ' Exchange diterima
            If exchTerima <> "" Then
                qsoLine.Append(" " & exchTerima)
            End If

            ' TrimEnd removes the padding left after the last column when the received exchange is
            ' empty.
            sb.Append(qsoLine.ToString().TrimEnd() & vbCrLf)
        Next

        sb.Append("END-OF-LOG:" & vbCrLf)
        File.WriteAllText(namaFile, sb.ToString(), New System.Text.UTF8Encoding(False))
        Return jumlahQso
    End Function

    Private Function FrekCabrillo(freq As String, band As String) As String
        ' Konversi MHz ke kHz untuk Cabrillo
        Dim mhz As Decimal
        ' Below 30 MHz the frequency is written in whole kHz, with CLng using banker's rounding:
        ' "14.074" gives 14074 and "7.0475" gives 7048. From 30 to under 54 MHz it writes 50,
        ' under 148 gives 144, and under 450 gives 432. Text that does not parse, zero, or 450 MHz
        ' and above falls to the band table below, e.g. 20M gives 14000, and an unknown band gives
        ' 0.
        If Decimal.TryParse(freq.Replace(",", "."), Globalization.NumberStyles.Number,
                           Globalization.CultureInfo.InvariantCulture, mhz) AndAlso mhz > 0 Then
            ' HF < 30 MHz dalam kHz; VHF/UHF memakai kode band (50, 144, 432)
            If mhz < 30 Then Return CLng(mhz * 1000).ToString()
            If mhz < 54 Then Return "50"
            If mhz < 148 Then Return "144"
            If mhz < 450 Then Return "432"
        End If

        ' Kalau freq tak lengkap, pakai band standar
        Select Case band.ToUpper()
            Case "160M" : Return "1800"
            Case "80M" : Return "3500"
            Case "40M" : Return "7000"
            Case "30M" : Return "10100"
            Case "20M" : Return "14000"
            Case "17M" : Return "18068"
            Case "15M" : Return "21000"
            Case "12M" : Return "24890"
            Case "10M" : Return "28000"
            Case "6M" : Return "50"
            Case "2M" : Return "144"
            Case "70CM" : Return "432"
            Case Else : Return "0"
        End Select
    End Function

    Private Function ModeCabrillo(mode As String) As String
        ' CW stays CW, SSB, AM, FM, LSB and USB become PH, RTTY becomes RY, and everything else,
        ' including FT8, FT4 and PSK31, is reported as digital (DG).
        Select Case mode.ToUpper()
            Case "CW" : Return "CW"
            Case "SSB", "AM", "FM", "LSB", "USB" : Return "PH"
            Case "RTTY" : Return "RY"
            Case Else : Return "DG"   ' Digital (termasuk FT8, FT4, PSK31, dll)
        End Select
    End Function

    ' ================== IMPORT ADIF ==================
    Private Sub btnImportAdif_Click(sender As Object, e As EventArgs)
        If kegiatanId = -1 Then
            MessageBox.Show("Belum ada kegiatan aktif.", "Import ADIF", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim namaFile As String
        Using dlg As New OpenFileDialog()
            dlg.Title = "Pilih file ADIF untuk di-import ke kegiatan " & kegiatanNama
            dlg.Filter = "ADIF File (*.adi;*.adif)|*.adi;*.adif|Semua File (*.*)|*.*"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            namaFile = dlg.FileName
        End Using

        ' Baca & parse file (encoding biasanya UTF-8 atau ASCII/ADIF klasik)
        Dim listFull As List(Of Dictionary(Of String, String))
        Try
            ' Runs in stages: pick a file, parse every record, collect keys of QSOs already in the
            ' activity, convert and filter the records, confirm with a summary, fill gaps from the
            ' local callbook, then insert one by one. The file is read as bytes, not text, because
            ' ADIF field lengths count bytes.
            listFull = BacaFileAdif(IO.File.ReadAllBytes(namaFile))
        Catch ex As Exception
            MessageBox.Show("Gagal membaca file ADIF: " & ex.Message, "Import ADIF", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        ' An empty result means no <EOR> was found after the header, whatever else the file
        ' contains.
        If listFull.Count = 0 Then
            MessageBox.Show("Tidak ada QSO di file ini (tidak ditemukan tag <EOR>).", "Import ADIF", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Ambil indeks QSO yang sudah ada di kegiatan ini untuk cek duplikat
        ' Kunci duplikat: Callsign | Tanggal | Waktu(4 digit pertama HHmm) | Band | Mode
        Dim existingKey As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Keys for stored QSOs are built from the same stored text formats the import produces
        ' (yyyy-MM-dd, HH:mm:ss), so both sides reduce to the same digits.
        For Each r As DataRow In Database.AmbilSemuaQSO(kegiatanId, "", "", "").Rows
            existingKey.Add(KunciImportAdif(Convert.ToString(r("Callsign")), Convert.ToString(r("TanggalUTC")),
                                            Convert.ToString(r("WaktuUTC")), Convert.ToString(r("Band")),
                                            Convert.ToString(r("Mode"))))
        Next

        ' Konversi tiap record ke struktur yang dipahami form input
        Dim recordBaru As New List(Of Dictionary(Of String, String))
        Dim lewatDuplikat As Integer = 0
        Dim lewatTidakLengkap As Integer = 0
        For Each rec In listFull
            Dim qso = UbahAdifKeQso(rec)
            If qso Is Nothing Then
                lewatTidakLengkap += 1
                Continue For
            End If

            ' Band disamakan dengan format form (huruf besar, mis. "20M")
            qso("band") = qso("band").ToUpper()

            Dim kunci As String = KunciImportAdif(qso("call"), qso("tanggal"), qso("waktu"), qso("band"), qso("mode"))
            ' HashSet.Add returns False when the key is already present, which covers QSOs already
            ' in the activity and records repeated earlier in the same file. Accepted keys are
            ' added here, so a second copy inside the file is skipped too.
            If Not existingKey.Add(kunci) Then
                lewatDuplikat += 1
                Continue For
            End If
            recordBaru.Add(qso)
        Next

        ' Konfirmasi sebelum impor besar-besaran
        Dim ringkasan As String = "File: " & IO.Path.GetFileName(namaFile) & vbCrLf &
                                  "QSO di file: " & listFull.Count & vbCrLf &
                                  "Sudah ada di kegiatan ini (dilewati): " & lewatDuplikat & vbCrLf &
                                  If(lewatTidakLengkap > 0, "Tidak lengkap / tanpa callsign atau tanggal (dilewati): " & lewatTidakLengkap & vbCrLf, "") &
                                  vbCrLf & "QSO baru yang akan di-import: " & recordBaru.Count
        ' When nothing is new, the summary is shown as information only and no confirmation is
        ' asked.
        If recordBaru.Count = 0 Then
            MessageBox.Show(ringkasan, "Import ADIF", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        If MessageBox.Show(ringkasan & vbCrLf & vbCrLf & "Import ke kegiatan """ & kegiatanNama & """?",
                           "Import ADIF", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Exit Sub
        End If

        ' Lengkapi data dari Callbook lokal bila ada
        ' - Kosong -> isi dari Callbook
        ' - Ada tapi beda -> tetap pakai data dari file
        Cursor = Cursors.WaitCursor
        Dim jumlah As Integer = 0
        ' Cache pencarian Callbook per callsign dasar agar tidak lookup berulang
        Dim cbCache As New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)

        Try
            For Each qso In recordBaru
                ' The callbook is consulted only when at least one of name, city, grid or province
                ' is empty, and only the empty ones are filled. Values from the file are never
                ' replaced.
                If qso("nama") = "" OrElse qso("kota") = "" OrElse qso("grid") = "" OrElse qso("provinsi") = "" Then
                    ' Callsign dasar (tanpa suffix/prefix, segmen terpanjang)
                    Dim csDasar As String = qso("call").Split("/"c).OrderByDescending(Function(p) p.Length).First()
                    ' The cache also stores Nothing for misses and failed lookups, so each base
                    ' callsign is queried at most once per import. The base callsign is the
                    ' longest "/"-separated part, and on equal lengths the first wins because
                    ' OrderByDescending keeps the original order.
                    If Not cbCache.ContainsKey(csDasar) Then
                        Dim hasilCari As DataRow = Nothing
                        Try
                            hasilCari = Database.CariCallbook(csDasar)
                        Catch
                        End Try
                        cbCache(csDasar) = hasilCari
                    End If
                    Dim cb = cbCache(csDasar)
                    If cb IsNot Nothing Then
                        If qso("nama") = "" Then qso("nama") = Kolom(cb, "Nama")
                        If qso("provinsi") = "" Then qso("provinsi") = Kolom(cb, "Provinsi")
                        If qso("kota") = "" Then qso("kota") = Kolom(cb, "Kota")
                        If qso("grid") = "" Then qso("grid") = Kolom(cb, "Grid").ToUpper()
                    End If
                End If

                ' Records are inserted one at a time with no surrounding transaction, so after a
                ' failure the QSOs already inserted stay in the activity.
                Database.TambahQSO(kegiatanId, qso("call"), qso("band"), qso("freq"),
                                   qso("mode"), qso("tanggal"), qso("waktu"),
                                   qso("rsts"), qso("rstr"), qso("nama"), qso("provinsi"),
                                   qso("catatan"), qso("kota"), qso("grid"))
                jumlah += 1
            Next
        Catch ex As Exception
            ' jumlah + 1 is the position among the new records after skips, not the record's
            ' position in the file.
            MessageBox.Show("Import berhenti di QSO ke-" & (jumlah + 1) & ": " & ex.Message, "Import ADIF", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor = Cursors.Default
        End Try

        MuatDaftarLog()
        PerbaruiStatistik()

        ' The list and counters are reloaded above whether or not the loop finished. The success
        ' message appears only when at least one QSO went in.
        If jumlah > 0 Then
            SetStatus(jumlah & " QSO berhasil di-import ke kegiatan """ & kegiatanNama & """ (" & lewatDuplikat & " sudah ada, dilewati).")
            MessageBox.Show(jumlah & " QSO berhasil di-import ke kegiatan """ & kegiatanNama & """.", "Import ADIF", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ' Kunci mirip WSJT-X duplicate check: callsign (huruf besar), tanggal (yyyyMMdd),
    ' waktu (4 digit pertama HHmm), band (lowercase), mode (uppercase).
    Private Function KunciImportAdif(cs As String, tanggal As String, waktu As String, band As String, mode As String) As String
        ' Keeps only the digits of date and time and the first four time digits, so a stored
        ' "07:05:30" and an imported "07:05:00" both give 0705 and count as the same QSO. Callsign
        ' and mode are upper-cased and band lower-cased, so "20M" and "20m" match, and Nothing
        ' counts as empty. Example key: "ABC|yyyyMMdd|0705|20m|FT8".
        Dim dateStr As String = New String((If(tanggal, "")).Where(Function(c) Char.IsDigit(c)).ToArray()) ' hanya angka
        Dim timeStr As String = New String((If(waktu, "")).Where(Function(c) Char.IsDigit(c)).ToArray())
        If timeStr.Length > 4 Then timeStr = timeStr.Substring(0, 4)
        Return (If(cs, "")).Trim().ToUpper() & "|" & dateStr & "|" & timeStr & "|" &
               (If(band, "")).Trim().ToLower() & "|" & (If(mode, "")).Trim().ToUpper()
    End Function

    ' Membaca file ADIF sebagai daftar record. Menghormati panjang field tiap tag
    ' agar tag/bidang ADIF dengan karakter khusus tidak menggeser parsing.
    Private Function BacaFileAdif(data As Byte()) As List(Of Dictionary(Of String, String))
        ' Scans the raw bytes for tags, starting just after <EOH> or at the start when there is
        ' none, and stores each field under its upper-cased name, with exactly the declared number
        ' of bytes as its value. <EOR> closes a record. Example: "<CALL:3>ABC<BAND:3>20m<EOR>"
        ' yields one record {CALL: ABC, BAND: 20m}. Text between fields is skipped, and a record
        ' still open at the end of the file is not returned.
        Dim hasil As New List(Of Dictionary(Of String, String))
        Dim pos As Integer = 0

        ' Lewati bagian header sebelum <EOH>
        Dim teks As String = System.Text.Encoding.ASCII.GetString(data)
        ' ASCII decoding turns each byte into exactly one character, so the character index of
        ' <EOH> equals its byte offset in data.
        Dim idxEoh As Integer = teks.IndexOf("<EOH>", StringComparison.OrdinalIgnoreCase)
        If idxEoh >= 0 Then pos = idxEoh + 5

        ' This encoder does not throw on invalid bytes and inserts U+FFFD instead, which the check
        ' further down uses to spot values that are not UTF-8.
        Dim enc As New System.Text.UTF8Encoding(False, False)
        Dim current As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Do While pos < data.Length
            ' Cari tag '<'
            Dim lt As Integer = Array.IndexOf(data, CByte(60), pos) ' 60 = '<'
            If lt < 0 Then Exit Do
            ' Baca sampai '>'
            Dim gt As Integer = Array.IndexOf(data, CByte(62), lt + 1) ' 62 = '>'
            If gt < 0 Then Exit Do

            Dim isiTag As String = System.Text.Encoding.ASCII.GetString(data, lt + 1, gt - lt - 1).Trim()
            pos = gt + 1

            ' A tag with a type indicator such as <QSO_DATE:8:D> splits into three parts. Only the
            ' name and the length are used.
            Dim parts() As String = isiTag.Split(":"c)
            Dim nama As String = parts(0).Trim().ToUpper()

            If nama = "EOR" Then
                If current.Count > 0 Then hasil.Add(current)
                current = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Continue Do
            ElseIf nama = "EOH" Then
                ' A header tag found inside the data drops the fields collected so far for the
                ' current record.
                current.Clear()
                Continue Do
            End If

            If parts.Length < 2 Then Continue Do
            Dim len As Integer
            ' A field whose length is missing, non-numeric, zero or negative is skipped without
            ' reading a value, and scanning continues at the next "<".
            If Not Integer.TryParse(parts(1).Trim(), len) OrElse len <= 0 Then Continue Do

            ' A declared length that runs past the end of the file is clamped to the bytes left,
            ' so a cut-off last field is read short instead of throwing.
            len = Math.Min(len, data.Length - pos)
            Dim nilai As String = enc.GetString(data, pos, len)
            If nilai.Contains(ChrW(&HFFFD)) Then
                ' Code page 28591 is ISO-8859-1, where every byte decodes to one character, so a
                ' value that is not valid UTF-8 is still read in full.
                nilai = System.Text.Encoding.GetEncoding(28591).GetString(data, pos, len)
            End If
            current(nama) = nilai.Trim()
            pos += len
        Loop

        Return hasil
    End Function

    ' Konversi satu record ADIF ke struktur data import (dictionary string)
    Private Function UbahAdifKeQso(a As Dictionary(Of String, String)) As Dictionary(Of String, String)
        ' Turns one parsed record into the lower-case keys the import uses. g returns "" for
        ' absent tags, so every key is always set. A record without CALL, or with fewer than eight
        ' date digits, returns Nothing and is counted as incomplete.
        Dim g = Function(t As String) As String
                    Return If(a.ContainsKey(t), a(t), "")
                End Function
        Dim qso As New Dictionary(Of String, String)
        qso("call") = g("CALL").ToUpper().Replace(" ", "")

        Dim tgl As String = New String(g("QSO_DATE").Where(Function(c) Char.IsDigit(c)).ToArray())
        If qso("call") = "" OrElse tgl.Length < 8 Then Return Nothing
        qso("tanggal") = tgl.Substring(0, 4) & "-" & tgl.Substring(4, 2) & "-" & tgl.Substring(6, 2)

        Dim w As String = New String(g("TIME_ON").Where(Function(c) Char.IsDigit(c)).ToArray())
        ' TIME_ON examples: "705" is padded left to "0705", then right to "070500", giving
        ' "07:05:00". "123456" stays "12:34:56", and a missing time becomes "00:00:00".
        If w.Length < 4 Then w = w.PadLeft(4, "0"c)
        w = w.PadRight(6, "0"c).Substring(0, 6)
        qso("waktu") = w.Substring(0, 2) & ":" & w.Substring(2, 2) & ":" & w.Substring(4, 2)

        ' Frekuensi & band
        qso("freq") = RapikanFreqAdif(g("FREQ"))
        qso("freqrx") = RapikanFreqAdif(g("FREQ_RX"))
        Dim band As String = g("BAND").Trim().ToLower()
        ' Without BAND, the band is derived from FREQ, e.g. "14.074" gives "20m". A frequency
        ' outside BandDariFreq's table leaves the band empty.
        If band = "" Then band = BandDariFreq(qso("freq"))
        qso("band") = band

        ' Mode (untuk digital, submode sering jadi info sebenarnya)
        Dim mode As String = g("MODE").Trim().ToUpper()
        Dim subMode As String = g("SUBMODE").Trim().ToUpper()
        ' Some modes are stored as MODE MFSK or PSK with the actual mode in SUBMODE, so the
        ' submode is taken when present. USB and LSB become SSB to match the form's mode list, and
        ' other modes pass through unchanged.
        If (mode = "MFSK" OrElse mode = "PSK") AndAlso subMode <> "" Then mode = subMode
        If mode = "USB" OrElse mode = "LSB" Then mode = "SSB"
        qso("mode") = mode
        qso("prop") = g("PROP_MODE")
        qso("sat") = g("SAT_NAME")

        ' RST & nomor kontes (exchange) - simpan mentah saja
        qso("rsts") = g("RST_SENT")
        qso("rstr") = g("RST_RCVD")
        qso("stx") = If(g("STX_STRING") <> "", g("STX_STRING"), g("STX"))
        qso("srx") = If(g("SRX_STRING") <> "", g("SRX_STRING"), g("SRX"))

        ' Grid - huruf besar, 6 karakter maksimal
        Dim grid As String = g("GRIDSQUARE").Trim().ToUpper()
        ' The grid is cut to six characters, matching the MaxLength of the grid box in the form.
        If grid.Length > 6 Then grid = grid.Substring(0, 6)
        qso("grid") = grid

        qso("nama") = g("NAME")

        Dim kotaProv As String = g("QTH")
        qso("kota") = ""
        qso("provinsi") = ""
        ' QTH is split at its first comma into city and province, and without a comma the whole
        ' text is the city. Example: "CityA, ProvB" gives city "CityA" and province "ProvB". STATE
        ' fills the province only when QTH gave none.
        If kotaProv.Contains(",") Then
            qso("kota") = kotaProv.Substring(0, kotaProv.IndexOf(","c)).Trim()
            qso("provinsi") = kotaProv.Substring(kotaProv.IndexOf(","c) + 1).Trim()
        Else
            qso("kota") = kotaProv.Trim()
        End If
        If qso("provinsi") = "" Then qso("provinsi") = g("STATE")

        Dim cat As String = g("COMMENT")
        ' COMMENT wins over NOTES when both are present.
        If cat = "" Then cat = g("NOTES")
        qso("catatan") = cat

        Return qso
    End Function

    Private Function RapikanFreqAdif(f As String) As String
        Dim mhz As Double
        ' Normalises to at least three and at most six decimals using invariant culture: "14"
        ' becomes "14.000", "7.0475" stays "7.0475", and "14,07412" becomes "14.07412". Text that
        ' does not parse, or is not positive, is returned trimmed and otherwise unchanged.
        If Double.TryParse((If(f, "")).Trim().Replace(",", "."), Globalization.NumberStyles.Float,
                          Globalization.CultureInfo.InvariantCulture, mhz) AndAlso mhz > 0 Then
            Return mhz.ToString("0.000###", Globalization.CultureInfo.InvariantCulture)
        End If
        Return If(f, "").Trim()
    End Function

    Private Function BandDariFreq(f As String) As String
        Dim mhz As Double
        ' Looks the frequency up in an inclusive MHz table that covers more bands than the form's
        ' list (60m, 23cm, 13cm, 3cm) and returns lower-case names. The caller upper-cases them,
        ' so such a band is stored even though the combo cannot select it. Text that is not an
        ' invariant-culture number, or a frequency between bands such as 15.0, gives "".
        If Not Double.TryParse(f, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, mhz) Then Return ""
        Dim rentang(,) As Object = {
            {1.8, 2.0, "160m"}, {3.5, 4.0, "80m"}, {5.0, 5.5, "60m"}, {7.0, 7.3, "40m"},
            {10.1, 10.15, "30m"}, {14.0, 14.35, "20m"}, {18.068, 18.168, "17m"},
            {21.0, 21.45, "15m"}, {24.89, 24.99, "12m"}, {28.0, 29.7, "10m"},
            {50.0, 54.0, "6m"}, {144.0, 148.0, "2m"}, {420.0, 450.0, "70cm"},
            {1240.0, 1300.0, "23cm"}, {2300.0, 2450.0, "13cm"}, {10000.0, 10500.0, "3cm"}
        }
        For i = 0 To rentang.GetLength(0) - 1
            If mhz >= CDbl(rentang(i, 0)) AndAlso mhz <= CDbl(rentang(i, 1)) Then Return CStr(rentang(i, 2))
        Next
        Return ""
    End Function

    ' ============ Kontrol radio CAT real-time ============
    Private Function SusunRadio() As Panel
        ' Builds the 46 px radio strip: status dot, radio name, status text, an LCD-style
        ' frequency and mode display, and the right-anchored connect and settings buttons.
        ' TampilkanStatusRadio, PutuskanRadio and the receive methods update these labels later.
        Dim panel As New Panel() With {.Dock = DockStyle.Top, .Height = 46, .Width = LEBAR_AWAL, .BackColor = Color.White}

        lblRadioDot.Text = "●"
        lblRadioDot.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        lblRadioDot.ForeColor = Color.Silver
        lblRadioDot.AutoSize = True
        lblRadioDot.Left = 10
        lblRadioDot.Top = 11
        panel.Controls.Add(lblRadioDot)

        lblRadioNama.Text = pengaturanRadio.NamaRadio.ToUpper()
        lblRadioNama.Font = New Font("Consolas", 10, FontStyle.Bold)
        lblRadioNama.ForeColor = warnaTeksGelap
        lblRadioNama.AutoSize = False
        lblRadioNama.AutoEllipsis = True
        lblRadioNama.Width = 192
        lblRadioNama.Height = 19
        lblRadioNama.Left = 32
        lblRadioNama.Top = 5
        panel.Controls.Add(lblRadioNama)

        lblRadioStatus.Text = "Belum terhubung"
        lblRadioStatus.Font = New Font("Segoe UI", 8)
        lblRadioStatus.ForeColor = Color.Gray
        lblRadioStatus.AutoSize = False
        lblRadioStatus.AutoEllipsis = True
        lblRadioStatus.Left = 33
        lblRadioStatus.Top = 24
        lblRadioStatus.Width = 190
        lblRadioStatus.Height = 16
        panel.Controls.Add(lblRadioStatus)

        ' "Panel" frekuensi gaya LCD (area gelap bertulisan terang seperti LCD radio amatir)
        Dim lcdBox As New Panel() With {
            .Left = 230, .Top = 5, .Width = 300, .Height = 36,
            .BackColor = warnaTeksGelap
        }
        panel.Controls.Add(lcdBox)

        ' Placeholder shown whenever no frequency is known. PutuskanRadio puts it back on
        ' disconnect.
        lblLcdFreq.Text = "--.---.---"
        lblLcdFreq.Font = New Font("Consolas", 17, FontStyle.Bold)
        lblLcdFreq.ForeColor = Color.FromArgb(120, 200, 255)
        lblLcdFreq.AutoSize = False
        lblLcdFreq.TextAlign = ContentAlignment.MiddleRight
        lblLcdFreq.Left = 4
        lblLcdFreq.Top = 0
        lblLcdFreq.Width = 172
        lblLcdFreq.Height = 36
        lcdBox.Controls.Add(lblLcdFreq)

        Dim lblMhz As New Label() With {.Text = "MHz", .Font = New Font("Segoe UI", 8), .ForeColor = warnaTombolHover, .AutoSize = True, .Left = 178, .Top = 16}
        lcdBox.Controls.Add(lblMhz)

        ' Kotak mode "TFT" (background terang seperti screen display radio)
        lblLcdMode.Text = "---"
        lblLcdMode.Font = New Font("Consolas", 9, FontStyle.Bold)
        lblLcdMode.ForeColor = warnaTeksGelap
        lblLcdMode.BackColor = warnaTombolHover
        lblLcdMode.AutoSize = False
        lblLcdMode.TextAlign = ContentAlignment.MiddleCenter
        lblLcdMode.Left = 226
        lblLcdMode.Top = 9
        lblLcdMode.Width = 64
        lblLcdMode.Height = 18
        lcdBox.Controls.Add(lblLcdMode)

        ' Tombol pengaturan (⚙) dan Hubungkan/Putuskan diletakkan paling kanan
        btnRadioSetting.Text = "⚙"
        btnRadioSetting.Width = 34
        btnRadioSetting.Height = 30
        ' From the 1000 px starting width the settings button sits at 954 and the connect button
        ' at 788, and both follow the right edge afterwards.
        btnRadioSetting.Left = LEBAR_AWAL - 12 - btnRadioSetting.Width
        btnRadioSetting.Top = 8
        btnRadioSetting.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnRadioSetting.TabStop = False
        GayaTombol(btnRadioSetting)
        panel.Controls.Add(btnRadioSetting)
        AddHandler btnRadioSetting.Click, Sub() BukaPengaturanRadio()
        tip.SetToolTip(btnRadioSetting, "Pengaturan radio: jenis radio, COM port, baud rate")

        btnRadio.Text = "🔌 Hubungkan Radio"
        btnRadio.Width = 160
        btnRadio.Height = 30
        btnRadio.Left = btnRadioSetting.Left - 6 - btnRadio.Width
        btnRadio.Top = 8
        btnRadio.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnRadio.TabStop = False
        GayaTombol(btnRadio)
        btnRadio.BackColor = warnaAksen
        btnRadio.ForeColor = Color.White
        btnRadio.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        panel.Controls.Add(btnRadio)
        AddHandler btnRadio.Click, AddressOf btnRadio_Click

        Dim pemisah As New Label() With {
            .Dock = DockStyle.Bottom,
            .Height = 1,
            .BackColor = warnaTombol
        }
        panel.Controls.Add(pemisah)

        Return panel
    End Function

    Private Sub btnRadio_Click(sender As Object, e As EventArgs)
        ' One button toggles by the port's actual state, so it stays correct even if the port
        ' closed by itself.
        If radio.Terbuka Then
            PutuskanRadio()
            SetStatus("Radio diputuskan.")
        Else
            HubungkanRadio(True)
        End If
    End Sub

    Private Function BukaPengaturanRadio() As Boolean
        Using dlg As New FormPengaturanRadio(pengaturanRadio)
            ' Returns True only on OK. After OK it renames the label and, if the port is open,
            ' closes and reopens it with tampilkanError True, so a bad new port shows a message.
            ' HubungkanRadio calls this when no port is set, so each of the two can call the
            ' other.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return False
        End Using
        lblRadioNama.Text = pengaturanRadio.NamaRadio.ToUpper()
        ' Terapkan langsung: kalau sedang tersambung, buka ulang dengan setelan baru
        ' supaya Baud/COM port yang baru segera dipakai (tanpa harus putuskan manual)
        If radio.Terbuka Then
            PutuskanRadio()
            HubungkanRadio(True)
        End If
        TampilkanStatusRadio()
        Return True
    End Function

    Private Sub HubungkanRadio(tampilkanError As Boolean)
        ' With no port configured, an automatic connect gives up quietly. A manual connect opens
        ' the settings and stops if the user cancels or still sets no port.
        If String.IsNullOrEmpty(pengaturanRadio.PortName) Then
            If Not tampilkanError Then Exit Sub
            If Not BukaPengaturanRadio() Then Exit Sub
            If String.IsNullOrEmpty(pengaturanRadio.PortName) Then Exit Sub
        End If

        Try
            ' A failed open leaves the poll timer stopped and the button unchanged. The error goes
            ' to the status bar, and to a message box when tampilkanError is True.
            radio.Buka(pengaturanRadio)
        Catch ex As Exception
            TampilkanStatusRadio()
            SetStatus("Gagal membuka " & pengaturanRadio.PortName & ": " & ex.Message)
            If tampilkanError Then
                MessageBox.Show("Gagal membuka " & pengaturanRadio.PortName & ":" & vbCrLf & ex.Message & vbCrLf & vbCrLf &
                                "Pastikan kabel CAT/CI-V terpasang, port COM benar, dan port tidak sedang dipakai aplikasi lain (mis. WSJT-X, Flrig, OmniRig).",
                                "Radio", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            Exit Sub
        End Try

        ' A fresh connection resets the tick count, the connect time used for the 2.5-second grace
        ' period, and the last diagnosis, so a problem seen earlier is reported again.
        pollCounter = 0
        waktuHubungRadio = Date.Now
        diagnosaTerakhir = ""
        ' Polls at the configured interval but never faster than 100 ms, e.g. a PollingMs of 50
        ' still polls every 100 ms.
        tmrRadio.Interval = Math.Max(100, pengaturanRadio.PollingMs)
        tmrRadio.Start()
        ' Langsung minta frekuensi pertama, tidak perlu tunggu timer
        radio.MintaFrekuensi()

        btnRadio.Text = "⏏ Putuskan Radio"
        btnRadio.BackColor = Color.FromArgb(230, 126, 34)
        btnRadio.FlatAppearance.BorderColor = Color.FromArgb(230, 126, 34)
        TampilkanStatusRadio()
        SetStatus("Radio: port " & pengaturanRadio.PortName & " dibuka, menunggu data dari radio...")
    End Sub

    Private Sub PutuskanRadio()
        ' Polling stops before the port closes. The button and LCD are reset, while the form's
        ' frequency and mode are left as they were.
        tmrRadio.Stop()
        radio.Tutup()
        btnRadio.Text = "🔌 Hubungkan Radio"
        btnRadio.BackColor = warnaAksen
        btnRadio.FlatAppearance.BorderColor = warnaAksen
        lblLcdFreq.Text = "--.---.---"
        lblLcdMode.Text = "---"
        TampilkanStatusRadio()
    End Sub

    Private Sub TampilkanStatusRadio()
        ' Runs on every poll tick and every received frequency. A closed port shows grey with the
        ' port name or a hint to set one, and an open port with an answer in the last 3 seconds
        ' shows green.
        If Not radio.Terbuka Then
            lblRadioDot.ForeColor = Color.Silver
            lblRadioStatus.ForeColor = Color.Gray
            If String.IsNullOrEmpty(pengaturanRadio.PortName) Then
                lblRadioStatus.Text = "Belum terhubung (atur port di ⚙)"
            Else
                lblRadioStatus.Text = "Belum terhubung · " & pengaturanRadio.PortName
            End If
        Else
            Dim selisihResp As Double = (Date.Now - radio.TerakhirRespon).TotalSeconds

            ' Otherwise the status turns orange. For 2.5 seconds after opening it only says
            ' "menghubungkan", and after that it picks one diagnosis.
            If selisihResp < 3 Then
                ' Radio menjawab dalam 3 detik terakhir: terhubung, sehat
                lblRadioDot.ForeColor = Color.FromArgb(39, 174, 96)
                lblRadioStatus.ForeColor = Color.FromArgb(39, 174, 96)
                lblRadioStatus.Text = "Terhubung · " & pengaturanRadio.PortName & " · " & pengaturanRadio.BaudRate
            Else
                ' Belum ada jawaban radio (atau sudah beberapa detik sunyi): diagnosa
                lblRadioDot.ForeColor = Color.FromArgb(230, 126, 34)
                lblRadioStatus.ForeColor = Color.FromArgb(230, 126, 34)

                ' Beri waktu ~2.5 detik setelah port dibuka sebelum menampilkan diagnosa
                If (Date.Now - waktuHubungRadio).TotalSeconds < 2.5 Then
                    lblRadioStatus.Text = pengaturanRadio.PortName & ": menghubungkan..."
                    Exit Sub
                End If

                Dim batas As Double = 5
                Dim statusRingkas As String
                Dim diagnosa As String
                Dim infoTeknis As String = " [TX " & radio.JumlahByteKirim & " / RX " & radio.JumlahByte & " byte]"
                ' Diagnoses are checked in this order: write error, a reply from another CI-V
                ' address, a rejected command in the last 5 seconds, an echo only, unrecognised
                ' bytes, then a no-data hint for the configured protocol. The first match wins.
                If radio.ErrorTerakhir <> "" Then
                    ' Port COM tidak bisa ditulisi -> umumnya DTR/RTS konflik dengan
                    ' adapter, atau kabel bermasalah.
                    statusRingkas = "Gagal kirim"
                    diagnosa = "Radio: gagal menulis ke " & pengaturanRadio.PortName & ": " & radio.ErrorTerakhir &
                               ". Coba ubah centang DTR/RTS di ⚙, atau cabut-colok kabel."
                ElseIf radio.AlamatLainTerlihat <> 0 Then
                    ' Radio aktif tapi dengan alamat berbeda dari yang kita tulis
                    statusRingkas = "Radio di alamat " & radio.AlamatLainTerlihat.ToString("X2") & "?"
                    ' Addresses are shown as two hexadecimal digits, e.g. a value of 10 shows as
                    ' "0A".
                    diagnosa = "Radio: terdeteksi perangkat CI-V dengan alamat " & radio.AlamatLainTerlihat.ToString("X2") & ", tapi di ⚙ tertulis " & pengaturanRadio.AlamatRadio.ToString("X2") & ". Ubah Alamat Radio di ⚙."
                ElseIf (Date.Now - radio.TerakhirDitolak).TotalSeconds < batas Then
                    ' Radio membalas "?;" -> perintah ditolak (umumnya protokol salah).
                    statusRingkas = "Perintah ditolak"
                    diagnosa = "Radio: menjawab ""?;"" (perintah ditolak). Kemungkinan jenis radio yang dipilih di ⚙ tidak sesuai dengan radio yang tersambung."
                ElseIf (Date.Now - radio.TerakhirEcho).TotalSeconds < batas Then
                    ' Echo terbaca = kabel OK, tapi radio tidak menjawab
                    statusRingkas = "Kabel OK, radio diam"
                    diagnosa = "Radio: kabel CI-V tersambung (echo terbaca), tapi radio tidak menjawab. Cek di menu radio: CI-V Address = " & pengaturanRadio.AlamatRadio.ToString("X2") & " dan CI-V Baud = " & pengaturanRadio.BaudRate & " (atau Auto), radio menyala."
                ElseIf (Date.Now - radio.TerakhirByte).TotalSeconds < batas Then
                    ' Ada data masuk tapi tidak dikenali = baud rate atau protokol salah.
                    statusRingkas = "Data tak terbaca"
                    diagnosa = "Radio: ada data masuk di " & pengaturanRadio.PortName & " tapi tidak dikenali. Kemungkinan baud rate tidak sama dengan menu radio, atau jenis radio di ⚙ salah."
                ElseIf pengaturanRadio.Protokol = ProtokolRadio.Yaesu747 Then
                    statusRingkas = "Tidak ada data"
                    diagnosa = "Radio: FT-80C/FT-747GX tidak menjawab di " & pengaturanRadio.PortName & ". Cek: kabel USB-TTL 5V (bukan RS232) ke colokan CAT DIN 6-pin, pin 1 ke GND, pin 2 ke RXD, pin 3 ke TXD (kalau belum jalan, tukar RXD/TXD), resistor 5,6k dari pin 2 ke GND, baud 4800 stop bit 2."
                ElseIf pengaturanRadio.Protokol = ProtokolRadio.IcomCiv Then
                    statusRingkas = "Tidak ada data"
                    diagnosa = "Radio: tidak ada data sama sekali dari " & pengaturanRadio.PortName & ". Cek kabel ke jack REMOTE (CI-V), pastikan port COM benar, lalu coba centang DTR dan RTS di ⚙."
                Else
                    statusRingkas = "Tidak ada data"
                    diagnosa = "Radio: tidak ada jawaban dari " & pengaturanRadio.PortName & ". Cek: baud rate sama dengan menu CAT RATE di radio, RTS dicentang bila menu CAT RTS = ON, dan port COM benar (radio USB sering punya 2 port, coba yang lain)."
                End If

                ' The byte counters are added so the tooltip and status bar show whether anything
                ' was sent or received at all.
                diagnosa &= infoTeknis
                lblRadioStatus.Text = pengaturanRadio.PortName & ": " & statusRingkas
                ' Diagnosa lengkap tampil di tooltip
                tip.SetToolTip(lblRadioStatus, diagnosa)
                ' Diagnosa hanya tampil di status bar saat berubah, supaya tidak berisik
                If diagnosa <> diagnosaTerakhir Then
                    diagnosaTerakhir = diagnosa
                    SetStatus(diagnosa)
                End If
                Exit Sub
            End If
        End If

        ' Reached only in the closed and the healthy state. Clearing the memory lets the next
        ' problem be reported again, and the tooltip shows the plain status instead of an old
        ' diagnosis.
        diagnosaTerakhir = ""
        tip.SetToolTip(lblRadioStatus, lblRadioStatus.Text)
    End Sub

    Private Sub tmrRadio_Tick(sender As Object, e As EventArgs)
        ' A port that closed by itself is noticed here and disconnected cleanly, so the button and
        ' LCD return to the idle state.
        If Not radio.Terbuka Then
            PutuskanRadio()
            SetStatus("Koneksi radio terputus.")
            Exit Sub
        End If

        ' Baca data yang masuk, lalu minta frekuensi/mode secara bergantian
        radio.BacaManual()
        ' Pending data is read first, then one request goes out per tick: mode when the count Mod
        ' 4 is 1 (ticks 1, 5, 9 …) and frequency on the other three. With 200 ms polling, mode is
        ' asked every 800 ms.
        pollCounter += 1
        If pollCounter Mod 4 = 1 Then
            radio.MintaMode()
        Else
            radio.MintaFrekuensi()
        End If

        TampilkanStatusRadio()
    End Sub

    ' --- Event dari thread radio (background) -> ubah ke thread UI ---
    Private Sub Radio_FrekuensiDiterima(hz As Long)
        ' Runs on the radio's background thread. BeginInvoke queues TerimaFrekuensiRadio on the UI
        ' thread without waiting, and the checks plus the empty Catch cover the window being
        ' closed or its handle destroyed meanwhile.
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Exit Sub
        Try
            Me.BeginInvoke(New Action(Of Long)(AddressOf TerimaFrekuensiRadio), hz)
        Catch
        End Try
    End Sub

    Private Sub Radio_ModeDiterima(kode As Byte)
        ' Same marshalling as for frequency, queueing TerimaModeRadio with the raw mode code.
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Exit Sub
        Try
            Me.BeginInvoke(New Action(Of Byte)(AddressOf TerimaModeRadio), kode)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns False while a QSO is being edited, so a stored QSO is not rewritten from the radio.
    ''' It also returns False for 1.5 seconds after KirimFormKeRadio, so a reply showing the radio's
    ''' old setting does not overwrite what the user just chose.
    ''' </summary>
    Private Function BolehSinkronDariRadio() As Boolean
        ' Jangan timpa data saat edit atau tepat setelah form menulis ke radio
        If idSedangDiedit <> -1 OrElse Date.Now < abaikanRadioSampai Then Return False
        Return True
    End Function

    ''' <summary>
    ''' The LCD always shows the radio's frequency. The form changes only when syncing is allowed
    ''' and FREQ does not have focus. Example: 14074000 Hz writes "14.074" and selects 20M.
    ''' </summary>
    Private Sub TerimaFrekuensiRadio(hz As Long)
        lblLcdFreq.Text = FormatLcd(hz)
        TampilkanStatusRadio()
        If Not BolehSinkronDariRadio() Then Exit Sub
        ' Jangan timpa FREQ saat user sedang mengetik di kotak FREQ
        If txtFreq.Focused Then Exit Sub

        ' Both writes run under this flag, so the band change neither loads the table frequency
        ' (PerbaruiFrekuensiOtomatis exits) nor sends anything back to the radio.
        sedangIsiOtomatis = True
        Try
            Dim frekTeks As String = FormatMhz(hz)
            If txtFreq.Text <> frekTeks Then txtFreq.Text = frekTeks

            ' A frequency outside the band table, or a band missing from the combo, leaves the
            ' band selection unchanged.
            Dim bandRadio As String = BandDariFrekuensi(hz)
            If bandRadio <> "" AndAlso cboBand.Text <> bandRadio AndAlso cboBand.Items.Contains(bandRadio) Then
                cboBand.SelectedItem = bandRadio
            End If
        Finally
            sedangIsiOtomatis = False
        End Try
    End Sub

    Private Sub TerimaModeRadio(kode As Byte)
        ' The mode display always updates. The form follows only when ModeIkutRadio is on, syncing
        ' is allowed, and the mapped mode differs from the current one and exists in the combo.
        lblLcdMode.Text = RadioCat.NamaMode(kode)
        If Not pengaturanRadio.ModeIkutRadio Then Exit Sub
        If Not BolehSinkronDariRadio() Then Exit Sub

        ' Example: radio USB (code 1) while the form shows FT8 keeps FT8, and radio CW (code 3)
        ' selects CW. The selection runs under sedangIsiOtomatis so the frequency is not reset
        ' from the table.
        Dim modeForm As String = ModeFormDariRadio(kode, cboMode.Text)
        If modeForm = "" Then Exit Sub

        ' Hanya ubah kalau memang beda
        If cboMode.Text = modeForm Then Exit Sub

        ' Pastikan mode itu ada di combobox
        If Not cboMode.Items.Contains(modeForm) Then Exit Sub
        sedangIsiOtomatis = True
        Try
            cboMode.SelectedItem = modeForm
        Finally
            sedangIsiOtomatis = False
        End Try
    End Sub

    ' Saat form mengubah band/mode/freq, perbarui radio (kalau "Form mengatur
    ' Radio" dicentang dan ada perubahan dari pengisian pengguna, bukan dari radio)
    Private Sub KirimFormKeRadio(kirimMode As Boolean)
        ' Decides whether the form may write to the radio: the port must be open, the "form
        ' controls radio" setting on, the change not radio- or edit-driven, and no QSO being
        ' edited. Mode is sent only when kirimMode is True, that is after a band or mode change.
        ' The ignore window starts after sending, and the LCD shows the requested frequency at
        ' once.
        If Not radio.Terbuka Then Exit Sub
        If Not pengaturanRadio.FormAturRadio Then Exit Sub
        If sedangIsiOtomatis Then Exit Sub
        ' Saat edit, jangan ganggu radio
        If idSedangDiedit <> -1 Then Exit Sub

        ' HzDariTeks returns 0 for text that does not parse or is out of range, and nothing is
        ' sent.
        Dim hz As Long = HzDariTeks(txtFreq.Text)
        If hz <= 0 Then Exit Sub

        radio.SetFrekuensi(hz)

        If kirimMode Then
            ' A mode with no radio code, such as an unknown entry, returns -1, and only the
            ' frequency goes out.
            Dim kodeMode As Integer = KodeRadioDariMode(cboMode.Text, hz)
            If kodeMode >= 0 Then radio.SetMode(CByte(kodeMode))
        End If

        ' Abaikan baliknya dari radio selama 1.5 detik agar tidak tarik-menarik
        abaikanRadioSampai = Date.Now.AddMilliseconds(1500)
        lblLcdFreq.Text = FormatLcd(hz)
    End Sub

    ' Kode mode radio: 0 LSB, 1 USB, 2 AM, 3 CW, 4 RTTY, 5 FM, 6 WFM, 7 CW-R, 8 RTTY-R
    Private Function ModeFormDariRadio(kode As Byte, modeSekarang As String) As String
        ' Reverse of KodeRadioDariMode for the form's list. LSB and USB both become SSB, except
        ' that USB keeps FT8, FT4 or PSK31 when the form already shows one of them, since those
        ' are sent to the radio as USB. The reversed variants (codes 7 and 8) and code 6 fold into
        ' CW, RTTY and FM, and unknown codes give "" so the form is left alone.
        Select Case kode
            Case 0, 1
                ' USB: jaga agar tetap pakai FT8/FT4/PSK31 bila memang itu modenya
                If kode = 1 Then
                    If modeSekarang = "FT8" OrElse modeSekarang = "FT4" OrElse modeSekarang = "PSK31" Then
                        Return modeSekarang
                    End If
                End If
                Return "SSB"
            Case 2 : Return "AM"
            Case 3, 7 : Return "CW"
            Case 4, 8 : Return "RTTY"
            Case 5, 6 : Return "FM"
            Case Else
                Return ""
        End Select
    End Function

    Private Function KodeRadioDariMode(mode As String, hz As Long) As Integer
        ' SSB picks the sideband from the frequency: 7,130,000 Hz gives 0 (LSB) and 14,200,000 Hz
        ' gives 1 (USB). The digital modes always use 1.
        Select Case mode
            Case "SSB" : Return If(hz >= 10000000, 1, 0) ' USB di atas 10 MHz, LSB di bawahnya
            Case "FT8", "FT4", "PSK31" : Return 1
            Case "AM" : Return 2
            Case "CW" : Return 3
            Case "RTTY" : Return 4
            Case "FM" : Return 5
            Case Else : Return -1
        End Select
    End Function

    ''' <summary>
    ''' Converts Hz to MHz and checks inclusive band edges, e.g. 7,074,000 gives 7.074 and so 40M,
    ''' while 10,000,000 gives "". The upper-case names match the band combo's items.
    ''' </summary>
    Private Function BandDariFrekuensi(hz As Long) As String
        Dim mhz As Double = hz / 1000000
        If mhz >= 1.8 AndAlso mhz <= 2.0 Then Return "160M"
        If mhz >= 3.5 AndAlso mhz <= 4.0 Then Return "80M"
        If mhz >= 7.0 AndAlso mhz <= 7.3 Then Return "40M"
        If mhz >= 10.1 AndAlso mhz <= 10.15 Then Return "30M"
        If mhz >= 14.0 AndAlso mhz <= 14.35 Then Return "20M"
        If mhz >= 18.068 AndAlso mhz <= 18.168 Then Return "17M"
        If mhz >= 21.0 AndAlso mhz <= 21.45 Then Return "15M"
        If mhz >= 24.89 AndAlso mhz <= 24.99 Then Return "12M"
        If mhz >= 28.0 AndAlso mhz <= 29.7 Then Return "10M"
        If mhz >= 50 AndAlso mhz <= 54 Then Return "6M"
        If mhz >= 144 AndAlso mhz <= 148 Then Return "2M"
        If mhz >= 430 AndAlso mhz <= 440 Then Return "70CM"
        Return ""
    End Function

    ' Parse teks frekuensi (MHz) dari form ke Hz; 0 bila tidak valid
    Private Function HzDariTeks(teks As String) As Long
        ' "7,074" and "7.074" both give 7,074,000 Hz. Values must be above 0 and below 500 MHz,
        ' otherwise 0 means "do not send". Decimal keeps 14.074 exact, so it becomes exactly
        ' 14,074,000.
        Dim mhz As Decimal
        If Decimal.TryParse(teks.Trim().Replace(",", "."), Globalization.NumberStyles.Number,
                           Globalization.CultureInfo.InvariantCulture, mhz) AndAlso mhz > 0 AndAlso mhz < 500 Then
            Return CLng(mhz * 1000000D)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Detail below 1 kHz is rounded to three decimals, e.g. 14,074,400 gives "14.074". The LCD,
    ''' through FormatLcd, shows full Hz while FREQ keeps kHz precision.
    ''' </summary>
    Private Function FormatMhz(hz As Long) As String
        ' 3 desimal, mis. 14194000 -> "14.194"
        Return (CDec(hz) / 1000000D).ToString("0.000", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Splits Hz into MHz, kHz and Hz groups, with the groups after the first zero-padded to three
    ''' digits: 14,074,000 gives "14.074.000" and 7,047,500 gives "7.047.500".
    ''' </summary>
    Private Function FormatLcd(hz As Long) As String
        Dim mhz As Long = hz \ 1000000
        Dim khz As Long = (hz \ 1000) Mod 1000
        Dim sisaHz As Long = hz Mod 1000  ' 3 digit terakhir (Hz)
        Return mhz.ToString & "." & khz.ToString("000") & "." & sisaHz.ToString("000")
    End Function

    ''' <summary>
    ''' Queries the database again and rebinds the grid on every call. Index 0 of each filter combo
    ''' means "all" and is passed as "".
    ''' </summary>
    Private Sub MuatDaftarLog()
        If kegiatanId = -1 Then Exit Sub
        Dim band As String = ""
        If cboFilterBand.SelectedIndex > 0 Then
            band = cboFilterBand.Text
        End If
        Dim mode As String = ""
        If cboFilterMode.SelectedIndex > 0 Then
            mode = cboFilterMode.Text
        End If

        Dim data As DataTable = Database.AmbilSemuaQSO(kegiatanId, txtCari.Text.Trim(), band, mode)
        dgvLog.DataSource = data

        ' Rebinding recreates the columns, so the hidden Id, the headers and the widths below are
        ' applied again each time.
        If dgvLog.Columns.Contains("Id") Then dgvLog.Columns("Id").Visible = False

        SetHeaderJikaAda("Callsign", "Callsign")
        SetHeaderJikaAda("Band", "Band")
        SetHeaderJikaAda("Freq", "Freq")
        SetHeaderJikaAda("Mode", "Mode")
        SetHeaderJikaAda("TanggalUTC", "Tanggal")
        SetHeaderJikaAda("WaktuUTC", "UTC")
        SetHeaderJikaAda("RSTSent", "Tx")
        SetHeaderJikaAda("RSTRcvd", "Rx")
        SetHeaderJikaAda("Nama", "Nama")
        SetHeaderJikaAda("Kota", "Kota")
        SetHeaderJikaAda("Provinsi", "Provinsi")
        SetHeaderJikaAda("Grid", "Grid")
        SetHeaderJikaAda("Catatan", "Catatan")

        AturLebarKolom()
    End Sub

    ''' <summary>
    ''' Missing columns are skipped, so the grid still loads from a table without optional columns
    ''' such as Kota or Grid.
    ''' </summary>
    Private Sub SetHeaderJikaAda(namaKolom As String, headerBaru As String)
        If dgvLog.Columns.Contains(namaKolom) Then dgvLog.Columns(namaKolom).HeaderText = headerBaru
    End Sub

    Private Sub AturLebarKolom()
        ' Kolom sempit isinya pendek & langsung terbaca lebarnya.
        ' Kolom teks panjang dapat porsi lebih banyak (Fill by weight) sehingga
        ' harmonis mengikuti perbesaran form:
        ' Kota/Provinsi/Nama/Catatan yang panjang dapat porsi besar.
        SetKolomTetap("Band", 55)
        SetKolomTetap("Freq", 75)
        SetKolomTetap("Mode", 55)
        SetKolomTetap("TanggalUTC", 90)
        SetKolomTetap("WaktuUTC", 75)
        SetKolomTetap("RSTSent", 40)
        SetKolomTetap("RSTRcvd", 40)

        ' Fill weights are relative. Of the width left after the fixed columns, Nama gets 160/540
        ' (about 30%) and Callsign 90/540, each at least 60 px.
        SetPorsiKolom("Callsign", 90.0F)
        SetPorsiKolom("Nama", 160.0F)
        SetPorsiKolom("Kota", 100.0F)
        SetPorsiKolom("Provinsi", 100.0F)
        SetKolomTetap("Grid", 65)
        SetPorsiKolom("Catatan", 90.0F)

        If dgvLog.Columns.Contains("Callsign") Then
            dgvLog.Columns("Callsign").DefaultCellStyle.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        End If
    End Sub

    ''' <summary>
    ''' AutoSizeMode None takes the column out of Fill sizing so it keeps this width, and a
    ''' MinimumWidth equal to it stops the user from narrowing it.
    ''' </summary>
    Private Sub SetKolomTetap(namaKolom As String, lebar As Integer)
        If dgvLog.Columns.Contains(namaKolom) Then
            dgvLog.Columns(namaKolom).AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            dgvLog.Columns(namaKolom).Width = lebar
            dgvLog.Columns(namaKolom).MinimumWidth = lebar
        End If
    End Sub

    ''' <summary>
    ''' Only the weight and a 60 px minimum are set. The column stays in the grid's Fill mode, so it
    ''' grows and shrinks with the form.
    ''' </summary>
    Private Sub SetPorsiKolom(namaKolom As String, porsi As Single)
        If dgvLog.Columns.Contains(namaKolom) Then
            dgvLog.Columns(namaKolom).FillWeight = porsi
            dgvLog.Columns(namaKolom).MinimumWidth = 60
        End If
    End Sub

    ''' <summary>
    ''' The counters come from Database for the whole activity, not from the filtered grid, so
    ''' search and filters do not change them.
    ''' </summary>
    Private Sub PerbaruiStatistik()
        If kegiatanId = -1 Then Exit Sub
        Dim totalQso As Integer = 0
        Dim callsignUnik As Integer = 0
        Dim bandUnik As Integer = 0
        Database.AmbilStatistik(kegiatanId, totalQso, callsignUnik, bandUnik)
        lblTotalQsoNilai.Text = "QSO: " & totalQso.ToString()
        lblCallsignUnikNilai.Text = "Callsign: " & callsignUnik.ToString()
        lblBandUnikNilai.Text = "Band: " & bandUnik.ToString()
    End Sub

    ''' <summary>
    ''' The only place that writes the status text. Each call replaces the previous message, so the
    ''' last call in a sequence is the one left on screen.
    ''' </summary>
    Private Sub SetStatus(pesan As String)
        lblStatus.Text = pesan
    End Sub

End Class
