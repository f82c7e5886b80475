''' <summary>
''' Tests for map geodata and coordinate lookup. Land shapes from AmbilDaratan and AmbilDunia are
''' checked by whether a shape's bounding box holds a known city. Maidenhead grid squares and call
''' prefixes are converted to latitude and longitude.
''' </summary>
Public Class PetaGeoTests
    ''' <summary>
    ''' Longitude is compared directly with MinX and MaxX, but latitude is first projected with Merc
    ''' because the box Y bounds are in Mercator units.
    ''' </summary>
    Private Shared Function Memuat(daftar As IEnumerable(Of PetaGeo.Daratan), kelas As Integer, lon As Double, lat As Double) As Boolean
        Dim y = PetaGeo.Merc(lat)
        Return daftar.Any(Function(d) d.Kelas = kelas AndAlso d.MinX <= lon AndAlso lon <= d.MaxX AndAlso d.MinY <= y AndAlso y <= d.MaxY)
    End Function

    <Fact>
    Public Sub DataPantaiDanDuniaTerbaca()
        Dim rinci = PetaGeo.AmbilDaratan()
        Assert.True(Memuat(rinci, 1, 106.82, -6.2))       ' Jakarta, Jawa
        Assert.True(Memuat(rinci, 2, 133.87, -23.7))      ' Alice Springs, Australia
        ' Alice Springs lies in a class 2 shape but not in any class 1 shape, so the class
        ' separates the two sets.
        Assert.False(Memuat(rinci, 1, 133.87, -23.7))
        Dim dunia = PetaGeo.AmbilDunia()
        Assert.True(dunia.Count > 50)
        Assert.True(Memuat(dunia, 0, 2.35, 48.85))        ' Paris
    End Sub

    <Fact>
    Public Sub GridDanPrefixKeKoordinat()
        Dim lat, lon As Double
        ' Lowercase input is accepted and the result is the centre of the subsquare. For OI33js:
        ' lon = -180+14·20+3·2+9·(5/60)+2.5/60 ≈ 106.79, and lat = -90+8·10+3+18·(2.5/60)+1.25/60
        ' ≈ -6.23.
        Assert.True(PetaGeo.GridKeLL("oi33js", lat, lon))
        Assert.Equal(106.79, Math.Round(lon, 2))
        Assert.Equal(-6.23, Math.Round(lat, 2))
        ' A five-character locator is rejected.
        Assert.False(PetaGeo.GridKeLL("OI33J", lat, lon))
        Assert.True(PetaGeo.PrefixKeLL("YB1ABC/9", lat, lon))
        Assert.Equal({-8.6, 116.1}, {lat, lon})
        Assert.True(PetaGeo.PrefixKeLL("9M6XX", lat, lon))
        Assert.Equal(116.5, lon)
        ' A prefix that is not in the table returns False.
        Assert.False(PetaGeo.PrefixKeLL("Q1XYZ", lat, lon))
    End Sub
End Class
