''' <summary>
''' Tests for QSL card output: how big the QR matrix is and how it draws, the text or link the QR
''' encodes, card drawing, per-event card settings saved under a name, and storage of DX lookup
''' accounts. The account test writes a real file under ApplicationData. It clears the private
''' shared _cache field of AkunDx before and after loading, so the load reads the file and later
''' tests start without that account.
''' </summary>
Public Class KartuQslTests
    <Fact>
    Public Sub QrKodeMemilihVersiTerkecil()
        ' A six-character payload gives a 21-module matrix, 20 characters give 25, and 300
        ' characters give Nothing because no size the encoder tries can hold them.
        Dim m = QrKode.Buat("YB1ABC")
        Assert.Equal(21, m.GetLength(0))
        ' Matches the standard finder pattern: the outer ring (0,6) and (6,0) is dark, the ring at
        ' (1,1) is light and the centre (3,3) is dark.
        Assert.True(m(0, 6) AndAlso m(6, 0) AndAlso Not m(1, 1) AndAlso m(3, 3))
        Assert.Equal(25, QrKode.Buat(New String("A"c, 20)).GetLength(0))
        Assert.Null(QrKode.Buat(New String("A"c, 300)))
        ' At 4 pixels per module, pixel (17,17) lies just past the first 16 pixels and must fall
        ' on a dark module, which shows that dark modules are drawn as opaque black.
        Using bmp = QrKode.KeGambar(m, 4)
            Assert.Equal(Color.Black.ToArgb(), bmp.GetPixel(4 * 4 + 1, 4 * 4 + 1).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub IsiQrTautanAtauTeks()
        Dim d As New DataKartuQsl With {.StasiunCall = "YB1ABC", .KeCall = "YC2/XYZ", .Tanggal = "2026-12-16", .Jam = "01:02",
                                        .Band = "40M", .Freq = "7.074", .Mode = "FT8", .Rst = "59"}
        Dim s As New SetelanKartuQsl
        ' With no LinkQr set, the payload is a single text line holding both calls, the date and
        ' time in UTC, band, frequency in MHz, mode, RST and the logger name.
        Assert.Equal("QSL YB1ABC > YC2/XYZ | 2026-12-16 01:02 UTC | 40M 7.074 MHz FT8 | RST 59 | SYRENIX Logger", KartuQsl.IsiQr(d, s))
        ' This link already has a query, so the contacted call is appended as &call=, with '/'
        ' percent-encoded as %2F.
        s.LinkQr = "https://qsl.example/cari?ev=1"
        Assert.Equal("https://qsl.example/cari?ev=1&call=YC2%2FXYZ", KartuQsl.IsiQr(d, s))
        ' A {CALL} placeholder is replaced in place by the encoded call, and nothing is appended.
        s.LinkQr = "https://qsl.example/{CALL}"
        Assert.Equal("https://qsl.example/YC2%2FXYZ", KartuQsl.IsiQr(d, s))
    End Sub

    <Fact>
    Public Sub GambarKartu()
        Dim d As New DataKartuQsl With {.StasiunCall = "YB1ABC", .KeCall = "YC2XYZ", .Tanggal = "2026-12-16", .Jam = "01:02",
                                        .Band = "40M", .Mode = "FT8", .Rst = "59"}
        ' Freq is left unset here, and the card still draws in landscape.
        Using bmp = KartuQsl.Gambar(d, New SetelanKartuQsl With {.Judul1 = "KONTES"})
            Assert.True(bmp.Width > bmp.Height)
        End Using
    End Sub

    <Fact>
    Public Sub SetelanKartuPerKegiatan()
        Dim s As New SetelanKartuQsl With {.Judul1 = "JUDUL A", .Judul2 = "", .LinkQr = "https://x.example", .TampilQr = False, .SubJudul = "baris" & vbLf & "dua"}
        ' The setting is saved as "Kontes A" and read back as "kontes-a", so the name lookup must
        ' treat case and space-versus-hyphen the same. The line feed in SubJudul comes back as a
        ' space, and the empty Judul2 stays empty.
        s.Simpan("Kontes A")
        Dim a = SetelanKartuQsl.Baca("kontes-a")
        Assert.Equal({"JUDUL A", "", "https://x.example", "False", "baris dua"}, {a.Judul1, a.Judul2, a.LinkQr, CStr(a.TampilQr), a.SubJudul})
        ' This name was never saved, yet its words still fill the titles: "Kontes HUT RI ke 80
        ' Tahun" is split into "Kontes HUT RI" and "ke 80 Tahun".
        Dim b = SetelanKartuQsl.Baca("Kontes HUT RI ke 80 Tahun")
        Assert.Equal({"Kontes HUT RI", "ke 80 Tahun"}, {b.Judul1, b.Judul2})
    End Sub

    <Fact>
    Public Sub AkunDxSandiDisamarkan()
        ' The user name has padding spaces and the password contains '=', so the round trip checks
        ' both trimming and escaping.
        Dim a As New AkunDx With {.QrzUser = " yb1abc ", .QrzPass = "rahasia=1", .HamUser = "ham", .HamPass = "", .PakaiCallook = False}
        a.Simpan()
        Dim f = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SYRENIXLogger", "akun_dx.txt")
        Assert.DoesNotContain("rahasia", File.ReadAllText(f))
        GetType(AkunDx).GetField("_cache", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        Dim m = AkunDx.Muat()
        ' On reload the user name is trimmed and the password, including '=', comes back exactly.
        Assert.Equal({"yb1abc", "rahasia=1", "ham", "", "False"}, {m.QrzUser, m.QrzPass, m.HamUser, m.HamPass, CStr(m.PakaiCallook)})
        File.Delete(f)
        GetType(AkunDx).GetField("_cache", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub
End Class
