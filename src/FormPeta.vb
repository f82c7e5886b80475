' Shows a window that plots a list of contacts on a map canvas. A bottom bar lets the user filter
' by time range and band, replay the drawing, toggle labels and export the image. The constructor
' resolves the home position and each contact's coordinates, distance, bearing and color, keeping
' only contacts that could be placed, and then SusunTampilan builds the bar and wires its events.
' Saring is the one path that pushes a filtered list into the canvas, and both combo boxes call
' it. Saving and sharing both render through the canvas's BuatGambar and take their file name from
' NamaFile.
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Text.RegularExpressions

Partial Public Class FormPeta
    Inherits Form

    ''' <summary>
    ''' Optional shared hooks that the host sets before a form is built. AturForm receives the whole
    ''' form once in the constructor, after the bottom controls exist but before they are laid out.
    ''' AturTombol styles every button in Tombol in place of the built-in flat colors, and when
    ''' either hook is Nothing the form keeps its own look.
    ''' </summary>
    Public Shared AturForm As Action(Of Form)
    Public Shared AturTombol As Action(Of Button, Boolean)

    ''' <summary>
    ''' Holds only the contacts that got coordinates; Saring always filters from this full list, so
    ''' widening a filter brings earlier contacts back.
    ''' </summary>
    Private ReadOnly semua As List(Of QsoPeta)
    Private ReadOnly namaKegiatan As String
    Private ReadOnly stasiun As String
    Private ReadOnly gridSaya As String

    Private kanvas As PetaKanvas
    Private pnlBawah As Panel
    Private cboRentang, cboBand As ComboBox
    Private btnLabel As Button
    Private lblInfo As Label

    Public Sub New(daftar As List(Of QsoPeta), namaKegiatan As String, stasiun As String, gridSaya As String, footerApp As String)
        Me.namaKegiatan = If(namaKegiatan, "")
        Me.stasiun = If(stasiun, "").Trim().ToUpper()
        Me.gridSaya = If(gridSaya, "").Trim().ToUpper()
        Text = "Peta QSO - " & Me.namaKegiatan
        ClientSize = New Size(1100, 700)
        MinimumSize = New Size(760, 480)
        StartPosition = FormStartPosition.CenterParent
        KeyPreview = True
        IkonSyrenix.Pasang(Me)

        kanvas = New PetaKanvas()
        Dim la, lo As Double
        ' A grid locator for home wins and marks the home as exact; otherwise the home is
        ' estimated from the station callsign prefix; if both fail, the canvas's current
        ' HomeLat/HomeLon are written back unchanged.
        If PetaGeo.GridKeLL(Me.gridSaya, la, lo) Then
            kanvas.HomePerkiraan = False
        ElseIf Not PetaGeo.PrefixKeLL(Me.stasiun, la, lo) Then
            la = kanvas.HomeLat : lo = kanvas.HomeLon
        End If
        kanvas.HomeLat = la : kanvas.HomeLon = lo

        ' QSO ditempatkan dari grid; tanpa grid diperkirakan dari prefix; selain itu dilewati.
        semua = New List(Of QsoPeta)()
        ' A Nothing list gives an empty map, and contacts with neither a usable grid nor a usable
        ' prefix are skipped rather than drawn at a default spot.
        For Each q In If(daftar, New List(Of QsoPeta)())
            Dim lat, lon As Double
            If PetaGeo.GridKeLL(q.Grid, lat, lon) Then
                q.Perkiraan = False
            ElseIf PetaGeo.PrefixKeLL(q.Callsign, lat, lon) Then
                q.Perkiraan = True
            Else
                Continue For
            End If
            q.Lat = lat : q.Lon = lon
            ' Distance and bearing are measured from the resolved home la/lo, so a home that falls
            ' back to a prefix estimate shifts every value.
            q.Km = PetaGeo.JarakKm(la, lo, lat, lon)
            q.Arah = PetaGeo.Arah(la, lo, lat, lon)
            q.Warna = PetaGeo.WarnaBand(q.Band)
            semua.Add(q)
        Next
        ' Legend bands are non-empty, unique and ordered by PetaGeo.UrutBand; the band combo box
        ' is filled from this same list, so its entries match the legend.
        kanvas.BandLegenda = semua.Select(Function(q) q.Band).Where(Function(b) b <> "").Distinct().
            OrderBy(Function(b) PetaGeo.UrutBand(b)).ToList()
        kanvas.Judul = "Peta QSO " & Me.namaKegiatan
        kanvas.InfoStasiun = Me.stasiun & If(Me.gridSaya <> "", " · " & Me.gridSaya, "")
        kanvas.FooterApp = If(footerApp, "")

        pnlBawah = New Panel()
        cboRentang = New ComboBox()
        cboBand = New ComboBox()
        btnLabel = New Button()
        ' The combo boxes and btnLabel must exist before this hook and SusunTampilan run, because
        ' both of them, and Saring, use these fields.
        If AturForm IsNot Nothing Then AturForm(Me)
        SusunTampilan()
        ' The first fill runs without replay because the window has no final size yet; fitting and
        ' animation wait for the Shown handler.
        Saring(False)
    End Sub

    ''' <summary>
    ''' Tampilkan QSO sesuai rentang waktu (UTC) dan band terpilih. Dengan True tampilan
    ''' dipaskan ulang dan replay diputar.
    ''' </summary>
    Private Sub Saring(putarUlang As Boolean)
        ' Start dates are yyyyMMdd text compared with String.CompareOrdinal, and fixed-width
        ' year-month-day digits sort like the dates themselves, so >= keeps contacts on or after
        ' the start day when Tanggal uses the same form. Index 2 goes six days back, which gives
        ' seven days including today, and index 3 starts at day 01 of the current month, all in
        ' UTC.
        Dim hariIni = Date.UtcNow.Date
        Dim dari As String = ""
        Select Case cboRentang.SelectedIndex
            Case 1 : dari = hariIni.ToString("yyyyMMdd")
            Case 2 : dari = hariIni.AddDays(-6).ToString("yyyyMMdd")
            Case 3 : dari = hariIni.ToString("yyyyMM") & "01"
        End Select
        ' Index 0 is the "Semua band" entry, so choosing it leaves band empty and turns off the
        ' band test.
        Dim band As String = If(cboBand.SelectedIndex > 0, CStr(cboBand.SelectedItem), "")
        kanvas.Items = semua.Where(Function(q) String.CompareOrdinal(q.Tanggal, dari) >= 0 AndAlso
                                                   (band = "" OrElse q.Band = band)).ToList()
        If putarUlang Then
            kanvas.PasSemua()
            kanvas.Replay()
        Else
            kanvas.BerhentiAnimasi()
        End If
    End Sub

    ' Pembantu: susun properti tombol (teks, ukuran, margin, huruf, warna).
    Private Sub Tombol(b As Button, teks As String, lebar As Integer, Optional utama As Boolean = False)
        b.Text = teks
        b.Size = New Size(lebar, 30)
        b.Margin = New Padding(0, 0, 6, 0)
        ' Every button gets height 30 and a right margin of 6 so the row lines up; utama picks
        ' bold text and, in the fallback colors below, the darker accent.
        b.Font = New Font("Segoe UI", 9.0!, If(utama, FontStyle.Bold, FontStyle.Regular))
        ' Warna tombol mengikuti tema (terang/gelap).
        If AturTombol IsNot Nothing Then
            AturTombol(b, utama)
        Else
            b.FlatStyle = FlatStyle.Flat
            b.FlatAppearance.BorderColor = Color.FromArgb(41, 128, 185)
            b.Cursor = Cursors.Hand
            If utama Then
                b.BackColor = Color.FromArgb(41, 128, 185)
                b.ForeColor = Color.White
                b.FlatAppearance.MouseOverBackColor = Color.FromArgb(31, 97, 141)
            Else
                b.BackColor = Color.FromArgb(174, 214, 241)
                b.ForeColor = Color.FromArgb(21, 67, 96)
                b.FlatAppearance.MouseOverBackColor = Color.FromArgb(133, 193, 233)
            End If
        End If
    End Sub

    Private Sub SusunTampilan()
        ' Panel bawah (latar dijadikan transparan agar ikut warna tema)
        pnlBawah.Dock = DockStyle.Bottom
        pnlBawah.Height = 48
        pnlBawah.BackColor = Color.Transparent
        pnlBawah.Padding = New Padding(10, 9, 10, 0)

        ' Baris tombol: FlowLayout rata kiri, tombol tidak melebar (tampilan ringkas)
        Dim baris As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill, .WrapContents = False, .BackColor = Color.Transparent}
        pnlBawah.Controls.Add(baris)

        Dim btnPutar As New Button()
        Dim btnSemua As New Button()
        Dim btnIndo As New Button()
        Dim btnPng As New Button()
        Dim btnWa As New Button()
        Dim btnTutup As New Button()

        ' --- Replay (diberi warna aksen agar mudah ditemukan & dikenali) ---
        Tombol(btnPutar, "▶ Replay", 82, utama:=True)
        ' Semua QSO & Indonesia dibuat polos seragam (aksen sudah di Replay).

        cboRentang.DropDownStyle = ComboBoxStyle.DropDownList
        ' The item order must match the Case numbers in Saring: 0 all, 1 today, 2 seven days, 3
        ' this month.
        cboRentang.Items.AddRange(New Object() {"Semua QSO", "Hari ini (UTC)", "7 hari", "Bulan ini"})
        ' SelectedIndex is set before the SelectedIndexChanged handlers are attached further down,
        ' so these assignments do not trigger Saring(True).
        cboRentang.SelectedIndex = 0
        cboRentang.Width = 118
        cboRentang.Margin = New Padding(0, 4, 6, 0)

        cboBand.DropDownStyle = ComboBoxStyle.DropDownList
        cboBand.Items.Add("Semua band")
        For Each bnd In kanvas.BandLegenda
            cboBand.Items.Add(bnd)
        Next
        cboBand.SelectedIndex = 0
        cboBand.Width = 100
        cboBand.Margin = New Padding(0, 4, 6, 0)

        ' Hanya tombol aksi utama (Replay, Bagikan WA) yang berwarna aksen.
        Tombol(btnSemua, "Semua QSO", 86)
        Tombol(btnIndo, "Indonesia", 80)
        Tombol(btnLabel, "Label: ON", 82)
        Tombol(btnPng, "Simpan PNG", 92)
        Tombol(btnWa, "Bagikan ke WA", 116, utama:=True)
        ' The share button's colors are set again after Tombol, so they win even when AturTombol
        ' is set.
        btnWa.BackColor = Color.FromArgb(37, 211, 102)
        btnWa.ForeColor = Color.White
        btnWa.FlatAppearance.BorderColor = Color.FromArgb(18, 140, 126)
        btnWa.FlatAppearance.MouseOverBackColor = Color.FromArgb(18, 140, 126)
        Tombol(btnTutup, "Tutup", 70)

        ' Controls appear left to right in this order, and the row does not wrap.
        For Each ctrl As Control In New Control() {btnPutar, cboRentang, cboBand,
            btnSemua, btnIndo, btnLabel, btnPng, btnWa, btnTutup}
            baris.Controls.Add(ctrl)
        Next

        ' Tooltip (penjelasan saat disorot) agar pengguna paham tiap tombol
        Dim tip As New ToolTip()
        tip.SetToolTip(btnPutar, "Putar ulang garis QSO satu per satu sesuai urutan waktu")
        tip.SetToolTip(btnSemua, "Tampilkan semua QSO di layar")
        tip.SetToolTip(btnIndo, "Tampilkan seluruh Indonesia")
        tip.SetToolTip(btnPng, "Simpan gambar peta (PNG)")
        tip.SetToolTip(btnWa, "Gambar peta disalin, lalu WhatsApp dibuka: pilih chat lalu tekan Ctrl+V")

        AddHandler btnPutar.Click, Sub() kanvas.Replay()
        AddHandler btnSemua.Click, Sub() kanvas.PasSemua()
        AddHandler btnIndo.Click, Sub() kanvas.PasIndonesia()
        ' Only the flag and the caption change; Invalidate makes the canvas repaint with the new
        ' setting.
        AddHandler btnLabel.Click, Sub()
                                       kanvas.TampilLabel = Not kanvas.TampilLabel
                                       btnLabel.Text = If(kanvas.TampilLabel, "Label: ON", "Label: OFF")
                                       kanvas.Invalidate()
                                   End Sub
        AddHandler btnPng.Click, Sub() SimpanPng()
        AddHandler btnWa.Click, Sub() BagikanWa()
        AddHandler btnTutup.Click, Sub() Close()
        AddHandler cboRentang.SelectedIndexChanged, Sub() Saring(True)
        AddHandler cboBand.SelectedIndexChanged, Sub() Saring(True)

        kanvas.Dock = DockStyle.Fill
        Controls.Add(kanvas)      ' kanvas lebih dulu agar mengisi sisa
        Controls.Add(pnlBawah)    ' panel bawah menempel bawah
        ' Animasi dimulai saat jendela sudah tampil (ukuran kanvas valid)
        AddHandler Shown, Sub()
                              kanvas.PasSemua()
                              kanvas.Replay()
                          End Sub
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' Because KeyPreview is set in the constructor, the form sees Escape before a focused
        ' child control does, so Escape closes from anywhere.
        MyBase.OnKeyDown(e)
        If e.KeyCode = Keys.Escape Then Close()
    End Sub

    Private Function NamaFile() As String
        ' Runs of characters other than letters, digits, underscore and hyphen collapse to one
        ' underscore, then edge underscores are trimmed, and QSO is used if nothing survives.
        ' Example: an empty station with event "Field Day 2" gives Field_Day_2, then local date
        ' and minute are appended, unlike the UTC range filter.
        Dim nama = Regex.Replace((If(stasiun <> "", stasiun & "_", "") & namaKegiatan), "[^A-Za-z0-9_\-]+", "_")
        Dim bersih = nama.Trim("_"c)
        Return "Peta_" & If(bersih = "", "QSO", bersih) & "_" & DateTime.Now.ToString("yyyyMMdd_HHmm") & ".png"
    End Function

    Private Sub SimpanPng()
        Using sfd As New SaveFileDialog()
            sfd.Filter = "Gambar PNG (*.png)|*.png"
            sfd.FileName = NamaFile()
            ' Cancelling leaves before anything is rendered.
            If sfd.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' Using disposes the bitmap whether or not Save succeeds; any failure, such as a
                ' locked path, becomes a warning instead of closing the window.
                Using bmp = kanvas.BuatGambar()
                    bmp.Save(sfd.FileName, ImageFormat.Png)
                End Using
                MessageBox.Show("Gambar peta disimpan:" & Environment.NewLine & sfd.FileName,
                                "Peta QSO", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show("Gagal menyimpan gambar: " & ex.Message,
                                "Peta QSO", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ' Bagikan ke WhatsApp: gambar disalin ke clipboard, disimpan ke
    ' folder Pictures, lalu WhatsApp dibuka; pengguna memilih chat lalu Ctrl+V.
    Private Sub BagikanWa()
        Dim lokasi As String = ""
        Try
            ' The image goes to a fixed subfolder of the user's Pictures folder, which
            ' CreateDirectory makes if needed. NamaFile has minute resolution, so two shares in
            ' the same minute use the same path.
            Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyPictures), "SYRENIX Logger")
            Directory.CreateDirectory(folder)
            lokasi = Path.Combine(folder, NamaFile())
            Using bmp = kanvas.BuatGambar()
                bmp.Save(lokasi, ImageFormat.Png)
                ' The file is saved before the clipboard is set. If either step throws, the
                ' handler reports it and returns, so WhatsApp opens only after both have
                ' succeeded.
                Clipboard.SetImage(bmp)
            End Using
        Catch ex As Exception
            MessageBox.Show("Gagal menyiapkan gambar: " & ex.Message,
                            "Bagikan ke WA", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try

        ' The instructions are shown before WhatsApp opens so the user reads them first; lokasi is
        ' always filled here because any failure returned above.
        MessageBox.Show("Gambar peta sudah DISALIN dan disimpan di:" & Environment.NewLine & lokasi & Environment.NewLine & Environment.NewLine &
                        "Setelah WhatsApp terbuka:" & Environment.NewLine &
                        "1. Pilih chat / grup" & Environment.NewLine &
                        "2. Tekan Ctrl+V" & Environment.NewLine &
                        "3. Tulis keterangan (kalau perlu) lalu Kirim",
                        "Bagikan ke WA", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Try
            ' The app's protocol link is tried first. If starting it throws, the web address is
            ' tried, and only if that also throws is the user told to open WhatsApp by hand.
            Process.Start("whatsapp://")
        Catch
            Try
                Process.Start("https://web.whatsapp.com/")
            Catch ex2 As Exception
                MessageBox.Show("WhatsApp tidak bisa dibuka otomatis. Buka WhatsApp sendiri lalu tekan Ctrl+V di chat." & Environment.NewLine & ex2.Message,
                                "Bagikan ke WA", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Try
        End Try
    End Sub

End Class
