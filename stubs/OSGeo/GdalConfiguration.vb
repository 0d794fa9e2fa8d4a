' Stand-in for GdalConfiguration, the set-up class that the GDAL bindings' package places in the
' consuming project (here CatObjects.GDAL): it registers libgdal's raster and vector drivers once.
Namespace CatObjects.GDAL
    Public Class GdalConfiguration
        Private Shared Hecho As Boolean

        Public Shared Sub ConfigureGdal()
            If Not Hecho Then OSGeo.N.GDALAllRegister() : Hecho = True
        End Sub

        Public Shared Sub ConfigureOgr()
            ConfigureGdal()
        End Sub
    End Class
End Namespace
