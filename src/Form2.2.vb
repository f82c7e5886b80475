Partial Public Class Form2
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Nothing awaits an Async Sub, so any exception from the update must be caught here.
    ''' </summary>
    Private Async Sub btnUpdateServer_Click(sender As Object, e As EventArgs)
        Dim jawab = MessageBox.Show("Ambil data Callbook terbaru dari server sekarang?" & vbCrLf &
            "Data yang sudah ada akan diperbarui/ditambah (data lama tidak hilang, kecuali callsign-nya cocok dan datanya berubah).",
            "Update Data", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If jawab <> DialogResult.Yes Then Exit Sub

        ' The button stays disabled while the download runs so updates cannot overlap. Finally
        ' re-enables it after both success and failure.
        Me.btnUpdateServer.Enabled = False
        Dim kursorLama = Me.Cursor
        Me.Cursor = Cursors.WaitCursor
        lblJumlah.Text = "Sedang mengunduh & memasang data dari server..."

        Try
            Dim jumlah As Integer = Await CallbookCsvIO.UpdateCallbookDariServerAsync()
            MuatDaftar()
            MessageBox.Show(CStr(jumlah) & " entry berhasil diperbarui dari server.",
                            "Update Berhasil", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Gagal update dari server: " & ex.Message & vbCrLf & vbCrLf &
                            "Pastikan koneksi internet aktif dan server bisa diakses. " &
                            "Kalau masih gagal, bisa pakai tombol 'Import CSV (Excel)' sebagai cadangan.",
                            "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' The list is reloaded after a failure too, so it shows whatever the database now
            ' holds.
            MuatDaftar()
        Finally
            Me.Cursor = kursorLama
            Me.btnUpdateServer.Enabled = True
        End Try
    End Sub
End Class
