''' <summary>
''' Tests the logbook windows by building them in code and driving their private members through the
''' Refleksi helpers, so a renamed private field or routine breaks the test at run time, not at
''' compile time. Form1Kegiatan makes a main window behave as if a kegiatan were open. Most tests
''' first recreate the database with DatabaseBaru, then log contacts through Database and check what
''' the window writes, reads, counts or draws. The QSL test also deletes a file that the dialog
''' keeps under the user's application data folder, so that runs do not see each other's marks.
''' </summary>
Public Class JendelaTests
    ''' <summary>
    ''' The fields are set directly instead of through the window's own selection path; if a name no
    ''' longer matches a field of Form1, GetField returns Nothing and the SetValue call throws
    ''' NullReferenceException.
    ''' </summary>
    Private Shared Function Form1Kegiatan(id As Integer) As Form1
        Dim f As New Form1()
        Isi(f, "kegiatanId", id)
        Isi(f, "kegiatanNama", "Kontes Uji")
        Isi(f, "kegiatanCallsignStasiun", "YB1ABC")
        Isi(f, "kegiatanCallsignOperator", "YB1OPR")
        Isi(f, "kegiatanGrid", "OI33")
        Return f
    End Function

    <Fact>
    Public Sub AdifEksporLaluImporDikenaliDuplikat()
        DatabaseBaru()
        Dim id = CInt(Database.InsertKegiatan("Kontes Uji", "YB1ABC", "YB1OPR", "OI33"))
        ' Dates and times carry separators here, and the name holds a non-ASCII letter, so the
        ' export must compact them and the UTF-8 bytes must survive the round trip.
        Database.TambahQSO(id, "YC2XYZ", "20M", "14.074", "FT8", "2026-12-16", "01:02:03", "-10", "-12", "Budi Ç", "", "", "SEMARANG", "OI62")
        Database.TambahQSO(id, "JA1ABC", "40M", "7.074", "FT8", "2026-12-15", "23:00:00", "59", "59", "", "", "")
        Dim f = Path.GetTempFileName()
        Using w = Form1Kegiatan(id)
            Dim dt = Database.AmbilSemuaQSO(id)
            Assert.Equal(2, Panggil(w, "TulisAdif", dt, f))
            Dim teks = File.ReadAllText(f)
            ' The Replace folds double spaces into one, so the check holds whether one or two
            ' spaces separate fields, while still requiring the date 20261216 and the time 010203
            ' without separators.
            Assert.Contains("<QSO_DATE:8>20261216 <TIME_ON:6>010203", teks.Replace("  ", " "))
            ' JA1ABC (2026-12-15 23:00) must come before YC2XYZ (2026-12-16 01:02), so export is
            ' in time order, not in insert order.
            Assert.True(teks.IndexOf("JA1ABC") < teks.IndexOf("YC2XYZ"))
            Dim rekaman = CType(Panggil(w, "BacaFileAdif", File.ReadAllBytes(f)), List(Of Dictionary(Of String, String)))
            Assert.Equal(2, rekaman.Count)
            ' Given that time order, record 1 is YC2XYZ; ADIF gives its band back in lower case as
            ' 20m.
            Dim q = CType(Panggil(w, "UbahAdifKeQso", rekaman(1)), Dictionary(Of String, String))
            Assert.Equal({"YC2XYZ", "2026-12-16", "01:02:03", "20m", "FT8", "Budi Ç", "SEMARANG", "OI62"},
                         {q("call"), q("tanggal"), q("waktu"), q("band"), q("mode"), q("nama"), q("kota"), q("grid")})
            Dim r = dt.Select("Callsign = 'YC2XYZ'")(0)
            ' The key built from the stored row must equal the key built from the re-imported
            ' record once its band is uppercased, which is what lets a second import of the same
            ' file recognise every contact as already logged.
            Assert.Equal(Panggil(w, "KunciImportAdif", r("Callsign"), r("TanggalUTC"), r("WaktuUTC"), r("Band"), r("Mode")),
                         Panggil(w, "KunciImportAdif", q("call"), q("tanggal"), q("waktu"), q("band").ToUpper(), q("mode")))
        End Using
        File.Delete(f)
    End Sub

    <Fact>
    Public Sub EditQsoMenyimpanNilaiYangDimuat()
        DatabaseBaru()
        Dim id = CInt(Database.InsertKegiatan("Kontes Uji", "YB1ABC", "YB1OPR", "OI33"))
        Database.TambahQSO(id, "YB5ZZZ", "40M", "7.130", "SSB", "2026-12-16", "01:02:03", "59", "59", "Eka", "Sumatera Barat", "awal", "PADANG", "OI39")
        Database.SimpanHasilCariKeCallbook("YB5ZZZ", "", "", "", "OI39")
        Using w = Form1Kegiatan(id)
            ' Offline mode keeps the edit from starting an online lookup that could overwrite the
            ' loaded fields.
            CType(Ambil(w, "chkModeOffline"), CheckBox).Checked = True
            Panggil(w, "MuatDaftarLog")
            CType(Ambil(w, "dgvLog"), DataGridView).Rows(0).Selected = True
            Panggil(w, "EditQsoTerpilih", w, EventArgs.Empty)
            ' Pumping messages for 800 ms lets window messages and timers queued by
            ' EditQsoTerpilih run before the note is changed, so the save sees the form in its
            ' loaded state.
            Dim sampai = Date.Now.AddMilliseconds(800)
            Do While Date.Now < sampai
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Loop
            CType(Ambil(w, "txtCatatan"), TextBox).Text = "diubah"
            Panggil(w, "btnLogQSO_Click", w, EventArgs.Empty)
        End Using
        Dim q = Database.AmbilSemuaQSO(id).Rows(0)
        ' Only Catatan changed; Nama, Kota and Provinsi must come back as loaded, not blanked and
        ' not replaced from the callbook row saved earlier.
        Assert.Equal({"Eka", "PADANG", "Sumatera Barat", "diubah"}, {q("Nama"), q("Kota"), q("Provinsi"), q("Catatan")})
    End Sub

    <Fact>
    Public Sub KegiatanBarisTerpilihBisaDiklik()
        DatabaseBaru()
        Dim id = CInt(Database.InsertKegiatan("Kontes Uji", "YB1ABC", "YB1OPR", "OI33"))
        Using dlg As New Form3()
            dlg.Show()
            Application.DoEvents()
            Dim dgv = CType(Ambil(dlg, "dgvKegiatan"), DataGridView)
            ' -1 means no kegiatan is being edited before the click.
            Assert.Equal(-1, Ambil(dlg, "idSedangDiedit"))
            ' The first row is already current, so the click changes no selection.
            dgv.GetType().GetMethod("OnCellClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(dgv, {New DataGridViewCellEventArgs(1, 0)})
            Assert.Equal(id, Ambil(dlg, "idSedangDiedit"))
            Assert.Equal("Kontes Uji", CType(Ambil(dlg, "txtNamaKegiatan"), TextBox).Text)
        End Using
    End Sub

    <Fact>
    Public Sub AdifRekamanDiterjemahkan()
        Using w As New Form1()
            ' One sample covers each parsing rule: the header text before EOH is skipped; TIME_ON
            ' 930 becomes 09:30:00; the comma in FREQ is a decimal mark and, with no BAND field,
            ' 14.074 gives 20m; SUBMODE FT4 wins over MODE MFSK; the 13 characters of QTH split at
            ' the comma into Tokyo and Kanto; the length 4 on COMMENT takes "a<b>" whole instead
            ' of seeing a tag.
            Dim adif = "hdr <EOH> <CALL:6>ja1abc<QSO_DATE:8>20261216<TIME_ON:3>930<FREQ:6>14,074<MODE:4>MFSK<SUBMODE:3>FT4" &
                       "<QTH:13>Tokyo, Kanto <COMMENT:4>a<b><EOR><CALL:4>W1AW<MODE:3>USB<EOR><QSO_DATE:8>20261216<EOR>"
            Dim rek = CType(Panggil(w, "BacaFileAdif", Text.Encoding.UTF8.GetBytes(adif)), List(Of Dictionary(Of String, String)))
            Assert.Equal(3, rek.Count)
            Dim q = CType(Panggil(w, "UbahAdifKeQso", rek(0)), Dictionary(Of String, String))
            Assert.Equal({"JA1ABC", "09:30:00", "14.074", "20m", "FT4", "Tokyo", "Kanto", "a<b>"},
                         {q("call"), q("waktu"), q("freq"), q("band"), q("mode"), q("kota"), q("provinsi"), q("catatan")})
            ' Record 1 has no date and record 2 no callsign, and each is expected to be refused as
            ' Nothing rather than imported half-filled.
            Assert.Null(Panggil(w, "UbahAdifKeQso", rek(1)))
            Assert.Null(Panggil(w, "UbahAdifKeQso", rek(2)))
        End Using
    End Sub

    <Fact>
    Public Sub CabrilloMemakaiSetelanDialog()
        DatabaseBaru()
        Dim id = CInt(Database.InsertKegiatan("Kontes Uji", "YB1ABC", "YB1OPR", "OI33"))
        ' The first contact has an empty RST sent and a province with a space, and the second is
        ' earlier in time, so the expected lines show the default 59, JAWATENGAH with the space
        ' removed, and serials given in time order.
        Database.TambahQSO(id, "YC2XYZ", "40M", "7.074", "SSB", "2026-12-16", "01:02:03", "", "57", "", "JAWA TENGAH", "")
        Database.TambahQSO(id, "YD3QQ", "2M", "145.5", "FT8", "2026-12-16", "00:59:00", "59", "59", "", "JATIM", "")
        Dim st As New SetelanCabrillo()
        Using dlg As New FormCabrillo(st)
            CType(Ambil(dlg, "txtContest"), TextBox).Text = "hut ri"
            CType(Ambil(dlg, "chkNomorUrut"), CheckBox).Checked = True
            CType(Ambil(dlg, "cboPower"), ComboBox).Text = "qrp"
            Panggil(dlg, "Simpan")
        End Using
        ' Simpan copies the dialog into the SetelanCabrillo object: the contest is kept as typed
        ' and the power is uppercased, while the file writes the contest uppercased as well.
        Assert.Equal({"hut ri", "QRP", "True", "1"}, {st.Contest, st.KategoriPower, CStr(st.ExchKirimNomorUrut), CStr(st.ExchTerimaDari)})
        Dim f = Path.GetTempFileName()
        Using w = Form1Kegiatan(id)
            Assert.Equal(2, Panggil(w, "TulisCabrillo", Database.AmbilSemuaQSO(id), f, st))
            ' "7,074" MHz becomes 7074 kHz, while on 2M an unreadable frequency falls back to the
            ' band's designator 144, as Cabrillo uses for bands from 50 MHz up.
            Assert.Equal("7074", Panggil(w, "FrekCabrillo", "7,074", "40M"))
            Assert.Equal("144", Panggil(w, "FrekCabrillo", "x", "2M"))
            ' USB maps to the Cabrillo phone code PH, FT8 to digital DG and RTTY to RY.
            Assert.Equal({"PH", "DG", "RY"}, {Panggil(w, "ModeCabrillo", "usb"), Panggil(w, "ModeCabrillo", "FT8"), Panggil(w, "ModeCabrillo", "RTTY")})
        End Using
        Dim baris = File.ReadAllLines(f)
        File.Delete(f)
        Assert.Contains("CONTEST: HUT RI", baris)
        Assert.Contains("CATEGORY-POWER: QRP", baris)
        Dim qso = baris.Where(Function(b) b.StartsWith("QSO:")).ToArray()
        ' The exact columns of each QSO line are checked here: frequency, mode, date, time, own
        ' call, RST sent, serial, their call, RST received and exchange.
        Assert.Equal("QSO:   144 DG 2026-12-16 0059 YB1ABC         59 001    YD3QQ          59 JATIM", qso(0))
        Assert.Equal("QSO:  7074 PH 2026-12-16 0102 YB1ABC         59 002    YC2XYZ         57 JAWATENGAH", qso(1))
    End Sub

    <Fact>
    Public Sub RekapMenghitungDupePfxDanCallArea()
        DatabaseBaru()
        Dim id = CInt(Database.InsertKegiatan("Kontes Uji", "YB1ABC", "YB1ABC", ""))
        ' YC2XYZ/P on the same band is expected to count as a dupe of YC2XYZ, and JA1ABC is the
        ' one DX station.
        Database.TambahQSO(id, "YC2XYZ", "40M", "7.1", "SSB", "2026-12-16", "01:00:00", "59", "59", "", "", "", "SEMARANG")
        Database.TambahQSO(id, "YC2XYZ/P", "40M", "7.1", "SSB", "2026-12-16", "01:05:00", "59", "59", "", "", "")
        Database.TambahQSO(id, "YD9AB", "40M", "7.1", "SSB", "2026-12-16", "01:10:00", "59", "59", "", "", "")
        Database.TambahQSO(id, "JA1ABC", "20M", "14.2", "SSB", "2026-12-16", "01:20:00", "59", "59", "", "", "")
        Using r As New FormRekap(id, "Kontes Uji", "YB1ABC", "YB1ABC")
            Dim angka = CType(Ambil(r, "angka"), Dictionary(Of String, Label))
            Dim n = Function(k As String) angka(k).Text
            ' 4 logged, 1 dupe and 3 valid; the prefix tallies count valid contacts only, so YC
            ' has 1, YD has 1 and YB, the station's own prefix, has 0.
            Assert.Equal({"4", "1", "3", "1", "1", "0"}, {n("all"), n("dupe"), n("valid"), n("dx"), n("p:YC"), n("p:YB")})
            Assert.Equal("1", n("p:YD"))
            ' Call areas come from the digit after the prefix: 2 from YC2XYZ and 9 from YD9AB,
            ' while JA1ABC, being DX, leaves area 1 at 0.
            Assert.Equal({"1", "1", "0"}, {n("ca:2"), n("ca:9"), n("ca:1")})
        End Using
    End Sub

    <Fact>
    Public Sub PetaMenempatkanDanMenyaring()
        ' Today's UTC date keeps YC2XYZ inside the narrower time range chosen below, while
        ' VK2ABC's 2020 date falls outside it.
        Dim hariIni = Date.UtcNow.ToString("yyyyMMdd")
        Dim daftar As New List(Of QsoPeta) From {
            New QsoPeta With {.Callsign = "YC2XYZ", .Grid = "OI62", .Band = "40M", .Tanggal = hariIni, .Jam = "010000"},
            New QsoPeta With {.Callsign = "VK2ABC", .Band = "20M", .Tanggal = "20200101", .Jam = "010000"},
            New QsoPeta With {.Callsign = "Q1XYZ", .Band = "20M", .Tanggal = hariIni, .Jam = "020000"}}
        Using f As New FormPeta(daftar, "Kontes", "YB1ABC", "OI33", "footer")
            Dim kanvas = CType(Ambil(f, "kanvas"), PetaKanvas)
            ' Two of three are placed: VK2ABC has no grid yet is drawn with Perkiraan set, while
            ' Q1XYZ is left off the map.
            Assert.Equal(2, kanvas.Items.Count)
            Dim yc = kanvas.Items(0), vk = kanvas.Items(1)
            Assert.False(yc.Perkiraan)
            Assert.True(vk.Perkiraan)
            Assert.Equal(PetaGeo.JarakKm(-6.5, 107, -7.5, 113), yc.Km)
            Assert.False(kanvas.HomePerkiraan)
            ' The legend lists bands in the order the contacts first show them.
            Assert.Equal({"40M", "20M"}, kanvas.BandLegenda.ToArray())
            CType(Ambil(f, "cboRentang"), ComboBox).SelectedIndex = 1
            Assert.Equal({"YC2XYZ"}, kanvas.Items.Select(Function(q) q.Callsign).ToArray())
            CType(Ambil(f, "cboRentang"), ComboBox).SelectedIndex = 0
            CType(Ambil(f, "cboBand"), ComboBox).SelectedItem = "20M"
            ' With the range back to index 0 and band 20M chosen, only VK2ABC is left, since Q1XYZ
            ' was never placed.
            Assert.Equal({"VK2ABC"}, kanvas.Items.Select(Function(q) q.Callsign).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub KirimQslkuQrDanTandaTerkirim()
        ' A factory, so each dialog below gets fresh objects with an empty Status instead of ones
        ' already marked by an earlier dialog.
        Dim daftar = Function() New List(Of QsoKirim) From {
            New QsoKirim With {.KeCall = "YC2XYZ", .Tanggal = "2026-12-16", .Jam = "01:02", .Band = "40M", .Mode = "SSB", .RstSent = "59", .RstRcvd = "57", .Nama = "Budi"},
            New QsoKirim With {.KeCall = "JA1ABC", .Tanggal = "2026-12-16", .Jam = "01:05", .Band = "20M", .Mode = "FT8", .RstSent = "-10", .RstRcvd = "-12"}}
        Dim f = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SYRENIXLogger", "qslku_terkirim.txt")
        If File.Exists(f) Then File.Delete(f)
        Dim awal = daftar()
        ' The selected contact is given in lower case and still matches JA1ABC, and the number 7
        ' comes back as the first field after the readable part of the QR text.
        Using dlg As New FrmKirimQslku(awal, New QsoKirim With {.KeCall = "ja1abc", .Tanggal = "2026-12-16", .Jam = "01:05", .Band = "20m", .Mode = "ft8"}, 7, "yb1abc")
            Dim harap = "QSL YB1ABC > JA1ABC | 2026-12-16 01:05 UTC | 20M FT8 | RST -10/-12 |  |  | 7|JA1ABC|2026-12-16|01:05|20M|FT8"
            Assert.Equal(QrKode.Buat(harap), CType(Ambil(dlg, "matriks"), Boolean(,)))
            CType(Ambil(dlg, "txtPesan"), TextBox).Text = "TNX"
            ' Typing a message rebuilds the matrix, and the text fills the empty slot just before
            ' the number.
            Assert.Equal(QrKode.Buat(harap.Replace("|  | 7", "| TNX | 7")), CType(Ambil(dlg, "matriks"), Boolean(,)))
            Panggil(dlg, "TandaiTerkirim")
        End Using
        ' Marking changes the Status of the selected contact, JA1ABC, in the list the dialog was
        ' given.
        Assert.Equal("Terkirim", awal(1).Status)
        Dim lagi = daftar()
        Using dlg As New FrmKirimQslku(lagi, Nothing, 7, "YB1ABC")
            ' A new dialog with the same number 7 reads the saved mark back and sets JA1ABC to
            ' Terkirim again.
            Assert.Equal({"", "Terkirim"}, lagi.Select(Function(q) q.Status).ToArray())
        End Using
        Dim lain = daftar()
        Using dlg As New FrmKirimQslku(lain, Nothing, 8, "YB1ABC")
            ' With the number 8 no contact is marked, so saved marks are kept apart by that
            ' number.
            Assert.Equal({"", ""}, lain.Select(Function(q) q.Status).ToArray())
        End Using
        File.Delete(f)
    End Sub
End Class
