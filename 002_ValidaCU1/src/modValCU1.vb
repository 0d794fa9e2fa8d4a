' Holds the program-wide state as module fields that any code can read or replace: form slots,
' login details, directories, colour constants and the trace object. Main sets up tracing before
' anything else, so the ShowError family in modTrazas has a G_Traza to call, and then runs
' frmVALCU1. The frmPaciencia property hands out one progress window and builds another once the
' last is closed.
Imports CatObjects
Module modValCU1

    Public G_DirectorioFXCCCerrado As String = ""

    Public G_Delegacion As String
    Public G_Perfil As String

    ''' <summary>
    ''' Fields declared without As are Object and bound late, so their members are looked up at run
    ''' time, and a wrong member name fails only when that line runs.
    ''' </summary>
    Public G_rsUsos
    Public frmDeteccion
    Public frmElementosGraficos
    Public frmMostrarRegistro
    Public frmBuscarParcela
    Public frmTabla
    Public frmMapa
    Public frmPrincipal
    Public frmParcela
    Public frmBloqueo
    Public frmPonenciaEdicionCapasFondo
    Public frmPlanimetro
    Public frmMostrarRaster
    Public frmSplash
    Public G_frmMasa
    Public G_frmParcela
    Public G_frmSubparce
    Public G_frmConstru
    Public DataTableMapas
    Public g_tgs
    Public G_TiempoBackupEdicionFXCC
    Public G_DirectorioPrograma As String

    Public frmCargo
    Public frmPersona
    Public frmFinca
    Public frmExpediente
    Public G_HusosPosibles
    Public G_NuevaPestanya As String

    Public frmBICE
    Public frmDeteccionDetalles
    Public frmDetalleNotReg
    Public GetRecordAsPshape
    Public frmTematico
    Public AutenticacionUsuarios

    Public autUsuario As String
    Public autDelegacion As String
    Public autPerfil As String
    Public autPassword As String
    Public autTipoUsuario As String
    Public G_UsuarioExterno As Boolean
    Public autRolesBD As String
    Public autRolesMenu As String
    Public autServidor As String
    Public G_AutenticaUsuario As String
    Public frmBienvenida
    Public frmPopup
    Public Capa
    Public G_VerTodasGerencias
    ''' <summary>
    ''' Colours are &amp;HBBGGRR integers: ColorRojo &amp;HFF is pure red, ColorAzulClaro
    ''' &amp;HFFFF00 mixes green and blue, and ColorAzulObscuro &amp;HFF0000 is pure blue.
    ''' </summary>
    Public Const ColorRojo As Long = &HFF&
    Public Const ColorVerdeOliva As Long = &HC000&
    Public Const ColorBlanco As Integer = &HFFFFFF
    Public Const ColorNegro As Long = &H0&
    Public Const ColorVerdeClaro As Long = &HFF00&
    Public Const ColorAzulClaro As Integer = &HFFFF00
    Public Const ColorAzulObscuro As Integer = &HFF0000
    Public Const ColorAmarillo As Long = &HFFFF&
    Public Const ColorGris As Long = &H808080
    Public Const ColorGrisClaro As Long = &HE0E0E0
    Public frmRuSubparcela
    Public G_DirectorioCU1 As String
    Public GzipDescompresion
    Public GZipCompresion
    Public G_DirectorioEscaneado As String
    Public G_PrefijoCarto As String
    ''' <summary>
    ''' Width of a construction code (the CONSTRU field of the cadastral cartography), to which
    ''' Parcelario cuts the codes it reads.
    ''' </summary>
    Public G_LongitudConstru As Integer = 16
    Public G_DirectorioRestringido As String
    Public G_LlamadoDesdeSauce As Boolean = False

    Public frmHerramientasAdmin = Nothing
    Public G_Traza As Traza
    ''' <summary>
    ''' The internet services of the first parcel's province and autonomy, loaded once, and whether
    ''' Google Earth opens .kml files (0 not yet checked, 1 yes, -1 no).
    ''' </summary>
    Public Tv_SINAI As DataTable
    Public G_GoogleEarthInstalado As Integer
    Friend mvarFrmPaciencia As frmPaciencia
    ''' <summary>
    ''' The program's one progress window (CatObjects' frmPaciencia), made anew once closed, as a
    ''' form's default instance would be.
    ''' </summary>
    Public ReadOnly Property frmPaciencia As frmPaciencia
        Get
            ' A form that was shown and then closed is disposed and cannot be shown again, so the
            ' IsDisposed test is what lets the property serve a fresh window.
            If mvarFrmPaciencia Is Nothing OrElse mvarFrmPaciencia.IsDisposed Then mvarFrmPaciencia = New CatObjects.frmPaciencia
            Return mvarFrmPaciencia
        End Get
    End Property
    Sub Main()
        G_Traza = New Traza
        ' The level passed is SourceLevels.Warning, which as a System.Diagnostics filter admits
        ' Critical, Error and Warning events and leaves Information and Verbose out.
        G_Traza.initTrace(SourceLevels.Warning)
    
        ' Visual styles must be switched on before any control is created, which is why this
        ' precedes Application.Run.
        Application.EnableVisualStyles()

        Application.Run(frmVALCU1)
    End Sub
    Public Function FXCU1BuenoParcela(ByRef Del As Integer, ByRef Mun As Integer, ByRef Pcat1 As String, ByRef Pcat2 As String) As String

        Try
            ' Every call returns an empty string and leaves the four ByRef arguments as passed.
            FXCU1BuenoParcela = ""
        Catch ex As Exception

        End Try

    End Function

End Module
