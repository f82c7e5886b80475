''' <summary>
''' Tests the Database module against a real database file rather than mocks, checking what each
''' call stores and returns through the same module's read calls. The constructor recreates the file
''' through Bantu.DatabaseBaru, and xUnit builds a new instance for every fact, so each test starts
''' from an empty schema. Tests in the assembly run one at a time because of the CollectionBehavior
''' attribute in Bantu, which matters since every test shares the single Database.DbPath file.
''' </summary>
Public Class DatabaseTests
    Public Sub New()
        DatabaseBaru()
    End Sub

    <Fact>
    Public Sub QsoDisimpanDanDuplikatDikenali()
        Dim id = CInt(Database.InsertKegiatan("Kontes", "yb1abc", "yb1abc", "oi33"))
        Database.TambahQSO(id, "YC2XYZ", "40M", "7.074", "FT8", "20261216", "010203", "59", "59", "Budi", "JATENG", "", "SEMARANG", "OI62")
        Dim dt = Database.AmbilSemuaQSO(id)
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("SEMARANG", dt.Rows(0)("Kota"))
        ' The duplicate check is expected to ignore case and surrounding spaces in the callsign
        ' but to need the same band, mode and date, so 20M instead of 40M, or 20261217 instead of
        ' 20261216, gives Nothing.
        Assert.NotNull(Database.CekDuplikatQSO(id, " yc2xyz ", "40M", "FT8", "20261216"))
        Assert.Null(Database.CekDuplikatQSO(id, "YC2XYZ", "20M", "FT8", "20261216"))
        Assert.Null(Database.CekDuplikatQSO(id, "YC2XYZ", "40M", "FT8", "20261217"))
    End Sub

    <Fact>
    Public Sub RiwayatDanStatistikLintasKegiatan()
        Dim a = CInt(Database.InsertKegiatan("A", "YB1ABC", "", ""))
        Dim b = CInt(Database.InsertKegiatan("B", "YB1ABC", "", ""))
        Database.TambahQSO(a, "YC2XYZ", "40M", "7.074", "FT8", "20261215", "0100", "59", "59", "", "", "")
        Database.TambahQSO(b, "YC2XYZ", "20M", "14.074", "FT8", "20261216", "0200", "59", "59", "", "", "")
        Database.TambahQSO(b, "YD3QQ", "20M", "14.074", "SSB", "20261216", "0300", "59", "59", "", "", "")
        ' YC2XYZ was logged once in A and once in B, so the count of 2 shows history spans
        ' kegiatan and matches the callsign without regard to case.
        Assert.Equal(2, Database.HitungRiwayatCallsign("yc2xyz"))
        ' With a limit of 1 the single row expected is the 20M contact of 20261216, the later of
        ' the two, so history is expected newest first.
        Dim riwayat = Database.AmbilRiwayatCallsign("YC2XYZ", 1)
        Assert.Equal(1, riwayat.Rows.Count)
        Assert.Equal("20M", riwayat.Rows(0)("Band"))
        Dim total, unik, band As Integer
        Database.AmbilStatistik(b, total, unik, band)
        ' In B: 2 contacts, 2 different calls (YC2XYZ and YD3QQ), and 1 band, since both were on
        ' 20M.
        Assert.Equal({2, 2, 1}, {total, unik, band})
        ' The fourth argument filters by mode; only YD3QQ was SSB, and only it matches the
        ' callsign text "YD3".
        Assert.Equal(1, Database.AmbilSemuaQSO(b, "YD3").Rows.Count)
        Assert.Equal(1, Database.AmbilSemuaQSO(b, "", "", "SSB").Rows.Count)
    End Sub

    <Fact>
    Public Sub HanyaKegiatanPertamaMengambilQsoTanpaKegiatan()
        Database.TambahQSO("YC2XYZ", "40M", "7.074", "FT8", "20261216", "0100", "59", "59", "", "", "")
        Dim pertama = CInt(Database.InsertKegiatan("Satu", "YB1ABC", "", ""))
        Database.TambahQSO("YD3QQ", "40M", "7.074", "FT8", "20261216", "0200", "59", "59", "", "", "")
        Dim kedua = CInt(Database.InsertKegiatan("Dua", "YB1ABC", "", ""))
        ' The contact logged before any kegiatan existed is expected to join the first kegiatan
        ' created, while YD3QQ, logged after it, stays without a kegiatan (id 0) and the second
        ' kegiatan does not take it.
        Assert.Equal(1, Database.AmbilSemuaQSO(pertama).Rows.Count)
        Assert.Equal(0, Database.AmbilSemuaQSO(kedua).Rows.Count)
        Assert.Equal(1, Database.AmbilSemuaQSO(0).Rows.Count)
        Database.DeleteKegiatan(pertama)
        ' Deleting the first kegiatan is expected to remove its contacts too, so YC2XYZ leaves the
        ' call history.
        Assert.Equal(0, Database.HitungRiwayatCallsign("YC2XYZ"))
    End Sub

    <Fact>
    Public Sub CallbookTidakMenimpaYangSudahAda()
        Database.SimpanCallbook("yb1abc", "Andi", "DKI", "kenal di kontes", "JAKARTA", "OI33JS")
        ' Hasil cari: catatan tetap, nilai kosong dan grid tak sah tidak menghapus.
        Database.SimpanHasilCariKeCallbook("YB1ABC", "Andi W", "", "", "XX99")
        Dim r = Database.CariCallbook("yb1abc")
        Assert.Equal({"Andi W", "DKI", "kenal di kontes", "JAKARTA", "OI33JS"},
                     {r("Nama"), r("Provinsi"), r("Catatan"), r("Kota"), r("Grid")})
        ' Impor banyak: catatan/kota/grid kosong mempertahankan yang lama.
        Database.SimpanCallbookBanyak(New List(Of Dictionary(Of String, String)) From {
            New Dictionary(Of String, String) From {{"Callsign", "YB1ABC"}, {"Nama", "Andi"}, {"Provinsi", "JABAR"}, {"Catatan", ""}}})
        r = Database.CariCallbook("YB1ABC")
        Assert.Equal({"JABAR", "kenal di kontes", "JAKARTA", "OI33JS"}, {r("Provinsi"), r("Catatan"), r("Kota"), r("Grid")})
        ' SimpanCallbook dengan grid kosong menghapus grid; Nothing mempertahankannya.
        Database.SimpanCallbook("YB1ABC", "Andi", "JABAR", "", "", Nothing)
        Assert.Equal("OI33JS", Database.CariCallbook("YB1ABC")("Grid"))
        Database.SimpanCallbook("YB1ABC", "Andi", "JABAR", "", "", "")
        Assert.Equal("", Database.CariCallbook("YB1ABC")("Grid"))
        ' Every write above used the same callsign in different cases, and they all land on one
        ' callbook row.
        Assert.Equal(1, Database.HitungCallbook())
    End Sub

    <Fact>
    Public Sub GridDirapikanAtauDitolak()
        Assert.Equal("AB12CD", Database.RapikanGrid(" ab12cd"))
        Assert.Equal("OI33", Database.RapikanGrid("oi33"))
        Assert.Equal("", Database.RapikanGrid("AB1"))
        ' ST12 is refused because a Maidenhead field letter must lie in A to R; AB1 is refused for
        ' its length, as only 4 or 6 characters are accepted.
        Assert.Equal("", Database.RapikanGrid("ST12"))
        Assert.Equal("", Database.RapikanGrid(Nothing))
    End Sub
End Class
