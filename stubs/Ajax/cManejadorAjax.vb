' ----------------------------------------------------------------------------------
' Sustituto de Ajax.NET (la biblioteca no se sirve en NuGet): el manejador que
' web.config registra. POST ajax.axd?tipo=Clase&metodo=Metodo ejecuta el método Shared
' marcado con AjaxMethod, con los parámetros String tomados por nombre del formulario
' enviado, y devuelve como texto la cadena que retorna.
' ----------------------------------------------------------------------------------
Imports System.Reflection
Imports System.Web.Compilation
Imports System.Web.SessionState

Namespace Ajax

    Public Class cManejadorAjax
        Implements IHttpHandlerFactory

        Public Function GetHandler(ByVal context As HttpContext, ByVal requestType As String, ByVal url As String, ByVal pathTranslated As String) As IHttpHandler Implements IHttpHandlerFactory.GetHandler
            Dim tipo As Type = BuildManager.GetType(context.Request.QueryString("tipo"), True, True)
            Dim metodo As MethodInfo = tipo.GetMethod(context.Request.QueryString("metodo"), BindingFlags.Public Or BindingFlags.Static Or BindingFlags.IgnoreCase)
            Dim atributo As AjaxMethodAttribute = Nothing

            If metodo IsNot Nothing Then
                atributo = Attribute.GetCustomAttribute(metodo, GetType(AjaxMethodAttribute))
            End If
            If atributo Is Nothing Then
                Throw New HttpException(404, "No es un método Ajax")
            End If

            ' La sesión se pide según el atributo: de lectura y escritura o solo de lectura
            If atributo.Sesion = HttpSessionStateRequirement.ReadWrite Then
                Return New cLlamadaConSesion With {.Metodo = metodo}
            End If
            Return New cLlamadaSoloLectura With {.Metodo = metodo}
        End Function

        Public Sub ReleaseHandler(ByVal handler As IHttpHandler) Implements IHttpHandlerFactory.ReleaseHandler
        End Sub

    End Class

    Public MustInherit Class cLlamadaAjax
        Implements IHttpHandler

        Public Metodo As MethodInfo

        Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
            Get
                Return False
            End Get
        End Property

        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
            Dim valores() As Object = Metodo.GetParameters().Select(Function(p) CObj(context.Request.Form(p.Name))).ToArray()
            context.Response.ContentType = "text/plain"
            context.Response.Write(Metodo.Invoke(Nothing, valores))
        End Sub

    End Class

    Public Class cLlamadaConSesion
        Inherits cLlamadaAjax
        Implements IRequiresSessionState
    End Class

    Public Class cLlamadaSoloLectura
        Inherits cLlamadaAjax
        Implements IReadOnlySessionState
    End Class

End Namespace
