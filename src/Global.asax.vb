Imports _Apunte

''' -----------------------------------------------------------------------------
''' <summary>
''' Inicio de la aplicación: cada sesión nueva recibe sus variables globales
''' </summary>
''' -----------------------------------------------------------------------------
Public Class Global_asax
    Inherits System.Web.HttpApplication

    Protected Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        Session("VariablesGlobales") = New cComunArea
    End Sub

End Class
