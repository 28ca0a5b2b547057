Imports System.Collections.Specialized

Namespace _UtilMiravia

    Public Class cUtilMiravia

        ''' <summary>
        ''' Every optional ByRef argument is ignored and left as the caller passed it, and the
        ''' result is only the "CadenaConexion" entry of the given collection, which is Nothing when
        ''' that key is absent.
        ''' </summary>
        Public Shared Function ConexionInicialALaBaseDeDatos(ByVal configuracion As NameValueCollection, _
                Optional ByRef sNombreDelServidor As String = "", Optional ByRef sBaseDatos As String = "", _
                Optional ByRef bSegundaEstructuraDeDatos As Boolean = False, Optional ByRef str As String = "") As String
            ' La cadena de conexión de los ajustes de web.config
            ' --------------------------------------------------
            Return configuracion("CadenaConexion")
        End Function

    End Class

End Namespace
