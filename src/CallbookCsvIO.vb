' Downloads callbook CSV text and returns whatever ImporDariTeksCsv makes of it. The primary
' download is discarded when it fails or when its text does not begin with a Callsign header,
' quoted or bare. In either case a second download from URL_UPDATE_CADANGAN is used instead, and
' that download has no catch, so its errors reach the caller.
Imports System.Net.Http

Partial Module CallbookCsvIO
    Public Async Function UpdateCallbookDariServerAsync() As Task(Of Integer)
        Try
            ' TLS 1.2 and 1.1 are added to the protocols already enabled, and a failure to set
            ' them is ignored.
            System.Net.ServicePointManager.SecurityProtocol =
                System.Net.ServicePointManager.SecurityProtocol Or System.Net.SecurityProtocolType.Tls12 Or System.Net.SecurityProtocolType.Tls11
        Catch
        End Try
        Using httpClient As New System.Net.Http.HttpClient()
            httpClient.Timeout = TimeSpan.FromSeconds(90)
            Dim teks As String = ""
            Try
                teks = Await httpClient.GetStringAsync(URL_UPDATE_CALLBOOK)
                If Not teks.TrimStart().StartsWith("""Callsign""", StringComparison.OrdinalIgnoreCase) AndAlso
                   Not teks.TrimStart().StartsWith("Callsign", StringComparison.OrdinalIgnoreCase) Then
                    teks = ""
                End If
            Catch
                teks = ""
            End Try
            If teks = "" Then
                teks = Await httpClient.GetStringAsync(URL_UPDATE_CADANGAN)
            End If
            Return ImporDariTeksCsv(teks)
        End Using
    End Function
End Module
