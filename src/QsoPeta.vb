''' <summary>Satu QSO yang digambar di peta, beserta keadaan gambarnya.</summary>
Public Class QsoPeta
    Public Callsign As String = ""
    ''' <summary>yyyyMMdd (UTC).</summary>
    Public Tanggal As String = ""
    ''' <summary>HHmmss (UTC).</summary>
    Public Jam As String = ""
    Public Band As String = ""
    Public Mode As String = ""
    Public Freq As String = ""
    Public Nama As String = ""
    Public Kota As String = ""
    Public Provinsi As String = ""
    Public Grid As String = ""
    Public Lat, Lon As Double
    ''' <summary>True bila posisi diperkirakan dari prefix callsign, bukan dari grid.</summary>
    Public Perkiraan As Boolean
    Public Km As Integer
    Public Arah As Integer
    Public Warna As Color = Color.White

    ' Keadaan gambar (diatur PetaKanvas).
    Public Px As PointF
    Public AdaPx As Boolean
    Public Selesai As Boolean = True
    Public AnimMulai As Double = -1
    Public AnimLama As Double
    Public AnimPuncak As Boolean

    ''' <summary>Kunci urutan waktu: yyyyMMddHHmmss.</summary>
    Public ReadOnly Property Waktu As String
        Get
            Return Tanggal & Jam
        End Get
    End Property
End Class
