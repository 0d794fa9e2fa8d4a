''' <summary>
''' Holds a grid-shift file in memory. MatPuntos holds the nodes of every subgrid, and PosMat says
''' where each subgrid starts. Arrays are sized 2 and indexed from 1, so at most two subgrids fit.
''' </summary>
Public Class GSBRead


    ''' <summary>
    ''' One node record is four Singles, 16 bytes. That size is why the loader skips nlon * nlat *
    ''' 16 bytes per subgrid.
    ''' </summary>
    Private Structure Nodo
        Dim ilat As Single
        Dim ilon As Single
        Dim plat As Single
        Dim plon As Single
    End Structure

    ''' <summary>
    ''' Every header field is an 8-character label followed by 8 bytes of value. An Int32 value is
    ''' followed by a padding Int32 to fill those 8 bytes.
    ''' </summary>
    Private Structure header_mia
        Dim eti1 As String ' 3 Number of overview records
        Dim NUM_OREC As Integer
        Dim padding1 As Integer
        Dim eti2 As String ' 5 Number of subrecords
        Dim NUM_SREC As Integer
        Dim padding2 As Integer
        Dim eti3 As String ' 6 Number of subfiles
        Dim NUM_FILE As Integer
        Dim padding3 As Integer
        Dim eti4 As String ' 7 GS Type
        Dim GS_TYPE As String
        Dim eti5 As String ' 8 Version
        Dim Version As String
        Dim eti6 As String ' 9 System F
        Dim SYSTEM_F As String
        Dim eti7 As String ' 10 System T
        Dim SYSTEM_T As String
        Dim eti8 As String ' 11 MAJOR_F
        Dim MAJOR_F As Double
        Dim eti9 As String ' 12 MINOR_F
        Dim MINOR_F As Double
        Dim eti10 As String ' 13 MAJOR_T
        Dim MAJOR_T As Double
        Dim eti11 As String ' 14 MINOR_T
        Dim MINOR_T As Double
    End Structure
    ''' <summary>
    ''' Uses the same label-plus-8-byte layout as the file header. Bounds and increments are
    ''' compared against arc seconds in TransformaPunto, so they must be in those units.
    ''' </summary>
    Private Structure sub_grid
        Dim eti1 As String ' 1 SUB_NAME
        Dim SUB_NAME As String
        Dim eti2 As String ' 2 PARENT
        Dim PARENT As String
        Dim eti3 As String ' 3 CREATED
        Dim CREATED As String
        Dim eti4 As String ' 4 UPDATED
        Dim UPDATED As String
        Dim eti5 As String ' 5 S_LAT
        Dim S_LAT As Double ' la latitud más al sureste del grid. En radianes.
        Dim eti6 As String ' 6 N_LAT
        Dim N_LAT As Double ' la latitud más al noreste del grid. En radianes.
        Dim eti7 As String ' 7 E_LONG
        Dim E_LONG As Double ' la longitud más al sureste del grid. En radianes.
        Dim eti8 As String ' 8 W_LONG
        Dim W_LONG As Double ' la longitud más al noroeste del grid. En radianes.
        Dim eti9 As String ' 9 LAT_INC
        Dim LAT_INC As Double ' la diferencia en latitud entre los puntos del grid. 
        ' En el grid de España sale +3.3 segundos de arco.
        Dim eti10 As String ' 10 LONG_INC
        Dim LONG_INC As Double ' la diferencia en longitud entre los puntos del grid 
        ' En el grid de España sale -7.5 segundos de arco.
        Dim eti11 As String ' 11 GSCOUNT
        Dim GSCOUNT As Integer ' coincide con NumeroFilasGrid (SUB_GRID.N_LAT-SUB_GRID.S_LAT) / SUB_GRID.LAT_INC) + 1 
        ' x NumeroColumnasGrid(SUB_GRID.W_LONG-SUB_GRID.E_LONG) / SUB_GRID.LONG_INC) + 1.
        Dim padding As Integer ' no se para que pone un padding aquí. Es un numero que se repite muchas veces y tiene una letra. No estoy segura.
    End Structure
    ''' <summary>
    ''' Nodes of all subgrids stored back to back and indexed row by row, NumeroColumnasGrid nodes
    ''' per row. ReDim leaves one spare slot past the last node.
    ''' </summary>
    Private MatPuntos() As Nodo
    ''' <summary>
    ''' PosMat(i) is the zero-based index in MatPuntos of the first node of subgrid i.
    ''' </summary>
    Private PosMat() As Integer
    Private mvarFilename As String
    Private Const nrejs As Integer = 2

    ' Datos del fichero, leidos de la cabeceraç
    Private Cabecera As header_mia
    ' La primera tiene un array de subredes. Cada subred tiene una cabecera
    Private Posicion() As Integer
    ' Ahora creo un array con las cabeceras (no les hago bucle, pero creo que no molesta)
    Private ggrid() As sub_grid
    ''' <summary>
    ''' Becomes True only after the whole file has been read. A failed transformation confirmed with
    ''' OK sets it back to False.
    ''' </summary>
    Private mvarValido As Boolean


    Public ReadOnly Property Valido() As Boolean
        Get
            Return mvarValido
        End Get
    End Property
    ''' <summary>
    ''' Reads the fixed overview header from the start of the stream. Shows a message and returns
    ''' False when NUM_FILE is zero or any read throws, such as on a file shorter than the header.
    ''' </summary>
    Private Function Leecabecera(br As IO.BinaryReader) As Boolean
        Try
            Leecabecera = False

            ' ReadChars(8) takes 8 bytes only while labels are single-byte text, and the fixed
            ' offsets below rely on that.
            Cabecera.eti1 = br.ReadChars(8)
            Cabecera.NUM_OREC = br.ReadInt32
            Cabecera.padding1 = br.ReadInt32

            Cabecera.eti2 = br.ReadChars(8)
            Cabecera.NUM_SREC = br.ReadInt32
            Cabecera.padding2 = br.ReadInt32

            Cabecera.eti3 = br.ReadChars(8)
            Cabecera.NUM_FILE = br.ReadInt32
            Cabecera.padding3 = br.ReadInt32

            Cabecera.eti4 = br.ReadChars(8)
            Cabecera.GS_TYPE = br.ReadChars(8)

            Cabecera.eti5 = br.ReadChars(8)
            Cabecera.Version = br.ReadChars(8)

            Cabecera.eti6 = br.ReadChars(8)
            Cabecera.SYSTEM_F = br.ReadChars(8)

            Cabecera.eti7 = br.ReadChars(8)
            Cabecera.SYSTEM_T = br.ReadChars(8)

            Cabecera.eti8 = br.ReadChars(8)
            Cabecera.MAJOR_F = br.ReadDouble

            Cabecera.eti9 = br.ReadChars(8)
            Cabecera.MINOR_F = br.ReadDouble

            Cabecera.eti10 = br.ReadChars(8)
            Cabecera.MAJOR_T = br.ReadDouble

            Cabecera.eti11 = br.ReadChars(8)
            Cabecera.MINOR_T = br.ReadDouble
            ' A file with no subgrids leaves nothing to interpolate, so loading stops here.
            If Cabecera.NUM_FILE = 0 Then
                MessageBox.Show("El fichero " & mvarFilename & Environment.NewLine & "está vacío. El fichero debe existir para que SIGCA pueda hacer correctamente sus cálculos" & Environment.NewLine & "El programa se apagará para evitar problemas.")
                Leecabecera = False
                Exit Function
            End If
            Leecabecera = True
        Catch ex As Exception
            MessageBox.Show("El fichero " & mvarFilename & Environment.NewLine & "tiene errores en la cabecera. El fichero debe existir para que SIGCA pueda hacer correctamente sus cálculos" & Environment.NewLine & "El programa se apagará para evitar problemas.")
            Leecabecera = False
        End Try
    End Function
    ''' <summary>
    ''' Reads one subgrid header. On a read error it reports through ShowError and rethrows, so
    ''' loading stops.
    ''' </summary>
    Private Function Leeggrid(br As IO.BinaryReader) As sub_grid
        Try

            Leeggrid.eti1 = br.ReadChars(8)
            Leeggrid.SUB_NAME = br.ReadChars(8)
            Leeggrid.eti2 = br.ReadChars(8)
            Leeggrid.PARENT = br.ReadChars(8)
            Leeggrid.eti3 = br.ReadChars(8)
            Leeggrid.CREATED = br.ReadChars(8)
            Leeggrid.eti4 = br.ReadChars(8)
            Leeggrid.UPDATED = br.ReadChars(8)
            Leeggrid.eti5 = br.ReadChars(8)
            Leeggrid.S_LAT = br.ReadDouble
            Leeggrid.eti6 = br.ReadChars(8)
            Leeggrid.N_LAT = br.ReadDouble
            Leeggrid.eti7 = br.ReadChars(8)
            Leeggrid.E_LONG = br.ReadDouble
            Leeggrid.eti8 = br.ReadChars(8)
            Leeggrid.W_LONG = br.ReadDouble
            Leeggrid.eti9 = br.ReadChars(8)
            Leeggrid.LAT_INC = br.ReadDouble
            Leeggrid.eti10 = br.ReadChars(8)
            Leeggrid.LONG_INC = br.ReadDouble
            Leeggrid.eti11 = br.ReadChars(8)
            Leeggrid.GSCOUNT = br.ReadInt32
            Leeggrid.padding = br.ReadInt32
        Catch ex As Exception
            ShowError("Leeggrid", ex, True)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reads one 16-byte node. The order of the four Singles must match the file.
    ''' </summary>
    Private Function Leenodo(br As IO.BinaryReader) As Nodo
        Try
            Leenodo.ilat = br.ReadSingle
            Leenodo.ilon = br.ReadSingle
            Leenodo.plat = br.ReadSingle
            Leenodo.plon = br.ReadSingle
        Catch ex As Exception
            ShowError("Leenodo", ex, True)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Converts decimal degrees by bilinear interpolation of the shifts at the four nodes around
    ''' the point, in the finest subgrid that holds it.
    ''' </summary>
    Public Sub TransformaPunto(lon As Double, lat As Double, ByRef lonf As Double, ByRef latf As Double)
        ' http://www.icc.cat/vissir2/Posar_Content/e_QUADERN/pdf/A07.pdf  pag 11
        ' este cálculo busca cuatro puntos en el grid que permiten evaluar el polinomio y hallar ancho y largo
        Dim i As Integer
        Dim lonSECs(2) As Integer ' posición en segundos de arco de la longitud
        Dim latSECs(2) As Integer ' posición en segundos de arco de la latitud
        Dim NumeroFilasGrid(2) As Integer
        Dim NumeroColumnasGrid(2) As Integer
        Dim pos4(4) As Integer
        Dim PuntosTr(4) As Nodo
        Dim N As Integer
        N = 0
        ' Any runtime error below, including an index outside the node array, goes to the prompt
        ' at Salir.
        On Error GoTo Salir
        ' la granularidad de lo que se busca es minimizar el error.
        Dim GranularidadMin As Integer = 1000000
        ' The grid counts longitude positive to the west, so the sign is flipped here and flipped
        ' back on the result.
        lon = -lon
        ' la conversión de grados a segundos puede ser una fuente de error
        lon = lon * 3600
        ' Grid bounds and increments are compared in arc seconds, hence the factor 3600. For
        ' example, 40.5 degrees becomes 145800.
        lat = lat * 3600

        For i = 1 To Cabecera.NUM_FILE
            ' determinamos dentro de qué sub_grid está
            ' Cada celda se establece entre dos puntos del grid. Si n es el nº de puntos en el grid
            ' El nº de celdas es n-1.
            ' este es el nº de puntos de la fila. El nº de celdas es uno menos
            NumeroFilasGrid(i) = 1 + Math.Round((ggrid(i).N_LAT - ggrid(i).S_LAT) / ggrid(i).LAT_INC)
            ' Node counts per column and row. Math.Round absorbs floating error in span /
            ' increment. These must match the counts in New exactly, or node indexes shift.
            NumeroColumnasGrid(i) = 1 + Math.Round((ggrid(i).W_LONG - ggrid(i).E_LONG) / ggrid(i).LONG_INC)
            ' estos son los números de fila y columnas que contienen la posición dentro del grid
            latSECs(i) = 1 + Math.Floor((lat - ggrid(i).S_LAT) / ggrid(i).LAT_INC)
            ' 1-based row and column of the cell's lower corner. With S_LAT 144000, LAT_INC 300
            ' and lat 145850, Floor(6.17) = 6, so the row is 7.
            lonSECs(i) = 1 + Math.Floor((lon - ggrid(i).E_LONG) / ggrid(i).LONG_INC)
            ' Estoy calculando en que celda está.
            If latSECs(i) > 0 And lonSECs(i) > 0 And latSECs(i) < NumeroFilasGrid(i) And lonSECs(i) < NumeroColumnasGrid(i) Then
                ' la condición de que lonSecs <NumeroColumnas -2 es para evitar que si está en la última columna del puzzle
                ' yo le voy a buscar 3 puntos más a la derecha y me salgo del grid. Este problema no se da con el primer
                ' grid de la península porque abarca de -9.5" a +4.5" y no llega a +6". En cambio, en Canarias llega a +11.5"
                ' Para evitar esta exclusión pogo una condición que no es mágica. Puede no ser universal
                ' pero me funciona OK
                If (i = 2 And lonSECs(i) < NumeroColumnasGrid(i) - 2) Or i <> 2 Then
                    ' Among subgrids holding the point, the smallest LAT_INC wins, and on a tie
                    ' the earlier one stays. GranularidadMin is an Integer, so the stored
                    ' increment is rounded to whole seconds.
                    If ggrid(i).LAT_INC < GranularidadMin Then
                        GranularidadMin = ggrid(i).LAT_INC
                        N = i
                    End If
                End If
            End If
        Next
        ' los cuatro puntos que limitan el entorno tienen estas posiciones
        If N Then
            ' únicamente realizo los cálculos si está dentro de las fronteras de algun subgrid
            pos4(1) = NumeroColumnasGrid(N) * (latSECs(N) - 1) + lonSECs(N)
            ' The four corners are numbered 1-based, row by row: lower corner, next column, next
            ' row, diagonal. With 10 columns, row 7 and column 3, they are 63, 64, 73, 74.
            pos4(2) = pos4(1) + 1
            pos4(3) = pos4(1) + NumeroColumnasGrid(N)
            pos4(4) = pos4(3) + 1
            For i = 1 To 4
                ' PosMat(N) maps the subgrid's 1-based node number onto the shared zero-based
                ' array.
                PuntosTr(i) = MatPuntos(PosMat(N) + (pos4(i) - 1))
            Next
            ' ahora debo pasar la posición a segundos. Ya la tengo dividida en enteros y resto (latparte,lonparte)
            ' las variables con parte son la posición en segundos de la latitud y longitud de los Cuatro puntos que me interesan.
            Dim S_LATparte As Double = ggrid(N).S_LAT + (latSECs(N) - 1) * ggrid(N).LAT_INC
            ' Lower corner of the cell, in arc seconds: 144000 + 6 * 300 = 145800.
            Dim E_LONGparte As Double = ggrid(N).E_LONG + (lonSECs(N) - 1) * ggrid(N).LONG_INC
            ' parte entera de las coordenadas en "unidades" segundos
            Dim latparte As Double = (lat - S_LATparte) / ggrid(N).LAT_INC
            ' Both are fractions of the cell, from 0 up to below 1. For latitude, (145850 -
            ' 145800) / 300 = 0.167.
            Dim lonparte As Double = (lon - E_LONGparte) / ggrid(N).LONG_INC
            ' Una vez tengo los cuatro puntos en el ggrid realizo el cálculo de la corrección lineal
            ' el valor corregido es este:
            Dim a2 As Double = PuntosTr(1).ilat
            ' a2 is the corner shift, a3 and a4 the slopes along longitude and latitude, and a5
            ' the cross term. At each corner the result equals that node's value. Shifts are in
            ' arc seconds.
            Dim a3 As Double = PuntosTr(2).ilat - PuntosTr(1).ilat
            Dim a4 As Double = PuntosTr(3).ilat - PuntosTr(1).ilat
            Dim a5 As Double = PuntosTr(1).ilat + PuntosTr(4).ilat - PuntosTr(2).ilat - PuntosTr(3).ilat
            Dim deltalat As Double = a2 + a3 * lonparte + a4 * latparte + a5 * lonparte * latparte
            latf = lat + deltalat

            ' Same formula for the longitude shift, added in the flipped-sign longitude.
            a2 = PuntosTr(1).ilon
            a3 = PuntosTr(2).ilon - PuntosTr(1).ilon
            a4 = PuntosTr(3).ilon - PuntosTr(1).ilon
            a5 = PuntosTr(1).ilon + PuntosTr(4).ilon - PuntosTr(2).ilon - PuntosTr(3).ilon
            Dim deltalon As Double = a2 + a3 * lonparte + a4 * latparte + a5 * lonparte * latparte
            lonf = lon + deltalon
        Else
            ' Outside every subgrid: (0, 0) tells the callers there is no grid value.
            lonf = 0 : latf = 0
        End If
        ' Undo the sign flip, then convert arc seconds back to degrees.
        lonf = -lonf

        latf = latf / 3600
        lonf = lonf / 3600
        ' Keeps the normal path out of the error prompt.
        Exit Sub
Salir:
        ' Only OK marks the object invalid. Cancel leaves Valido as it was.
        If MessageBox.Show("Ha habido un error transformando una coordenada entre ED50 y ETRS89." & Environment.NewLine & "Si está haciendo cambios en base de datos esto puede provocar errores." & Environment.NewLine & "¿Desea cerrar inmediatamente el programa para evitar problemas?", "", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = Windows.Forms.DialogResult.OK Then
            mvarValido = False
        End If
    End Sub

    ''' <summary>
    ''' Builds a reader with no file loaded. Valido stays False.
    ''' </summary>
    Public Sub New()
        ReDim PosMat(2)
        ReDim Posicion(2)
        ReDim ggrid(2)
        mvarValido = False
    End Sub

    ''' <summary>
    ''' Loads the whole file. An error opening the file is not caught here and reaches the caller. A
    ''' header failure closes the stream and leaves Valido False.
    ''' </summary>
    Public Sub New(NombreFichero As String)
        ReDim PosMat(2) ' para acumular los números de nodo acumulados que los separan en el array
        ReDim Posicion(2)
        ReDim ggrid(2)
        Dim inicio As Integer = 0
        Dim br As IO.BinaryReader

        ' FileShare.ReadWrite lets other processes open the file for reading or writing while it
        ' is open here.
        Dim stream As New IO.FileStream(NombreFichero, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        Try
        mvarFilename = NombreFichero
        br = New IO.BinaryReader(stream)

        If Leecabecera(br) = False Then
            mvarValido = False
            stream.Close()
            stream.Dispose()
            Exit Sub
        End If
        '---cabecera----------------------------------------------------------
        ' ahora voy a leer las cabeceras de las subregiones
        For i = 1 To Cabecera.NUM_FILE
            ' First pass reads each subgrid header and notes where its nodes start. Headers and
            ' node blocks must alternate in the file.
            ggrid(i) = Leeggrid(br)
            Posicion(i) = CInt(stream.Position) ' tendría que ser stream.contains pero no funciona
            ' Incremento ahora la posición del fichero para saltar los nodos de la subred
            Dim nlon As Integer
            Dim nlat As Integer
            nlon = CInt(1 + Math.Round((ggrid(i).W_LONG - ggrid(i).E_LONG) / ggrid(i).LONG_INC))
            nlat = CInt(1 + Math.Round((ggrid(i).N_LAT - ggrid(i).S_LAT) / ggrid(i).LAT_INC))
            ' Each node is 16 bytes, so this lands on the next subgrid header.
            stream.Position = Posicion(i) + (nlon * nlat * 16)
            ' Acumulo en array. Al revés que en la primera pasada
            PosMat(i) = inicio
            inicio = inicio + nlon * nlat
        Next
        'la tercera pasada trae configurada la matriz de puntos y los lee
        ReDim MatPuntos(inicio)
        For i = 1 To Cabecera.NUM_FILE
            ' Second pass seeks back to each node block and copies it in order. Leenodo must
            ' consume exactly 16 bytes, matching the skip above.
            stream.Position = Posicion(i)
            Dim nlon As Integer
            Dim nlat As Integer
            Dim Tope As Integer
            nlon = CInt(1 + Math.Round((ggrid(i).W_LONG - ggrid(i).E_LONG) / ggrid(i).LONG_INC))
            nlat = CInt(1 + Math.Round((ggrid(i).N_LAT - ggrid(i).S_LAT) / ggrid(i).LAT_INC))
            Tope = nlon * nlat
            For j = 1 To Tope
                MatPuntos(PosMat(i) + j - 1) = Leenodo(br)
            Next
        Next
        ' A read error inside Leenodo is reported and rethrown, so Valido stays False.
        br.Close()
        stream.Close()
        stream.Dispose()

        mvarValido = True
        Finally
            stream.Dispose()
        End Try
    End Sub

End Class
