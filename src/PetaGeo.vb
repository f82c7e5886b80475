' Turns amateur-radio location data into map coordinates and styling: Maidenhead grid squares and
' callsign prefixes become latitude/longitude, pairs of points give great-circle distance and
' bearing, and bands get a sort rank and a colour. Coastline shapes are stored as base64 text of
' gzip-compressed varint streams. They are decoded on first request into Mercator-projected
' polygons with bounding boxes and kept in module fields. Log rows become QsoPeta records, with an
' empty city, province or grid filled from a caller-supplied callbook lookup. Callsigns pass
' through CallDasar before prefix or callbook matching, so extra parts split off by "/" don't
' spoil the match.
Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Fungsi geografi untuk peta QSO: grid Maidenhead, prefix -> lat/lon,
''' jarak, arah kompas, urutan band, serta dekoder garis pantai ringkas.
''' </summary>
Public Module PetaGeo

    ''' <summary>
    ''' Multiply by this to go from degrees to radians; Merc, IMerc, JarakKm and Arah divide by it
    ''' to convert back to degrees.
    ''' </summary>
    Friend Const D2R As Double = Math.PI / 180

    '---- Preset area wilayah YB ----------------------------------------------
    Private ReadOnly AREA_YB As Double(,) = {
        {-6.2, 106.8}, {-6.9, 107.6}, {-7.2, 110.4}, {-7.5, 112.7}, {-3, 104.7},
        {0.5, 101.4}, {3.6, 98.7}, {-1, 114}, {-2, 121}, {-8.6, 116.1}}
    '---- Preferensi prefix -> lat/lon -----------------------------------------
    Private ReadOnly PFX_LL As Object(,) = {
        {"9M6", 5.4, 116.5}, {"9M8", 2.5, 112.5}, {"VK8", -12.5, 130.8},
        {"VK6", -31.9, 115.9}, {"VK4", -27.5, 153.0}, {"9V", 1.35, 103.8},
        {"9M", 3.1, 101.7}, {"9W", 3.1, 101.7}, {"V8", 4.9, 114.9},
        {"4W", -8.6, 125.6}, {"DU", 13.0, 122.0}, {"HS", 13.7, 100.5},
        {"E2", 13.7, 100.5}, {"XV", 16.0, 107.0}, {"XU", 11.5, 104.9},
        {"P2", -9.4, 147.2}, {"VK", -33.9, 151.2}, {"ZL", -41.3, 174.8},
        {"JA", 36.0, 138.0}, {"HL", 36.5, 127.8}, {"BV", 23.7, 121.0},
        {"BY", 35.0, 105.0}, {"VU", 21.0, 78.0}}

    ''' <summary>
    ''' The order here is the sort order UrutBand returns, from the longest wavelength to the
    ''' shortest; the 20 entries give ranks 0 to 19.
    ''' </summary>
    Friend ReadOnly URUT_BAND As String() = {"2190M", "630M", "160M", "80M", "60M", "40M", "30M", "20M", "17M", "15M", "12M", "10M", "6M", "4M", "2M", "1.25M", "70CM", "23CM", "13CM", "3CM"}

    ''' <summary>
    ''' Cached decode of PetaDataPantai, filled by AmbilDaratan on first use.
    ''' </summary>
    Private _daratan As List(Of Daratan)
    Private _dunia As List(Of Daratan)

    '--- Cakupan rinci data pantai (Indonesia + Asia Tenggara Maritim) ---------
    Friend Const RINCI_BARAT As Double = 93.06, RINCI_TIMUR As Double = 153.62,
                 RINCI_SELATAN As Double = -39.14, RINCI_UTARA As Double = 23.37

    '--- 38 kota besar Indonesia (nama, lintang, bujur) ------------------------
    Friend ReadOnly KOTA As Object(,) = {
        {"Banda Aceh", 5.55, 95.32}, {"Medan", 3.59, 98.67}, {"Padang", -0.95, 100.35},
        {"Pekanbaru", 0.51, 101.45}, {"Jambi", -1.61, 103.61}, {"Palembang", -2.98, 104.76},
        {"Bengkulu", -3.8, 102.26}, {"Bandar Lampung", -5.43, 105.26}, {"Pangkalpinang", -2.13, 106.11},
        {"Tanjungpinang", 0.92, 104.45}, {"Jakarta", -6.2, 106.82}, {"Serang", -6.12, 106.15},
        {"Bandung", -6.91, 107.61}, {"Semarang", -6.97, 110.42}, {"Yogyakarta", -7.8, 110.36},
        {"Surabaya", -7.25, 112.75}, {"Denpasar", -8.65, 115.22}, {"Mataram", -8.58, 116.12},
        {"Kupang", -10.18, 123.6}, {"Pontianak", -0.03, 109.33}, {"Palangkaraya", -2.21, 113.92},
        {"Banjarmasin", -3.32, 114.59}, {"Samarinda", -0.5, 117.15}, {"Balikpapan", -1.27, 116.83},
        {"Tarakan", 3.3, 117.63}, {"Makassar", -5.15, 119.43}, {"Palu", -0.9, 119.87},
        {"Kendari", -3.97, 122.51}, {"Gorontalo", 0.54, 123.06}, {"Manado", 1.47, 124.84},
        {"Mamuju", -2.68, 118.89}, {"Ternate", 0.79, 127.38}, {"Ambon", -3.7, 128.18},
        {"Sorong", -0.88, 131.25}, {"Manokwari", -0.86, 134.08}, {"Jayapura", -2.53, 140.72},
        {"Merauke", -8.49, 140.4}, {"Timika", -4.55, 136.89}}

    '---- Konversi grid 4/6 karakter -> pusat kotak (lat, lon) ----------------
    Public Function GridKeLL(grid As String, ByRef lat As Double, ByRef lon As Double) As Boolean
        Dim g = If(grid, "").Trim().ToUpper()
        If Not System.Text.RegularExpressions.Regex.IsMatch(g, "^[A-R]{2}[0-9]{2}([A-X]{2})?$") Then Return False
        ' A field letter spans 20° of longitude from -180, and a square digit spans 2°; for
        ' "OI33", (79-65)*20-180+3*2 = 106.
        lon = (Convert.ToInt32(g(0)) - 65) * 20 - 180 + Char.GetNumericValue(g(2)) * 2
        ' Latitude fields span 10° from -90, and square digits span 1°; for "OI33",
        ' (73-65)*10-90+3 = -7.
        lat = (Convert.ToInt32(g(1)) - 65) * 10 - 90 + Char.GetNumericValue(g(3))
        If g.Length >= 6 Then
            ' A subsquare letter (A–X) spans 1/12° of longitude and 1/24° of latitude; the +0.5
            ' moves the point to the middle of the subsquare.
            lon += (Convert.ToInt32(g(4)) - 65 + 0.5) / 12.0
            lat += (Convert.ToInt32(g(5)) - 65 + 0.5) / 24.0
        Else
            ' For a 4-character grid, half a square (2°×1°) is added, so "OI33" ends at lon 107,
            ' lat -6.5.
            lon += 1 : lat += 0.5
        End If
        Return True
    End Function

    '---- Ekstrak bagian utama callsign di antara "/" -------------------------
    Public Function CallDasar(c As String) As String
        Dim hasil As String = ""
        Dim CS As String = If(c, "").ToUpper().Trim()
        For Each bag In CS.Split("/"c)
            ' Picks the longest "/"-separated part that has both a digit and a letter; strict >
            ' keeps the first one on a tie. "9M6/YB1XYZ/4" gives "YB1XYZ", and "4" is skipped
            ' because it has no letter.
            If bag.Any(Function(ch) Char.IsDigit(ch)) AndAlso bag.Any(Function(ch) Char.IsLetter(ch)) AndAlso bag.Length > hasil.Length Then
                hasil = bag
            End If
        Next
        ' When no part qualifies, the whole input, upper-cased, is returned rather than an empty
        ' string.
        If hasil = "" Then Return If(c, "").ToUpper().Trim()
        Return hasil
    End Function

    '---- Callsign -> perkiraan lat/lon (QTH) ---------------------------------
    Public Function PrefixKeLL(callsign As String, ByRef lat As Double, ByRef lon As Double) As Boolean
        Dim CS As String = If(callsign, "").ToUpper().Trim()
        Dim b As String = CallDasar(CS)
        ' Indonesian prefixes (YB–YH, 7A–7I, 8A–8I, PK–PO) are located by call-area digit through
        ' AREA_YB rather than by the PFX_LL table.
        If System.Text.RegularExpressions.Regex.IsMatch(b, "^(Y[B-H]|7[A-I]|8[A-I]|P[K-O])") Then
            Dim m = System.Text.RegularExpressions.Regex.Match(CS, "/(\d)$")
            Dim dg = System.Text.RegularExpressions.Regex.Match(b, "\d")
            Dim pulau As Integer = -1
            ' A trailing "/digit" on the full callsign overrides the first digit of the base call.
            ' Either way the digit is 0–9, which always fits the 10 rows of AREA_YB.
            If m.Success Then pulau = CInt(m.Groups(1).Value) Else If dg.Success Then pulau = CInt(dg.Value)
            If pulau >= 0 Then
                lat = AREA_YB(pulau, 0) : lon = AREA_YB(pulau, 1)
            Else
                ' Reached only when the base call has no digit at all; the fixed point is used
                ' instead.
                lat = -2.5 : lon = 118.0
            End If
            Return True
        End If
        ' A linear scan that returns the first prefix that matches, so in PFX_LL the longer
        ' prefixes (9M6, VK8) must come before their shorter forms (9M, VK) or they would never be
        ' reached.
        For i As Integer = 0 To PFX_LL.GetLength(0) - 1
            If b.StartsWith(CStr(PFX_LL(i, 0))) Then
                lat = CDbl(PFX_LL(i, 1)) : lon = CDbl(PFX_LL(i, 2))
                Return True
            End If
        Next
        Return False
    End Function

    '---- Jarak ortodromik (haversine), km ------------------------------------
    Public Function JarakKm(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As Integer
        Dim dLat = (lat2 - lat1) * D2R, dLon = (lon2 - lon1) * D2R
        Dim a = Math.Sin(dLat / 2) ^ 2 + Math.Cos(lat1 * D2R) * Math.Cos(lat2 * D2R) * Math.Sin(dLon / 2) ^ 2
        ' This is the haversine formula; 12742 is twice the Earth's mean radius in km. Math.Min
        ' keeps rounding error from pushing a above 1, where Asin would return NaN.
        Return CInt(Math.Round(12742 * Math.Asin(Math.Sqrt(Math.Min(1, a)))))
    End Function

    '---- Arah (bearing) dari titik 1 ke 2, derajat searah jarum jam ----------
    Public Function Arah(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As Integer
        Dim p1 = lat1 * D2R, p2 = lat2 * D2R, dl = (lon2 - lon1) * D2R,
            y = Math.Sin(dl) * Math.Cos(p2),
            x = Math.Cos(p1) * Math.Sin(p2) - Math.Sin(p1) * Math.Cos(p2) * Math.Cos(dl)
        ' Atan2 gives -180..180; adding 360 and taking Mod 360 maps west-pointing bearings into
        ' 0..360, so due west is 270.
        Return CInt(Math.Round((Math.Atan2(y, x) / D2R + 360) Mod 360))
    End Function

    Public Function UrutBand(b As String) As Integer
        Dim i = Array.IndexOf(URUT_BAND, If(b, "").ToUpper())
        ' Null or unknown bands get 99, so they sort after every band listed in URUT_BAND.
        Return If(i >= 0, i, 99)
    End Function

    ''' <summary>
    ''' Only 13 bands have their own colour; the rest, such as 630M, 4M or 23CM, get the same light
    ''' grey.
    ''' </summary>
    Public Function WarnaBand(b As String) As Color
        Select Case If(b, "").ToUpper()
            Case "160M" : Return Drawing.ColorTranslator.FromHtml("#a78bfa")
            Case "80M" : Return Drawing.ColorTranslator.FromHtml("#818cf8")
            Case "60M" : Return Drawing.ColorTranslator.FromHtml("#38bdf8")
            Case "40M" : Return Drawing.ColorTranslator.FromHtml("#22d3ee")
            Case "30M" : Return Drawing.ColorTranslator.FromHtml("#2dd4bf")
            Case "20M" : Return Drawing.ColorTranslator.FromHtml("#4ade80")
            Case "17M" : Return Drawing.ColorTranslator.FromHtml("#a3e635")
            Case "15M" : Return Drawing.ColorTranslator.FromHtml("#facc15")
            Case "12M" : Return Drawing.ColorTranslator.FromHtml("#fb923c")
            Case "10M" : Return Drawing.ColorTranslator.FromHtml("#f87171")
            Case "6M" : Return Drawing.ColorTranslator.FromHtml("#f472b6")
            Case "2M" : Return Drawing.ColorTranslator.FromHtml("#e879f9")
            Case "70CM" : Return Drawing.ColorTranslator.FromHtml("#c084fc")
            Case Else : Return Drawing.ColorTranslator.FromHtml("#e2e8f0")
        End Select
    End Function

    '---- Proyeksi Mercator (normal): y dalam derajat lon-ekuivalen -----------
    Public Function Merc(lat As Double) As Double
        ' Latitude is clamped to ±85° because Tan goes to infinity at the poles.
        Dim la = Math.Max(-85.0, Math.Min(85.0, lat))
        ' The result is in degrees, so it shares units with longitude and Merc(0) = 0.
        Return Math.Log(Math.Tan(Math.PI / 4 + la * D2R / 2)) / D2R
    End Function

    Public Function IMerc(y As Double) As Double
        ' Inverse of Merc: IMerc(Merc(x)) returns x for latitudes inside ±85°.
        Return (2 * Math.Atan(Math.Exp(y * D2R)) - Math.PI / 2) / D2R
    End Function

#Region "Data garis pantai (gzip + varint + base64)"

    ''' <summary>
    ''' One decoded polygon. X is longitude in degrees and Y is the Merc-projected latitude. The
    ''' Min/Max fields bound those projected values, so they can be used for quick visibility tests.
    ''' </summary>
    Friend Class Daratan
        Public Kelas As Integer
        Public X, Y As Double()
        Public MinX, MaxX, MinY, MaxY As Double
    End Class

    Friend Function AmbilDaratan() As List(Of Daratan)
        ' Decoded only once. A failed decode still leaves a non-Nothing (possibly empty) list, so
        ' it is not retried.
        If _daratan Is Nothing Then _daratan = Dekode(PetaDataPantai.Data)
        Return _daratan
    End Function

    Friend Function AmbilDunia() As List(Of Daratan)
        If _dunia Is Nothing Then _dunia = Dekode(PetaDataDunia.Data)
        Return _dunia
    End Function

    Private Function Dekode(dataTeks() As String) As List(Of Daratan)
        Dim hasil As New List(Of Daratan)
        Try
            Dim bin As Byte()
            ' The data pieces are joined before base64 decoding, so a piece may end anywhere
            ' within the encoding.
            Using ms As New MemoryStream(Convert.FromBase64String(String.Concat(dataTeks)))
                Using gz As New GZipStream(ms, CompressionMode.Decompress)
                    Using outMs As New MemoryStream()
                        gz.CopyTo(outMs)
                        bin = outMs.ToArray()
                    End Using
                End Using
            End Using
            Dim idx As Integer = 0
            ' Reads an unsigned LEB128 varint, 7 bits per byte with the low bits first and bit 7
            ' meaning more bytes follow; bytes AC 02 give 44 | (2<<7) = 300.
            Dim bacaVarint = Function() As Long
                         Dim nilai As Long = 0, shift As Integer = 0
                         Do
                             Dim t As Byte = bin(idx) : idx += 1
                             nilai = nilai Or CLng(t And &H7F) << shift
                             If (t And &H80) = 0 Then Exit Do
                             shift += 7
                         Loop
                         Return nilai
                     End Function
            Dim zigzag = Function(v As Long) As Integer
                         ' Zigzag decoding maps 0, 1, 2, 3 to 0, -1, 1, -2, so small deltas of
                         ' either sign stay as short varints.
                         Return If((v And 1) = 0, CInt(v >> 1), CInt(-((v + 1) >> 1)))
                     End Function
            ' Stream layout: a polygon count, then for each polygon a class byte, a point count
            ' and n zigzag-delta pairs of x and y.
            Dim jumlah As Integer = CInt(bacaVarint())
            For k As Integer = 1 To jumlah
                Dim d As New Daratan
                d.Kelas = bin(idx) : idx += 1
                Dim n As Integer = CInt(bacaVarint())
                ReDim d.X(n - 1), d.Y(n - 1)
                Dim px As Integer = 0, py As Integer = 0
                ' The bounds start inverted so the first point replaces them; a polygon with zero
                ' points keeps MinX=999, MaxX=-999.
                d.MinX = 999 : d.MaxX = -999 : d.MinY = 999 : d.MaxY = -999
                For i As Integer = 0 To n - 1
                    ' Coordinates are running sums of deltas in hundredths of a degree; deltas
                    ' 10650 then 5 give 106.50 and 106.55.
                    px += zigzag(bacaVarint()) : py += zigzag(bacaVarint())
                    d.X(i) = px / 100.0 : d.Y(i) = Merc(py / 100.0)
                    d.MinX = Math.Min(d.MinX, d.X(i)) : d.MaxX = Math.Max(d.MaxX, d.X(i))
                    d.MinY = Math.Min(d.MinY, d.Y(i)) : d.MaxY = Math.Max(d.MaxY, d.Y(i))
                Next
                ' A polygon is added only after all its points are read. A truncated stream throws
                ' inside the loop, and the catch below then returns only the complete polygons.
                hasil.Add(d)
            Next
        Catch
        End Try
        Return hasil
    End Function

#End Region

#Region "Konversi tabel log -> titik peta"

    Private Function Teks(r As DataRow, kolom As String) As String
        ' Missing row, missing column and DBNull all give "", so callers can test for an empty
        ' string alone.
        If r Is Nothing OrElse Not r.Table.Columns.Contains(kolom) OrElse r.IsNull(kolom) Then Return ""
        Return Convert.ToString(r(kolom)).Trim()
    End Function

    ''' <summary>
    ''' Normalises a date (panjang 8, yyyyMMdd) or a time (panjang 6, HHmmss) to a digit string,
    ''' whether the column holds Date, TimeSpan or text.
    ''' </summary>
    Private Function Angka(r As DataRow, kolom As String, panjang As Integer) As String
        If r.Table.Columns.Contains(kolom) AndAlso Not r.IsNull(kolom) Then
            Dim v = r(kolom)
            If TypeOf v Is Date Then Return CDate(v).ToString(If(panjang = 8, "yyyyMMdd", "HHmmss"))
            If TypeOf v Is TimeSpan Then
                Dim ts As TimeSpan = v
                Return ts.Hours.ToString("00") & ts.Minutes.ToString("00") & ts.Seconds.ToString("00")
            End If
        End If
        ' Text is reduced to its digits and then cut to panjang, so "12:30" becomes "1230", which
        ' DariTabel pads to "123000".
        Dim s = System.Text.RegularExpressions.Regex.Replace(Teks(r, kolom), "[^0-9]", "")
        Dim tgl As Date
        ' A date string with fewer than 8 digits is parsed by Date.TryParse using the current
        ' culture.
        If panjang = 8 AndAlso s.Length < 8 AndAlso Date.TryParse(Teks(r, kolom), tgl) Then Return tgl.ToString("yyyyMMdd")
        If s.Length > panjang Then s = s.Substring(0, panjang)
        Return s
    End Function

    '---- Ubah baris DataTable log menjadi daftar QsoPeta untuk peta ----------
    Public Function DariTabel(dt As DataTable, cariCallbook As Func(Of String, DataRow)) As List(Of QsoPeta)
        Dim hasil As New List(Of QsoPeta)
        If dt Is Nothing Then Return hasil
        ' Keyed by base callsign, ignoring case, and kept for this call only, so a station logged
        ' many times is looked up once.
        Dim cache As New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)
        For Each r As DataRow In dt.Rows
            Dim q As New QsoPeta()
            q.Callsign = Teks(r, "Callsign").ToUpper()
            ' Rows without a callsign are skipped entirely.
            If q.Callsign = "" Then Continue For
            q.Tanggal = Angka(r, "TanggalUTC", 8)
            q.Jam = Angka(r, "WaktuUTC", 6).PadRight(6, "0"c)
            q.Band = Teks(r, "Band").ToUpper() : q.Mode = Teks(r, "Mode").ToUpper() : q.Freq = Teks(r, "Freq")
            q.Nama = Teks(r, "Nama") : q.Kota = Teks(r, "Kota") : q.Provinsi = Teks(r, "Provinsi") : q.Grid = Teks(r, "Grid").ToUpper()

            ' Values in the log win; the callbook only fills fields that are empty.
            If (q.Kota = "" OrElse q.Provinsi = "" OrElse q.Grid = "") AndAlso cariCallbook IsNot Nothing Then
                Dim cb = CariCb(cache, cariCallbook, q.Callsign)
                If q.Kota = "" Then q.Kota = Teks(cb, "Kota")
                If q.Provinsi = "" Then q.Provinsi = Teks(cb, "Provinsi")
                If q.Grid = "" Then q.Grid = Teks(cb, "Grid").ToUpper()
            End If
            hasil.Add(q)
        Next
        Return hasil
    End Function

    '---- Grid stasiun: prioritas grid kegiatan, lantas callbook stasiun/operator
    Public Function GridStasiun(gridKegiatan As String, stasiun As String, operatorCall As String, cariCallbook As Func(Of String, DataRow)) As String
        Dim la As Double, lo As Double
        ' An activity grid is accepted only if GridKeLL can parse it.
        If GridKeLL(gridKegiatan, la, lo) Then Return gridKegiatan.Trim().ToUpper()
        If cariCallbook Is Nothing Then Return ""
        Dim cache As New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)
        ' The station call is tried before the operator call, and the first callbook grid that
        ' parses is returned.
        For Each c In New String() {stasiun, operatorCall}
            Dim g = Teks(CariCb(cache, cariCallbook, c), "Grid").ToUpper()
            If GridKeLL(g, la, lo) Then Return g
        Next
        Return ""
    End Function

    Private Function CariCb(cache As Dictionary(Of String, DataRow), cari As Func(Of String, DataRow), callsign As String) As DataRow
        Dim cs = CallDasar(callsign)
        ' An empty base call is neither looked up nor cached.
        If cs = "" Then Return Nothing
        If cache.ContainsKey(cs) Then Return cache(cs)
        Dim r As DataRow = Nothing
        ' If the lookup throws, the result is Nothing, and that Nothing is cached like a miss, so
        ' the failing callsign is not tried again with the same cache.
        Try : r = cari(cs) : Catch : End Try
        cache(cs) = r
        Return r
    End Function

#End Region

End Module
