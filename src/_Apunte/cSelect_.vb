Imports System.Data.Common

Namespace _Apunte

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Resultado de una consulta, leído entero en memoria y recorrido fila a fila
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Class cSelect_

        ''' <summary>
        ''' Every column is typed Object, so values keep the provider's type and nulls stay DBNull
        ''' instead of being converted.
        ''' </summary>
        Public ReadOnly Tabla As New DataTable
        ''' <summary>
        ''' Index of the current row. It starts at the first row, so EOF is already true when the
        ''' query returned nothing.
        ''' </summary>
        Protected Posicion As Integer = 0

        ''' <summary>
        ''' Runs the query at once and copies every row. Reader and command are disposed before
        ''' returning, so the shared connection is free for the next command.
        ''' </summary>
        Public Sub New(ByVal baseDatos As cBaseDatos, ByVal sentenciaSql As String, ByVal ParamArray valores() As Object)
            Using comando As DbCommand = baseDatos.CrearComando(sentenciaSql, valores)
                Using lector As DbDataReader = comando.ExecuteReader()
                    For i As Integer = 0 To lector.FieldCount - 1
                        Tabla.Columns.Add(lector.GetName(i), GetType(Object))
                    Next
                    While lector.Read()
                        ' Sized to the column count so that GetValues fills every field of the
                        ' row.
                        Dim fila(lector.FieldCount - 1) As Object
                        lector.GetValues(fila)
                        Tabla.Rows.Add(fila)
                    End While
                End Using
            End Using
        End Sub

        Public ReadOnly Property EOF() As Boolean
            Get
                Return Posicion >= Tabla.Rows.Count
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return Tabla.Rows.Count
            End Get
        End Property

        ''' <summary>
        ''' Campo must not be called once EOF is true, because Rows(Posicion) would then be out of
        ''' range.
        ''' </summary>
        Public Sub MoveNext()
            Posicion += 1
        End Sub

        ''' <summary>
        ''' columna may be a column name or an ordinal, since DataRow accepts both.
        ''' </summary>
        Public Function Campo(ByVal columna As Object) As Object
            Return Tabla.Rows(Posicion)(columna)
        End Function

        ''' <summary>
        ''' Only a missing column gives porDefecto. An existing column whose field is null still
        ''' returns DBNull.
        ''' </summary>
        Public Function CampoSiExiste(ByVal columna As String, ByVal porDefecto As Object) As Object
            If Tabla.Columns.Contains(columna) Then
                Return Campo(columna)
            End If
            Return porDefecto
        End Function

    End Class

End Namespace
