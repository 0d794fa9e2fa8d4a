' Converts points and shapes between geographic coordinates and a plane projection chosen by a
' numeric code, with datum shifts between ED50 and the WGS84/ETRS89 family. PreDefinidas
' configures the instance: it sets the datum name and either fills a parameter array for
' SetProjection, which turns axes in meters and angles in degrees into kilometer and radian
' constants held in fields, or builds a Proj4Net system and sets PTYP to 666. Cartesianas applies
' the datum shift and then LocalCartesianas projects. Geograficas inverts per projection, refines
' the result with one linear step built on LocalCartesianas, and applies the datum shift last. The
' shape methods, ErrorEscala and TransHelmert are built on these two directions, and because most
' working values live in shared fields, calls on one instance must not overlap.
Imports CatObjects
Imports Proj4Net

Public Class Proyeccion

   ''' <summary>
   ''' Proj4Net reference system created by PreDefinidas for EPSG codes outside its fixed list; the
   ''' conversions use it only when PTYP is 666, and it is set back to Nothing when the ellipsoid
   ''' name is not one of the four supported ones.
   ''' </summary>
   Dim Prj As CoordinateReferenceSystem
   Const ZERO = 0.0#
   Const HALFPI = 1.5707963267949
   Const PI = 3.14159265358979
   ''' <summary>
   ''' Degrees-to-radians factor: every angle read from DARRAY or from a Point is multiplied by it,
   ''' and Geograficas divides by it to return degrees.
   ''' </summary>
   Const DGR = 0.017453292519943278
   Const HALF = 0.5
   Const ONE = 1.0#
   Const TWO = 2.0#
   Const THREE = 3.0#
   Const FOUR = 4.0#
   Const FIVE = 5.0#
   Const SIX = 6.0#
   Const SEVEN = 7.0#
   Const EIGHT = 8.0#
   Const NINE = 9.0#
   Const TEN = 10.0#

   ''' <summary>
   ''' Code last passed to PreDefinidas, stored before any validation, so it holds the code even
   ''' when setup fails.
   ''' </summary>
   Public Identif As Integer
   ''' <summary>
   ''' Datum name of this projection; Cartesianas and Geograficas compare it with the caller's name
   ''' to choose a datum shift, so spelling must match the literals used there exactly.
   ''' </summary>
   Public Elipsoide As String
   ''' <summary>
   ''' E is the eccentricity and ES its square, 1 - (b/a)^2, both zero for a sphere; E0 to E3 are
   ''' coefficients handed to FNML, and ESP is ES/(1-ES), set only for the ellipsoidal transverse
   ''' Mercator branch.
   ''' </summary>
   Dim E As Double
   Dim E0 As Double
   Dim E1 As Double
   Dim E2 As Double
   Dim E3 As Double
   Dim ES As Double
   Dim ESP As Double
   ''' <summary>
   ''' Semi-axes in kilometers: SetProjection divides the meter values by 1000, and PreDefinidas
   ''' writes kilometers directly for unprojected codes.
   ''' </summary>
   Dim a As Double
   Dim b As Double
   Dim C As Double
   ''' <summary>
   ''' 1 selects the spherical transverse Mercator formulas, 0 the ellipsoidal series; set by
   ''' SetProjection for types 1 and 6 only.
   ''' </summary>
   Dim Ind As Integer
   ''' <summary>
   ''' NS is the cone constant of types 2, 3 and 8: it multiplies the longitude difference to give
   ''' the polar angle THETA and divides it back in the inverse; RH0 is the radius to the origin
   ''' latitude in kilometers.
   ''' </summary>
   Dim NS As Double
   Dim AL As Double
   Dim BL As Double
   Dim EL As Double
   Dim RH0 As Double
   Dim M1 As Double
   Dim ML0 As Double
   Dim MS As Double
   Dim KS0 As Double
   Dim SINGAM As Double
   Dim COSGAM As Double
   Dim COSALF As Double
   Dim SINALF As Double
   Dim SINPH0 As Double
   Dim COSPH0 As Double
   ''' <summary>
   ''' Per-type tolerances set by SetProjection: epsln guards degenerate inputs such as poles or
   ''' equal parallels, Tol selects equator or sphere shortcuts.
   ''' </summary>
   Dim Tol As Double
   Dim epsln As Double
   Dim nit As Integer
   Dim LAT0 As Double
   Dim lat1 As Double
   Dim Lat2 As Double
   ''' <summary>
   ''' Scratch values shared by SetProjection, LocalCartesianas and Geograficas; several of them (C,
   ''' f, AL) also hold setup constants for particular types, so they are only meaningful for the
   ''' current PTYP.
   ''' </summary>
   Dim sinphi As Double
   Dim con As Double
   Dim cosphi As Double
   Dim ms1 As Double
   Dim qs1 As Double
   Dim ms2 As Double
   Dim qs2 As Double
   Dim qs0 As Double
   Dim ts0 As Double
   Dim ts1 As Double
   Dim ts2 As Double
   Dim dcom As Double
   Dim d As Double
   Dim dlon As Double
   Dim LON0 As Double
   Dim lon1 As Double
   Dim lon2 As Double
   Dim h As Double
   Dim L As Double
   Dim f As Double
   Dim G As Double
   Dim j As Double
   Dim P As Double
   Dim Gamma As Double
   Dim alpha As Double
   Dim ml1 As Double
   Dim ml2 As Double
   Dim gl As Double
   Dim X As Double
   Dim Y As Double
   Dim RH As Double
   Dim THETA As Double
   Dim qs As Double
   Dim ts As Double
   Dim RESULT As Double
   Dim phi As Double
   Dim tanphi As Double
   Dim cs As Double
   Dim T As Double
   Dim N As Double
   Dim R As Double
   Dim dS As Double
   Dim tempcon As Double
   Dim vs As Double
   Dim us As Double
   Dim Q As Double
   Dim s As Double
   Dim vl As Double
   Dim ul As Double
   Dim lon As Double
   Dim ml As Double
   ''' <summary>
   ''' Selects the branch in every conversion: -1 geographic ED50, -2 geographic WGS84 family, 1 and
   ''' 6 transverse Mercator, 2 to 5, 7 and 8 other formulas, 666 Proj4Net; 0 or any other value
   ''' performs no projection.
   ''' </summary>
   Dim PTYP As Integer
   ''' <summary>
   ''' False easting and northing in meters, added after the kilometer result is scaled by 1000 and
   ''' removed before the inverse formulas.
   ''' </summary>
   Dim Xoffset As Double
   Dim Yoffset As Double
   ''' <summary>
   ''' Error code left by a failed forward conversion (402, 501, 901, 2001); it is also passed to
   ''' the FNPHI and PHI4 calls of the inverse and checked after them.
   ''' </summary>
   Dim ECODE As Integer

   ''' <summary>
   ''' Precomputes the constants of projection nPtyp from DARRAY, whose index 0 is unused: elements
   ''' 1 and 2 are the semi-axes in meters and the meaning of the rest depends on the type. Returns
   ''' 0 on success or for an unknown type, 301 or 401 for parallels symmetric about the equator,
   ''' 2002 for a degenerate oblique setup or any runtime error. Fields from an earlier setup are
   ''' not cleared, so only those of the chosen type are valid.
   ''' </summary>
   Private Function SetProjection(nPtyp As Integer, nXoffset As Double, nYoffset As Double, _
      DARRAY As Double()) As Integer
      On Error GoTo ErrorHandler
      Dim iErr As Integer = 0

      PTYP = nPtyp
      Xoffset = nXoffset
      Yoffset = nYoffset
      ' Axes arrive in meters and are kept in kilometers; LocalCartesianas multiplies its results
      ' by 1000 and the inverse cases divide their inputs by 1000.
      a = DARRAY(1) / 1000
      b = DARRAY(2) / 1000

      ' Equal axes mean a sphere, so the eccentricity is set to zero rather than computed. For
      ' WGS84, 6378.137 and 6356.752314245 give ES about 0.0066944 and E about 0.0818.
      If a = b Then
         E = 0.0#
         ES = 0.0#
      Else
         ES = 1.0# - ((b / a) ^ 2)
         E = Math.Sqrt(ES)
      End If

      Select Case PTYP
         ' Equal-area conic on two standard parallels: DARRAY(3) and (4) are the parallels, (5)
         ' the central meridian, and the origin latitude is fixed at the equator.
         Case 2 ' See Snyder P 107 - 110
            Tol = 1.0E-07
            epsln = 0.0000000001
            nit = 6
            lat1 = DGR * DARRAY(3)
            Lat2 = DGR * DARRAY(4)
            ' Parallels symmetric about the equator are rejected with 301 before NS, which later
            ' serves as a divisor, is formed.
            If Math.Abs(lat1 + Lat2) < epsln Then
               Return 301
            End If
            LON0 = DGR * DARRAY(5)
            LAT0 = 0.0#
            sinphi = Math.Sin(lat1)
            ' con keeps sin(lat1) for the single-parallel fallback below, since sinphi is
            ' overwritten by the next steps.
            con = sinphi
            cosphi = Math.Cos(lat1)
            ms1 = FNMS(E, sinphi, cosphi)
            qs1 = FNQS(E, sinphi, cosphi)
            sinphi = Math.Sin(Lat2)
            cosphi = Math.Cos(Lat2)
            ms2 = FNMS(E, sinphi, cosphi)
            qs2 = FNQS(E, sinphi, cosphi)
            sinphi = Math.Sin(LAT0)
            cosphi = Math.Cos(LAT0)
            qs0 = FNQS(E, sinphi, cosphi)
            ' With one standard parallel the two-parallel ratio would be 0/0, so the cone constant
            ' falls back to sin(lat1).
            If Math.Abs(lat1 - Lat2) < epsln Then
               NS = con
            Else
               NS = (ms1 * ms1 - ms2 * ms2) / (qs2 - qs1)
            End If
            ' C and RH0 are kept for both directions; RH0 is in kilometers because a is.
            C = ms1 * ms1 + NS * qs1
            RH0 = a * Math.Sqrt(C - NS * qs0) / NS

         ' Conformal conic with the same DARRAY layout as type 2: the cone constant is the ratio
         ' of the logs of the ms and ts values at the two parallels, and f scales the radius in
         ' both directions.
         Case 3 ' See Snyder  P 107 - 110
            Tol = 0.0000001
            epsln = 0.0000000001
            nit = 6
            lat1 = DGR * DARRAY(3)
            Lat2 = DGR * DARRAY(4)
            If Math.Abs(lat1 + Lat2) < epsln Then
               Return 401
            End If
            LON0 = DGR * DARRAY(5)
            LAT0 = 0.0#
            sinphi = Math.Sin(lat1)
            con = sinphi
            cosphi = Math.Cos(lat1)
            ms1 = FNMS(E, sinphi, cosphi)
            ts1 = FNTS(E, lat1, sinphi)
            sinphi = Math.Sin(Lat2)
            cosphi = Math.Cos(Lat2)
            ms2 = FNMS(E, sinphi, cosphi)
            ts2 = FNTS(E, Lat2, sinphi)
            sinphi = Math.Sin(LAT0)
            ts0 = FNTS(E, LAT0, sinphi)
            If Math.Abs(lat1 - Lat2) < epsln Then
               NS = con
            Else
               NS = Math.Log(ms1 / ms2) / Math.Log(ts1 / ts2)
            End If
            f = ms1 / (NS * (ts1 ^ NS))
            RH0 = a * f * (ts0 ^ NS)

         ' Mercator: DARRAY(3) is the central meridian and (4) the latitude of true scale; M1 is
         ' cos(lat1)/sqrt(1 - ES·sin²lat1), which is 1 when lat1 is 0.
         Case 4 ' See Pearson unnumbered page between 263 and 264
            Tol = 0.0000001
            epsln = 0.0000000001
            nit = 6
            LON0 = DGR * DARRAY(3)
            lat1 = DGR * DARRAY(4)
            M1 = Math.Cos(lat1) / (Math.Sqrt(1.0# - ES * ((Math.Sin(lat1)) ^ 2)))

         ' Polyconic about the meridian in DARRAY(3) with its origin on the equator; ML0 is kept
         ' in units of a here, and both directions of type 5 multiply or divide by a themselves.
         Case 5
            Tol = 0.0000001
            epsln = 0.0000000001
            nit = 6
            If a = b Then
               E0 = 1.0#
               E1 = 0.0#
               E2 = 0.0#
               E3 = 0.0#
            Else
               E0 = FNE0(ES)
               E1 = FNE1(ES)
               E2 = FNE2(ES)
               E3 = FNE3(ES)
            End If
            LON0 = DGR * DARRAY(3)
            LAT0 = 0.0#
            ML0 = FNML(E0, E1, E2, E3, LAT0)

         ' Transverse Mercator: DARRAY(3) is the central meridian and (4) the scale factor; unlike
         ' type 5, ML0 is multiplied by a and so is in kilometers.
         Case 1, 6
            Tol = 1.0E-05
            epsln = 0.0000000001
            nit = 6
            If a = b Then
               E0 = 1.0#
               E1 = 0.0#
               E2 = 0.0#
               E3 = 0.0#
            Else
               E0 = FNE0(ES)
               E1 = FNE1(ES)
               E2 = FNE2(ES)
               E3 = FNE3(ES)
            End If

            LON0 = DGR * DARRAY(3) 'Central  meridian
            KS0 = DARRAY(4)
            LAT0 = 0.0#
            ML0 = a * FNML(E0, E1, E2, E3, LAT0)
            Ind = 1

            ' Eccentricity below 1e-5 counts as a sphere. For WGS84, E is about 0.0818, so Ind
            ' becomes 0 and ESP is about 0.006740.
            If E >= Tol Then
               Ind = 0
               ESP = ES / (1.0# - ES)
            End If

         ' Oblique Mercator defined by two points: DARRAY(3) is the scale at the origin, (4) the
         ' origin latitude, (6) and (7) latitude and longitude of the first point, (8) and (9) of
         ' the second. Gamma and alpha fix the orientation of the central line and are kept as
         ' sines and cosines for the conversions.
         Case 7 ' See Pearson P 293 - 296
            Tol = 0.0000001
            epsln = 0.0000000001
            nit = 6

            KS0 = DARRAY(3) 'Scale factor at natural origin
            LAT0 = DGR * DARRAY(4) 'Latitude of origin
            SINPH0 = Math.Sin(LAT0)
            COSPH0 = Math.Cos(LAT0)
            con = 1.0# - ES * SINPH0 * SINPH0
            dcom = (1.0# - ES)
            dcom = Math.Sqrt(dcom)
            BL = (1.0# + ES * (COSPH0 ^ 4) / (1.0# - ES))   'Constant B
            BL = Math.Sqrt(BL)
            AL = a * BL * KS0 * dcom / con
            ts0 = FNTS(E, LAT0, SINPH0)
            con = Math.Sqrt(con)
            d = BL * dcom / (COSPH0 * con)
            ' The root term carries the sign of LAT0, so a southern origin subtracts it from d.
            f = d + Math.Sign(LAT0) * Math.Abs(Math.Sqrt(DBLMAX(d * d - 1.0, 0.0#)))
            EL = f * (ts0 ^ BL)

            lat1 = DGR * DARRAY(6)
            lon1 = DGR * DARRAY(7)
            Lat2 = DGR * DARRAY(8)
            lon2 = DGR * DARRAY(9)

            sinphi = Math.Sin(lat1)
            ts1 = FNTS(E, lat1, sinphi)
            sinphi = Math.Sin(Lat2)
            ts2 = FNTS(E, Lat2, sinphi)
            h = (ts1 ^ BL)
            L = (ts2 ^ BL)
            f = EL / h
            G = 0.5 * (f - (1.0# / f))
            j = (EL * EL - L * h) / (EL * EL + L * h)
            P = (L - h) / (L + h)
            ' If the two points straddle the ±180° meridian, lon2 is moved by a full turn so the
            ' difference is taken the short way: lon1 = -170° and lon2 = 170° give -340°, lon2
            ' becomes -190° and the difference 20°.
            dlon = lon1 - lon2
            If dlon < (-PI) Then
               lon2 = lon2 - (2.0# * PI)
            End If
            If dlon > PI Then
               lon2 = lon2 + (2.0# * PI)
            End If
            dlon = lon1 - lon2
            ' The central meridian is derived from the two points rather than read from DARRAY.
            LON0 = 0.5 * (lon1 + lon2) - Math.Atan(j * Math.Tan(0.5 * BL * (dlon)) _
                   / P) / BL
            dlon = FNADJL(lon1 - LON0)
            Gamma = Math.Atan(Math.Sin(BL * dlon) / G)
            alpha = FNASIN(d * Math.Sin(Gamma))

            ' These checks run after the constants are computed, so on 2002 the fields hold values
            ' from a rejected setup; equal latitudes, a point on the equator or at a pole, and a
            ' polar origin are refused.
            If Math.Abs(lat1 - Lat2) <= epsln Then
               Return 2002
            End If

            con = Math.Abs(lat1)
            If (con <= epsln Or Math.Abs(con - HALFPI) <= epsln) Then
               Return 2002
            End If
            If Math.Abs(Math.Abs(LAT0) - HALFPI) <= epsln Then
               Return 2002
            End If
            SINGAM = Math.Sin(Gamma)
            COSGAM = Math.Cos(Gamma)
            SINALF = Math.Sin(alpha)
            COSALF = Math.Cos(alpha)

         ' Conic with evenly spaced parallels, same DARRAY layout as type 2: NS is the difference
         ' of ms values over the difference of meridian distances, and gl is the distance term
         ' from which the radius is measured.
         Case 8
            Tol = 0.0000001
            epsln = 0.0000000001
            nit = 6
            If a = b Then
               E0 = 1.0#
               E1 = 0.0#
               E2 = 0.0#
               E3 = 0.0#
            Else
               E0 = FNE0(ES)
               E1 = FNE1(ES)
               E2 = FNE2(ES)
               E3 = FNE3(ES)
            End If

            lat1 = DGR * DARRAY(3)
            Lat2 = DGR * DARRAY(4)
            If Math.Abs(lat1 + Lat2) < epsln Then
               Return 401
            End If
            LON0 = DGR * DARRAY(5)
            LAT0 = 0.0#
            sinphi = Math.Sin(lat1)
            con = sinphi
            cosphi = Math.Cos(lat1)
            ms1 = FNMS(E, sinphi, cosphi)
            ml1 = FNML(E0, E1, E2, E3, lat1)

            sinphi = Math.Sin(Lat2)
            cosphi = Math.Cos(Lat2)
            ms2 = FNMS(E, sinphi, cosphi)
            ml2 = FNML(E0, E1, E2, E3, Lat2)

            ' With one parallel NS uses sinphi, which at this point holds sin(Lat2), equal to
            ' sin(lat1) within epsln.
            If Math.Abs(lat1 - Lat2) < epsln Then
               NS = sinphi
            Else
               NS = (ms1 - ms2) / (ml2 - ml1)
            End If

            gl = ml1 + ms1 / NS
            ML0 = FNML(E0, E1, E2, E3, LAT0)
            RH0 = a * (gl - ML0)

         ' An unknown type leaves every constant as it was and returns 0.
         Case Else

      End Select
      Return iErr

' Any runtime error, such as an index beyond the end of DARRAY, is reported through ShowError and
' gives 2002.
ErrorHandler:
      ShowError("Proyeccion.SetProjection")
      Return 2002
   End Function

   ''' <summary>
   ''' Projects a geographic point in degrees (X longitude, Y latitude) given on datum
   ''' ElipsoideOrigen into this projection's map coordinates in meters. A shift is chosen only when
   ''' the names differ: a WGS84-family source with an ED50 target goes to ED50, an ED50 source with
   ''' a WGS84-family target comes from ED50, ETRS89 and WGS84 are treated as one datum, and
   ''' unrecognized names get no shift.
   ''' </summary>
   Public Function Cartesianas(Geograficas As Point, ElipsoideOrigen As String) As Point

      Dim DatumOrigenWGS84 As Boolean = False
      Dim DatumOrigenED50 As Boolean = False
      Dim pDgeo As Point

      If ElipsoideOrigen <> Elipsoide Then
         If Elipsoide = "ED50" And _
         (ElipsoideOrigen = "ETRS89" Or ElipsoideOrigen = "WGS84" Or ElipsoideOrigen = "WGS84-2009") Then
            DatumOrigenED50 = True
         ElseIf (Elipsoide = "ETRS89" Or Elipsoide = "WGS84" Or Elipsoide = "WGS84-2009") _
         And ElipsoideOrigen = "ED50" Then
            DatumOrigenWGS84 = True
         ElseIf (ElipsoideOrigen = "ETRS89" And Elipsoide = "WGS84") Or _
                (ElipsoideOrigen = "WGS84" And Elipsoide = "ETRS89") Then
            DatumOrigenWGS84 = False
            DatumOrigenED50 = False
         ElseIf (ElipsoideOrigen = "ETRS89" Or ElipsoideOrigen = "WGS84") And _
                 Elipsoide = "WGS84-2009" Or _
                 ElipsoideOrigen = "WGS84-2009" And (Elipsoide = "ETRS89" Or _
            Elipsoide = "WGS84") Then
            ' VB's And binds tighter than Or, so the condition reads as (ETRS89 or WGS84 to
            ' WGS84-2009) or (WGS84-2009 to ETRS89 or WGS84); both flags are set, so the point
            ' goes to ED50 and back.
            DatumOrigenED50 = True
            DatumOrigenWGS84 = True
         Else
            DatumOrigenWGS84 = False
            DatumOrigenED50 = False
         End If
      End If

      pDgeo = Geograficas
      ' Order matters when both flags are set: the step to ED50 uses the source name, then the
      ' step back uses this projection's name.
      If DatumOrigenED50 Then
         pDgeo = Geograficas_WGS84_a_ED50(ElipsoideOrigen, pDgeo)
      End If
      If DatumOrigenWGS84 Then
         pDgeo = Geograficas_ED50_a_WGS84(Elipsoide, pDgeo)
      End If
      Return LocalCartesianas(pDgeo)
   End Function

   ''' <summary>
   ''' Projects a point already on this projection's datum. Whatever the names say, X is longitude
   ''' and Y latitude: Latitud, built from X, is the value reduced by LON0, while Longitud, built
   ''' from Y, feeds the latitude terms. Each case yields kilometers from the origin, scaled to
   ''' meters and shifted by the offsets at the end; cases 666, -1 and -2 return before that
   ''' scaling, and so do error exits, which set ECODE.
   ''' </summary>
   Private Function LocalCartesianas(lGeograficas As Point) As Point
      ' Inputs are phi(latitude degrees) and lam (longitude degrees)
      ' Output X,Y in map units. Inputs in degrees except where noted
      On Error GoTo ErrorHandler
      Dim pResult As New Point
      Dim Latitud As Double = DGR * lGeograficas.X
      Dim Longitud As Double = DGR * lGeograficas.Y
      Dim by, cb, cx As Double

      Select Case PTYP
         ' Proj4Net receives the degrees unchanged and its result is returned as is, without the
         ' kilometer scaling or offsets below.
         Case 666

            Dim bCoord As New ProjCoordinate()
            bCoord.X = lGeograficas.X
            bCoord.Y = lGeograficas.Y
            Dim sCoord As New ProjCoordinate()
            Prj.Projection.Project(bCoord, sCoord)

            pResult.X = sCoord.X
            pResult.Y = sCoord.Y
            Return pResult

         ' Unprojected types pass the point through in degrees.
         Case -2, -1

            pResult.X = lGeograficas.X
            pResult.Y = lGeograficas.Y
            Return pResult


         ' RH is the radius for this latitude and THETA the polar angle NS·Δλ; Y is measured from
         ' RH0, so the origin latitude on the central meridian maps to (0, 0) before offsets.
         Case 2 ' See Snyder P 104 - 107
            sinphi = Math.Sin(Longitud)
            cosphi = Math.Cos(Longitud)

            qs = FNQS(E, sinphi, cosphi)
            RH = a * Math.Sqrt(C - NS * qs) / NS
            THETA = NS * FNADJL(Latitud - LON0)
            pResult.X = RH * Math.Sin(THETA)
            pResult.Y = RH0 - RH * Math.Cos(THETA)

         Case 3 ' See Snyder P 107 - 110
            ' Before projecting, latitude and then longitude get a small linear correction with
            ' fixed coefficients, and the longitude step uses the already corrected latitude;
            ' Geograficas type 3 applies the matching correction after inverting.
            Longitud = (Longitud - 4.08334E-05 + _
                        1.11111E-05 * Latitud) / (0.9999722)
            Latitud = Latitud + 0.0643533 - 2.22222E-05 * Longitud
            con = Math.Abs(Math.Abs(Longitud) - HALFPI)

            ' At either pole ts cannot be used: the radius is zero when latitude times NS is
            ' positive, otherwise the point is refused with 402.
            If con > epsln Then
               sinphi = Math.Sin(Longitud)
               ts = FNTS(E, Longitud, sinphi)
               RH = a * f * (ts ^ NS)
            Else
               con = Longitud * NS
               If con > ZERO Then
                  RH = ZERO
               Else
                  ECODE = 402
                  Return pResult
               End If
            End If

            THETA = NS * FNADJL(Latitud - LON0)
            pResult.X = RH * Math.Sin(THETA)
            pResult.Y = RH0 - RH * Math.Cos(THETA)

         Case 4 ' See Pearson P 263 - 264
            ' Mercator y has no finite value at the poles, so ±90° is refused with 501 and the
            ' point is returned before scaling.
            If Math.Abs(Math.Abs(Longitud) - HALFPI) <= epsln Then 'long = +/- pi/2
               ECODE = 501
               Return pResult
            End If

            sinphi = Math.Sin(Longitud)
            ts = FNTS(E, Longitud, sinphi)
            ' Example on the spherical 3785 setup (a = 6378.137, M1 = 1): longitude 1° gives X =
            ' 6378.137 × 0.0174533 ≈ 111.319 km, or 111319 m after scaling.
            pResult.X = a * M1 * FNADJL(Latitud - LON0)
            pResult.Y = -a * M1 * Math.Log(ts)

         ' Within Tol of the equator the divisions by sinphi below are unusable, so X = a·Δλ and Y
         ' = a·ML0 are used directly.
         Case 5 ' See Pearson P 265 - 267
            con = FNADJL(Latitud - LON0)
            If Math.Abs(Longitud) <= Tol Then
               pResult.X = a * con
               pResult.Y = a * ML0
            Else
               sinphi = Math.Sin(Longitud)
               cosphi = Math.Cos(Longitud)
               ml = FNML(E0, E1, E2, E3, Longitud)
               MS = FNMS(E, sinphi, cosphi)
               con = con * sinphi
               pResult.X = a * MS * Math.Sin(con) / sinphi
               pResult.Y = a * (ml - ML0 + MS * (1.0# - Math.Cos(con)) / sinphi)
            End If

         ' Both branches measure Δλ from the central meridian LON0; Ind chooses spherical or
         ' ellipsoidal formulas as fixed by SetProjection.
         Case 1, 6 'Universal Transverse Mercator or Transverse Mercator, See Pearson P 297 - 299
            dlon = FNADJL(Latitud - LON0)
            by = Longitud
            If Ind <> 0 Then
               cosphi = Math.Cos(by)
               b = cosphi * Math.Sin(dlon)
               ' B = ±1 occurs on the equator 90° from the central meridian, where ln((1+B)/(1-B))
               ' has no finite value; refused with 901.
               If (Math.Abs(Math.Abs(b) - 1.0#) <= epsln) Then
                  ECODE = 901
                  Return pResult
               End If

               pResult.X = 0.5 * a * KS0 * Math.Log((1.0# + b) / (1.0# - b))
               con = FNACOS(cosphi * Math.Cos(dlon) / Math.Sqrt(1.0# - b * b))

               ' The sign comes from the latitude, so southern points get a negative angle before
               ' LAT0 is removed.
               If (by < ZERO) Then
                  con = -con
               End If

               pResult.Y = a * KS0 * (con - LAT0)
            Else
               ' Series in A = cosφ·Δλ, with N the prime-vertical radius, T = tan²φ, C = ESP·cos²φ
               ' and ml the meridian distance in kilometers. Y is measured from ML0, so a point on
               ' the equator at the central meridian gives (0, 0), which the UTM offsets turn into
               ' 500000 m easting.
               sinphi = Math.Sin(by)
               cosphi = Math.Cos(by)
               AL = cosphi * dlon
               cb = AL * AL
               C = ESP * cosphi * cosphi

               cx = Math.Tan(by)
               T = cx * cx
               N = a / Math.Sqrt(1.0# - ES * (sinphi * sinphi))

               ml = a * FNML(E0, E1, E2, E3, by)
               tempcon = 5.0# - 18.0# * T + T * T + 72.0# * C - 58.0# * ESP
               tempcon = 1.0# + cb / 6.0# * (1.0# - T + C + cb / 20.0# * tempcon)

               pResult.X = KS0 * N * AL * tempcon

               tempcon = 5.0# - T + 9.0# * C + 4.0# * C * C + cb / 30.0# * _
                  (61.0# - 58.0# * T + T * T + 600.0# * C - 330.0# * ESP)
               pResult.Y = KS0 * (ml - ML0 + N * cx * (cb * (0.5 + cb / 24.0# * tempcon)))
            End If

         ' us runs along the central line and vs across it; the pair is rotated by alpha into map
         ' axes at the end.
         Case 7 ' See Pearson P 293 - 296
            sinphi = Math.Sin(Longitud)
            dlon = FNADJL(Latitud - LON0)
            vl = Math.Sin(BL * dlon)

            ' At a pole ts is unusable, so ul comes straight from SINGAM with the sign of the
            ' latitude.
            If Math.Abs(Math.Abs(Longitud) - HALFPI) <= epsln Then
               ul = SINGAM * (Math.Sign(Longitud) * Math.Abs(1.0#))
               us = AL * Longitud / BL
            Else
               ts = FNTS(E, Longitud, sinphi)
               Q = EL / (ts ^ BL)
               s = 0.5 * (Q - 1.0# / Q)
               T = 0.5 * (Q + 1.0# / Q)
               ul = (s * SINGAM - vl * COSGAM) / T
               con = Math.Cos(BL * dlon)

               ' When cos(B·Δλ) is near zero the arctangent quotient is unstable, so a linear term
               ' replaces it; a negative cosine adds π·A/B to move us into the correct half turn.
               If Math.Abs(con) >= Tol Then
                  us = AL * Math.Atan((s * COSGAM + vl * SINGAM) / _
                     con) / BL

                  If (con < ZERO) Then
                     us = us + PI * AL / BL
                  End If
               Else
                  us = AL * BL * dlon
               End If
            End If
            ' ul of ±1 would make the log infinite; refused with 2001.
            If (Math.Abs(Math.Abs(ul) - 1.0#) <= epsln) Then
               ECODE = 2001
               Return pResult
            End If

            vs = 0.5 * AL * Math.Log((1.0# - ul) / (1.0# + ul)) / BL
            pResult.X = vs * COSALF + us * SINALF
            pResult.Y = us * COSALF - vs * SINALF

         ' The radius is gl minus the meridian distance, so it changes uniformly with latitude;
         ' THETA and Y follow type 2.
         Case 8  ' See Pearson P279 - 281 Bonne Pseudoconic Modified Sinusoidal Projection

            ml = FNML(E0, E1, E2, E3, Longitud)
            RH = a * (gl - ml)
            THETA = NS * FNADJL(Latitud - LON0)
            pResult.X = RH * Math.Sin(THETA)
            pResult.Y = RH0 - RH * Math.Cos(THETA)

         ' Type 0 and unknown types fall through to the scaling below without any projection step.
         Case 0

         Case Else

      End Select

      ' Kilometers to meters, then the false easting and northing.
      pResult.X = pResult.X * 1000 + Xoffset
      pResult.Y = pResult.Y * 1000 + Yoffset

      Return pResult

ErrorHandler:
      ShowError("Proyeccion.Cartesianas")
      Return pResult

   End Function

   ''' <summary>
   ''' Inverse of Cartesianas: takes map coordinates in meters and returns degrees (X longitude, Y
   ''' latitude) on datum NuevoElipsoide. The flags mirror Cartesianas with roles swapped: here
   ''' Elipsoide is the source and NuevoElipsoide the target. After the per-type inverse, the
   ''' estimate is refined once against LocalCartesianas and then shifted between datums.
   ''' </summary>
   Public Function Geograficas(Cartesianas As Point, NuevoElipsoide As String) As Point
      On Error GoTo ErrorHandler
      Dim pResult As Point
      Dim DatumOrigenWGS84 As Boolean = False
      Dim DatumOrigenED50 As Boolean = False


      If NuevoElipsoide <> Elipsoide Then
         If NuevoElipsoide = "ED50" And _
         (Elipsoide = "ETRS89" Or Elipsoide = "WGS84" Or Elipsoide = "WGS84-2009") Then
            DatumOrigenED50 = True
         ElseIf (NuevoElipsoide = "ETRS89" Or NuevoElipsoide = "WGS84" Or _
                  NuevoElipsoide = "WGS84-2009") And Elipsoide = "ED50" Then
            DatumOrigenWGS84 = True
         ElseIf (NuevoElipsoide = "ETRS89" And Elipsoide = "WGS84") _
         Or (NuevoElipsoide = "WGS84" And Elipsoide = "ETRS89") Then
            DatumOrigenWGS84 = False
            DatumOrigenED50 = False
         ElseIf (NuevoElipsoide = "ETRS89" Or NuevoElipsoide = "WGS84") _
         And Elipsoide = "WGS84-2009" Or _
         NuevoElipsoide = "WGS84-2009" And (Elipsoide = "ETRS89" Or Elipsoide = "WGS84") Then
            ' As in Cartesianas, And binds tighter than Or here; a pair involving WGS84-2009 goes
            ' through ED50 and back.
            DatumOrigenED50 = True
            DatumOrigenWGS84 = True
         Else
            DatumOrigenWGS84 = False
            DatumOrigenED50 = False
         End If
      End If

      pResult = New Point

      Dim ax, ay, bx, by, cx, cy As Double
      Dim u, v As Double

      Select Case PTYP

         Case 666 'Proyecciones PROJ.4
            Dim pCart As New ProjCoordinate()
            pCart.X = Cartesianas.X
            pCart.Y = Cartesianas.Y
            Dim pGeo As New ProjCoordinate()
            ' The result is divided by DGR below, so it is taken as radians, while Project in
            ' LocalCartesianas receives degrees.
            Prj.Projection.InverseProjectRadians(pCart, pGeo)
            pResult.X = pGeo.X
            pResult.Y = pGeo.Y

         ' Unprojected types apply only the datum shift and return without the refinement step.
         Case -2, -1

            pResult.X = Cartesianas.X
            pResult.Y = Cartesianas.Y
            If DatumOrigenED50 Then
               pResult = Geograficas_WGS84_a_ED50(Elipsoide, pResult)
            End If
            If DatumOrigenWGS84 Then
               Return Geograficas_ED50_a_WGS84(NuevoElipsoide, pResult)
            End If
            Return pResult

         ' Reverses the forward case: remove the offsets, scale to kilometers, measure Y from RH0,
         ' recover radius and angle, then qs from the radius, which FNPHI1 turns into latitude.
         Case 2  ' See Snyder P 104 - 107
            X = (Cartesianas.X - Xoffset) / 1000
            Y = RH0 - (Cartesianas.Y - Yoffset) / 1000
            ' The radius takes the sign of NS, so con = RH·NS/a below stays non-negative for
            ' either sign of the cone constant.
            RH = Math.Sign(NS) * Math.Abs(Math.Sqrt(X * X + Y * Y))
            THETA = 0.0#
            con = Math.Sign(NS) * Math.Abs(1.0#)

            If (RH <> ZERO) Then
               THETA = Math.Atan(con * X / (con * Y))
            End If

            con = RH * NS / a
            qs = (C - con * con) / NS

            ' On an ellipsoid con becomes the value of qs at the pole; when |qs| reaches it within
            ' Tol the latitude is set to ±90° with the sign of qs instead of calling FNPHI1.
            If E >= Tol Then
               con = 1.0# - 0.5 * (1.0# - ES) * Math.Log((1.0# - E) / _
                  (1.0# + E)) / E

               If Math.Abs(con) - Math.Abs(qs) <= Tol Then
                  pResult.Y = Math.Sign(qs) * Math.Abs(HALFPI)
               Else
                  pResult.Y = FNPHI1(E, qs, ECODE)
               End If
            Else
               pResult.Y = FNPHI1(E, qs, ECODE)
            End If

            pResult.X = FNADJL(THETA / NS + LON0)

         Case 3 ' See Snyder P 107 - 110
            X = (Cartesianas.X - Xoffset) / 1000
            Y = RH0 - (Cartesianas.Y - Yoffset) / 1000
            RH = Math.Sign(NS) * Math.Abs(Math.Sqrt(X * X + Y * Y))
            THETA = 0.0#
            con = Math.Sign(NS) * Math.Abs(1.0#)
            If (RH <> ZERO) Then
               THETA = Math.Atan(con * X / (con * Y))
            End If

            ' The latitude comes from ts = (RH/(a·f))^(1/NS) through FNPHI2; only a zero radius
            ' with NS not positive is taken directly as the south pole.
            If (RH <> ZERO Or NS > ZERO) Then
               con = 1.0# / NS
               ts = (RH / (a * f)) ^ con
               pResult.Y = FNPHI2(E, ts, ECODE)
               If (ECODE <> 0) Then
                  Return pResult
               End If
            Else
               pResult.Y = -HALFPI
            End If

            pResult.X = FNADJL(THETA / NS + LON0)
            ' Both corrections are computed from the uncorrected pair; xCorregida holds the new X
            ' so that the Y line still sees the old X.
            Dim xCorregida As Double = pResult.X - 0.0643533 + 2.22222E-05 * pResult.Y
            pResult.Y = pResult.Y * 0.9999722 + 4.08334E-05 - 1.11111E-05 * _
               pResult.X
            pResult.X = xCorregida

         Case 4 'See Pearson P 263 - 264

            ' ts = exp(-Y/(a·M1)) inverts the forward Y = -a·M1·ln(ts), and longitude is X/(a·M1)
            ' from LON0: X = 111319 m gives 111.319 km, about 0.01745 rad, which becomes 1° after
            ' division by DGR.
            X = (Cartesianas.X - Xoffset) / 1000
            Y = (Cartesianas.Y - Yoffset) / 1000
            ts = Math.Exp(-Y / (a * M1))
            pResult.Y = FNPHI2(E, ts, ECODE)

            If (ECODE <> 0) Then
               Return pResult
            End If

            pResult.X = FNADJL(LON0 + X / (a * M1))

         Case 5 'See Pearson page between  265 - 267

            X = (Cartesianas.X - Xoffset) / 1000
            Y = (Cartesianas.Y - Yoffset) / 1000
            ' AL is the meridian distance reached by Y in units of a; near zero the point is on
            ' the equator and longitude is just X/a. Otherwise PHI4 finds the latitude from AL and
            ' b = AL² + (X/a)², and C as left by that call sets the longitude.
            AL = ML0 + Y / a

            If (Math.Abs(AL) <= Tol) Then
               pResult.X = X / a + LON0
               pResult.Y = ZERO
            Else
               b = AL * AL + (X / a) ^ 2
               Call PHI4(ES, E0, E1, E2, E3, AL, b, C, ECODE, _
                  RESULT)
               If (ECODE <> 0) Then
                  Return pResult
               End If

               pResult.Y = RESULT
               pResult.X = FNADJL(FNASIN(X * C / a) / Math.Sin(pResult.Y) + LON0)
            End If

         Case 1, 6 'Universal Transverse Mercator or Transverse Mercator, , See Pearson P 297 - 298
            X = (Cartesianas.X - Xoffset) / 1000  'Make X kilometers
            Y = (Cartesianas.Y - Yoffset) / 1000  'Make Y kilometers
            ' Spherical inverse: f and G are the exponential and hyperbolic sine of X/(a·k0), C
            ' the angle along the central meridian; latitude takes the sign of C, and longitude is
            ' atan(G/h) from LON0, or LON0 itself when both are zero.
            If Ind <> 0 Then
               f = Math.Exp(X / (a * KS0))
               G = 0.5 * (f - (1.0# / f))
               C = LAT0 + Y / (a * KS0)
               h = Math.Cos(C)
               con = Math.Sqrt((1.0# - h * h) / (1.0# + G * G))
               pResult.Y = FNASIN(con)

               If (C < ZERO) Then
                  pResult.Y = -pResult.Y
               End If

               If (G <> 0) Or (h <> 0) Then
                  pResult.X = FNADJL(Math.Atan(G / h) + LON0)
               Else
                  pResult.X = LON0
               End If
            Else
               ' con is the meridian distance in units of a for this northing, and FNPHI3 gives
               ' the footpoint latitude phi; series terms in d = X/(N·k0) are subtracted from it
               ' for latitude and give the longitude offset. A footpoint at or beyond a pole
               ' returns that pole on the central meridian.
               con = (ML0 + Y / KS0) / a
               phi = FNPHI3(con, E0, E1, E2, E3, ECODE)

               If (ECODE <> 0) Then
                  Return pResult
               End If

               If (Math.Abs(phi) >= HALFPI) Then
                  pResult.Y = Math.Sign(Y) * Math.Abs(HALFPI)
                  pResult.X = LON0
               Else
                  sinphi = Math.Sin(phi)
                  cosphi = Math.Cos(phi)
                  tanphi = Math.Tan(phi)

                  C = ESP * cosphi * cosphi
                  cs = C * C
                  T = tanphi * tanphi
                  ts = T * T
                  con = 1.0# - ES * sinphi * sinphi
                  N = a / Math.Sqrt(con)
                  R = N * (1.0# - ES) / con
                  d = X / (N * KS0)
                  dS = d * d
                  tempcon = 61.0# + 90.0# * T + 298.0# * C + 45.0# * ts - 252.0# * ESP -
                     3.0# * cs
                  tempcon = 5.0# + 3.0# * T + TEN * C - 4.0# * cs - 9.0# * ESP - dS / _
                     30.0# * tempcon
                  pResult.Y = phi - N * tanphi * dS / R * (0.5 - dS / 24.0# * tempcon)
                  tempcon = 5.0# - 2.0# * C + 28.0# * T - 3.0# * cs + 8.0# * ESP + 24.0# * ts
                  tempcon = d * (1.0# - dS / 6.0# * (1.0# + 2.0# * T + C - dS / 20.0# * tempcon)) / _
                     cosphi
                  pResult.X = FNADJL(LON0 + tempcon)
               End If
            End If

         ' Rotates map axes back by alpha into (us, vs), then reverses the forward Q, s, T and vl
         ' steps; ul of ±1 is a pole, returned on meridian LON0.
         Case 7  'World - Mercator, See Pearson P293 - 295
            X = (Cartesianas.X - Xoffset) / 1000 'Make X kilometers
            Y = (Cartesianas.Y - Yoffset) / 1000 'Make Y kilometers
            vs = X * COSALF - Y * SINALF
            us = Y * COSALF + X * SINALF
            Q = Math.Exp(-BL * vs / AL)
            s = 0.5 * (Q - 1.0# / Q)
            T = 0.5 * (Q + 1.0# / Q)
            vl = Math.Sin(BL * us / AL)
            ul = (vl * COSGAM + s * SINGAM) / T

            If Math.Abs(Math.Abs(ul) - 1.0#) < epsln Then
               pResult.X = LON0
               pResult.Y = Math.Sign(ul) * Math.Abs(HALFPI)
            Else
               con = 1.0# / BL
               ts = (EL / (Math.Sqrt((1.0# + ul) / (1.0# - ul)))) ^ con
               pResult.Y = FNPHI2(E, ts, ECODE)

               If ECODE <> 0 Then
                  Return pResult
               End If
               con = Math.Cos(BL * us / AL)
               lon = LON0 - Math.Atan((s * COSGAM - vl * SINGAM) / con) / BL
               pResult.X = FNADJL(lon)
            End If

         ' The radius gives the meridian distance ml = gl - RH/a, which FNPHI3 turns into
         ' latitude; the angle follows type 2.
         Case 8
            X = (Cartesianas.X - Xoffset) / 1000
            Y = RH0 - (Cartesianas.Y - Yoffset) / 1000
            RH = Math.Sign(NS) * Math.Abs(Math.Sqrt(X * X + Y * Y))
            THETA = 0.0#
            con = Math.Sign(NS) * Math.Abs(1.0#)
            If RH <> ZERO Then
               THETA = Math.Atan(con * X / (con * Y))
            End If
            ml = gl - RH / a
            pResult.Y = FNPHI3(ml, E0, E1, E2, E3, ECODE)
            pResult.X = FNADJL(THETA / NS + LON0)

         ' Type 0 and unknown types return an empty point with no conversion, refinement or datum
         ' shift.
         Case 0
            Return pResult

         Case Else
            Return pResult

      End Select

      ' The per-type results are radians; from here the point is in degrees, as LocalCartesianas
      ' expects.
      pResult.X = pResult.X / DGR
      pResult.Y = pResult.Y / DGR

      'PLANITUD
      Dim ERROR_Arco = 0.000000001

      ' Refinement: projecting the estimate and two points 1e-9 degrees away in X and in Y gives
      ' the local columns (ax, ay) and (bx, by); solving u·(ax, ay) + v·(bx, by) = (cx, cy), the
      ' gap to the input coordinates, by Cramer's rule moves the estimate by u and v steps of 1e-9
      ' degrees. If the two columns are parallel the denominators are zero and u and v are not
      ' finite.
      Dim pCar = LocalCartesianas(pResult)

      Dim px1 As Point = New Point
      px1.X = pResult.X + ERROR_Arco
      px1.Y = pResult.Y
      px1 = LocalCartesianas(px1)

      Dim py1 As Point = New Point
      py1.X = pResult.X
      py1.Y = pResult.Y + ERROR_Arco
      py1 = LocalCartesianas(py1)

      ax = px1.X - pCar.X
      ay = px1.Y - pCar.Y
      bx = py1.X - pCar.X
      by = py1.Y - pCar.Y
      cx = Cartesianas.X - pCar.X
      cy = Cartesianas.Y - pCar.Y

      v = (ay * cx - ax * cy) / (bx * ay - by * ax)
      u = (by * cx - bx * cy) / (ax * by - ay * bx)

      pResult.X = pResult.X + u * ERROR_Arco
      pResult.Y = pResult.Y + v * ERROR_Arco

      ' The datum shift comes after refinement because the refinement compares against coordinates
      ' on this projection's own datum.
      If DatumOrigenED50 Then
         pResult = Geograficas_WGS84_a_ED50(Elipsoide, pResult)
      End If
      If DatumOrigenWGS84 Then
         Return Geograficas_ED50_a_WGS84(NuevoElipsoide, pResult)
      End If
      Return pResult

ErrorHandler:
      ShowError("Proyeccion.Geograficas")
      Return pResult
   End Function


   ''' <summary>
   ''' Shifts an ED50 geographic point (degrees, Y latitude) toward the WGS84 family by latitude
   ''' band: between 35° and 35.5° a fixed affine Helmert is applied; above 35.5° ProjLib.gsbread is
   ''' asked first, and a second fixed set is used when it returns an X0 of zero. Points at or below
   ''' 35°, or exactly at 35.5°, come back unchanged. The Elipsoide parameter hides the field of the
   ''' same name.
   ''' </summary>
   Private Function Geograficas_ED50_a_WGS84(Elipsoide As String, _
      Geograficas_Oficiales As Point) As Point
      Dim Geograficas_Proyeccion As Point = Geograficas_Oficiales
      Dim iHelmert_ENC As Helmert
      Dim Helmert_ED50 As Helmert

      '--de ED50 a WGS84--
      If Geograficas_Oficiales.Y > 35.0# And Geograficas_Oficiales.Y < 35.5 Then
         Helmert_ED50 = New Helmert
         Helmert_ED50.AX = 1.00058180679
         Helmert_ED50.BX = -0.000015185091
         Helmert_ED50.cx = 0.002248027798
         Helmert_ED50.AY = 0.000015185091
         Helmert_ED50.BY = 1.00058180679
         Helmert_ED50.cy = -0.019928449036
         Geograficas_Proyeccion = Helmert_ED50.Transform(Geograficas_Oficiales)
      ElseIf Geograficas_Oficiales.Y > 35.5 Then
         'Transformación rejillas nacionales
         Dim X0 As Double
         Dim Y0 As Double

         ' X0 and Y0 are filled by the call and passed on as the shifted point unless X0 is zero.
         Call ProjLib.gsbread(Elipsoide, Geograficas_Oficiales.X, Geograficas_Oficiales.Y, _
            X0, Y0)

         If X0 <> ZERO Then
            Geograficas_Proyeccion = New Point
            Geograficas_Proyeccion.X = X0
            Geograficas_Proyeccion.Y = Y0
         Else
            'extrapolación--
            iHelmert_ENC = New Helmert
            iHelmert_ENC.AX = 1.000030155215
            iHelmert_ENC.BX = -0.000017280219
            iHelmert_ENC.cx = -0.000497094805
            iHelmert_ENC.AY = 0.000005504007
            iHelmert_ENC.BY = 1.000025620187
            iHelmert_ENC.cy = -0.002201317091
            Geograficas_Proyeccion = iHelmert_ENC.Transform(Geograficas_Oficiales)
         End If
      End If

      Return Geograficas_Proyeccion
   End Function


   ''' <summary>
   ''' Opposite direction with the same bands and coefficient sets: each fixed set is applied
   ''' through the object its iHelmert returns, and the grid step calls et2ed instead of gsbread.
   ''' </summary>
   Private Function Geograficas_WGS84_a_ED50(Elipsoide As String, _
      Geograficas_Proyeccion As Point) As Point
      Dim Geograficas_Oficiales As Point
      Dim iHelmert_ED50 As Helmert = Nothing
      Dim Helmert_ENC As Helmert

      '--de WGS84 a ED50--
      Geograficas_Oficiales = Geograficas_Proyeccion
      If Geograficas_Proyeccion.Y > 35.0# And Geograficas_Proyeccion.Y < 35.5 Then
         Helmert_ENC = New Helmert
         Helmert_ENC.AX = 1.00058180679
         Helmert_ENC.BX = -0.000015185091
         Helmert_ENC.cx = 0.002248027798
         Helmert_ENC.AY = 0.000015185091
         Helmert_ENC.BY = 1.00058180679
         Helmert_ENC.cy = -0.019928449036
         ' Built from the same coefficients as the matching band of Geograficas_ED50_a_WGS84, then
         ' applied to the WGS84-side point.
         Dim iHelmert_Zona As Helmert = Helmert_ENC.iHelmert
         Geograficas_Oficiales = iHelmert_Zona.Transform(Geograficas_Proyeccion)
      ElseIf Geograficas_Proyeccion.Y > 35.5 Then
         'Transformación rejillas nacionales
         Dim X0 As Double
         Dim Y0 As Double

         Call et2ed(Elipsoide, Geograficas_Proyeccion.X, _
            Geograficas_Proyeccion.Y, X0, Y0)

         If X0 <> ZERO Then
            Geograficas_Oficiales = New Point
            Geograficas_Oficiales.X = X0
            Geograficas_Oficiales.Y = Y0
         Else
            'extrapolación--
            Helmert_ENC = New Helmert
            Helmert_ENC.AX = 1.000030155215
            Helmert_ENC.BX = -0.000017280219
            Helmert_ENC.cx = -0.000497094805
            Helmert_ENC.AY = 0.000005504007
            Helmert_ENC.BY = 1.000025620187
            Helmert_ENC.cy = -0.002201317091
            iHelmert_ED50 = Helmert_ENC.iHelmert
            Geograficas_Oficiales = iHelmert_ED50.Transform(Geograficas_Proyeccion)
         End If
      End If

      Return Geograficas_Oficiales
   End Function

   ''' <summary>
   ''' Configures this instance from a projection code and returns 0 on success, the result of
   ''' SetProjection for fixed definitions, or 2002. Geographic codes set PTYP and kilometer axes
   ''' directly; other listed codes fill Datos for SetProjection; any other code is looked up as an
   ''' EPSG name through Proj4Net. conMensaje False silences only the invalid-code message, not the
   ''' unsupported-ellipsoid one.
   ''' </summary>
   Public Function PreDefinidas(iProye As Integer, Optional conMensaje As Boolean = True) As Integer
      On Error GoTo ErrorHandler
      Dim nProyeccion As New Proyeccion
      ' Datos has indices 0 to 10, and SetProjection reads from index 1.
      Dim Datos(10) As Double

      Identif = iProye

      Select Case iProye
         ' 4230 and -1 give geographic ED50 (PTYP -1); 4326 gives WGS84-2009 and 4258 or -2 give
         ' ETRS89, both with PTYP -2.
         Case -2, -1, 4230, 4258, 4326 'No Proyectado respecto a ED50 y ELIPSOIDE WGS84

            PTYP = iProye
            If iProye = -1 Or iProye = 4230 Then
               Elipsoide = "ED50"
               PTYP = -1
               a = 6378.388
               b = 6356.91194613
            Else
               If iProye = 4326 Then
                  Elipsoide = "WGS84-2009"
                  PTYP = -2
                  a = 6378.137
                  b = 6356.752314245
               Else ' 4258
                  Elipsoide = "ETRS89"
                  PTYP = -2
                  a = 6378.137
                  b = 6356.752314245
               End If

            End If

         ' Two-point oblique Mercator on ED50 with scale 0.997, origin latitude 36°N and no
         ' offsets; the two defining points fill Datos(6) to Datos(9).
         Case 0 'ED50 sin desplazamientos

            Elipsoide = "ED50"
            Datos(1) = 6378388
            Datos(2) = 6356911.94613
            Datos(3) = 0.997
            Datos(4) = ConvertToDoubleDegrees("N", 36, 0, 0)
            Datos(5) = ConvertToDoubleDegrees("W", 7, 0, 0)
            Datos(6) = ConvertToDoubleDegrees("N", 28, 0, 0)
            Datos(7) = ConvertToDoubleDegrees("W", 16, 0, 0)
            Datos(8) = ConvertToDoubleDegrees("N", 41, 30, 0)
            Datos(9) = ConvertToDoubleDegrees("W", 2, 30, 0)
            Return SetProjection(7, ZERO, ZERO, Datos)

         Case 1

            Elipsoide = "ED50"
            Datos(1) = 6387243.5
            Datos(2) = 6361780.7

            Datos(3) = ConvertToDoubleDegrees("N", 37, 10, 41.058)
            Datos(4) = ConvertToDoubleDegrees("N", 42, 49, 18.942)
            Datos(5) = ConvertToDoubleDegrees("W", 3, 41, 16.5)

            Return SetProjection(3, 600000.0, 600000.0, Datos)

         Case 2
            Elipsoide = "ED50"
            Datos(1) = 6378388
            Datos(2) = 6356911.94613
            Datos(3) = ConvertToDoubleDegrees("N", 28, 0, 0)
            Datos(4) = ConvertToDoubleDegrees("N", 40, 0, 0)
            Datos(5) = ConvertToDoubleDegrees("W", 9, 0, 0)

            Return SetProjection(2, 1000000.0, ZERO, Datos)

         ' Equal axes make this a spherical Mercator with E = 0 and true scale on the equator, so
         ' M1 is 1.
         Case 3785
            Elipsoide = "WGS84"
            PTYP = 4
            Datos(1) = 6378137
            Datos(2) = 6378137
            Datos(3) = ConvertToDoubleDegrees("W", 0, 0, 0)
            Datos(4) = 0.0#
            Return SetProjection(4, ZERO, ZERO, Datos)

         ' The UTM setups pass type 1, scale 0.9996 and 500000 m false easting; datum name, axes
         ' and central meridian differ. Codes 27, 28, 32627 and 32628 are labelled WGS84, while
         ' 32629 to 32631 use WGS84-2009, which the datum logic shifts differently.
         Case 27, 32627  'UTM Huso 27 ;UTM zone 27N
            Elipsoide = "WGS84"
            Datos(1) = 6378137
            Datos(2) = 6356752.314245
            Datos(3) = ConvertToDoubleDegrees("W", 21, 0, 0)
            Datos(4) = 0.9996

            Return SetProjection(1, 500000.0, ZERO, Datos)

         Case 28, 32628  'UTM Huso 28 ;UTM zone 28N
            Elipsoide = "WGS84"
            Datos(1) = 6378137
            Datos(2) = 6356752.314245
            Datos(3) = ConvertToDoubleDegrees("W", 15, 0, 0)
            Datos(4) = 0.9996

            Return SetProjection(1, 500000.0, ZERO, Datos)

         ' Negative zone numbers select ED50 zones and positive ones ETRS89 zones.
         Case 23029, -29  'ED50 UTM Zona 29N ;ED50 UTM zone 29N
            Elipsoide = "ED50"
            Datos(1) = 6378388
            Datos(2) = 6356911.94613
            Datos(3) = ConvertToDoubleDegrees("W", 9, 0, 0)
            Datos(4) = 0.9996

            Return SetProjection(1, 500000.0, ZERO, Datos)

         Case 23030, -30  'ED50 UTM Zona 30N ;ED50 UTM zone 30N
            Elipsoide = "ED50"
            Datos(1) = 6378388
            Datos(2) = 6356911.94613
            Datos(3) = ConvertToDoubleDegrees("W", 3, 0, 0)
            Datos(4) = 0.9996

            Return SetProjection(1, 500000.0, ZERO, Datos)

         Case 23031, -31  'ED50 UTM Zona 31N
            Elipsoide = "ED50"
            Datos(1) = 6378388
            Datos(2) = 6356911.94613
            Datos(3) = ConvertToDoubleDegrees("E", 3, 0, 0)
            Datos(4) = 0.9996

            Return SetProjection(1, 500000.0, ZERO, Datos)

         Case 25829, 29  'ETRS89 UTM Zona 29N ;ETRS89 UTM zone 29N
            Elipsoide = "ETRS89"
            Datos(1) = 6378137
            Datos(2) = 6356752.314245
            Datos(3) = ConvertToDoubleDegrees("W", 9, 0, 0)
            Datos(4) = 0.9996

            Return SetProjection(1, 500000.0, ZERO, Datos)

         Case 25830, 30  'ETRS89 UTM Zona 30N ;ETRS89 UTM zone 30N
            Elipsoide = "ETRS89"
            Datos(1) = 6378137
            Datos(2) = 6356752.314245
            Datos(3) = ConvertToDoubleDegrees("W", 3, 0, 0)
            Datos(4) = 0.9996

            Return SetProjection(1, 500000.0, ZERO, Datos)

         Case 25831, 31  'ETRS89 UTM Zona 31N ;ETRS89 UTM zone 31N
            Elipsoide = "ETRS89"
            Datos(1) = 6378137
            Datos(2) = 6356752.314245
            Datos(3) = ConvertToDoubleDegrees("E", 3, 0, 0)
            Datos(4) = 0.9996

            Return SetProjection(1, 500000.0, ZERO, Datos)
         Case 32629 'WGS84 UTM Huso 29
            Elipsoide = "WGS84-2009"
            Datos(1) = 6378137
            Datos(2) = 6356752.314245
            Datos(3) = ConvertToDoubleDegrees("W", 9, 0, 0)
            Datos(4) = 0.9996
            Return SetProjection(1, 500000.0, ZERO, Datos)
         Case 32630 'WGS84 UTM Huso 30
            Elipsoide = "WGS84-2009"
            Datos(1) = 6378137
            Datos(2) = 6356752.314245
            Datos(3) = ConvertToDoubleDegrees("W", 3, 0, 0)
            Datos(4) = 0.9996
            Return SetProjection(1, 500000.0, ZERO, Datos)
         Case 32631 'WGS84 UTM Huso 31
            Elipsoide = "WGS84-2009"
            Datos(1) = 6378137
            Datos(2) = 6356752.314245
            Datos(3) = ConvertToDoubleDegrees("E", 3, 0, 0)
            Datos(4) = 0.9996
            Return SetProjection(1, 500000.0, ZERO, Datos)
         Case Else
            ' Any other code is tried as an EPSG name; GRS80 is renamed ETRS89 so the datum logic
            ' treats it as that family, and only the four supported names are accepted as type
            ' 666.
            Dim oCRSF = New Proj4Net.CoordinateReferenceSystemFactory()
            Prj = oCRSF.CreateFromName("epsg:" & Trim(iProye))

            If Prj IsNot Nothing Then
               Elipsoide = Prj.Datum.Ellipsoid.ShortName
               If Elipsoide = "GRS80" Then
                  Elipsoide = "ETRS89"
               End If
               If Elipsoide = "ED50" Or Elipsoide = "WGS84" Or Elipsoide = "WGS84-2009" _
               Or Elipsoide = "ETRS89" Then
                  PTYP = 666
               Else
                  ' This message shows regardless of conMensaje.
                  MessageBox.Show("Proyección epsg:" & Trim(iProye) & " no soportada")
                  Prj = Nothing
                  PTYP = 0
                  Return 2002
               End If
            Else
               If conMensaje Then
                  MessageBox.Show("La Proyección seleccionada = " & iProye & " no es válida")
               End If
               PTYP = 0
               Return 2002
            End If
      End Select

      ' Reached by the geographic codes and by a successful EPSG lookup, returning the Integer
      ' default 0.
      Exit Function

ErrorHandler:
      ShowError("Proyeccion.PreDefinidas")
      Return 2002
   End Function

   ''' <summary>
   ''' Meridian arc length in meters from the equator to Latitud in degrees, by a series in e² =
   ''' (a²-b²)/a² with terms up to e⁸ (Larg, A_ and E2_ are e⁴, e⁶ and e⁸); the factor 1000 in c2_
   ''' turns the kilometer axis into meters. It reads the fields a and b.
   ''' </summary>
   Private Function DistEcuador(Latitud As Double) As Double
      Dim Eje2 As Double
      Dim Larg As Double
      Dim A_ As Double
      Dim E2_ As Double
      Dim c2_ As Double
      Dim E4_ As Double
      Dim B1_ As Double
      Dim B3_ As Double
      Dim B5_ As Double
      Dim Lat As Double

      Eje2 = (a * a - b * b) / (a * a)
      Larg = Eje2 * Eje2
      A_ = Larg * Eje2
      E2_ = Larg * Larg
      c2_ = 1000 * a * (1 - Eje2)
      B1_ = c2_ * (1 + 0.75 * Eje2 + 0.703125 * Larg + 0.68359375 * A_ + _
         0.67291259765625 * E2_)
      B3_ = -c2_ / 2 * (0.75 * Eje2 + 0.9375 * Larg + 1.025390625 * A_ + _
         1.07666015625 * E2_)
      E4_ = c2_ / 4 * (0.234375 * Larg + 0.41015625 * A_ + 0.538330078125 * _
         E2_)
      B5_ = -c2_ / 6 * (0.068359375 * A_ + 0.15380859375 * E2_)
      Lat = Latitud * DGR
      Return (B1_ * Lat) + (B3_ * Math.Sin(2 * Lat)) + (E4_ * Math.Sin(4 * Lat)) + _
         (B5_ * Math.Sin(6 * Lat))
   End Function

   ''' <summary>
   ''' Scale factor at a point in degrees: the projected distance between the point and one 0.001°
   ''' further north, divided by a 0.001° meridian arc from DistEcuador. Both projections go through
   ''' Cartesianas with the projection's own datum name, so no datum shift enters.
   ''' </summary>
   Public Function ErrorEscala(Geograficas As Point) As Double
      Dim decdist As Double = DistEcuador(Geograficas.Y) - _
         DistEcuador(Geograficas.Y - 0.001)
      Dim distconica As Double
      Dim pGeo2 As New Point
      pGeo2.X = Geograficas.X
      pGeo2.Y = Geograficas.Y + 0.001
      Dim pc1 As Point = Cartesianas(Geograficas, Elipsoide)
      Dim pc2 As Point = Cartesianas(pGeo2, Elipsoide)

      distconica = Math.Sqrt((pc2.X - pc1.X) * (pc2.X - pc1.X) + _
         (pc2.Y - pc1.Y) * (pc2.Y - pc1.Y))

      ErrorEscala = distconica / decdist

      ' For type 1 only, the ratio is replaced by k = 0.9996·(1 + (1 + e'²cos²φ)·x²/(2·k0²·N²)),
      ' with x the easting less 500000 m and N = oradio in meters; 1.99840032 equals 2 × 0.9996².
      ' Type 6 keeps the measured ratio.
      If PTYP = 1 Then
         Dim oradio As Double = 1000 * a / _
         Math.Sqrt(1 - ES * Math.Sin(Geograficas.Y * DGR) * Math.Sin(Geograficas.Y * DGR))
         ErrorEscala = 0.9996 * (1 +
                        (1 + ES / (1 - ES) * _
                        Math.Cos(Geograficas.Y * DGR) * Math.Cos(Geograficas.Y * DGR)) *
                        (pc1.X - 500000) * (pc1.X - 500000) / (1.9984003200000002 * oradio * oradio))
      End If

   End Function

   ''' <summary>
   ''' Fits an affine transform from this projection's map coordinates to those of Proyeccion, over
   ''' a rectangle given in Proyeccion's coordinates. Three points, bottom-left, bottom-right and
   ''' top-centre, are taken to degrees by Proyeccion, projected by this instance into pLocal_Geo
   ''' and back by Proyeccion into pLocal_PR, so any datum shift between the two enters the fit.
   ''' Each Parametros column holds (x, y, 1) of one point, and SOLVE runs once for the X targets
   ''' and once for Y; a rectangle of zero height makes the three points collinear.
   ''' </summary>
   Public Function TransHelmert(Proyeccion As Proyeccion, Rectangulo As Rectangle) As Helmert
      Try
         Dim Parametros(3, 3) As Double
         Dim Valores_X(3) As Double
         Dim Valores_Y(3) As Double
         Dim pLocal_PR As Point
         Dim pGeografica As Point
         Dim pLocal_Geo As Point

         'punto 1
         pLocal_PR = New Point
         pLocal_PR.X = Rectangulo.Left
         pLocal_PR.Y = Rectangulo.Bottom
         pGeografica = Proyeccion.Geograficas(pLocal_PR, Proyeccion.Elipsoide)
         pLocal_Geo = Cartesianas(pGeografica, Proyeccion.Elipsoide)
         ' Projecting back replaces the corner with Proyeccion's round-trip value, so both sides
         ' of each equation come from the same geographic point.
         pLocal_PR = Proyeccion.Cartesianas(pGeografica, Proyeccion.Elipsoide)

         Valores_X(1) = pLocal_PR.X
         Valores_Y(1) = pLocal_PR.Y
         Parametros(1, 1) = pLocal_Geo.X
         Parametros(2, 1) = pLocal_Geo.Y
         Parametros(3, 1) = 1

         'punto 2
         pLocal_PR.X = Rectangulo.Right
         pLocal_PR.Y = Rectangulo.Bottom
         pGeografica = Proyeccion.Geograficas(pLocal_PR, Proyeccion.Elipsoide)
         pLocal_Geo = Cartesianas(pGeografica, Proyeccion.Elipsoide)
         pLocal_PR = Proyeccion.Cartesianas(pGeografica, Proyeccion.Elipsoide)

         Valores_X(2) = pLocal_PR.X
         Valores_Y(2) = pLocal_PR.Y
         Parametros(1, 2) = pLocal_Geo.X
         Parametros(2, 2) = pLocal_Geo.Y
         Parametros(3, 2) = 1

         'punto 3
         pLocal_PR.X = (Rectangulo.Left + Rectangulo.Right) / 2
         pLocal_PR.Y = Rectangulo.Top
         pGeografica = Proyeccion.Geograficas(pLocal_PR, Proyeccion.Elipsoide)
         pLocal_Geo = Cartesianas(pGeografica, Proyeccion.Elipsoide)
         pLocal_PR = Proyeccion.Cartesianas(pGeografica, Proyeccion.Elipsoide)

         Valores_X(3) = pLocal_PR.X
         Valores_Y(3) = pLocal_PR.Y
         Parametros(1, 3) = pLocal_Geo.X
         Parametros(2, 3) = pLocal_Geo.Y
         Parametros(3, 3) = 1

         Dim Solucion(3) As Double
         Dim ITransHelmert As New Helmert
         ' Assigning the function result before solving means an exception after this line returns
         ' this partly filled object, while one earlier returns Nothing.
         TransHelmert = ITransHelmert
         SOLVE(Parametros, Solucion, Valores_X, 3)
         ITransHelmert.AX = Solucion(1)
         ITransHelmert.BX = Solucion(2)
         ITransHelmert.cx = Solucion(3)
         SOLVE(Parametros, Solucion, Valores_Y, 3)
         ITransHelmert.AY = Solucion(1)
         ITransHelmert.BY = Solucion(2)
         ITransHelmert.cy = Solucion(3)

         Return ITransHelmert

      Catch ex As Exception
         ShowError("Proyeccion.transHelmert")
      End Try

   End Function

   ''' <summary>
   ''' Applies Geograficas to every vertex of a Polygon or Line, part by part, and builds a new
   ''' shape of the same kind; a Point is converted directly, a Points collection returns only its
   ''' first point converted, and any other object is returned unchanged. Nothing gives Nothing, and
   ''' a runtime error gives Nothing after ShowError.
   ''' </summary>
   Public Function ShapeGeograficas(nShape As Object, NuevoElipsoide As String) As Object
      On Error GoTo ErrorHandler
      Dim Shape_ As Object
      If nShape Is Nothing Then Return Shape_
      Dim nParts As Parts
      Dim nPart As Points
      Dim nPuntos As Points
      Dim nPuntoEntrada As Point
      Dim pPunto As Point
      Dim Tipo As Integer
      If TypeOf nShape Is Polygon Then
         Shape_ = New Polygon
         Tipo = ShapeTypeConstants.moShapeTypePolygon
      Else
         If TypeOf nShape Is Line Then
            Shape_ = New Line
            Tipo = ShapeTypeConstants.moShapeTypeLine
         Else
            If TypeOf nShape Is Point Then
               Return Geograficas(nShape, NuevoElipsoide)
            Else
               If TypeOf nShape Is Points Then
                  Return Geograficas(nShape.Item(0), NuevoElipsoide)
               Else
                  Return nShape
               End If
            End If
         End If
      End If
      nParts = nShape.Parts
      For Each nPart In nParts
         nPuntos = New Points
         For Each nPuntoEntrada In nPart
            pPunto = Geograficas(nPuntoEntrada, NuevoElipsoide)
            nPuntos.Add(pPunto, "")
            pPunto = Nothing
         Next
         ' Polygon rings are closed: the first converted vertex is appended again when the last
         ' one lies more than 0.00001 from it, a distance in output degrees here.
         If Tipo = ShapeTypeConstants.moShapeTypePolygon Then
            pPunto = New Point
            pPunto.X = nPuntos(0).X
            pPunto.Y = nPuntos(0).Y
            If pPunto.DistanceTo(nPuntos(nPuntos.Count - 1)) > 0.00001 Then
               nPuntos.Add(pPunto, "")
            End If
         End If
         Shape_.Parts.Add(nPuntos)
         nPuntos = Nothing
      Next
      Return Shape_

ErrorHandler:
      ShowError("Proyeccion.shapeGeograficas")
      Return Nothing
   End Function

   ''' <summary>
   ''' Same walk as ShapeGeograficas in the forward direction, with the same Point, Points and
   ''' pass-through rules; the closing tolerance applies to output meters here.
   ''' </summary>
   Public Function ShapeCartesianas(nShape As Object, ElipsoideOrigen As String) As Object
      On Error GoTo ErrorHandler
      Dim Shape_ As Object
      If nShape Is Nothing Then Return Shape_
      Dim nParts As Parts
      Dim nPart As Points
      Dim nPuntos As Points
      Dim nPuntoEntrada As Point
      Dim pPunto As Point
      Dim Tipo As Integer
      If TypeOf nShape Is Polygon Then
         Shape_ = New Polygon
         Tipo = ShapeTypeConstants.moShapeTypePolygon
      Else
         If TypeOf nShape Is Line Then
            Shape_ = New Line
            Tipo = ShapeTypeConstants.moShapeTypeLine
         Else
            If TypeOf nShape Is Point Then
               Return Cartesianas(nShape, ElipsoideOrigen)
            Else
               If TypeOf nShape Is Points Then
                  Return Cartesianas(nShape.Item(0), ElipsoideOrigen)
               Else
                  Return nShape
               End If
            End If
         End If
      End If
      nParts = nShape.Parts
      For Each nPart In nParts
         nPuntos = New Points
         For Each nPuntoEntrada In nPart
            pPunto = Cartesianas(nPuntoEntrada, ElipsoideOrigen)
            nPuntos.Add(pPunto, "")
            pPunto = Nothing
         Next
         ' A ring whose last vertex already matches its first within 0.00001 is left as it is, so
         ' no duplicate closing point is added.
         If Tipo = ShapeTypeConstants.moShapeTypePolygon Then
            pPunto = New Point
            pPunto.X = nPuntos(0).X
            pPunto.Y = nPuntos(0).Y
            If pPunto.DistanceTo(nPuntos(nPuntos.Count - 1)) > 0.00001 Then
               nPuntos.Add(pPunto, "")
            End If
         End If
         Shape_.Parts.Add(nPuntos)
         nPuntos = Nothing
      Next
      Return Shape_

ErrorHandler:
      ShowError("Proyeccion.shapeCartesianas")
      Return Nothing
   End Function

End Class
