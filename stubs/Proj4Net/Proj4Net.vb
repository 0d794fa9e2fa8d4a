' Stand-in for the Proj4Net library (Proj4Net.Core is built for net10 only): just the members that
' Proyeccion.vb calls for the EPSG codes that its own formulas do not cover. CreateFromName knows
' the projected systems that reach it (ETRS89 and REGCAN95 UTM zones 27N and 28N, from own WKT) and
' hands the projection work on to ProjNET 2.1.0. Any other code gives Nothing.
Imports ProjNet.CoordinateSystems
Imports ProjNet.CoordinateSystems.Transformations

Namespace Proj4Net

   Public Class ProjCoordinate
      Public Property X As Double
      Public Property Y As Double
   End Class

   Public Class CoordinateReferenceSystemFactory

      ' {0} datum, {1} UTM zone, {2} central meridian.
      Const UtmWkt = "PROJCS[""{0} / UTM zone {1}N"",GEOGCS[""{0}"",DATUM[""{0}"",SPHEROID[""GRS80"",6378137,298.257222101]]," &
         "PRIMEM[""Greenwich"",0],UNIT[""degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""]," &
         "PARAMETER[""latitude_of_origin"",0],PARAMETER[""central_meridian"",{2}],PARAMETER[""scale_factor"",0.9996]," &
         "PARAMETER[""false_easting"",500000],PARAMETER[""false_northing"",0],UNIT[""metre"",1]]"

      ''' <summary>Name is "epsg:CODE" (any case).</summary>
      Public Function CreateFromName(name As String) As CoordinateReferenceSystem
         Dim code As Integer
         If Not name.ToLowerInvariant().StartsWith("epsg:") OrElse Not Integer.TryParse(name.Substring(5), code) Then Return Nothing
         Dim datum As String, zone As Integer
         Select Case code
            Case 25827, 25828
               datum = "ETRS89" : zone = code - 25800
            Case 4082, 4083
               datum = "REGCAN95" : zone = code - 4055
            Case Else
               Return Nothing
         End Select
         Dim wkt = String.Format(Globalization.CultureInfo.InvariantCulture, UtmWkt, datum, zone, 6 * zone - 183)
         Return New CoordinateReferenceSystem(CType(New CoordinateSystemFactory().CreateFromWkt(wkt), ProjectedCoordinateSystem))
      End Function
   End Class

   Public Class CoordinateReferenceSystem
      Public ReadOnly Property Datum As Datum.Datum
      Public ReadOnly Property Projection As Projection

      Friend Sub New(pcs As ProjectedCoordinateSystem)
         Datum = New Datum.Datum(New Datum.Ellipsoid(pcs.HorizontalDatum.Ellipsoid.Name))
         Projection = New Projection(New CoordinateTransformationFactory().CreateFromCoordinateSystems(pcs.GeographicCoordinateSystem, pcs).MathTransform)
      End Sub
   End Class

   ''' <summary>The map projection alone: geographic coordinates on the system's own datum to grid metres and back.</summary>
   Public Class Projection
      Private ReadOnly fwd, inv As MathTransform

      Friend Sub New(t As MathTransform)
         fwd = t
         inv = t.Inverse()
      End Sub

      ''' <summary>Src holds longitude and latitude in degrees; dst gets the grid X and Y in metres.</summary>
      Public Function Project(src As ProjCoordinate, dst As ProjCoordinate) As ProjCoordinate
         Dim r = fwd.Transform(New Double() {src.X, src.Y})
         dst.X = r(0) : dst.Y = r(1)
         Return dst
      End Function

      ''' <summary>Src holds grid X and Y in metres; dst gets longitude and latitude in radians.</summary>
      Public Function InverseProjectRadians(src As ProjCoordinate, dst As ProjCoordinate) As ProjCoordinate
         Dim r = inv.Transform(New Double() {src.X, src.Y})
         dst.X = r(0) * Math.PI / 180 : dst.Y = r(1) * Math.PI / 180
         Return dst
      End Function
   End Class

End Namespace

Namespace Proj4Net.Datum

   Public Class Datum
      Public ReadOnly Property Ellipsoid As Ellipsoid
      Friend Sub New(e As Ellipsoid)
         Ellipsoid = e
      End Sub
   End Class

   Public Class Ellipsoid
      ''' <summary>Short name such as "GRS80".</summary>
      Public ReadOnly Property ShortName As String
      Friend Sub New(name As String)
         ShortName = name
      End Sub
   End Class

End Namespace
