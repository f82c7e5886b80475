' Turns a text into a QR code matrix and renders such a matrix as a bitmap, and also defines a
' small record for a contact sent through the code. Buat drives everything. It UTF-8 encodes the
' text, picks the smallest version that fits, and builds and pads the bit stream. It then splits
' the stream into blocks whose Reed-Solomon remainders come from SisaRs, interleaves them, and
' places them in a Boolean grid indexed (row, column). A parallel grid marks reserved pattern
' modules so that zigzag placement and PakaiMask skip them. The Galois-field tables are
' module-level state, filled once by SiapkanGf, which Buat calls before any arithmetic.
Imports System.Drawing
Imports System.Text

Public Module QrKode

    ' =====================================================================
    ' Generator QR Code versi 1..10, level koreksi M, byte mode (UTF-8).
    ' =====================================================================

    ' Tabel parameter level M (Medium), versi 1..10.
    ' [idx,0]=total kodeword ECC per blok
    ' [idx,1]=jumlah blok grup-1, [idx,2]=jumlah data kodeword per blok grup-1
    ' [idx,3]=jumlah blok grup-2, [idx,4]=jumlah data kodeword per blok grup-2
    Private ReadOnly BLOK_M(,) As Integer = {
        {0, 0, 0, 0, 0},      ' placeholder index 0
        {10, 1, 16, 0, 0},    ' v1
        {16, 1, 28, 0, 0},    ' v2
        {26, 1, 44, 0, 0},    ' v3
        {18, 2, 32, 0, 0},    ' v4
        {24, 2, 43, 0, 0},    ' v5
        {16, 4, 27, 0, 0},    ' v6  (M: 4 blok x 27)
        {18, 4, 31, 0, 0},    ' v7
        {22, 2, 38, 2, 39},   ' v8
        {22, 3, 36, 2, 37},   ' v9
        {26, 4, 43, 1, 44}    ' v10
    }

    ' Posisi pola alignment per versi
    Private ReadOnly POSISI_ALIGN()() As Integer = {
        New Integer() {}, New Integer() {},
        New Integer() {6, 18}, New Integer() {6, 22}, New Integer() {6, 26},
        New Integer() {6, 30}, New Integer() {6, 34},
        New Integer() {6, 22, 38}, New Integer() {6, 24, 42}, New Integer() {6, 26, 46},
        New Integer() {6, 28, 50}
    }

    ' --- Aritmatika Galois Field (untuk Reed-Solomon) ---
    Private EXP(511) As Integer
    Private LOG(255) As Integer
    ''' <summary>
    ''' Set after the first fill so that later calls to SiapkanGf return at once; the tables are
    ''' never written again.
    ''' </summary>
    Private sudahSiap As Boolean = False

    ''' <summary>
    ''' Generates successive powers of 2, reducing by the field polynomial on overflow: 128 doubled
    ''' is 256, and 256 Xor 285 is 29, so EXP(8) = 29 and LOG(29) = 8. LOG(0) has no meaning, which
    ''' is why Kali checks for zero first.
    ''' </summary>
    Private Sub SiapkanGf()
        If sudahSiap Then Return
        Dim x As Integer = 1
        For i As Integer = 0 To 254
            EXP(i) = x
            LOG(x) = i
            x <<= 1
            If x >= 256 Then x = x Xor 285  ' polinomial 0x11D
        Next
        ' The upper half repeats the 255-long cycle, so EXP(LOG(a) + LOG(b)) works for any sum up
        ' to 508 without a modulo.
        For i As Integer = 255 To 511
            EXP(i) = EXP(i - 255)
        Next
        sudahSiap = True
    End Sub

    Private Function Kali(a As Integer, b As Integer) As Integer
        If a = 0 OrElse b = 0 Then Return 0
        Return EXP(LOG(a) + LOG(b))
    End Function

    ' Generator polynomial degree nEc, hasilkan ECC untuk data tertentu
    Private Function SisaRs(data() As Integer, nEc As Integer) As Integer()
        ' Builds the generator polynomial as the product of (x + α^i) for i = 0 to nEc-1, with
        ' g(0) as the highest-degree coefficient. Each round shifts the coefficients one place and
        ' adds them times α^i, so g ends with nEc+1 coefficients.
        Dim g(nEc) As Integer
        g(0) = 1
        For i As Integer = 0 To nEc - 1
            Dim baru(nEc) As Integer
            For j As Integer = 0 To i
                baru(j) = baru(j) Xor g(j)
                baru(j + 1) = baru(j + 1) Xor Kali(g(j), EXP(i))
            Next
            g = baru
        Next
        ' hasil is a shift register dividing data times x^nEc by g. Each byte is combined with the
        ' outgoing leading term, the register shifts, and g times that factor is added. After the
        ' last byte it holds the nEc remainder bytes, which are the ECC.
        Dim hasil(nEc - 1) As Integer
        For Each d In data
            Dim faktor As Integer = d Xor hasil(0)
            For j As Integer = 0 To nEc - 2
                hasil(j) = hasil(j + 1) Xor Kali(g(j + 1), faktor)
            Next
            hasil(nEc - 1) = Kali(g(nEc), faktor)
        Next
        Return hasil
    End Function

    ' =====================================================================
    ' Membuat matriks QR. Format: byte mode, level M, versi 1..10.
    ' =====================================================================
    Public Function Buat(teks As String) As Boolean(,)
        SiapkanGf()
        ' A Nothing text is encoded as empty and gives a version 1 code holding zero bytes.
        Dim data() As Byte = Encoding.UTF8.GetBytes(If(teks, ""))

        ' Pilih versi terkecil yg muat (level M, byte mode)
        Dim versi As Integer = 0, totalData As Integer = 0
        ' Counts 4 mode bits, the length field and 8 bits per byte against the data capacity.
        ' Version 1 has 16 data codewords (128 bits), so 4 + 8 + 8·L ≤ 128 allows 14 bytes.
        ' Version 10 has 216 codewords and a 16-bit length, which allows 213 bytes.
        For v As Integer = 1 To 10
            Dim totalKodeword As Integer = BLOK_M(v, 1) * BLOK_M(v, 2) + BLOK_M(v, 3) * BLOK_M(v, 4)
            Dim lbBits As Integer = If(v <= 9, 8, 16)
            If 4 + lbBits + data.Length * 8 <= totalKodeword * 8 Then
                versi = v : totalData = totalKodeword : Exit For
            End If
        Next
        ' Text too long for version 10 yields Nothing, so callers must check before using
        ' KeGambar.
        If versi = 0 Then Return Nothing

        ' --- Bangun bit data ---
        Dim bits As New List(Of Boolean)
        ' Appends the low panjang bits of nilai, most significant first.
        Dim TulisBit As Action(Of Integer, Integer) =
            Sub(nilai As Integer, panjang As Integer)
                For i As Integer = panjang - 1 To 0 Step -1
                    bits.Add(((nilai >> i) And 1) = 1)
                Next
            End Sub
        TulisBit(4, 4)                                  ' mode byte
        TulisBit(data.Length, If(versi <= 9, 8, 16))    ' panjang
        For Each b In data : TulisBit(b, 8) : Next
        ' Writes up to four terminator zeros, fewer when the capacity is nearly reached; the fit
        ' test keeps the remaining room from going negative.
        TulisBit(0, Math.Min(4, totalData * 8 - bits.Count)) ' terminator
        ' Capacity is a whole number of bytes, so zero-filling to a boundary cannot overshoot it,
        ' and the alternating 0xEC and 0x11 pad bytes then fill it exactly.
        While bits.Count Mod 8 <> 0 : bits.Add(False) : End While
        Dim pad As Boolean = True
        While bits.Count < totalData * 8
            TulisBit(If(pad, &HEC, &H11), 8) : pad = Not pad
        End While

        ' Jadikan kodeword data
        Dim kodewordData(totalData - 1) As Integer
        For i As Integer = 0 To totalData - 1
            Dim nilai As Integer = 0
            For j As Integer = 0 To 7
                nilai = (nilai << 1) Or (If(bits(i * 8 + j), 1, 0))
            Next
            kodewordData(i) = nilai
        Next

        ' --- Bagi ke blok, hitung ECC, susun ---
        Dim nEc As Integer = BLOK_M(versi, 0)
        Dim listData As New List(Of Integer())
        Dim listEc As New List(Of Integer())
        Dim p As Integer = 0
        ' Group 1 blocks come first, then group 2, each cut from consecutive codewords through p.
        ' For version 8 this gives two blocks of 38 and two of 39, each with 22 ECC bytes. A
        ' group-2 count of 0 skips that group.
        For grup As Integer = 0 To 1
            Dim jumlahBlok As Integer = BLOK_M(versi, 1 + grup * 2)
            Dim kodeword As Integer = BLOK_M(versi, 2 + grup * 2)
            For b As Integer = 1 To jumlahBlok
                Dim blok(kodeword - 1) As Integer
                Array.Copy(kodewordData, p, blok, 0, kodeword)
                p += kodeword
                listData.Add(blok)
                listEc.Add(SisaRs(blok, nEc))
            Next
        Next

        ' Interleaves by taking the i-th codeword of every block, round by round. Shorter group-1
        ' blocks are skipped at the last index, so version 8's 39th round adds only two codewords.
        ' The ECC blocks follow, interleaved the same way.
        Dim kodewordAkhir As New List(Of Integer)
        Dim maksData As Integer = listData.Max(Function(x) x.Length)
        For i As Integer = 0 To maksData - 1
            For Each blok In listData
                If i < blok.Length Then kodewordAkhir.Add(blok(i))
            Next
        Next
        For i As Integer = 0 To nEc - 1
            For Each blok In listEc : kodewordAkhir.Add(blok(i)) : Next
        Next

        ' --- Tempelkan ke matriks ---
        Dim n As Integer = 17 + 4 * versi
        ' m holds colours, with True as dark; fungsi marks modules that data placement and masking
        ' must skip. Both grids are indexed (y, x), while Tempel takes x first.
        Dim m(n - 1, n - 1) As Boolean      ' modul
        Dim fungsi(n - 1, n - 1) As Boolean ' modul cadangan (fungsi)

        Dim Tempel As Action(Of Integer, Integer, Boolean) =
            Sub(x As Integer, y As Integer, hitam As Boolean)
                m(y, x) = hitam : fungsi(y, x) = True
            End Sub

        ' Pola timing
        For i As Integer = 0 To n - 1
            Tempel(6, i, i Mod 2 = 0)
            Tempel(i, 6, i Mod 2 = 0)
        Next
        ' Finder + separator
        For Each c In New Integer()() {New Integer() {3, 3}, New Integer() {n - 4, 3}, New Integer() {3, n - 4}}
            For dy As Integer = -4 To 4
                For dx As Integer = -4 To 4
                    Dim x As Integer = c(0) + dx, y As Integer = c(1) + dy
                    If x >= 0 AndAlso y >= 0 AndAlso x < n AndAlso y < n Then
                        Dim j As Integer = Math.Max(Math.Abs(dx), Math.Abs(dy))
                        Tempel(x, y, j <> 2 AndAlso j <> 4)
                    End If
                Next
            Next
        Next
        ' Alignment
        Dim posAlign() As Integer = POSISI_ALIGN(versi)
        For i As Integer = 0 To posAlign.Length - 1
            For j As Integer = 0 To posAlign.Length - 1
                If (i = 0 AndAlso j = 0) OrElse (i = 0 AndAlso j = posAlign.Length - 1) OrElse (i = posAlign.Length - 1 AndAlso j = 0) Then
                    Continue For
                End If
                For dy As Integer = -2 To 2
                    For dx As Integer = -2 To 2
                        Tempel(posAlign(i) + dx, posAlign(j) + dy, Math.Max(Math.Abs(dx), Math.Abs(dy)) <> 1)
                    Next
                Next
            Next
        Next
        ' Area format berita + dark module
        TulisFormat(m, fungsi, n, 0, True)
        ' Info versi (v>=7)
        If versi >= 7 Then
            Dim sisa As Integer = versi
            For i As Integer = 0 To 11 : sisa = (sisa << 1) Xor ((sisa >> 11) * &H1F25) : Next
            Dim versiBits As Integer = (versi << 12) Or sisa
            For i As Integer = 0 To 17
                Dim bit As Boolean = ((versiBits >> i) And 1) = 1
                Dim posJauh As Integer = n - 11 + (i Mod 3), bCol As Integer = i \ 3
                Tempel(posJauh, bCol, bit) : Tempel(bCol, posJauh, bit)
            Next
        End If

        ' --- Sisipkan bit data (zigzag) ---
        Dim bitData As New List(Of Boolean)
        For Each kw In kodewordAkhir
            For i As Integer = 7 To 0 Step -1 : bitData.Add(((kw >> i) And 1) = 1) : Next
        Next
        Dim idx As Integer = 0
        ' Walks column pairs from the right edge. Reaching column 6, the vertical timing line,
        ' shifts the pair to 5-4, and assigning the loop variable moves every later pair by one.
        For colAtas As Integer = n - 1 To 1 Step -2
            If colAtas = 6 Then colAtas = 5
            For vert As Integer = 0 To n - 1
                For lebar As Integer = 0 To 1
                    Dim x As Integer = colAtas - lebar
                    ' The direction alternates by pair. For n = 21, pair 20 runs upward, 18
                    ' downward, 16 upward, and after the shift pair 5 runs downward and 3 upward.
                    Dim arahAtas As Boolean = ((colAtas + 1) And 2) = 0
                    Dim y As Integer = If(arahAtas, n - 1 - vert, vert)
                    ' Reserved modules are passed over, and modules left after the bits run out
                    ' stay light.
                    If Not fungsi(y, x) AndAlso idx < bitData.Count Then
                        m(y, x) = bitData(idx) : idx += 1
                    End If
                Next
            Next
        Next

        ' --- Pilih mask dengan penalti terkecil ---
        Dim maskTerbaik As Integer = 0, penaltiTerbaik As Integer = Integer.MaxValue
        For mask As Integer = 0 To 7
            Dim salinan(,) As Boolean = CType(m.Clone(), Boolean(,))
            PakaiMask(salinan, fungsi, n, mask)
            TulisFormat(salinan, fungsi, n, mask, False)
            Dim pen As Integer = Penalti(salinan, n)
            If pen < penaltiTerbaik Then penaltiTerbaik = pen : maskTerbaik = mask
        Next
        PakaiMask(m, fungsi, n, maskTerbaik)
        TulisFormat(m, fungsi, n, maskTerbaik, False)
        Return m
    End Function

    ''' <summary>
    ''' Flips unreserved modules whose row y and column x satisfy the numbered condition, and values
    ''' above 6 use the last condition. Applying the same mask twice restores the grid.
    ''' </summary>
    Private Sub PakaiMask(m(,) As Boolean, fungsi(,) As Boolean, n As Integer, mask As Integer)
        For y As Integer = 0 To n - 1
            For x As Integer = 0 To n - 1
                If fungsi(y, x) Then Continue For
                Dim balik As Boolean
                Select Case mask
                    Case 0 : balik = (x + y) Mod 2 = 0
                    Case 1 : balik = y Mod 2 = 0
                    Case 2 : balik = x Mod 3 = 0
                    Case 3 : balik = (x + y) Mod 3 = 0
                    Case 4 : balik = ((y \ 2) + (x \ 3)) Mod 2 = 0
                    Case 5 : balik = ((x * y) Mod 2 + (x * y) Mod 3) = 0
                    Case 6 : balik = (((x * y) Mod 2 + (x * y) Mod 3) Mod 2) = 0
                    Case Else : balik = (((x + y) Mod 2 + (x * y) Mod 3) Mod 2) = 0
                End Select
                If balik Then m(y, x) = Not m(y, x)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Packs level bits 00 and the 3 mask bits, adds a 10-bit BCH remainder (generator 0x537), then
    ''' XORs with 0x5412. For mask 0 everything before the XOR is zero, so bits equals 0x5412.
    ''' </summary>
    Private Sub TulisFormat(m(,) As Boolean, fungsi(,) As Boolean, n As Integer, mask As Integer, tandai As Boolean)
        Dim data As Integer = (0 << 3) Or mask ' level M = 00
        Dim sisa As Integer = data
        For i As Integer = 0 To 9 : sisa = (sisa << 1) Xor ((sisa >> 9) * &H537) : Next
        Dim bits As Integer = ((data << 10) Or sisa) Xor &H5412

        Dim Tempel As Action(Of Integer, Integer, Integer) =
            Sub(x As Integer, y As Integer, i As Integer)
                m(y, x) = ((bits >> i) And 1) = 1
                If tandai Then fungsi(y, x) = True
            End Sub
        ' Sisi kiri-atas
        For i As Integer = 0 To 5 : Tempel(8, i, i) : Next
        Tempel(8, 7, 6) : Tempel(8, 8, 7) : Tempel(7, 8, 8)
        For i As Integer = 9 To 14 : Tempel(14 - i, 8, i) : Next
        ' Sisi kanan-bawah
        For i As Integer = 0 To 7 : Tempel(n - 1 - i, 8, i) : Next
        For i As Integer = 8 To 14 : Tempel(8, n - 15 + i, i) : Next
        ' Dark module tetap hitam
        m(n - 8, 8) = True
        If tandai Then fungsi(n - 8, 8) = True
    End Sub

    ' Hitung total penalti 4 aturan standar QR
    Private Function Penalti(m(,) As Boolean, n As Integer) As Integer
        Dim skor As Integer = 0
        ' Aturan 1: deret warna sama
        For arah As Integer = 0 To 1
            For i As Integer = 0 To n - 1
                Dim deret As Integer = 1
                Dim sb As New StringBuilder()
                For j As Integer = 0 To n - 1
                    Dim hit As Boolean = If(arah = 0, m(i, j), m(j, i))
                    sb.Append(If(hit, "1"c, "0"c))
                    If j > 0 Then
                        Dim sblm As Boolean = If(arah = 0, m(i, j - 1), m(j - 1, i))
                        If hit = sblm Then
                            deret += 1
                        Else
                            If deret >= 5 Then skor += 3 + (deret - 5)
                            deret = 1
                        End If
                    End If
                Next
                If deret >= 5 Then skor += 3 + (deret - 5)
                ' aturan finder-like (pattern 1:1:3:1:1)
                Dim pola As String = "0000" & sb.ToString() & "0000"
                Dim pos As Integer = pola.IndexOf("1011101")
                While pos >= 0
                    If pos >= 4 AndAlso pola.Substring(pos - 4, 4) = "0000" Then
                    ElseIf pos + 11 <= pola.Length AndAlso pola.Substring(pos + 7, 4) = "0000" Then
                    Else
                        pos = pola.IndexOf("1011101", pos + 1) : Continue While
                    End If
                    skor += 40
                    pos = pola.IndexOf("1011101", pos + 1)
                End While
            Next
        Next
        ' Aturan 2: blok 2x2 warna sama
        For y As Integer = 0 To n - 2
            For x As Integer = 0 To n - 2
                Dim s As Boolean = m(y, x)
                If m(y, x + 1) = s AndAlso m(y + 1, x) = s AndAlso m(y + 1, x + 1) = s Then skor += 3
            Next
        Next
        ' Aturan 3: rasio hitam
        Dim hitam As Integer = 0
        For y As Integer = 0 To n - 1
            For x As Integer = 0 To n - 1
                If m(y, x) Then hitam += 1
            Next
        Next
        Dim total As Integer = n * n
        ' Deviation of the dark share from 50% in 5% steps, rounded up, minus one. With 441
        ' modules and 265 dark, (890 + 440) \ 441 = 3, so k = 2 and the score gains 20. A perfect
        ' balance gives -1, clamped to 0.
        Dim k As Integer = (Math.Abs(hitam * 20 - total * 10) + total - 1) \ total - 1
        skor += Math.Max(0, k) * 10
        Return skor
    End Function

    ''' <summary>
    ''' Adds a 4-module white margin on each side, so 21 modules at size 4 give a 116-pixel square.
    ''' Only the first dimension is read, so m must be square. The bitmap is returned undisposed.
    ''' </summary>
    Public Function KeGambar(m(,) As Boolean, ukuranModul As Integer) As Bitmap
        Dim n As Integer = m.GetLength(0)
        Dim tepi As Integer = 4
        Dim bmp As New Bitmap((n + tepi * 2) * ukuranModul, (n + tepi * 2) * ukuranModul)
        Using g = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            For y As Integer = 0 To n - 1
                For x As Integer = 0 To n - 1
                    If m(y, x) Then
                        g.FillRectangle(Brushes.Black, (x + tepi) * ukuranModul, (y + tepi) * ukuranModul, ukuranModul, ukuranModul)
                    End If
                Next
            Next
        End Using
        Return bmp
    End Function

End Module

''' <summary>Satu QSO yang dikirim ke QSLku lewat kode QR.</summary>
Public Class QsoKirim
    ''' <summary>
    ''' Fields start as empty strings, so Kunci can call ToUpper unless a caller assigns Nothing.
    ''' </summary>
    Public KeCall As String = ""
    Public Tanggal As String = ""
    Public Jam As String = ""
    Public Band As String = ""
    Public Mode As String = ""
    Public RstSent As String = ""
    Public RstRcvd As String = ""
    Public Nama As String = ""
    Public Status As String = ""
    Public Pesan As String = ""

    ''' <summary>Kunci deduplikasi: kegiatan|call|tanggal|jam|band|mode.</summary>
    Public Function Kunci(kegiatanId As Integer) As String
        ' Call, band and mode are uppercased so that entries differing only in case share a key,
        ' while date and time are compared as stored.
        Return kegiatanId & "|" & KeCall.ToUpper & "|" & Tanggal & "|" & Jam & "|" & Band.ToUpper & "|" & Mode.ToUpper
    End Function
End Class
