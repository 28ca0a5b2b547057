Imports System.Net
Imports System.Net.Http
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports _Apunte

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' -----------------------------------------------------------------------------
''' <summary>
''' El sitio arrancado por iniciar.sh, visto como lo ve un navegador (una cookie de sesión),
''' y su base de datos para preparar y leer los datos de las pruebas
''' </summary>
''' -----------------------------------------------------------------------------
Public Class cSitio

    ''' <summary>
    ''' The SQLite file is found four levels above the test binaries under src/App_Data; the tests
    ''' write to it directly while the site runs, which is why parallel test runs are turned off for
    ''' the assembly.
    ''' </summary>
    Public Shared ReadOnly BaseDatos As New cBaseDatos("Mono.Data.Sqlite", "Data Source=" & _
        Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src", "App_Data", "ubs.db"))

    ''' <summary>
    ''' Each instance has its own cookie container, so it acts as a separate browser session; the
    ''' port comes from PUERTO, else 8080.
    ''' </summary>
    Protected Navegador As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With {
        .BaseAddress = New Uri("http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("PUERTO"), "8080") & "/")}

    ''' <summary>
    ''' Blocks on the request; GetStringAsync throws when the site answers with an error status.
    ''' </summary>
    Public Function Pagina(ByVal parametros As String) As String
        Return Navegador.GetStringAsync("ws_GenerarDocumentosUBs.aspx?" & parametros).Result
    End Function

    ''' <summary>
    ''' The body is read whatever the status code, so a handler error page comes back as text; an
    ''' odd number of values throws when valores(i + 1) is read.
    ''' </summary>
    Public Function Llamar(ByVal metodo As String, ByVal ParamArray valores() As String) As String
        ' valores: nombre, valor, nombre, valor...
        Dim formulario As New List(Of KeyValuePair(Of String, String))
        For i As Integer = 0 To valores.Length - 1 Step 2
            formulario.Add(New KeyValuePair(Of String, String)(valores(i), valores(i + 1)))
        Next
        ' The class is always ws_GenerarDocumentosUBS; only the method name varies.
        Dim respuesta As HttpResponseMessage = Navegador.PostAsync("ajax.axd?tipo=ws_GenerarDocumentosUBS&metodo=" & metodo, New FormUrlEncodedContent(formulario)).Result
        Return respuesta.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>
    ''' Deleting the agenda's existing documents and packs first lets each test run again from an
    ''' empty agenda; the extra statements then run in the given order.
    ''' </summary>
    Public Shared Sub Preparar(ByVal idAgenda As Integer, ByVal ParamArray sentencias() As String)
        ' Una agenda nueva, de la clienta Ana García López, con las filas que añaden las sentencias
        For Each tabla As String In {"WF_PROCESO_69_DOCUMENTOS", "WF_PROCESO_69_PACKS"}
            BaseDatos.EjecutarComando("DELETE FROM " & tabla & " WHERE PADREID = " & idAgenda)
        Next
        BaseDatos.EjecutarComando("INSERT OR REPLACE INTO [_UBS_CLIENTES] VALUES (1, 'Ana', 'García', 'López')")
        ' Links the agenda to client 1.
        BaseDatos.EjecutarComando("INSERT OR REPLACE INTO WF_PROCESO_69 VALUES (" & idAgenda & ", 1)")
        For Each sentencia As String In sentencias
            BaseDatos.EjecutarComando(sentencia)
        Next
    End Sub

    Public Shared Function Valor(ByVal sentenciaSql As String) As Object
        Dim consulta As New cSelect_(BaseDatos, sentenciaSql)
        ' Returns Nothing when the query yields no row, otherwise Campo(0); the tests expect
        ' DBNull for a NULL column.
        Return If(consulta.EOF, Nothing, consulta.Campo(0))
    End Function

    Public Shared Function Docx(ByVal ParamArray elementos() As OpenXmlElement) As Byte()
        Using memoria As New MemoryStream
            ' The package is written to the stream when the document is disposed, so ToArray must
            ' come after the inner Using ends.
            Using documento As WordprocessingDocument = WordprocessingDocument.Create(memoria, WordprocessingDocumentType.Document)
                documento.AddMainDocumentPart().Document = New Document(New Body(elementos))
            End Using
            Return memoria.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Preserve keeps leading and trailing spaces inside each run, which the expected texts depend
    ''' on.
    ''' </summary>
    Public Shared Function Parrafo(ByVal ParamArray textos() As String) As Paragraph
        ' Un texto por run, como Word parte lo que se escribe en varias veces
        Return New Paragraph(textos.Select(Function(t) New Run(New Text(t) With {.Space = SpaceProcessingModeValues.Preserve})))
    End Function

    Public Shared Function TextoDocx(ByVal datos() As Byte) As String
        Using documento As WordprocessingDocument = WordprocessingDocument.Open(New MemoryStream(datos), False)
            ' Descendants also reaches paragraphs inside tables; an empty paragraph shows up as
            ' nothing between two "|".
            Return String.Join("|", documento.MainDocumentPart.Document.Body.Descendants(Of Paragraph)().Select(Function(p) p.InnerText))
        End Using
    End Function

End Class
