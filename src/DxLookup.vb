' Looks up a foreign amateur callsign by asking up to three online services in priority order,
' then falls back to an offline prefix table that gives only the country. Cari is the entry point.
' It reduces the callsign to its base form with CallDasar, asks QRZ.com, then HamQTH, then
' callook, and merges each answer through Gabung so that a field filled by an earlier source is
' never overwritten. Every download goes through Unduh with an 8000 ms timeout. The QRZ and HamQTH
' session keys live in module-level fields shared by all calls until LupakanSesi clears them, and
' the prefix table is parsed once into a longest-first list that NegaraDariPrefix scans.
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' Pencarian data DX (callsign luar negeri) dengan arsitektur provider:
''' QRZ.com (utama) -> HamQTH -> callook -> prefix callsign (negara).
''' </summary>
Public Module DxLookup

    ' ============ Unduh ============
    Private Class KlienWeb : Inherits WebClient
        ''' <summary>
        ''' Timeout in milliseconds, copied onto each request this client creates; Unduh always uses
        ''' the default of 8000.
        ''' </summary>
        Public WaktuTunggu As Integer = 8000
        Protected Overrides Function GetWebRequest(address As Uri) As WebRequest
            Dim req = MyBase.GetWebRequest(address)
            ' WebClient has no timeout setting of its own, so the timeout is set on the underlying
            ' request; a stalled download then throws, and the provider's Catch in Cari records
            ' the error.
            req.Timeout = WaktuTunggu
            Return req
        End Function
    End Class

    ''' <summary>
    ''' Any network or HTTP error propagates to the caller, which is how Cari collects provider
    ''' failures into Pesan.
    ''' </summary>
    Private Function Unduh(url As String) As String
        Try
            ' ORs TLS 1.2 into the process-wide protocol set instead of replacing it, so protocols
            ' already enabled stay on; if this assignment fails, the download still proceeds.
            ServicePointManager.SecurityProtocol =
                ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
        Catch
        End Try
        Using web As New KlienWeb()
            web.Encoding = Encoding.UTF8
            web.Headers.Add("User-Agent", "SYRENIX Logger (YB0XYZ)")
            Return web.DownloadString(url)
        End Using
    End Function

    ' ============ Callsign dasar & prefix ============
    ''' <summary>Buang suffix portabel: PY2ABC/P, G3XYZ/MM, W1AW/7 → dasar.</summary>
    Public Function CallDasar(c As String) As String
        Dim cs = (If(c, "")).ToUpper.Trim
        ' ambil segmen terpanjang yang mengandung angka & huruf
        Dim terbaik As String = ""
        ' Example: "9M2/YB1ABC" splits into "9M2" and "YB1ABC"; both mix digits and letters, and
        ' the longer "YB1ABC" wins. In "W1AW/7" the "7" has no letter, so "W1AW" is kept. When two
        ' segments are equally long, the first stays because the comparison is strict.
        For Each s In cs.Split("/"c)
            If s.Any(AddressOf Char.IsDigit) AndAlso s.Any(AddressOf Char.IsLetter) Then
                If s.Length > terbaik.Length Then terbaik = s
            End If
        Next
        ' No segment has both a digit and a letter (empty input, "ABC"), so the whole upper-cased,
        ' trimmed text is returned.
        If terbaik = "" Then Return (If(c, "")).ToUpper.Trim
        Return terbaik
    End Function

    Public Function IsIndonesia(callsign As String) As Boolean
        Dim cs = (If(callsign, "")).ToUpper.Trim
        ' Callsign dengan prefix luar negeri di depan (mis. 9M2/YB1ABC) bukan Indonesia.
        If cs.Split("/"c).Length > 1 AndAlso cs.Split("/"c)(0).Length <= 3 AndAlso
           Not Regex.IsMatch(cs.Split("/"c)(0), "^(Y[B-H]|P[K-O]|[78][A-I])") Then
            ' Example: in "9M2/YB1ABC" the first segment is three characters and not Indonesian,
            ' so the result is False even though the base call is Indonesian. In "YB1ABC/P" the
            ' first segment has six characters, so this test is skipped.
            Return False
        End If
        ' The trailing \d requires a digit right after the prefix: "YB1ABC" passes, while "YBABC"
        ' does not.
        Return Regex.IsMatch(CallDasar(cs), "^(Y[B-H]|P[K-O]|[78][A-I])\d")
    End Function

    ' ============ Provider utama ============
    ''' <summary>Cari callsign DX: QRZ → HamQTH → callook → prefix. Urut prioritas.</summary>
    Public Function Cari(callsign As String) As HasilDx
        ' An empty or Nothing callsign returns at once, with Ditemukan False and no sources or
        ' messages.
        Dim h As New HasilDx With {.Callsign = (If(callsign, "")).Trim.ToUpper}
        If h.Callsign = "" Then Return h

        ' Providers get the base call with portable parts stripped. The prefix fallback below gets
        ' the full callsign, so a leading foreign prefix such as "9M2/" can decide the country.
        Dim dsr = CallDasar(h.Callsign)
        Dim akun = AkunDx.Muat
        Dim sumber As New List(Of String)
        Dim pesan As New List(Of String)

        ' 1. QRZ.com
        If akun.QrzUser <> "" AndAlso akun.QrzPass <> "" Then
            Try
                ' QRZ is asked whenever both credentials are set. Each provider's exception
                ' becomes a message, so one failing service does not stop the later ones.
                If Gabung(h, CariQrz(dsr, akun)) Then sumber.Add("QRZ")
            Catch ex As Exception
                pesan.Add("QRZ: " & ex.Message)
            End Try
        End If
        ' 2. HamQTH
        If Not Lengkap(h) AndAlso akun.HamUser <> "" AndAlso akun.HamPass <> "" Then
            Try
                If Gabung(h, CariHamQth(dsr, akun)) Then sumber.Add("HamQTH")
            Catch ex As Exception
                pesan.Add("HamQTH: " & ex.Message)
            End Try
        End If
        ' 3. callook (US only, gratis tanpa akun)
        If Not Lengkap(h) AndAlso akun.PakaiCallook AndAlso IsUsa(dsr) Then
            Try
                If Gabung(h, CariCallook(dsr)) Then sumber.Add("callook")
            Catch ex As Exception
                pesan.Add("callook: " & ex.Message)
            End Try
        End If
        ' 4. Prefix callsign (negara saja)
        If h.Negara = "" Then
            ' Runs only when no provider gave a country, even if one gave a name; "prefix" is
            ' credited only when no online service contributed.
            h.Negara = NegaraDariPrefix(h.Callsign)
            If h.Negara <> "" AndAlso sumber.Count = 0 Then sumber.Add("prefix")
        End If

        ' A country from the prefix table alone is enough to count as found.
        h.Ditemukan = (h.Nama <> "" OrElse h.Negara <> "")
        ' Example: QRZ filling the name and HamQTH the city gives "QRZ + HamQTH"; Pesan stays
        ' empty when no provider threw.
        h.Sumber = String.Join(" + ", sumber)
        h.Pesan = String.Join(" | ", pesan)
        Return h
    End Function

    ''' <summary>Cari hanya dari prefix callsign (offline, negara saja).</summary>
    Public Function CariOffline(callsign As String) As HasilDx
        ' Uses no network and no account, only the prefix table.
        Dim h As New HasilDx With {.Callsign = (If(callsign, "")).Trim.ToUpper}
        h.Negara = NegaraDariPrefix(h.Callsign)
        h.Ditemukan = (h.Negara <> "")
        h.Sumber = If(h.Ditemukan, "prefix", "")
        Return h
    End Function

    Private Function Lengkap(h As HasilDx) As Boolean
        ' Data dianggap lengkap cukup nama + kota + grid
        Return h.Nama <> "" AndAlso h.Kota <> "" AndAlso h.Grid <> ""
    End Function

    ''' <summary>Salin field kosong pada h dari hasil provider lain, konsisten.</summary>
    Private Function Gabung(h As HasilDx, lain As HasilDx) As Boolean
        ' Returns True whenever the other result was found, even if it filled nothing, so Cari
        ' still credits that provider in Sumber.
        If lain Is Nothing OrElse Not lain.Ditemukan Then Return False
        ' Only empty fields are filled, so the first provider to supply a value keeps it; Callsign
        ' and Ditemukan of h are untouched.
        If h.Nama = "" Then h.Nama = lain.Nama
        If h.Kota = "" Then h.Kota = lain.Kota
        If h.State = "" Then h.State = lain.State
        If h.Negara = "" Then h.Negara = lain.Negara
        If h.Grid = "" Then h.Grid = lain.Grid
        Return True
    End Function

    ''' <summary>Grid 4 atau 6 karakter standar. Nilai aneh → kosong.</summary>
    Private Function RapikanGrid(g As String) As String
        ' Example: " jo22abcd " becomes "JO22AB" after trimming, upper-casing and cutting to six
        ' characters, and it passes. "JO2" or "ZZ99" fail the Maidenhead pattern (field A–R, two
        ' digits, optional subsquare A–X) and become empty.
        Dim s = (If(g, "")).Trim.ToUpper
        If s.Length > 6 Then s = s.Substring(0, 6)
        If Regex.IsMatch(s, "^[A-R]{2}[0-9]{2}([A-X]{2})?$") Then Return s
        Return ""
    End Function

    ''' <summary>
    ''' Joining an empty first name and an empty last name with " " yields an empty string here,
    ''' which keeps the Nama checks meaningful.
    ''' </summary>
    Private Function Rapikan(s As String) As String
        ' Rapikan spasi berlebih
        Return Regex.Replace((If(s, "")).Trim, "\s+", " ")
    End Function

    ' ============ Sesi layanan ============
    Private sesiQrz As String = ""
    ''' <summary>
    ''' Session keys persist across Cari calls in module state; an empty string means no login yet.
    ''' </summary>
    Private sesiHam As String = ""
    ''' <summary>
    ''' Time of the last HamQTH login, which CariHamQth uses to renew the key after 50 minutes;
    ''' MinValue means no login.
    ''' </summary>
    Private waktuSesiHam As Date = Date.MinValue

    ''' <summary>
    ''' The next lookup for each service then logs in again, which picks up changed account details.
    ''' </summary>
    Public Sub LupakanSesi()
        sesiQrz = "" : sesiHam = "" : waktuSesiHam = Date.MinValue
    End Sub

    ''' <summary>
    ''' Returns the trimmed text of the first element with this exact, case-sensitive tag anywhere
    ''' in the document, or an empty string.
    ''' </summary>
    Private Function Elemen(doc As XmlDocument, nama As String) As String
        Dim n = doc.GetElementsByTagName(nama)
        If n Is Nothing OrElse n.Count = 0 Then Return ""
        Return n(0).InnerText.Trim
    End Function

    Private Function MasukQrz(akun As AkunDx) As String
        ' Login ke QRZ.com XML API, kembalikan session key
        Dim doc As New XmlDocument
        ' The response holds a Key on success. Otherwise its Error text becomes the exception
        ' message that Cari records.
        Dim url = "https://xmldata.qrz.com/xml/current/?username=" &
                  Uri.EscapeDataString(akun.QrzUser.Trim) & ";password=" &
                  Uri.EscapeDataString(akun.QrzPass) & ";agent=SYRENIXLogger"
        doc.LoadXml(Unduh(url))
        Dim key = Elemen(doc, "Key")
        If key = "" Then
            Throw New Exception(If(Elemen(doc, "Error") <> "", Elemen(doc, "Error"), "login gagal"))
        End If
        Return key
    End Function

    Private Function CariQrz(dasar As String, akun As AkunDx) As HasilDx
        ' Cari callsign di QRZ.com, session otomatis diperbarui jika kadaluarsa
        For percoba = 1 To 2
            ' Logs in lazily; an existing key is reused until a response shows it no longer works.
            If sesiQrz = "" Then sesiQrz = MasukQrz(akun)
            Dim doc As New XmlDocument
            Dim url = "https://xmldata.qrz.com/xml/current/?s=" & sesiQrz &
                      ";callsign=" & Uri.EscapeDataString(dasar)
            doc.LoadXml(Unduh(url))
            Dim kesalahan = Elemen(doc, "Error")
            ' A record counts only when a Callsign element exists and its call child is non-empty.
            If doc.GetElementsByTagName("Callsign").Count > 0 AndAlso Elemen(doc, "call") <> "" Then
                Dim h As New HasilDx With {
                    .Nama = Rapikan(Elemen(doc, "fname") & " " & Elemen(doc, "name")),
                    .Kota = Rapikan(Elemen(doc, "addr2")),
                    .State = Rapikan(Elemen(doc, "state")),
                    .Negara = Rapikan(Elemen(doc, "country")),
                    .Grid = RapikanGrid(Elemen(doc, "grid"))}
                h.Ditemukan = (h.Nama <> "" OrElse h.Negara <> "")
                Return h
            End If
            ' No session error plus a Key still present means the session works but the lookup
            ' failed for another reason, so a retry would not help.
            If kesalahan.IndexOf("session", StringComparison.OrdinalIgnoreCase) < 0 AndAlso
               Elemen(doc, "Key") <> "" Then
                Exit For
            End If
            ' In every other case the key is dropped, and the loop logs in again and retries once.
            ' A "not found" error stops the loop first, and the next call logs in afresh.
            sesiQrz = ""        ' session tidak berlaku, coba login ulang
            If kesalahan.IndexOf("not found", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Exit For
            End If
        Next
        Return Nothing
    End Function

    ' ============ HamQTH ============
    Private Function MasukHam(akun As AkunDx) As String
        Dim doc As New XmlDocument
        doc.LoadXml(Unduh("https://www.hamqth.com/xml.php?u=" &
                          Uri.EscapeDataString(akun.HamUser.Trim) & "&p=" &
                          Uri.EscapeDataString(akun.HamPass)))
        Dim id = Elemen(doc, "session_id")
        If id = "" Then
            Throw New Exception(If(Elemen(doc, "error") <> "", Elemen(doc, "error"), "login gagal"))
        End If
        waktuSesiHam = Date.Now
        Return id
    End Function

    Private Function CariHamQth(dasar As String, akun As AkunDx) As HasilDx
        For percoba = 1 To 2
            ' Besides the renewal after a session error below, the key is renewed in advance once
            ' it is older than 50 minutes.
            If sesiHam = "" OrElse (Date.Now - waktuSesiHam).TotalMinutes > 50 Then
                sesiHam = MasukHam(akun)
            End If
            Dim doc As New XmlDocument
            doc.LoadXml(Unduh("https://www.hamqth.com/xml.php?id=" & sesiHam &
                              "&callsign=" & Uri.EscapeDataString(dasar) & "&prg=SYRENIXLogger"))
            Dim kesalahan = Elemen(doc, "error")
            ' A result needs an empty error and a search element. A missing address name or city
            ' falls back to nick or qth.
            If kesalahan = "" AndAlso doc.GetElementsByTagName("search").Count > 0 Then
                Dim h As New HasilDx With {
                    .Nama = Rapikan(Elemen(doc, "adr_name")),
                    .Kota = Rapikan(Elemen(doc, "adr_city")),
                    .State = Rapikan(Elemen(doc, "us_state")),
                    .Negara = Rapikan(Elemen(doc, "country")),
                    .Grid = RapikanGrid(Elemen(doc, "grid"))}
                If h.Nama = "" Then h.Nama = Rapikan(Elemen(doc, "nick"))
                If h.Kota = "" Then h.Kota = Rapikan(Elemen(doc, "qth"))
                h.Ditemukan = (h.Nama <> "" OrElse h.Negara <> "")
                Return h
            End If
            ' Only a session error earns the single retry with a fresh login; any other error ends
            ' the loop and returns Nothing.
            If kesalahan.IndexOf("session", StringComparison.OrdinalIgnoreCase) >= 0 Then
                sesiHam = ""        ' session expired, coba login ulang
            Else
                Exit For
            End If
        Next
        Return Nothing
    End Function

    ' ============ callook (US only) ============
    Private Function IsUsa(dasar As String) As Boolean
        ' Mencocokkan: W1AW, K4ABC, N5XYZ, AA1AA, AL1AA, dsb. (semua seri US)
        Return Regex.IsMatch(dasar, "^([KNW][A-Z]?|A[A-L])\d")
    End Function

    Private Function CariCallook(dasar As String) As HasilDx
        ' The serializer turns JSON objects into Dictionary(Of String, Object), which is why the
        ' nested address and location blocks are read with TryCast.
        Dim teks = Unduh("https://callook.info/" & Uri.EscapeDataString(dasar) & "/json")
        ' JSON sederhana, proses dengan JavaScriptSerializer
        Dim js As New Web.Script.Serialization.JavaScriptSerializer()
        Dim root = js.Deserialize(Of Dictionary(Of String, Object))(teks)
        ' A missing status, or any status other than VALID, means no data.
        If root Is Nothing OrElse Not root.ContainsKey("status") OrElse
           Convert.ToString(root("status")) <> "VALID" Then Return Nothing

        Dim h As New HasilDx With {.Nama = Rapikan(Convert.ToString(If(root.ContainsKey("name"), root("name"), "")))}
        Dim alamat = TryCast(If(root.ContainsKey("address"), root("address"), Nothing), Dictionary(Of String, Object))
        If alamat IsNot Nothing AndAlso alamat.ContainsKey("line2") Then
            ' "ARLINGTON, VA" atau "SEATTLE, WA 98101"
            Dim kota = Convert.ToString(alamat("line2"))
            ' Example: "SEATTLE, WA 98101" gives city "SEATTLE" and state "WA". Text without a
            ' comma followed by a two-letter code is kept whole as the city.
            Dim m = Regex.Match(kota, "^(.*?),\s*([A-Z]{2})\b")
            If m.Success Then
                h.Kota = Rapikan(m.Groups(1).Value)
                h.State = m.Groups(2).Value
            Else
                h.Kota = Rapikan(kota)
            End If
        End If
        Dim lokasi = TryCast(If(root.ContainsKey("location"), root("location"), Nothing), Dictionary(Of String, Object))
        If lokasi IsNot Nothing AndAlso lokasi.ContainsKey("gridsquare") Then
            h.Grid = RapikanGrid(Convert.ToString(lokasi("gridsquare")))
        End If
        ' The country is fixed because Cari sends only calls accepted by IsUsa here; a result
        ' counts as found only with a name.
        h.Negara = "United States"
        h.Ditemukan = (h.Nama <> "")
        Return h
    End Function

    ' ============ Prefix callsign (negara) ============
    ' Tabel prefix ITU (panjang 1-4 karakter) → negara.
    Private ReadOnly TABEL_PREFIX As String =
        "KH6,AH6,NH6,WH6=Hawaii;" &
        "KL7,AL7,NL7,WL7=Alaska;" &
        "KP4,NP4,WP4,KP3,NP3,WP3=Puerto Rico;" &
        "KP2,NP2,WP2=US Virgin Islands;" &
        "KH2,AH2,NH2,WH2=Guam;" &
        "K,W,N,AA,AB,AC,AD,AE,AF,AG,AI,AJ,AK,AL=United States;" &
        "VE,VA,VO,VY,CY=Canada;" &
        "XE,XF,4A,6D=Mexico;" &
        "JA,JE,JF,JG,JH,JI,JJ,JK,JL,JM,JN,JO,JP,JQ,JR,JS,7J,7K,7L,7M,7N,8J,8N=Japan;" &
        "JD1=Ogasawara;" &
        "HL,DS,DT,6K,6L,6M,6N=South Korea;" &
        "P5=North Korea;" &
        "BY,BA,BD,BG,BH,BI,BJ,BL,BT,BZ,B=China;" &
        "BV,BM,BN,BO,BP,BQ,BU,BW,BX=Taiwan;" &
        "VR2=Hong Kong;" &
        "XX9=Macau;" &
        "DU,DV,DW,DX,DY,DZ,4D,4E,4F,4G,4H,4I=Philippines;" &
        "HS,E2=Thailand;" &
        "9M2,9M4,9W2,9W4=West Malaysia;" &
        "9M6,9M8,9W6,9W8=East Malaysia;" &
        "9V,S6=Singapore;" &
        "V8=Brunei;" &
        "XV,3W=Vietnam;" &
        "XU=Cambodia;" &
        "XW=Laos;" &
        "XZ=Myanmar;" &
        "4W=Timor-Leste;" &
        "P2=Papua New Guinea;" &
        "VK9N=Norfolk Island;" &
        "VK9X=Christmas Island;" &
        "VK9C=Cocos Keeling;" &
        "VK,AX=Australia;" &
        "ZL,ZM=New Zealand;" &
        "FK=New Caledonia;" &
        "FO=French Polynesia;" &
        "YJ=Vanuatu;" &
        "H4=Solomon Islands;" &
        "3D2=Fiji;" &
        "A3=Tonga;" &
        "5W=Samoa;" &
        "T8=Palau;" &
        "V6=Micronesia;" &
        "V7=Marshall Islands;" &
        "T2=Tuvalu;" &
        "T3=Kiribati;" &
        "C2=Nauru;" &
        "VU,AT,AU,AV,AW,8T,8U,8V,8W,8X,8Y=India;" &
        "4S=Sri Lanka;" &
        "AP,6P,6Q,6R,6S=Pakistan;" &
        "S2=Bangladesh;" &
        "9N=Nepal;" &
        "A5=Bhutan;" &
        "8Q=Maldives;" &
        "YA=Afghanistan;" &
        "A4=Oman;" &
        "A6=United Arab Emirates;" &
        "A7=Qatar;" &
        "A9=Bahrain;" &
        "HZ,7Z,8Z=Saudi Arabia;" &
        "9K=Kuwait;" &
        "4X,4Z=Israel;" &
        "TA,TB,TC,YM=Turkey;" &
        "EP,EQ=Iran;" &
        "YI=Iraq;" &
        "JY=Jordan;" &
        "OD=Lebanon;" &
        "YK=Syria;" &
        "7O=Yemen;" &
        "UA9,UA0,RA9,RA0,R9,R0,RK9,RK0,RU9,RU0,RV9,RV0,RW9,RW0,RX9,RX0,RZ9,RZ0,UB9,UB0,UC9,UC0,UD9,UD0,UE9,UE0,UF9,UF0,UG9,UG0,UH9,UH0,UI9,UI0=Asiatic Russia;" &
        "UA,UB,UC,UD,UE,UF,UG,UH,UI,R=European Russia;" &
        "UR,US,UT,UU,UV,UW,UX,UY,UZ,EM,EN,EO=Ukraine;" &
        "EU,EV,EW=Belarus;" &
        "UN,UO,UP,UQ=Kazakhstan;" &
        "4L=Georgia;" &
        "EK=Armenia;" &
        "4J,4K=Azerbaijan;" &
        "UK=Uzbekistan;" &
        "EX=Kyrgyzstan;" &
        "EY=Tajikistan;" &
        "EZ=Turkmenistan;" &
        "JT,JU,JV=Mongolia;" &
        "GM,MM,2M=Scotland;" &
        "GW,MW,2W=Wales;" &
        "GI,MI,2I=Northern Ireland;" &
        "GD,MD=Isle of Man;" &
        "GJ,MJ=Jersey;" &
        "GU,MU=Guernsey;" &
        "G,M,2E=England;" &
        "EI,EJ=Ireland;" &
        "F,TM=France;" &
        "DL,DA,DB,DC,DD,DE,DF,DG,DH,DI,DJ,DK,DM,DN,DO,DP,DQ,DR=Germany;" &
        "IS0,IM0=Sardinia;" &
        "IT9,IH9=Sicily;" &
        "I=Italy;" &
        "EA8,EH8,EB8,EC8,ED8,EE8,EF8,EG8=Canary Islands;" &
        "EA6,EH6,EB6,EC6,ED6,EE6,EF6,EG6=Balearic Islands;" &
        "EA,EB,EC,ED,EE,EF,EG,EH=Spain;" &
        "CU=Azores;" &
        "CT3,CQ3,CR3=Madeira;" &
        "CT,CS,CQ,CR=Portugal;" &
        "ON,OO,OP,OQ,OR,OS,OT=Belgium;" &
        "PA,PB,PC,PD,PE,PF,PG,PH,PI=Netherlands;" &
        "LX=Luxembourg;" &
        "HB0=Liechtenstein;" &
        "HB,HE=Switzerland;" &
        "OE=Austria;" &
        "OK,OL=Czech Republic;" &
        "OM=Slovak Republic;" &
        "SP,SQ,SN,SO,SR,3Z,HF=Poland;" &
        "HA,HG=Hungary;" &
        "YO,YP,YQ,YR=Romania;" &
        "LZ=Bulgaria;" &
        "SV5,J45=Dodecanese;" &
        "SV9,J49=Crete;" &
        "SV,SW,SX,SY,SZ,J4=Greece;" &
        "9A=Croatia;" &
        "S5=Slovenia;" &
        "YU,YT,YZ=Serbia;" &
        "E7=Bosnia-Herzegovina;" &
        "Z3=North Macedonia;" &
        "ZA=Albania;" &
        "4O=Montenegro;" &
        "Z6=Kosovo;" &
        "OH0=Aland Islands;" &
        "OH,OF,OG,OI=Finland;" &
        "SM,SA,SB,SC,SD,SE,SF,SG,SH,SI,SJ,SK,SL,7S,8S=Sweden;" &
        "JW=Svalbard;" &
        "LA,LB,LC,LD,LE,LF,LG,LH,LI,LJ,LK,LL,LM,LN=Norway;" &
        "OZ,OU,OV,5P,5Q=Denmark;" &
        "OY=Faroe Islands;" &
        "OX=Greenland;" &
        "TF=Iceland;" &
        "ES=Estonia;" &
        "YL=Latvia;" &
        "LY=Lithuania;" &
        "ER=Moldova;" &
        "9H=Malta;" &
        "5B,C4,H2,P3=Cyprus;" &
        "ZB=Gibraltar;" &
        "C3=Andorra;" &
        "3A=Monaco;" &
        "T7=San Marino;" &
        "HV=Vatican;" &
        "ZS,ZR,ZT,ZU=South Africa;" &
        "5Z=Kenya;" &
        "5H=Tanzania;" &
        "5X=Uganda;" &
        "9X=Rwanda;" &
        "ET=Ethiopia;" &
        "SU=Egypt;" &
        "CN=Morocco;" &
        "7X=Algeria;" &
        "3V=Tunisia;" &
        "5A=Libya;" &
        "ST=Sudan;" &
        "5N=Nigeria;" &
        "9G=Ghana;" &
        "6W=Senegal;" &
        "TU=Cote d'Ivoire;" &
        "TR=Gabon;" &
        "TJ=Cameroon;" &
        "9Q=DR Congo;" &
        "TN=Congo;" &
        "D2=Angola;" &
        "C9=Mozambique;" &
        "9J=Zambia;" &
        "Z2=Zimbabwe;" &
        "7Q=Malawi;" &
        "A2=Botswana;" &
        "V5=Namibia;" &
        "3DA=Eswatini;" &
        "7P=Lesotho;" &
        "3B8=Mauritius;" &
        "3B9=Rodrigues;" &
        "FR=Reunion;" &
        "5R=Madagascar;" &
        "S7=Seychelles;" &
        "D4=Cape Verde;" &
        "PY,PP,PQ,PR,PS,PT,PU,PV,PW,PX,ZV,ZW,ZX,ZY,ZZ=Brazil;" &
        "LU,LO,LP,LQ,LR,LS,LT,LV,LW,AY,AZ,L2,L3,L4,L5,L6,L7,L8,L9=Argentina;" &
        "CE,CA,CB,CC,CD,XQ,XR,3G=Chile;" &
        "CX,CV,CW=Uruguay;" &
        "ZP=Paraguay;" &
        "CP=Bolivia;" &
        "OA,OB,OC=Peru;" &
        "HC,HD=Ecuador;" &
        "HK,HJ,5J,5K=Colombia;" &
        "YV,YW,YX,YY,4M=Venezuela;" &
        "TI,TE=Costa Rica;" &
        "HP,HO,H3,H8,H9,3E,3F=Panama;" &
        "YN,H6,H7=Nicaragua;" &
        "HR,HQ=Honduras;" &
        "YS,HU=El Salvador;" &
        "TG,TD=Guatemala;" &
        "V3=Belize;" &
        "CO,CM,CL,T4=Cuba;" &
        "HI=Dominican Republic;" &
        "HH=Haiti;" &
        "6Y=Jamaica;" &
        "VP9=Bermuda;" &
        "ZF=Cayman Islands;" &
        "C6=Bahamas;" &
        "J3=Grenada;" &
        "8P=Barbados;" &
        "9Y,9Z=Trinidad & Tobago;" &
        "P4=Aruba;" &
        "PJ2=Curacao;" &
        "PJ4=Bonaire;" &
        "FM=Martinique;" &
        "FG=Guadeloupe;" &
        "J6=St Lucia;" &
        "J7=Dominica;" &
        "J8=St Vincent;" &
        "V2=Antigua;" &
        "V4=St Kitts;" &
        "8R=Guyana;" &
        "PZ=Suriname;" &
        "FY=French Guiana"

    ''' <summary>
    ''' Filled by DaftarPrefix on first use and reused by every later lookup.
    ''' </summary>
    Private _prefix As List(Of KeyValuePair(Of String, String))

    Private Function DaftarPrefix() As List(Of KeyValuePair(Of String, String))
        If _prefix IsNot Nothing Then Return _prefix
        Dim lst As New List(Of KeyValuePair(Of String, String))
        ' Each segment is "prefix,prefix=country"; a segment with nothing before "=" is skipped.
        For Each baris In TABEL_PREFIX.Split(";"c)
            Dim p = baris.IndexOf("="c)
            If p <= 0 Then Continue For
            Dim negara = baris.Substring(p + 1).Trim
            For Each pf In baris.Substring(0, p).Split(","c)
                If pf.Trim <> "" Then lst.Add(New KeyValuePair(Of String, String)(pf.Trim.ToUpper, negara))
            Next
        Next
        ' Urut dari yang prefiksnya paling panjang, supaya cocok paling spesifik
        _prefix = lst.OrderByDescending(Function(kv) kv.Key.Length).ToList
        ' OrderByDescending is stable, so equal-length keys keep table order. "VK9N" is tried
        ' before "VK", and "UA9" before "UA" and "R".
        Return _prefix
    End Function

    Public Function NegaraDariPrefix(callsign As String) As String
        Dim cs = (If(callsign, "")).ToUpper.Trim

        ' Cek prefiks portabel (PY2ABC/P, 9M2/PY2ABC, dan seterusnya)
        Dim bag = cs.Split("/"c)
        Dim dsr = CallDasar(cs)
        ' Example: in "9M2/PY2ABC" the short leading "9M2" differs from the base "PY2ABC" and
        ' replaces it, giving West Malaysia. "W1AW/7" keeps "W1AW" because its first segment
        ' equals the base.
        If bag.Length > 1 AndAlso bag(0).Length <= 4 AndAlso bag(0) <> dsr Then
            dsr = bag(0)
        End If
        ' Reached for empty input or an empty first segment, as in "/ABC".
        If dsr = "" Then Return ""
        ' Indonesia dicegat lebih dulu sebelum tabel prefix
        If Regex.IsMatch(dsr, "^(Y[B-H]|P[K-O]|[78][A-I])") Then Return "Indonesia"

        ' The first match in longest-first order wins. For example, "KH6XYZ" hits "KH6" (Hawaii)
        ' before "K", and a call matching nothing yields an empty country.
        For Each kv In DaftarPrefix()
            If dsr.StartsWith(kv.Key) Then Return kv.Value
        Next
        Return ""
    End Function

End Module
