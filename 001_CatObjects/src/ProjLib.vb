' Holds the numeric building blocks for ellipsoidal map projections, a grid-shift datum transform
' and conversions between projection codes. FNE0 to FNE3 turn a squared eccentricity into
' meridian-arc series coefficients. FNML uses those coefficients to compute an arc length, and
' FNPHI3 and PHI4 invert it back to latitude. FNQS and FNTS build the auxiliary quantities that
' FNPHI1 and FNPHI2 invert by iteration. gsbread opens three grid files once and keeps them in
' static fields behind one lock; et2ed calls it repeatedly to undo the shift. GetHusoSRS produces
' short codes that DameObjetoProyeccion and GetSRSHuso map back to EPSG numbers.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports CatObjects

Public Module ProjLib

    Const ZERO = 0.0
    Const HALFPI = 1.5707963267949
    Const PI = 3.14159265358979
    Const DGR = 0.017453292519943278
    Const HALF = 0.5
    Const ONE = 1.0
    Const TWO = 2.0
    Const THREE = 3.0
    Const FOUR = 4.0
    Const FIVE = 5.0
    Const SIX = 6.0
    Const SEVEN = 7.0
    Const EIGHT = 8.0
    Const NINE = 9.0
    Const TEN = 10.0

    ''' <summary>
    ''' Keyed by EPSG code and written only in the KeyNotFoundException handler of
    ''' DameObjetoProyeccion; Dictionary.Add throws if that code is already stored.
    ''' </summary>
    Private ColProyecciones As Dictionary(Of Integer, Proyeccion) = New Dictionary(Of Integer, Proyeccion)
    ''' <summary>
    ''' Parameters are untyped, so the comparison is late-bound; on a tie DB is returned.
    ''' </summary>
    Public Function DBLMAX(ByVal DA, ByVal DB) As Double
        If DA > DB Then
            DBLMAX = DA
        Else
            DBLMAX = DB
        End If
    End Function

    ''' <summary>
    ''' The sign comes from the hemisphere letter, in either case, and magnitudes are made absolute,
    ''' so a negative degree value cannot flip the sign twice. Any other letter leaves Fact at 0 and
    ''' the result is 0. Example: "s", 40, 30, 0 gives -(40 + 30/60) = -40.5.
    ''' </summary>
    Public Function ConvertToDoubleDegrees(ByVal FAC As String,
                                           ByVal Grados As Double, ByVal Minutos As Double, ByVal Segundos As Double)
        Dim Fact As Double
        FAC = UCase(FAC)
        Select Case FAC
            Case "N"
                Fact = 1.0
            Case "S"
                Fact = -1.0
            Case "E"
                Fact = 1.0
            Case "W"
                Fact = -1.0
            Case Else
        End Select
        ConvertToDoubleDegrees = Fact * (Math.Abs(Grados) + Math.Abs(Minutos) / 60.0 + Math.Abs(Segundos) / 3600.0)
    End Function

    Function FNARCSIN(ByVal con) As Double
        ' At |con| = 1 the division gives ±Infinity and Atan returns ±pi/2; beyond 1 the square
        ' root is NaN, which is why FNASIN clamps first.
        FNARCSIN = Math.Atan(con / Math.Sqrt(1.0 - con * con))
    End Function

    Function FNACOS(ByVal con) As Double
        FNACOS = Math.Acos(con)
    End Function

    ''' <summary>
    ''' Wraps a longitude in radians into [-pi, pi] by stepping 2pi toward zero; for example, 4.0
    ''' becomes 4.0 - 6.2832 = -2.2832. Inputs above 1000 leave the function at its default of 0.
    ''' </summary>
    Function FNADJL(ByVal lon) As Double
        If lon > 1000 Then
            Exit Function
        Else
            Const TGTPI = 6.28318530717958
            FNADJL = lon
            Do While Math.Abs(lon) > PI
                lon = lon - Math.Sign(lon) * TGTPI
                FNADJL = lon
            Loop
        End If
    End Function

    Function FNASIN(ByVal con) As Double
        ' Clamping lets a value that rounding pushed just past ±1 yield ±pi/2 instead of NaN.
        If Math.Abs(con) > ONE Then
            con = Math.Sign(con) * ONE
        End If

        FNASIN = FNARCSIN(con)
    End Function

    ''' <summary>
    ''' Meridian-arc series in the squared eccentricity. Only the second, fourth-order assignment
    ''' decides the result. Example: 0.0067 gives 1 - 0.001675 - 0.0000021 ≈ 0.998323.
    ''' </summary>
    Function FNE0(ByVal ECCNTS) As Double
        Const PV00 = 0.25
        Const PV01 = 1.25
        Const PV02 = 16.0
        FNE0 = 1.0 - PV00 * ECCNTS * (1.0 + ECCNTS / PV02 * (3.0 + PV01 * ECCNTS))
        FNE0 = 1.0 - 0.25 * ECCNTS - 3.0 * ECCNTS * ECCNTS / 64.0 - 5.0 * ECCNTS * ECCNTS * ECCNTS / 256.0 - _
        175.0 * ECCNTS * ECCNTS * ECCNTS * ECCNTS / 16384.0
    End Function

    Function FNE1(ByVal ECCNTS) As Double
        Const PV10 = 0.375
        Const PV11 = 0.25
        Const PV12 = 0.46875

        FNE1 = PV10 * ECCNTS * (1.0 + PV11 * ECCNTS * (1.0 + PV12 * ECCNTS))
        ' The expanded series replaces the product form above. Example: 0.0067 gives about
        ' 0.0025125 + 0.0000042 ≈ 0.0025167.
        FNE1 = 3.0 * ECCNTS / 8.0 + 3.0 * ECCNTS * ECCNTS / 32.0 + 45.0 * ECCNTS * ECCNTS * ECCNTS / 1024.0 - _
        1365.0 * ECCNTS * ECCNTS * ECCNTS * ECCNTS / 32768.0
    End Function

    Function FNE2(ByVal ECCNTS) As Double
        Const PV20 = 0.05859375
        Const PV21 = 0.75

        FNE2 = PV20 * ECCNTS * ECCNTS * (1.0 + PV21 * ECCNTS)
        ' The leading term is 15e⁴/256, so this coefficient is already second order in the squared
        ' eccentricity.
        FNE2 = 15 * ECCNTS * ECCNTS / 256.0 + 45.0 * ECCNTS * ECCNTS * ECCNTS / 1024.0 - _
        1155.0 * ECCNTS * ECCNTS * ECCNTS * ECCNTS / 32768.0
    End Function

    Function FNE3(ByVal ECCNTS) As Double
        Const PV30 = 0.0113932291666667

        ' Only the explicit third- and fourth-order terms make up the result.
        FNE3 = 35.0 * ECCNTS * ECCNTS * ECCNTS / 3072.0 + 1435.0 * ECCNTS * ECCNTS * ECCNTS * ECCNTS / 98304.0
    End Function

    Function FNE4(ByVal ECCENT) As Double
        ' Takes the eccentricity itself, not its square; with 0 it returns sqrt(1·1) = 1.
        FNE4 = Math.Sqrt((1.0 + ECCENT) ^ (1.0 + ECCENT) * (1.0 - ECCENT) ^ (1.0 - ECCENT))
    End Function

    ''' <summary>
    ''' Inverts FNQS for latitude by Newton steps, starting from the spherical solution asin(q/2).
    ''' Below an eccentricity of 1e-7 that start is returned at once and ECODE is left alone. On
    ''' convergence (step ≤ 1e-10) the value returned is the estimate before that last tiny step.
    ''' After 15 steps without convergence, ECODE becomes 21 through ByRef.
    ''' </summary>
    Function FNPHI1(ByVal ECCENT As Double, ByVal qs As Double, ByRef ECODE As Integer) As Double
        Const TOL = 0.0000001
        Const TOL1 = 0.0000000001
        Const N_ITER = 15
        Dim DPHI, SINPHI, COSPHI, CON, COM, DIV As Double
        Dim i As Integer

        FNPHI1 = FNASIN(HALF * qs)
        If ECCENT >= TOL Then
            Dim ESQ As Double = ECCENT * ECCENT
            DPHI = FNPHI1

            For i = 1 To N_ITER
                SINPHI = Math.Sin(DPHI)
                COSPHI = Math.Cos(DPHI)
                CON = ECCENT * SINPHI
                COM = 1.0 - CON * CON
                DIV = HALF * COM * COM / COSPHI * (qs / (1.0 - ESQ) - SINPHI / COM + _
                                    HALF / ECCENT * Math.Log((1.0 - CON) / (1.0 + CON)))
                DPHI = DPHI + DIV
                If (Math.Abs(DIV) <= TOL1) Then
                    Exit Function
                End If
                FNPHI1 = DPHI
            Next

            ECODE = 21
        End If
    End Function
    ''' <summary>
    ''' Inverts FNTS by fixed-point iteration, starting from the spherical latitude pi/2 -
    ''' 2·atan(t). The loop body always runs at least once, so the result is always assigned, and it
    ''' stops once a step is ≤ 1e-10.
    ''' </summary>
    Function FNPHI2(ByVal ECCENT As Double, ByVal ts As Double, ByVal ECODE As Integer) As Double
        Const TOL As Double = 0.0000000001
        Const N_ITER As Integer = 15
        Dim eccnth, phi, sinphi, dphi As Double
        Dim i As Integer
        eccnth = HALF * ECCENT
        phi = HALFPI - 2.0 * Math.Atan(ts)
        For i = 1 To N_ITER
            sinphi = Math.Sin(phi)
            dphi = HALFPI - 2.0 * Math.Atan(ts * ((1.0 - ECCENT * sinphi) / (1.0 + ECCENT * sinphi)) ^ eccnth) - phi
            phi += dphi
            FNPHI2 = phi
            If (Math.Abs(dphi) <= TOL) Then Exit For

        Next

        ECODE = 22

    End Function

    ''' <summary>
    ''' Inverts FNML: it repeats phi = (ml + E1 sin2φ - E2 sin4φ + E3 sin6φ)/E0, starting from phi =
    ''' ml, for at most 15 steps, and returns the last phi. Example: ml = 0 gives t = 0 on the first
    ''' pass and returns 0.
    ''' </summary>
    Function FNPHI3(ByVal ml As Double, ByVal E0 As Double, ByVal E1 As Double, ByVal E2 As Double, ByVal E3 As Double, ByVal ECODE As Integer) As Double
        Const conv As Double = 0.00000000001
        Const N_ITER As Integer = 15
        Dim s, t, phi As Double
        Dim i As Integer

        ECODE = ZERO
        phi = ml
        For i = 1 To N_ITER
            t = (ml + E1 * Math.Sin(TWO * phi) - E2 * Math.Sin(FOUR * phi) + E3 * Math.Sin(SIX * phi)) / E0 - phi
            phi += t
            FNPHI3 = phi
            If (Math.Abs(t) <= conv) Then Exit For

        Next

        ECODE = 23

        FNPHI3 = phi

    End Function

    ''' <summary>
    ''' Meridian distance from the equator to phi, per unit of semi-major axis; the series is odd in
    ''' phi, so phi = 0 gives 0 and -phi gives the negated value.
    ''' </summary>
    Function FNML(ByVal E0, ByVal E1, ByVal E2, ByVal E3, ByVal phi) As Double
        FNML = E0 * phi - E1 * Math.Sin(2.0 * phi) + E2 * Math.Sin(4.0 * phi) - _
                E3 * Math.Sin(6.0 * phi)
    End Function

    ''' <summary>
    ''' Returns cosφ / sqrt(1 - e²sin²φ); at the equator this is 1 for any eccentricity.
    ''' </summary>
    Function FNMS(ByVal ECCENT, ByVal sinphi, ByVal cosphi) As Double
        Dim con As Double

        con = ECCENT * sinphi
        FNMS = cosphi / Math.Sqrt(1.0 - con * con)
    End Function

    Function FNQS(ByVal ECCENT, ByVal sinphi, ByVal cosphi) As Double
        Const pv5 = 0.0000001
        ' Below 1e-7 the spherical limit 2·sinφ avoids dividing by ECCENT; at φ = pi/2 it gives 2.
        ' FNPHI1 starts its search from asin(q/2) to match this form.
        If ECCENT >= pv5 Then
            Dim con As Double

            con = ECCENT * sinphi
            FNQS = (1.0 - ECCENT * ECCENT) * (sinphi / (1.0 - con * con) - _
                      (0.5 / ECCENT) * Math.Log((1.0 - con) / (1.0 + con)))
        Else
            FNQS = 2.0 * sinphi
        End If
    End Function

    Function FNTS(ByVal ECCENT, ByVal phi, ByVal sinphi) As Double
        Dim con As Double

        con = ECCENT * sinphi
        con = ((1.0 - con) / (1.0 + con)) ^ (0.5 * ECCENT)
        ' At phi = pi/2, tan(0) makes the result 0; FNPHI2 recovers phi from this value.
        FNTS = Math.Tan(0.5 * (HALFPI - phi)) / con
    End Function

    ''' <summary>
    ''' Finds latitude by Newton steps, starting from phi = a. It returns the latitude in RESULT and
    ''' the C of the last evaluated phi. ECODE is 0 when a step falls to ≤ 1e-11, and 24 after 15
    ''' steps.
    ''' </summary>
    Sub PHI4(ByVal ECCNTS As Double, ByVal E0 As Double, ByVal E1 As Double, ByVal E2 As Double,
                       ByVal E3 As Double, ByVal a As Double, ByVal b As Double, ByRef C As Double,
                       ByRef ECODE As Integer, ByRef RESULT As Double)
        Const PV5 = 0.00000000001
        Const N_ITER = 15
        Dim phi, t, s, M, m0, sc2s, SC2, cl, cb, n, r, dphi As Double
        Dim i As Integer
        ECODE = ZERO
        phi = a
        For i = 1 To N_ITER
            s = Math.Sin(phi)
            t = Math.Tan(phi)
            C = t * Math.Sqrt(1.0 - ECCNTS * s * s)
            SC2 = Math.Sin(TWO * phi)
            M = E0 * phi - E1 * SC2 + E2 * Math.Sin(FOUR * phi) - E3 * Math.Sin(SIX * phi)
            m0 = E0 - TWO * E1 * Math.Cos(TWO * phi) + FOUR * E2 * Math.Cos(FOUR * phi) - _
                  SIX * E3 * Math.Cos(SIX * phi)
            ' sc2s is the residual of the equation being solved, and cl + cb is its derivative in
            ' phi; their ratio is the Newton correction.
            sc2s = TWO * M + C * (M * M + b) - TWO * a * (C * M + ONE)
            cl = ECCNTS * SC2 * (M * M + b - TWO * a * M) / (TWO * C)
            cb = TWO * (a - M) * (C * m0 - TWO / SC2) - TWO * m0
            dphi = sc2s / (cl + cb)
            phi += dphi
            RESULT = phi
            If (Math.Abs(dphi) <= PV5) Then Exit Sub
        Next

        ECODE = 24
    End Sub

    Function gsbread(Elipsoide As String, lon As Double, lat As Double, ByRef lonf As Double, ByRef latf As Double) As Boolean
        Static gridIgnIcc As GSBRead
        Static gridR2009 As GSBRead
        Static gridBalr As GSBRead
        ' Static, so one lock object serves every call; it serializes both the first load of the
        ' grids and every TransformaPunto call.
        Static [shared] As Object = New Object()
        Dim msg As String = ""
        Try
            SyncLock [shared] ' solo 1 hilo cada vez
                ' While any grid is missing, the files are checked again; the first two grids are
                ' kept once loaded, but the third is created anew each time this branch runs. A
                ' missing file returns False before any point is shifted.
                If gridIgnIcc Is Nothing OrElse gridR2009 Is Nothing OrElse gridBalr Is Nothing Then
                    Dim Dirapp = dirName(System.Windows.Forms.Application.ExecutablePath)
                    If ExisteFichero(Dirapp & "\Mapas\IgnIcc2005.gsb") Then
                        If gridIgnIcc Is Nothing Then gridIgnIcc = New GSBRead(Dirapp & "\Mapas\IgnIcc2005.gsb")
                    Else
                        msg = msg & vbCrLf & "No existe " & Dirapp & "\Mapas\IgnIcc2005.gsb"
                        Return False
                    End If
                    If ExisteFichero(Dirapp & "\Mapas\R2009V9.gsb") Then
                        If gridR2009 Is Nothing Then gridR2009 = New GSBRead(Dirapp & "\Mapas\R2009V9.gsb")
                    Else
                        msg = msg & vbCrLf & "No existe " & Dirapp & "\Mapas\R2009V9.gsb"
                        Return False
                    End If
                    If ExisteFichero(Dirapp & "\Mapas\BALR2009.gsb") Then
                        gridBalr = New GSBRead(Dirapp & "\Mapas\BALR2009.gsb")
                    Else
                        msg = msg & vbCrLf & "No existe " & Dirapp & "\Mapas\BALR2009.gsb"
                        Return False
                    End If

                Else
                    ' Once all three grids exist the files are not checked again, only the
                    ' Valido flag of gridIgnIcc.
                    If Not gridIgnIcc.Valido Then
                        Return False
                    End If
                End If


                Dim zonageo As Boolean = False
                ' Points with lon > 1 and 38 < lat < 40.4 use the third grid for every accepted
                ' ellipsoid name. Example: (2.5, 39.5) takes this branch, while (2.5, 41) falls to
                ' the general grids below.
                If lon > 1 Then
                    If lat > 38 And lat < 40.4 Then
                        zonageo = True
                        If Elipsoide = "ETRS89" Or Elipsoide = "WGS84" Then
                            gridBalr.TransformaPunto(lon, lat, lonf, latf)
                        ElseIf Elipsoide = "WGS84-2009" Then
                            gridBalr.TransformaPunto(lon, lat, lonf, latf)
                        Else
                            Throw New Exception("Elipsoide " & Elipsoide & " no programado")
                        End If

                        Return True
                    End If
                End If


                ' ETRS89 and WGS84 use the first grid, WGS84-2009 uses the second, and any other
                ' name throws.
                If Not zonageo Then
                    If Elipsoide = "ETRS89" Or Elipsoide = "WGS84" Then
                        gridIgnIcc.TransformaPunto(lon, lat, lonf, latf)
                    ElseIf Elipsoide = "WGS84-2009" Then
                        gridR2009.TransformaPunto(lon, lat, lonf, latf)
                    Else
                        Throw New Exception("Elipsoide " & Elipsoide & " no programado")
                    End If
                End If

                Return True

            End SyncLock

        Catch ex As Exception
            ' After the error is reported, the function reaches its end and returns the default
            ' False, leaving lonf and latf unchanged.
            ShowError("gsbread", ex, True)
        End Try

    End Function
    ' para deshacer la transformación usa shift inveso delol direct.
    ' lo itera 15 veces
    Function et2ed(Elipsoide As String, lon As Double, lat As Double, ByRef lonf As Double, ByRef latf As Double) As Boolean
        ' Inverts gsbread by fixed-point iteration. It guesses a source point, shifts it forward
        ' and moves the guess by the mismatch with the target, for up to 15 passes. Example with a
        ' constant shift of +0.001 in latitude and target 40.000: pass 1 shifts 40.000 to 40.001
        ' and the guess becomes 40 + (40 - 40.001) = 39.999; pass 2 shifts 39.999 to 40.000, both
        ' deltas are 0, and the loop exits.
        Dim lonAprox As Double = lon, latAprox As Double = lat
        Dim latRes As Double = lat, lonRes As Double = lon

        For intentos As Integer = 1 To 15
            Dim lonchange As Double, latchange As Double
            If gsbread(Elipsoide, lonAprox, latAprox, lonchange, latchange) Then
                If latchange <> 0 Then
                    Dim sumalat As Double = latAprox - latchange
                    Dim sumalon As Double = lonAprox - lonchange
                    ' The first pass subtracts the shift from the target; later passes subtract
                    ' only the remaining error between the shifted guess and the target.
                    If intentos = 1 Then
                        lonAprox = lonRes + sumalon     'copiamos valores validados
                        latAprox = latRes + sumalat
                    Else
                        Dim deltalon As Double = lonchange - lonRes  ' ajustamos con la diferencia
                        lonAprox -= deltalon
                        Dim deltalat As Double = latchange - latRes
                        latAprox -= deltalat

                        ' The loop stops only on an exact match; otherwise it ends after the 15th
                        ' pass with the latest guess.
                        If deltalon = 0 And deltalat = 0 Then Exit For
                    End If
                Else
                    ' A latitude change of exactly 0 ends the search with output (0, 0), and the
                    ' function still returns True.
                    latAprox = 0
                    lonAprox = 0
                    Exit For ' no permitimos ir debajo 
                End If
            Else
                ' A failed forward shift returns False, and lonf and latf keep whatever the caller
                ' passed in.
                Return False
            End If
        Next
        latf = latAprox
        lonf = lonAprox
        Return True
    End Function

#Region "Proyecciones"

    '' <summary>
    '' Recuperamos los distintos Objetos de proyección
    '' </summary>
    '' <param name="Identif">Identificador de la proyección O codigo del estilo</param>
    '' <returns></returns>
    '' <remarks></remarks>
    Public Function DameObjetoProyeccion(Identif As Integer, Optional conMensaje As Boolean = True) As Proyeccion
        Dim Proy As Proyeccion = Nothing
        Try
            ' Maps the short codes produced by GetHusoSRS to full EPSG numbers; codes not listed
            ' pass through unchanged, and 0 or 2002 mean no projection.
            Select Case Identif
                Case -2, 4258
                    Identif = 4258
                Case -1, 4230
                    Identif = 4230
                Case 27, 32627
                    Identif = 32627
                Case 28, 32628
                    Identif = 32628
                Case -29, 23029
                    Identif = 23029
                Case -30, 23030
                    Identif = 23030
                Case -31, 23031
                    Identif = 23031
                Case 29, 25829
                    Identif = 25829
                Case 30, 25830
                    Identif = 25830
                Case 31, 25831
                    Identif = 25831
                Case 32629
                    Identif = 32629
                Case 32630
                    Identif = 32630
                Case 32631
                    Identif = 32631
                Case 4326
                    Identif = 4326
                Case 3785
                    Identif = 3785
                Case 0, 2002
                    Return Nothing
            End Select
            ' A new Proyeccion is built on every call. It is returned only when PreDefinidas left
            ' a non-empty Elipsoide; a Nothing Elipsoide also compares equal to "" in VB, so that
            ' case returns Nothing too.
            Dim newP As Proyeccion = New Proyeccion
            newP.PreDefinidas(Identif, conMensaje)
            If newP.Elipsoide <> "" Then
                Proy = newP
            End If

        Catch ex As KeyNotFoundException
            Dim newP As Proyeccion = New Proyeccion
            ' This path always asks PreDefinidas to show messages, whatever conMensaje was.
            newP.PreDefinidas(Identif, True)
            ColProyecciones.Add(Identif, newP)
            Proy = newP
        Catch ex As Exception
            ' Any other exception is reported and the function returns Nothing.
            ShowError("DameObjetoProyeccion", ex, False)
        End Try
        Return Proy
    End Function


#End Region

#Region "Helmert"

    ''' <summary>
    ''' ETRS89 zones become the bare zone number (29 to 31), ED50 zones the negative number, WGS84
    ''' zones 27 and 28 their bare number, 4230 becomes -1 and 4258 becomes -2. WGS84 zones 29 to 31
    ''' keep the full code because the bare 29 to 31 already mean ETRS89. Unknown strings give 0,
    ''' which DameObjetoProyeccion treats as no projection.
    ''' </summary>
    Public Function GetHusoSRS(ByVal SRS As String) As Integer
        SRS = UCase(SRS)
        Select Case SRS
            Case "EPSG:32627"
                Return (27)
            Case "EPSG:32628"
                Return (28)
            Case "EPSG:32629"
                Return (32629)
            Case "EPSG:32630"
                Return (32630)
            Case "EPSG:32631"
                Return (32631)

            Case "EPSG:25829"
                Return (29)
            Case "EPSG:25830"
                Return (30)
            Case "EPSG:25831"
                Return (31)

            Case "EPSG:23029"
                Return (-29)
            Case "EPSG:23030"
                Return (-30)
            Case "EPSG:23031"
                Return (-31)

            Case "EPSG:4230"
                Return (-1)

            Case "EPSG:4326"
                Return (4326)
            Case "EPSG:4258"
                Return (-2)

            Case "EPSG:3785"
                Return (3785)

            Case Else
        End Select
        Return (0)
    End Function


    ''' <summary>
    ''' Accepts both short and full codes. Unlisted values fall to "EPSG:" plus the number, so 4326
    ''' gives "EPSG:4326" and 0 gives "EPSG:0". GetSRSHuso(GetHusoSRS("epsg:25830")) returns
    ''' "EPSG:25830".
    ''' </summary>
    Public Function GetSRSHuso(ByVal Huso As Integer) As String
        GetSRSHuso = ""
        Select Case Huso
            Case 27, 32627
                Return ("EPSG:32627")
            Case 28, 32628
                Return ("EPSG:32628")
            Case -29, 23029
                Return ("EPSG:23029")
            Case -30, 23030
                Return ("EPSG:23030")
            Case -31, 23031
                Return ("EPSG:23031")
            Case 29, 25829
                Return ("EPSG:25829")
            Case 30, 25830
                Return ("EPSG:25830")
            Case 31, 25831
                Return ("EPSG:25831")

            Case 32629
                Return ("EPSG:32629")
            Case 32630
                Return ("EPSG:32630")
            Case 32631
                Return ("EPSG:32631")

            Case -1
                Return ("EPSG:4230")
            Case -2, 4258
                Return ("EPSG:4258")
            Case 3785
                Return ("EPSG:3785")

            Case Else
                Return "EPSG:" & Huso.ToString.Trim
        End Select
    End Function

    ''' <summary>
    ''' Devuelve el código EPSG del valor del fichero PRJ
    ''' </summary>
    ''' <param name="Linea">Linea completa del .prj</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DameCodigoProyePRJ(ByVal Linea As String) As Integer
        ' The first pass tries every EPSG marker in the text and returns the first code between
        ' 23027 and 32631, so geographic codes such as 4326 are passed over in favour of a later
        ' projected one.
        Dim COD As Integer = 0
        Dim Pos As Integer
        Dim linid As String = Linea
        Pos = InStr(linid, "EPSG", CompareMethod.Binary)
        Do While Pos > 0
            ' Removing Pos + 6 characters drops everything up to and including "EPSG" and the
            ' three characters after it. In AUTHORITY["EPSG","25830"] those three are ",", which
            ' leaves 25830 at the front.
            linid = linid.Remove(0, Pos + 6)
            COD = Val(GetFirstWord(linid, """", True))
            If COD >= 23027 And COD <= 32631 Then Return COD
            Pos = InStr(linid, "EPSG", CompareMethod.Binary)
        Loop
        ' miramos por el nombre de la proyección
        linid = Linea
        If Left(linid, 3) = "GEO" Then
            GetFirstWord(linid, "GEOGCS[""", True)
        Else
            GetFirstWord(linid, "PROJCS[""", True)
        End If
        ' The name is cut just before its closing quote: Remove(Pos - 2) drops the character
        ' before the first comma and everything after it.
        Pos = InStr(linid, ",", CompareMethod.Binary)
        If Pos > 0 Then linid = linid.Remove(Pos - 2)
        Select Case linid
            Case "GCS_WGS84", "GCS_WGS_1984"
                Return (4326)
            Case "GCS_ETRS_1989", "ETRS89"
                Return (4258)
            Case "GCS_European_1950", "GCS_ED50", "GCS_ED_1950"
                Return (4230)
            Case "World_Mercator"
                Return (3785)
            Case "WGS_1984_UTM_Zone_27N", "WGS84_UTM_Zone_27N", "WGS84_UTM_zone_27N"
                Return (32627)
            Case "WGS_1984_UTM_Zone_28N", "WGS84_UTM_Zone_28N", "WGS84_UTM_zone_28N"
                Return (32628)
            Case "ED_1950_UTM_Zone_29N", "ED50_UTM_Zone_29N", "ED50_UTM_zone_29N"
                Return (23029)
            Case "ED_1950_UTM_Zone_30N", "ED50_UTM_Zone_30N", "ED50_UTM_zone_30N"
                Return (23030)
            Case "ED_1950_UTM_Zone_31N", "ED50_UTM_Zone_31N", "ED50_UTM_zone_31N"
                Return (23031)
            Case "ETRS_1989_UTM_Zone_29N", "ETRS89_UTM_Zone_29N", "ETRS89_UTM_zone_29N"
                Return (25829)
            Case "WGS_1984_UTM_Zone_29N", "WGS84_UTM_Zone_29N", "WGS84_UTM_zone_29N"
                Return (32629)
            Case "ETRS_1989_UTM_Zone_30N", "ETRS89_UTM_Zone_30N", "ETRS89_UTM_zone_30N"
                Return (25830)
            Case "WGS_1984_UTM_Zone_30N", "WGS84_UTM_Zone_30N", "WGS84_UTM_zone_30N"
                Return (32630)
            Case "ETRS_1989_UTM_Zone_31N", "ETRS89_UTM_Zone_31N", "ETRS89_UTM_zone_31N"
                Return (25831)
            Case "WGS_1984_UTM_Zone_31N", "WGS84_UTM_Zone_31N", "WGS84_UTM_zone_31N"
                Return (32631)

            Case "Popular Visualisation CRS / Mercator", "WGS 84 / Pseudo-Mercator"
                Return (3785)

            ' The zone comes from the two characters after ZONE, so zone 30 gives 23030. Without
            ' ZONE, the function returns whatever COD holds from the first pass, which is 0 or an
            ' out-of-range code.
            Case "1950 Based UT"
                linid = UCase(Linea)
                Pos = InStr(linid, "ZONE", CompareMethod.Binary)
                If Pos > 0 Then
                    linid = linid.Substring((Pos + 3))
                    linid = Trim(linid)
                    Return (23000 + MiVal(Left(linid, 2)))
                End If
                Return COD
        End Select

        Dim Huso As Integer = 0
        ' Last resort for any UTM name with ZONE. It adds 23000 when "ED50" appears after ZONE,
        ' 25800 for zones 29 and up, and 32600 otherwise. Example: "ZONE 30N" without ED50 gives
        ' 25830. When there is no UTM or ZONE, 0 is returned.
        If InStr(Linea, "UTM", CompareMethod.Binary) > 0 Then
            linid = UCase(Linea)
            Pos = InStr(linid, "ZONE", CompareMethod.Binary)
            If Pos > 0 Then
                linid = linid.Substring((Pos + 3))
                linid = Trim(linid)
                Huso = MiVal(Left(linid, 2))
                If InStr(linid, "ED50", CompareMethod.Binary) > 0 Then
                    Huso = Huso + 23000
                ElseIf Huso >= 29 Then
                    Huso = Huso + 25800
                Else
                    Huso = Huso + 32600
                End If
            End If

        End If
        Return Huso
    End Function

#End Region


End Module
