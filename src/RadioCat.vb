Imports System.IO.Ports
Imports System.Text

''' <summary>
''' Komunikasi CAT/CI-V ke radio lewat COM. Mendukung 4 protokol:
''' Yaesu 817 (ubah frekuensi + tanya status lengkap), Icom CI-V
''' (penelusuran alamat berjalan), Kenwood dan Yaesu CAT (teks).
''' Frekuensi diterima via event FrekuensiDiterima (thread port).
''' </summary>
Public Class RadioCat

    Private port As SerialPort
    Private ReadOnly buffer As New List(Of Byte)()
    Private ReadOnly kunci As New Object()
    Private ReadOnly kunciBaca As New Object()
    Private protokol As ProtokolRadio
    Private alamatRadio As Byte
    Private alamatPc As Byte
    Private digitFrek As Integer = 8

    Public Event FrekuensiDiterima(hz As Long)
    Public Event ModeDiterima(kode As Byte)

    ' ---- Diagnostik: jejak data mentah dari port ----
    Public Property TerakhirRespon As Date = Date.MinValue   ' balasan (frekuensi) terdeteksi
    Public Property TerakhirByte As Date = Date.MinValue     ' byte masuk dari port
    Public Property TerakhirEcho As Date = Date.MinValue     ' echo pancaran sendiri (di-skip)
    Public Property AlamatLainTerlihat As Byte = 0           ' alamat asing (binding lain tmpt ini)
    Public Property TerakhirDitolak As Date = Date.MinValue  ' perintah ditolak radio ('?')
    Public Property JumlahByte As Long = 0                   ' total byte masuk dari port
    Public Property JumlahByteKirim As Long = 0              ' total byte terkirim ke port
    Public Property ErrorTerakhir As String = ""             ' pesan error tulis/buka port terakhir
    Public ReadOnly Property Terbuka As Boolean
        Get
            Return port IsNot Nothing AndAlso port.IsOpen
        End Get
    End Property

    Public Sub Buka(s As RadioSetting)
        Tutup()
        protokol = s.Protokol
        alamatRadio = s.AlamatRadio
        alamatPc = s.AlamatPc
        ' A DigitFrek of zero or less falls back to 11 digits for Kenwood and 8 for the others.
        digitFrek = If(s.DigitFrek > 0, s.DigitFrek,
            If(protokol = ProtokolRadio.Kenwood, 11, 8))

        Dim p As New SerialPort(s.PortName, s.BaudRate, Parity.None, 8,
            If(s.StopBit = 2, StopBits.Two, StopBits.One))
        p.Handshake = Handshake.None
        p.DtrEnable = s.Dtr
        p.RtsEnable = s.Rts
        p.ReadTimeout = 500
        p.WriteTimeout = 500
        ' The handler is attached before Open and removed again if Open throws, so a failed open
        ' leaves no handler behind.
        AddHandler p.DataReceived, AddressOf Port_DataReceived
        Try
            p.Open()
        Catch
            RemoveHandler p.DataReceived, AddressOf Port_DataReceived
            p.Dispose()
            Throw
        End Try

        ' Frame buffer, status queue and pending flag are reset under the same lock the receive
        ' path uses.
        SyncLock kunci
            buffer.Clear()
            antrian747.Clear()
            menunggu747 = False
        End SyncLock
        ' Reset diagnostik saat mulai
        TerakhirRespon = Date.MinValue
        TerakhirByte = Date.MinValue
        TerakhirEcho = Date.MinValue
        TerakhirDitolak = Date.MinValue
        AlamatLainTerlihat = 0
        JumlahByte = 0
        JumlahByteKirim = 0
        ErrorTerakhir = ""
        ' Buang data sisa dalam buffer UART driver agar respon
        ' dari radio salah dulu tidak meracuni sesi uji.
        Try : p.DiscardInBuffer() : Catch : End Try
        ' The field is assigned last, so sends and manual reads ignore the port until setup is
        ' done.
        port = p
    End Sub

    Public Sub Tutup()
        If port Is Nothing Then Return
        Dim p = port
        ' The field is cleared before closing, so KirimByte and BacaManual stop using the port
        ' first.
        port = Nothing
        Try
            RemoveHandler p.DataReceived, AddressOf Port_DataReceived
            If p.IsOpen Then p.Close()
        Catch
        End Try
        Try : p.Dispose() : Catch : End Try
    End Sub

#Region "Perintah keluar"

    ''' <summary>Minta frekuensi VFO A saat ini dari radio.</summary>
    Public Sub MintaFrekuensi()
        Select Case protokol
            Case ProtokolRadio.IcomCiv
                KirimCiv(&H3, Nothing)
            Case ProtokolRadio.Yaesu747
                Minta747()
            Case ProtokolRadio.YaesuCat
                KirimTeks("FA;")
            Case Else
                KirimTeks("FA;")
        End Select
    End Sub

    ''' <summary>Minta mode operasi (kode internal) saat ini dari radio.</summary>
    Public Sub MintaMode()
        Select Case protokol
            Case ProtokolRadio.IcomCiv
                KirimCiv(&H4, Nothing)
            Case ProtokolRadio.Yaesu747
                Minta747()
            Case ProtokolRadio.YaesuCat
                KirimTeks("MD0;")
            Case Else
                KirimTeks("MD;")
        End Select
    End Sub

    Public Sub SetFrekuensi(hz As Long)
        If hz <= 0 Then Return
        Select Case protokol
            Case ProtokolRadio.IcomCiv
                KirimCiv(&H5, KeBcd(hz))
            Case ProtokolRadio.Yaesu747
                ' 817 tidak mengenal ";", frekuensi dikirim tanpa digit rendah
                Dim b = KeBcd(hz \ 10)
                ' Sends the four low-order BCD bytes of hz\10, least significant first, then the
                ' command byte. For 14074000 Hz: 1407400 becomes 00 74 40 01, so digits above
                ' eight tens-of-hertz digits are dropped.
                Antre747(New Byte() {b(0), b(1), b(2), b(3), &HA})
            Case Else
                Dim t = hz.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' Too long for the current width, the frequency is silently not sent. Example:
                ' 14074000 with 11 digits sends "FA00014074000;".
                If t.Length > digitFrek Then Return  ' tidak muat di tampilan radio
                KirimTeks("FA" & t.PadLeft(digitFrek, "0"c) & ";")
        End Select
    End Sub

    Public Sub SetMode(kode As Byte)
        Select Case protokol
            Case ProtokolRadio.IcomCiv
                KirimCiv(&H6, New Byte() {kode})
            Case ProtokolRadio.Yaesu747
                Dim k = Mode747DariKode(kode)
                ' Codes with no match (RTTY, WFM, RTTY-R) send nothing.
                If k >= 0 Then Antre747(New Byte() {&H0, &H0, &H0, CByte(k), &HC})
            Case ProtokolRadio.YaesuCat
                Dim y = YaesuDariKode(kode)
                If y <> "" Then KirimTeks("MD0" & y & ";")
            Case Else
                Dim k = KenwoodDariKode(kode)
                If k <> "" Then KirimTeks("MD" & k & ";")
        End Select
    End Sub

    ''' <summary>Pancar mentah CI-V: FE FE &lt;radio&gt; &lt;pc&gt; &lt;cmd&gt; [data] FD.</summary>
    Private Sub KirimCiv(cmd As Byte, data As Byte())
        Dim g As New List(Of Byte)()
        g.Add(&HFE) : g.Add(&HFE)
        g.Add(alamatRadio) : g.Add(alamatPc)
        g.Add(cmd)
        If data IsNot Nothing Then g.AddRange(data)
        g.Add(&HFD)
        KirimByte(g.ToArray())
    End Sub

#End Region

#Region "Yaesu 817: status 345 byte"

    Private Const Status747 As Integer = 345
    Private Const OffsetMode747 As Integer = 24
    Private menunggu747 As Boolean
    Private mulaiTunggu747 As Date = Date.MinValue
    Private ReadOnly antrian747 As New Queue(Of Byte())()
    Private terakhirKirim747 As Date = Date.MinValue

    ''' <summary>Minta status lengkap 345 byte dari 817. Hanya
    ''' kirim perintah baru jika respon sebelumnya selesai atau timeout,
    ''' agar tidak menumpuk perintah di radio (pemicu '?').</summary>
    Private Sub Minta747()
        Dim kirimKini As Byte() = Nothing
        Dim respon As Byte() = Nothing
        SyncLock kunci
            If menunggu747 Then
                Dim lama = (Date.Now - mulaiTunggu747).TotalMilliseconds
                ' While a status reply is pending, both status polls and queued commands wait.
                ' After 1600 ms, a partial reply is still parsed if it reaches the mode byte at
                ' offset 24.
                If lama < 1600 Then Return  ' tunggu respon sebelumnya (timeout >1,5 dtk)
                If buffer.Count > OffsetMode747 Then respon = buffer.ToArray()  ' byte selain echo masuk → proses
                buffer.Clear()
                menunggu747 = False
            End If
            ' Queued set commands go before a new status poll. This is the only place the queue is
            ' drained, so queued commands leave only as frequency or mode is requested.
            If antrian747.Count > 0 Then
                kirimKini = antrian747.Dequeue()
            Else
                buffer.Clear()
                menunggu747 = True
                mulaiTunggu747 = Date.Now
                kirimKini = New Byte() {0, 0, 0, 0, &H10}
            End If
        End SyncLock
        If respon IsNot Nothing Then ProsesStatus747(respon)
        KirimPelan(kirimKini)
    End Sub

    Private Sub Antre747(perintah As Byte())
        Dim kirimSekarang As Boolean
        SyncLock kunci
            ' Sends at once only if nothing is pending, nothing is queued and 150 ms have passed
            ' since the last send. Otherwise the command waits for the next Minta747 call.
            kirimSekarang = Not menunggu747 AndAlso antrian747.Count = 0 AndAlso
                (Date.Now - terakhirKirim747).TotalMilliseconds > 150
            If Not kirimSekarang Then antrian747.Enqueue(perintah)
        End SyncLock
        If kirimSekarang Then KirimPelan(perintah)
    End Sub

    Private Sub KirimPelan(data As Byte())
        terakhirKirim747 = Date.Now
        For i As Integer = 0 To data.Length - 1
            KirimByte(New Byte() {data(i)})
            ' Blocks the calling thread about 5 ms per gap, roughly 20 ms for a 5-byte command.
            If i < data.Length - 1 Then Threading.Thread.Sleep(5)  ' jeda antarbyte (<25ms)
        Next
    End Sub

    ''' <summary>Dipanggil dari BacaManual saat radio diam: jika respon 817
    ''' sudah mencapai 344 byte dan hening >0,15 dtk, proses statusnya.</summary>
    Private Sub CekStatus747Diam()
        Dim respon As Byte() = Nothing
        SyncLock kunci
            ' Accepts a reply one byte short of 345, but only after 150 ms without new bytes.
            ' ProsesByte alone completes a frame only at the full 345.
            If menunggu747 AndAlso buffer.Count >= 344 AndAlso
                (Date.Now - TerakhirByte).TotalMilliseconds > 150 Then
                respon = buffer.ToArray()
                buffer.Clear()
                menunggu747 = False
            End If
        End SyncLock
        If respon IsNot Nothing Then ProsesStatus747(respon)
    End Sub

    ''' <summary>s = respon status. s(1..5) frekuensi BCD, s(24) mode.</summary>
    Private Sub ProsesStatus747(s As Byte())
        If s.Length <= OffsetMode747 Then Return
        Dim hz = BcdBesarDulu(s, 1, 5)
        ' Tries three readings until one falls within 100 kHz to 60 MHz. An invalid BCD nibble
        ' gives -1, which fails the range and falls through. Example: s(1..4) = 01 40 74 00 gives
        ' 1407400 × 10 = 14074000.
        If hz < 100000 OrElse hz > 60000000 Then hz = BcdBesarDulu(s, 1, 4) * 10
        If hz < 100000 OrElse hz > 60000000 Then hz = BcdBesarDulu(s, 2, 4) * 10
        If hz >= 100000 Then
            ' Reached only when a fallback reading exceeds 60 MHz; no event is raised then.
            If hz > 60000000 Then Return
            TerakhirRespon = Date.Now
            RaiseEvent FrekuensiDiterima(hz)
            Dim km = KodeDari747(s(OffsetMode747))
            If km >= 0 Then RaiseEvent ModeDiterima(CByte(km))
        End If
    End Sub

    ''' <summary>BCD dengan byte paling signifikan lebih dulu.</summary>
    Private Shared Function BcdBesarDulu(b As Byte(), mulai As Integer, jumlah As Integer) As Long
        Dim hz As Long = 0
        For i As Integer = mulai To mulai + jumlah - 1
            Dim hi As Integer = (b(i) >> 4) And &HF
            Dim lo As Integer = b(i) And &HF
            If hi > 9 OrElse lo > 9 Then Return -1
            hz = hz * 100 + hi * 10 + lo
        Next
        Return hz
    End Function

    ''' <summary>Peta bit mode 817 → kode internal.</summary>
    Private Shared Function KodeDari747(b As Byte) As Integer
        ' Bits are tested in this order and the first set bit wins.
        If (b And &H10) <> 0 Then Return 0  ' LSB
        If (b And &H8) <> 0 Then Return 1   ' USB
        If (b And &H4) <> 0 Then Return 3   ' CW
        If (b And &H2) <> 0 Then Return 2   ' AM
        If (b And &H1) <> 0 Then Return 5   ' FM
        Return -1
    End Function

    ''' <summary>Kode internal → kode perintah CAT 817 (hanya mode yang
    ''' punya padanan: LSB USB CW AM FM).</summary>
    Private Shared Function Mode747DariKode(kode As Byte) As Integer
        Select Case kode
            Case 0 : Return 0  ' LSB
            Case 1 : Return 1  ' USB
            ' CW-R is sent as CW, so a later status reply reports code 3, not 7.
            Case 3, 7 : Return 2  ' CW/CW-R
            Case 2 : Return 4  ' AM
            Case 5 : Return 6  ' FM
            Case Else : Return -1
        End Select
    End Function

#End Region

    Private Sub KirimTeks(perintah As String)
        KirimByte(Encoding.ASCII.GetBytes(perintah))
    End Sub

    Private Sub KirimByte(data As Byte())
        ' A local copy keeps the reference stable if Tutup clears the field during the write.
        Dim p As SerialPort = port
        If p Is Nothing OrElse Not p.IsOpen Then Return
        Try
            p.Write(data, 0, data.Length)
            JumlahByteKirim += data.Length
            ' Cleared on every successful write, so it reflects only the latest write.
            ErrorTerakhir = ""
        Catch ex As Exception
            ErrorTerakhir = ex.Message
            ' port sedang ditutup / bermasalah: abaikan
        End Try
    End Sub

    Public Shared Function KeBcd(hz As Long) As Byte()
        ' Five bytes hold ten decimal digits, lowest pair first. Example: 14074000 gives 00 40 07
        ' 14 00.
        Dim b(4) As Byte
        Dim sisa = hz
        For i As Integer = 0 To 4
            Dim p = CInt(sisa Mod 100)
            sisa \= 100
            b(i) = CByte((p \ 10) << 4 Or (p Mod 10))
        Next
        Return b
    End Function

    ''' <summary>BCD dengan byte paling rendah lebih dulu (urutan CI-V).</summary>
    Public Shared Function DariBcd(data As Byte(), mulai As Integer, jumlah As Integer) As Long
        Dim nilai As Long = 0
        ' Reads from the last byte back. Bytes 00 40 07 14 00 give 14074000. Any nibble above 9
        ' returns -1.
        For i As Integer = mulai + jumlah - 1 To mulai Step -1
            Dim hi = (data(i) >> 4) And &HF
            Dim lo = data(i) And &HF
            If hi > 9 OrElse lo > 9 Then Return -1
            nilai = nilai * 100 + hi * 10 + lo
        Next
        Return nilai
    End Function

    ''' <summary>Kode mode internal yang dikirim/diterima antar komponen:
    ''' 0 LSB 1 USB 2 AM 3 CW 4 RTTY 5 FM 6 WFM 7 CW-R 8 RTTY-R.</summary>
    Public Shared Function NamaMode(kode As Byte) As String
        Select Case kode
            Case 0 : Return "LSB"
            Case 1 : Return "USB"
            Case 2 : Return "AM"
            Case 3 : Return "CW"
            Case 4 : Return "RTTY"
            Case 5 : Return "FM"
            Case 6 : Return "WFM"
            Case 7 : Return "CW-R"
            Case 8 : Return "RTTY-R"
            Case Else : Return "?"
        End Select
    End Function

    Public Shared Function KodeDariYaesu(c As Char) As Integer
        Select Case Char.ToUpperInvariant(c)
            Case "1"c, "8"c : Return 0 ' LSB (817: "8" = LSB-D)
            Case "2"c, "C"c : Return 1 ' USB (C-R dianggap USB)
            Case "3"c : Return 3 ' CW
            Case "4"c, "A"c, "B"c, "E"c : Return 5 ' FM (AM-N dianggap FM)
            Case "5"c, "D"c : Return 2 ' AM (AM-D dianggap AM)
            Case "6"c : Return 4 ' RTTY
            Case "7"c : Return 7 ' CW-R
            Case "9"c : Return 8 ' RTTY-R
            Case Else : Return -1
        End Select
    End Function

    Public Shared Function YaesuDariKode(kode As Byte) As String
        Select Case kode
            Case 0 : Return "1" ' LSB
            Case 1 : Return "2" ' USB
            Case 2 : Return "5" ' AM
            Case 3 : Return "3" ' CW
            Case 4 : Return "6" ' RTTY
            Case 5 : Return "4" ' FM
            Case 7 : Return "7" ' CW-R
            Case 8 : Return "9" ' RTTY-R
            Case Else : Return ""
        End Select
    End Function

    Public Shared Function KodeDariKenwood(c As Char) As Integer
        Select Case c
            Case "1"c : Return 0 ' LSB
            Case "2"c : Return 1 ' USB
            Case "3"c : Return 3 ' CW
            Case "4"c : Return 5 ' FM
            Case "5"c : Return 2 ' AM
            Case "6"c : Return 4 ' FSK/RTTY
            Case "7"c : Return 7 ' CW-R
            Case "9"c : Return 8 ' FSK-R
            Case Else : Return -1
        End Select
    End Function

    Public Shared Function KenwoodDariKode(kode As Byte) As String
        Select Case kode
            Case 0 : Return "1"
            Case 1 : Return "2"
            Case 2 : Return "5" ' AM
            Case 3 : Return "3"
            Case 4 : Return "6" ' RTTY
            Case 5 : Return "4" ' FM
            Case 7 : Return "7"
            Case 8 : Return "9"
            Case Else : Return ""
        End Select
    End Function

    Private Sub Port_DataReceived(sender As Object, e As SerialDataReceivedEventArgs)
        BacaTersedia(TryCast(sender, SerialPort))
    End Sub

    ''' <summary>Pemanggilan manual (dari pemasca) untuk radio yang tidak
    ''' memicu event DataReceived.</summary>
    Public Sub BacaManual()
        BacaTersedia(port)
        If protokol = ProtokolRadio.Yaesu747 Then CekStatus747Diam()
    End Sub

    Private Sub BacaTersedia(p As SerialPort)
        If p Is Nothing Then Return
        Dim data As Byte() = Nothing
        Dim n As Integer = 0
        ' kunciBaca serializes reads between the DataReceived thread and BacaManual. Frame parsing
        ' happens after the lock is released.
        SyncLock kunciBaca
            Try
                If Not p.IsOpen Then Return
                Dim tersedia = p.BytesToRead
                If tersedia <= 0 Then Return
                data = New Byte(tersedia - 1) {}
                n = p.Read(data, 0, tersedia)
            Catch
                Return
            End Try
        End SyncLock
        If n <= 0 Then Return
        TerakhirByte = Date.Now          ' ada data masuk dari port
        JumlahByte += n
        ProsesByte(data, n)
    End Sub

    ''' <summary>Rakit byte masuk menjadi frame per protokol.
    ''' Diekspos agar dapat diuji dengan byte yang dilaporkan pengguna.</summary>
    Public Sub ProsesByte(data As Byte(), jumlah As Integer)
        If protokol = ProtokolRadio.Yaesu747 Then
            ' Respon tetap 345 byte. Byte pertama kadang tidak
            ' cocok pada saat awal port dibuka atau setelah perintah MD0.
            Dim status As Byte() = Nothing
            SyncLock kunci
                For i = 0 To jumlah - 1 ' buffer.add adalah byte yang diterima secara sekuensial atau dalam aliran
                    buffer.Add(data(i))
                Next
                If buffer.Count >= Status747 Then
                    ' Bytes past 345 in the same chunk are cleared with the frame, so the next
                    ' reply starts from an empty buffer.
                    status = buffer.GetRange(0, Status747).ToArray()
                    buffer.Clear() ' hapus buffer, agar data berikutnya bersih
                    menunggu747 = False
                End If
            End SyncLock
            If status IsNot Nothing Then ProsesStatus747(status)
        ElseIf protokol = ProtokolRadio.IcomCiv Then
            Dim cf As New List(Of Byte())()
            ' untuk pada protokol ci-v
            SyncLock kunci
                For i = 0 To jumlah - 1
                   buffer.Add(data(i))
                Next
                AmbilFrameCiv(cf)
            End SyncLock
            For Each f In cf
                ProsesFrameCiv(f)
            Next
        Else
            ' untuk protokol teks (yaesu dan kenwood) yang selain mengirimkan "{mode}?;"
            Dim pesan As New List(Of String)()
            SyncLock kunci
                For i = 0 To jumlah - 1
                   buffer.Add(data(i))
                Next
                AmbilPesanTeks(pesan)
            End SyncLock
            For Each m In pesan
                ProsesPesanTeks(m)
            Next
        End If
    End Sub

    ''' <summary>Buka supaya bisa diuji: atur protokol/alamat/digit tanpa membuka port.</summary>
    Public Sub SiapkanUji(s As RadioSetting)
        protokol = s.Protokol
        alamatRadio = s.AlamatRadio
        alamatPc = s.AlamatPc
        ' Unlike Buka, no default applies. With 0, every frequency is too long, so SetFrekuensi
        ' sends nothing.
        digitFrek = s.DigitFrek
    End Sub

    Private Sub AmbilFrameCiv(hasil As List(Of Byte()))
        Do
            Dim awal As Integer = -1
            For i = 0 To buffer.Count - 2
                If buffer(i) = &HFE AndAlso buffer(i + 1) = &HFE Then
                    awal = i
                    Exit For
                End If
            Next
            If awal < 0 Then
                ' Sisa terakhir boleh saja FE yang separuh/belum lengkap;
                ' byte yang lebih dulu hanya sampah dan tidak boleh dibiarkan
                ' tumbuh tanpa batas jika frame sebelumnya rusak.
                If buffer.Count > 0 AndAlso buffer(buffer.Count - 1) = &HFE Then
                    buffer.RemoveRange(0, buffer.Count - 1)
                Else
                    buffer.Clear()
                End If
                Return
            End If
            If awal > 0 Then buffer.RemoveRange(0, awal)

            Dim isi As Integer = 0
            ' Skips any run of FE bytes, so a preamble of more than two FE still leaves isi at the
            ' address byte.
            While isi < buffer.Count AndAlso buffer(isi) = &HFE : isi += 1 : End While
            Dim akhir = buffer.IndexOf(&HFD, isi)
            If akhir < 0 Then
                ' Caps an unterminated frame at 64 bytes, so a lost FD cannot grow the buffer
                ' without bound.
                If buffer.Count > 64 Then buffer.Clear()
                Return
            End If
            Dim panjang = akhir - isi
            ' Content excludes the preamble and FD. At least three bytes (to, from, command) are
            ' required, which keeps f(0..2) in range in ProsesFrameCiv.
            If panjang >= 3 Then hasil.Add(buffer.GetRange(isi, panjang).ToArray())
            buffer.RemoveRange(0, akhir + 1)
        Loop
    End Sub

    Private Sub ProsesFrameCiv(f As Byte())
        Dim tujuan = f(0), pembuat = f(1), perintah = f(2)
        ' The echo check comes before the radio-address check, because the PC's own frames appear
        ' on the shared bus.
        If pembuat = alamatPc Then
            ' pancaran sendiri: echo ke jalur radio pada bus CI-V bersama
            TerakhirEcho = Date.Now      ' diagnostik; tidak mengaktifkan radio
            Return
        End If
        If pembuat <> alamatRadio Then
            ' Address 0 and E0 are not recorded as foreign.
            If pembuat <> 0 AndAlso pembuat <> &HE0 Then AlamatLainTerlihat = pembuat
            Return
        End If
        ' Destination 0 is also accepted, as well as frames addressed to this PC.
        If tujuan <> alamatPc AndAlso tujuan <> 0 Then Return
        TerakhirRespon = Date.Now        ' balasan frekuensi/mode terdeteksi

        Dim panjangData = f.Length - 3
        Select Case perintah
            Case 0, 3
                If panjangData >= 4 Then
                    ' At most five BCD bytes are read; four are the minimum accepted.
                    Dim hz = DariBcd(f, 3, Math.Min(panjangData, 5))
                    If hz > 0 Then RaiseEvent FrekuensiDiterima(hz)
                End If
            Case 1, 4
                If panjangData >= 1 Then RaiseEvent ModeDiterima(f(3))
        End Select
    End Sub

    Private Sub AmbilPesanTeks(hasil As List(Of String))
        Do
            Dim ujung = buffer.IndexOf(&H3B)  ' ';'
            If ujung < 0 Then
                ' Without a ';', more than 256 bytes are dropped to bound the buffer.
                If buffer.Count > 256 Then buffer.Clear()
                Return
            End If
            Dim pesan = Encoding.ASCII.GetString(buffer.GetRange(0, ujung).ToArray())
            buffer.RemoveRange(0, ujung + 1)
            ' Buang karakter selain huruf, angka dan '?'
            pesan = New String(pesan.Where(Function(ch) Char.IsLetterOrDigit(ch) OrElse ch = "?"c).ToArray())
            pesan = pesan.ToUpperInvariant()
            If pesan <> "" Then hasil.Add(pesan)
        Loop
    End Sub

    Private Sub ProsesPesanTeks(m As String)
        ' Checked first, so a rejection ending in '?' is never parsed as a frequency or mode.
        If m.EndsWith("?") Then
            TerakhirDitolak = Date.Now  ' radio menolak perintah/frekuensi
            Return
        End If
        If m.StartsWith("FA") AndAlso m.Length > 2 Then
            Dim t = m.Substring(2)
            Dim hz As Long
            If t.All(AddressOf Char.IsDigit) AndAlso Long.TryParse(t, hz) AndAlso hz > 0 Then
                ' Later SetFrekuensi calls pad to the width the radio itself used. "FA00014074000"
                ' sets 11 digits.
                digitFrek = t.Length  ' sesuaikan dengan format radio
                TerakhirRespon = Date.Now
                RaiseEvent FrekuensiDiterima(hz)
            End If
        ElseIf m.StartsWith("MD") AndAlso m.Length >= 3 Then
            Dim km As Integer
            If protokol = ProtokolRadio.YaesuCat Then
                ' Yaesu replies carry "MD0" before the mode, so the last character is read.
                ' Kenwood's mode is the third character.
                km = KodeDariYaesu(m(m.Length - 1))
                ' setelah responsnya adalah MD0<mode> bukan MD<mode>
            Else
                km = KodeDariKenwood(m(2)) ' ketiga
            End If
            If km >= 0 Then
                ' tanggapan dengan mode dari radio saat request mode atau saat
                ' break mode pada radio diaktifkan
                TerakhirRespon = Date.Now
                RaiseEvent ModeDiterima(CByte(km))
            End If
        End If
    End Sub
End Class
