Option Explicit On 
Option Strict On

Imports System.Runtime.InteropServices
Imports LibTramificador.Exportaciones

Namespace Tramificador
    ''' <summary>
    ''' The library's return codes, in the forms the callers use. A tramo's code is the Or of the
    ''' codes of the polylines it lies on, and ConstruyePoligonos' mask picks the tramos by those
    ''' bits: CapaTramif and TipoLinea (InvierteLog.vb) name the codes the callers give their polylines.
    ''' </summary>
    Public Enum RetornosTramificador
        trOK = Retorno.OK
        trBufferInsuficiente = Retorno.BufferInsuficiente
    End Enum
    Public Enum Estado
        ESTADO_OK = Retorno.OK
        ESTADO_ERR_NOENTRA = Retorno.BufferInsuficiente
    End Enum
    Public Enum CapaTramif
        ICAPA_RIGIDA = 1
        ICAPA_CORTE = 2
        ' A tramo of both layers belongs to neither alone.
        ICAPA_NOEXISTE = ICAPA_RIGIDA Or ICAPA_CORTE
    End Enum

    ''' <summary>
    ''' Wrapper around a native object handle from the tramificador library. Every call passes
    ''' mvarObjeto as its first argument.
    ''' </summary>
    Public Class Tramifica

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
        Public Enum Resultados
            Tramo = Retorno.OK
            MemoriaInsuficiente = Retorno.BufferInsuficiente
        End Enum

        ' Declaraciones de la librería
        ' The library's functions are those of stubs/Tramificador (module LibTramificador.Exportaciones,
        ' imported above).

        ''' <summary>
        ''' Returns a new handle without storing it in mvarObjeto, so this instance keeps using its
        ''' own object.
        ''' </summary>
        Public Function CreaObjetoVacio() As IntPtr
            CreaObjetoVacio = mvarCreaObjetoVacio()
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

        ' The library's object goes with this instance.
        Protected Overrides Sub Finalize()
            BorraObjetoTramificador(mvarObjeto)
            MyBase.Finalize()
        End Sub
        ' Constructor por defecto. Puede usar las propiedades y luego
        ' inicializar el objeto
        Public Sub New()
            ' Only the handle is set here. The cached properties stay at 0 until assigned,
            ' whatever defaults the native object uses.
            mvarObjeto = mvarCreaObjetoVacio()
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
            mvarPrimeraLineaRigida = If(PrimeraLineaRigida, 1, 0)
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
