Imports System.Data.Common

Namespace _Apunte

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Base de datos de la aplicación: el proveedor ADO.NET y la cadena de conexión vienen de web.config
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Class cBaseDatos

        ''' <summary>
        ''' Created once in the constructor from the provider name, and every connection and
        ''' parameter comes from it, so the same code runs on whichever ADO.NET provider the
        ''' configuration names.
        ''' </summary>
        Protected Fabrica As DbProviderFactory
        Protected CadenaConexion As String
        Protected Conexion As DbConnection

        ''' <summary>
        ''' GetFactory throws if the provider name is not registered, so a bad setting fails when
        ''' the session starts. No connection is opened here.
        ''' </summary>
        Public Sub New(ByVal proveedor As String, ByVal cadenaConexion As String)
            Fabrica = DbProviderFactories.GetFactory(proveedor)
            Me.CadenaConexion = cadenaConexion
        End Sub

        Friend Function CrearComando(ByVal sentenciaSql As String, ByVal ParamArray valores() As Object) As DbCommand
            ' Los valores van como parámetros @p0, @p1...
            ' ------------------------------------------
            If Conexion Is Nothing Then
                ' The connection is opened on first use and kept for every later command until
                ' Cerrar disposes it.
                Conexion = Fabrica.CreateConnection()
                Conexion.ConnectionString = CadenaConexion
                Conexion.Open()
            End If

            Dim comando As DbCommand = Conexion.CreateCommand()
            comando.CommandText = sentenciaSql
            For i As Integer = 0 To valores.Length - 1
                Dim parametro As DbParameter = comando.CreateParameter()
                parametro.ParameterName = "@p" & i
                ' DBNull.Value is how ADO.NET sends SQL NULL, so a Nothing value reaches the
                ' database as NULL.
                parametro.Value = If(valores(i), DBNull.Value)
                comando.Parameters.Add(parametro)
            Next
            Return comando
        End Function

        ''' <summary>
        ''' Takes no parameters. It returns the affected-row count reported by the provider, and the
        ''' shared connection stays open after the command is disposed.
        ''' </summary>
        Public Function EjecutarComando(ByVal sentenciaSql As String) As Integer
            Using comando As DbCommand = CrearComando(sentenciaSql)
                Return comando.ExecuteNonQuery()
            End Using
        End Function

        Public Function GuardarArchivo(ByVal tabla As String, ByVal columna As String, ByVal condicion As String, ByVal rutaFichero As String) As Boolean
            ' Reads the whole file into memory, then uses the byte-array overload.
            Return GuardarArchivo(tabla, columna, condicion, File.ReadAllBytes(rutaFichero))
        End Function

        Public Function GuardarArchivo(ByVal tabla As String, ByVal columna As String, ByVal condicion As String, ByVal datos() As Byte) As Boolean
            ' The bytes become @p0, and condicion is appended right after the SET clause, so it
            ' must carry its own WHERE. An empty condicion updates every row of the table.
            Using comando As DbCommand = CrearComando("UPDATE " & tabla & " SET " & columna & " = @p0 " & condicion, datos)
                Return comando.ExecuteNonQuery() > 0
            End Using
        End Function

        ''' <summary>
        ''' Clearing the field makes the next CrearComando open a fresh connection, and a second
        ''' call does nothing.
        ''' </summary>
        Public Sub Cerrar()
            If Conexion IsNot Nothing Then
                Conexion.Dispose()
                Conexion = Nothing
            End If
        End Sub

    End Class

End Namespace
