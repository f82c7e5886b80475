' Renders a 1500×1060 QSL card bitmap and writes a small static download page for a set of cards.
' Gambar draws a background first: a loaded image, or a seeded painted landscape if none is found.
' It then draws the header, the recipient block and the bottom band with the QSO table, an
' optional QR code and the operator text. Most text goes through TeksGaris, which turns it into
' outlined paths capped to a width. Loaded images are cached by path and write time until
' ResetGambar disposes them, and font families are resolved once and kept. NamaFile names each
' saved JPEG, and TulisHalamanWeb writes data.js and index.html, which link to those same names.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text

Public Module KartuQsl

    ''' <summary>
    ''' Canvas size in pixels. The hard-coded coordinates below (centre x 750, ribbon at y 836,
    ''' table at y 898, watermark offsets) assume this 1500×1060 layout, so changing it means moving
    ''' them too.
    ''' </summary>
    Public Const LEBAR As Integer = 1500
    Public Const TINGGI As Integer = 1060

    Public ReadOnly WarnaGelap As Color = Color.FromArgb(21, 67, 96)
    Public ReadOnly WarnaAksen As Color = Color.FromArgb(41, 128, 185)

    ''' <summary>
    ''' Private palette: Navy2 to Navy is the vertical gradient of the bottom band and ribbon.
    ''' MerahJudul fills titles, the station callsign and the red underline stroke. BiruJudul fills
    ''' the second title, and Kuning fills the recipient callsign.
    ''' </summary>
    Private ReadOnly Navy As Color = Color.FromArgb(12, 38, 92)
    Private ReadOnly Navy2 As Color = Color.FromArgb(22, 66, 140)
    Private ReadOnly MerahJudul As Color = Color.FromArgb(214, 32, 39)
    Private ReadOnly BiruJudul As Color = Color.FromArgb(18, 62, 160)
    Private ReadOnly Kuning As Color = Color.FromArgb(255, 230, 0)

    ' cache gambar
    Private cache As New Dictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)

#Region "File pendukung"

    ''' <summary>
    ''' Looks in the startup folder for the background under three extensions and returns the first
    ''' that exists, checking .jpg before .png before .jpeg.
    ''' </summary>
    Public Function PathLatar() As String
        ' cari berbagai nama/ekstensi umum agar tak tergantung format
        Dim kandidat() As String = { _
            "qsl_latar.jpg", "qsl_latar.png", "qsl_latar.jpeg"}
        For Each nama As String In kandidat
            Dim f As String = Path.Combine(Application.StartupPath, nama)
            If File.Exists(f) Then Return f
        Next
        ' An empty result makes MuatGambar return Nothing, which sends Gambar to the painted
        ' LatarBawaan fallback.
        Return ""
    End Function

    ''' <summary>
    ''' Returns the path of the optional right-hand logo, or an empty string so that Kepala skips
    ''' it.
    ''' </summary>
    Public Function PathLogoKanan() As String
        Dim f As String = Path.Combine(Application.StartupPath, "qsl_logo.png")
        Return If(File.Exists(f), f, "")
    End Function

    ''' <summary>
    ''' Loads an image through the module cache. The key joins the path with its last-write time, so
    ''' editing a file on disk makes the next call load it again instead of reusing the old copy.
    ''' </summary>
    Private Function MuatGambar(p As String) As Image
        If String.IsNullOrEmpty(p) Then Return Nothing

        ' For example, "C:\app\qsl_logo.png" written at tick 638000000000000000 gives the key
        ' "C:\app\qsl_logo.png|638000000000000000". Keys compare case-insensitively.
        Dim key As String = p & "|" & File.GetLastWriteTimeUtc(p).Ticks
        If cache.ContainsKey(key) Then Return cache(key)

        Dim gb As Image = Nothing
        Try
            ' The file is copied into a fresh Bitmap and the FromFile image is disposed at once,
            ' so the cached copy does not keep the file open or locked.
            Using bmp As Image = Image.FromFile(p)
                gb = New Bitmap(bmp)
            End Using
        Catch
        End Try
        ' A failed load is stored as Nothing under the same key, so a broken file is not retried
        ' until its write time changes.
        cache(key) = gb : Return gb
    End Function

    ''' <summary>
    ''' Disposes every cached image and empties the cache. Any image handed out earlier by
    ''' MuatGambar becomes unusable, so call this only when no drawing is in progress.
    ''' </summary>
    Public Sub ResetGambar()
        For Each gb As Image In cache.Values
            If gb IsNot Nothing Then gb.Dispose()
        Next
        cache.Clear()
    End Sub

    ' logo Orari - opsional
    Private Function LogoOrari() As Image
        ' Searches the startup folder and then up to three parent folders (four levels in all) for
        ' the first matching file name. It returns the cached image, or Nothing if nothing is
        ' found.
        Dim folder As String = Application.StartupPath
        For naik As Integer = 0 To 3
            If String.IsNullOrEmpty(folder) Then Exit For
            For Each nama As String In {"orari.png", "orari.png.png", "orari.jpg", "orari.gif", "orari.bmp"}
                Dim f As String = Path.Combine(folder, nama)
                If File.Exists(f) Then Return MuatGambar(f)
            Next
            ' GetParent returns Nothing at a drive root, which ends the upward search early.
            Dim induk As DirectoryInfo = Directory.GetParent(folder)
            If induk Is Nothing Then Exit For
            folder = induk.FullName
        Next
        Return Nothing
    End Function

#End Region

#Region "Font (hanya memakai font bawaan Windows)"

    ''' <summary>
    ''' Returns the first requested family that is installed, tried in argument order with a
    ''' case-insensitive name match. If none matches, it falls back to the generic sans-serif
    ''' family.
    ''' </summary>
    Private Function Keluarga(ParamArray nama() As String) As FontFamily
        Using koleksi As New System.Drawing.Text.InstalledFontCollection
            For Each n As String In nama
                For Each f As FontFamily In koleksi.Families
                    If String.Equals(f.Name, n, StringComparison.OrdinalIgnoreCase) Then
                        ' A new FontFamily is built from the name because the collection's own
                        ' instances are disposed when the Using block ends.
                        Return New FontFamily(f.Name)
                    End If
                Next
            Next
        End Using
        Return New FontFamily(GenericFontFamilies.SansSerif)
    End Function

    ''' <summary>
    ''' Backing fields for the lazily resolved font families below. Each is looked up on first use
    ''' and then reused for every card.
    ''' </summary>
    Private _fScript, _fBlack, _fSans, _fSerif As FontFamily

    ' font tulisan tangan
    Private ReadOnly Property FScript As FontFamily
        Get
            ' The handwriting chain ends in Arial Black, so a machine without script fonts still
            ' gets a bold display face rather than the plain fallback.
            If _fScript Is Nothing Then _
                _fScript = Keluarga("Segoe Script", "Brush Script MT", "Lucida Handwriting", "Arial Black")
            Return _fScript
        End Get
    End Property

    Private ReadOnly Property FBlack As FontFamily
        Get
            If _fBlack Is Nothing Then _fBlack = Keluarga("Arial Black", "Segoe UI Black", "Arial")
            Return _fBlack
        End Get
    End Property

    Private ReadOnly Property FSans As FontFamily
        Get
            If _fSans Is Nothing Then _fSans = Keluarga("Arial", "Segoe UI", "Tahoma")
            Return _fSans
        End Get
    End Property

    Private ReadOnly Property FSerif As FontFamily
        Get
            If _fSerif Is Nothing Then _fSerif = Keluarga("Georgia", "Times New Roman", "Arial")
            Return _fSerif
        End Get
    End Property

#End Region

#Region "API publik"

    ''' <summary>
    ''' Builds the QR payload. If a link is set, the recipient callsign is URL-encoded into it;
    ''' otherwise a plain text summary of the QSO is returned. A whitespace-only or Nothing link
    ''' counts as no link.
    ''' </summary>
    Public Function IsiQr(d As DataKartuQsl, s As SetelanKartuQsl) As String
        Dim tautan As String = If(s.LinkQr, "").Trim
        If tautan <> "" Then
            ' A "{CALL}" placeholder is replaced in place. Otherwise the callsign is appended as a
            ' query parameter, so "page?ev=1" becomes "page?ev=1&call=AB1CD" and "page" becomes
            ' "page?call=AB1CD".
            Return If(tautan.Contains("{CALL}"),
                      tautan.Replace("{CALL}", Uri.EscapeDataString(d.KeCall)),
                      tautan & If(tautan.Contains("?"), "&", "?") & "call=" & Uri.EscapeDataString(d.KeCall))
        End If
        ' The " MHz" suffix is added only when Freq is non-empty, so an empty frequency leaves
        ' only the band before the mode.
        Return "QSL " & d.StasiunCall & " > " & d.KeCall & " | " & d.Tanggal & " " & d.Jam & " UTC | " & _
               d.Band & " " & d.Freq & If(d.Freq <> "", " MHz", "") & " " & d.Mode & " | RST " & d.Rst & _
               " | SYRENIX Logger"
    End Function

    ''' <summary>
    ''' Draws a complete card into a new bitmap that the caller owns and must dispose. Later layers
    ''' paint over earlier ones, so the background must come first and the text sections after it.
    ''' </summary>
    Public Function Gambar(d As DataKartuQsl, s As SetelanKartuQsl) As Bitmap
        Dim bmp As New Bitmap(LEBAR, TINGGI)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = PixelOffsetMode.HighQuality

            Dim latar As Image = MuatGambar(PathLatar())
            If latar IsNot Nothing Then
                ' Scales the background to cover the canvas and centres it, cropping any overflow.
                ' A 1000×1000 image gives skala = max(1.5, 1.06) = 1.5, so it is drawn 1500×1500
                ' at y = -220, and 220 px is cut from the top and the bottom.
                Dim skala As Single = Math.Max(LEBAR / CSng(latar.Width), TINGGI / CSng(latar.Height))
                Dim lw As Single = latar.Width * skala
                Dim lt As Single = latar.Height * skala
                g.DrawImage(latar, (LEBAR - lw) / 2.0F, (TINGGI - lt) / 2.0F, lw, lt)
            Else
                LatarBawaan(g) ' cadangan jika file latar tidak ada
            End If

            ' The header is optional, but the recipient block and the bottom band are always
            ' drawn.
            If s.TulisHeader Then Kepala(g, d, s)
            BagianTengah(g, d)
            BagianBawah(g, d, s)
        End Using
        Return bmp
    End Function

#End Region

#Region "Pemandangan (dilukis, dipakai hanya jika qsl_latar.jpg absen)"

    ''' <summary>
    ''' Paints the fallback scenery: a sky gradient, a soft sun, clouds, three mountain ranges,
    ''' bushes and foreground grass. Every random source has a fixed seed, so each card gets an
    ''' identical picture.
    ''' </summary>
    Private Sub LatarBawaan(g As Graphics)
        ' langit biru atas...
        Using sikat As New LinearGradientBrush(New Rectangle(0, 0, LEBAR, 700),
                  Color.FromArgb(38, 120, 210), Color.FromArgb(200, 232, 252), 90.0F)
            g.FillRectangle(sikat, 0, 0, LEBAR, 700)
        End Using
        ' ...menyatu ke bawah
        Using sikatBawah As New SolidBrush(Color.FromArgb(200, 232, 252))
            ' The solid lower fill starts at 699, overlapping the 700 px gradient by one row so no
            ' seam shows; 699 + 361 reaches the bottom at 1060.
            g.FillRectangle(sikatBawah, 0, 699, LEBAR, 361)
        End Using

        ' cahaya matahari
        Using g1 As New GraphicsPath
            ' The sun ellipse runs past the top and right edges, so only its lower-left part with
            ' the radial fade shows.
            g1.AddEllipse(980, -260, 760, 760)
            Using sp As New PathGradientBrush(g1)
                sp.CenterColor = Color.FromArgb(150, 255, 255, 235)
                sp.SurroundColors = New Color() {Color.FromArgb(0, 255, 255, 235)}
                g.FillPath(sp, g1)
            End Using
        End Using

        ' awan dari gumpalan-gumpalan putih
        Dim acak As New Random(27)
        ' Each triple is one cloud: centre x, centre y and a spread in pixels that sizes and
        ' scatters its blobs.
        Dim awan As Integer()() = { _
            New Integer() {150, 110, 300}, New Integer() {560, 70, 240}, New Integer() {900, 160, 330}, _
            New Integer() {1250, 90, 260}, New Integer() {320, 260, 220}, New Integer() {1120, 300, 250}}
        For Each b As Integer() In awan
            ' Fourteen translucent white blobs per cloud, each fading to fully transparent at its
            ' rim, overlap into a soft cloud shape.
            For utas As Integer = 0 To 13
                ' Blob width ranges from 0.35 to 0.75 of the spread, and its height from 0.45 to
                ' 0.65 of that width.
                Dim d As Single = CSng(b(2) * (0.35 + acak.NextDouble() * 0.4))
                Dim t As Single = d * CSng(0.45 + acak.NextDouble() * 0.2)
                Dim x As Single = CSng(b(0) + (acak.NextDouble() - 0.5) * b(2))
                ' The vertical offset is skewed upward: with spread 300 it ranges from -39.6 to
                ' +26.4 px around the cloud's centre y.
                Dim y As Single = CSng(b(1) + (acak.NextDouble() - 0.6) * b(2) * 0.22)
                Using gp As New GraphicsPath
                    gp.AddEllipse(x - d / 2, y - t / 2, d, t)
                    Using sp As New PathGradientBrush(gp)
                        sp.CenterColor = Color.FromArgb(150, 255, 255, 255)
                        sp.SurroundColors = New Color() {Color.FromArgb(0, 255, 255, 255)}
                        g.FillPath(sp, gp)
                    End Using
                End Using
            Next
        Next
        ' The ranges are drawn back to front (hazy, then blue-grey, then green), each with a lower
        ' base line so the nearer one overlaps the farther.
        Gunung(g, 560, 190, 0.0042, 1.3, Color.FromArgb(120, 110, 150, 200), Color.FromArgb(120, 170, 205, 235), 5)
        Gunung(g, 620, 150, 0.0061, 0.4, Color.FromArgb(78, 128, 160), Color.FromArgb(120, 170, 190), 11)
        Gunung(g, 690, 75, 0.0085, 2.1, Color.FromArgb(82, 140, 82), Color.FromArgb(46, 104, 52), 17)

        ' semak di latar tengah
        Dim acak2 As New Random(5)
        ' Bushes are circles placed every 26 px from just past the left edge to just past the
        ' right, so no gap shows at the borders.
        For x As Integer = -20 To LEBAR + 20 Step 26
            ' The bush line follows a sine wave of ±30 px around y 712 plus up to 15 px of seeded
            ' jitter. Radii are 18 to 40 px.
            Dim ySemak As Single = CSng(712 + Math.Sin(x * 0.011 + 2.1) * 30 + acak2.Next(0, 16))
            Dim r As Single = CSng(18 + acak2.NextDouble() * 22)
            Using sk As New SolidBrush(Color.FromArgb(255, 28 + acak2.Next(0, 25), 82 + acak2.Next(0, 40), 36 + acak2.Next(0, 20)))
                g.FillEllipse(sk, x - r, ySemak - r, r * 2, r * 2.1F)
            End Using
        Next

        ' rumput depan bawah gelap
        Dim tutup As New List(Of PointF)
        ' The grass top edge is two summed sines around y 742. The two bottom corners close the
        ' polygon.
        For x As Integer = 0 To LEBAR Step 10
            tutup.Add(New PointF(x, CSng(742 + Math.Sin(x * 0.006 + 0.8) * 10 + Math.Sin(x * 0.021) * 4)))
        Next
        tutup.Add(New PointF(LEBAR, TINGGI))
        tutup.Add(New PointF(0, TINGGI))
        Using sk As New LinearGradientBrush(New Rectangle(0, 725, LEBAR, 345),
                  Color.FromArgb(92, 160, 70), Color.FromArgb(44, 104, 46), 90.0F)
            g.FillPolygon(sk, tutup.ToArray)
        End Using
    End Sub

    ''' <summary>
    ''' Fills one mountain range: a ridge sampled every 10 px, closed down to the bottom corners and
    ''' shaded from atas at the top to bawah at the bottom.
    ''' </summary>
    Private Sub Gunung(g As Graphics, dasar As Single, tinggiG As Single,
                       frek As Double, fase As Double, atas As Color, bawah As Color, benih As Integer)
        Dim acak As New Random(benih)
        Dim puncak As New List(Of PointF)
        puncak.Add(New PointF(0, TINGGI))
        For x As Integer = 0 To LEBAR Step 10
            ' The two sine factors range from 0.1 to 1.0 and from 0.5 to 1.0, so peaks rise
            ' between 0.05 and 1.0 of tinggiG above dasar, plus or minus 3 px of jitter. For dasar
            ' 560 and tinggiG 190, the ridge lies between about 370 and 550.
            Dim y As Double = dasar - tinggiG * (0.55 + 0.45 * Math.Sin(x * frek + fase)) _
                              * (0.75 + 0.25 * Math.Sin(x * frek * 2.7 + fase * 1.7)) + (acak.NextDouble() - 0.5) * 6
            puncak.Add(New PointF(x, CSng(y)))
        Next
        puncak.Add(New PointF(LEBAR, TINGGI))
        ' The gradient rectangle starts 5 px above the highest possible peak, so the top colour
        ' lands on the summits.
        Using sikat As New LinearGradientBrush(New RectangleF(0, dasar - tinggiG - 5, LEBAR, tinggiG + 260),
                  atas, bawah, 90.0F)
            g.FillPolygon(sikat, puncak.ToArray)
        End Using
    End Sub

#End Region

#Region "Kepala (logo + judul)"

    ''' <summary>
    ''' Draws the header. An optional logo and two left-aligned lines sit at the left, an optional
    ''' logo sits at the right, and between them a centred stack of title, subtitle, station
    ''' callsign and sub-title.
    ''' </summary>
    Private Sub Kepala(g As Graphics, d As DataKartuQsl, s As SetelanKartuQsl)
        Dim mulaiTeks As Single = 34
        ' logo Orari (opsional)
        Dim logo As Image = LogoOrari()
        If logo IsNot Nothing Then
            ' The left logo is fitted into a 190×250 box, and the left-aligned text then starts 12
            ' px past its right edge.
            Dim r As RectangleF = PasKotak(logo, New RectangleF(28, 22, 190, 250))
            g.DrawImage(logo, r) : mulaiTeks = r.Right + 12
        End If

        ' Both lines are left-aligned at mulaiTeks and shrunk to at most 330 px wide. Logo2 is
        ' upper-cased before drawing.
        If s.Logo1 <> "" Then TeksGaris(g, s.Logo1, FBlack, FontStyle.Bold, 78, mulaiTeks, 64, MerahJudul, Color.White, 7, 330, False)
        If s.Logo2 <> "" Then TeksGaris(g, s.Logo2.ToUpper, FSans, FontStyle.Bold, 36, mulaiTeks + 4, 152, Color.FromArgb(25, 30, 45), Color.White, 6, 330, False)

        ' logo kanan (opsional)
        Dim lk As Image = MuatGambar(PathLogoKanan())
        Dim kanan As Single = 1470
        If lk IsNot Nothing Then
            ' The right logo is fitted into a 310×340 box. The centred block's right limit then
            ' becomes 10 px left of the logo instead of 1470.
            Dim r As RectangleF = PasKotak(lk, New RectangleF(1160, 24, 310, 340))
            g.DrawImage(lk, r) : kanan = r.Left - 10
        End If

        ' lebar area untuk judul & callsign
        Dim kiri As Single = If(logo IsNot Nothing OrElse s.Logo1 <> "", 440, 40)
        ' With a left logo and a right logo fitted to x 1160, kiri = 440 and kanan = 1150, so
        ' lebarArea = 710 and tengahX = 795. The width never drops below 400.
        Dim lebarArea As Single = Math.Max(400, kanan - kiri)
        Dim tengahX As Single = kiri + lebarArea / 2.0F

        ' judul ganda, lalu callsign besar
        Dim y As Single = 30
        ' Each optional line moves y to just below the previous one, so missing titles pull the
        ' callsign up.
        If s.Judul1 <> "" Then
            Dim r As RectangleF = TeksGaris(g, s.Judul1, FScript, FontStyle.Bold, 112, tengahX, y, MerahJudul, Color.White, 10, lebarArea, True, True)
            y = r.Bottom - 6
        End If
        If s.Judul2 <> "" Then
            Dim r As RectangleF = TeksGaris(g, s.Judul2, FSans, FontStyle.Bold Or FontStyle.Italic, 84, tengahX, y, BiruJudul, Color.White, 9, lebarArea, True, True)
            ' coretan centang cantik di bawah judul biru
            Using coret As New Pen(MerahJudul, 7) With {.StartCap = LineCap.Round, .EndCap = LineCap.Round}
                ' The red underline spans 90% of the blue title's width but never more than the
                ' area. Its ends sit slightly lower than its middle.
                Dim p As Single = Math.Min(r.Width * 0.9F, lebarArea)
                g.DrawBezier(coret, tengahX - p / 2.0F, r.Bottom + 12, tengahX - p / 6.0F, r.Bottom - 4,
                             tengahX + p / 6.0F, r.Bottom - 4, tengahX + p / 2.0F, r.Bottom + 4)
            End Using
            ' The callsign starts 14 px below the blue title, leaving room for the underline.
            y = r.Bottom + 14
        End If

        ' CALLSIGN BESAR dengan garis putih
        Dim bawah As RectangleF = TeksGaris(g, d.StasiunCall, FBlack, FontStyle.Bold, 104, tengahX, y, MerahJudul, Color.White, 10, lebarArea, True, True)

        ' The sub-title goes 10 px under the callsign, with a translucent white outline and no
        ' shadow.
        If s.SubJudul <> "" Then
            TeksGaris(g, s.SubJudul, FSans, FontStyle.Bold, 30, tengahX, bawah.Bottom + 10,
                      Color.FromArgb(20, 25, 40), Color.FromArgb(220, 255, 255, 255), 6, lebarArea, True, False)
        End If
    End Sub

#End Region

#Region "Bagian tengah: 'KEPADA' + callsign penerima + nama"

    ''' <summary>
    ''' Draws the fixed recipient block centred at x 750: an introductory line, the recipient
    ''' callsign in large yellow, and the upper-cased name beneath it if one is given.
    ''' </summary>
    Private Sub BagianTengah(g As Graphics, d As DataKartuQsl)
        Const pusat As Single = 750
        ' 'kepada' dengan stroke hitam agar terbaca
        TeksGaris(g, "this QSL card is given to:", FSans, FontStyle.Bold, 38, pusat, 604, _
                  Color.White, Color.FromArgb(150, 0, 0, 0), 5, 900, True, True)
        ' callsign penerima super besar - stroke gelap
        Dim r As RectangleF = TeksGaris(g, d.KeCall, FBlack, FontStyle.Bold, 150, pusat, 648, _
                  Kuning, Color.FromArgb(40, 30, 10), 12, 1100, True, True)
        ' The name is positioned from the callsign's returned bounds, so a shrunken callsign still
        ' keeps the name 4 px below it.
        If d.Nama <> "" Then TeksGaris(g, d.Nama.ToUpper, FSerif, FontStyle.Bold, 40, pusat, r.Bottom + 4, _
                  Color.FromArgb(20, 45, 200), Color.White, 7, 1000, True)
    End Sub

#End Region

#Region "Bagian bawah: gunung merah-putih, tabel QSO, QR, operator"

    ''' <summary>
    ''' Draws the bottom band: red and white side hills, the navy base, decorative lines, the
    ''' ribbon, the QSO table, an optional QR code, the operator text and the watermark.
    ''' </summary>
    Private Sub BagianBawah(g As Graphics, d As DataKartuQsl, s As SetelanKartuQsl)
        Dim kaki As Func(Of Single, Single) = _
            Function(x As Single) As Single
                ' kaki gives the navy band's top edge. It is flat at 868 while x is within 52% of
                ' half-width from the centre (x 360 to 1140). Outside that it drops lower toward
                ' the corners, reaching about 868 + 0.48^1.6 × 150 ≈ 914 at x 0 and x 1500.
                Dim jarak As Double = Math.Abs(x - 750.0) / 750.0
                Return CSng(If(jarak < 0.52, 868.0, 868.0 + (jarak - 0.52) ^ 1.6 * 150))
            End Function

        ' gunung merah-putih melebar ke luar kartu
        For Each arah As Integer In New Integer() {-1, 1}
            ' For each side, a 78 px red hill is drawn first and a 40 px white hill on top, giving
            ' a red band above white.
            For lapis As Integer = 0 To 1
                Dim m As Single = If(lapis = 0, 78, 40)
                Dim warna As Color = If(lapis = 0, Color.FromArgb(206, 22, 32), Color.White)
                Dim puncak As New List(Of PointF), dasar As New List(Of PointF)
                For i As Integer = 0 To 60
                    Dim t As Single = i / 60.0F
                    Dim x As Single = If(arah < 0, t * 520, LEBAR - t * 520)
                    Dim dy As Single = kaki(x)
                    ' Hill height tapers from m at the edge (t = 0) to zero 520 px inward, with a
                    ' damped sine ripple of up to 22 px added.
                    Dim tinggiM As Single = CSng(m * Math.Pow(1 - t, 1.3F))
                    Dim gelombang As Single = CSng(Math.Sin(t * Math.PI * 1.4) * 22 * (1 - t))
                    puncak.Add(New PointF(x, dy - tinggiM - gelombang - 4))
                    dasar.Add(New PointF(x, dy + 2))
                Next
                ' The lower outline is reversed so that the upper and lower point lists join into
                ' one closed outline.
                dasar.Reverse()
                puncak.AddRange(dasar)
                Using sikat As New SolidBrush(warna)
                    g.FillPolygon(sikat, puncak.ToArray)
                End Using
            Next
        Next
        ' biru tua di tengah (semi datar)
        Dim gb As New List(Of PointF)
        ' The navy fill follows kaki every 10 px and then closes through the bottom-right and
        ' bottom-left corners.
        For x As Integer = 0 To LEBAR Step 10
            gb.Add(New PointF(x, kaki(x)))
        Next
        gb.Add(New PointF(LEBAR, TINGGI)) : gb.Add(New PointF(0, TINGGI))
        Using sikat As New LinearGradientBrush(New Rectangle(0, 860, LEBAR, 201), Navy2, Navy, 90.0F)
            g.FillPolygon(sikat, gb.ToArray)
        End Using
        ' riak lembut pada gunung biru
        Using riak As New Pen(Color.FromArgb(120, 255, 255, 255), 3)
            ' Dropping the last two points (the corners) makes the ripple trace only the curved
            ' top edge.
            g.DrawLines(riak, gb.Take(gb.Count - 2).ToArray)
        End Using
        ' garis hiasan di bawah kartu
        Using hiasan As New Pen(Color.FromArgb(60, 255, 255, 255), 3)
            g.DrawLine(hiasan, 260, 1030, 1240, 1030)
            g.DrawLine(hiasan, 260, 1046, 1240, 1046)
            ' Slanted strokes every 26 px between the two horizontal lines form a hatched border.
            For x As Integer = 270 To 1230 Step 26
                g.DrawLine(hiasan, x, 1026, x - 6, 1050)
            Next
        End Using

        ' pita QSO DETAILS bergaya kartu pos lama
        Dim pita As New RectangleF(500, 836, 500, 56)
        ' The ribbon uses a 22 px corner radius on a 56 px tall box, which makes its ends nearly
        ' round.
        Using gp As GraphicsPath = KotakBulat(pita, 22)
            Using sp As New LinearGradientBrush(pita, Navy2, Navy, 90.0F)
                g.FillPath(sp, gp)
            End Using
            Using tpn As New Pen(Color.FromArgb(160, 255, 255, 255), 2)
                g.DrawPath(tpn, gp)
            End Using
        End Using
        Using fPita As New Font(FSans, 36, FontStyle.Bold, GraphicsUnit.Pixel)
            Using sf As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                g.DrawString("QSO DETAILS", fPita, Brushes.White, pita, sf)
                Using hiasan As New Pen(Color.FromArgb(150, 255, 255, 255), 2)
                    ' garis-garis dekoratif di kiri dan kanan pita
                    g.DrawLine(hiasan, pita.Left - 150, pita.Y + 28, pita.Left - 20, pita.Y + 28)
                    g.DrawLine(hiasan, pita.Right + 20, pita.Y + 28, pita.Right + 150, pita.Y + 28)
                End Using
            End Using
        End Using

        ' The table box spans x 228 to 1272 and y 898 to 1008, between the QR area and the
        ' operator column.
        Tabel(g, d, s, New RectangleF(228, 898, 1044, 110))

        If s.TampilQr Then
            ' QrKode.Buat's matrix is drawn only when it returns one. A Nothing result leaves out
            ' the QR and its label.
            Dim qr As Boolean(,) = QrKode.Buat(IsiQr(d, s))
            If qr IsNot Nothing Then
                Dim kotak As New RectangleF(40, 864, 172, 172)
                g.FillRectangle(Brushes.White, kotak)
                Dim sisi As Integer = qr.GetLength(0)
                ' The white box keeps an 8 px margin on each side, so modules share 156 px. A
                ' 25-module code gives 6.24 px per module.
                Dim selebar As Single = (kotak.Width - 16) / sisi
                Dim mulus = g.SmoothingMode
                ' Anti-aliasing is turned off while drawing modules so their edges stay sharp; the
                ' previous mode is restored afterwards.
                g.SmoothingMode = SmoothingMode.None
                For x1 As Integer = 0 To sisi - 1
                    For y1 As Integer = 0 To sisi - 1
                        If qr(x1, y1) Then
                            ' The first index is the row and the second the column. Each module is
                            ' enlarged by 0.4 px so fractional sizes leave no hairline gaps.
                            g.FillRectangle(Brushes.Black, kotak.X + 8 + y1 * selebar, kotak.Y + 8 + x1 * selebar, selebar + 0.4F, selebar + 0.4F)
                        End If
                    Next
                Next
                g.SmoothingMode = mulus
                TeksGaris(g, "VERIFY", FSans, FontStyle.Bold, 20, kotak.X + kotak.Width / 2.0F, _
                          kotak.Y - 26, Color.White, Color.FromArgb(160, 0, 0, 0), 2, 200, True)
            End If
        End If

        ' identitas operator di kanan bawah
        Const px As Single = 1382
        ' The operator column is centred at x 1382, with text capped to 210 px wide.
        TeksGaris(g, "OPERATOR:", FSans, FontStyle.Bold, 26, px, 900, _
                  Color.White, Color.FromArgb(200, 12, 38, 92), 3, 210, True)
        ' Falls back to the station callsign when no operator callsign is given.
        TeksGaris(g, If(d.OpCall <> "", d.OpCall, d.StasiunCall), FSans, FontStyle.Bold, 30, px, 934, _
                  Color.White, Color.FromArgb(150, 0, 0, 0), 0, 210, True)
        If d.OpNama <> "" Then
            TeksGaris(g, d.OpNama, FSans, FontStyle.Regular, 21, px, 974, _
                      Color.FromArgb(230, 240, 255), Color.FromArgb(120, 0, 0, 0), 0, 210, True)
        End If
        ' watermark
        Using fw As New Font(FSans, 15, FontStyle.Italic, GraphicsUnit.Pixel),
                sik As New SolidBrush(Color.FromArgb(170, 220, 230, 255))
            Dim ts As String = "QSL by SYRENIX Logger"
            Dim uk As SizeF = g.MeasureString(ts, fw)
            ' Placed by measuring the text so it sits 14 px from the right edge and 6 px from the
            ' bottom, whatever its length.
            g.DrawString(ts, fw, sik, LEBAR - uk.Width - 14, TINGGI - uk.Height - 6)
        End Using
    End Sub

#End Region

#Region "Tabel statistik QSO"

    ''' <summary>
    ''' Draws a seven-column table inside r. Column widths come from fixed weights, and each column
    ''' has a gradient label cell over a white value cell.
    ''' </summary>
    Private Sub Tabel(g As Graphics, d As DataKartuQsl, s As SetelanKartuQsl, r As RectangleF)
        Dim bobot As Single() = {1.35F, 1.2F, 0.85F, 1.1F, 0.9F, 0.75F, 1.3F}
        Dim label As String() = {"DATE", "TIME", "BAND", "FREQ", "MODE", "RST", "REMARKS"}
        Dim isi As String() = { _
            d.Tanggal, d.Jam, d.Band, d.Freq, d.Mode, d.Rst, If(d.Remarks <> "", d.Remarks, s.RemarksBawaan)}
        ' The weights sum to 7.45, and each column gets its weight's share of the inner width.
        Dim total As Single = bobot.Sum()

        Using gp As GraphicsPath = KotakBulat(r, 14)
            Using latarTabel As New SolidBrush(Color.FromArgb(235, 245, 252))
                g.FillPath(latarTabel, gp)
            End Using
        End Using

        Dim tinggiLabel As Single = 38
        ' kiriKolom holds the running left edge of the current column, starting 6 px inside the
        ' table.
        Dim kiriKolom As Single = r.X + 6
        ' A 6 px inset on each side: for the 1044 px table this leaves 1032 px.
        Dim lebarRuang As Single = r.Width - 12
        Using fLabel As New Font(FSans, 19, FontStyle.Bold, GraphicsUnit.Pixel),
                fIsi As New Font(FSans, 31, FontStyle.Bold, GraphicsUnit.Pixel),
                fmt As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            For i As Integer = 0 To label.Length - 1
                ' With 1032 px, DATE gets 1032 × 1.35 / 7.45 ≈ 187 px and RST about 104 px, and
                ' all seven widths add back up to 1032.
                Dim w As Single = lebarRuang * bobot(i) / total
                Dim kotakLabel As New RectangleF(kiriKolom + 2, r.Y + 6, w - 4, tinggiLabel)
                Using gl As GraphicsPath = KotakBulat(kotakLabel, 6)
                    Using sl As New LinearGradientBrush(kotakLabel, Color.FromArgb(40, 110, 200), Color.FromArgb(22, 72, 160), 90.0F)
                        g.FillPath(sl, gl)
                    End Using
                End Using
                g.DrawString(label(i), fLabel, Brushes.White, kotakLabel, fmt)

                ' The value cell fills the rest of the height, less 6 px at the bottom. For r at y
                ' 898, height 110, the label ends at 942 and the value cell runs from 946 to 1002.
                Dim kotakIsi As New RectangleF(kiriKolom + 2, kotakLabel.Bottom + 4, w - 4, r.Bottom - kotakLabel.Bottom - 10)
                Using gi As GraphicsPath = KotakBulat(kotakIsi, 6)
                    g.FillPath(Brushes.White, gi)
                    Using tIsi As New Pen(Color.FromArgb(150, 175, 210), 1.5F)
                        g.DrawPath(tIsi, gi)
                    End Using
                End Using
                ' Values are shrunk to fit their column. An empty Remarks uses the settings
                ' default, and other empty values are left blank.
                TulisPasTengah(g, isi(i), fIsi, Color.FromArgb(20, 25, 35), kotakIsi)

                ' Cells are inset 2 px on each side, so neighbouring columns show a 4 px gap.
                kiriKolom += w
            Next
        End Using

        ' The white border is drawn last so the cells cannot cover it.
        Using gp As GraphicsPath = KotakBulat(r, 14)
            Using tpn As New Pen(Color.FromArgb(200, 255, 255, 255), 2)
                g.DrawPath(tpn, gp)
            End Using
        End Using
    End Sub

#End Region

#Region "Utilitas teks dan gambar"

    ''' <summary>
    ''' Fits img inside r keeping its aspect ratio and centres it. A 400×200 logo in a 190×250 box
    ''' scales by 0.475 to 190×95, placed 77.5 px below the box top.
    ''' </summary>
    Private Function PasKotak(img As Image, r As RectangleF) As RectangleF
        Dim k As Single = Math.Min(r.Width / img.Width, r.Height / img.Height)
        Dim lb As Single = img.Width * k, tg As Single = img.Height * k
        Return New RectangleF(r.X + (r.Width - lb) / 2.0F, r.Y + (r.Height - tg) / 2.0F, lb, tg)
    End Function

    ' tulis teks berisi + GARIS KONTUR (untuk tampilan jelas)
    Private Function TeksGaris(g As Graphics, teks As String, fam As FontFamily, gaya As FontStyle, ukuran As Single,
                               x As Single, y As Single, isi As Color, garis As Color, tebalGaris As Single,
                               maks As Single, tengah As Boolean, Optional bayangan As Boolean = False) As RectangleF
        ' TeksGaris draws text as a filled path with an outline and an optional shadow, shrunk to
        ' at most maks wide. It returns the drawn bounds so callers can stack lines. Empty text
        ' draws nothing and returns a zero-size rectangle at (x, y).
        If String.IsNullOrEmpty(teks) Then Return New RectangleF(x, y, 0, 0)
        ' An unavailable style falls back to Bold, or else to Regular, so AddString never gets a
        ' style the family lacks.
        If Not fam.IsStyleAvailable(gaya) Then gaya = If(fam.IsStyleAvailable(FontStyle.Bold), FontStyle.Bold, CType(0, FontStyle))

        Using jalur As New GraphicsPath
            ' The size is in path units, which here are canvas pixels, and GenericTypographic
            ' avoids extra padding around the glyphs.
            jalur.AddString(teks, fam, gaya, ukuran, New PointF(0, 0), StringFormat.GenericTypographic)
            Dim kotak As RectangleF = jalur.GetBounds
            ' Only text wider than maks is scaled down, never up. A 1320 px callsign with maks
            ' 1100 gets skala = 0.833.
            Dim skala As Single = If(kotak.Width > maks, maks / kotak.Width, 1.0F)
            Using matra As New Matrix
                Dim kiri As Single = If(tengah, x - kotak.Width * skala / 2, x)
                ' Scale is prepended, so points are scaled first and then moved. This puts the
                ' left edge exactly at kiri and the top at y plus 12% of the scaled size.
                matra.Translate(kiri - kotak.X * skala, y - kotak.Y * skala + ukuran * 0.12F * skala)
                matra.Scale(skala, skala)
                jalur.Transform(matra)
            End Using
            ' These bounds cover the glyph geometry only; the outline pen extends past them by
            ' half its width.
            Dim kotak2 As RectangleF = jalur.GetBounds

            ' The shadow is a thicker, translucent black stroke of the path shifted 4 px right and
            ' 5 px down, drawn before everything else.
            If bayangan Then
                Using mxBayang As New Matrix
                    Using jBayang As GraphicsPath = CType(jalur.Clone, GraphicsPath)
                        mxBayang.Translate(4, 5)
                        jBayang.Transform(mxBayang)
                        Using bPen As New Pen(Color.FromArgb(70, 0, 0, 0), tebalGaris * skala + 4) With {.LineJoin = LineJoin.Round}
                            g.DrawPath(bPen, jBayang)
                        End Using
                    End Using
                End Using
            End If

            ' The outline is stroked before the fill, so the fill covers the inner half of the
            ' stroke and only the outer half shows. The stroke width is scaled with the text.
            If tebalGaris > 0 Then
                Using pena As New Pen(garis, tebalGaris * skala) With {.LineJoin = LineJoin.Round}
                    g.DrawPath(pena, jalur)
                End Using
            End If
            Using sikat As New SolidBrush(isi)
                g.FillPath(sikat, jalur)
            End Using

            Return kotak2
        End Using
    End Function

    ''' <summary>
    ''' Draws text centred in r, reducing the font size in 2 px steps until the text fits or the
    ''' size is 10 or less. The caller's font is never disposed.
    ''' </summary>
    Private Sub TulisPasTengah(g As Graphics, teks As String, f As Font, warna As Color, r As RectangleF)
        If String.IsNullOrEmpty(teks) Then Return
        Dim ukuran As Single = f.Size
        Dim f1 As Font = f
        ' Starting from 31 px the sizes go 31, 29, ... 11, 9, so the smallest size used is 9 px
        ' even if the text still overflows.
        While g.MeasureString(teks, f1).Width > r.Width AndAlso ukuran > 10
            ukuran -= 2
            ' Only fonts created here are disposed, each one as soon as it is replaced.
            If f1 IsNot f Then f1.Dispose()
            f1 = New Font(f.FontFamily, ukuran, f.Style, GraphicsUnit.Pixel)
        End While
        Using fmt As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center},
                sikat As New SolidBrush(warna)
            g.DrawString(teks, f1, sikat, r, fmt)
        End Using
        If f1 IsNot f Then f1.Dispose()
    End Sub

    ''' <summary>
    ''' Builds a rounded rectangle from four corner arcs, clockwise from the top-left. The caller
    ''' owns the returned path and disposes it. rad must be at most half the shorter side for the
    ''' corners to stay separate.
    ''' </summary>
    Private Function KotakBulat(r As RectangleF, rad As Single) As GraphicsPath
        Dim p As New GraphicsPath, d As Single = rad * 2
        p.AddArc(r.X, r.Y, d, d, 180, 90) : p.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        p.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90) : p.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        p.CloseFigure() : Return p
    End Function

#End Region

#Region "Berkas"

    ''' <summary>
    ''' Builds the JPEG name from the recipient callsign, date and time. The callsign is upper-cased
    ''' with every other character turned into "_", and only digits are kept from the date and time,
    ''' so "ab1/cd" becomes "AB1_CD". The web page links images by this same name.
    ''' </summary>
    Public Function NamaFile(d As DataKartuQsl) As String
        Dim cs As String = System.Text.RegularExpressions.Regex.Replace(d.KeCall.ToUpper, "[^A-Z0-9]", "_")
        Dim tgl As String = System.Text.RegularExpressions.Regex.Replace(d.Tanggal, "[^0-9]", "")
        Dim jam As String = System.Text.RegularExpressions.Regex.Replace(d.Jam, "[^0-9]", "")
        Return "QSL_" & cs & "_" & tgl & "_" & jam & ".jpg"
    End Function

    ''' <summary>
    ''' Saves as JPEG at quality 92 through the system encoder. If no JPEG encoder is listed, it
    ''' saves with default settings instead.
    ''' </summary>
    Public Sub SimpanJpg(bmp As Bitmap, file As String)
        Dim codec As ImageCodecInfo = ImageCodecInfo.GetImageEncoders.FirstOrDefault(Function(c) c.MimeType = "image/jpeg")
        If codec Is Nothing Then bmp.Save(file, ImageFormat.Jpeg) : Return
        Using p As New EncoderParameters(1)
            p.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, 92L)
            bmp.Save(file, codec, p)
        End Using
    End Sub

#End Region

#Region "Halaman web (HTML + data JS)"

    ''' <summary>
    ''' Returns s as a double-quoted JavaScript string literal. Quotes and backslashes are escaped,
    ''' control characters become spaces, and Nothing becomes "". For example, a"b becomes "a\"b".
    ''' </summary>
    Private Function Js(s As String) As String
        Dim sb As New StringBuilder("""")
        For Each c As Char In If(s, "")
            Select Case c
                Case """"c : sb.Append("\""")
                Case "\"c : sb.Append("\\")
                Case Else
                    If Char.IsControl(c) Then sb.Append(" ") Else sb.Append(c)
            End Select
        Next
        sb.Append("""") : Return sb.ToString
    End Function

    ''' <summary>
    ''' Writes data.js, which sets window.QSL_DATA to the event, the station and one entry per card,
    ''' and then writes the fixed index.html beside it. The page finds only images saved in this
    ''' folder under NamaFile's names.
    ''' </summary>
    Public Sub TulisHalamanWeb(folder As String, stasiun As String, kegiatan As String, kartu As List(Of DataKartuQsl))
        Dim sb As New StringBuilder
        sb.AppendLine("// Dibuat otomatis oleh SYRENIX Logger - jangan diubah manual")
        sb.AppendLine("window.QSL_DATA = {")
        sb.AppendLine("  ""event"": " & Js(kegiatan) & ",")
        sb.AppendLine("  ""station"": " & Js(stasiun) & ",")
        sb.AppendLine("  ""cards"": [")
        For i As Integer = 0 To kartu.Count - 1
            Dim k As DataKartuQsl = kartu(i)
            sb.Append("    {""call"": " & Js(k.KeCall) & ", ""date"": " & Js(k.Tanggal) & ", ""time"": " & Js(k.Jam) & ", ""band"": " & Js(k.Band) & ", ""mode"": " & Js(k.Mode) & ", ""file"": " & Js(NamaFile(k)) & "}")
            ' A comma follows every card except the last, so the array stays valid with zero, one
            ' or many cards.
            sb.AppendLine(If(i < kartu.Count - 1, ",", ""))
        Next
        sb.AppendLine("  ]")
        sb.AppendLine("};")
        ' Both files are written as UTF-8 without a byte-order mark, and existing files are
        ' overwritten.
        File.WriteAllText(Path.Combine(folder, "data.js"), sb.ToString(), New UTF8Encoding(False))
        File.WriteAllText(Path.Combine(folder, "index.html"), HALAMAN_HTML, New UTF8Encoding(False))
    End Sub

    ''' <summary>
    ''' The static download page. It reads QSL_DATA from data.js and normalises both the typed
    ''' callsign and each card's callsign to A–Z, 0–9 and "/". It needs at least three characters
    ''' and lists exact matches with their image and a download link. A call parameter in the page
    ''' address fills the search box and runs the search on load, which is the parameter IsiQr
    ''' appends to a QR link.
    ''' </summary>
    Private ReadOnly Property HALAMAN_HTML As String
        Get
            Dim n As String = Environment.NewLine
            Return String.Join(n,
"<!DOCTYPE html>",
"<html lang=""id"">",
"<head>",
"<meta charset=""UTF-8"">",
"<meta name=""viewport"" content=""width=device-width, initial-scale=1.0"">",
"<title>Download QSL Card</title>",
"<style>",
"  * { box-sizing: border-box; }",
"  body { margin: 0; min-height: 100vh; font-family: ""Segoe UI"", Arial, sans-serif; color: #154360;",
"         background: linear-gradient(180deg, #2678d2 0%, #9fd0f5 55%, #ebf4fd 100%) fixed; }",
"  .wrap { width: min(980px, 94%); margin: 0 auto; padding: 34px 0 40px; }",
"  .card { background: #fff; border-radius: 16px; overflow: hidden; box-shadow: 0 18px 50px rgba(12,38,92,.35); }",
"  .head { background: linear-gradient(180deg, #16428c, #0c265c); color: #fff; padding: 26px 30px; border-bottom: 5px solid #ce1620; }",
"  .head h1 { margin: 0; font-size: clamp(24px, 5vw, 36px); letter-spacing: .5px; }",
"  .head p { margin: 6px 0 0; color: #cfe3ff; }",
"  .isi { padding: 26px 30px 30px; }",
"  .cari { display: flex; gap: 10px; flex-wrap: wrap; }",
"  .cari input { flex: 1 1 220px; font-size: 20px; padding: 12px 14px; border: 2px solid #2980b9; border-radius: 10px;",
"                text-transform: uppercase; color: #154360; }",
"  .cari button { font-size: 17px; font-weight: 700; padding: 12px 26px; border: 0; border-radius: 10px; background: #2980b9; color: #fff; cursor: pointer; }",
"  .cari button:hover { background: #1f618d; }",
"  .info { margin: 16px 0 0; color: #1f618d; min-height: 22px; }",
"  .hasil { display: grid; grid-template-columns: repeat(auto-fill, minmax(280px, 1fr)); gap: 18px; margin-top: 18px; }",
"  .qsl { border: 1px solid #d6eaf8; border-radius: 10px; overflow: hidden; background: #f5fafe; }",
"  .qsl img { display: block; width: 100%; height: auto; cursor: zoom-in; }",
"  .qsl .ket { padding: 10px 12px; font-size: 14px; display: flex; justify-content: space-between; align-items: center; gap: 8px; }",
"  .qsl a { background: #2980b9; color: #fff; text-decoration: none; font-weight: 700; padding: 8px 12px; border-radius: 8px; white-space: nowrap; }",
"  .qsl a:hover { background: #1f618d; }",
"  footer { text-align: center; color: #154360; font-size: 13px; margin-top: 18px; }",
"  @media (max-width: 600px) { .head, .isi { padding: 20px; } }",
"</style>",
"</head>",
"<body>",
"<div class=""wrap"">",
"  <div class=""card"">",
"    <div class=""head"">",
"      <h1 id=""judul"">QSL Card</h1>",
"      <p id=""subjudul"">Ketik callsign Anda untuk mengunduh QSL Card.</p>",
"    </div>",
"    <div class=""isi"">",
"      <form class=""cari"" onsubmit=""cari(); return false;"">",
"        <input id=""callsign"" placeholder=""Callsign Anda, mis. YD1ABC"" autocomplete=""off"" autofocus>",
"        <button type=""submit"">Cari QSL</button>",
"      </form>",
"      <p class=""info"" id=""info""></p>",
"      <div class=""hasil"" id=""hasil""></div>",
"    </div>",
"  </div>",
"  <footer>QSL Card dibuat dengan SYRENIX Logger &middot; YD1SYRENIX</footer>",
"</div>",
"<script src=""data.js""></script>",
"<script>",
"  var data = window.QSL_DATA || { event: """", station: """", cards: [] };",
"  if (data.station) {",
"    document.getElementById(""judul"").textContent = ""QSL Card "" + data.station;",
"    document.title = ""QSL Card "" + data.station + (data.event ? "" - "" + data.event : """");",
"  }",
"  if (data.event) document.getElementById(""subjudul"").textContent = data.event + "" - ketik callsign Anda untuk mengunduh QSL Card."";",
"  function bersih(s) { return (s || """").toUpperCase().replace(/[^A-Z0-9\/]/g, """"); }",
"  function cari() {",
"    var cs = bersih(document.getElementById(""callsign"").value);",
"    var info = document.getElementById(""info""), hasil = document.getElementById(""hasil"");",
"    hasil.innerHTML = """";",
"    if (cs.length < 3) { info.textContent = ""Masukkan callsign minimal 3 karakter.""; return; }",
"    var cocok = data.cards.filter(function (c) { return bersih(c.call) === cs; });",
"    if (cocok.length === 0) { info.textContent = ""QSL untuk "" + cs + "" belum ada. Pastikan callsign benar, atau hubungi "" + (data.station || ""operator"") + "".""; return; }",
"    info.textContent = ""Ditemukan "" + cocok.length + "" QSL Card untuk "" + cs + "". Terima kasih atas QSO-nya, 73!"";",
"    cocok.forEach(function (c) {",
"      var kotak = document.createElement(""div""); kotak.className = ""qsl"";",
"      var img = document.createElement(""img""); img.src = c.file; img.alt = ""QSL "" + c.call;",
"      img.onclick = function () { window.open(c.file, ""_blank""); };",
"      kotak.appendChild(img);",
"      var ket = document.createElement(""div""); ket.className = ""ket"";",
"      var teks = document.createElement(""span""); teks.textContent = c.date + "" "" + c.time + "" UTC · "" + c.band + "" "" + c.mode;",
"      ket.appendChild(teks);",
"      var a = document.createElement(""a""); a.href = c.file; a.download = c.file; a.textContent = ""⬇ Download"";",
"      ket.appendChild(a);",
"      kotak.appendChild(ket); hasil.appendChild(kotak);",
"    });",
"  }",
"  var q = new URLSearchParams(location.search).get(""call"");",
"  if (q) { document.getElementById(""callsign"").value = q; cari(); }",
"</script>",
"</body>",
"</html>")
        End Get
    End Property

#End Region

End Module
