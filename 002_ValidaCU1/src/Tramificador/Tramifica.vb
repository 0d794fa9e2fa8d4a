' Wraps a native object from the "tramificador" library behind an IntPtr handle that every call
' passes as its first argument. A constructor creates the handle, either empty or from seven
' settings. Each setting lives twice: in a private field that the property getter returns, and in
' the native object, which the property setter updates in the same step. Geometry goes in and out
' as part counts, point counts and coordinate values passed by reference. The public methods
' return the native Integer result unchanged, except for the two that catch managed exceptions.
Namespace Tramificador
Friend Class Tramifica
    ''' <summary>
    ''' Native handle set by a constructor. Clear compares it with IntPtr.Zero, but the other
    ''' methods pass it on without checking.
    ''' </summary>
    Private mvarObjeto As IntPtr
    ''' <summary>
    ''' This and the following setting fields cache the last value given to a constructor or setter.
    ''' Getters return the cache and never read the native object back.
    ''' </summary>
    Private mvarPrecision As Double
    Private mvarTolPuntos As Double
    Private mvarTolLineas As Double
    Private mvarTolRedondeo As Double
    Private mvarXOffset As Double
    Private mvarYOffset As Double
    ''' <summary>
    ''' Integer rather than Boolean because the native functions take an Integer for this setting.
    ''' </summary>
    Private mvarPrimeraLineaRigida As Integer '0=False,1=True
    ''' <summary>
    ''' Each Declare binds to the export named in its Alias. The doubles and the Integer flag go by
    ''' value, in the same order as the constructor arguments.
    ''' </summary>
    Private Declare Function mvarCreaObjeto Lib "tramificador" Alias "CreaObjeto" (ByVal Precision As Double, ByVal TolPuntos As Double, ByVal TolLineas As Double, ByVal TolRedondeo As Double, ByVal XOffset As Double, ByVal YOffset As Double, ByVal PrimeraLineaRigida As Integer) As IntPtr
    Private Declare Function BorraObjetoTramificador Lib "tramificador" Alias "BorraObjeto" (ByVal objeto As IntPtr) As Integer
    ''' <summary>
    ''' Partes, X and Y are passed ByRef, so the native function receives the address of each
    ''' argument instead of a copy.
    ''' </summary>
    Private Declare Function mvarAddPoliLinea Lib "tramificador" Alias "AddPoliLinea" (ByVal objeto As IntPtr, ByVal TTGGSS As Integer, ByVal NumPartes As Integer, ByVal NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
    ''' <summary>
    ''' Second binding to the same AddPoliLinea export that takes raw IntPtr addresses instead of
    ''' ByRef arguments.
    ''' </summary>
    Private Declare Function mvarAddPoliLineaPtr Lib "tramificador" Alias "AddPoliLinea" (ByVal objeto As IntPtr, ByVal TTGGSS As Integer, ByVal NumPartes As Integer, ByVal NumPuntos As Integer, ByVal Partes As IntPtr, ByVal X As IntPtr, ByVal Y As IntPtr) As Integer
    ''' <summary>
    ''' The Get* exports take TTGGSS, counts, Partes and coordinates ByRef so the native side can
    ''' write results into the caller's variables.
    ''' </summary>
    Private Declare Function mvarGetTramo Lib "tramificador" Alias "GetTramo" (ByVal objeto As IntPtr, ByRef TTGGSS As Integer, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
    Private Declare Function mvarEjecutaTramificacion Lib "tramificador" Alias "EjecutaTramificacion" (ByVal objeto As IntPtr) As Integer
    Private Declare Function mvarGetPoliLinea Lib "tramificador" Alias "GetPoliLinea" (ByVal objeto As IntPtr, ByRef TTGGSS As Integer, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
    Private Declare Function mvarGetPoligono Lib "tramificador" Alias "GetPoligono" (ByVal objeto As IntPtr, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
    Private Declare Function mvarGetPoligonoCentroide Lib "tramificador" Alias "GetPoligonoCentroide" (ByVal objeto As IntPtr, ByVal CentroX As Double, ByVal CentroY As Double, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
    Private Declare Function mvarGetDangle Lib "tramificador" Alias "GetDangle" (ByVal objeto As IntPtr, ByRef TTGGSS As Integer, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
    Private Declare Function mvarPlancharVertices Lib "tramificador" Alias "PlancharVertices" (ByVal objeto As IntPtr) As Integer
    Private Declare Function mvarConstruyePoligonos Lib "tramificador" Alias "ConstruyePoligonos" (ByVal objeto As IntPtr, ByVal Mascara As Integer) As Integer
    Private Declare Function mvarPlanchaPunto Lib "tramificador" Alias "PlanchaPunto" (ByVal objeto As IntPtr, ByRef X As Double, ByRef Y As Double, ByVal Tolerancia As Double) As Integer
    Private Declare Function mvarGetPoligonoComplementario Lib "tramificador" Alias "GetPoligonoComplementario" (ByVal objeto As IntPtr, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
    Private Declare Function mvarClear Lib "tramificador" Alias "Clear" (ByVal objeto As IntPtr) As Integer
    ''' <summary>
    ''' Takes no settings, unlike CreaObjeto, so the native object starts with whatever defaults it
    ''' has.
    ''' </summary>
    Private Declare Function mvarCreaObjetoVacio Lib "tramificador" Alias "CreaObjetoVacio" () As IntPtr
    ''' <summary>
    ''' Each Set* export changes one setting on an existing native object. The properties below call
    ''' them.
    ''' </summary>
    Private Declare Function mvarSetTolLineas Lib "tramificador" Alias "SetTolLineas" (ByVal objeto As IntPtr, ByVal TolLineas As Double) As Integer
    Private Declare Function mvarSetTolPuntos Lib "tramificador" Alias "SetTolPuntos" (ByVal objeto As IntPtr, ByVal TolPuntos As Double) As Integer
    Private Declare Function mvarSetTolRedondeo Lib "tramificador" Alias "SetTolRedondeo" (ByVal objeto As IntPtr, ByVal TolRedondeo As Double) As Integer
    Private Declare Function mvarSetXOffset Lib "tramificador" Alias "SetXOffset" (ByVal objeto As IntPtr, ByVal XOffset As Double) As Integer
    Private Declare Function mvarSetYOffset Lib "tramificador" Alias "SetYOffset" (ByVal objeto As IntPtr, ByVal YOffset As Double) As Integer
    Private Declare Function mvarSetPrecision Lib "tramificador" Alias "SetPrecision" (ByVal objeto As IntPtr, ByVal Precision As Double) As Integer
    Private Declare Function mvarSetPrimeraLineaRigida Lib "tramificador" Alias "SetPrimeraLineaRigida" (ByVal objeto As IntPtr, ByVal PrimeraLineaRigida As Integer) As Integer

    ''' <summary>
    ''' The new handle is returned to the caller and is not stored in mvarObjeto, so this
    ''' instance keeps using its own handle.
    ''' </summary>
    Public Function CreaObjetoVacio() As IntPtr
        Return mvarCreaObjetoVacio()
    End Function
    ''' <summary>
    ''' Returns 1 without calling native code when there is no handle. If an exception reaches the
    ''' Catch, the function ends without a Return after ShowError, so the caller gets 0.
    ''' </summary>
    Public Function Clear() As Integer
        Try
            If Not mvarObjeto = IntPtr.Zero Then
                Return mvarClear(mvarObjeto)
            Else
                Return 1 'Ya está borrado
            End If
        Catch ex As Exception
            Call ShowError("Clear", ex, True)
        End Try
    End Function
    ''' <summary>
    ''' The setter stores the value before calling native code and ignores the native result. The
    ''' getter therefore returns the new value even if the native call reports a failure.
    ''' </summary>
    Public Property Precision As Double
        Get
            Return mvarPrecision
        End Get
        Set(value As Double)
            mvarPrecision = value
            mvarSetPrecision(mvarObjeto, value)
        End Set
    End Property
    Public Property TolPuntos As Double
        Get
            Return mvarTolPuntos
        End Get
        Set(value As Double)
            mvarTolPuntos = value
            mvarSetTolPuntos(mvarObjeto, value)
        End Set
    End Property
    Public Property TolLineas As Double
        Get
            Return mvarTolLineas
        End Get
        Set(value As Double)
            mvarTolLineas = value
            mvarSetTolLineas(mvarObjeto, value)
        End Set
    End Property
    Public Property TolRedondeo As Double
        Get
            Return mvarTolRedondeo
        End Get
        Set(value As Double)
            mvarTolRedondeo = value
            mvarSetTolRedondeo(mvarObjeto, value)
        End Set
    End Property
    Public Property XOffset As Double
        Get
            Return mvarXOffset
        End Get
        Set(value As Double)
            mvarXOffset = value
            mvarSetXOffset(mvarObjeto, value)
        End Set
    End Property
    Public Property YOffset As Double
        Get
            Return mvarYOffset
        End Get
        Set(value As Double)
            mvarYOffset = value
            mvarSetYOffset(mvarObjeto, value)
        End Set
    End Property
    ''' <summary>
    ''' The setter passes any Integer through unchanged. Only the second constructor converts a
    ''' Boolean to 1 or 0.
    ''' </summary>
    Public Property PrimeraLineaRigida As Integer
        Get
            Return mvarPrimeraLineaRigida
        End Get
        Set(value As Integer)
            mvarPrimeraLineaRigida = value
            mvarSetPrimeraLineaRigida(mvarObjeto, value)
        End Set
    End Property

    ''' <summary>
    ''' TTGGSS, NumPartes and NumPuntos go by value. Partes, X and Y go as references to the
    ''' caller's variables.
    ''' </summary>
    Public Function AddPoliLinea(ByVal TTGGSS As Integer, ByVal NumPartes As Integer, ByVal NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
        Return mvarAddPoliLinea(mvarObjeto, TTGGSS, NumPartes, NumPuntos, Partes, X, Y)
    End Function
    Public Function EjecutaTramificacion() As Integer
        Return mvarEjecutaTramificacion(mvarObjeto)
    End Function
    Public Function ConstruyePoligonos(ByVal tipo As Integer) As Integer
        Return mvarConstruyePoligonos(mvarObjeto, tipo)
    End Function
    Public Function GetPoligono(ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
        Return mvarGetPoligono(mvarObjeto, NumPartes, NumPuntos, Partes, X, Y)
    End Function
    ''' <summary>
    ''' Exceptions are reported through ShowError. The function then ends without a Return, so it
    ''' yields 0.
    ''' </summary>
    Public Function GetTramo(ByRef TTGGSS As Integer, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
        Try
            Return mvarGetTramo(mvarObjeto, TTGGSS, NumPartes, NumPuntos, Partes, X, Y)
        Catch ex As Exception
            Call ShowError("GetTramo", ex, True)
        End Try
    End Function
    ''' <summary>
    ''' Has the same argument shape as GetTramo and GetPolilinea, but no exception handling, so
    ''' exceptions reach the caller.
    ''' </summary>
    Public Function GetDangle(ByRef TTGGSS As Integer, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
        Return mvarGetDangle(mvarObjeto, TTGGSS, NumPartes, NumPuntos, Partes, X, Y)
    End Function
    Public Function GetPoligonoComplementario(ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
        Return mvarGetPoligonoComplementario(mvarObjeto, NumPartes, NumPuntos, Partes, X, Y)
    End Function
    Public Function GetPolilinea(ByRef TTGGSS As Integer, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
        Return mvarGetPoliLinea(mvarObjeto, TTGGSS, NumPartes, NumPuntos, Partes, X, Y)
    End Function
    ''' <summary>
    ''' CentroX and CentroY are inputs passed by value. The remaining arguments are ByRef outputs,
    ''' as in GetPoligono.
    ''' </summary>
    Public Function GetPoligonoCentroide(ByVal CentroX As Double, ByVal CentroY As Double, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes As Integer, ByRef X As Double, ByRef Y As Double) As Integer
        Return mvarGetPoligonoCentroide(mvarObjeto, CentroX, CentroY, NumPartes, NumPuntos, Partes, X, Y)
    End Function
    ''' <summary>
    ''' X and Y are ByRef, so the native call can change the caller's coordinates in place.
    ''' Tolerancia is only an input.
    ''' </summary>
    Public Function PlanchaPunto(ByRef X As Double, ByRef Y As Double, ByVal Tolerancia As Double) As Integer
        Return mvarPlanchaPunto(mvarObjeto, X, Y, Tolerancia)
    End Function
    Public Function PlancharVertices() As Integer
        Return mvarPlancharVertices(mvarObjeto)
    End Function
    ''' <summary>
    ''' Gets an empty native object while every cached field stays at 0, so the getters read 0 until
    ''' the setters are used.
    ''' </summary>
    Public Sub New()
        mvarObjeto = mvarCreaObjetoVacio()
    End Sub
    ''' <summary>
    ''' Fills the cache first and builds the native object from those same fields, so cache and
    ''' native object start equal. For example, PrimeraLineaRigida True is stored and passed as 1.
    ''' </summary>
    Public Sub New(ByVal Precision As Double, ByVal TolPuntos As Double, ByVal TolLineas As Double, ByVal TolRedondeo As Double, ByVal XOffset As Double, ByVal YOffset As Double, ByVal PrimeraLineaRigida As Boolean)
        mvarPrecision = Precision
        mvarTolPuntos = TolPuntos
        mvarTolLineas = TolLineas
        mvarTolRedondeo = TolRedondeo
        mvarXOffset = XOffset
        mvarYOffset = YOffset
        mvarPrimeraLineaRigida = If(PrimeraLineaRigida, 1, 0)
        mvarObjeto = mvarCreaObjeto(mvarPrecision, mvarTolPuntos, mvarTolLineas, mvarTolRedondeo, mvarXOffset, mvarYOffset, mvarPrimeraLineaRigida)
    End Sub
End Class
End Namespace
