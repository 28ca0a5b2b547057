Imports System.Configuration

Namespace _Apunte

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Variables globales de la sesión: la base de datos, las opciones, el idioma y el log
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Class cComunArea

        Public BaseDatos As cBaseDatos
        Public MisOpciones As New cOpciones

        Public Sub New()
            BaseDatos = New cBaseDatos(ConfigurationManager.AppSettings("ProveedorBaseDatos"), _
                _UtilMiravia.cUtilMiravia.ConexionInicialALaBaseDeDatos(ConfigurationManager.AppSettings))
        End Sub

        Public Function GetWord(ByVal texto As String, ByVal contexto As Object) As String
            ' Un texto que empieza por ¬ es una clave a traducir: en español la palabra es la propia clave
            ' -------------------------------------------------------------------------------------------
            If texto IsNot Nothing AndAlso texto.StartsWith("¬") Then
                Return texto.Substring(1)
            End If
            Return texto
        End Function

        Public Sub Log(ByVal texto As String, ByVal tipo As String, ByVal origen As String, ByVal usuario As String)
            Trace.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & tipo & " " & origen & " " & usuario & ": " & texto)
        End Sub

        Public Sub Reabrir()
            ' La próxima sentencia abre una conexión nueva
            ' --------------------------------------------
            BaseDatos.Cerrar()
        End Sub

    End Class

    Public Class cOpciones

        Public Function GetOpcionValue(ByVal nombre As String, ByVal obligatoria As Boolean) As String
            Dim valor As String = ConfigurationManager.AppSettings(nombre)
            If valor Is Nothing AndAlso obligatoria Then
                Throw New ConfigurationErrorsException("Falta la opción " & nombre)
            End If
            Return valor
        End Function

    End Class

End Namespace
