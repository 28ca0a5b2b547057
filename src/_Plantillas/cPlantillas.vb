Imports System.Diagnostics
Imports System.Text.RegularExpressions
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports _Apunte
Imports _Comunes.cUtilCadena

Namespace _Plantillas

    Public Class cPlantillas

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Plantilla de un tipo de documento: se lee a un fichero temporal, sus tags [COLUMNA] se rellenan con
        ''' el registro de un formulario, recibe las tablas de sus documentos hijos y se limpian las cadenas sobrantes.
        ''' Formatos: TXT, HTM/HTML y Word (DOCX; DOC y los demás a través de LibreOffice)
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Class cPlantilla

            ''' <summary>
            ''' Read by LoadXId and concatenated into its SQL, so they must be plain identifiers.
            ''' They are public, so a caller can point them at another catalogue before loading.
            ''' </summary>
            Public Config_TablaPlantillas As String = "_USB_CATDOCUMENTOS"
            Public Config_ColumnaPlantilla As String = "PLANTILLADATOS"
            Public Config_ColumnaIdPlantilla As String = "ID"
            Public Config_ColumnaNombrePlantilla As String = "PLANTILLA"

            ''' <summary>
            ''' Upper-case extension without its dot, set by LoadXId. It decides between text and
            ''' Word handling, and it is the format that Word edits are converted back to.
            ''' </summary>
            Public Extension As String = String.Empty
            ''' <summary>
            ''' Working copy set by LeerPlantilla_A_Ruta. LimpiarCadenas and InsertarTabla edit this
            ''' file, and a child passed to InsertarTablaEnDocumento is read from its own
            ''' RutaFichero.
            ''' </summary>
            Public RutaFichero As String = String.Empty

            Protected cCom As cComunArea
            ''' <summary>
            ''' Nothing until LoadXId succeeds, so LeerPlantilla_A_Ruta has to come after it.
            ''' </summary>
            Protected DatosPlantilla() As Byte
            ''' <summary>
            ''' Set by Cargarformulario and read by Tags. It stays Nothing, which means no tags, if
            ''' no record was loaded.
            ''' </summary>
            Protected Formulario As cCatalogFormulario

            Public Sub New(ByVal aCom As cComunArea)
                cCom = aCom
            End Sub

            Public ReadOnly Property EsFicheroPlano() As Boolean
                Get
                    ' HTM, HTML and any other extension containing HTM count as text, as does TXT.
                    ' An empty or unknown extension goes through Word.
                    Return Extension = "TXT" OrElse Extension.Contains("HTM")
                End Get
            End Property

            ''' <summary>
            ''' Field 0 of the row gives the file name and field 1 the template bytes. A missing
            ''' row, or either field null or blank, returns False and leaves the fields unchanged.
            ''' </summary>
            Public Function LoadXId(ByVal id As String) As Boolean
                '---------------------------------------------------------------------------
                ' Carga el nombre y el binario de la plantilla del tipo de documento
                '---------------------------------------------------------------------------
                Dim selectPlantilla As New cSelect_(cCom.BaseDatos, "SELECT " & Config_ColumnaNombrePlantilla & ", " & Config_ColumnaPlantilla & _
                    " FROM [" & Config_TablaPlantillas & "] WHERE " & Config_ColumnaIdPlantilla & " = @p0", id)

                ' OrElse checks EOF first, so Campo is never read past the end.
                If selectPlantilla.EOF OrElse IsNull(selectPlantilla.Campo(0)) OrElse IsNull(selectPlantilla.Campo(1)) Then
                    Return False
                End If

                ' Field 1 must hold binary data, or the conversion to a byte array fails here.
                DatosPlantilla = selectPlantilla.Campo(1)
                ' Example: a template named Carta.docx gives Extension DOCX.
                Extension = Path.GetExtension(selectPlantilla.Campo(0).ToString).TrimStart("."c).ToUpper
                Return True
            End Function

            ''' <summary>
            ''' Overwrites any file already at ruta. Always returns True, because write errors throw
            ''' instead. When ruta is not a .docx file, every later Word edit converts it back and
            ''' forth through LibreOffice.
            ''' </summary>
            Public Function LeerPlantilla_A_Ruta(ByVal ruta As String) As Boolean
                File.WriteAllBytes(ruta, DatosPlantilla)
                RutaFichero = ruta
                Return True
            End Function

            ''' <summary>
            ''' The view is the text before the first dot: CLIENTES.ALTA reads [CLIENTES]. Only the
            ''' first row with that ID is used, and query errors become mensajeError with a Nothing
            ''' result instead of an exception.
            ''' </summary>
            Public Function Cargarformulario(ByVal nombreFormulario As String, ByVal id As String, ByRef mensajeError As String) As cCatalogFormulario
                '---------------------------------------------------------------------------
                ' VISTA.FORMULARIO: el registro de la vista cuyo ID es el dado
                '---------------------------------------------------------------------------
                Dim vista As String = nombreFormulario.Split("."c)(0)
                Try
                    Dim selectFormulario As New cSelect_(cCom.BaseDatos, "SELECT * FROM [" & vista & "] WHERE ID = @p0", id)
                    If selectFormulario.EOF Then
                        mensajeError = "No existe el registro " & id & " en " & vista
                        Return Nothing
                    End If

                    Formulario = New cCatalogFormulario
                    For Each columna As DataColumn In selectFormulario.Tabla.Columns
                        ' DBNull.ToString gives an empty string, so a null column becomes an empty
                        ' replacement.
                        Formulario.Valores(columna.ColumnName) = selectFormulario.Campo(columna.ColumnName).ToString
                    Next
                    Return Formulario

                Catch ex As Exception
                    mensajeError = ex.Message
                    Return Nothing
                End Try
            End Function

            ''' <summary>
            ''' Example: column NOMBRE holding A&amp;B gives the key [NOMBRE] with A&amp;amp;B in an
            ''' HTM template and A&amp;B otherwise. Matching in the document is ordinal, so the tag
            ''' must use the column name's exact casing from the query.
            ''' </summary>
            Protected Function Tags() As Dictionary(Of String, String)
                ' Cada columna del formulario es un tag [COLUMNA]
                ' -----------------------------------------------
                Dim lista As New Dictionary(Of String, String)
                If Formulario IsNot Nothing Then
                    For Each par As KeyValuePair(Of String, String) In Formulario.Valores
                        lista("[" & par.Key & "]") = If(Extension.Contains("HTM"), Web.HttpUtility.HtmlEncode(par.Value), par.Value)
                    Next
                End If
                Return lista
            End Function

            ''' <summary>
            ''' Reemplazar decides between text and Word from Extension, so this and the Word
            ''' variant behave the same. Errors come back in mensajeError rather than being thrown.
            ''' </summary>
            Public Function buscarReemplazarFICHEROPLANO(ByVal ruta As String, ByVal idDocumento As String, ByRef mensajeError As String) As Boolean
                Return Intentar(Sub() Reemplazar(ruta, Tags()), mensajeError)
            End Function

            Public Function buscarReemplazarDOCUMENTOSWORD(ByVal aCom As cComunArea, ByVal ruta As String, ByVal idDocumento As String, ByRef mensajeError As String) As Boolean
                Return Intentar(Sub() Reemplazar(ruta, Tags()), mensajeError)
            End Function

            ''' <summary>
            ''' Items are turned to text, and blank or repeated ones are dropped before each is
            ''' replaced by an empty string. Example: [X], empty, [X] leaves the single entry [X].
            ''' </summary>
            Public Function LimpiarCadenas(ByVal aCom As cComunArea, ByVal cadenas As Collection, ByRef mensajeError As String) As Boolean
                ' Quita del documento cada una de las cadenas
                ' -------------------------------------------
                Dim vacias As Dictionary(Of String, String) = cadenas.Cast(Of Object)().Select(Function(c) c.ToString).Where(Function(c) Not IsNull(c)) _
                    .Distinct().ToDictionary(Function(c) c, Function(c) String.Empty)
                Return Intentar(Sub() Reemplazar(RutaFichero, vacias), mensajeError)
            End Function

            ''' <summary>
            ''' clave is the tag in this document that gets replaced. hijo must already have its
            ''' RutaFichero written.
            ''' </summary>
            Public Function InsertarTablaEnDocumento(ByVal aCom As cComunArea, ByVal clave As String, ByVal hijo As cPlantilla, ByRef mensajeError As String) As Boolean
                ' La primera tabla del documento hijo ocupa el sitio de su clave
                ' --------------------------------------------------------------
                Return Intentar(Sub() InsertarTabla(clave, hijo), mensajeError)
            End Function

            Protected Sub InsertarTabla(ByVal clave As String, ByVal hijo As cPlantilla)
                If IsNull(clave) Then
                    Throw New InvalidOperationException("El documento hijo no tiene clave de sustitución: " & hijo.RutaFichero)
                End If

                If EsFicheroPlano Then
                    ' La primera tabla HTML del hijo o, si no tiene, todo su texto
                    Dim textoHijo As String = TextoDe(hijo)
                    ' The match is non-greedy and stops at the first closing tag, so a nested
                    ' table ends at its inner </table>.
                    Dim tablaHtml As Match = Regex.Match(textoHijo, "<table.*?</table>", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
                    Reemplazar(RutaFichero, New Dictionary(Of String, String) From {{clave, If(tablaHtml.Success, tablaHtml.Value, textoHijo)}})
                    Return
                End If

                Dim tabla As Table = Nothing
                ' A text child has no Word table, so tabla stays Nothing and the check below
                ' throws.
                If Not hijo.EsFicheroPlano Then
                    Using documentoHijo As WordprocessingDocument = WordprocessingDocument.Open(RutaDocx(hijo.RutaFichero), False)
                        ' Descendants searches in document order, so a table nested inside another
                        ' one can be the one found.
                        tabla = documentoHijo.MainDocumentPart.Document.Body.Descendants(Of Table)().FirstOrDefault()
                    End Using
                End If
                If tabla Is Nothing Then
                    Throw New InvalidOperationException("El documento hijo no tiene ninguna tabla: " & hijo.RutaFichero)
                End If

                EditarWord(RutaFichero, Sub(documento)
                                            ' ToList takes a snapshot, so inserting tables and
                                            ' removing paragraphs does not disturb the loop.
                                            For Each parrafo As Paragraph In documento.MainDocumentPart.Document.Body.Descendants(Of Paragraph)().Where(Function(p) p.InnerText.Contains(clave)).ToList()
                                                ' Each paragraph holding the tag gets its own deep
                                                ' copy, placed right after it.
                                                parrafo.InsertAfterSelf(tabla.CloneNode(True))
                                                ReemplazarEnParrafo(parrafo, clave, String.Empty)
                                                ' Only an emptied paragraph sitting directly in the
                                                ' body is removed. One inside a table cell is kept,
                                                ' because a cell must contain a paragraph.
                                                If TypeOf parrafo.Parent Is Body AndAlso parrafo.InnerText.Trim = String.Empty Then
                                                    parrafo.Remove()
                                                End If
                                            Next
                                        End Sub)
            End Sub

            ''' <summary>
            ''' The first document is the base and keeps its styles, headers and section settings.
            ''' Each later body goes in without its own section properties. The result is always
            ''' written to rutaFicherosTemporales &amp; nombreSalida &amp; .DOCX, so the folder path
            ''' must end in a separator. enPDF = 1 returns PDF bytes, and any other value returns
            ''' the DOCX.
            ''' </summary>
            Public Function UnirDocumentos(ByVal documentos()() As Byte, ByVal enPDF As Integer, ByVal rutaFicherosTemporales As String, ByVal nombreSalida As String, _
                                           ByVal salida As String, ByVal aCom As cComunArea, ByVal idSesion As String) As Byte()
                '---------------------------------------------------------------------------
                ' Los cuerpos de los documentos, en su orden y cada uno desde una página nueva, en un DOCX; con enPDF = 1, en PDF
                '---------------------------------------------------------------------------
                If documentos.Length = 0 Then
                    Throw New ArgumentException("No hay documentos que unir")
                End If

                Dim unido As New MemoryStream
                ' Temporary names are idSesion, a dash and the index. For session abc, the third
                ' document is converted as abc-2.doc.
                Dim primero() As Byte = BytesDocx(documentos(0), rutaFicherosTemporales & idSesion & "-0")
                ' Copied into a resizable MemoryStream so the package can be opened for writing
                ' and grow as bodies are added.
                unido.Write(primero, 0, primero.Length)

                Using destino As WordprocessingDocument = WordprocessingDocument.Open(unido, True)
                    Dim cuerpo As Body = destino.MainDocumentPart.Document.Body
                    ' New content goes before the base's final section properties, so that section
                    ' stays last and still governs the end of the document.
                    Dim seccion As SectionProperties = cuerpo.Elements(Of SectionProperties)().LastOrDefault()

                    For i As Integer = 1 To documentos.Length - 1
                        Using origen As WordprocessingDocument = WordprocessingDocument.Open(New MemoryStream(BytesDocx(documentos(i), rutaFicherosTemporales & idSesion & "-" & i)), False)
                            ' This paragraph holding a page break starts each appended body on a
                            ' new page.
                            Dim elementos As New List(Of OpenXmlElement) From {New Paragraph(New Run(New Break() With {.Type = BreakValues.Page}))}
                            ' Clones are detached copies that can be added to another package.
                            elementos.AddRange(origen.MainDocumentPart.Document.Body.ChildElements.Where(Function(e) Not TypeOf e Is SectionProperties).Select(Function(e) e.CloneNode(True)))

                            ' Las imágenes pasan al documento unido
                            For Each imagen As DocumentFormat.OpenXml.Drawing.Blip In elementos.SelectMany(Function(e) e.Descendants(Of DocumentFormat.OpenXml.Drawing.Blip)()).Where(Function(b) b.Embed IsNot Nothing)
                                ' Relationship ids belong to the source package, so each picture's
                                ' data is copied into a new image part and the Blip is pointed at
                                ' the new id.
                                Dim parte As OpenXmlPart = origen.MainDocumentPart.GetPartById(imagen.Embed)
                                Dim nueva As ImagePart = destino.MainDocumentPart.AddImagePart(parte.ContentType)
                                nueva.FeedData(parte.GetStream())
                                imagen.Embed = destino.MainDocumentPart.GetIdOfPart(nueva)
                            Next

                            For Each elemento As OpenXmlElement In elementos
                                ' A base without final section properties just has the elements
                                ' appended at the end.
                                If seccion Is Nothing Then
                                    cuerpo.AppendChild(elemento)
                                Else
                                    cuerpo.InsertBefore(elemento, seccion)
                                End If
                            Next
                        End Using
                    Next
                End Using

                Dim rutaDocx As String = rutaFicherosTemporales & nombreSalida & ".DOCX"
                ' Read after the Using block, because the package is saved into the stream when it
                ' is disposed.
                Dim documentoUnido() As Byte = unido.ToArray()
                File.WriteAllBytes(rutaDocx, documentoUnido)
                If enPDF = 1 Then
                    Dim rutaPdf As String = rutaFicherosTemporales & nombreSalida & ".PDF"
                    Convertir(rutaDocx, "pdf", rutaPdf)
                    Return File.ReadAllBytes(rutaPdf)
                End If
                Return documentoUnido
            End Function

            ''' <summary>
            ''' On success mensajeError is left untouched.
            ''' </summary>
            Protected Shared Function Intentar(ByVal accion As Action, ByRef mensajeError As String) As Boolean
                ' Las operaciones de la página devuelven False y el mensaje cuando fallan
                Try
                    accion()
                    Return True
                Catch ex As Exception
                    mensajeError = ex.Message
                    Return False
                End Try
            End Function

            Protected Sub Reemplazar(ByVal ruta As String, ByVal pares As Dictionary(Of String, String))
                ' Cada clave por su valor, en el texto del fichero o en los párrafos del documento Word
                ' -------------------------------------------------------------------------------------
                If pares.Count = 0 Then
                    ' Returning early avoids opening, and for Word files converting, the document
                    ' when there is nothing to replace.
                    Return
                End If
                If EsFicheroPlano Then
                    Dim texto As String = File.ReadAllText(ruta)
                    ' Keys are applied one after another to the updated text, so a value
                    ' containing another key can be replaced again. Dictionary order decides the
                    ' outcome.
                    For Each par As KeyValuePair(Of String, String) In pares
                        texto = texto.Replace(par.Key, par.Value)
                    Next
                    File.WriteAllText(ruta, texto)
                Else
                    ' All keys are handled in a single open and save, with at most one conversion
                    ' back.
                    EditarWord(ruta, Sub(documento)
                                         For Each par As KeyValuePair(Of String, String) In pares
                                             ReemplazarEnWord(documento, par.Key, par.Value)
                                         Next
                                     End Sub)
                End If
            End Sub

            ' ------------------------------------------------------------------------
            ' Word
            ' ------------------------------------------------------------------------
            Protected Sub EditarWord(ByVal ruta As String, ByVal accion As Action(Of WordprocessingDocument))
                ' Un documento que no es DOCX se edita como DOCX y se vuelve a convertir a su formato
                ' -----------------------------------------------------------------------------------
                Dim docx As String = RutaDocx(ruta)
                ' The document is saved when disposed, so the conversion back only happens after
                ' that.
                Using documento As WordprocessingDocument = WordprocessingDocument.Open(docx, True)
                    accion(documento)
                End Using
                If docx <> ruta Then
                    ' It converts to Extension, not to ruta's own extension. Example: for x.doc
                    ' with Extension DOC, the edits go to x.docx, which is converted to doc and
                    ' copied over x.doc.
                    Convertir(docx, Extension.ToLower, ruta)
                End If
            End Sub

            Protected Shared Sub ReemplazarEnWord(ByVal documento As WordprocessingDocument, ByVal buscado As String, ByVal nuevo As String)
                ' Only the body, headers and footers are searched.
                Dim partes As New List(Of OpenXmlPart) From {documento.MainDocumentPart}
                partes.AddRange(documento.MainDocumentPart.HeaderParts)
                partes.AddRange(documento.MainDocumentPart.FooterParts)
                ' ToList takes a snapshot of the paragraphs before any text is changed.
                For Each parrafo As Paragraph In partes.SelectMany(Function(p) p.RootElement.Descendants(Of Paragraph)()).ToList()
                    ReemplazarEnParrafo(parrafo, buscado, nuevo)
                Next
            End Sub

            ''' <summary>
            ''' Example: texts [NOM and BRE] with buscado [NOMBRE] and nuevo Ana. The first text
            ''' becomes Ana and the second becomes empty, so the first text's formatting is kept.
            ''' </summary>
            Protected Shared Sub ReemplazarEnParrafo(ByVal parrafo As Paragraph, ByVal buscado As String, ByVal nuevo As String)
                ' Word parte un tag entre varios textos: se busca en el texto unido del párrafo
                ' y el sustituto queda en el primero de los textos que lo contienen
                ' ----------------------------------------------------------------------------
                Dim textos As List(Of Text) = parrafo.Descendants(Of Text)().ToList()
                ' The search is ordinal, so it is case-sensitive.
                Dim inicio As Integer = String.Concat(textos.Select(Function(t) t.Text)).IndexOf(buscado, StringComparison.Ordinal)
                While inicio >= 0
                    Dim posicion As Integer = 0
                    Dim pendiente As Integer = buscado.Length
                    For Each texto As Text In textos
                        Dim longitud As Integer = texto.Text.Length
                        ' Only texts that reach past the start of the match, while characters are
                        ' still pending, are edited.
                        If pendiente > 0 AndAlso posicion + longitud > inicio Then
                            Dim desde As Integer = System.Math.Max(inicio - posicion, 0)
                            Dim cuantos As Integer = System.Math.Min(longitud - desde, pendiente)
                            ' Only the first piece gets nuevo, and the rest of the match is just
                            ' deleted.
                            texto.Text = texto.Text.Remove(desde, cuantos).Insert(desde, If(pendiente = buscado.Length, nuevo, String.Empty))
                            ' Preserve stops Word from dropping spaces left at the ends of the
                            ' edited text.
                            texto.Space = SpaceProcessingModeValues.Preserve
                            pendiente -= cuantos
                        End If
                        posicion += longitud
                    Next
                    ' The search resumes after the inserted text, so a nuevo that contains buscado
                    ' does not loop forever.
                    inicio = String.Concat(textos.Select(Function(t) t.Text)).IndexOf(buscado, inicio + nuevo.Length, StringComparison.Ordinal)
                End While
            End Sub

            ''' <summary>
            ''' For Word it returns the plain text of every paragraph, including those inside
            ''' tables, joined by CRLF with formatting dropped.
            ''' </summary>
            Protected Shared Function TextoDe(ByVal plantilla As cPlantilla) As String
                If plantilla.EsFicheroPlano Then
                    Return File.ReadAllText(plantilla.RutaFichero)
                End If
                Using documento As WordprocessingDocument = WordprocessingDocument.Open(RutaDocx(plantilla.RutaFichero), False)
                    Return String.Join(vbCrLf, documento.MainDocumentPart.Document.Body.Descendants(Of Paragraph)().Select(Function(p) p.InnerText))
                End Using
            End Function

            ''' <summary>
            ''' Anything that matches neither signature throws. For the second signature, the
            ''' converted file is rutaBase.docx next to rutaBase.doc.
            ''' </summary>
            Protected Shared Function BytesDocx(ByVal datos() As Byte, ByVal rutaBase As String) As Byte()
                ' DOCX es un ZIP (PK); DOC, un fichero compuesto (D0 CF 11 E0) que LibreOffice pasa a DOCX
                ' -----------------------------------------------------------------------------------------
                If datos.Length > 4 AndAlso datos(0) = &H50 AndAlso datos(1) = &H4B Then
                    Return datos
                End If
                If datos.Length > 4 AndAlso datos(0) = &HD0 AndAlso datos(1) = &HCF AndAlso datos(2) = &H11 AndAlso datos(3) = &HE0 Then
                    File.WriteAllBytes(rutaBase & ".doc", datos)
                    Return File.ReadAllBytes(RutaDocx(rutaBase & ".doc"))
                End If
                Throw New InvalidDataException("El documento no es un fichero Word")
            End Function

            ''' <summary>
            ''' Extensions are compared case-insensitively. Example: C:\tmp\carta.doc is converted
            ''' to C:\tmp\carta.docx, overwriting any file with that name.
            ''' </summary>
            Protected Shared Function RutaDocx(ByVal ruta As String) As String
                If Path.GetExtension(ruta).ToUpper = ".DOCX" Then
                    Return ruta
                End If
                Dim docx As String = Path.ChangeExtension(ruta, "docx")
                Convertir(ruta, "docx", docx)
                Return docx
            End Function

            Protected Shared Sub Convertir(ByVal origen As String, ByVal formato As String, ByVal destino As String)
                ' LibreOffice deja el resultado junto al origen; de ahí pasa a la ruta de destino
                ' ------------------------------------------------------------------------------
                Dim carpeta As String = Path.GetDirectoryName(origen)
                Dim resultado As String = Path.Combine(carpeta, Path.GetFileNameWithoutExtension(origen) & "." & formato)
                ' Deleting it first keeps a file left from an earlier run from being taken as
                ' success.
                File.Delete(resultado)

                ' Uses a separate LibreOffice user profile inside the working folder, passed as a
                ' file URI. soffice must be on the PATH, and the wait has no timeout.
                Dim inicio As New ProcessStartInfo("soffice", "-env:UserInstallation=" & New Uri(Path.Combine(carpeta, "libreoffice")).AbsoluteUri & _
                    " --headless --convert-to " & formato & " --outdir """ & carpeta & """ """ & origen & """")
                inicio.UseShellExecute = False
                Using proceso As Process = Process.Start(inicio)
                    proceso.WaitForExit()
                End Using

                ' The exit code is not read. Success is judged only by whether the output file
                ' exists.
                If Not File.Exists(resultado) Then
                    Throw New IOException("LibreOffice no ha convertido " & origen & " a " & formato)
                End If
                If resultado <> destino Then
                    ' When the paths differ, the result is copied over destino and the original is
                    ' removed.
                    File.Copy(resultado, destino, True)
                    File.Delete(resultado)
                End If
            End Sub

        End Class

    End Class

End Namespace
