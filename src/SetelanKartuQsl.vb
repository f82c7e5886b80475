Public Class DataKartuQsl
    Public StasiunCall As String = ""
    Public OpCall As String = ""      ' MYCALL — Call Sign Operator
    Public OpNama As String = ""      ' OP NAME — Nama Operator pemilik kartu
    Public Kegiatan As String = ""
    Public KeCall As String = ""      ' CALLSIGN — milik stasiun penerima QSO
    Public Nama As String = ""        ' NAME — nama penerima
    Public Tanggal As String = ""
    Public Jam As String = ""
    Public Band As String = ""
    Public Freq As String = ""
    Public Mode As String = ""
    Public Rst As String = ""
    Public Remarks As String = ""
End Class

' Setelan kartu QSL — DISIMPAN TERPISAH dari data QSO.
' Desain kartu (judul, logo, teks) ditentukan sendiri oleh user.
Public Class SetelanKartuQsl
    Public Judul1 As String = ""       ' judul besar baris 1 (per-kegiatan)
    Public Judul2 As String = ""       ' judul besar baris 2 (per-kegiatan, opsional)
    Public SubJudul As String = ""     ' sub-judul
    Public Logo1 As String = "ORARI"  ' lingkaran kiri
    Public Logo2 As String = ""        ' lingkaran kanan
    ' Teks pesan standar.
    Public RemarksBawaan As String = "TNX QSO 73"
    ' URL untuk QR kartu.
    Public LinkQr As String = ""
    Public TulisHeader As Boolean = True  ' apakah teks header ditulis
    Public TampilQr As Boolean = True     ' apakah blok QR ditampilkan

    ' Simpan pada file milik pengguna:
    ' %APPDATA%\WDLLogger\qsl_setelan.txt  (UTF-8, satu pasang KUNCI=NILAI per baris)
    Private Shared Function FileSetelan() As String
        Dim dir As String = System.IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "WDLLogger")
        System.IO.Directory.CreateDirectory(dir)
        Return System.IO.Path.Combine(dir, "qsl_setelan.txt")
    End Function

    Private Shared Function Kunci(ByVal kegiatan As String) As String
        ' Runs of characters other than A-Z and 0-9 collapse to "_". For example, "Kontes HUT-RI
        ' 80" gives "KONTES_HUT_RI_80", so "a-b" and "A B" share one key.
        Return System.Text.RegularExpressions.Regex.Replace(If(kegiatan, "").ToUpper(), "[^A-Z0-9]+", "_")
    End Function

    ' Muat setelan kartu untuk kegiatan ini.
    Public Shared Function Baca(ByVal kegiatan As String) As SetelanKartuQsl
        Dim map As New System.Collections.Generic.Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Try
            If System.IO.File.Exists(FileSetelan()) Then
                For Each baris In System.IO.File.ReadAllLines(FileSetelan(), System.Text.Encoding.UTF8)
                    Dim tanda As Integer = baris.IndexOf("="c)
                    ' Only the first '=' splits, so values may contain '='. Lines without '=' or
                    ' starting with it are skipped, and a repeated key keeps its last value.
                    If tanda > 0 Then map(baris.Substring(0, tanda)) = baris.Substring(tanda + 1)
                Next
            End If
        Catch
        End Try

        Dim hasil As New SetelanKartuQsl
        Dim ambil = Function(k As String, bawaan As String) If(map.ContainsKey(k), map(k), bawaan)
        hasil.SubJudul = ambil("SubJudul", hasil.SubJudul)
        hasil.Logo1 = ambil("Logo1", hasil.Logo1)
        hasil.Logo2 = ambil("Logo2", hasil.Logo2)
        hasil.RemarksBawaan = ambil("RemarksBawaan", hasil.RemarksBawaan)
        hasil.LinkQr = ambil("LinkQr", hasil.LinkQr)
        ' A missing key or any value other than "0" means on.
        hasil.TulisHeader = ambil("TulisHeader", "1") <> "0"
        hasil.TampilQr = ambil("TampilQr", "1") <> "0"

        Dim kunciKegiatan As String = Kunci(kegiatan)
        ' A stored Judul1, even an empty one, stops the automatic split. Judul2 is only read
        ' alongside it.
        If map.ContainsKey("Judul1@" & kunciKegiatan) Then
            hasil.Judul1 = map("Judul1@" & kunciKegiatan)
            hasil.Judul2 = ambil("Judul2@" & kunciKegiatan, "")
        Else
            ' Jika tidak ada, pecah otomatis judul kegiatan jadi dua baris.
            SetelanKartuQsl.BagiJudul(If(kegiatan, ""), hasil.Judul1, hasil.Judul2)
        End If
        Return hasil
    End Function

    ' Simpan setelan milik pengguna (disimpan per "Kegiatan" agar teks judul tetap spesifik).
    Public Sub Simpan(ByVal kegiatan As String)
        Try
            Dim map As New System.Collections.Generic.Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' The existing file is reread first so other activities' titles and unknown keys
            ' survive the full rewrite.
            If System.IO.File.Exists(FileSetelan()) Then
                For Each baris In System.IO.File.ReadAllLines(FileSetelan(), System.Text.Encoding.UTF8)
                    Dim tanda As Integer = baris.IndexOf("="c)
                    If tanda > 0 Then map(baris.Substring(0, tanda)) = baris.Substring(tanda + 1)
                Next
            End If
            ' Each entry must stay on one line, because a CR or LF in a value would break it into
            ' a bad line when the file is read back.
            Dim satuBaris = Function(v As String) If(v, "").Replace(vbCr, " ").Replace(vbLf, " ")
            map("SubJudul") = satuBaris(SubJudul)
            map("Logo1") = satuBaris(Logo1)
            map("Logo2") = satuBaris(Logo2)
            map("RemarksBawaan") = satuBaris(RemarksBawaan)
            map("LinkQr") = satuBaris(LinkQr)
            map("TulisHeader") = If(TulisHeader, "1", "0")
            map("TampilQr") = If(TampilQr, "1", "0")
            Dim kunciKegiatan As String = Kunci(kegiatan)
            map("Judul1@" & kunciKegiatan) = satuBaris(Judul1)
            map("Judul2@" & kunciKegiatan) = satuBaris(Judul2)
            System.IO.File.WriteAllLines(FileSetelan(),
                map.Select(Function(kv) kv.Key & "=" & kv.Value).ToArray(), New System.Text.UTF8Encoding(False))
        Catch
        End Try
    End Sub

    ' Bagi nama kegiatan menjadi jeda pada posisi spasi yang paling mendekati
    ' bagian tengah sehingga kedua baris terlihat hampir seimbang dan tetap
    ' rapi pada kartu QSL.
    Public Shared Sub BagiJudul(ByVal teks As String, ByRef baris1 As String, ByRef baris2 As String)
        Dim bersih As String = System.Text.RegularExpressions.Regex.Replace(If(teks, "").Trim(), "\s+", " ")
        baris1 = bersih
        baris2 = ""
        Dim kata() As String = bersih.Split(" "c)
        If kata.Length < 3 Then Return
        ' Names under three words or up to 18 characters stay on one line.
        If bersih.Length <= 18 Then Return
        Dim jeda As Integer = 1, selisih As Integer = Integer.MaxValue
        For posisi As Integer = 1 To kata.Length - 1
            Dim kiri As String = String.Join(" ", kata.Take(posisi))
            Dim kanan As String = String.Join(" ", kata.Skip(posisi))
            ' For "KONTES HUT RI KE 80", the break after word 2 gives 10 vs 8 characters, a
            ' difference of 2, which is the smallest.
            Dim d As Integer = Math.Abs(kiri.Length - kanan.Length)
            ' Strict < keeps the earliest break on ties.
            If d < selisih Then
                selisih = d
                jeda = posisi
            End If
        Next
        baris1 = String.Join(" ", kata.Take(jeda))
        baris2 = String.Join(" ", kata.Skip(jeda))
    End Sub

End Class
