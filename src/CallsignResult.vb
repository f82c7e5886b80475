''' <summary>
''' Hasil satu pencarian callsign lewat API callsign; teks mulai kosong, bukan Nothing.
''' </summary>
Public Class CallsignResult
    Public Ditemukan As Boolean
    Public Callsign As String = ""
    Public Nama As String = ""
    Public Provinsi As String = ""
    Public Kota As String = ""
    Public Grid As String = ""
    Public Tingkat As String = ""
    Public Status As String = ""
    Public MasaBerlaku As String = ""
    Public Organisasi As String = ""
    Public Alamat As String = ""
    Public PesanError As String = ""
End Class

Partial Module CallsignLookup
    Public Const URL_API As String = "https://app.qsolog.example/api/callsign.php?call={0}"
    Public Const URL_API_1XY As String = "https://app.qsolog.example/api/1xy/{0}.json"

    ''' <summary>
    ''' One shared client serves the whole module, with a 15-second timeout on each request.
    ''' </summary>
    Private ReadOnly httpClient As New System.Net.Http.HttpClient() With {.Timeout = TimeSpan.FromSeconds(15)}

    ''' <summary>
    ''' Returns "" for a missing dictionary, a missing key or a Nothing value. Otherwise it returns
    ''' the value's string form, trimmed.
    ''' </summary>
    Private Function AmbilString(data As Dictionary(Of String, Object), kunci As String) As String
        If data Is Nothing OrElse Not data.ContainsKey(kunci) OrElse data(kunci) Is Nothing Then Return ""
        Return Convert.ToString(data(kunci)).Trim()
    End Function

    ''' <summary>Kota dirapikan seperti disimpan aplikasi: tanpa spasi ganda, huruf besar.</summary>
    Public Function RapikanKota(kota As String) As String
        ' Splits on spaces and tabs, drops empty pieces, rejoins with single spaces and
        ' uppercases. For example, "  bandung   barat " gives "BANDUNG BARAT", and Nothing gives
        ' "".
        Return String.Join(" ", If(kota, "").Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)).ToUpper()
    End Function
End Module
