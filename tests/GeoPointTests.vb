Imports Xunit

''' <summary>
''' Each test builds a GeoPoint from one datum's input and checks the values it fills in for the
''' other datums against independently computed figures.
''' </summary>
Public Class GeoPointTests

    ' Grid figures of WGS84 latitude 37.97, longitude 23.7, height 100, found with PROJ's cs2cs
    ' (tmerc lon_0=24 k=0.9996 x_0=500000 on GRS80, towgs84=-199.723,74.03,246.018).
    Private Const GridX As Double = 473501.113
    Private Const GridY As Double = 4202241.35

    <Fact>
    Public Sub ForwardChainReachesTheGridFromEveryWGS84AndXYZDatum()
        Dim p As New GeoPoint("WGS84_LF", 23.7, 37.97, 100, 0)
        Assert.Equal(GridX, p.EGSA87.XYH.X, 0.01)
        Assert.Equal(GridY, p.EGSA87.XYH.Y, 0.01)

        ' Feeding back the first point's geocentric XYZ, in WGS84 and in EGSA87, must give the
        ' same latitude, longitude and grid, so the XYZ entry paths agree with the
        ' latitude/longitude path.
        For Each q In {New GeoPoint("WGS84_XYZ", p.WGS84.XYZ.X, p.WGS84.XYZ.Y, p.WGS84.XYZ.Z, 0),
                       New GeoPoint("EGSA87_XYZ", p.EGSA87.XYZ.X, p.EGSA87.XYZ.Y, p.EGSA87.XYZ.Z, 0)}
            Assert.Equal(37.97, q.WGS84.fl.f, 0.000001)
            Assert.Equal(23.7, q.WGS84.fl.l, 0.000001)
            Assert.Equal(GridX, q.EGSA87.XYH.X, 0.01)
            Assert.Equal(GridY, q.EGSA87.XYH.Y, 0.01)
        Next
    End Sub

    <Fact>
    Public Sub InversePathReturnsTheLatitudeAndLongitudeThatMadeTheGrid()
        ' H 99.358 less N 30 is the EGSA87 ellipsoidal height that WGS84 height 100 has here.
        Dim p As New GeoPoint("EGSA87_XYH", GridX, GridY, 99.358, 30)
        Assert.Equal(37.97, p.WGS84.fl.f, 0.000001)
        Assert.Equal(23.7, p.WGS84.fl.l, 0.000001)
        Assert.Equal(100, p.WGS84.fl.h, 0.001)
    End Sub

    <Fact>
    Public Sub NorthingBeyondThePoleIsRejected()
        ' A northing of 10,200,000 m lies past the pole on this grid, so the constructor must
        ' throw rather than return a point.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New GeoPoint("EGSA87_XYH", 500000, 10200000, 0, 0))
    End Sub

    <Fact>
    Public Sub UnknownDatumLeavesTheCoordinatesZero()
        ' A datum name the constructor does not recognise raises nothing; every output is simply
        ' left at zero.
        Dim p As New GeoPoint("ED50", 23.7, 37.97, 100, 0)
        Assert.Equal(0, p.WGS84.fl.f)
        Assert.Equal(0, p.WGS84.XYZ.X)
        Assert.Equal(0, p.EGSA87.XYH.X)
        Assert.Equal(0, p.EGSA87.XYH.Y)
    End Sub

End Class
