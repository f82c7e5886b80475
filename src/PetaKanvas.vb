' Draws and drives an interactive world map of QSO contacts on a WinForms control. The view is a
' centre (VLon, VLat) plus a scale VS in pixels per degree. KePx, KePxM and KeLL convert between
' that view and pixels, and the mouse handlers and Pas* methods only change those three values
' before invalidating. Gambar repaints everything from scratch and also advances the arc
' animation, so Replay and the timer just set start times and force repaints. Each paint records
' item pixel positions and feed rows, which the next mouse hit-tests read, and BuatGambar reuses
' the same drawing path for a static export.
Imports System.Drawing.Drawing2D
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Peta dunia interaktif: pan (drag), zoom (roda / dobel klik), proyeksi Mercator,
''' garis busur animatif, popup info, dan export PNG.
''' </summary>
Public Class PetaKanvas : Inherits Control

    ''' <summary>
    ''' View state: VLon and VLat are the map centre, and VS is the scale in pixels per degree of
    ''' longitude (also pixels per unit of PetaGeo.Merc y). Every projection and interaction reads
    ''' or writes these three fields.
    ''' </summary>
    Public VLon As Double = 118, VLat As Double = -2.2, VS As Double = 20
    Public Items As New List(Of QsoPeta)
    ''' <summary>
    ''' The origin of every arc and of the pulsing home marker; PasSemua also includes it in the
    ''' fitted box.
    ''' </summary>
    Public HomeLat As Double = -6.2, HomeLon As Double = 106.8
    Public HomePerkiraan As Boolean = True
    Public Judul As String = "PETA QSO"
    Public InfoStasiun As String = ""
    Public FooterApp As String = "SYRENIX Logger"
    Public TampilLabel As Boolean = True
    ''' <summary>
    ''' Band names shown in the bottom-right legend; when empty, GambarLegenda draws nothing.
    ''' </summary>
    Public BandLegenda As New List(Of String)

    ''' <summary>
    ''' The item whose popup is shown. It is cleared by drag, wheel and Replay, and GambarPopup only
    ''' draws it while its AdaPx is set.
    ''' </summary>
    Private dipilih As QsoPeta
    ''' <summary>
    ''' Drag start: the mouse point plus the centre at that moment. The latitude is kept as a Merc y
    ''' value so dragging moves linearly in projected space.
    ''' </summary>
    Private dragMulai As Point, dragLon As Double, dragMy As Double
    ''' <summary>
    ''' sedangDrag is true between a left press and release. sudahGeser marks that the press moved
    ''' beyond the click threshold, which separates a drag from a click.
    ''' </summary>
    Private sedangDrag As Boolean, sudahGeser As Boolean
    ''' <summary>
    ''' Monotonic clock read through Sekarang. AnimMulai and Cincin.T0 are stored in its millisecond
    ''' timebase.
    ''' </summary>
    Private ReadOnly jam As New Stopwatch
    ''' <summary>
    ''' Runs only while something animates: Replay starts it, and the tick stops it once rings,
    ''' sparks and arcs have all finished.
    ''' </summary>
    Private WithEvents timerAnim As New System.Windows.Forms.Timer With {.Interval = 30}
    ''' <summary>
    ''' Expanding rings in flight; the tick removes each one 900 ms after its T0.
    ''' </summary>
    Private ReadOnly daftarCincin As New List(Of Cincin)
    ''' <summary>
    ''' Spark particles; the tick moves and fades them.
    ''' </summary>
    Private ReadOnly daftarPercik As New List(Of Percik)
    Private ReadOnly acak As New Random
    ''' <summary>
    ''' Hit rectangles of the feed rows, rebuilt on every paint by GambarFeed and read by
    ''' BarisFeedDi.
    ''' </summary>
    Private ReadOnly barisFeed As New List(Of KeyValuePair(Of RectangleF, QsoPeta))

    Private ReadOnly fMono As New Font("Consolas", 8.5!, FontStyle.Bold)
    Private ReadOnly fMonoKecil As New Font("Consolas", 8.0!, FontStyle.Regular)
    Private ReadOnly fKota As New Font("Segoe UI", 7.5!)
    Private ReadOnly fJudul As New Font("Consolas", 12, FontStyle.Bold)
    Private ReadOnly fChip As New Font("Consolas", 10, FontStyle.Bold)
    Private ReadOnly fChipKecil As New Font("Segoe UI", 6.5!, FontStyle.Bold)

    ''' <summary>
    ''' Size of the surface being drawn, set at the start of each Gambar. KePx and KeLL depend on
    ''' these values, so they follow the last paint or export.
    ''' </summary>
    Private W, H As Single
    Private ReadOnly IsiPanel As Color = Color.FromArgb(225, 13, 20, 36)
    Private ReadOnly GarisPanel As Color = Color.FromArgb(72, 96, 165, 250)

    ''' <summary>
    ''' A ring anchored at a geographic point so it stays put while the map is panned. Kecil selects
    ''' the smaller midpoint ring over the arrival ring.
    ''' </summary>
    Private Class Cincin
        Public Lat, Lon As Double
        Public Warna As Color
        Public T0 As Double
        Public Kecil As Boolean
    End Class

    ''' <summary>
    ''' A spark anchored at Lat/Lon. X and Y are pixel offsets from that anchor, moved by VX/VY each
    ''' tick. Hidup fades from 1 to 0 and scales both size and opacity.
    ''' </summary>
    Private Class Percik
        Public Lat, Lon As Double
        Public X, Y, VX, VY, Hidup, Ukuran As Single
        Public Warna As Color
    End Class

    Public Sub New()
        ' Double buffering avoids flicker at the 30 ms repaint rate. ResizeRedraw repaints when
        ' the size changes, and Selectable lets Focus() succeed so wheel events reach the control.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or
                 ControlStyles.Selectable, True)
        BackColor = System.Drawing.ColorTranslator.FromHtml("#060a14")
        Cursor = Cursors.Hand
        jam.Start()
    End Sub

    ''' <summary>
    ''' Milliseconds since construction, used as the single time base for every animation.
    ''' </summary>
    Private ReadOnly Property Sekarang As Double
        Get
            Return jam.Elapsed.TotalMilliseconds
        End Get
    End Property

#Region "Proyeksi"
    ''' <summary>
    ''' Projects lat/lon to pixels. Longitude is linear around VLon, and latitude goes through
    ''' PetaGeo.Merc relative to the centre. Screen y grows downward, so higher Merc values are
    ''' subtracted.
    ''' </summary>
    Private Function KePx(ByVal lat As Double, ByVal lon As Double) As PointF
        Return New PointF(CSng(W / 2 + (lon - VLon) * VS),
                          CSng(H / 2 - (PetaGeo.Merc(lat) - PetaGeo.Merc(VLat)) * VS))
    End Function
    ''' <summary>
    ''' Same projection for coordinates already in Merc y (land polygons store y that way). The
    ''' caller passes the centre's Merc y once instead of recomputing it per vertex.
    ''' </summary>
    Private Function KePxM(ByVal x As Double, ByVal my As Double, ByVal myTengah As Double) As PointF
        Return New PointF(CSng(W / 2 + (x - VLon) * VS),
                          CSng(H / 2 - (my - myTengah) * VS))
    End Function
    ''' <summary>
    ''' Inverse of KePx: turns a pixel position into lat/lon under the current view, with
    ''' PetaGeo.IMerc mapping the Merc y back to latitude.
    ''' </summary>
    Private Sub KeLL(ByVal x As Double, ByVal y As Double, ByRef lat As Double, ByRef lon As Double)
        lat = PetaGeo.IMerc(PetaGeo.Merc(VLat) - (y - H / 2) / VS)
        lon = VLon + (x - W / 2) / VS
    End Sub

    ''' <summary>
    ''' Fits a lon/lat box into a lebar x tinggi surface. The centre is the midpoint in longitude
    ''' and in Merc y, not in plain latitude. The scale is the smaller of the horizontal and
    ''' vertical fits, with 60 px and 150 px reserved for margins and panels. The Max guards stop
    ''' tiny or zero spans from dividing by zero, and VS is clamped to 2..400.
    ''' </summary>
    Private Sub PasKotak(ByVal barat As Double, ByVal timur As Double, ByVal selatan As Double,
                         ByVal utara As Double, ByVal lebar As Single, ByVal tinggi As Single)
        VLon = (barat + timur) / 2
        VLat = PetaGeo.IMerc((PetaGeo.Merc(selatan) + PetaGeo.Merc(utara)) / 2)
        Dim f1 = (lebar - 60) / Math.Max(0.5, timur - barat)
        Dim f2 = (tinggi - 150) / Math.Max(0.3, PetaGeo.Merc(utara) - PetaGeo.Merc(selatan))
        VS = Math.Max(2, Math.Min(400, Math.Min(f1, f2)))
    End Sub

    ''' <summary>Reset tampilan ke Indonesia.</summary>
    Public Sub PasIndonesia()
        ' Example: for Indonesia, VLon becomes (94 + 141.5) / 2 = 117.75. On a 1000 px wide
        ' control f1 = 940 / 47.5 ≈ 19.8, and VS takes that or f2, whichever is smaller. Sizes
        ' below 300 px count as 300 so a collapsed control still gets a usable scale.
        PasKotak(94, 141.5, -11.5, 6.5, Math.Max(300, Width), Math.Max(300, Height))
        Invalidate()
    End Sub

    ''' <summary>Atur tampilan agar semua titik QSO muat, diberi tepi.</summary>
    Public Sub PasSemua()
        PasSemua(Math.Max(300, Width), Math.Max(300, Height))
        Invalidate()
    End Sub
    ''' <summary>
    ''' Builds a box from home plus every item and pads it: 15% of the width (at least 1.5°) on each
    ''' side, 25% of the height (at least 1°) below, and 2.2 times that above, leaving room under
    ''' the header panel. Latitude is capped to -72..78 before fitting. With no items, it falls back
    ''' to the Indonesia box.
    ''' </summary>
    Private Sub PasSemua(ByVal lebar As Single, ByVal tinggi As Single)
        If Items.Count = 0 Then
            PasKotak(94, 141.5, -11.5, 6.5, lebar, tinggi) : Return
        End If
        Dim barat = HomeLon, timur = HomeLon, selatan = HomeLat, utara = HomeLat
        For Each it In Items
            barat = Math.Min(barat, it.Lon) : timur = Math.Max(timur, it.Lon)
            selatan = Math.Min(selatan, it.Lat) : utara = Math.Max(utara, it.Lat)
        Next
        Dim padX = Math.Max(1.5, (timur - barat) * 0.15)
        Dim padY = Math.Max(1.0, (utara - selatan) * 0.25)
        PasKotak(barat - padX, timur + padX, Math.Max(-72, selatan - padY), Math.Min(78, utara + padY * 2.2), lebar, tinggi)
    End Sub
#End Region

#Region "Interaksi"
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        ' Focus is taken on any button so later wheel events reach this control. Only the left
        ' button starts a drag or click.
        MyBase.OnMouseDown(e) : Focus()
        If e.Button <> MouseButtons.Left Then Return
        sedangDrag = True : sudahGeser = False
        dragMulai = e.Location : dragLon = VLon : dragMy = PetaGeo.Merc(VLat)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If sedangDrag Then
            Dim sx = e.X - dragMulai.X, sy = e.Y - dragMulai.Y
            ' A move counts as a drag only once the Manhattan distance exceeds 3 px. Smaller
            ' jitter still ends as a click in OnMouseUp.
            If Math.Abs(sx) + Math.Abs(sy) > 3 Then sudahGeser = True
            If sudahGeser Then
                ' The new centre is the start centre minus the mouse offset in degrees. Moving
                ' down raises the centre's Merc y, which pushes map content down with the cursor.
                VLon = dragLon - sx / VS
                VLat = PetaGeo.IMerc(dragMy + sy / VS)
                dipilih = Nothing : Cursor = Cursors.SizeAll : Invalidate()
            End If
        Else
            ' When not dragging, the hand cursor marks anything clickable: a drawn point within 10
            ' px or a feed row.
            Cursor = If(Kena(e.X, e.Y) IsNot Nothing OrElse BarisFeedDi(e.Location) IsNot Nothing, Cursors.Hand, Cursors.Default)
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        ' Only a press that never became a drag counts as a click. A feed row takes priority over
        ' points underneath it.
        If sedangDrag AndAlso Not sudahGeser Then
            ' Klik pada baris feed → terbang ke QSO itu
            Dim bf = BarisFeedDi(e.Location)
            If bf IsNot Nothing Then
                ' Flying to a feed entry centres on it and zooms in to at least 60 px per degree,
                ' but never zooms out.
                VLon = bf.Lon : VLat = bf.Lat : VS = Math.Max(VS, 60) : dipilih = bf
            Else
                dipilih = Kena(e.X, e.Y)
            End If
            Invalidate()
        End If
        ' Releasing always ends the drag state, even when the press started outside the control.
        sedangDrag = False : Cursor = Cursors.Default
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' Zoom keeps the point under the cursor fixed. Read its lat/lon, change the scale by a
        ' factor of 1.2, read it again, then shift the centre by the difference in longitude and
        ' in Merc y.
        Dim lat1, lat2, lon1, lon2 As Double
        KeLL(e.X, e.Y, lat1, lon1)
        VS = Math.Max(2, Math.Min(400, VS * (If(e.Delta > 0, 1.2, 1 / 1.2)))) ' zoom ke arah kursor
        KeLL(e.X, e.Y, lat2, lon2)
        VLon += lon1 - lon2 : VLat = PetaGeo.IMerc(PetaGeo.Merc(VLat) + PetaGeo.Merc(lat1) - PetaGeo.Merc(lat2))
        dipilih = Nothing : Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        Dim lat As Double, lon As Double : KeLL(e.X, e.Y, lat, lon)
        ' Double-click recentres on the clicked point and zooms by 1.8x, capped at 400.
        VLon = lon : VLat = lat : VS = Math.Min(400, VS * 1.8) : Invalidate()
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        ' Focus on hover so the wheel works without a click first.
        MyBase.OnMouseEnter(e) : Focus()
    End Sub

#End Region
    ''' <summary>
    ''' Nearest point within 10 px, measured against positions recorded at the last paint. Items not
    ''' drawn then (AdaPx false) or still animating are ignored.
    ''' </summary>
    Private Function Kena(ByVal x As Integer, ByVal y As Integer) As QsoPeta
        Dim terdekat As QsoPeta = Nothing, jarak As Double = 10
        For Each it In Items
            If Not it.AdaPx OrElse Not it.Selesai Then Continue For
            Dim d = Math.Sqrt((it.Px.X - x) ^ 2 + (it.Px.Y - y) ^ 2)
            If d < jarak Then jarak = d : terdekat = it
        Next
        Return terdekat
    End Function
    ''' <summary>
    ''' First feed row whose rectangle contains the point, or Nothing.
    ''' </summary>
    Private Function BarisFeedDi(ByVal p As Point) As QsoPeta
        For Each kv In barisFeed
            If kv.Key.Contains(p) Then Return kv.Value
        Next
        Return Nothing
    End Function
#Region "Animasi"
    ''' <summary>Animasi replay: QSO muncul satu per satu diurutkan waktu.</summary>
    Public Sub Replay()
        ' Items are sorted by Waktu so contacts replay in time order. The spacing between starts
        ' is 14000 ms spread over the count, clamped to 90..450 ms. For example, 50 items get 280
        ' ms, 10 items hit the 450 ms cap, and 200 items hit the 90 ms floor.
        Dim urut = Items.OrderBy(Function(i) i.Waktu).ToList()
        Dim waktuKini = Sekarang
        Dim jeda = Math.Max(90, Math.Min(450, 14000 / Math.Max(1, urut.Count)))
        For i = 0 To urut.Count - 1
            ' Resetting Selesai hides each item until its start. Clearing AnimPuncak lets its
            ' midpoint ring fire again.
            urut(i).Selesai = False : urut(i).AnimPuncak = False
            urut(i).AnimMulai = waktuKini + 300 + i * jeda
            ' Each arc lasts 1100 ms plus 1 ms per 12 km, with at most 900 ms extra. For example,
            ' 6000 km gives 1100 + 500 = 1600 ms.
            urut(i).AnimLama = 1100 + Math.Min(900, urut(i).Km / 12)
        Next
        ' Gambar advances the arcs when painting, so starting the timer is what keeps repaints
        ' coming.
        dipilih = Nothing : timerAnim.Start() : Invalidate()
    End Sub

    ''' <summary>Hentikan animasi — semua garis langsung tampil penuh.</summary>
    Public Sub BerhentiAnimasi()
        timerAnim.Stop()
        For Each it In Items
            ' AnimMulai = -1 marks "not animating" for Gambar's test, and Selesai makes the item
            ' draw in full.
            it.Selesai = True : it.AnimMulai = -1
        Next
        daftarCincin.Clear() : daftarPercik.Clear() : Invalidate()
    End Sub

    Private Sub timerAnim_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timerAnim.Tick
        ' Walks backwards so RemoveAt does not skip the next element. Each tick adds 0.08 px of
        ' downward velocity, damps speed by 2%, and drops Hidup by 0.025, so a spark lives 40
        ' ticks (about 1.2 s at 30 ms).
        For i = daftarPercik.Count - 1 To 0 Step -1
            Dim p = daftarPercik(i)
            p.X += p.VX : p.Y += p.VY : p.VY += 0.08! : p.VX *= 0.98! : p.VY *= 0.98! : p.Hidup -= 0.025!
            If p.Hidup <= 0 Then daftarPercik.RemoveAt(i)
        Next
        Dim t = Sekarang : daftarCincin.RemoveAll(Function(c) t - c.T0 > 900)
        ' Stops only when nothing is left to move. An empty Items list counts as all finished.
        If daftarPercik.Count <= 0 AndAlso daftarCincin.Count <= 0 AndAlso Items.All(Function(i) i.Selesai) Then timerAnim.Stop()
        ' One repaint per tick drives both the particles here and the arc progress computed in
        ' Gambar.
        Invalidate()
    End Sub

    ''' <summary>
    ''' Arrival burst: one large ring plus 26 sparks in random directions at 1.4 to 4.8 px per tick,
    ''' with a slight upward bias. About 25% of sparks take the first colour, and the rest split
    ''' evenly between the item colour and the last colour.
    ''' </summary>
    Private Sub Letupan(ByVal it As QsoPeta, ByVal t As Double)
        daftarCincin.Add(New Cincin With {.Lat = it.Lat, .Lon = it.Lon, .Warna = it.Warna, .T0 = t})
        For k = 1 To 26
            Dim sudut = acak.NextDouble() * Math.PI * 2, spd = 1.4 + acak.NextDouble() * 3.4
            Dim warnaPercik As Color = If(acak.NextDouble() < 0.25, System.Drawing.ColorTranslator.FromHtml("#fff7cc"), If(acak.NextDouble() < 0.5, it.Warna, System.Drawing.ColorTranslator.FromHtml("#fbbf24")))
            daftarPercik.Add(New Percik With {.Lat = it.Lat, .Lon = it.Lon, .VX = Math.Cos(sudut) * spd,
                             .VY = Math.Sin(sudut) * spd - 0.6, .Hidup = 1, .Ukuran = 1.4 + acak.NextDouble() * 2, .Warna = warnaPercik})
        Next
    End Sub
#End Region

#Region "Gambar"
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' The whole control is redrawn each paint; the UserPaint style means no default background
        ' is painted.
        Gambar(e.Graphics, ClientSize.Width, ClientSize.Height, False)
    End Sub

    ''' <summary>Bitmap peta resolusi tinggi (untuk export PNG).</summary>
    Public Function BuatGambar() As Bitmap
        ' Export renders at the control's logical size but scales the bitmap so it is at least
        ' 1600 px wide. For example, 800 x 600 becomes 1600 x 1200 with skala 2. Wider controls
        ' keep scale 1.
        Dim lebar = Math.Max(300, ClientSize.Width), tinggi = Math.Max(300, ClientSize.Height)
        Dim skala = Math.Max(1.0!, 1600.0! / lebar)
        Dim bmp As New Bitmap(CInt(lebar * skala), CInt(tinggi * skala))
        Using g = Graphics.FromImage(bmp)
            g.ScaleTransform(skala, skala) : Gambar(g, lebar, tinggi, True)
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Applies an opacity between 0 and 1 to a colour, clamped into the 0..255 alpha range.
    ''' </summary>
    Private Shared Function A(ByVal warna As Color, ByVal alpha As Double) As Color
        Return Color.FromArgb(CInt(Math.Max(0, Math.Min(255, alpha * 255))), warna)
    End Function

    ''' <summary>
    ''' Paint order runs background, graticule, land, cities, arcs, points, home, effects, then
    ''' panels, so each later layer sits on top. When untukGambar is true, every item is drawn
    ''' complete and rings, sparks, feed and popup are left out. Drawing also mutates item state
    ''' (Selesai, AnimPuncak, AdaPx, Px), so it doubles as the animation step.
    ''' </summary>
    Private Sub Gambar(ByVal g As Graphics, ByVal lebar As Integer, ByVal tinggi As Integer, ByVal untukGambar As Boolean)
        W = lebar : H = tinggi
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Dim kini = Sekarang

        Using bg As New LinearGradientBrush(New Rectangle(0, 0, lebar, tinggi + 1), System.Drawing.ColorTranslator.FromHtml("#071426"), System.Drawing.ColorTranslator.FromHtml("#04101f"), 90.0!)
            g.FillRectangle(bg, 0, 0, lebar, tinggi)
        End Using

        ' Grid Lat/Lon
        Dim latAtas As Double, latBawah As Double, lonKiri As Double, lonKanan As Double
        ' Latitude and longitude at the top-left and bottom-right corners bound every grid loop
        ' and the land culling below.
        KeLL(0, 0, latAtas, lonKiri) : KeLL(lebar, tinggi, latBawah, lonKanan)
        ' Graticule spacing widens as you zoom out: 1° above 90 px per degree, 2° above 40,
        ' otherwise 5°.
        Dim [step] As Integer = If(VS > 90, 1, If(VS > 40, 2, 5))
        Using gp As New Pen(Color.FromArgb(18, 96, 165, 250), 1)
            For lo = Math.Ceiling(lonKiri / [step]) * [step] To lonKanan Step [step]
                Dim r = KePx(0, lo).X : g.DrawLine(gp, r, 0, r, tinggi)
            Next
            For la = Math.Ceiling(latBawah / [step]) * [step] To latAtas Step [step]
                Dim r = KePx(la, 0).Y : g.DrawLine(gp, 0, r, lebar, r)
            Next
        End Using
        ' Dashed line at latitude 0.
        Using gp As New Pen(Color.FromArgb(31, 251, 191, 36), 1) With {.DashPattern = {6, 6}}
            Dim r = KePx(0, 0).Y : g.DrawLine(gp, 0, r, lebar, r)
        End Using
        ' Above 70 px per degree, draws Maidenhead grid squares: 2° of longitude by 1° of
        ' latitude. Each cell is labelled at its north-west corner (hence la + 1).
        If VS > 70 Then
            Using gp As New Pen(Color.FromArgb(26, 148, 163, 184), 1), br As New SolidBrush(Color.FromArgb(72, 148, 163, 184))
                For lo = Math.Floor(lonKiri / 2) * 2 To lonKanan Step 2
                    Dim r = KePx(0, lo).X : g.DrawLine(gp, r, 0, r, tinggi)
                Next
                For la = Math.Floor(latBawah) To latAtas
                    Dim r = KePx(la, 0).Y : g.DrawLine(gp, 0, r, lebar, r)
                Next
                For lo = Math.Floor(lonKiri / 2) * 2 To lonKanan Step 2
                    For la = Math.Floor(latBawah) To latAtas
                        ' Longitude is shifted into 0..360 and wrapped, so cells repeated at ±360°
                        ' get the same label.
                        Dim l6 = ((lo + 180) Mod 360 + 360) Mod 360
                        If la < -90 OrElse la >= 90 Then Continue For
                        ' Field letter from 20° or 10° bands, square digit from 2° or 1° steps.
                        ' For example, lon 106 and lat -7 give l6 = 286, then O, I (83 / 10), 3
                        ' ((286 mod 20) / 2) and 3, so the label is OI33.
                        Dim labelGrid = Convert.ToChar(65 + CInt(Math.Floor(l6 / 20))) & Convert.ToChar(65 + CInt(Math.Floor((la + 90) / 10))) &
                                 CInt(Math.Floor((l6 Mod 20) / 2)).ToString() & CInt(Math.Floor((la + 90) Mod 10)).ToString()
                        Dim p = KePx(la + 1, lo) : g.DrawString(labelGrid, fMonoKecil, br, p.X + 3, p.Y + 2)
                    Next
                Next
            End Using
        End If

        ' Daratan: dunia di luar kotak kawasan (diklip), lalu daratan rinci
        Dim myTengah = PetaGeo.Merc(VLat), myAtas = PetaGeo.Merc(latAtas), myBawah = PetaGeo.Merc(latBawah)
        ' The -360, 0 and +360 shifts redraw polygons on both sides so land shows when the view
        ' crosses the ±180° seam.
        Dim daftarGeser = New Double() {-360, 0, 360}
        Using bgInti As New SolidBrush(System.Drawing.ColorTranslator.FromHtml("#173556")), bgDunia As New SolidBrush(System.Drawing.ColorTranslator.FromHtml("#101e33")),
              bgPulau As New SolidBrush(System.Drawing.ColorTranslator.FromHtml("#14273f")), bgAir As New SolidBrush(System.Drawing.ColorTranslator.FromHtml("#06101e")),
              batas As New Pen(Color.FromArgb(140, 125, 211, 252), 1), batasAir As New Pen(Color.FromArgb(56, 125, 211, 252), 0.7!)
            Dim klipLama = g.Clip
            ' The clip excludes the detailed region's box at each shift. Coarse world polygons
            ' then cannot paint over the detailed land drawn afterward.
            Using reg As New Region(New RectangleF(-10, -10, lebar + 20, tinggi + 20))
                For Each geser In daftarGeser
                    Dim pa = KePx(PetaGeo.RINCI_UTARA, PetaGeo.RINCI_BARAT + geser), pb = KePx(PetaGeo.RINCI_SELATAN, PetaGeo.RINCI_TIMUR + geser)
                    reg.Exclude(New RectangleF(pa.X, pa.Y, pb.X - pa.X, pb.Y - pa.Y))
                Next
                g.Clip = reg
                For Each geser In daftarGeser
                    For Each d In PetaGeo.AmbilDunia()
                        ' Culls polygons whose bounds lie outside the view. X bounds are in
                        ' degrees and Y bounds in Merc units, matching how vertices are projected
                        ' by KePxM.
                        If d.MaxX + geser < lonKiri OrElse d.MinX + geser > lonKanan OrElse d.MaxY < myBawah OrElse d.MinY > myAtas Then Continue For
                        Dim pts = TitikDaratan(d, geser, myTengah)
                        If pts Is Nothing Then Continue For
                        g.FillPolygon(If(d.Kelas = 4, bgAir, bgDunia), pts) : g.DrawPolygon(batasAir, pts)
                    Next
                Next
            End Using
            ' The clip is restored before the detailed land so it is drawn everywhere, including
            ' inside the excluded box.
            g.Clip = klipLama
            For Each geser In daftarGeser
                For Each d In PetaGeo.AmbilDaratan()
                    If d.MaxX + geser < lonKiri OrElse d.MinX + geser > lonKanan OrElse d.MaxY < myBawah OrElse d.MinY > myAtas Then Continue For
                    Dim pts = TitikDaratan(d, geser, myTengah)
                    If pts Is Nothing Then Continue For
                    g.FillPolygon(If(d.Kelas = 1, bgInti, If(d.Kelas = 2, bgPulau, bgDunia)), pts)
                    g.DrawPolygon(If(d.Kelas = 1, batas, batasAir), pts)
                Next
            Next
        End Using

        ' Nama kota
        If VS > 14 Then
            Using br As New SolidBrush(Color.FromArgb(140, 148, 163, 184)), brLabel As New SolidBrush(Color.FromArgb(115, 148, 163, 184))
                ' KOTA rows hold name, latitude and longitude. Dots appear above 14 px per degree
                ' and names above 22, and points more than 50 px (horizontal) or 20 px (vertical)
                ' off-screen are skipped.
                For i = 0 To PetaGeo.KOTA.GetLength(0) - 1
                    Dim p = KePx(PetaGeo.KOTA(i, 1), PetaGeo.KOTA(i, 2))
                    If p.X < -50 OrElse p.X > lebar + 50 OrElse p.Y < -20 OrElse p.Y > tinggi + 20 Then Continue For
                    g.FillEllipse(br, p.X - 1.6!, p.Y - 1.6!, 3.2!, 3.2!)
                    If VS > 22 Then g.DrawString(PetaGeo.KOTA(i, 0), fKota, brLabel, p.X + 3, p.Y - 6)
                Next
            End Using
        End If

        ' Garis QSO
        Dim homePx = KePx(HomeLat, HomeLon)
        For Each it In Items
            ' Every arc is a quadratic Bezier from home to the station, bent by the control point
            ' from TitikKontrol.
            Dim px = KePx(it.Lat, it.Lon) : Dim kontrol = TitikKontrol(homePx, px)
            Dim p As Double = 1#
            Dim animasi = Not untukGambar AndAlso Not it.Selesai AndAlso it.AnimMulai >= 0
            ' In interactive mode, items that are neither finished nor animating have not started
            ' yet and are hidden. Export draws them all.
            If Not untukGambar AndAlso Not animasi AndAlso Not it.Selesai Then Continue For
            If animasi Then
                ' p is the fraction of the arc drawn so far, and p <= 0 means its start time is
                ' still ahead.
                p = Math.Min(1.0, (kini - it.AnimMulai) / it.AnimLama)
                If p <= 0 Then Continue For
            End If
            ' Point count grows with progress, up to 41 points for a full arc and never fewer than
            ' 3.
            Dim n = Math.Max(2, CInt(Math.Round(40 * p)))
            Dim pts(n) As PointF
            For i = 0 To n : pts(i) = Bezier(homePx, kontrol, px, p * i / n) : Next
            Using peMain = New Pen(A(it.Warna, If(animasi, 0.95, 0.6)), If(animasi, 2.0, 1.6))
                g.DrawLines(peMain, pts)
            End Using
            If animasi Then
                Dim tip = pts(n)
                Using aura = New SolidBrush(A(it.Warna, 0.35)) : g.FillEllipse(aura, tip.X - 10, tip.Y - 10, 20, 20) : End Using
                Using br = New SolidBrush(Color.FromArgb(240, 255, 255, 255)) : g.FillEllipse(br, tip.X - 3.5!, tip.Y - 3.5!, 7, 7) : End Using
                ' A small ring fires once, when the tip passes the middle. Its pixel midpoint is
                ' turned back into lat/lon so it stays on the map while panning.
                If p >= 0.5 AndAlso Not it.AnimPuncak Then
                    it.AnimPuncak = True
                    Dim tengah = Bezier(homePx, kontrol, px, 0.5) : Dim latC, lonC As Double : KeLL(tengah.X, tengah.Y, latC, lonC)
                    daftarCincin.Add(New Cincin With {.Lat = latC, .Lon = lonC, .Warna = System.Drawing.ColorTranslator.FromHtml("#a5f3fc"), .T0 = kini, .Kecil = True})
                End If
                ' At the end, the item switches to finished, which lets the point and label draw
                ' from the next paint on, and the arrival burst is triggered.
                If p >= 1 Then it.Selesai = True : it.AnimMulai = -1 : Letupan(it, kini)
            End If
        Next

        ' Titik QSO
        Using bl = New Pen(Color.White, 1.5), bp = New Pen(Color.White, 1) With {.DashPattern = {2, 2}}
            Using bgTip = New SolidBrush(Color.FromArgb(210, 10, 16, 30)), plainPn = New Pen(Color.FromArgb(90, 96, 165, 250), 1)
                Using labelBr = New SolidBrush(System.Drawing.ColorTranslator.FromHtml("#fde68a"))
                    For Each it In Items
                        ' AdaPx is cleared each paint and set only for drawn items. Kena and the
                        ' popup therefore never use a position the user cannot see.
                        it.AdaPx = False
                        If Not it.Selesai AndAlso Not untukGambar Then Continue For
                        Dim p = KePx(it.Lat, it.Lon) : it.Px = p : it.AdaPx = True
                        ' Estimated positions use a smaller, fainter dot with a dashed outline.
                        Dim rad As Single = If(it.Perkiraan, 4, 5)
                        Using br = New SolidBrush(A(it.Warna, If(it.Perkiraan, 0.55, 0.95)))
                            g.FillEllipse(br, p.X - rad, p.Y - rad, rad * 2, rad * 2)
                        End Using
                        g.DrawEllipse(If(it.Perkiraan, bp, bl), p.X - rad, p.Y - rad, rad * 2, rad * 2)
                        If TampilLabel Then
                            Dim ukur = g.MeasureString(it.Callsign, fMono)
                            Dim kotak As New RectangleF(p.X + 7, p.Y - 8, ukur.Width + 2, 15)
                            g.FillRectangle(bgTip, kotak) : g.DrawRectangle(plainPn, kotak.X, kotak.Y, kotak.Width, kotak.Height)
                            g.DrawString(it.Callsign, fMono, labelBr, p.X + 8, p.Y - 7.5!)
                        End If
                    Next
                End Using
            End Using
        End Using

        ' Markasku
        If timerAnim.Enabled AndAlso Not untukGambar Then
            ' While animating, home emits a ring repeating every 2 s. tp runs from 0 to 1, growing
            ' the radius from 9 to 31 px and fading alpha from 180 to 0.
            Dim tp As Single = CSng((kini / 1000 Mod 2) / 2)
            Using pbs = New Pen(Color.FromArgb(CInt(180 * (1 - tp)), 251, 191, 36), 2)
                Dim r = 9 + tp * 22
                g.DrawEllipse(pbs, homePx.X - r, homePx.Y - r, r * 2, r * 2)
            End Using
        Else
            Using br = New Pen(Color.FromArgb(110, 251, 191, 36), 1.5)
                g.DrawEllipse(br, homePx.X - 16, homePx.Y - 16, 32, 32)
            End Using
        End If
        Using br = New SolidBrush(System.Drawing.ColorTranslator.FromHtml("#fbbf24")), bp = New Pen(Color.White, 2)
            g.FillEllipse(br, homePx.X - 8, homePx.Y - 8, 16, 16) : g.DrawEllipse(bp, homePx.X - 8, homePx.Y - 8, 16, 16)
        End Using

        ' Cincin & percik
        For Each c In If(untukGambar, New List(Of Cincin), daftarCincin)
            ' Ring progress over 900 ms: small rings grow from 3 to 17 px and large ones from 4 to
            ' 38 px, while fading and thinning from 2.5 to 0.5 px.
            Dim p = Math.Min(1.0, (kini - c.T0) / 900), px = KePx(c.Lat, c.Lon)
            Dim r As Single = If(c.Kecil, CSng(3.0! + p * 14), CSng(4.0! + p * 34))
            Using pnCincin = New Pen(A(c.Warna, 1 - p), CSng(2.0! * (1.0! - p) + 0.5!)) : g.DrawEllipse(pnCincin, px.X - r, px.Y - r, r * 2, r * 2) : End Using
        Next
        For Each pr In If(untukGambar, New List(Of Percik), daftarPercik)
            ' Sparks are drawn at their anchor's current pixel position plus their own offset,
            ' shrinking with Hidup down to a 0.3 px minimum.
            Dim px = KePx(pr.Lat, pr.Lon), r = pr.Ukuran * pr.Hidup + 0.3!
            Using br = New SolidBrush(A(pr.Warna, Math.Min(1.0, pr.Hidup * 1.4))) : g.FillEllipse(br, px.X + pr.X - r, px.Y + pr.Y - r, r * 2, r * 2) : End Using
        Next

        ' Kepala & legenda
        GambarKepala(g, lebar) : GambarLegenda(g, lebar, tinggi)

        If untukGambar Then
            ' Footer untuk export
            Using br = New SolidBrush(Color.FromArgb(150, 148, 163, 184)), fot = New Font("Segoe UI", 8, FontStyle.Italic)
                ' The export footer is stamped in UTC.
                g.DrawString(FooterApp & "  -  dibuat " & Date.UtcNow.ToString("dd/MM/yyyy HH:mm") & " UTC",
                             fot, br, 12, tinggi - 22)
            End Using
            ' Export stops here: the feed, popup and empty-state text are interactive only.
            Return
        End If

        ' --- Interaktif saja ---
        GambarFeed(g, lebar)
        ' The popup uses the position recorded just above, so it follows the point across pans.
        If dipilih IsNot Nothing AndAlso dipilih.AdaPx Then GambarPopup(g, dipilih, lebar, tinggi)
        If Items.Count = 0 Then
            Using br = New SolidBrush(System.Drawing.ColorTranslator.FromHtml("#94a3b8")), f2 = New Font("Segoe UI", 11)
                Dim f As New StringFormat With {.Alignment = StringAlignment.Center}
                g.DrawString("Belum ada QSO di rentang / band ini", f2, br, lebar / 2, tinggi / 2 + 30, f)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Projects one polygon at a given longitude shift. Fewer than three vertices return Nothing,
    ''' because a polygon cannot be filled from them.
    ''' </summary>
    Private Function TitikDaratan(ByVal d As PetaGeo.Daratan, ByVal geser As Double, ByVal myTengah As Double) As PointF()
        If d.X.Length < 3 Then Return Nothing
        Dim pts(d.X.Length - 1) As PointF
        For i = 0 To d.X.Length - 1 : pts(i) = KePxM(d.X(i) + geser, d.Y(i), myTengah) : Next
        Return pts
    End Function
    ''' <summary>
    ''' Places the control point above the chord midpoint at 1.6 times a height of 35% of the chord,
    ''' with at least 14 px. For a 200 px chord that is 70 * 1.6 = 112 px up, and the curve itself
    ''' peaks about 56 px above the chord.
    ''' </summary>
    Private Shared Function TitikKontrol(ByVal awal As PointF, ByVal akhir As PointF) As PointF
        Dim panjang = Math.Sqrt((akhir.X - awal.X) ^ 2 + (akhir.Y - awal.Y) ^ 2)
        Dim tinggiBusur = Math.Max(14, panjang * 0.35)
        Return New PointF((awal.X + akhir.X) / 2, CSng((awal.Y + akhir.Y) / 2 - tinggiBusur * 1.6))
    End Function
    ''' <summary>
    ''' Quadratic Bezier at parameter t (0 = start, 1 = end).
    ''' </summary>
    Private Shared Function Bezier(ByVal awal As PointF, ByVal kontrol As PointF, ByVal akhir As PointF, ByVal t As Single) As PointF
        Dim m = 1 - t
        Return New PointF(m * m * awal.X + 2 * m * t * kontrol.X + t * t * akhir.X, m * m * awal.Y + 2 * m * t * kontrol.Y + t * t * akhir.Y)
    End Function

    ' --- Panel UI ---
    Private Shared Sub KotakBulat(ByVal g As Graphics, ByVal r As RectangleF, ByVal rad As Single, ByVal isi As Color, ByVal garis As Color)
        ' Rounded rectangle built from four quarter arcs of diameter 2 * rad, filled and then
        ' outlined.
        Using jalur As New GraphicsPath()
            Dim d = rad * 2
            jalur.AddArc(r.X, r.Y, d, d, 180, 90) : jalur.AddArc(r.Right - d, r.Y, d, d, 270, 90)
            jalur.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90) : jalur.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
            jalur.CloseFigure()
            Using br = New SolidBrush(isi) : g.FillPath(br, jalur) : End Using
            Using pn = New Pen(garis, 1) : g.DrawPath(pn, jalur) : End Using
        End Using
    End Sub

    ''' <summary>Ringkasan angka: (QSO, DiPeta, Kota, Rekor(jarak), CsRekor).</summary>
    Public Function Ringkasan() As String()
        ' A certain count with an estimated suffix reads like "12+3≈".
        Dim pasti = Items.Where(Function(i) Not i.Perkiraan).Count()
        Dim perkiraan = Items.Count - pasti
        ' Cities are counted after uppercasing, trimming and removing a leading "KOTA " word, so
        ' "Kota Bandung" and "BANDUNG" count once. Empty names are dropped.
        Dim kota = Items.Select(Function(i) Regex.Replace((If(i.Kota, "")).ToUpper(), "^KOTA\s+", "").Trim()).Where(Function(s) s <> "").Distinct().Count()
        Dim rekor = Items.OrderByDescending(Function(i) i.Km).FirstOrDefault()
        ' Distance uses id-ID grouping, so 12345 renders as "12.345". With no items, the record
        ' fields become "0" and an empty string.
        Return {Items.Count.ToString(), pasti.ToString() & If(perkiraan > 0, "+" & perkiraan & "≈", ""),
                kota.ToString(), If(rekor Is Nothing, "0", rekor.Km.ToString("#,0", Globalization.CultureInfo.GetCultureInfo("id-ID"))),
                If(rekor Is Nothing, "", rekor.Callsign)}
    End Function

    Private Sub GambarKepala(ByVal g As Graphics, ByVal lebar As Integer)
        Dim kotak As New RectangleF(10, 10, lebar - 20, 46)
        KotakBulat(g, kotak, 10, IsiPanel, GarisPanel)
        Using brJudul = New SolidBrush(System.Drawing.ColorTranslator.FromHtml("#fbbf24")), brInfo = New SolidBrush(System.Drawing.ColorTranslator.FromHtml("#60a5fa"))
            g.DrawString(Judul.ToUpper(), fJudul, brJudul, 22, 22)
            Dim lebarJudul = g.MeasureString(Judul.ToUpper(), fJudul).Width
            g.DrawString(InfoStasiun, fMono, brInfo, 34 + lebarJudul, 26)
        End Using
        ' Chip ringkasan di kanan
        Dim r = Ringkasan() : Dim lbl = {"QSO", "DI PETA", "KOTA", "ODX KM"}
        ' Chips are laid out right to left from the panel edge, so index 3 (the record distance,
        ' highlighted in gold) sits rightmost. Only the first four summary fields are shown.
        Dim x = kotak.Right - 10
        For i = 3 To 0 Step -1
            ' Each chip is at least 58 px wide, or the value's width plus 14.
            Dim lebarChip = Math.Max(58, g.MeasureString(r(i), fChip).Width + 14)
            x -= lebarChip : Dim t As New RectangleF(x, 16, lebarChip, 34)
            KotakBulat(g, t, 7, Color.FromArgb(13, 255, 255, 255), If(i = 3, Color.FromArgb(115, 251, 191, 36), GarisPanel))
            Dim sf As New StringFormat With {.Alignment = StringAlignment.Center}
            Using br1 = New SolidBrush(If(i = 3, System.Drawing.ColorTranslator.FromHtml("#fbbf24"), System.Drawing.ColorTranslator.FromHtml("#e2e8f0"))), br2 = New SolidBrush(System.Drawing.ColorTranslator.FromHtml("#64748b"))
                g.DrawString(r(i), fChip, br1, t.X + lebarChip / 2, 17, sf)
                g.DrawString(lbl(i), fChipKecil, br2, t.X + lebarChip / 2, 36, sf)
            End Using
            x -= 6
        Next
    End Sub

    Private Sub GambarLegenda(ByVal g As Graphics, ByVal lebar As Integer, ByVal tinggi As Integer)
        If BandLegenda.Count = 0 Then Return
        ' One row per band plus a final key row; the panel height is rows * 16 + 14 px.
        Dim baris = BandLegenda.Count + 1, lebarTanda As Single = 215, tinggiTanda As Single = baris * 16 + 14
        Dim kotak As New RectangleF(lebar - lebarTanda - 10, tinggi - tinggiTanda - 10, lebarTanda, tinggiTanda)
        KotakBulat(g, kotak, 10, IsiPanel, GarisPanel)
        Dim y = kotak.Y + 8.0!
        Using br = New SolidBrush(System.Drawing.ColorTranslator.FromHtml("#94a3b8")), br2 = New SolidBrush(System.Drawing.ColorTranslator.FromHtml("#64748b"))
            For Each s In BandLegenda
                Using sw = New SolidBrush(PetaGeo.WarnaBand(s)) : g.FillRectangle(sw, kotak.X + 10, y + 6, 14, 3) : End Using
                g.DrawString(s, fMonoKecil, br, kotak.X + 30, y)
                y += 16
            Next
            g.DrawString("● grid pasti   ◌ ≈ perkiraan", fMonoKecil, br2, kotak.X + 8, y + 2)
        End Using
    End Sub

    Private Sub GambarFeed(ByVal g As Graphics, ByVal lebar As Integer)
        ' Cleared first so a hidden feed (narrow view or no items) leaves no clickable rows
        ' behind.
        barisFeed.Clear()
        If lebar < 700 OrElse Items.Count = 0 Then Return
        ' Up to 12 of the most recent finished contacts, newest first. Items still animating stay
        ' out of the feed.
        Dim baru = Items.Where(Function(i) i.Selesai).OrderByDescending(Function(i) i.Waktu).Take(12).ToList()
        If baru.Count = 0 Then Return
        Dim lebarTanda As Single = 250, tinggiBaris As Single = 21, tinggiTanda As Single = baru.Count * tinggiBaris + 10
        Dim kotak As New RectangleF(lebar - lebarTanda - 10, 66, lebarTanda, tinggiTanda)
        KotakBulat(g, kotak, 10, IsiPanel, GarisPanel)
        Dim y = kotak.Y + 5.0!
        Using brCS = New SolidBrush(System.Drawing.ColorTranslator.FromHtml("#fbbf24")), brDim = New SolidBrush(System.Drawing.ColorTranslator.FromHtml("#64748b")), garis = New Pen(Color.FromArgb(16, 255, 255, 255))
            Dim kanan As New StringFormat With {.Alignment = StringAlignment.Far}
            For i = 0 To baru.Count - 1
                Dim it = baru(i) : g.DrawString(it.Callsign, fMono, brCS, kotak.X + 8, y + 3)
                Dim wCS = g.MeasureString(it.Callsign & " ", fMono).Width
                Using brWrn = New SolidBrush(it.Warna) : g.DrawString(it.Band, fMono, brWrn, kotak.X + 10 + wCS, y + 3) : End Using
                ' Jam is padded with zeros to six characters before slicing, so "1234" becomes
                ' "123400" and shows as 12:34.
                Dim jm = it.Jam.PadRight(6, "0"c)
                g.DrawString(jm.Substring(0, 2) & ":" & jm.Substring(2, 2) & " · " & it.Km.ToString("#,0", Globalization.CultureInfo.GetCultureInfo("id-ID")) & "km",
                             fMonoKecil, brDim, kotak.Right - 8, y + 4, kanan)
                ' Each row's full-width rectangle is registered so a click anywhere on it flies to
                ' that contact.
                barisFeed.Add(New KeyValuePair(Of RectangleF, QsoPeta)(New RectangleF(kotak.X, y, lebarTanda, tinggiBaris), it))
                If i < baru.Count - 1 Then g.DrawLine(garis, kotak.X + 8, y + 20, kotak.Right - 8, y + 20)
                y += tinggiBaris
            Next
        End Using
    End Sub

    Private Sub GambarPopup(ByVal g As Graphics, ByVal it As QsoPeta, ByVal lebar As Integer, ByVal tinggi As Integer)
        Dim sb As New StringBuilder()
        If it.Nama <> "" Then sb.AppendLine(it.Nama)
        sb.AppendLine(it.Band & " · " & it.Mode & If(it.Freq <> "", " · " & it.Freq, ""))
        Dim ts = it.Tanggal, jm = it.Jam.PadRight(6, "0"c)
        ' Tanggal is read as yyyyMMdd and reordered to dd/MM/yyyy. Any other length skips the date
        ' line.
        If ts.Length = 8 Then sb.AppendLine(ts.Substring(6, 2) & "/" & ts.Substring(4, 2) & "/" & ts.Substring(0, 4) & " " & jm.Substring(0, 2) & ":" & jm.Substring(2, 2) & " UTC")
        Dim lokasi = String.Join(", ", {it.Kota, it.Provinsi}.Where(Function(s) s <> ""))
        If lokasi <> "" Then sb.AppendLine(lokasi)
        sb.AppendLine(it.Km.ToString("#,0", Globalization.CultureInfo.GetCultureInfo("id-ID")) & " km · arah " & it.Arah & "°")
        sb.Append(If(it.Perkiraan, "≈ posisi perkiraan dari callsign", "Grid " & it.Grid))
        Dim teks = sb.ToString()
        Dim ukCall = g.MeasureString(it.Callsign, fJudul), ukTeks = g.MeasureString(teks, fMonoKecil)
        Dim lebarKotak = Math.Max(ukCall.Width, ukTeks.Width) + 20, tinggiKotak = ukCall.Height + ukTeks.Height + 14
        ' The box opens 14 px below-right of the point and is pulled back to stay 8 px inside the
        ' right and bottom edges.
        Dim x = Math.Min(it.Px.X + 14, lebar - lebarKotak - 8), yy = Math.Min(it.Px.Y + 14, tinggi - tinggiKotak - 8)
        KotakBulat(g, New RectangleF(x, yy, lebarKotak, tinggiKotak), 9, Color.FromArgb(245, 17, 26, 46), GarisPanel)
        ' Callsign lalu info
        Using brT = New SolidBrush(System.Drawing.ColorTranslator.FromHtml("#fbbf24")), brIsi = New SolidBrush(System.Drawing.ColorTranslator.FromHtml("#e2e8f0"))
            g.DrawString(it.Callsign, fJudul, brT, x + 9, yy + 6)
            g.DrawString(teks, fMonoKecil, brIsi, x + 10, yy + 8 + ukCall.Height)
        End Using
    End Sub
#End Region

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' The timer is stopped before disposal so no tick fires on a disposed control. The
            ' fonts are owned here and freed with it.
            timerAnim.Stop() : timerAnim.Dispose()
            fMono.Dispose() : fMonoKecil.Dispose() : fKota.Dispose() : fJudul.Dispose() : fChip.Dispose() : fChipKecil.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
