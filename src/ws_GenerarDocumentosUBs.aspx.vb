Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text

Imports _Comunes.cUtilCadena
Imports _Apunte
Imports _Plantillas
Imports _Comunes
Imports _UtilMiravia.cUtilMiravia

''' -----------------------------------------------------------------------------
''' Project	 : WEBAPUNTE
''' Class	 : ws_GenerarDocumentosUBS
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Formulario con dos tablas 
''' </summary>
''' <remarks>
''' Tabla 1: Contiene los identificadores de los documentos que existen en la agenda 
''' Tabla 2: Recoge los documentos Base de las entrevistas, informes y documentos de las cabeceras de los actuaciones y ejecuciones 
''' </remarks>
''' -----------------------------------------------------------------------------
Partial Public Class ws_GenerarDocumentosUBS
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Message key passed through GetWord in InsertarDocumentosHijos when a child document has not
    ''' got past E1_Inicio. The translated text is followed by a colon and the child's generated
    ''' file name.
    ''' </summary>
    Public Const ERROR_Documento_Hijo_Error As String = "¬El sub documento a insertar contiene errores"

    Protected PreferenciasDeUsuario As cPreferenciasDeUsuario = Nothing
    ''' <summary>
    ''' Replaced on every load by CargarDocumentosEnFormulario and then stored in the session by
    ''' Page_LoadComplete, where the Ajax methods find it. The instance created by this initializer
    ''' is discarded before it is filled.
    ''' </summary>
    Protected ListaDocumentos As New cGenerarDocumentosUBSAux_
    ''' <summary>
    ''' Session key under which the page stores its cGenerarDocumentosUBSAux_ and under which
    ''' SustituirValorEnDocumento reads it back, so both sides must use this same constant.
    ''' </summary>
    Protected Const MIVSESSION As String = "WS_GenerarDocumentosUBs"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Recuperamos los tipos de documentos que contiene la agenda . Se recupera el Tipo y el Id del documento 
    ''' </summary>
    ''' <remarks>
    ''' Datos de la columna documento contendra la serie de documentos cuyo identificador se recupera aquí 
    ''' </remarks>
    ''' -----------------------------------------------------------------------------

    Protected Sub Page_Load( _
        ByVal sender As Object, _
        ByVal e As System.EventArgs _
    ) Handles Me.Load

        Dim cCom As cComunArea
        Dim idAgenda As String
        Dim salidaPDF, timeOut As String

        idAgenda = Request.QueryString("idAgenda")

        salidaPDF = Request.QueryString("pdf")
        timeOut = Request.QueryString("timeOut")

        ' Any value other than exactly "1" (missing, "true", "2") becomes "0". The merge step
        ' therefore only ever receives the two values that UnirDocumentosSegunGrupo compares
        ' against and converts with CInt.
        If salidaPDF <> "1" Then
            salidaPDF = "0"
        End If

        ' timeOut is pasted into every setTimeout call of the generated script as the delay in
        ' milliseconds. A missing or non-numeric value such as "abc" falls back to "1000", while a
        ' numeric value like "250" is kept as text.
        If Not Integer.TryParse(timeOut, Nothing) Then
            timeOut = "1000"
        End If

        ' The cComunArea object comes from session key VariablesGlobales, the same object the Ajax
        ' methods read later. CargarDocumentosEnFormulario uses it for queries and translations
        ' before jQuery is registered on the page.
        cCom = Session("VariablesGlobales")
        CargarDocumentosEnFormulario(cCom, idAgenda, salidaPDF, timeOut)

        cUtilMisc.CargarJquery(cCom, Me.Page)

    End Sub
    ''' <summary>
    ''' Handles LoadComplete so the session copy is written after Page_Load has rebuilt
    ''' ListaDocumentos. The Ajax calls made by the generated script then find the same document
    ''' objects, tree links included, under MIVSESSION.
    ''' </summary>
    Protected Sub Page_LoadComplete( _
    ByVal sender As Object, _
    ByVal e As System.EventArgs _
    ) Handles Me.LoadComplete
        ' Cuando se ha finalizado de cargar la página, guardamos la lista de documentos en la sesión

        Session.Item(MIVSESSION) = ListaDocumentos
    End Sub

    ''' <summary>
    ''' Reads the application settings and passes them, with empty server and database names, a
    ''' False flag and an empty string, to ConexionInicialALaBaseDeDatos. It returns whatever that
    ''' function builds.
    ''' </summary>
    Public Shared Function Get_CadCon() As String
        ' Devuelve la cadena de conexión
        ' -------------------------------
        Dim configurationAppSettings As System.Collections.Specialized.NameValueCollection = System.Configuration.ConfigurationManager.AppSettings
        Dim sNombreDelServidor As String = ""
        Dim sBaseDatos As String = ""
        Dim bSegundaEstructuraDeDatos As Boolean = False

        Dim str As String = ""

        Return ConexionInicialALaBaseDeDatos( _
            configurationAppSettings, sNombreDelServidor, sBaseDatos, bSegundaEstructuraDeDatos, str)
    End Function

    ''' <summary>
    ''' Turns an identifier into a literal for concatenated SQL: "42" gives "42", "-3" gives "-3",
    ''' and " 7 " gives "7" because Long.TryParse accepts surrounding spaces. "12a", an empty string
    ''' or Nothing give the text NULL, so non-numeric input never enters a statement as typed.
    ''' </summary>
    Friend Shared Function IdNumericoParaSql(ByVal valor As String) As String
        ' Solo admitimos identificadores numéricos dentro de las sentencias SQL
        ' ---------------------------------------------------------------------
        Dim numero As Long
        If Long.TryParse(valor, numero) Then
            ' Invariant culture keeps the result as plain digits whatever the session culture is.
            Return numero.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return "NULL"
    End Function

    ''' <summary>
    ''' Builds both status tables and one script block that drives the whole job in the browser.
    ''' Each document is handled by a sustituirN function, the last of which starts the unirN chain
    ''' over the packs, and the last unirN schedules mostrarCerrarVentana. Every function schedules
    ''' its successor with setTimeout, so the steps run one after another in list order.
    ''' </summary>
    Private Sub CargarDocumentosEnFormulario(ByVal cCom As cComunArea, ByVal idAgenda As String, ByVal salidaPDF As String, ByVal timeOut As String)

        Dim MiColTH As HtmlTableCell
        Dim MiColTH2 As HtmlTableCell
        Dim MiColTH3 As HtmlTableCell
        Dim MiColTH4 As HtmlTableCell
        Dim MiFilaTr As HtmlTableRow
        Dim MiFilaTr2 As HtmlTableRow
        Dim MiCeldaHTML As HtmlTableCell
        Dim MiCeldaHTML2 As HtmlTableCell

        Dim i As Integer
        Dim scriptSustituirSoloTags As HtmlGenericControl

        Dim strUnirDocumentos As StringBuilder
        ' Lista donde se guardan los script para sustituir el Tag
        Dim listaScriptSustituir As ArrayList
        Dim listaScriptUnir As ArrayList

        Dim rutaFicherosTemporales As String = cUtilMisc.GetPhysycalTmpPath(cCom, Request.PhysicalApplicationPath)
        cCom.Reabrir()

        ' The list comes out in tree post-order (children before their parent, see Arbol2Lista),
        ' and the sustituir chain follows that order. So when the script runs in sequence, each
        ' child has been processed before its parent inserts it.
        ListaDocumentos = New cGenerarDocumentosUBSAux_
        ListaDocumentos.CargarArbolDeDocumentos(cCom, idAgenda)

        MiTablaHTML.Attributes("class") = GD.Table

        ' Header row of the first table. Its texts are translated through GetWord, while the rows
        ' below show the name computed by CargarNombreDeCliente.
        MiFilaTr = New HtmlTableRow
        MiColTH = New HtmlTableCell("th")
        MiColTH2 = New HtmlTableCell("th")
        MiColTH2.Attributes.Add("class", " PWTableCellHeader ")
        MiColTH.Attributes.Add("class", " PWTableCellHeader ")
        MiColTH.InnerText = cCom.GetWord("¬Documento", Nothing)
        MiColTH2.InnerText = cCom.GetWord("¬Estado", Nothing)

        MiFilaTr.Attributes.Add("class", " PWTableHeader ")
        MiFilaTr.Cells.Add(MiColTH)
        MiFilaTr.Cells.Add(MiColTH2)
        MiTablaHTML.Attributes.Add("class", " table table-condensed PWTable")

        MiTablaHTML.Attributes.Add("style", "border-collapse:collapse;")
        MiTablaHTML.Rows.Add(MiFilaTr)

        listaScriptSustituir = New ArrayList
        listaScriptUnir = New ArrayList

        ' This statement ends up right after the two starting calls of the script and before the
        ' function declarations. Because JavaScript hoists function declarations,
        ' setTimeout(sustituir0, ...) can refer to a function written later in the same block.
        listaScriptSustituir.Add("WaIt();")

        'Creamos una fila  por cada documento
        i = 0

        ' i numbers rows and functions together: the document at position i gets status cell "row"
        ' & i and function "sustituir" & i. The call inside that function marks "row" & (i + 1)
        ' before scheduling the next one.
        With ListaDocumentos
            For Each documento As cDocumentoUBs In .DocumentosEnLista

                'Creamos una fila  por cada documento
                If IsNull(documento.IdOrigenDeDatos) Then
                    documento.IdOrigenDeDatos = idAgenda
                End If
                If IsNull(documento.FormularioOrigenDeDatos) Then
                    ' Los informes los obtenemos a través de la agenda. Tendra la ventaja que los podremos leer en entornos de busqueda 
                    documento.FormularioOrigenDeDatos = "VIEW_UBS_DOC.GENERAL"
                End If
                Dim scriptSustituirTagsYEvolucion As String
                MiCeldaHTML = New HtmlTableCell
                MiCeldaHTML2 = New HtmlTableCell
                MiFilaTr2 = New HtmlTableRow

                MiCeldaHTML.InnerText = documento.NombreCliente
                MiCeldaHTML2.InnerText = cCom.GetWord("¬Esperando", Nothing) & "..."

                ' This id is what procesando('rowN') refers to when the script moves a row's
                ' status on from waiting.
                MiCeldaHTML2.ID = "row" & i
                MiFilaTr2.Attributes.Add("class", " PWTableCell ")
                MiFilaTr2.Cells.Add(MiCeldaHTML)
                MiFilaTr2.Cells.Add(MiCeldaHTML2)
                MiCeldaHTML2.Attributes.Add("class", " PWTableCell ")

                MiTablaHTML.Rows.Add(MiFilaTr2)

                ' Creamos la función que sustituye los Tags de los documentos 

                Dim guardarComoPDF As String

                ' The substitution step is always requested with 0 as its PDF flag, so each
                ' document is saved in its template's format. Only the merge step can produce PDF,
                ' driven by salidaPDF.
                guardarComoPDF = 0
                ' For i = 0 and timeOut 1000 this yields function sustituir0() {
                ' sustituirElementosEnPlantillas(type, id, 'name', 'form', 0, generatedId, '0');
                ' procesando('row1'); setTimeout(sustituir1, 1000); }. TipoDocumento, Id and
                ' DocumentoGenerado_Id are written without quotes, while the two names and i go
                ' through Str2JavascriptParametro with a single quote.
                scriptSustituirTagsYEvolucion = " function sustituir" & i & "()  { sustituirElementosEnPlantillas(" & _
                       documento.TipoDocumento & "," & _
                       documento.Id & "," & _
                       Str2JavascriptParametro(documento.NombreCliente, "'") & "," & _
                       Str2JavascriptParametro(documento.FormularioOrigenDeDatos, "'") & "," & _
                         guardarComoPDF & "," & _
                          documento.DocumentoGenerado_Id & "," & _
                          Str2JavascriptParametro(i, "'") & "); " & vbCrLf & _
                          " procesando('row" & (i + 1) & "'); " & vbCrLf & _
                          " setTimeout(sustituir" & i + 1 & ", " & timeOut & ");" & vbCrLf

                scriptSustituirTagsYEvolucion &= "}"

                ' Entry 0 of the list is the WaIt() statement, so the function for document i sits
                ' at position i + 1.
                listaScriptSustituir.Add(scriptSustituirTagsYEvolucion)

                ' After the loop i equals the number of documents, so the closing function added
                ' next is named sustituir & i. With three documents it is sustituir3, which marks
                ' rowUnir0 and schedules unir0, linking the two chains; with no documents,
                ' sustituir0 itself starts the merge.
                i += 1

            Next

        End With

        ' Añadimos la función que finaliza la sustitución de tags en documentos 
        listaScriptSustituir.Add("function sustituir" & i & "() { procesando('rowUnir0'); setTimeout(unir0," & timeOut & ");}")

        'Montar la segunda tabla

        Dim j As Integer

        j = 0

        ' The second table lists one row per pack of the agenda. Its header texts are literal,
        ' unlike the translated ones of the first table.
        MiFilaTr = New HtmlTableRow
        MiColTH3 = New HtmlTableCell("th")
        MiColTH4 = New HtmlTableCell("th")
        MiColTH3.InnerText = "Documentos"
        MiColTH4.InnerText = "Estado"
        MiFilaTr.Attributes.Add("class", " PWTableHeader ")
        MiFilaTr.Cells.Add(MiColTH3)
        MiFilaTr.Cells.Add(MiColTH4)

        MiTablaHTML2.Attributes.Add("class", " table table-condensed ")
        MiTablaHTML2.Attributes.Add("style", "border-collapse:collapse;")
        MiTablaHTML2.Rows.Add(MiFilaTr)
        'Creamos una fila  por cada documento unido o con formato diferente
        Dim select2 As New cSelect_(cCom.BaseDatos, "SELECT DISTINCT ID FROM WF_PROCESO_69_PACKS WHERE PADREID = " & IdNumericoParaSql(idAgenda))

        ' Each pack id from the DISTINCT query costs two more lookups. The first reads the pack's
        ' NOMBRE, which is used as a document group id. The second reads that group's NOMBRE in
        ' CATGRUPODOC, which is shown as the row label and passed to the merge as its title.
        While Not select2.EOF

            Dim MiCeldaHTML4, MiCeldaHTML3 As HtmlTableCell
            Dim MiFilaTrGrupo As HtmlTableRow

            MiCeldaHTML3 = New HtmlTableCell
            MiCeldaHTML4 = New HtmlTableCell
            MiFilaTrGrupo = New HtmlTableRow
            ' Creamos las dos tablas HTML una para los documentos generados en formato HTML y otra para los documentos que hay que unir 

            Dim idPack As String = CStr(select2.Campo(0))
            Dim cselectPack As New cSelect_(cCom.BaseDatos, "SELECT NOMBRE FROM WF_PROCESO_69_PACKS WHERE ID = " & idPack)
            ' The pack's NOMBRE column is used here as a group id: it is both the CATGRUPODOC key
            ' and the grupo argument of unirDocumentos.
            Dim grupo As String = CStr(cselectPack.Campo(0))
            Dim CselectNombredocumento As New cSelect_(cCom.BaseDatos, "SELECT NOMBRE FROM CATGRUPODOC WHERE ID = " & grupo)
            Dim nombregrupo As String = CStr(CselectNombredocumento.Campo(0))

            MiCeldaHTML3.InnerText = nombregrupo

            ' rowUnir & j mirrors row & i in the first table. The closing sustituir function marks
            ' rowUnir0, and unir j marks rowUnir & (j + 1).
            MiCeldaHTML4.ID = "rowUnir" & j
            MiFilaTrGrupo.Attributes.Add("class", " PWTableCell ")
            MiFilaTrGrupo.Cells.Add(MiCeldaHTML3)
            MiFilaTrGrupo.Cells.Add(MiCeldaHTML4)
            MiCeldaHTML4.Attributes.Add("class", " PWTableCell ")
            MiTablaHTML2.Rows.Add(MiFilaTrGrupo)
            MiCeldaHTML4.InnerText = "Esperando..."
            MiTablaHTML2.Rows.Add(MiFilaTrGrupo)

            ' creamos la función que une todos los documentos del mismo tipo 

            listaScriptUnir.Add(" function unir" & j & "() { unirDocumentos(" & _
                                    idAgenda & "," & _
                                      grupo & "," & _
                                      idPack & "," & _
                                       Str2JavascriptParametro(nombregrupo, "'") & ",'" & _
                                       j & "'," & salidaPDF & "); procesando('rowUnir" & (j + 1) & "'); setTimeout(unir" & (j + 1) & "," & timeOut & ");}")

            ' For j = 0 the function written above is unir0() { unirDocumentos(agenda, group,
            ' pack, 'group name', '0', pdf); procesando('rowUnir1'); setTimeout(unir1, timeOut);
            ' }. Here pdf is the normalized salidaPDF, "0" or "1".
            select2.MoveNext()
            j += 1

        End While

        ' As with sustituir, after the loop j equals the pack count, so the closing function unir
        ' & j ends the chain by scheduling mostrarCerrarVentana. With no packs, unir0 does this
        ' directly.
        listaScriptUnir.Add("function unir" & j & "() {setTimeout(mostrarCerrarVentana," & timeOut & ");}")


        ' Script order: mark row0 and schedule sustituir0, then every substitution function, then
        ' every merge function. All of it goes into one script element appended to MyBody.
        strUnirDocumentos = New StringBuilder
        strUnirDocumentos.AppendLine("procesando('row0');")
        strUnirDocumentos.AppendLine("setTimeout(sustituir0," & timeOut & ");")
        'ahora montamos todos las funciones = guardar, procesar, etc.
        ' 1 añadimos para todas las funciones de SUSTITUIR

        For Each scriptSustituir As String In listaScriptSustituir
            strUnirDocumentos.AppendLine(scriptSustituir)
        Next
        ' 2 añadimos para todas las funciones de UNIR

        For Each scriptUnir As String In listaScriptUnir
            strUnirDocumentos.AppendLine(scriptUnir)
        Next

        scriptSustituirSoloTags = New HtmlGenericControl("script")
        scriptSustituirSoloTags.InnerHtml = strUnirDocumentos.ToString
        MyBody.Controls.Add(scriptSustituirSoloTags)

    End Sub

    ''' <summary>
    ''' Merges the selected top-level Word documents of one group of an agenda into a single file.
    ''' With salida "0" the file is stored in a row of nbTablaSalida; otherwise it is sent to the
    ''' browser from the temporary folder. Table and column names are concatenated into the SQL, and
    ''' the ids go through IdNumericoParaSql. Returns "OK", or the exception message if any step
    ''' throws.
    ''' </summary>
    Private Function UnirDocumentosSegunGrupo(ByVal cCom As cComunArea, _
                   ByVal idAgenda As String, _
                   ByVal nbColId As String, _
                   ByVal nbTablaDocs As String, _
                   ByVal nbColBinario As String, _
                   ByVal nbColGrupoDocs As String, _
                   ByVal idGrupoDocs As String, _
                   ByVal ordenDocs As String, _
                   ByVal nbTablaSalida As String, _
                   ByVal idFilaDocFinal As String, _
                   ByVal nbColGuardarDocFinal As String, _
                   ByVal enPDF As String, _
                   ByVal salida As String, _
                   ByVal nbDocSalida As String, _
                   ByVal rutaFicherosTemporales As String) As String

        Dim documentosUnidos() As Byte
        Dim nbFormatoFichero As String
        Try

            ' Permitimos conexiones multiples a la base de datos , por motivos de eficiencia la deshabilitamos 
            ' -------------------------------------------------------------------------------------------------
            cCom.Reabrir()


            ' Ponemos los nombres de todas las columnas a MAyúsculas. Mas tarde podremos sustituir los DATOS por espacios vacíos 
            '-------------------------------------------------------------------------------------
            nbColId = nbColId.ToUpper
            ' Upper case lets the DATOS suffix be found later by the case-sensitive Replace, so
            ' DOCUMENTODATOS becomes DOCUMENTO, the column for the file name.
            nbTablaDocs = nbTablaDocs.ToUpper
            nbColBinario = nbColBinario.ToUpper
            nbColGrupoDocs = nbColGrupoDocs.ToUpper
            ordenDocs = ordenDocs.ToUpper
            nbTablaSalida = nbTablaSalida.ToUpper
            nbColGuardarDocFinal = nbColGuardarDocFinal.ToUpper


            cCom.Reabrir()

            cCom.Log("cCom Creada", "traza unir documentos", "", "")

            If Not cCom Is Nothing Then
                cCom.Log("hacer cselect", "traza unir documentos", "", "")
                ' With the values from UnirDocumentos, agenda 15 and group 3, this selects
                ' DOCUMENTODATOS and DOCUMENTO from WF_PROCESO_69_DOCUMENTOS for PADREID = 15 and
                ' GRUPODOC = 3, in ORDEN order. It keeps only rows that have a file name, whose
                ' catalog type has no DOCPADRE and whose _SELECCIONADO is 1. The join and the
                ' _SELECCIONADO filter name WF_PROCESO_69_DOCUMENTOS directly, whatever
                ' nbTablaDocs holds.
                Dim cad As String = "SELECT " & nbColBinario & ",DOCUMENTO  FROM " & nbTablaDocs & " INNER JOIN [_USB_CATDOCUMENTOS] ON [_USB_CATDOCUMENTOS].ID = WF_PROCESO_69_DOCUMENTOS.TIPODOCUMENTO WHERE " & nbColId & " = " & IdNumericoParaSql(idAgenda) & " AND " & nbColGrupoDocs & " = " & IdNumericoParaSql(idGrupoDocs) & " AND DOCUMENTO IS NOT NULL  AND [_USB_CATDOCUMENTOS].DOCPADRE IS NULL  AND WF_PROCESO_69_DOCUMENTOS._SELECCIONADO=1  ORDER BY " & ordenDocs

                cCom.Log("cselect realizada : " & cad, "traza unir documentos", "", "")

                ' Recuperamos la lista de documentos que forman el expediente que queremos unir en un solo documento 
                ' --------------------------------------------------------------------------------------------------
                cCom.Log("va ejecutar la cSelect", "traza unir documentos", "", "")

                Dim selectDocs As New cSelect_(cCom.BaseDatos, cad)
                cCom.Log("cSelect hecha", "traza unir documentos", "", "")


                cCom.Log("Va crear array() con los documentos", "traza unir documentos", "", "")

                ' One slot per returned row. contador only advances on kept rows, so kept binaries
                ' fill the array from slot 0 and any unused slots are at the end.
                Dim arrayDeDocs(selectDocs.Count - 1)() As Byte
                Dim numeroDeDocs As Integer = selectDocs.Count - 1
                cCom.Log("Array() Creado con tamaño : " + numeroDeDocs.ToString, "traza unir documentos", "", "")

                Dim manejadorDePlantillas As New cPlantillas.cPlantilla(cCom)

                cCom.Log("Declarado el manejadorDePlantillas, va a evaluar el formato de salida", "traza unir documentos", "", "")

                ' enPDF "1" picks the PDF extension for the output name and any other value gives
                ' DOCX. The same enPDF is passed to UnirDocumentos through CInt, so it must be
                ' numeric text.
                If enPDF = "1" Then
                    nbFormatoFichero = "PDF"
                Else
                    nbFormatoFichero = "DOCX"
                End If

                cCom.Log("El formato de salida será: " + nbFormatoFichero, "traza unir documentos", "", "")

                Dim contador As Integer = 0
                Dim contadorVacios As Integer = 0
                cCom.Log("Va comenzar a recorrer el array de documentos " + nbFormatoFichero, "traza unir documentos", "", "")

                While Not selectDocs.EOF
                    cCom.Log("Cursor de documentos con vuelta:" + contador.ToString, "traza unir documentos", "", "")

                    Dim extensionDelDocumento As String

                    cCom.Log("Va obtener la extension del archivo recorrido :" + selectDocs.Campo(1).ToString, "traza unir documentos", "", "")

                    ' The extension is everything after the last dot of the file name in column 1,
                    ' so "acta.final.docx" gives DOCX. For a name without a dot, LastIndexOf
                    ' returns -1, the whole name is taken as the extension, and the row is counted
                    ' as not Word.
                    extensionDelDocumento = selectDocs.Campo(1).Substring(selectDocs.Campo(1).LastIndexOf(".") + 1, selectDocs.Campo(1).Length - selectDocs.Campo(1).LastIndexOf(".") - 1)
                    extensionDelDocumento = extensionDelDocumento.ToUpper
                    cCom.Log("La extension en  :" + contador.ToString + " Es: " + extensionDelDocumento, "traza unir documentos", "", "")

                    ' Only DOC and DOCX binaries are merged; every other extension, PDF included,
                    ' is counted in contadorVacios instead.
                    If extensionDelDocumento = "DOC" Or extensionDelDocumento = "DOCX" Then
                        cCom.Log("Va meter el documento en el array", "traza unir documentos", "", "")
                        arrayDeDocs(contador) = CType(selectDocs.Campo(0), Byte())
                        cCom.Log("Documento metido en el array: " + selectDocs.Campo(1).ToString, "traza unir documentos", "", "")

                        contador += 1
                    Else
                        contadorVacios += 1
                    End If
                    cCom.Log("Finaliza la vuelta con contador = " + contador.ToString + " y el contador de vacios: " + contadorVacios.ToString, "traza unir documentos", "", "")
                    selectDocs.MoveNext()
                    cCom.Log("Mueve al siguiente documento", "traza unir documentos", "", "")
                End While

                ' Example: five rows of which two are PDF leave slots 0 to 2 filled and slots 3
                ' and 4 empty. Shrinking the array by contadorVacios (2) then leaves exactly the
                ' three Word binaries in ORDEN order.
                cCom.Log("Ha metido " & contador.ToString & "DOC + " & contadorVacios.ToString & "en PDF y va eliminar " & contadorVacios.ToString & " documentos en PDF", "traza unir documentos", "", "")

                ' Cuando ya están recorridos todos los documentos , quitamos los pdf que no hayan sido convertidos

                Array.Resize(arrayDeDocs, arrayDeDocs.Length - contadorVacios)

                cCom.Log("El array de documento contiene: " + arrayDeDocs.Length.ToString, "traza unir documentos", "", "")

                cCom.Log("Va obtener el documento unido", "traza unir documentos", "", "")

                ' Unir documentos y traer binario 
                ' ------------------------------
                documentosUnidos = manejadorDePlantillas.UnirDocumentos(arrayDeDocs, CInt(enPDF), rutaFicherosTemporales, nbDocSalida, salida, cCom, Session.SessionID)
                ' The merged binary comes from cPlantilla.UnirDocumentos, given the temporary
                ' folder, the output name, salida and the session id. The path
                ' rutaFicherosTemporales & nbDocSalida & "." & format is the one opened below when
                ' salida is not "0".
                cCom.Log("documento unido con tamaño: " + documentosUnidos.Length.ToString, "traza unir documentos", "", "")

                ' Voclvemos a guardar el documento
                ' --------------------------------
                If Not documentosUnidos Is Nothing Then

                    cCom.Log("documento unido", "traza unir documentos", "", "")

                    If salida = "0" Then

                        cCom.Log("salida 0 va actualizar con el documento unido", "traza unir documentos", "", "")
                        nbColGuardarDocFinal = nbColGuardarDocFinal.ToUpper
                        ' Ponemos los nombres de todas las columnas a MAyúsculas. Mas tarde podremos sustituir los DATOS por espacios vacíos 
                        Dim nbColDocumento As String = nbColGuardarDocFinal.Replace("DATOS", String.Empty)
                        ' For pack 8 and title "Expediente" in DOCX, this gives UPDATE
                        ' WF_PROCESO_69_PACKS SET DOCUMENTO = (the name Expediente.DOCX as
                        ' formatted by SQL) WHERE ID = 8. The name is written first, and the
                        ' binary goes into DOCUMENTODATOS of the same row next.
                        Dim valSql As String = "UPDATE " & nbTablaSalida & " SET " & nbColDocumento & "=" & SQL(nbDocSalida & "." & nbFormatoFichero, True, -1) & " WHERE ID = " & IdNumericoParaSql(idFilaDocFinal)
                        cCom.BaseDatos.EjecutarComando(valSql)
                        cCom.BaseDatos.GuardarArchivo(nbTablaSalida, nbColGuardarDocFinal, " WHERE ID = " & IdNumericoParaSql(idFilaDocFinal), documentosUnidos)
                        cCom.Log("update realizado", "traza unir documentos", "", "")

                    Else
                        ' Any salida other than "0" sends the file from the temporary folder to
                        ' the response, named title.format, without touching the database.
                        cUtilMisc.OpenFile(Me, rutaFicherosTemporales & nbDocSalida & "." & nbFormatoFichero, nbDocSalida & "." & nbFormatoFichero)

                    End If
                End If
            Else
                cCom.Log("cCom es nothing", "trzaza unir documentos", "", "")

            End If

        Catch ex As Exception
            cCom.Log("Problema Uniendo: " + ex.Message, "traza unir documentos", "", "")
            ' Errors are returned as text rather than thrown, so the Ajax caller receives either
            ' "OK" or the exception message.
            Return ex.Message

        End Try

        Return "OK"

    End Function

    ''' <summary>
    ''' Builds an HTML table string by concatenation: a first row of column names, then one row per
    ''' DataRow with each value's ToString. A table with no columns and no rows still gives
    ''' &lt;table&gt;&lt;tr&gt;&lt;/tr&gt;&lt;/table&gt;.
    ''' </summary>
    Shared Function ConvertDataTableToHTML(ByVal dt As DataTable) As String

        Dim html As String = "<table>"

        html &= "<tr>"

        For i As Integer = 0 To dt.Columns.Count - 1

            html &= "<td>" & dt.Columns(i).ColumnName & "</td>"

        Next

        html &= "</tr>"

        For i As Integer = 0 To dt.Rows.Count - 1

            html &= "<tr>"

            For j As Integer = 0 To dt.Columns.Count - 1

                html &= "<td>" & dt.Rows(i)(j).ToString & "</td>"

            Next

            html &= "</tr>"

        Next

        html &= "</table>"

        Return html

    End Function

    ''' <summary>
    ''' Runs one document of the list through four steps: tag replacement, insertion of children,
    ''' clearing of leftover tags and saving, moving Estado through E2, E4 and E5. The document is
    ''' found by idVistaRegistroForm among the objects stored by Page_LoadComplete, so the page must
    ''' have loaded in this session first. tipoDocumento, nombre, formulario and idCliente are not
    ''' read. Returns "OK", "Error", or "Error" followed by an exception message.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Shared Function SustituirValorEnDocumento(ByVal tipoDocumento As String, ByVal idVistaRegistroForm As String, ByVal nombre As String, ByVal formulario As String, ByVal guardarComoPDF As String, ByVal idCliente As String) As String

        Try

            Dim cCom As cComunArea = HttpContext.Current.Session.Item("VariablesGlobales")

            cCom.Reabrir()

            Dim objetoDeDocumento As cDocumentoUBs
            Dim contenedorDeFichas As cGenerarDocumentosUBSAux_ = HttpContext.Current.Session.Item(MIVSESSION)

            Dim rutaFicherosTemporales As String = cUtilMisc.GetPhysycalTmpPath(cCom, HttpContext.Current.Request.PhysicalApplicationPath)

            ' A missing session entry and an id that is not among the keys both return plain
            ' "Error" without logging.
            If contenedorDeFichas Is Nothing Then
                Return "Error"
            End If

            ' Collection.Contains checks keys, and the list is keyed by document Id, so this
            ' argument must be a document Id as written into the script.
            If Not contenedorDeFichas.DocumentosEnLista.Contains(idVistaRegistroForm) Then
                Return "Error"
            End If
            objetoDeDocumento = contenedorDeFichas.DocumentosEnLista(idVistaRegistroForm)

            Dim mensajeError As String = String.Empty

            ' -------------
            ' Sustitutuimos los tags del documento 
            ' ------------
            Dim estaOK As Boolean

            ' This call also creates the document's MiPlantilla, which the following steps use. A
            ' failure stops here and leaves Estado where it was (E1_Inicio at first), which a
            ' parent later treats as a child with errors.
            estaOK = objetoDeDocumento.SustituirElementosEnPlantillas(cCom, rutaFicherosTemporales, guardarComoPDF)

            If estaOK Then
                objetoDeDocumento.Estado = cDocumentoUBs.eEstadosDeDocumento.E2_Tratamiento_De_Datos
            Else
                objetoDeDocumento.EsError(cCom, mensajeError)
                Return "Error"
            End If

            ' -------------
            ' Insertamos los documentos hijos del documento 
            ' ------------

            mensajeError = String.Empty
            ' Children come earlier in the chain, so their Estado and MiPlantilla are normally set
            ' by now. The result is Not ConError, so any error recorded on this document makes it
            ' False.
            estaOK = objetoDeDocumento.InsertarDocumentosHijos(cCom)
            If estaOK Then
                objetoDeDocumento.Estado = cDocumentoUBs.eEstadosDeDocumento.E4_FinalizadaSustitucion
            Else
                objetoDeDocumento.EsError(cCom, mensajeError)
                Return "Error"
            End If

            ' Runs after child insertion and before saving.
            objetoDeDocumento.LimpiarCadenasDeSustitucion(cCom)

            ' -------------
            ' Guardamos el fichero en la base de datos 
            ' ------------
            If objetoDeDocumento.GuardarFicheroEnBaseDeDatos(cCom) Then
                objetoDeDocumento.Estado = cDocumentoUBs.eEstadosDeDocumento.E5_FinalizadoYGuardad
                Return "OK"
            Else
                objetoDeDocumento.EsError(cCom, mensajeError)
                Return "Error"
            End If

        Catch ex As Exception
            ' An exception is returned as "Error" directly followed by its message, with no
            ' separator.
            Return "Error" & ex.Message
        End Try


    End Function
    ''' <summary>
    ''' Sustituye los tags de los documentos hijos y los guarda junto con el documento padre en una nueva FIchero 
    ''' </summary>
    ''' <param name="idAgenda">
    ''' Identificadoe de la agenda y de paso del cliente 
    ''' </param>
    ''' <param name="idPacks">
    ''' Identificador de los expedientes . El mismo expediente puede aparecer repetido en la BBDD por lo tanto cada uno se le asigna un identificador numérico único 
    ''' </param>

    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.Read)> _
    Shared Function UnirDocumentos(ByVal idAgenda As String, ByVal grupo As String, ByVal idPacks As String, ByVal titulo As String, ByVal guardarEnPDF As String) As String

        Dim cCom As cComunArea

        Try

            cCom = HttpContext.Current.Session.Item("VariablesGlobales")
            Dim rutaFicherosTemporales As String = cUtilMisc.GetPhysycalTmpPath(cCom, HttpContext.Current.Request.PhysicalApplicationPath)
            ' UnirDocumentosSegunGrupo is an instance method, so a new page object is created only
            ' to call it.
            Dim manejadorGD As New ws_GenerarDocumentosUBS
            ' Fixed arguments: documents come from WF_PROCESO_69_DOCUMENTOS filtered by PADREID
            ' and GRUPODOC and ordered by ORDEN. With salida "0", the merged file is always stored
            ' in DOCUMENTODATOS of WF_PROCESO_69_PACKS row idPacks, named after titulo.
            Return manejadorGD.UnirDocumentosSegunGrupo(cCom, idAgenda, "PADREID", "WF_PROCESO_69_DOCUMENTOS", "DOCUMENTODATOS", "GRUPODOC", grupo, "ORDEN", _
                                                                             "WF_PROCESO_69_PACKS", idPacks, "DOCUMENTODATOS", guardarEnPDF, "0", titulo, rutaFicherosTemporales)

        Catch ex As Exception
            ' Unlike UnirDocumentosSegunGrupo, exceptions thrown here come back prefixed with
            ' "Error:".
            Return "Error:" + ex.Message
        End Try


    End Function

    ''' <summary>
    ''' Holds the CSS class name given to the first table in CargarDocumentosEnFormulario.
    ''' </summary>
    Public Class GD
        Public Const Table As String = "PWGD_Table"
    End Class
    ''' <summary>
    ''' One document to generate, marked Serializable and kept in the session inside
    ''' cGenerarDocumentosUBSAux_. DocumentosHijos and DocumentoPadre point at the same objects that
    ''' appear in DocumentosEnLista, so state set on a child while it is processed is seen by its
    ''' parent.
    ''' </summary>
    <Serializable()> _
    Public Class cDocumentoUBs
        Public Id As String = String.Empty
        Public TipoDocumento As String = String.Empty
        ''' <summary>
        ''' Parent id read from the docpadre column, empty for a top-level document. Lista2Arbol
        ''' uses it to attach the document to its parent.
        ''' </summary>
        Public IdDocumentoPadre As String = String.Empty
        Public FormularioOrigenDeDatos As String = String.Empty
        Public IdOrigenDeDatos As String = String.Empty
        ''' <summary>
        ''' Text in the parent's template where this document's table is inserted, read from the tag
        ''' column. It is also gathered by CadenasDeSustitucionEnHijos.
        ''' </summary>
        Public ClaveSustitucionEnPadre As String = String.Empty
        ''' <summary>
        ''' Children keyed by their Id, filled by Lista2Arbol.
        ''' </summary>
        Public DocumentosHijos As New Collection
        Public DocumentoPadre As cDocumentoUBs = Nothing
        Public IdCliente As String = String.Empty
        Public NombreCliente As String = String.Empty


        ' Campos no persisistid 
        Public Enum eEstadosDeDocumento
            E1_Inicio = 1
            E2_Tratamiento_De_Datos = 2
            E3_Tratamiento_De_Documetos_Hijos = 3
            E4_FinalizadaSustitucion = 4
            E5_FinalizadoYGuardad = 5
        End Enum
        ''' <summary>
        ''' Advanced by SustituirElementosEnPlantillas and SustituirValorEnDocumento. A parent's
        ''' InsertarDocumentosHijos treats a child still at E1_Inicio or below as failed.
        ''' </summary>
        Public Estado As eEstadosDeDocumento = eEstadosDeDocumento.E1_Inicio

        ''' <summary>
        ''' Set only by EsError and never reset, so once True, InsertarDocumentosHijos returns False
        ''' for this document.
        ''' </summary>
        Public ConError As Boolean = False
        ''' <summary>
        ''' Translated error texts separated by line breaks, built by EsError.
        ''' </summary>
        Public ListaErrores As String = String.Empty

        ' Datos del documento final que se va a generar
        Public DocumentoGenerado_Tabla As String = String.Empty
        Public DocumentoGenerado_Columna As String = String.Empty
        Public DocumentoGenerado_ColumnaId As String = String.Empty
        Public DocumentoGenerado_ColumnaNombre As String = String.Empty
        Public DocumentoGenerado_Nombre As String = String.Empty
        ''' <summary>
        ''' Id of the row that receives the generated file; for documents loaded by
        ''' CargarArbolDeDocumentos it equals Id. It is part of the file name and of the WHERE
        ''' clause in GuardarFicheroEnBaseDeDatos.
        ''' </summary>
        Public DocumentoGenerado_Id As String = String.Empty
        ''' <summary>
        ''' Full path of the working copy in the temporary folder, set by
        ''' SustituirElementosEnPlantillas and read back by GuardarFicheroEnBaseDeDatos.
        ''' </summary>
        Public DocumentoGenerado_RutaTemporal As String = String.Empty

        ' Cache de Ficheros y plantillas
        Public MiPlantilla As cPlantillas.cPlantilla = Nothing

        ''' <summary>
        ''' Tries three sources in turn: by IdCliente when it is set and found; otherwise the
        ''' document type's catalog name plus the agenda id; otherwise the translated word for
        ''' document plus "-" and the agenda id. The result is stored in NombreCliente and returned.
        ''' </summary>
        Public Function CargarNombreDeCliente(ByVal aCom As cComunArea, ByVal IdAgenda As String) As String
            '---------------------------------------------------------------------------------------------------------
            ' Cargamosr el nombre del cliente a partir del id del cliente o del documento 
            '----------------------------------------------------------------------------------------------------------

            If Not IsNull(IdCliente) AndAlso Me.pCargarNombreDeClienteXIdCliente(aCom) Then
                ' Si tenemos id del cliente lo buscamos a partirr del id
                Return NombreCliente

            ElseIf Me.pCargarNombreDeClienteSinIdCliente(aCom, IdAgenda) Then
                ' Sino lo intentamos cargar por el nombre del Tipo de Documento
                Return NombreCliente
            End If

            NombreCliente = aCom.GetWord("¬Documento", Nothing) & "-" & IdAgenda
            Return NombreCliente

        End Function
        Protected Function pCargarNombreDeClienteXIdCliente(ByVal aCom As cComunArea) As Boolean
            '---------------------------------------------------------------------------------------------------------
            ' Cargamosr el nombre del cliente a partir del id del cliente
            '----------------------------------------------------------------------------------------------------------
            Dim selectNombre As New cSelect_(aCom.BaseDatos, "SELECT  NOMBRE,APELLIDOS,APELLIDO2 FROM [_UBS_CLIENTES] WHERE  ID = " & IdCliente)
            ' No row for the id means False, so CargarNombreDeCliente moves on to the next source.
            If selectNombre.EOF Then
                Return False

            Else
                ' Each part is trimmed and joined with single spaces, then the whole is trimmed.
                ' One Replace pass turns the double space left by an empty middle part into one:
                ' "Ana", "" and "Ruiz" give "Ana  Ruiz" and then "Ana Ruiz".
                NombreCliente = selectNombre.Campo("NOMBRE").ToString.Trim & " " & selectNombre.Campo("APELLIDOS").ToString.Trim & " " & selectNombre.Campo("APELLIDO2").ToString.Trim

                NombreCliente = NombreCliente.Trim.Replace("  ", " ")
                Return True
            End If

        End Function
        ''' <summary>
        ''' The SQL builds the name itself from the type's NOMBRE, a dash and the agenda id, so type
        ''' "Informe" and agenda 15 give "Informe-15". No catalog row for TipoDocumento gives False.
        ''' </summary>
        Protected Function pCargarNombreDeClienteSinIdCliente(ByVal aCom As cComunArea, ByVal IdAgenda As String) As Boolean
            '---------------------------------------------------------------------------------------------------------
            ' Cargamosr el nombre del cliente a partir del tipo de documento
            '----------------------------------------------------------------------------------------------------------
            Dim selectNombre As New cSelect_(aCom.BaseDatos, "SELECT NOMBRE + '-' + CAST(" & ws_GenerarDocumentosUBS.IdNumericoParaSql(IdAgenda) & " AS VARCHAR) FROM [_USB_CATDOCUMENTOS] WHERE ID = " & Me.TipoDocumento)
            If selectNombre.EOF Then
                Return False

            Else
                NombreCliente = selectNombre.Campo(0).ToString.Trim
                Return True
            End If

        End Function
        ''' <summary>
        ''' Writes only messages whose level is at or below the limit in option
        ''' CATALOGO_PLANTILLA_UBS_LOG, with 2 given to Str2Int as its second argument. With limit
        ''' 2, level 3 messages are dropped and levels 0 to 2 are written. Each line starts with the
        ''' document Id and is tagged ERROR or TRAZA PLANTILLA according to EsError.
        ''' </summary>
        Protected Sub Log(ByVal aCom As cComunArea, ByVal Texto As String, Optional ByVal NivelDLog As Integer = 2, Optional ByVal EsError As Boolean = False)
            '----------------------------------------------------------------------------------------
            'Ver el str Texto en el log ( si tiene suficiente nivel)
            '----------------------------------------------------------------------------------------
            Dim NivelMaximoDetraza As Integer

            NivelMaximoDetraza = Str2Int(aCom.MisOpciones.GetOpcionValue("CATALOGO_PLANTILLA_UBS_LOG", False), 2)

            ' Añadimos una traza al log
            '--------------------------
            If NivelDLog > NivelMaximoDetraza Then
                Return
            End If

            aCom.Log("Documento=" & Me.Id & ": " & Texto, IIf(EsError, "ERROR", "TRAZA PLANTILLA"), "", "")

        End Sub
        ''' <summary>
        ''' Always returns False, so callers can fail and record the error in one step with Return
        ''' EsError(...). It logs at level 0, marks ConError, and appends the translated message to
        ''' ListaErrores with a line break before it unless the list was empty.
        ''' </summary>
        Public Function EsError(ByVal aCom As cComunArea, ByVal Mensaje As String) As Boolean
            '--------------------------------------------------------------------------------------
            'El proceso de crear resolución marca un error en el resultado
            'Lo anotamos en el log y en los resultados 
            '--------------------------------------------------------------------------------------
            Log(aCom, Mensaje, 0, True)
            ConError = True
            Me.ListaErrores = Me.ListaErrores & IIf(IsNull(Me.ListaErrores), String.Empty, vbCrLf) & aCom.GetWord(Mensaje, Nothing)

            Return False


        End Function
        ''' <summary>
        ''' Copies the template for TipoDocumento to a new temporary file and fills its tags with
        ''' data of FormularioOrigenDeDatos for IdOrigenDeDatos. TXT and HTM files use plain text
        ''' replacement, and DOC and DOCX use the Word routine. Other extensions are copied without
        ''' replacement and still count as success. Returns True and sets Estado to E2 only when no
        ''' step failed.
        ''' </summary>
        Public Function SustituirElementosEnPlantillas(ByVal aCom As cComunArea, ByVal rutaFicherosTemporales As String, ByVal devolverEnPDF As String) As Boolean
            '---------------------------------------------------------------------------
            ' Ejecuta la sustitución de los tags de la plantilla de expdiente del tipo "devolverEnPdf" utilizando un objeto Plantila.Plantilla de tipo devolverEnPdf
            '------------------------------------------------------------------------------

            Try
                Log(aCom, "SustituirElementosEnPlantillas", 0, False)
                Log(aCom, "SustituirElementosEnPlantillas.ruta ficherosTemporales :" & rutaFicherosTemporales & "va obtener formato fichero", 2, False)

                Log(aCom, "SustituirElementosEnPlantillas.constructor del manejador de plantillas", 3, False)
                MiPlantilla = New cPlantillas.cPlantilla(aCom)
                Log(aCom, "SustituirElementosEnPlantillas.configuración de plantilla: Tabla=" & MiPlantilla.Config_TablaPlantillas & ", Columna=" & MiPlantilla.Config_ColumnaPlantilla & ", ColumnaId=" & MiPlantilla.Config_ColumnaIdPlantilla & ", ColumnaNombre=" & MiPlantilla.Config_ColumnaNombrePlantilla, 2, False)

                Log(aCom, "SustituirElementosEnPlantillas.Carga datos de la plantilla", 3, False)
                If Not MiPlantilla.LoadXId(Me.TipoDocumento) Then
                    Return EsError(aCom, "SustituirElementosEnPlantillas.Error al Cargar datos de la plantilla. Id=" & Me.TipoDocumento)
                End If
                ' The file name joins the source form, the target row id and a yyyyMMddhhmmss
                ' stamp with the template extension, for example
                ' VIEW_UBS_DOC.GENERAL-37-(stamp).DOCX. Successive runs for the same row therefore
                ' normally get different names.
                Log(aCom, "SustituirElementosEnPlantillas.extensión del fichero de plantilla=" & MiPlantilla.Extension, 2, False)

                ' Obtenemos la plantilla del paquete dela cache 
                ' ----------------------------------------------
                Me.DocumentoGenerado_Nombre = Me.FormularioOrigenDeDatos & "-" & Me.DocumentoGenerado_Id & "-" & System.DateTime.Now.ToString("yyyyMMddhhmmss") & "." & MiPlantilla.Extension
                Me.DocumentoGenerado_RutaTemporal = rutaFicherosTemporales & Me.DocumentoGenerado_Nombre

                Log(aCom, "SustituirElementosEnPlantillas.leer fichero Plantilla", 3, False)
                If Not MiPlantilla.LeerPlantilla_A_Ruta(Me.DocumentoGenerado_RutaTemporal) Then
                    Return EsError(aCom, "SustituirElementosEnPlantillas.Error al leer el fichero de plantilla a la ruta:" & Me.DocumentoGenerado_RutaTemporal)
                End If

                ' Obtenemos los datos que se van a usar en el Reemplazo 
                ' -----------------------------------------------------
                Log(aCom, "SustituirElementosEnPlantillas.obtener datos del formulario=" & FormularioOrigenDeDatos & " Id=" & Id, 2, False)
                Dim mensajeError As String = String.Empty
                ' Form data are loaded through the template object before any replacement. Nothing
                ' here stops the document, with mensajeError appended to the recorded error.
                Dim datosForm As cCatalogFormulario = MiPlantilla.Cargarformulario(Me.FormularioOrigenDeDatos, Me.IdOrigenDeDatos, mensajeError)
                Log(aCom, "SustituirElementosEnPlantillas.datos form obtenidos", 3, False)
                If datosForm Is Nothing Then
                    Me.EsError(aCom, "SustituirElementosEnPlantillas.Error al leer los datos:" & mensajeError)
                    Return False
                End If

                ' Generamos el documento concreto 
                ' -------------------------------
                Dim mensajeDeError As String = String.Empty
                Dim extension As String = MiPlantilla.Extension
                ' Plain-text and Word replacement are separate checks on the same extension. A
                ' plain-text failure returns False without calling EsError, so ConError keeps its
                ' previous value.
                If extension = "TXT" Or extension.Contains("HTM") Then
                    Log(aCom, "SustituirElementosEnPlantillas.buscarReemplazarFICHEROPLANO tipo " & extension, 2, False)
                    If MiPlantilla.buscarReemplazarFICHEROPLANO(Me.DocumentoGenerado_RutaTemporal, Me.Id, mensajeDeError) Then
                        Log(aCom, "SustituirElementosEnPlantillas.buscarReemplazarFICHEROPLANO=OK", 2, False)
                    Else
                        Log(aCom, "SustituirElementosEnPlantillas.buscarReemplazarFICHEROPLANO=Error:" + mensajeDeError, 2, False)
                        Return False
                    End If
                End If

                If extension = "DOC" Or extension = "DOCX" Then

                    ' Si es WORD remplazamos en la plantilla y guardamos en la tabla de impresiones 
                    ' ----------------------------------------------------------------------------------------------------------
                    Try
                        Log(aCom, "SustituirElementosEnPlantillas.Remplazar en Word " & extension, 2, False)
                        If devolverEnPDF = "1" Then
                            extension = "PDF"
                            Log(aCom, "SustituirElementosEnPlantillas.Resultado en PDF", 2, False)
                        End If
                        Log(aCom, "SustituirElementosEnPlantillas.buscarReemplazarDOCUMENTOSWORD", 3, False)
                        ' Word replacement works on the copy at DocumentoGenerado_RutaTemporal
                        ' using Me.Id. A failure is logged at level 0 and returns False without
                        ' marking ConError, while an exception goes through EsError.
                        If MiPlantilla.buscarReemplazarDOCUMENTOSWORD(aCom, Me.DocumentoGenerado_RutaTemporal, Me.Id, mensajeDeError) Then
                            Log(aCom, "SustituirElementosEnPlantillas.buscarReemplazarDOCUMENTOSWORD=OK", 3, False)
                        Else
                            Log(aCom, "SustituirElementosEnPlantillas.buscarReemplazarDOCUMENTOSWORD=Error " + mensajeDeError, 0, False)
                            Return False
                        End If
                    Catch ex As Exception

                        Return EsError(aCom, "Exception:" + ex.Message)

                    End Try

                End If


            Catch ex As Exception

                Return EsError(aCom, "Exception:" + ex.Message)

            End Try

            Estado = eEstadosDeDocumento.E2_Tratamiento_De_Datos
            Log(aCom, "SustituirElementosEnPlantillas=Ok", 2, False)
            Return True


        End Function

        ''' <summary>
        ''' Inserts the table of each child's template at that child's tag in this document's
        ''' template, then passes the children's tags to LimpiarCadenas. A child still at E1_Inicio
        ''' or below is recorded as an error and skipped, but the loop goes on so every child is
        ''' tried. The result is False when any error has been recorded on this document.
        ''' </summary>
        Public Function InsertarDocumentosHijos(ByVal aCom As cComunArea) As Boolean
            '-------------------------------------------------------------------------------------
            'Implementamos los documentos hijos 
            '----------------------------------------------------------------------------------

            Try

                Log(aCom, "InsertarDocumentosHijos", 0, False)

                Dim mensajeDeError As String = String.Empty

                ' MiPlantilla must already exist from SustituirElementosEnPlantillas on this
                ' document, and each child's MiPlantilla from its own run, which the order of
                ' DocumentosEnLista provides when the script runs in sequence.
                For Each dhijo As cDocumentoUBs In Me.DocumentosHijos

                    Dim claveSustitucion As String
                    Log(aCom, "InsertarDocumentosHijos.Documento=" & dhijo.DocumentoGenerado_Nombre, 2, False)

                    ' si el documento hijo no se ha leido marcamos un error
                    If dhijo.Estado <= cDocumentoUBs.eEstadosDeDocumento.E1_Inicio Then
                        Me.EsError(aCom, aCom.GetWord(ERROR_Documento_Hijo_Error, Nothing) & ":" & dhijo.DocumentoGenerado_Nombre)

                    Else

                        ' Si el fichero está OK insertamos una tabla en el padre obteniendo la tabla de la plnantilla del hijo
                        ' -------------------------------------------------------------------------------------------------------------
                        claveSustitucion = dhijo.ClaveSustitucionEnPadre
                        Log(aCom, "InsertarDocumentosHijos.InsertarTablaEnDocumento Cadena=" & claveSustitucion, 1, False)

                        ' Recorremos la primera tabla y sustituimos su addendum en las páginas del documento 
                        ' ----------------------------------------------------------------------------------
                        mensajeDeError = String.Empty

                        If MiPlantilla.InsertarTablaEnDocumento(aCom, claveSustitucion, dhijo.MiPlantilla, mensajeDeError) Then
                            Log(aCom, "InsertarDocumentosHijos.InsertarTablaEnDocumento=OK", 1, False)
                        Else

                            Me.EsError(aCom, mensajeDeError)

                        End If
                    End If

                Next

                ' Limpiamos las cadenasq que no se han sustituido.
                ' -----------------------------------------------
                Log(aCom, "InsertarDocumentosHijos.LimpiarCadenas", 1, False)
                mensajeDeError = String.Empty
                ' The collection passed here holds the children's tags from
                ' CadenasDeSustitucionEnHijos. A failure is recorded and returned as False.
                If MiPlantilla.LimpiarCadenas(aCom, Me.CadenasDeSustitucionEnHijos, mensajeDeError) Then
                    Log(aCom, "InsertarDocumentosHijos.LimpiarCadenas=OK", 1, False)
                Else
                    Return Me.EsError(aCom, mensajeDeError)
                End If

                Return Not Me.ConError

            Catch ex As Exception
                Return EsError(aCom, ex.Message)
            End Try


        End Function

        ''' <summary>
        ''' Reads every tag in _UBS_TAGS, drops repeats, and passes the rest to
        ''' MiPlantilla.LimpiarCadenas as the tags to exclude. Returns True on success, otherwise
        ''' the False from EsError.
        ''' </summary>
        Public Function LimpiarCadenasDeSustitucion(ByVal aCom As cComunArea) As Boolean
            '----------------------------------------------------------------------------------------

            'Limpiamos las cadenas de sustitución 
            '--------------------------------------
            Try

                Log(aCom, "LimpiarCadenasDeSustitucion", 0, False)

                Dim MensajeDeError As String = String.Empty

                Dim selectTagsDelDocumento As cSelect_

                selectTagsDelDocumento = New cSelect_(aCom.BaseDatos, "SELECT TAG FROM _UBS_TAGS")

                Dim tagsaDejar As Collection = New Collection
                Dim aux As String = String.Empty
                ' Recorremos los TAGS UBS para excluirlos de la eliminación 
                ' ------------------------------------------------------------
                Do While Not selectTagsDelDocumento.EOF
                    aux = selectTagsDelDocumento.Campo(0).ToString
                    ' Por si acaso en la tabla de configuraciñon hay tags repetidos 
                    If Not tagsaDejar.Cast(Of String).Contains(aux) Then
                        tagsaDejar.Add(aux)
                    End If
                    selectTagsDelDocumento.MoveNext()
                Loop

                If MiPlantilla.LimpiarCadenas(aCom, tagsaDejar, MensajeDeError) Then
                    Log(aCom, "LimpiarCadenasDeSustitucion.LimpiarCadenas=OK", 1, False)
                    Return True
                Else
                    Return Me.EsError(aCom, MensajeDeError)
                End If

            Catch ex As Exception
                Return EsError(aCom, ex.Message)
            End Try


        End Function
        ''' <summary>
        ''' Writes the generated file name to DocumentoGenerado_ColumnaNombre and the file at
        ''' DocumentoGenerado_RutaTemporal to DocumentoGenerado_Columna, in the row where
        ''' DocumentoGenerado_ColumnaId equals DocumentoGenerado_Id. For list documents, id 37 gives
        ''' UPDATE WF_PROCESO_69_DOCUMENTOS SET DOCUMENTO = (name) WHERE ID=37, followed by the
        ''' binary into DOCUMENTODATOS. Returns GuardarArchivo's result.
        ''' </summary>
        Public Function GuardarFicheroEnBaseDeDatos(ByVal aCom As cComunArea) As Boolean
            '------------------------------------------------------------------------------
            ' Actualizamos los campos de la base de datos con la ruta del fichero y el binario
            '-----------------------------------------------------------------------------------------
            Dim sentenciaSql As String
            Try
                Log(aCom, "GuardarFicheroEnBaseDeDatos", 3, False)

                ' Ejecutamos la sentencia sql que actualiza el nombre del fichero generado en la tabla de los documentos 
                ' -------------------------------------------------------------------
                sentenciaSql = "UPDATE " & Me.DocumentoGenerado_Tabla & _
                    " SET " & Me.DocumentoGenerado_ColumnaNombre & " = " & SQL(Me.DocumentoGenerado_Nombre, True, -1) & _
                    " WHERE " & Me.DocumentoGenerado_ColumnaId & "=" & Me.DocumentoGenerado_Id

                aCom.BaseDatos.EjecutarComando(sentenciaSql)

                ' Guardamos el binario del fichero generado
                ' -------------------------------------------------------------------
                Return aCom.BaseDatos.GuardarArchivo(Me.DocumentoGenerado_Tabla, Me.DocumentoGenerado_Columna, " WHERE " & Me.DocumentoGenerado_ColumnaId & "=" & Me.DocumentoGenerado_Id, Me.DocumentoGenerado_RutaTemporal)

            Catch ex As Exception
                Return EsError(aCom, ex.Message)

            End Try

        End Function
        ''' <summary>
        ''' Gathers ClaveSustitucionEnPadre of the children in child order for
        ''' InsertarDocumentosHijos. A new collection is built on every read.
        ''' </summary>
        Public ReadOnly Property CadenasDeSustitucionEnHijos() As Collection
            Get
                Dim retorno As New Collection

                For Each doc As cDocumentoUBs In Me.DocumentosHijos
                    If Not retorno.Contains(doc.ClaveSustitucionEnPadre) Then
                        retorno.Add(doc.ClaveSustitucionEnPadre)
                    End If
                Next

                Return retorno

            End Get
        End Property

    End Class

    ''' <summary>
    ''' Session container. DocumentosEnArbol holds the top-level documents keyed by Id.
    ''' DocumentosEnLista holds every document keyed by Id in processing order, each child before
    ''' its parent.
    ''' </summary>
    <Serializable()> _
    Public Class cGenerarDocumentosUBSAux_
        Inherits cAuxPage_

        Public DocumentosEnArbol As New Collection
        Public DocumentosEnLista As New Collection

        ''' <summary>
        ''' Loads every row of WF_PROCESO_69_DOCUMENTOS for the agenda, fills the document fields
        ''' and display name, then builds the tree and the processing list. Each generated file is
        ''' set to be written back to the DOCUMENTO and DOCUMENTODATOS columns of the same row.
        ''' </summary>
        Public Sub CargarArbolDeDocumentos(ByVal aCom As cComunArea, ByVal IdAgenda As String)

            ' Cargamos la lista de los tipos de docuemntos segun la agenda con el binario 
            Dim cad As String = "SELECT *  FROM WF_PROCESO_69_DOCUMENTOS  WHERE PADREID = " & ws_GenerarDocumentosUBS.IdNumericoParaSql(IdAgenda)

            Dim select1 As New cSelect_(aCom.BaseDatos, cad)
            Dim lista1 As New Collection
            Dim documento As cDocumentoUBs

            ' Cargamos la lista de todos los documentos en un AL1_Lista
            ' ----------------------------------------------------
            While Not select1.EOF

                documento = New cDocumentoUBs
                ' A repeated id is skipped, so the first row read for an id wins. lista1 is keyed
                ' by Id for the parent lookups in Lista2Arbol.
                documento.Id = select1.Campo("id").ToString

                ' En el caso que dos 
                If Not lista1.Contains(documento.Id) Then

                    ' Cargamos los datos del documento 
                    ' =================================
                    documento.TipoDocumento = select1.Campo("tipodocumento").ToString
                    documento.IdCliente = select1.Campo("idcliente").ToString
                    documento.DocumentoGenerado_Id = select1.Campo("id").ToString
                    documento.DocumentoGenerado_Tabla = "WF_PROCESO_69_DOCUMENTOS"
                    documento.DocumentoGenerado_Columna = "DOCUMENTODATOS"
                    documento.DocumentoGenerado_ColumnaNombre = "DOCUMENTO"
                    documento.DocumentoGenerado_ColumnaId = "ID"

                    documento.CargarNombreDeCliente(aCom, IdAgenda)

                    ' With String.Empty as fallback, an empty docpadre leaves the document
                    ' top-level. Empty origendatos or idasociado are filled in later by
                    ' CargarDocumentosEnFormulario.
                    documento.IdDocumentoPadre = select1.CampoSiExiste("docpadre", String.Empty).ToString
                    documento.FormularioOrigenDeDatos = select1.CampoSiExiste("origendatos", String.Empty).ToString
                    documento.IdOrigenDeDatos = select1.CampoSiExiste("idasociado", String.Empty).ToString
                    documento.ClaveSustitucionEnPadre = select1.CampoSiExiste("tag", String.Empty).ToString

                    lista1.Add(documento, documento.Id)

                End If
                select1.MoveNext()

            End While

            ' Recorremos la lista para componer el árbol de documentos 
            Me.Lista2Arbol(lista1)

            ' Generamos una lista ordenada a partir del árbol 
            Me.Arbol2Lista(Nothing)


        End Sub
        ''' <summary>
        ''' A document with no parent id becomes a root. One whose parent is in the list is added to
        ''' that parent's children and linked back to it. One whose parent is missing from the list
        ''' is also kept as a root, so every document ends up either in the tree roots or under a
        ''' parent.
        ''' </summary>
        Protected Sub Lista2Arbol(ByVal Lista As Collection)
            '---------------------------------------------------------------------
            ' Recorrea la lista y crea el árbol
            '---------------------------------------------------------------------

            For Each documento As cDocumentoUBs In Lista

                If IsNull(documento.IdDocumentoPadre) Then
                    ' Si es un documento padre lo ponemos protegido en la retaguardia 
                    If Not Me.DocumentosEnArbol.Contains(documento.Id) Then
                        Me.DocumentosEnArbol.Add(documento, documento.Id)
                    End If
                Else
                    ' Si tiene padre lo buscamos en la lista y lo ponemos como hijo 
                    If Lista.Contains(documento.IdDocumentoPadre) Then
                        Dim padre As cDocumentoUBs = Lista.Item(documento.IdDocumentoPadre)
                        If Not padre.DocumentosHijos.Contains(documento.Id) Then
                            padre.DocumentosHijos.Add(documento, documento.Id)
                            documento.DocumentoPadre = padre
                        End If

                    Else
                        ' Si tiene padre y no lo hemos podido encontrar en la agenda lo insertamos para que pueda ser reemplazado más tarde ya que algún padre puede ser un hijo 
                        If Not Me.DocumentosEnArbol.Contains(documento.Id) Then
                            Me.DocumentosEnArbol.Add(documento, documento.Id)
                        End If
                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' Depth-first walk that adds each document after its own children. For roots A and D,
        ''' where A has children B and C, the list becomes B, C, A, D. Called with Nothing, it
        ''' resets DocumentosEnLista and starts from the roots.
        ''' </summary>
        Protected Sub Arbol2Lista(ByVal Padre As cDocumentoUBs)
            '-------------------------------------------------------------------------------
            ' Obtenemos los documentos hijos y los ponemos a continuación del padre
            '-------------------------------------------------------------------------------
            Dim hijo As cDocumentoUBs
            Dim col As Collection = Nothing

            If Padre Is Nothing Then
                Me.DocumentosEnLista = New Collection
                col = Me.DocumentosEnArbol
            Else
                col = Padre.DocumentosHijos

            End If

            If col Is Nothing Then
                ' Si no hay colección de hijos salimos 
                ' ------------------------------------
                Return
            End If

            For Each hijo In col
                Me.Arbol2Lista(hijo)
                ' The key check keeps one entry per Id even if the same object is reached twice.
                If Not Me.DocumentosEnLista.Contains(hijo.Id) Then
                    Me.DocumentosEnLista.Add(hijo, hijo.Id)
                End If
            Next
        End Sub
    End Class

End Class
