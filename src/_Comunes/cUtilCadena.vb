Namespace _Comunes

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Utilidades de cadenas
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Class cUtilCadena

        ''' <summary>
        ''' Whitespace-only text counts as empty: "  " and DBNull give True, while 0 gives False
        ''' because its text is "0".
        ''' </summary>
        Public Shared Function IsNull(ByVal valor As Object) As Boolean
            ' Nulo, DBNull o cadena vacía
            ' ---------------------------
            Return valor Is Nothing OrElse IsDBNull(valor) OrElse valor.ToString.Trim = String.Empty
        End Function

        ''' <summary>
        ''' Backslashes are doubled first so the escapes added afterwards are not doubled again. For
        ''' example, it's with comilla ' becomes 'it\'s'. Turning &lt;/ into &lt;\/ keeps the
        ''' literal from closing an enclosing script element, and Nothing yields just the two
        ''' quotes.
        ''' </summary>
        Public Shared Function Str2JavascriptParametro(ByVal valor As String, ByVal comilla As String) As String
            ' Literal de cadena de javascript entre las comillas dadas
            ' --------------------------------------------------------
            valor = If(valor, String.Empty).Replace("\", "\\").Replace(comilla, "\" & comilla).Replace(vbCr, "\r").Replace(vbLf, "\n").Replace("</", "<\/")
            Return comilla & valor & comilla
        End Function

        ''' <summary>
        ''' Nothing, empty, non-numeric and out-of-range text all give porDefecto: "12" gives 12,
        ''' "12a" gives porDefecto.
        ''' </summary>
        Public Shared Function Str2Int(ByVal valor As String, ByVal porDefecto As Integer) As Integer
            Dim numero As Integer
            If Integer.TryParse(valor, numero) Then
                Return numero
            End If
            Return porDefecto
        End Function

        Public Shared Function SQL(ByVal valor As String, ByVal esTexto As Boolean, ByVal longitudMaxima As Integer) As String
            ' Valor como literal SQL: comillas simples duplicadas, recortado a longitudMaxima (-1 sin límite)
            ' -----------------------------------------------------------------------------------------------
            If valor Is Nothing Then
                ' Nothing becomes the bare NULL keyword whatever esTexto says.
                Return "NULL"
            End If
            ' Cutting happens before quotes are doubled, so the literal can end up longer than
            ' longitudMaxima. With 3, O'Brien becomes O'B and then 'O''B'.
            If longitudMaxima >= 0 AndAlso valor.Length > longitudMaxima Then
                valor = valor.Substring(0, longitudMaxima)
            End If
            If esTexto Then
                Return "'" & valor.Replace("'", "''") & "'"
            End If
            ' Non-text values go out unquoted and unchanged, so the caller must pass text that is
            ' already a valid SQL literal.
            Return valor
        End Function

    End Class

End Namespace
