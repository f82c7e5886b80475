''' <summary>
''' Tests for CAT parsing across the Kenwood, Yaesu CAT, Icom CI-V and Yaesu 747 protocols, plus BCD
''' helpers and saving radio settings. Uji creates a RadioCat, listens for its frequency and mode
''' events, and feeds the bytes in two reads. This checks that a frame split between port reads is
''' put back together.
''' </summary>
Public Class RadioCatTests
    Private Shared Function Uji(protokol As ProtokolRadio, data As Byte(), ByRef hz As Long, ByRef mode As Integer) As RadioCat
        Dim r As New RadioCat()
        ' -1 marks an event that never fired, so a hz or mode of -1 means nothing was parsed.
        Dim f As Long = -1, m As Integer = -1
        AddHandler r.FrekuensiDiterima, Sub(x) f = x
        AddHandler r.ModeDiterima, Sub(k) m = k
        ' The radio address &H94 and PC address &HE0 decide which CI-V frames are accepted as
        ' replies.
        r.SiapkanUji(New RadioSetting() With {.Protokol = protokol, .AlamatRadio = &H94, .AlamatPc = &HE0})
        ' Dua potong, seperti datang dari port.
        r.ProsesByte(data.Take(3).ToArray(), 3)
        r.ProsesByte(data.Skip(3).ToArray(), data.Length - 3)
        hz = f : mode = m
        Return r
    End Function

    <Fact>
    Public Sub KenwoodTeks()
        Dim hz As Long, mode As Integer
        ' FA00007074000 parses to 7074000 Hz, and lowercase "md3" still sets mode 3. The "?;"
        ' reply sets TerakhirDitolak.
        Dim r = Uji(ProtokolRadio.Kenwood, Text.Encoding.ASCII.GetBytes("FA00007074000;md3;?;"), hz, mode)
        Assert.Equal(7074000L, hz)
        Assert.Equal(3, mode)
        Assert.NotEqual(Date.MinValue, r.TerakhirDitolak)
    End Sub

    <Fact>
    Public Sub YaesuCatModeDariHurufTerakhir()
        Dim hz As Long, mode As Integer
        ' FA014074000 gives 14074000 Hz. The mode comes from the last character of MD02, where '2'
        ' maps to mode 1.
        Uji(ProtokolRadio.YaesuCat, Text.Encoding.ASCII.GetBytes("FA014074000;MD02;"), hz, mode)
        Assert.Equal(14074000L, hz)
        Assert.Equal(1, mode)
    End Sub

    <Fact>
    Public Sub IcomCivFrameDanEcho()
        Dim hz As Long, mode As Integer
        ' A stray 00 byte comes first. The two frames addressed to 94 from E0 are echoes of the
        ' PC's own commands and set TerakhirEcho. The reply from 94 carries little-endian BCD 00
        ' 40 07 14 00, which is 14074000 Hz, and 04 01 01 sets mode 1.
        Dim data As Byte() = {&H0, &HFE, &HFE, &H94, &HE0, &H1, &H8, &HFD,
                              &HFE, &HFE, &H94, &HE0, &H3, &HFD,
                              &HFE, &HFE, &HE0, &H94, &H3, &H0, &H40, &H7, &H14, &H0, &HFD,
                              &HFE, &HFE, &HE0, &H94, &H4, &H1, &H1, &HFD}
        Dim r = Uji(ProtokolRadio.IcomCiv, data, hz, mode)
        Assert.Equal(14074000L, hz)
        Assert.Equal(1, mode)
        Assert.NotEqual(Date.MinValue, r.TerakhirEcho)
        ' Every frame involved address 94, so no other address was recorded.
        Assert.Equal(CByte(0), r.AlamatLainTerlihat)
        ' A reply from address 98, which is not the configured radio, gives no frequency.
        Uji(ProtokolRadio.IcomCiv, {&HFE, &HFE, &HE0, &H98, &H3, &H0, &H40, &H7, &H14, &H0, &HFD}, hz, mode)
        Assert.Equal(-1L, hz)
    End Sub

    <Fact>
    Public Sub Yaesu747Status345Byte()
        Dim s(344) As Byte
        ' Bytes 1 to 5 hold the frequency as big-endian BCD (00 14 07 40 00, which is 14074000
        ' Hz), and byte 24, set to 4, gives mode 3.
        s(1) = &H0 : s(2) = &H14 : s(3) = &H7 : s(4) = &H40 : s(5) = &H0
        s(24) = &H4
        Dim hz As Long, mode As Integer
        Uji(ProtokolRadio.Yaesu747, s, hz, mode)
        Assert.Equal(14074000L, hz)
        Assert.Equal(3, mode)
        ' A block of only 300 bytes is never parsed, because the full 345-byte status is needed.
        Uji(ProtokolRadio.Yaesu747, s.Take(300).ToArray(), hz, mode)
        Assert.Equal(-1L, hz)
    End Sub

    <Fact>
    Public Sub BcdBolakBalik()
        ' KeBcd packs two decimal digits per byte with the least significant byte first. DariBcd
        ' reverses this and returns -1 when a nibble such as A is not a decimal digit.
        Assert.Equal(New Byte() {&H0, &H40, &H7, &H14, &H0}, RadioCat.KeBcd(14074000))
        Assert.Equal(14074000L, RadioCat.DariBcd(RadioCat.KeBcd(14074000), 0, 5))
        Assert.Equal(-1L, RadioCat.DariBcd(New Byte() {&HA0, 0, 0, 0}, 0, 4))
    End Sub

    <Fact>
    Public Sub SettingDisimpanDanDimuat()
        Dim s As New RadioSetting() With {.PortName = "/tmp/ttyRADIO", .BaudRate = 4800, .StopBit = 2, .Rts = True,
            .Protokol = ProtokolRadio.IcomCiv, .AlamatRadio = &HA4, .DigitFrek = 10, .PollingMs = 500,
            .AutoConnect = True, .ModeIkutRadio = False, .NamaRadio = "IC-7300"}
        ' This writes the real settings file. Dtr, AlamatPc and FormAturRadio are never set, so
        ' they come back at their defaults: False, 224 (&HE0) and True.
        s.Simpan()
        Dim m = RadioSetting.Muat()
        Assert.Equal({"/tmp/ttyRADIO", "4800", "2", "False", "True", "IcomCiv", "164", "224", "10", "500", "True", "False", "True", "IC-7300"},
                     {m.PortName, CStr(m.BaudRate), CStr(m.StopBit), CStr(m.Dtr), CStr(m.Rts), m.Protokol.ToString(), CStr(m.AlamatRadio),
                      CStr(m.AlamatPc), CStr(m.DigitFrek), CStr(m.PollingMs), CStr(m.AutoConnect), CStr(m.ModeIkutRadio), CStr(m.FormAturRadio), m.NamaRadio})
    End Sub
End Class
