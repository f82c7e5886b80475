' Looks up an amateur radio callsign through two JSON web APIs and fills a CallsignResult.
' CariCallsignAsync normalises the callsign and asks CariDi1xyAsync first, returning its result
' only when Ditemukan is true. Otherwise it queries URL_API. Both paths read fields with
' AmbilString and count a record as found only when Nama or Provinsi is non-empty. Failures end up
' as PesanError text rather than thrown exceptions.
Imports System.Net.Http
Imports System.Web.Script.Serialization

Partial Module CallsignLookup

    Public Async Function CariCallsignAsync(callsign As String) As Task(Of CallsignResult)
        Dim hasil = New CallsignResult()
        callsign = callsign.Trim().ToUpper()

        If String.IsNullOrWhiteSpace(callsign) Then
            hasil.PesanError = "Callsign kosong."
            Return hasil
        End If

        ' Any 1xy outcome short of found, including an error message it set, is dropped here, and
        ' the result then comes entirely from URL_API.
        Dim coba As CallsignResult = Await CariDi1xyAsync(callsign)
        If coba.Ditemukan Then Return coba

        Try
            Dim URL As String = String.Format(URL_API, Uri.EscapeDataString(callsign))
            ' Appending the current UTC ticks makes each request URL unique, so a cached response
            ' for the same callsign is not reused.
            URL = URL & "&_=" & DateTime.UtcNow.Ticks.ToString()
            Dim JSON As String = Await httpClient.GetStringAsync(URL)
            Dim serializer As New JavaScriptSerializer()
            Dim data = serializer.Deserialize(Of Dictionary(Of String, Object))(JSON)

            Dim status As String = If(data.ContainsKey("status"), Convert.ToString(data("status")), "")
            ' This comparison is case-sensitive, unlike the lowercased status check in
            ' CariDi1xyAsync.
            If status = "error" Then
                hasil.PesanError = If(data.ContainsKey("message"), Convert.ToString(data("message")), "Terjadi kesalahan di server.")
                Return hasil
            End If

            ' The record counts as present only if the found key exists and converts to True; a
            ' missing key counts as not found.
            Dim ditemukan As Boolean = data.ContainsKey("found") AndAlso Convert.ToBoolean(data("found"))
            If Not ditemukan Then
                hasil.PesanError = If(data.ContainsKey("message"), Convert.ToString(data("message")), "Callsign " & callsign & " tidak ditemukan.")
                Return hasil
            End If

            If data.ContainsKey("data") Then
                ' If data is absent or not a JSON object, every field stays unset, and the
                ' Nama/Provinsi rule below then marks the result as not found.
                Dim dataDict = TryCast(data("data"), Dictionary(Of String, Object))
                If dataDict IsNot Nothing Then
                    hasil.Nama = AmbilString(dataDict, "nama")
                    hasil.Provinsi = AmbilString(dataDict, "provinsi")
                    hasil.Callsign = AmbilString(dataDict, "callsign")
                    hasil.Tingkat = AmbilString(dataDict, "tingkat")
                    hasil.Status = AmbilString(dataDict, "status")
                    hasil.MasaBerlaku = AmbilString(dataDict, "masa_berlaku")
                    hasil.Organisasi = AmbilString(dataDict, "organisasi")
                    hasil.Kota = RapikanKota(AmbilString(dataDict, "kota"))
                    hasil.Alamat = AmbilString(dataDict, "alamat")
                End If
            End If

            ' Data dianggap ditemukan bila minimal Nama atau Provinsi terisi,
            ' agar callsign yang belum tervalidasi (tanpa identitas) tetap ditolak.
            hasil.Ditemukan = Not (String.IsNullOrWhiteSpace(hasil.Nama) AndAlso String.IsNullOrWhiteSpace(hasil.Provinsi))
            If Not hasil.Ditemukan Then
                hasil.PesanError = "Data ditemukan tapi Nama/Provinsi kosong."
            End If

        Catch ex As TaskCanceledException
            hasil.PesanError = "Koneksi timeout. Cek internet Anda."
        Catch ex As HttpRequestException
            Dim Pesan = ex.Message
            ' The inner exception usually holds the socket or TLS cause, so its message is
            ' appended after a " | " separator.
            If ex.InnerException IsNot Nothing Then Pesan = Pesan & " | " & ex.InnerException.Message
            hasil.PesanError = "Gagal terhubung ke server: " & Pesan
        Catch ex As Exception
            hasil.PesanError = "Error: " & ex.Message
        End Try

        Return hasil
    End Function

    Public Async Function CariDi1xyAsync(callsign As String) As Task(Of CallsignResult)
        Dim hasil = New CallsignResult()
        Try
            Dim URL_cadangan As String = String.Format(URL_API_1XY, Uri.EscapeDataString(callsign))
            Dim JSON As String = Await httpClient.GetStringAsync(URL_cadangan)

            Dim serializer As New JavaScriptSerializer()
            Dim data = serializer.Deserialize(Of Dictionary(Of String, Object))(JSON)
            ' An empty deserialisation returns the result without setting PesanError or Ditemukan.
            If data Is Nothing Then Return hasil

            ' The status is lowercased before comparison, so "OK" and "Exists" are accepted as
            ' well.
            Dim status As String = If(data.ContainsKey("status"), Convert.ToString(data("status")).ToLower(), "")
            If status <> "exists" AndAlso status <> "ok" Then
                hasil.PesanError = If(data.ContainsKey("message"), Convert.ToString(data("message")), "Tidak ditemukan.")
                Return hasil
            End If

            Dim objData = If(data.ContainsKey("data"), data("data"), Nothing)
            Dim dataDict = TryCast(objData, Dictionary(Of String, Object))
            If dataDict Is Nothing Then Return hasil

            hasil.Nama = AmbilString(dataDict, "nama")
            hasil.Provinsi = AmbilString(dataDict, "provinsi")
            hasil.Kota = RapikanKota(AmbilString(dataDict, "kota"))
            ' Grid is filled only on this path; the URL_API path never sets it.
            hasil.Grid = RapikanGrid(AmbilString(dataDict, "grid"))
            hasil.Callsign = AmbilString(dataDict, "callsign")
            hasil.Tingkat = AmbilString(dataDict, "tingkat")
            hasil.Status = AmbilString(dataDict, "status")
            ' The key masa_laku is preferred, and masa_berlaku is read only when that yields an
            ' empty string.
            hasil.MasaBerlaku = AmbilString(dataDict, "masa_laku")
            If hasil.MasaBerlaku = "" Then hasil.MasaBerlaku = AmbilString(dataDict, "masa_berlaku")
            hasil.Ditemukan = Not (hasil.Nama = "" AndAlso hasil.Provinsi = "")
        Catch
            ' Every exception is reduced to a silent not-found with no PesanError, so
            ' CariCallsignAsync simply moves on to URL_API.
            hasil.Ditemukan = False
        End Try
        Return hasil
    End Function

End Module
