''' <summary>
''' Kirim QSO ke aplikasi QSLku di ponsel lewat kode QR: satu QSO per QR, maju/mundur,
''' dan tanda "terkirim" yang disimpan per kunci QSO di folder AppData SYRENIXLogger.
''' </summary>
Public Class FrmKirimQslku
    Inherits Form

    ''' <summary>
    ''' The QSOs shown in the list. This form overwrites each item's Status and Pesan fields.
    ''' </summary>
    Private ReadOnly daftar As List(Of QsoKirim)
    Private ReadOnly kegiatanId As Integer
    Private ReadOnly stasiun As String
    ''' <summary>
    ''' Keys of the QSOs marked as sent. They are loaded from a text file with one key per line and
    ''' rewritten on every toggle.
    ''' </summary>
    Private ReadOnly terkirim As HashSet(Of String)
    ''' <summary>
    ''' Index of the QSO being shown. Tampilkan keeps it in 0..Count-1 whenever the list is not
    ''' empty.
    ''' </summary>
    Private posisi As Integer
    ''' <summary>
    ''' The last QR matrix built, or Nothing when the text did not fit.
    ''' </summary>
    Private matriks As Boolean(,)

    Private ReadOnly lvQso As New ListView()
    Private ReadOnly picQr As New PictureBox()
    Private ReadOnly lblQso As New Label()
    Private ReadOnly txtPesan As New TextBox()
    Private ReadOnly btnSebelum As New Button()
    Private ReadOnly btnBerikut As New Button()
    Private ReadOnly btnTandai As New Button()

    Public Sub New(daftar As List(Of QsoKirim), terpilih As QsoKirim, kegiatanId As Integer, stasiun As String)
        Me.daftar = If(daftar, New List(Of QsoKirim)())
        Me.kegiatanId = kegiatanId
        Me.stasiun = If(stasiun, "").Trim().ToUpper()
        terkirim = MuatTerkirim()
        For Each q In Me.daftar
            ' Status is rebuilt from the saved set, so marks made in earlier sessions appear in
            ' the list.
            q.Status = If(terkirim.Contains(q.Kunci(kegiatanId)), "Terkirim", "")
        Next
        If terpilih IsNot Nothing Then
            Dim kunci = terpilih.Kunci(kegiatanId)
            ' FindIndex gives -1 when the chosen QSO is not in the list, and Max turns that into
            ' the first item.
            posisi = Math.Max(0, Me.daftar.FindIndex(Function(q) q.Kunci(kegiatanId) = kunci))
        End If

        Dim btnTutup As New Button()
        GayaDialog.SiapkanDialog(Me, "Kirim QSL ke QSLku (QR)", 900, 560, btnTutup, "Tutup", False)
        ' Tutup closes with OK. No Batal button exists because SiapkanDialog gets False for it.
        btnTutup.DialogResult = DialogResult.OK
        CancelButton = btnTutup

        lvQso.View = View.Details
        lvQso.FullRowSelect = True
        lvQso.HideSelection = False
        lvQso.MultiSelect = False
        lvQso.Location = New Point(14, 14)
        lvQso.Size = New Size(500, 480)
        ' Each entry is "header:width", split at ':' into the column title and its pixel width.
        For Each k In {"Callsign:95", "Tanggal:85", "Jam:50", "Band:50", "Mode:50", "RST:60", "Status:80"}
            lvQso.Columns.Add(k.Split(":"c)(0), CInt(k.Split(":"c)(1)))
        Next
        For Each q In Me.daftar
            lvQso.Items.Add(New ListViewItem({q.KeCall, q.Tanggal, q.Jam, q.Band, q.Mode, q.RstSent & "/" & q.RstRcvd, q.Status}))
        Next
        Controls.Add(lvQso)

        picQr.Location = New Point(530, 14)
        picQr.Size = New Size(356, 300)
        picQr.SizeMode = PictureBoxSizeMode.Zoom
        picQr.BackColor = Color.White
        Controls.Add(picQr)
        lblQso.Location = New Point(530, 320)
        lblQso.Size = New Size(356, 40)
        lblQso.TextAlign = ContentAlignment.MiddleCenter
        lblQso.Font = New Font("Consolas", 10, FontStyle.Bold)
        Controls.Add(lblQso)
        Controls.Add(New Label() With {.Text = "Pesan (opsional):", .Location = New Point(530, 368), .AutoSize = True})
        txtPesan.Location = New Point(530, 388)
        txtPesan.Width = 356
        txtPesan.MaxLength = 60
        Controls.Add(txtPesan)

        For Each b In {btnSebelum, btnTandai, btnBerikut}
            b.Size = New Size(112, 32)
            ' Only the middle mark button gets the primary colors.
            GayaDialog.TombolDialog(b, b Is btnTandai)
            Controls.Add(b)
        Next
        btnSebelum.Text = "◀ Sebelumnya" : btnSebelum.Location = New Point(530, 424)
        btnTandai.Location = New Point(652, 424)
        btnBerikut.Text = "Berikutnya ▶" : btnBerikut.Location = New Point(774, 424)
        Controls.Add(New Label() With {.Location = New Point(530, 462), .Size = New Size(356, 36), .ForeColor = Color.DimGray,
            .Text = "Buka QSLku di ponsel, pindai QR, lalu tandai terkirim dan lanjut ke QSO berikutnya."})

        AddHandler btnSebelum.Click, Sub() Tampilkan(posisi - 1)
        AddHandler btnBerikut.Click, Sub() Tampilkan(posisi + 1)
        AddHandler btnTandai.Click, Sub() TandaiTerkirim()
        ' The message is part of the QR text, so every edit rebuilds the QR at once.
        AddHandler txtPesan.TextChanged, Sub() Tampilkan(posisi)
        AddHandler lvQso.SelectedIndexChanged, Sub()
                                                   ' The index check stops a loop: Tampilkan selects
                                                   ' the row itself, which raises this event again with
                                                   ' the same index.
                                                   If lvQso.SelectedIndices.Count > 0 AndAlso lvQso.SelectedIndices(0) <> posisi Then Tampilkan(lvQso.SelectedIndices(0))
                                               End Sub
        Tampilkan(posisi)
    End Sub

    ''' <summary>Isi QR satu QSO: satu baris teks biasa, diakhiri kunci deduplikasi.</summary>
    Private Function TeksQr(q As QsoKirim) As String
        ' The message sits just before the key, so a longer message enlarges the text and can make
        ' it too long for a QR code.
        Return "QSL " & stasiun & " > " & q.KeCall & " | " & q.Tanggal & " " & q.Jam & " UTC | " &
               q.Band & " " & q.Mode & " | RST " & q.RstSent & "/" & q.RstRcvd & " | " & q.Nama & " | " &
               q.Pesan & " | " & q.Kunci(kegiatanId)
    End Function

    Private Sub Tampilkan(i As Integer)
        If daftar.Count = 0 Then
            lblQso.Text = "Belum ada QSO."
            btnSebelum.Enabled = False : btnBerikut.Enabled = False : btnTandai.Enabled = False
            btnTandai.Text = "✔ Terkirim"
            Return
        End If
        ' Clamps the requested index, so going back from 0 stays at 0 and going forward from the
        ' last item stays there.
        posisi = Math.Max(0, Math.Min(daftar.Count - 1, i))
        Dim q = daftar(posisi)
        ' The current message box text is copied onto whichever QSO is shown, so moving to another
        ' QSO gives it the same message.
        q.Pesan = txtPesan.Text.Trim()
        matriks = QrKode.Buat(TeksQr(q))
        ' The old image is disposed only after the new one is assigned, so the picture box never
        ' holds a disposed image.
        Dim lama = picQr.Image
        picQr.Image = If(matriks Is Nothing, Nothing, QrKode.KeGambar(matriks, 8))
        If lama IsNot Nothing Then lama.Dispose()
        lblQso.Text = (posisi + 1) & "/" & daftar.Count & "  " & q.KeCall & "  " & q.Band & " " & q.Mode &
                      If(matriks Is Nothing, vbCrLf & "Teks terlalu panjang untuk QR", "")
        btnTandai.Text = If(q.Status = "Terkirim", "Batal tandai", "✔ Terkirim")
        btnSebelum.Enabled = posisi > 0
        btnBerikut.Enabled = posisi < daftar.Count - 1
        ' Selects the row only when it is not already selected, which avoids a second
        ' SelectedIndexChanged for the same row.
        If lvQso.Items.Count > posisi AndAlso (lvQso.SelectedIndices.Count = 0 OrElse lvQso.SelectedIndices(0) <> posisi) Then
            lvQso.Items(posisi).Selected = True
            lvQso.EnsureVisible(posisi)
        End If
    End Sub

    Private Sub TandaiTerkirim()
        If daftar.Count = 0 Then Return
        Dim q = daftar(posisi)
        Dim kunci = q.Kunci(kegiatanId)
        ' Toggles the mark: a key already present is removed, and an absent key is added.
        If terkirim.Contains(kunci) Then terkirim.Remove(kunci) Else terkirim.Add(kunci)
        q.Status = If(terkirim.Contains(kunci), "Terkirim", "")
        ' Sub-item 6 is the Status column, the seventh in the header list.
        lvQso.Items(posisi).SubItems(6).Text = q.Status
        SimpanTerkirim()
        ' After marking a QSO as sent the view moves to the next one. After unmarking it stays on
        ' the same QSO.
        Tampilkan(If(q.Status = "Terkirim", posisi + 1, posisi))
    End Sub

    Private Shared Function FileTerkirim() As String
        Dim folder As String = System.IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SYRENIXLogger")
        ' CreateDirectory does nothing when the folder exists. Calling it here means the later
        ' write does not fail on a missing folder.
        System.IO.Directory.CreateDirectory(folder)
        Return System.IO.Path.Combine(folder, "qslku_terkirim.txt")
    End Function

    Private Shared Function MuatTerkirim() As HashSet(Of String)
        Dim hasil As New HashSet(Of String)()
        Try
            If System.IO.File.Exists(FileTerkirim()) Then
                ' Blank lines are skipped. Any read error leaves the set empty without a message.
                hasil.UnionWith(System.IO.File.ReadAllLines(FileTerkirim(), System.Text.Encoding.UTF8).Where(Function(b) b <> ""))
            End If
        Catch
        End Try
        Return hasil
    End Function

    Private Sub SimpanTerkirim()
        Try
            ' Writes the whole set without a byte-order mark. Line order follows the HashSet's
            ' enumeration.
            System.IO.File.WriteAllLines(FileTerkirim(), terkirim.ToArray(), New System.Text.UTF8Encoding(False))
        Catch ex As Exception
            MessageBox.Show("Tanda terkirim gagal disimpan: " & ex.Message, "Kirim QSL", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
