' ----------------------------------------------------------------------------------
' Sustituto de Ajax.NET (la biblioteca no se sirve en NuGet): el atributo que marca
' los métodos Shared que el navegador puede llamar y la sesión que necesitan.
' ----------------------------------------------------------------------------------
Namespace Ajax

    Public Enum HttpSessionStateRequirement
        ReadWrite
        Read
    End Enum

    <AttributeUsage(AttributeTargets.Method)> _
    Public Class AjaxMethodAttribute
        Inherits Attribute

        Public ReadOnly Sesion As HttpSessionStateRequirement

        Public Sub New(ByVal sesion As HttpSessionStateRequirement)
            Me.Sesion = sesion
        End Sub

    End Class

End Namespace
