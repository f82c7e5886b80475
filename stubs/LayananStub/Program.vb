' Stand-in for the online services the logbook asks, for this machine only: QRZ.com's XML
' service, HamQTH's XML service, callook.info, the callsign API on app.qsolog.example (main and
' backup) and its callbook CSV. It listens with TLS on 127.0.0.1 and answers by Host and path,
' looking every answer up in ../data/callsign.csv; logins are checked against ../data/akun.csv and
' issue session keys that later searches must carry. Started by stubs/mulai-layanan.sh.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Web.Script.Serialization

Module Program
    Private ReadOnly data As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly akun As New List(Of String())()
    Private ReadOnly sesi As New Dictionary(Of String, String)()
    Private sertifikat As X509Certificate2

    Sub Main(args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("pakai: LayananStub.exe <server.pfx> <folder data> [port]")
            Environment.Exit(2)
        End If
        sertifikat = New X509Certificate2(args(0), "")
        For Each baris In BacaCsv(Path.Combine(args(1), "callsign.csv"))
            data(baris("Callsign")) = baris
        Next
        For Each baris In BacaCsv(Path.Combine(args(1), "akun.csv"))
            akun.Add({baris("Layanan"), baris("User"), baris("Sandi")})
        Next
        Dim port = If(args.Length > 2, CInt(args(2)), 443)
        Dim pendengar As New TcpListener(IPAddress.Loopback, port)
        pendengar.Start()
        Console.WriteLine("LayananStub: " & data.Count & " callsign, mendengar di 127.0.0.1:" & port)
        Do
            Dim klien = pendengar.AcceptTcpClient()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Layani(klien))
        Loop
    End Sub

    Private Function BacaCsv(file As String) As List(Of Dictionary(Of String, String))
        Dim hasil As New List(Of Dictionary(Of String, String))()
        Using p As New FileIO.TextFieldParser(file)
            p.SetDelimiters(",")
            p.CommentTokens = {"#"}
            Dim judul = p.ReadFields()
            While Not p.EndOfData
                Dim isi = p.ReadFields()
                Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For i = 0 To judul.Length - 1
                    d(judul(i)) = If(i < isi.Length, isi(i), "")
                Next
                hasil.Add(d)
            End While
        End Using
        Return hasil
    End Function

    Private Sub Layani(klien As TcpClient)
        Try
            Using ssl As New SslStream(klien.GetStream(), False)
                ssl.AuthenticateAsServer(sertifikat, False, System.Security.Authentication.SslProtocols.Tls12, False)
                Dim kepala As New StringBuilder()
                Dim b As Integer
                Do
                    b = ssl.ReadByte()
                    If b < 0 Then Exit Do
                    kepala.Append(ChrW(b))
                Loop Until kepala.Length >= 4 AndAlso kepala.ToString().EndsWith(vbCrLf & vbCrLf)
                Dim baris = kepala.ToString().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                If baris.Length = 0 Then Return
                Dim alamat = baris(0).Split(" "c)(1)
                Dim host = baris.Skip(1).Where(Function(x) x.StartsWith("Host:", StringComparison.OrdinalIgnoreCase)).
                    Select(Function(x) x.Substring(5).Trim().Split(":"c)(0)).FirstOrDefault()
                Dim jenis As String = "text/plain"
                Dim kode As Integer = 200
                Dim isi = Jawab(If(host, "").ToLowerInvariant(), alamat, jenis, kode)
                Console.WriteLine(kode & " " & host & alamat)
                Dim badan = Encoding.UTF8.GetBytes(isi)
                Dim respon = "HTTP/1.1 " & kode & If(kode = 200, " OK", " Not Found") & vbCrLf &
                             "Content-Type: " & jenis & "; charset=utf-8" & vbCrLf &
                             "Content-Length: " & badan.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf
                ssl.Write(Encoding.ASCII.GetBytes(respon))
                ssl.Write(badan)
                ssl.Flush()
            End Using
        Catch ex As Exception
            Console.WriteLine("galat: " & ex.Message)
        Finally
            klien.Close()
        End Try
    End Sub

    ''' <summary>Query string as name/value; QRZ separates pairs with ';', the others with '&amp;'.</summary>
    Private Function Parameter(alamat As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim tanya = alamat.IndexOf("?"c)
        If tanya < 0 Then Return d
        For Each pasang In alamat.Substring(tanya + 1).Split({";"c, "&"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim sama = pasang.IndexOf("="c)
            If sama > 0 Then d(pasang.Substring(0, sama)) = Uri.UnescapeDataString(pasang.Substring(sama + 1).Replace("+", " "))
        Next
        Return d
    End Function

    Private Function Nilai(p As Dictionary(Of String, String), nama As String) As String
        Return If(p.ContainsKey(nama), p(nama), "")
    End Function

    Private Function Jalur(alamat As String) As String
        Dim tanya = alamat.IndexOf("?"c)
        Return Uri.UnescapeDataString(If(tanya < 0, alamat, alamat.Substring(0, tanya)))
    End Function

    Private Function Masuk(layanan As String, user As String, sandi As String) As String
        ' Keys stay valid until the process stops, and a key issued for one service is refused by
        ' the other; QRZ and HamQTH expire their keys after a time, so here the timeout error
        ' branches are reached only with an unknown key or one from the other service.
        If Not akun.Any(Function(a) a(0) = layanan AndAlso String.Equals(a(1), user, StringComparison.OrdinalIgnoreCase) AndAlso a(2) = sandi) Then Return ""
        Dim kunci = Guid.NewGuid().ToString("N")
        SyncLock sesi
            sesi(kunci) = layanan
        End SyncLock
        Return kunci
    End Function

    Private Function SesiSah(layanan As String, kunci As String) As Boolean
        SyncLock sesi
            Return kunci IsNot Nothing AndAlso sesi.ContainsKey(kunci) AndAlso sesi(kunci) = layanan
        End SyncLock
    End Function

    Private Function Cari(callsign As String) As Dictionary(Of String, String)
        Dim d As Dictionary(Of String, String) = Nothing
        data.TryGetValue(If(callsign, "").Trim(), d)
        Return d
    End Function

    Private Function Elemen(nama As String, nilai As String) As String
        Return "<" & nama & ">" & System.Security.SecurityElement.Escape(If(nilai, "")) & "</" & nama & ">"
    End Function

    Private Function ElemenXml(nama As String, isiXml As String) As String
        Return "<" & nama & ">" & isiXml & "</" & nama & ">"
    End Function

    Private Function Jawab(host As String, alamat As String, ByRef jenis As String, ByRef kode As Integer) As String
        Dim p = Parameter(alamat)
        Dim jalan = Jalur(alamat)
        Dim json As New JavaScriptSerializer()
        Select Case host
            Case "xmldata.qrz.com"
                jenis = "text/xml"
                Dim isi As String
                If p.ContainsKey("username") Then
                    Dim k = Masuk("qrz", p("username"), Nilai(p, "password"))
                    isi = ElemenXml("Session", If(k = "", Elemen("Error", "Username/password incorrect"), Elemen("Key", k)))
                ElseIf Not SesiSah("qrz", Nilai(p, "s")) Then
                    isi = ElemenXml("Session", Elemen("Error", "Session Timeout"))
                Else
                    Dim d = Cari(Nilai(p, "callsign"))
                    Dim kunci = Elemen("Key", p("s"))
                    If d Is Nothing Then
                        isi = "<Session>" & Elemen("Error", "Not found: " & Nilai(p, "callsign")) & kunci & "</Session>"
                    Else
                        Dim nama = d("Nama").Split(" "c)
                        ' The record holds only call, fname, name, addr2, state, country and grid,
                        ' where the QRZ XML service returns many more fields; fname gets every
                        ' word of Nama but the last.
                        isi = "<Callsign>" & Elemen("call", d("Callsign")) & Elemen("fname", String.Join(" ", nama.Take(nama.Length - 1))) &
                              Elemen("name", nama.Last()) & Elemen("addr2", d("Kota")) & Elemen("state", d("Provinsi")) &
                              Elemen("country", d("Negara")) & Elemen("grid", d("Grid")) & "</Callsign><Session>" & kunci & "</Session>"
                    End If
                End If
                Return "<?xml version=""1.0"" encoding=""utf-8""?><QRZDatabase version=""1.34"">" & isi & "</QRZDatabase>"
            Case "www.hamqth.com"
                jenis = "text/xml"
                Dim isi As String
                If p.ContainsKey("u") Then
                    Dim k = Masuk("hamqth", p("u"), Nilai(p, "p"))
                    isi = ElemenXml("session", If(k = "", Elemen("error", "Wrong user name or password"), Elemen("session_id", k)))
                ElseIf Not SesiSah("hamqth", Nilai(p, "id")) Then
                    isi = ElemenXml("session", Elemen("error", "Session does not exist or expired"))
                Else
                    Dim d = Cari(Nilai(p, "callsign"))
                    If d Is Nothing Then
                        isi = ElemenXml("session", Elemen("error", "Callsign not found"))
                    Else
                        ' As with QRZ, far fewer fields than HamQTH returns; us_state is filled
                        ' only for United States rows.
                        isi = "<search>" & Elemen("callsign", d("Callsign").ToLower()) & Elemen("nick", d("Nama").Split(" "c)(0)) &
                              Elemen("qth", d("Kota")) & Elemen("country", d("Negara")) & Elemen("adr_name", d("Nama")) &
                              Elemen("adr_city", d("Kota")) & Elemen("us_state", If(d("Negara") = "United States", d("Provinsi"), "")) &
                              Elemen("grid", d("Grid")) & "</search>"
                    End If
                End If
                Return "<?xml version=""1.0""?><HamQTH version=""2.7"">" & isi & "</HamQTH>"
            Case "callook.info"
                jenis = "application/json"
                Dim bagian = jalan.Trim("/"c).Split("/"c)
                Dim d = If(bagian.Length = 2 AndAlso bagian(1) = "json", Cari(bagian(0)), Nothing)
                If d Is Nothing OrElse d("Negara") <> "United States" Then
                    Return json.Serialize(New Dictionary(Of String, Object) From {{"status", "INVALID"}})
                End If
                ' line1 is always empty and line2 is city and state, where callook.info gives the
                ' street in line1; most of callook's other fields are absent.
                Return json.Serialize(New Dictionary(Of String, Object) From {
                    {"status", "VALID"}, {"name", d("Nama").ToUpper()},
                    {"address", New Dictionary(Of String, Object) From {{"line1", ""}, {"line2", d("Kota").ToUpper() & ", " & d("Provinsi")}}},
                    {"location", New Dictionary(Of String, Object) From {{"gridsquare", d("Grid")}}}})
            Case "app.qsolog.example"
                If jalan = "/api/callsign.php" Then
                    jenis = "application/json"
                    Dim callsign = Nilai(p, "call")
                    Dim d = Cari(callsign)
                    If d Is Nothing OrElse d("Negara") <> "Indonesia" Then
                        Return json.Serialize(New Dictionary(Of String, Object) From {
                            {"status", "success"}, {"found", False}, {"message", "Callsign " & callsign.ToUpper() & " tidak ditemukan."}})
                    End If
                    Return json.Serialize(New Dictionary(Of String, Object) From {{"status", "success"}, {"found", True},
                        {"data", New Dictionary(Of String, Object) From {
                            {"callsign", d("Callsign")}, {"nama", d("Nama")}, {"provinsi", d("Provinsi")}, {"kota", d("Kota")},
                            {"tingkat", d("Tingkat")}, {"status", d("Status")}, {"masa_berlaku", d("MasaBerlaku")},
                            {"organisasi", d("Organisasi")}, {"alamat", d("Alamat")}}}})
                End If
                If jalan.StartsWith("/api/1xy/") AndAlso jalan.EndsWith(".json") Then
                    ' The backup service knows only the Indonesian calls that have a grid.
                    jenis = "application/json"
                    Dim d = Cari(jalan.Substring(9, jalan.Length - 14))
                    If d Is Nothing OrElse d("Negara") <> "Indonesia" OrElse d("Grid") = "" Then
                        Return json.Serialize(New Dictionary(Of String, Object) From {{"status", "not_found"}, {"message", "Tidak ditemukan."}})
                    End If
                    Return json.Serialize(New Dictionary(Of String, Object) From {{"status", "exists"},
                        {"data", New Dictionary(Of String, Object) From {
                            {"callsign", d("Callsign")}, {"nama", d("Nama")}, {"provinsi", d("Provinsi")}, {"kota", d("Kota")},
                            {"grid", d("Grid")}, {"tingkat", d("Tingkat")}, {"status", d("Status")}, {"masa_laku", d("MasaBerlaku")}}}})
                End If
                If jalan = "/callbook/callbook.csv" OrElse jalan = "/callbook/cadangan.csv" Then
                    jenis = "text/csv"
                    Dim sb As New StringBuilder("""Callsign"",""Nama"",""Kota"",""Provinsi"",""Grid"",""Catatan""" & vbCrLf)
                    For Each d In data.Values.Where(Function(r) r("Negara") = "Indonesia")
                        sb.Append(String.Join(",", {d("Callsign"), d("Nama"), d("Kota"), d("Provinsi"), d("Grid"), d("Organisasi")}.
                                  Select(Function(v) """" & v.Replace("""", """""") & """")) & vbCrLf)
                    Next
                    Return sb.ToString()
                End If
        End Select
        kode = 404
        Return "tidak ada"
    End Function
End Module
