' Lets the user customize QSL card text, background and logo, previews the result, and exports
' cards as JPG files or shares one card through the clipboard. Text and check-box edits pass
' through MintaPratinjau and a restartable timer to PerbaruiPratinjau, which copies the controls
' into the shared setelan object via AmbilSetelan and renders a sample card. Picking or removing a
' background or logo rewrites fixed-name files beside the executable and then re-renders. BuatQsl
' and BagikanWa both refresh setelan and persist it before rendering, and closing the form
' persists it again, so edits survive even without exporting.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

''' <summary>
''' Form kustomisasi + pratinjau QSL Card.
''' </summary>
Partial Public Class FrmKartuQsl

    ''' <summary>
    ''' Every QSO of the activity; never Nothing after construction, so Count can be read freely.
    ''' </summary>
    Private ReadOnly semua As List(Of DataKartuQsl)
    ''' <summary>
    ''' The single QSO chosen by the caller; may be Nothing, which disables the "selected QSO"
    ''' option and changes which sample the preview uses.
    ''' </summary>
    Private ReadOnly terpilih As DataKartuQsl
    Private ReadOnly stasiun As String
    Private ReadOnly kegiatan As String
    ''' <summary>
    ''' Settings loaded for this activity name; mutated in place by AmbilSetelan and written back
    ''' under the same name.
    ''' </summary>
    Private setelan As SetelanKartuQsl

    Private ReadOnly Gelap As Color = Color.FromArgb(21, 67, 96)
    Private ReadOnly Aksen As Color = Color.FromArgb(41, 128, 185)
    Private ReadOnly Latar As Color = Color.FromArgb(235, 244, 253)

    ''' <summary>
    ''' True only while the constructor builds the controls, so change events raised during setup do
    ''' not queue a preview.
    ''' </summary>
    Private sedangMemuat As Boolean = True

    Public Sub New(dataSemua As List(Of DataKartuQsl), dataTerpilih As DataKartuQsl,
                   callStasiun As String, namaKegiatan As String)
        ' Null inputs become an empty list or empty strings, and the station callsign is
        ' uppercased once here so every card and folder name uses the same form.
        semua = If(dataSemua, New List(Of DataKartuQsl))
        terpilih = dataTerpilih
        stasiun = If(callStasiun, "").ToUpper
        kegiatan = If(namaKegiatan, "")
        setelan = SetelanKartuQsl.Baca(kegiatan)

        Text = "QSL Card - " & kegiatan
        ' Layout below uses fixed pixel coordinates, so automatic scaling is turned off to keep
        ' the hand-placed positions unchanged.
        AutoScaleMode = AutoScaleMode.None
        ClientSize = New Size(1010, 640)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Font = New Font("Segoe UI", 9.0F)
        BackColor = Latar
        ForeColor = Gelap

        ' Controls are built while sedangMemuat is still True; the flag is cleared afterward and
        ' one preview is drawn directly, not through the timer.
        Susun()
        sedangMemuat = False
        PerbaruiPratinjau()
    End Sub

    ''' <summary>
    ''' Primary buttons get the accent fill and bold text; secondary ones get a light fill with dark
    ''' text; both use flat style with an accent border.
    ''' </summary>
    Private Sub GayaTombol(b As Button, utama As Boolean)
        b.FlatStyle = FlatStyle.Flat
        b.FlatAppearance.BorderColor = Aksen
        b.Cursor = Cursors.Hand
        If utama Then
            b.BackColor = Aksen
            b.ForeColor = Color.White
            b.FlatAppearance.MouseOverBackColor = Color.FromArgb(31, 97, 141)
            b.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
        Else
            b.BackColor = Color.FromArgb(174, 214, 241)
            b.ForeColor = Gelap
            b.FlatAppearance.MouseOverBackColor = Color.FromArgb(133, 193, 233)
        End If
    End Sub

    ''' <summary>
    ''' Creates and adds an auto-sized bold caption at the given position; the label is returned but
    ''' callers here ignore it.
    ''' </summary>
    Private Function Judul(teks As String, x As Integer, y As Integer) As Label
        Dim l As New Label With {.Text = teks, .Location = New Point(x, y), .AutoSize = True,
                                 .Font = New Font("Segoe UI", 8.25F, FontStyle.Bold),
                                 .ForeColor = Gelap}
        Controls.Add(l)
        Return l
    End Function

    ''' <summary>
    ''' Fills a text box and places it; the handler is attached after Text is set, so the initial
    ''' value does not trigger a preview request.
    ''' </summary>
    Private Sub Kotak(t As TextBox, x As Integer, y As Integer, w As Integer,
                      isi As String)
        t.Location = New Point(x, y)
        t.Width = w
        t.Text = isi
        AddHandler t.TextChanged, Sub() MintaPratinjau()
        Controls.Add(t)
    End Sub

    Private Sub Susun()
        ' ---- pratinjau (kiri) ----
        picPratinjau.Location = New Point(14, 14)
        picPratinjau.Size = New Size(620, 438)
        picPratinjau.SizeMode = PictureBoxSizeMode.Zoom
        picPratinjau.BorderStyle = BorderStyle.FixedSingle
        picPratinjau.BackColor = Color.White
        Controls.Add(picPratinjau)

        ' ---- gambar: latar & logo ----
        Judul("GAMBAR LATAR && LOGO", 14, 462)
        lblLatar.Location = New Point(14, 480)
        lblLatar.Size = New Size(620, 18)
        Controls.Add(lblLatar)

        Dim btnGantiLatar As New Button With {.Text = "Ganti gambar latar...", .Location = New Point(14, 502), .Size = New Size(150, 28)}
        Dim btnLatarBawaan As New Button With {.Text = "Latar bawaan", .Location = New Point(170, 502), .Size = New Size(100, 28)}
        Dim btnGantiLogo As New Button With {.Text = "Logo kanan...", .Location = New Point(290, 502), .Size = New Size(110, 28)}
        Dim btnHapusLogo As New Button With {.Text = "Hapus logo kanan", .Location = New Point(406, 502), .Size = New Size(124, 28)}
        ' The four image buttons share the secondary style and differ only in which kind of image
        ' ("latar" or "logo") they pass to the pick or remove routine.
        For Each b As Button In {btnGantiLatar, btnLatarBawaan, btnGantiLogo, btnHapusLogo}
            GayaTombol(b, False)
            Controls.Add(b)
        Next
        AddHandler btnGantiLatar.Click, Sub() PilihGambar("latar")
        AddHandler btnLatarBawaan.Click, Sub() HapusGambar("latar")
        AddHandler btnGantiLogo.Click, Sub() PilihGambar("logo")
        AddHandler btnHapusLogo.Click, Sub() HapusGambar("logo")

        Dim tip As New ToolTip
        tip.SetToolTip(btnGantiLatar, "Gambar sendiri (JPG/PNG), paling pas 1500 x 1060 piksel")
        tip.SetToolTip(btnGantiLogo, "Logo tambahan di kanan atas (PNG transparan paling bagus)")

        ' ---- kolom tulisan (kanan) ----
        Dim kolX As Integer = 652
        Dim kolW As Integer = 344
        Dim baris As Integer = 14

        ' pilihan "buat QSL untuk"
        Judul("BUAT QSL UNTUK", kolX, baris)
        rdoTerpilih.Location = New Point(kolX, baris + 18)
        rdoTerpilih.AutoSize = True
        rdoTerpilih.Text = If(terpilih IsNot Nothing, "QSO dipilih (" & terpilih.KeCall & ")", "QSO dipilih (belum ada)")
        rdoTerpilih.Enabled = (terpilih IsNot Nothing)
        rdoSemua.Location = New Point(kolX, baris + 40)
        rdoSemua.AutoSize = True
        rdoSemua.Text = "Semua QSO kegiatan ini (" & semua.Count & ")"
        If terpilih IsNot Nothing Then rdoTerpilih.Checked = True Else rdoSemua.Checked = True
        Controls.Add(rdoTerpilih)
        Controls.Add(rdoSemua)
        ' The web download page is only offered when cards for all QSOs are made, so the web check
        ' box follows the all-QSO option.
        AddHandler rdoSemua.CheckedChanged, Sub() chkWeb.Enabled = rdoSemua.Checked

        ' Each text field block takes 46 pixels: a caption, then its box 17 pixels lower.
        baris += 70
        Judul("JUDUL BARIS 1 (merah)", kolX, baris)
        Kotak(txtJudul1, kolX, baris + 17, kolW, setelan.Judul1)
        baris += 46
        Judul("JUDUL BARIS 2 (biru)", kolX, baris)
        Kotak(txtJudul2, kolX, baris + 17, kolW, setelan.Judul2)
        baris += 46
        Judul("TEKS DI BAWAH CALLSIGN STASIUN", kolX, baris)
        Kotak(txtSub, kolX, baris + 17, kolW, setelan.SubJudul)
        baris += 46
        Judul("TEKS DI SAMPING LOGO ORARI", kolX, baris)
        ' The two logo texts share one row: a 110-pixel box, a 6-pixel gap, then a box filling the
        ' remaining 228 of the 344-pixel column.
        Kotak(txtLogo1, kolX, baris + 17, 110, setelan.Logo1)
        Kotak(txtLogo2, kolX + 116, baris + 17, kolW - 116, setelan.Logo2)
        baris += 46
        Judul("REMARKS (kalau Catatan QSO kosong)", kolX, baris)
        Kotak(txtRemarks, kolX, baris + 17, kolW, setelan.RemarksBawaan)
        baris += 46
        Judul("LINK QR (opsional, kosong = ringkasan QSO)", kolX, baris)
        Kotak(txtLinkQr, kolX, baris + 17, kolW, setelan.LinkQr)
        baris += 48

        ' In WinForms text a doubled ampersand is shown as one "&" rather than marking a mnemonic
        ' key.
        chkHeader.Text = "Tulis logo, judul && callsign stasiun di atas latar"
        chkHeader.Location = New Point(kolX, baris)
        chkHeader.AutoSize = True
        chkHeader.Checked = setelan.TulisHeader
        chkQr.Text = "Tampilkan QR verifikasi"
        chkQr.Location = New Point(kolX, baris + 22)
        chkQr.AutoSize = True
        chkQr.Checked = setelan.TampilQr
        For Each c As CheckBox In {chkHeader, chkQr}
            AddHandler c.CheckedChanged, Sub() MintaPratinjau()
            Controls.Add(c)
        Next
        tip.SetToolTip(chkHeader, "Matikan kalau gambar latar Anda sudah berisi logo dan judul")
        tip.SetToolTip(txtLinkQr, "Contoh: https://situsanda.id/qsl/  (halaman download dari centang di bawah)." &
                       Environment.NewLine & "Callsign lawan ditambahkan otomatis (?call=YC9XYZ), atau tulis {CALL} di tempat yang Anda mau.")

        ' halaman web
        chkWeb.Text = "Buat juga halaman download web (index.html + data.js)"
        chkWeb.Location = New Point(kolX, baris + 52)
        chkWeb.AutoSize = True
        chkWeb.Checked = True
        chkWeb.Enabled = rdoSemua.Checked
        Controls.Add(chkWeb)

        Controls.Add(New Label With {
            .Text = "Kartu disimpan sebagai JPG di subfolder QSL_<nama kegiatan>. Unggah isi subfolder itu ke server, " &
                    "lalu bagikan link-nya: rekan QSO cukup mengetik callsign untuk mengunduh kartunya.",
            .Location = New Point(kolX, baris + 76), .Size = New Size(kolW, 66),
            .ForeColor = Color.FromArgb(93, 109, 126)})

        ' status + tombol aksi
        lblStatus.Location = New Point(14, 548)
        lblStatus.Size = New Size(980, 20)
        lblStatus.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
        lblStatus.ForeColor = Color.FromArgb(30, 132, 73)
        Controls.Add(lblStatus)

        Dim btnWa As New Button With {.Text = "Bagikan ke WA", .Size = New Size(130, 36),
            .Location = New Point(ClientSize.Width - 14 - 96 - 8 - 130 - 8 - 130, 588)}
        Dim btnBuat As New Button With {.Text = "BUAT QSL (JPG)", .Size = New Size(130, 36),
            .Location = New Point(ClientSize.Width - 14 - 96 - 8 - 130, 588)}
        Dim btnTutup As New Button With {.Text = "Tutup", .Size = New Size(96, 36),
            .Location = New Point(ClientSize.Width - 14 - 96, 588)}
        GayaTombol(btnBuat, True)
        GayaTombol(btnTutup, False)
        GayaTombol(btnWa, True)
        btnWa.BackColor = Color.FromArgb(37, 211, 102)
        btnWa.FlatAppearance.BorderColor = Color.FromArgb(18, 140, 126)
        btnWa.FlatAppearance.MouseOverBackColor = Color.FromArgb(18, 140, 126)
        ' Tutup closes the dialog with Cancel, and it also answers the Esc key through
        ' CancelButton.
        btnTutup.DialogResult = DialogResult.Cancel
        Me.CancelButton = btnTutup
        For Each b As Button In {btnWa, btnBuat, btnTutup}
            Controls.Add(b)
        Next
        tip.SetToolTip(btnWa, "Kartu QSO yang dipilih disalin, lalu WhatsApp dibuka: pilih chat lalu tekan Ctrl+V")

        AddHandler btnBuat.Click, AddressOf BuatQsl
        AddHandler btnWa.Click, AddressOf BagikanWa

        ' Settings are saved on every close, including Esc or the close box, so text edits are
        ' kept even if nothing was exported.
        AddHandler FormClosing, Sub()
                                    AmbilSetelan()
                                    setelan.Simpan(kegiatan)
                                End Sub
    End Sub

    ''' <summary>
    ''' Copies trimmed text and check states into setelan; must run before any render or save so
    ''' they see the current controls.
    ''' </summary>
    Private Sub AmbilSetelan()
        setelan.Judul1 = txtJudul1.Text.Trim
        setelan.Judul2 = txtJudul2.Text.Trim
        setelan.SubJudul = txtSub.Text.Trim
        setelan.Logo1 = txtLogo1.Text.Trim
        setelan.Logo2 = txtLogo2.Text.Trim
        setelan.RemarksBawaan = txtRemarks.Text.Trim
        setelan.LinkQr = txtLinkQr.Text.Trim
        setelan.TulisHeader = chkHeader.Checked
        setelan.TampilQr = chkQr.Checked
    End Sub

    ''' <summary>
    ''' Debounce: each change restarts the timer, so a burst of keystrokes produces one preview
    ''' after typing pauses for the timer's interval.
    ''' </summary>
    Private Sub MintaPratinjau()
        If sedangMemuat Then Exit Sub
        tmrPratinjau.Stop()
        tmrPratinjau.Start()
    End Sub

    Private Sub tmrPratinjau_Tick(sender As Object, e As EventArgs) Handles tmrPratinjau.Tick
        ' The timer is stopped first so the preview is drawn once per pause, not repeatedly.
        tmrPratinjau.Stop()
        PerbaruiPratinjau()
    End Sub

    ''' <summary>
    ''' Preview sample order: the selected QSO, else the last QSO in the list, else a made-up QSO
    ''' with the current UTC date and time and the real station callsign.
    ''' </summary>
    Private Function Contoh() As DataKartuQsl
        If terpilih IsNot Nothing Then Return terpilih
        If semua.Count > 0 Then Return semua(semua.Count - 1)
        Return New DataKartuQsl With {.StasiunCall = stasiun, .KeCall = "YB0ABC",
               .Nama = "Contoh Nama", .Kegiatan = kegiatan,
               .Tanggal = DateTime.UtcNow.ToString("yyyy-MM-dd"), .Jam = DateTime.UtcNow.ToString("HH:mm:ss"),
               .Band = "2M", .Freq = "145.000", .Mode = "FM", .Rst = "59"}
    End Function

    Private Sub PerbaruiPratinjau()
        AmbilSetelan()
        Dim lt = KartuQsl.PathLatar()
        Dim lk = KartuQsl.PathLogoKanan()
        ' The caption shows only file names, with fallback wording when a path is empty.
        lblLatar.Text = (If(lt = "", "Latar: pemandangan bawaan", "Latar: " & Path.GetFileName(lt))) &
                        "     ·     Logo kanan: " & (If(lk = "", "tidak ada", Path.GetFileName(lk)))
        Try
            ' The old image is disposed only after the new one is assigned, so the picture box
            ' never shows a disposed image; if rendering throws, the old image stays and the error
            ' goes to the status label.
            Dim lama = picPratinjau.Image
            picPratinjau.Image = KartuQsl.Gambar(Contoh(), setelan)
            lama?.Dispose()
        Catch ex As Exception
            lblStatus.Text = "Gagal membuat pratinjau: " & ex.Message
        End Try
    End Sub

    Private Sub PilihGambar(jenis As String)
        Using dlg As New OpenFileDialog
            dlg.Title = If(jenis = "latar", "Pilih gambar latar QSL (paling pas 1500 x 1060 piksel)",
                                             "Pilih logo kanan (PNG transparan paling bagus)")
            dlg.Filter = "Gambar (*.jpg;*.jpeg;*.png;*.bmp)|*.jpg;*.jpeg;*.png;*.bmp"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Try
                ' The file is copied into a new Bitmap, and both are disposed at the end of the
                ' block; the saved files come from the copy.
                Using asli As Image = Image.FromFile(dlg.FileName), bmp As New Bitmap(asli)
                    KartuQsl.ResetGambar()
                    ' Existing files of this kind are removed first, so only the newly saved
                    ' background or logo is left under the fixed names.
                    HapusFile(jenis)
                    If jenis = "latar" Then
                        ' A PNG background keeps PNG format; any other source (JPG, JPEG, BMP) is
                        ' written as qsl_latar.jpg through SimpanJpg.
                        If Path.GetExtension(dlg.FileName).ToLower = ".png" Then
                            bmp.Save(Path.Combine(Application.StartupPath, "qsl_latar.png"), ImageFormat.Png)
                        Else
                            KartuQsl.SimpanJpg(bmp, Path.Combine(Application.StartupPath, "qsl_latar.jpg"))
                        End If
                    Else
                        ' The right-hand logo is saved as PNG whatever the source format.
                        bmp.Save(Path.Combine(Application.StartupPath, "qsl_logo.png"), ImageFormat.Png)
                    End If
                End Using
                PerbaruiPratinjau()
            Catch ex As Exception
                MessageBox.Show("Gagal memasang gambar: " & ex.Message, "QSL Card", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Sub HapusGambar(jenis As String)
        Try
            KartuQsl.ResetGambar()
            HapusFile(jenis)
        Catch ex As Exception
            MessageBox.Show("Gagal menghapus: " & ex.Message, "QSL Card", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        ' The preview is redrawn even when deletion failed, so the caption reflects whatever files
        ' remain.
        PerbaruiPratinjau()
    End Sub

    Private Sub HapusFile(jenis As String)
        ' For the background all three possible names are removed, covering both save formats and
        ' a .jpeg name; for the logo only the PNG.
        Dim daftar() As String = If(jenis = "latar",
            New String() {"qsl_latar.jpg", "qsl_latar.png", "qsl_latar.jpeg"},
            New String() {"qsl_logo.png"})
        For Each nf In daftar
            Dim p = Path.Combine(Application.StartupPath, nf)
            If File.Exists(p) Then File.Delete(p)
        Next
    End Sub

    Private Sub BuatQsl(sender As Object, e As EventArgs)
        AmbilSetelan()
        setelan.Simpan(kegiatan)

        Dim daftar As New List(Of DataKartuQsl)
        ' The selected QSO is used only when its option is checked and it exists; otherwise every
        ' QSO of the activity is exported.
        If rdoTerpilih.Checked AndAlso terpilih IsNot Nothing Then
            daftar.Add(terpilih)
        Else
            daftar.AddRange(semua)
        End If
        If daftar.Count = 0 Then
            MessageBox.Show("Belum ada QSO di kegiatan ini.", "QSL Card", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim indukFolder As String
        Using dlg As New FolderBrowserDialog With {.Description = "Pilih folder untuk menyimpan QSL Card"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            indukFolder = dlg.SelectedPath
        End Using

        ' Runs of non-alphanumeric characters become one underscore and edge underscores are
        ' trimmed, e.g. "Jambore Radio #5" gives "QSL_Jambore_Radio_5".
        Dim namaFolder = "QSL_" & Regex.Replace(kegiatan, "[^A-Za-z0-9]+", "_").Trim("_"c)
        ' An empty or all-symbol activity name would leave just "QSL_", so the station callsign is
        ' appended instead.
        If namaFolder = "QSL_" Then namaFolder = "QSL_" & stasiun
        Dim target = Path.Combine(indukFolder, namaFolder)

        Cursor = Cursors.WaitCursor
        Try
            ' CreateDirectory does nothing if the folder already exists, so repeated exports reuse
            ' it.
            Directory.CreateDirectory(target)
            For i As Integer = 0 To daftar.Count - 1
                ' Each card is rendered, saved and disposed before the next, so only one full
                ' bitmap is held at a time.
                Using bmp = KartuQsl.Gambar(daftar(i), setelan)
                    KartuQsl.SimpanJpg(bmp, Path.Combine(target, KartuQsl.NamaFile(daftar(i))))
                End Using
                lblStatus.Text = "Membuat kartu " & (i + 1) & " dari " & daftar.Count & "..."
                ' The loop runs on the UI thread, so Refresh forces the progress text to paint
                ' between cards.
                lblStatus.Refresh()
            Next
            ' Re-checks the all-QSO option, since the web box keeps its checked state while
            ' disabled.
            Dim buatWeb = (chkWeb.Checked AndAlso rdoSemua.Checked)
            If buatWeb Then KartuQsl.TulisHalamanWeb(target, stasiun, kegiatan, daftar)

            lblStatus.Text = daftar.Count & " QSL Card dibuat" & If(buatWeb, " + halaman download web.", ".")
            If MessageBox.Show(lblStatus.Text & Environment.NewLine & Environment.NewLine &
                               "Disimpan di:" & Environment.NewLine & target & Environment.NewLine & Environment.NewLine &
                               "Buka foldernya sekarang?", "QSL Card",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                ' The path is wrapped in quotes so folders containing spaces open correctly.
                Process.Start("explorer.exe", """" & target & """")
            End If
        Catch ex As Exception
            MessageBox.Show("Gagal membuat QSL Card: " & ex.Message, "QSL Card", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' The wait cursor is restored whether the export succeeded, failed, or stopped early.
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Siapkan kartu QSO TERPILIH: gambar disalin ke Clipboard (hi-res), lalu
    ''' WhatsApp dibuka. Di WA tinggal pilih chat & Ctrl+V - gambar yang muncul
    ''' kualitasnya sama dengan JPG hasil BUAT QSL.
    ''' </summary>
    Private Sub BagikanWa(sender As Object, e As EventArgs)
        AmbilSetelan()
        setelan.Simpan(kegiatan)

        ' The card shared is the one Contoh picks; the guard below stops before rendering when it
        ' would only be the made-up sample.
        Dim q As DataKartuQsl = Contoh()
        If terpilih Is Nothing AndAlso semua.Count = 0 Then
            MessageBox.Show("Belum ada QSO di kegiatan ini.", "Bagikan ke WA",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim fileJpg As String
        Try
            ' The JPG also goes to a subfolder of the user's Pictures folder, giving a file copy
            ' besides the clipboard image.
            Dim dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyPictures), "WDL Logger")
            Directory.CreateDirectory(dir)
            fileJpg = Path.Combine(dir, KartuQsl.NamaFile(q))
            Using bmp = KartuQsl.Gambar(q, setelan)
                KartuQsl.SimpanJpg(bmp, fileJpg)
                ' The clipboard is set inside the Using block, while the bitmap is still alive.
                Clipboard.SetImage(bmp)
            End Using
        Catch ex As Exception
            MessageBox.Show("Gagal menyiapkan kartu: " & ex.Message, "Bagikan ke WA",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End Try

        ' The instructions are shown before WhatsApp is launched, so the user reads them while the
        ' card is already on the clipboard.
        MessageBox.Show("QSL Card " & q.KeCall & " sudah DISALIN dan disimpan di:" & Environment.NewLine & fileJpg &
                        Environment.NewLine & Environment.NewLine &
                        "Setelah WhatsApp terbuka:" & Environment.NewLine &
                        "1. Pilih chat " & q.KeCall & " / grup" & Environment.NewLine &
                        "2. Klik kotak ketik pesan, tekan Ctrl+V" & Environment.NewLine &
                        "3. Tulis keterangan (kalau perlu) lalu Kirim",
                        "Bagikan ke WA", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Try
            Process.Start("whatsapp://")          ' aplikasi WhatsApp desktop (Windows)
        Catch
            Try
                ' If the desktop protocol cannot be started, the web version is tried; only when
                ' both fail is the user told to open it manually.
                Process.Start("https://web.whatsapp.com/")
            Catch ex2 As Exception
                MessageBox.Show("WhatsApp tidak bisa dibuka otomatis. Buka WhatsApp sendiri lalu tekan Ctrl+V di chat.",
                                "Bagikan ke WA", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Try
        End Try
    End Sub
End Class
