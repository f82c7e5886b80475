' Builds a fixed-size dialog where the user enters HamQTH and QRZ.com credentials and turns
' callook.info on or off for DX callsign lookups. The fields are prefilled from AkunDx.Muat().
' Controls are stacked top-down with pixel coordinates, using a running y offset. Both the test
' button and the save button first write the current entries through AkunDx.Simpan. The test then
' runs DxLookup.Cari and shows the result, while Save closes the dialog with OK. Button colouring
' is handed to the shared AturTombol hook, which is set from outside.
Imports System.Net.Http
Imports System.Xml
Partial Public Class FrmAkunDx

    ' Alamat resmi pendaftaran di HamQTH.com.
    Public Const URL_DAFTAR_HAMQTH As String = "https://www.hamqth.com/register.php"
    ' Halaman info langganan XML QRZ.com.
    Public Const URL_QRZ_XML As String = "https://www.qrz.com/"

    ' Pewarnaan tombol (disetel dari luar form ini).
    Public Shared AturTombol As Action(Of Button, Boolean)

    ''' <summary>
    ''' Saved settings are loaded once into a and used only to prefill the inputs. Each block
    ''' advances y by its own height plus a gap, so resizing or inserting a block shifts everything
    ''' below it.
    ''' </summary>
    Public Sub New()
        Dim a = AkunDx.Muat()
        Text = "Setelan pencarian callsign DX (luar negeri)"
        ' Scaling is off, so the hard-coded pixel positions below stay matched to the fixed
        ' 560x650 client area instead of being rescaled.
        AutoScaleMode = AutoScaleMode.None
        ClientSize = New Size(560, 650)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        Font = New Font("Segoe UI", 9.0F)

        ' Content column width: 560 - 28 = 532, which leaves a 14 px margin on each side.
        Dim lebar As Integer = ClientSize.Width - 28
        Dim y As Integer = 12

        ' -- Pendahuluan --
        Controls.Add(New Label() With {.Location = New Point(14, y), .Size = New Size(lebar, 22),
            .Text = "Mengisi Nama, QTH dan Grid untuk callsign LUAR NEGERI",
            .Font = New Font("Segoe UI", 11.0F, FontStyle.Bold)})
        y += 26
        Controls.Add(New Label() With {.Location = New Point(14, y), .Size = New Size(lebar, 50),
            .Text = "Database ORARI hanya berisi callsign Indonesia. Untuk callsign luar negeri (DX), " &
                    "WDL Logger mencari ke HamQTH, QRZ.com dan callook saat ONLINE. Hasilnya disimpan " &
                    "ke Callbook lokal, jadi tetap muncul saat offline."})
        y += 56

        ' -- Blok 1: HamQTH (disarankan, gratis) --
        Dim gHam As New GroupBox() With {.Text = "1. HamQTH.com  (GRATIS - disarankan)", .Location = New Point(14, y),
                                         .Size = New Size(lebar, 178), .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)}
        ' Inside a group box, children are inset 12 px, so full-width labels use lebar - 24 = 508.
        gHam.Controls.Add(New Label() With {.Location = New Point(12, 22), .Size = New Size(lebar - 24, 56),
            .Font = New Font("Segoe UI", 9.0F),
            .Text = "Isi dengan CALLSIGN dan PASSWORD akun HamQTH Anda (sama seperti untuk login di hamqth.com). " &
                    "HamQTH memberi Nama, QTH dan Grid untuk callsign dari hampir semua negara."})
        ' Rows sit at y 84 and 112 inside the box. Only the password row gets a show/hide
        ' checkbox.
        IsiBaris(gHam, "Callsign", txtHamUser, a.HamUser, 84, False)
        IsiBaris(gHam, "Password", txtHamPass, a.HamPass, 112, True)
        txtHamUser.CharacterCasing = CharacterCasing.Upper
        Dim lnkDaftar As New LinkLabel() With {.Location = New Point(12, 146), .AutoSize = True,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold), .Text = "Belum punya akun? Daftar gratis di hamqth.com"}
        ' The link starts at character 18, skipping "Belum punya akun? " (18 characters). Only
        ' "Daftar gratis di hamqth.com" is clickable.
        lnkDaftar.LinkArea = New LinkArea(18, lnkDaftar.Text.Length - 18)
        AddHandler lnkDaftar.LinkClicked, Sub(s, ev) BukaLink(URL_DAFTAR_HAMQTH)
        gHam.Controls.Add(lnkDaftar)
        Controls.Add(gHam)
        ' The HamQTH box is 178 px tall, so the QRZ block starts 188 px lower.
        y += gHam.Height + 10

        ' -- Blok 2: QRZ.com (opsional, berbayar untuk data lengkap) --
        Dim gQrz As New GroupBox() With {.Text = "2. QRZ.com XML  (opsional - berbayar)", .Location = New Point(14, y),
                                         .Size = New Size(lebar, 130), .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)}
        With gQrz.Controls
            .Add(New Label() With {.Location = New Point(12, 22), .Size = New Size(lebar - 24, 20),
                .Font = New Font("Segoe UI", 9.0F),
                .Text = "Boleh dikosongkan. Tanpa langganan XML, QRZ hanya memberi nama dan negara."})
        End With
        ' QRZ rows sit at y 46 and 74, below the one-line note at y 22.
        IsiBaris(gQrz, "Username", txtQrzUser, a.QrzUser, 46, False)
        IsiBaris(gQrz, "Password", txtQrzPass, a.QrzPass, 74, True)
        Dim lnkQrz As New LinkLabel() With {.Location = New Point(12, 104), .AutoSize = True,
            .Font = New Font("Segoe UI", 9.0F), .Text = "Info langganan QRZ XML Data di qrz.com"}
        AddHandler lnkQrz.LinkClicked, Sub(s, ev) BukaLink(URL_QRZ_XML)
        gQrz.Controls.Add(lnkQrz)
        Controls.Add(gQrz)
        y += gQrz.Height + 10

        ' -- Blok 3: callook.info (gratis, tanpa akun, khusus USA) --
        chkCallook.Text = "3. Pakai callook.info untuk callsign USA (gratis, tanpa akun)"
        chkCallook.Location = New Point(16, y)
        chkCallook.AutoSize = True
        chkCallook.Checked = a.PakaiCallook
        chkCallook.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
        Controls.Add(chkCallook)
        y += 24
        Controls.Add(New Label() With {.Location = New Point(34, y), .Size = New Size(lebar - 20, 18),
            .ForeColor = Color.DimGray,
            .Text = "Kalau semua tidak menemukan, minimal nama negara diisi dari prefix (tanpa internet)."})
        y += 30

        ' -- Baris tes --
        Controls.Add(New Label() With {.Text = "Tes callsign:", .Location = New Point(14, y + 4), .AutoSize = True})
        ' The test box starts with a sample callsign, so Tes works without typing anything.
        txtTes.Location = New Point(100, y) : txtTes.Width = 110 : txtTes.CharacterCasing = CharacterCasing.Upper
        txtTes.Text = "W1AW"
        Controls.Add(txtTes)
        ' y - 1 lines the 26 px button up with the text box beside it.
        Dim btnTes As New Button() With {.Text = "Tes", .Location = New Point(218, y - 1), .Size = New Size(70, 26)}
        Gaya(btnTes, False)
        Controls.Add(btnTes) : AddHandler btnTes.Click, AddressOf Tes
        y += 32

        ' The 72 px height leaves room for the up to four lines that Tes writes.
        lblHasil.Location = New Point(14, y) : lblHasil.Size = New Size(lebar, 72)
        lblHasil.BorderStyle = BorderStyle.FixedSingle : lblHasil.BackColor = Color.White : lblHasil.Padding = New Padding(4)
        lblHasil.Text = "Isi akun lalu klik Tes untuk memastikan akun benar."
        Controls.Add(lblHasil)

        ' -- Tombol bawah --
        Dim btnSimpan As New Button() With {.Text = "Simpan", .Size = New Size(100, 32),
            .Location = New Point(ClientSize.Width - 14 - 90 - 8 - 100, ClientSize.Height - 46)}
        Dim btnBatal As New Button() With {.Text = "Batal", .Size = New Size(90, 32),
            .Location = New Point(ClientSize.Width - 14 - 90, ClientSize.Height - 46)}
        Gaya(btnSimpan, True) : Gaya(btnBatal, False)
        ' Escape triggers Batal and closes the form with Cancel. No AcceptButton is set, so Enter
        ' does not save.
        btnBatal.DialogResult = DialogResult.Cancel : CancelButton = btnBatal
        Controls.Add(btnSimpan) : Controls.Add(btnBatal)

        ' The 330 px note ends at x 344, just left of Simpan at 348.
        Controls.Add(New Label() With {.Location = New Point(14, ClientSize.Height - 44), .Size = New Size(330, 34),
            .ForeColor = Color.DimGray, .Font = New Font("Segoe UI", 8.0F),
            .Text = "Akun hanya disimpan di komputer ini (folder AppData), tidak ikut tersebar bila program dibagikan."})
        ' Settings are written before DialogResult is set. If Simpan throws, the OK result and
        ' Close are never reached.
        AddHandler btnSimpan.Click, Sub()
                                        AmbilIsian().Simpan()
                                        DialogResult = DialogResult.OK : Close()
                                    End Sub
    End Sub

    ' Satu baris: judul di kiri, kotak isian, dan (opsional) kotak centang lihat/sembunyi.
    Private Sub IsiBaris(g As GroupBox, judul As String, t As TextBox, isi As String, y As Integer, rahasia As Boolean)
        With g.Controls
            .Add(New Label() With {.Text = judul, .Location = New Point(12, y + 3), .AutoSize = True,
                .Font = New Font("Segoe UI", 9.0F)})
        End With
        ' The text box spans x 90 to 290, so the optional checkbox at 300 sits 10 px to its right.
        t.Location = New Point(90, y) : t.Width = 200 : t.Text = isi
        t.Font = New Font("Segoe UI", 9.0F)
        t.UseSystemPasswordChar = rahasia
        g.Controls.Add(t)
        If rahasia Then
            Dim chk As New CheckBox() With {.Text = "lihat", .Location = New Point(300, y + 2), .AutoSize = True,
                .Font = New Font("Segoe UI", 8.25F)}
            ' The lambda captures this call's t and chk, so each checkbox toggles only its own
            ' box. Checked means the text is shown in plain form.
            AddHandler chk.CheckedChanged, Sub() t.UseSystemPasswordChar = Not chk.Checked
            g.Controls.Add(chk)
        End If
    End Sub

    Private Sub BukaLink(url As String)
        ' On any failure to launch the URL, the address is shown in a message box so the user can
        ' open it by hand.
        Try
            Process.Start(url)
        Catch ex As Exception
            MessageBox.Show("Browser tidak bisa dibuka. Buka alamat ini secara manual:" & Environment.NewLine & url,
                "Akun DX", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub Gaya(b As Button, utama As Boolean)
        ' When no hook has been assigned, buttons keep their default look.
        If AturTombol IsNot Nothing Then AturTombol.Invoke(b, utama)
    End Sub

    Private Function AmbilIsian() As AkunDx
        ' Usernames are trimmed, but passwords are taken exactly as typed, with leading and
        ' trailing spaces kept.
        Return New AkunDx With {
            .QrzUser = txtQrzUser.Text.Trim(), .QrzPass = txtQrzPass.Text,
            .HamUser = txtHamUser.Text.Trim(), .HamPass = txtHamPass.Text,
            .PakaiCallook = chkCallook.Checked}
    End Function

    Private Sub Tes(sender As Object, e As EventArgs)
        Dim cs As String = txtTes.Text.Trim()
        ' An empty or all-space callsign returns at once, without saving or searching.
        If cs = "" Then Return
        ' Entries are saved before the lookup, so running a test keeps them even if the user later
        ' presses Batal.
        AmbilIsian().Simpan()
        Me.Cursor = Cursors.WaitCursor
        ' The lookup runs synchronously on the UI thread. Refresh paints the "Mencari" text now,
        ' before the thread blocks.
        lblHasil.Text = "Mencari " & cs & "..." : lblHasil.Refresh()
        Try
            Dim h = DxLookup.Cari(cs)
            ' Sumber falls back to "-" when empty. QTH joins only the non-empty parts, so Kota
            ' "Newington" with an empty Wilayah gives "Newington". The Catatan line is appended
            ' whenever Pesan is non-empty, even after "Tidak ditemukan.".
            lblHasil.Text = If(Not h.Ditemukan, "Tidak ditemukan.",
                "Sumber: " & If(h.Sumber = "", "-", h.Sumber) & Environment.NewLine &
                "Nama: " & h.Nama & Environment.NewLine &
                "QTH: " & String.Join(", ", {h.Kota, h.Wilayah}.Where(Function(x) x <> "").ToArray()) &
                   "   Grid: " & h.Grid) &
                If(h.Pesan <> "", Environment.NewLine & "Catatan: " & h.Pesan, "")
        Catch ex As Exception
            ' Any exception from the lookup ends up here as a one-line message, not a crash.
            lblHasil.Text = "Gagal: " & ex.Message
        Finally
            ' Runs on success and on failure alike, so the wait cursor is always cleared.
            Me.Cursor = Cursors.Default
        End Try
    End Sub
End Class
