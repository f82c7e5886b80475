''' <summary>
''' Kredensial pencarian DX + konfigurasi pengambilan data. Disimpan apa adanya
''' tetapi sandi disamarkan (XOR + Base64) agar tidak terbaca mentah — bukan enkripsi sejati.
''' </summary>
Public Class AkunDx
    Public QrzUser As String = ""
    Public QrzPass As String = ""

    Public HamUser As String = ""
    Public HamPass As String = ""

    ''' <summary>Aktifkan pencarian via Callook.info.</summary>
    Public PakaiCallook As Boolean = True

    ''' <summary>
    ''' Shared instance set by Muat or Simpan; once it is set, Muat returns it without rereading the
    ''' file, so all callers share and change one object.
    ''' </summary>
    Private Shared _cache As AkunDx

    ''' <summary>
    ''' Both Samarkan and Buka apply these bytes cyclically; changing them makes passwords already
    ''' saved decode to different text.
    ''' </summary>
    Private Shared ReadOnly KUNCI() As Byte =
        System.Text.Encoding.UTF8.GetBytes("KUNCI-PENYAMARAN-DI-SINI")

    Private Shared Function FileAkun() As String
        Dim folder As String = System.IO.Path.Combine(
            System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "SYRENIXLogger")
        ' The folder is created on every call so that the first write does not fail on a missing
        ' folder.
        System.IO.Directory.CreateDirectory(folder)
        Return System.IO.Path.Combine(folder, "akun_dx.txt")
    End Function

    Private Shared Function Samarkan(s As String) As String
        Dim b() As Byte = System.Text.Encoding.UTF8.GetBytes(If(s, ""))
        For i As Integer = 0 To b.Length - 1
            ' Byte i uses key byte i Mod key length, so the key repeats over longer input;
            ' applying the same XOR again in Buka restores the original byte.
            b(i) = CByte(b(i) Xor KUNCI(i Mod KUNCI.Length))
        Next
        Return System.Convert.ToBase64String(b)
    End Function

    Private Shared Function Buka(s As String) As String
        Try
            Dim b() As Byte = System.Convert.FromBase64String(If(s, ""))
            For i As Integer = 0 To b.Length - 1
                b(i) = CByte(b(i) Xor KUNCI(i Mod KUNCI.Length))
            Next
            Return System.Text.Encoding.UTF8.GetString(b)
        Catch
            Return ""
        End Try
    End Function

    Public Shared Function Muat() As AkunDx
        If _cache IsNot Nothing Then Return _cache
        Dim a As New AkunDx()
        Try
            If System.IO.File.Exists(FileAkun()) Then
                For Each baris As String In System.IO.File.ReadAllLines(FileAkun(), System.Text.Encoding.UTF8)
                    Dim sama As Integer = baris.IndexOf("="c)
                    ' Splitting at the first '=' lets values contain '='; lines with no '=' or
                    ' starting with it are skipped.
                    If sama <= 0 Then Continue For
                    Dim nama As String = baris.Substring(0, sama)
                    Dim nilai As String = baris.Substring(sama + 1)
                    Select Case nama
                        Case "QrzUser" : a.QrzUser = nilai
                        Case "QrzPass" : a.QrzPass = Buka(nilai)
                        Case "HamUser" : a.HamUser = nilai
                        Case "HamPass" : a.HamPass = Buka(nilai)
                        ' Anything other than exactly "0", including an empty value, keeps Callook
                        ' on.
                        Case "Callook" : a.PakaiCallook = (nilai <> "0")
                    End Select
                Next
            End If
        Catch
        End Try
        ' The result is cached even when reading failed, so later calls keep the defaults until
        ' Simpan replaces them.
        _cache = a
        Return a
    End Function

    Public Sub Simpan()
        Try
            System.IO.File.WriteAllLines(FileAkun(), {
                "QrzUser=" & QrzUser.Trim(),
                "QrzPass=" & Samarkan(QrzPass),
                "HamUser=" & HamUser.Trim(),
                "HamPass=" & Samarkan(HamPass),
                "Callook=" & If(PakaiCallook, "1", "0")}, New System.Text.UTF8Encoding(False))
        Catch
        End Try
        ' The cache is updated even if the write failed, so the new values stay in effect for this
        ' run.
        _cache = Me
        ' Sesi lama ditutup agar login ulang dengan akun baru.
        DxLookup.LupakanSesi()
    End Sub
End Class
