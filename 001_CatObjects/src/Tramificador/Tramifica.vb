Option Explicit On 
Option Strict On

Imports System.Runtime.InteropServices

Namespace Tramificador
    ''' <summary>
    ''' Wrapper around a native object handle from the tramificador library. Every call passes
    ''' mvarObjeto as its first argument.
    ''' </summary>
    Friend Class Tramifica

        ''' <summary>
        ''' Holds the handle returned by CreaObjeto or CreaObjetoVacio. Clear treats IntPtr.Zero as
        ''' no object.
        ''' </summary>
        Dim mvarObjeto As IntPtr
        ' Propiedades privadas
        Dim mvarPrecision As Double
        Dim mvarTolPuntos As Double
        Dim mvarTolLineas As Double
        Dim mvarTolRedondeo As Double
        Dim mvarXOffset As Double
        Dim mvarYOffset As Double
        ''' <summary>
        ''' Kept as Integer, not Boolean, because it is passed to the library as an Integer.
        ''' </summary>
        Dim mvarPrimeraLineaRigida As Integer

        ' Declaraciones de la librería
        Private Declare Ansi Function mvarCreaObjeto Lib "tramificador" Alias "CreaObjeto" _
            (ByVal Precision As Double, _
             ByVal TolPuntos As Double, _
             ByVal TolLineas As Double, _
             ByVal TolRedondeo As Double, _
             ByVal XOffset As Double, _
             ByVal YOffset As Double, _
             ByVal PrimeraLineaRigida As Integer) As IntPtr
        Private Declare Ansi Function BorraObjetoTramificador Lib "tramificador" Alias "BorraObjeto" _
            (ByVal objeto As IntPtr) As Integer
        ''' <summary>
        ''' Partes, X and Y are ByRef, so the library receives the address of what is passed.
        ''' TTGGSS, NumPartes and NumPuntos go in by value.
        ''' </summary>
        Private Declare Ansi Function mvarAddPoliLinea Lib "tramificador" Alias "AddPoliLinea" _
            (ByVal objeto As IntPtr, _
             ByVal TTGGSS As Integer, _
             ByVal NumPartes As Integer, _
             ByVal NumPuntos As Integer, _
             ByRef Partes As Integer, _
             ByRef X As Double, _
             ByRef Y As Double) As Integer
        ''' <summary>
        ''' Binds the same AddPoliLinea export a second time, taking raw pointers for Partes, X and
        ''' Y. Its argument order must stay identical to mvarAddPoliLinea.
        ''' </summary>
        Private Declare Ansi Function mvarAddPoliLineaPtr Lib "tramificador" Alias "AddPoliLinea" _
            (ByVal objeto As IntPtr, _
             ByVal TTGGSS As Integer, _
             ByVal NumPartes As Integer, _
             ByVal NumPuntos As Integer, _
             ByVal Partes As IntPtr, _
             ByVal X As IntPtr, _
             ByVal Y As IntPtr) As Integer
        ''' <summary>
        ''' Every argument after objeto is ByRef, so the library writes its results into the
        ''' caller's variables. The other Get declarations below follow the same pattern.
        ''' </summary>
        Private Declare Ansi Function mvarGetTramo Lib "tramificador" Alias "GetTramo" _
            (ByVal objeto As IntPtr, _
             ByRef TTGGSS As Integer, _
             ByRef NumPartes As Integer, _
             ByRef NumPuntos As Integer, _
             ByRef Partes As Integer, _
             ByRef X As Double, _
             ByRef Y As Double) As Integer
        Private Declare Ansi Function mvarEjecutaTramificacion Lib "tramificador" Alias "EjecutaTramificacion" _
            (ByVal objeto As IntPtr) As Integer
        Private Declare Ansi Function mvarGetPoliLinea Lib "tramificador" Alias "GetPoliLinea" _
            (ByVal objeto As IntPtr, _
             ByRef TTGGSS As Integer, _
             ByRef NumPartes As Integer, _
             ByRef NumPuntos As Integer, _
             ByRef Partes As Integer, _
             ByRef X As Double, _
             ByRef Y As Double) As Integer
        Private Declare Ansi Function mvarGetPoligono Lib "tramificador" Alias "GetPoligono" _
            (ByVal objeto As IntPtr, _
             ByRef NumPartes As Integer, _
             ByRef NumPuntos As Integer, _
             ByRef Partes As Integer, _
             ByRef X As Double, _
             ByRef Y As Double) As Integer
        ''' <summary>
        ''' The centre coordinates go in by value. Only the counts and the Partes, X and Y buffers
        ''' are ByRef.
        ''' </summary>
        Private Declare Ansi Function mvarGetPoligonoCentroide Lib "tramificador" Alias "GetPoligonoCentroide" _
            (ByVal objeto As IntPtr, _
             ByVal CentroX As Double, _
             ByVal CentroY As Double, _
             ByRef NumPartes As Integer, _
             ByRef NumPuntos As Integer, _
             ByRef Partes As Integer, _
             ByRef X As Double, _
             ByRef Y As Double) As Integer
        Private Declare Ansi Function mvarGetDangle Lib "tramificador" Alias "GetDangle" _
            (ByVal objeto As IntPtr, _
             ByRef TTGGSS As Integer, _
             ByRef NumPartes As Integer, _
             ByRef NumPuntos As Integer, _
             ByRef Partes As Integer, _
             ByRef X As Double, _
             ByRef Y As Double) As Integer
        Private Declare Ansi Function mvarPlancharVertices Lib "tramificador" Alias "PlancharVertices" _
        (ByVal objeto As IntPtr) As Integer
        Private Declare Ansi Function mvarConstruyePoligonos Lib "tramificador" Alias "ConstruyePoligonos" _
            (ByVal objeto As IntPtr, _
             ByVal Mascara As Integer) As Integer
        ''' <summary>
        ''' X and Y are ByRef, so any change the library makes to the point is seen by the caller.
        ''' </summary>
        Private Declare Ansi Function mvarPlanchaPunto Lib "tramificador" Alias "PlanchaPunto" _
           (ByVal objeto As IntPtr, _
            ByRef X As Double, _
            ByRef Y As Double, _
            ByVal Tolerancia As Double) As Integer
        Private Declare Ansi Function mvarGetPoligonoComplementario Lib "tramificador" Alias "GetPoligonoComplementario" _
           (ByVal objeto As IntPtr, _
            ByRef NumPartes As Integer, _
            ByRef NumPuntos As Integer, _
            ByRef Partes As Integer, _
            ByRef X As Double, _
            ByRef Y As Double) As Integer

        Private Declare Ansi Function mvarClear Lib "tramificador" Alias "Clear" _
            (ByVal objeto As IntPtr) As Integer
        Private Declare Ansi Function mvarCreaObjetoVacio Lib "tramificador" Alias "CreaObjetoVacio" _
            () As IntPtr
        Private Declare Ansi Function mvarSetTolLineas Lib "tramificador" Alias "SetTolLineas" _
            (ByVal objeto As IntPtr, _
             ByVal TolLineas As Double) As Integer
        Private Declare Ansi Function mvarSetTolPuntos Lib "tramificador" Alias "SetTolPuntos" _
             (ByVal objeto As IntPtr, _
             ByVal TolPuntos As Double) As Integer
        Private Declare Ansi Function mvarSetTolRedondeo Lib "tramificador" Alias "SetTolRedondeo" _
            (ByVal objeto As IntPtr, _
             ByVal TolRedondeo As Double) As Integer
        Private Declare Ansi Function mvarSetXOffset Lib "tramificador" Alias "SetXOffset" _
            (ByVal objeto As IntPtr, _
             ByVal XOffset As Double) As Integer
        Private Declare Ansi Function mvarSetYOffset Lib "tramificador" Alias "SetYOffset" _
            (ByVal objeto As IntPtr, _
             ByVal YOffset As Double) As Integer
        Private Declare Ansi Function mvarSetPrecision Lib "tramificador" Alias "SetPrecision" _
            (ByVal objeto As IntPtr, _
             ByVal Precision As Double) As Integer
        Private Declare Ansi Function mvarSetPrimeraLineaRigida Lib "tramificador" Alias "SetPrimeraLineaRigida" _
            (ByVal objeto As IntPtr, _
             ByVal PrimeraLineaRigida As Integer) As Integer

        ''' <summary>
        ''' Returns a new handle as Integer without storing it in mvarObjeto, so this instance keeps
        ''' using its own object.
        ''' </summary>
        Public Function CreaObjetoVacio() As Integer
            CreaObjetoVacio = CType(mvarCreaObjetoVacio(), Integer)
        End Function
        Public Function Clear() As Integer
            Try

                ' With no handle the library is not called and 1 is returned.
                If mvarObjeto <> IntPtr.Zero Then
                    Clear = mvarClear(mvarObjeto)
                Else
                    Clear = 1
                    Exit Function
                End If

            Catch ex As Exception
                ' If an exception is caught, the function returns 0, the Integer default.
                ShowError("Clear", ex, True)
            End Try
        End Function
        ' Propiedades
        ' -----------
        Public Property Precision() As Double
            Get
                ' Get returns the cached field and never reads the value back from the library.
                Precision = mvarPrecision
            End Get
            Set(ByVal Value As Double)
                ' The cached copy is updated before the library call, so it changes even if that
                ' call fails.
                mvarPrecision = Value
                ' ¿ Y SI YA SE HA CREADO ? -> pasar valor a la librería
                Call mvarSetPrecision(mvarObjeto, Value)
            End Set
        End Property
        Public Property TolPuntos() As Double
            Get
                TolPuntos = mvarTolPuntos
            End Get
            Set(ByVal Value As Double)
                mvarTolPuntos = Value
                ' ¿ Y SI YA SE HA CREADO ? -> pasar valor a la librería
                Call mvarSetTolPuntos(mvarObjeto, Value)
            End Set
        End Property
        Public Property TolLineas() As Double
            Get
                TolLineas = mvarTolLineas
            End Get
            Set(ByVal Value As Double)
                mvarTolLineas = Value
                ' ¿ Y SI YA SE HA CREADO ? -> pasar valor a la librería
                Call mvarSetTolLineas(mvarObjeto, Value)
            End Set
        End Property
        Public Property TolRedondeo() As Double
            Get
                TolRedondeo = mvarTolRedondeo
            End Get
            Set(ByVal Value As Double)
                mvarTolRedondeo = Value
                ' ¿ Y SI YA SE HA CREADO ? -> pasar valor a la librería
                Call mvarSetTolRedondeo(mvarObjeto, Value)
            End Set
        End Property
        Public Property XOffset() As Double
            Get
                XOffset = mvarXOffset
            End Get
            Set(ByVal Value As Double)
                mvarXOffset = Value
                ' ¿ Y SI YA SE HA CREADO ? -> pasar valor a la librería
                Call mvarSetXOffset(mvarObjeto, Value)
            End Set
        End Property
        Public Property YOffset() As Double
            Get
                YOffset = mvarYOffset
            End Get
            Set(ByVal Value As Double)
                mvarYOffset = Value
                ' ¿ Y SI YA SE HA CREADO ? -> pasar valor a la librería
                Call mvarSetYOffset(mvarObjeto, Value)
            End Set
        End Property
        ' True = -1 ha de convertirse a 1 ( no vale un CBOOL(x) )
        Public Property PrimeraLineaRigida() As Integer
            Get
                PrimeraLineaRigida = mvarPrimeraLineaRigida
            End Get
            Set(ByVal value As Integer)
                mvarPrimeraLineaRigida = value
                ' ¿ Y SI YA SE HA CREADO ? -> pasar valor a la librería
                Call mvarSetPrimeraLineaRigida(mvarObjeto, value)
            End Set
        End Property
        ' Métodos
        ' -------
        Public Function AddPoliLinea(ByVal TTGGSS As Integer, ByVal NumPartes As Integer, ByVal NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
            AddPoliLinea = mvarAddPoliLinea(mvarObjeto, TTGGSS, NumPartes, NumPuntos, Partes, X, Y)
        End Function
        Public Function EjecutaTramificacion() As Integer
            EjecutaTramificacion = mvarEjecutaTramificacion(mvarObjeto)
        End Function
        ''' <summary>
        ''' tipo is handed to the library's Mascara parameter unchanged.
        ''' </summary>
        Public Function ConstruyePoligonos(ByVal tipo As Integer) As Integer
            ConstruyePoligonos = mvarConstruyePoligonos(mvarObjeto, tipo)
        End Function
        Public Function GetPoligono(ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
            GetPoligono = mvarGetPoligono(mvarObjeto, NumPartes, NumPuntos, Partes, X, Y)
        End Function
        Public Function GetTramo(ByRef TTGGSS As Integer, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer

            Try
                GetTramo = mvarGetTramo(mvarObjeto, TTGGSS, NumPartes, NumPuntos, Partes, X, Y)
            Catch ex As Exception
                ' If an exception is caught, GetTramo returns 0, the Integer default, and the
                ' ByRef outputs keep whatever they held.
                ShowError("GetTramo", ex, True)
            End Try

        End Function
        Public Function GetDangle(ByRef TTGGSS As Integer, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
            GetDangle = mvarGetDangle(mvarObjeto, TTGGSS, NumPartes, NumPuntos, Partes, X, Y)
        End Function
        Public Function GetPoligonoComplementario(ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
            GetPoligonoComplementario = mvarGetPoligonoComplementario(mvarObjeto, NumPartes, NumPuntos, Partes, X, Y)
        End Function
        Public Function GetPolilinea(ByRef TTGGSS As Integer, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
            GetPolilinea = mvarGetPoliLinea(mvarObjeto, TTGGSS, NumPartes, NumPuntos, Partes, X, Y)
        End Function
        Public Function GetPoligonoCentroide(ByVal CentroX As Double, ByVal CentroY As Double, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
            GetPoligonoCentroide = mvarGetPoligonoCentroide(mvarObjeto, CentroX, CentroY, NumPartes, NumPuntos, Partes, X, Y)
        End Function
        Public Function PlanchaPunto(ByRef X As Double, ByRef Y As Double, ByVal Tolerancia As Double) As Integer
            PlanchaPunto = mvarPlanchaPunto(mvarObjeto, X, Y, Tolerancia)
        End Function
        Public Function PlancharVertices() As Integer
            PlancharVertices = mvarPlancharVertices(mvarObjeto)
        End Function

        ' Constructor por defecto. Puede usar las propiedades y luego
        ' inicializar el objeto
        Public Sub New()
            ' Only the handle is set here. The cached properties stay at 0 until assigned,
            ' whatever defaults the native object uses.
            mvarObjeto = CType(mvarCreaObjetoVacio(), IntPtr)
        End Sub
        ' Constructor con parámetros
        Public Sub New( _
                    ByVal Precision As Double, _
                    ByVal TolPuntos As Double, _
                    ByVal TolLineas As Double, _
                    ByVal TolRedondeo As Double, _
                    ByVal XOffset As Double, _
                    ByVal YOffset As Double, _
                    ByVal PrimeraLineaRigida As Boolean)
            ' The cached copies are filled first so the properties report the same values that are
            ' passed to CreaObjeto.
            mvarPrecision = Precision
            mvarTolPuntos = TolPuntos
            mvarTolLineas = TolLineas
            mvarTolRedondeo = TolRedondeo
            mvarXOffset = XOffset
            mvarYOffset = YOffset
            mvarPrimeraLineaRigida = CInt(PrimeraLineaRigida)
            ' Llamada para la creación del objeto
            mvarObjeto = mvarCreaObjeto(mvarPrecision, _
                                         mvarTolPuntos, _
                                         mvarTolLineas, _
                                         mvarTolRedondeo, _
                                         mvarXOffset, _
                                         mvarYOffset, _
                                         mvarPrimeraLineaRigida)
        End Sub
    End Class
End Namespace
