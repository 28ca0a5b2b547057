Namespace _Apunte

    ''' <summary>Base de los datos auxiliares que una página guarda en la sesión</summary>
    <Serializable()> _
    Public Class cAuxPage_
    End Class

    ''' <summary>Preferencias del usuario conectado</summary>
    Public Class cPreferenciasDeUsuario
    End Class

    ''' <summary>Los valores de un registro de formulario (VISTA.FORMULARIO), por nombre de columna</summary>
    Public Class cCatalogFormulario
        Public Valores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    End Class

End Namespace
