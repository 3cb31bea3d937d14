' Stand-in for DotSpatial.Projections: the projection objects and Reproject.ReprojectPoints that
' the handler reaches late-bound. The work is handed to the served package ProjNET. Projected
' systems are in metres; NAD 83 is taken as equal to WGS 84.
Imports ProjNet.CoordinateSystems
Imports ProjNet.CoordinateSystems.Transformations

Namespace DotSpatial.Projections

    ''' <summary>
    ''' One coordinate system, built from its well-known text.
    ''' </summary>
    Public Class ProjectionInfo
        Friend ReadOnly System As CoordinateSystem

        Friend Sub New(ByVal wkt As String)
            System = CType(New CoordinateSystemFactory().CreateFromWkt(wkt), CoordinateSystem)
        End Sub

        Friend Shared Function TransverseMercator(ByVal name As String, ByVal geog As String, ByVal lat0 As Double, ByVal lon0 As Double, ByVal k As Double, ByVal falseEasting As Double, ByVal falseNorthing As Double) As ProjectionInfo
            Return Projected(name, geog, "Transverse_Mercator", String.Format(Globalization.CultureInfo.InvariantCulture,
                "PARAMETER[""latitude_of_origin"",{0}],PARAMETER[""central_meridian"",{1}],PARAMETER[""scale_factor"",{2}],PARAMETER[""false_easting"",{3}],PARAMETER[""false_northing"",{4}]",
                lat0, lon0, k, falseEasting, falseNorthing))
        End Function

        Friend Shared Function Lambert(ByVal name As String, ByVal parallel1 As Double, ByVal parallel2 As Double, ByVal lat0 As Double, ByVal lon0 As Double, ByVal falseEasting As Double, ByVal falseNorthing As Double) As ProjectionInfo
            Return Projected(name, GeographicSystems.Nad83, "Lambert_Conformal_Conic_2SP", String.Format(Globalization.CultureInfo.InvariantCulture,
                "PARAMETER[""standard_parallel_1"",{0}],PARAMETER[""standard_parallel_2"",{1}],PARAMETER[""latitude_of_origin"",{2}],PARAMETER[""central_meridian"",{3}],PARAMETER[""false_easting"",{4}],PARAMETER[""false_northing"",{5}]",
                parallel1, parallel2, lat0, lon0, falseEasting, falseNorthing))
        End Function

        Private Shared Function Projected(ByVal name As String, ByVal geog As String, ByVal projection As String, ByVal parameters As String) As ProjectionInfo
            Return New ProjectionInfo(String.Format("PROJCS[""{0}"",{1},PROJECTION[""{2}""],{3},UNIT[""metre"",1]]", name, geog, projection, parameters))
        End Function
    End Class

    Public Class GeographicSystems
        Friend Const Wgs84 As String = "GEOGCS[""WGS 84"",DATUM[""WGS_1984"",SPHEROID[""WGS 84"",6378137,298.257223563],TOWGS84[0,0,0,0,0,0,0]],PRIMEM[""Greenwich"",0],UNIT[""degree"",0.0174532925199433]]"
        Friend Const Nad83 As String = "GEOGCS[""NAD83"",DATUM[""North_American_Datum_1983"",SPHEROID[""GRS 1980"",6378137,298.257222101],TOWGS84[0,0,0,0,0,0,0]],PRIMEM[""Greenwich"",0],UNIT[""degree"",0.0174532925199433]]"
        Friend Const Nad27 As String = "GEOGCS[""NAD27"",DATUM[""North_American_Datum_1927"",SPHEROID[""Clarke 1866"",6378206.4,294.978698213898],TOWGS84[-8,160,176,0,0,0,0]],PRIMEM[""Greenwich"",0],UNIT[""degree"",0.0174532925199433]]"

        Public ReadOnly Property World As New WorldSystems
    End Class

    Public Class WorldSystems
        Public ReadOnly Property WGS1984 As New ProjectionInfo(GeographicSystems.Wgs84)
    End Class

    Public Class ProjectedSystems
        Public ReadOnly Property StatePlaneNad1983 As New StatePlaneNad1983
        Public ReadOnly Property StatePlaneNad1927 As New StatePlaneNad1927
    End Class

    ''' <summary>
    ''' Only seven zones are defined here, while DotSpatial's StatePlaneNad1983 has one for every
    ''' state plane zone; the handler reaches these late-bound, so asking for a zone not listed
    ''' fails only at run time.
    ''' </summary>
    Public Class StatePlaneNad1983
        Public ReadOnly Property NAD1983StatePlaneDelawareFIPS0700 As ProjectionInfo = ProjectionInfo.TransverseMercator("NAD83 / Delaware", GeographicSystems.Nad83, 38, -75.416666666666667, 0.999995, 200000, 0)
        Public ReadOnly Property NAD1983StatePlaneMarylandFIPS1900 As ProjectionInfo = ProjectionInfo.Lambert("NAD83 / Maryland", 39.45, 38.3, 37.666666666666667, -77, 400000, 0)
        Public ReadOnly Property NAD1983StatePlaneNewJerseyFIPS2900 As ProjectionInfo = ProjectionInfo.TransverseMercator("NAD83 / New Jersey", GeographicSystems.Nad83, 38.833333333333333, -74.5, 0.9999, 150000, 0)
        Public ReadOnly Property NAD1983StatePlanePennsylvaniaNorthFIPS3701 As ProjectionInfo = ProjectionInfo.Lambert("NAD83 / Pennsylvania North", 41.95, 40.883333333333333, 40.166666666666667, -77.75, 600000, 0)
        Public ReadOnly Property NAD1983StatePlanePennsylvaniaSouthFIPS3702 As ProjectionInfo = ProjectionInfo.Lambert("NAD83 / Pennsylvania South", 40.966666666666667, 39.933333333333333, 39.333333333333333, -77.75, 600000, 0)
        Public ReadOnly Property NAD1983StatePlaneVirginiaNorthFIPS4501 As ProjectionInfo = ProjectionInfo.Lambert("NAD83 / Virginia North", 39.2, 38.033333333333333, 37.666666666666667, -78.5, 3500000, 2000000)
        Public ReadOnly Property NAD1983StatePlaneVirginiaSouthFIPS4502 As ProjectionInfo = ProjectionInfo.Lambert("NAD83 / Virginia South", 37.966666666666667, 36.766666666666667, 36.333333333333333, -78.5, 3500000, 1000000)
    End Class

    ''' <summary>
    ''' Delaware is the only NAD 27 zone here, unlike DotSpatial's StatePlaneNad1927, which covers
    ''' every state plane zone.
    ''' </summary>
    Public Class StatePlaneNad1927
        ' 500000 US survey feet of false easting, in metres.
        Public ReadOnly Property NAD1927StatePlaneDelawareFIPS0700 As ProjectionInfo = ProjectionInfo.TransverseMercator("NAD27 / Delaware", GeographicSystems.Nad27, 38, -75.416666666666667, 0.999995, 152400.30480061, 0)
    End Class

    Public Class Reproject
        ''' <summary>
        ''' Converts numPoints x,y pairs of xy, from startIndex on, in place. Geographic values are
        ''' longitude, latitude in degrees. z is left as it is.
        ''' </summary>
        Public Shared Sub ReprojectPoints(ByVal xy() As Double, ByVal z() As Double, ByVal source As ProjectionInfo, ByVal dest As ProjectionInfo, ByVal startIndex As Integer, ByVal numPoints As Integer)
            Dim transform As ICoordinateTransformation = New CoordinateTransformationFactory().CreateFromCoordinateSystems(source.System, dest.System)
            For i As Integer = startIndex To startIndex + numPoints - 1
                Dim point() As Double = transform.MathTransform.Transform(New Double() {xy(2 * i), xy(2 * i + 1)})
                xy(2 * i) = point(0)
                xy(2 * i + 1) = point(1)
            Next
        End Sub
    End Class

End Namespace
