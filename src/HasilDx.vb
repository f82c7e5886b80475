''' <summary>
''' Holds the result of one callsign lookup; string fields start empty rather than Nothing.
''' </summary>
Public Class HasilDx
    Public Ditemukan As Boolean
    Public Callsign As String = ""
    Public Nama As String = ""
    Public Kota As String = ""
    ''' <summary>Kode ISO maupun nama negara (tergantung sumber).</summary>
    Public Negara As String = ""
    ''' <summary>Bagian/county di negara yang sama (mis. "MA" untuk Massachusetts di US).</summary>
    Public State As String = ""
    Public Grid As String = ""
    Public Sumber As String = ""
    Public Pesan As String = ""

    ''' <summary>Gabungan State + Negara (mis. "MA, US" atau "DKI Jakarta, ID").</summary>
    Public ReadOnly Property Wilayah As String
        Get
            ' For example "MA" and "US" give "MA, US"; State alone gives "MA", and both empty give
            ' "".
            If State <> "" AndAlso Negara <> "" Then Return State & ", " & Negara
            If Negara = "" Then Return State
            Return Negara
        End Get
    End Property

    ''' <summary>True bila penyedia online (bukan hanya prefix) menemukan callsign.</summary>
    Public ReadOnly Property DitemukanInternet As Boolean
        Get
            Return Ditemukan AndAlso Sumber <> "" AndAlso Sumber <> "prefix"
        End Get
    End Property

    ''' <summary>Teks wilayah untuk kotak PROVINSI.</summary>
    Public ReadOnly Property Provinsi As String
        Get
            Return Wilayah
        End Get
    End Property
End Class
