Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports _Apunte

Namespace _Comunes

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Utilidades de páginas y ficheros
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Class cUtilMisc

        ''' <summary>
        ''' cCom is not used. pagina.Header is Nothing unless the page has a head element with
        ''' runat="server", so the page needs one.
        ''' </summary>
        Public Shared Sub CargarJquery(ByVal cCom As cComunArea, ByVal pagina As Page)
            ' jQuery del sistema, servido en /javascript/
            ' -------------------------------------------
            Dim script As New HtmlGenericControl("script")
            script.Attributes("type") = "text/javascript"
            script.Attributes("src") = "/javascript/jquery/jquery.min.js"
            pagina.Header.Controls.Add(script)
        End Sub

        ''' <summary>
        ''' Example: C:\app gives C:\app\tmp\ with the trailing separator, so callers can append a
        ''' file name directly. CreateDirectory does nothing when the folder exists, so every call
        ''' is safe to repeat.
        ''' </summary>
        Public Shared Function GetPhysycalTmpPath(ByVal cCom As cComunArea, ByVal rutaFisicaAplicacion As String) As String
            ' Carpeta tmp de la aplicación, acabada en separador
            ' -------------------------------------------------
            Dim ruta As String = Path.Combine(rutaFisicaAplicacion, "tmp") & Path.DirectorySeparatorChar
            Directory.CreateDirectory(ruta)
            Return ruta
        End Function

        ''' <summary>
        ''' Clear drops any output already buffered for the page, so the response carries only the
        ''' file.
        ''' </summary>
        Public Shared Sub OpenFile(ByVal pagina As Page, ByVal rutaFichero As String, ByVal nombre As String)
            ' Envía el fichero al navegador como descarga
            ' -------------------------------------------
            Dim respuesta As HttpResponse = pagina.Response
            respuesta.Clear()
            respuesta.ContentType = "application/octet-stream"
            respuesta.AddHeader("Content-Disposition", "attachment; filename=""" & nombre & """")
            respuesta.WriteFile(rutaFichero)
            ' Response.End ends the request by aborting the thread, so nothing after OpenFile runs
            ' in the caller.
            respuesta.End()
        End Sub

    End Class

End Namespace
