''' <summary>
''' Tests for callsign lookup: resolving the country from the prefix alone when no online account is
''' used, reducing a portable call to its base, importing a CSV callbook into a fresh database, and
''' refusing empty input. TanpaAkun puts an account with Callook turned off into the private AkunDx
''' cache, so the lookup that follows does not use credentials saved on disk.
''' </summary>
Public Class LookupTests
    ''' <summary>
    ''' The injected AkunDx keeps every other field at its default, and only PakaiCallook is forced
    ''' to False.
    ''' </summary>
    Private Shared Sub TanpaAkun()
        Dim cache = GetType(AkunDx).GetField("_cache", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim a As New AkunDx() With {.PakaiCallook = False}
        cache.SetValue(Nothing, a)
    End Sub

    <Fact>
    Public Sub CariTanpaAkunMemberiNegaraDariPrefix()
        TanpaAkun()
        ' Input with spaces, lowercase letters and a /p suffix still resolves. The source is
        ' "prefix" and not the internet, and for a call outside Indonesia Provinsi falls back to
        ' the country name.
        Dim h = DxLookup.Cari(" ja1xyz/p ")
        Assert.True(h.Ditemukan)
        Assert.Equal("Japan", h.Negara)
        Assert.Equal("prefix", h.Sumber)
        Assert.False(h.DitemukanInternet)
        Assert.Equal("Japan", h.Provinsi)
        Assert.False(DxLookup.Cari("").Ditemukan)
    End Sub

    <Fact>
    Public Sub CallDasarDanPrefixPortabel()
        ' CallDasar drops a leading prefix such as 9M2/ and a suffix such as /MM, and returns the
        ' call in uppercase.
        Assert.Equal("YB1ABC", DxLookup.CallDasar("9M2/yb1abc"))
        Assert.Equal("G3XYZ", DxLookup.CallDasar("G3XYZ/MM"))
        Assert.Equal("Indonesia", DxLookup.NegaraDariPrefix("YB1ABC/P"))
        Assert.Equal("Australia", DxLookup.NegaraDariPrefix("VK2ABC"))
        ' VK9NA gives Norfolk Island while VK2ABC gives Australia, so the longer matching prefix
        ' wins.
        Assert.Equal("Norfolk Island", DxLookup.NegaraDariPrefix("VK9NA"))
        ' A prefix before the slash decides the country, so 9M2/YB1ABC is not Indonesia. A suffix
        ' after the slash, as in YB1ABC/P, leaves the country unchanged.
        Assert.NotEqual("Indonesia", DxLookup.NegaraDariPrefix("9M2/YB1ABC"))
        ' An unknown prefix returns an empty string, not Nothing.
        Assert.Equal("", DxLookup.NegaraDariPrefix("Q1"))
        Assert.False(DxLookup.IsIndonesia("9M2/YB1ABC"))
        Assert.True(DxLookup.IsIndonesia("YB1ABC/P"))
    End Sub

    <Fact>
    Public Sub ImporCsvExcelDenganTitikKoma()
        DatabaseBaru()
        Dim f = Path.GetTempFileName()
        ' The file starts with a BOM, uses ';' as the separator, quotes a header name and quotes a
        ' field that contains ';'. The row with an empty callsign is skipped, so only 2 rows are
        ' imported.
        File.WriteAllText(f, ChrW(&HFEFF) & "Nama;""Callsign"";Kota;Grid" & vbCrLf &
                             """Budi; S"";yc2xyz;Semarang;oi62" & vbCrLf &
                             "Tanpa call;;Solo;" & vbCrLf &
                             "Andi;YB1ABC;;" & vbCrLf)
        Try
            Assert.Equal(2, CallbookCsvIO.ImporCallbookCsv(f))
        Finally
            File.Delete(f)
        End Try
        Dim r = Database.CariCallbook("YC2XYZ")
        ' The grid is stored in uppercase, and the Provinsi column, which is absent from the file,
        ' reads back as an empty string.
        Assert.Equal({"Budi; S", "Semarang", "OI62", ""}, {r("Nama"), r("Kota"), r("Grid"), r("Provinsi")})
        Assert.Equal(2, Database.HitungCallbook())
    End Sub

    <Fact>
    Public Sub ImporTanpaKolomCallsignDitolak()
        DatabaseBaru()
        ' Without a Callsign column the import throws, the message names the column, and no rows
        ' are written.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() CallbookCsvIO.ImporDariTeksCsv("Nama,Kota" & vbLf & "Budi,Solo"))
        Assert.Contains("Callsign", ex.Message)
        Assert.Equal(0, Database.HitungCallbook())
    End Sub

    <Fact>
    Public Sub CariCallsignKosongTidakKeServer()
        ' A call made only of spaces returns at once with a "Callsign kosong." error, so .Result
        ' does not wait on a server.
        Dim h = CallsignLookup.CariCallsignAsync("  ").Result
        Assert.False(h.Ditemukan)
        Assert.Equal("Callsign kosong.", h.PesanError)
    End Sub
End Class
