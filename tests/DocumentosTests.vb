Imports DocumentFormat.OpenXml.Wordprocessing

' ----------------------------------------------------------------------------------
' Generar cada documento: la cadena de la página llama a SustituirValorEnDocumento
' ----------------------------------------------------------------------------------
Public Class DocumentosTests

    ''' <summary>
    ''' Registers document type id with a template file name and stores the template bytes in
    ''' PLANTILLADATOS; INSERT OR REPLACE lets the same id be set up again on every run.
    ''' </summary>
    Private Shared Sub Plantilla(ByVal id As Integer, ByVal fichero As String, ByVal datos() As Byte)
        cSitio.BaseDatos.EjecutarComando("INSERT OR REPLACE INTO [_USB_CATDOCUMENTOS] (ID, NOMBRE, PLANTILLA) VALUES (" & id & ", 'Tipo', '" & fichero & "')")
        cSitio.BaseDatos.GuardarArchivo("[_USB_CATDOCUMENTOS]", "PLANTILLADATOS", " WHERE ID = " & id, datos)
    End Sub

    ''' <summary>
    ''' The id is sent both as the form record and as the client, and the response text is returned
    ''' as is: "OK" on success, otherwise a message starting with "Error".
    ''' </summary>
    Private Shared Function Sustituir(ByVal sitio As cSitio, ByVal id As String) As String
        Return sitio.Llamar("SustituirValorEnDocumento", "tipoDocumento", "0", "idVistaRegistroForm", id, "nombre", "x", "formulario", "x", "guardarComoPDF", "0", "idCliente", id)
    End Function

    <Fact>
    Public Sub RellenaLasPlantillasConLosDatosYLosHijos()
        ' "[NOMBRE]" and "{{TABLA}}" are each split over two runs, so the replacement has to work
        ' on the paragraph text rather than on single runs; #BORRAR# becomes a removal tag once it
        ' is inserted into _UBS_TAGS below.
        Plantilla(92, "padre.docx", cSitio.Docx(cSitio.Parrafo("Cliente: [NOM", "BRE] #BORRAR#"), cSitio.Parrafo("{{TAB", "LA}}"), cSitio.Parrafo("Fin")))
        ' The child template has a paragraph outside its table, and the expected parent text has
        ' no trace of it, so only the table is carried to the tag.
        Plantilla(93, "hijo.docx", cSitio.Docx(cSitio.Parrafo("Fuera de la tabla"), New Table(New TableRow(New TableCell(cSitio.Parrafo("Apellidos: [APELLIDOS]"))))))
        ' The plain text template checks replacement outside Word: [APELLIDO2] becomes López and
        ' #BORRAR# is removed, leaving its preceding space.
        Plantilla(94, "nota.txt", System.Text.Encoding.UTF8.GetBytes("Hola [NOMBRE] [APELLIDO2] #BORRAR#"))
        ' Document 9022 is a child of 9021 and goes where its parent holds the tag '{{TABLA}}';
        ' 9023 is independent.
        cSitio.Preparar(902,
            "INSERT OR REPLACE INTO [_UBS_TAGS] VALUES ('#BORRAR#')",
            "INSERT INTO WF_PROCESO_69_DOCUMENTOS (ID, PADREID, TIPODOCUMENTO, IDCLIENTE) VALUES (9021, 902, 92, 1)",
            "INSERT INTO WF_PROCESO_69_DOCUMENTOS (ID, PADREID, TIPODOCUMENTO, IDCLIENTE, DOCPADRE, TAG) VALUES (9022, 902, 93, 1, 9021, '{{TABLA}}')",
            "INSERT INTO WF_PROCESO_69_DOCUMENTOS (ID, PADREID, TIPODOCUMENTO, IDCLIENTE) VALUES (9023, 902, 94, 1)")
        Dim sitio As New cSitio
        sitio.Pagina("idAgenda=902")

        ' The child is generated before its parent, the same order the page script uses, so its
        ' document exists when the parent fills its tag.
        Assert.Equal("OK", Sustituir(sitio, "9022"))
        Assert.Equal("OK", Sustituir(sitio, "9021"))
        Assert.Equal("OK", Sustituir(sitio, "9023"))

        ' Traced: "Cliente: [NOM"+"BRE] #BORRAR#" gives "Cliente: Ana ", the tag paragraph becomes
        ' the child's table cell "Apellidos: García", then "Fin", joined with "|".
        Assert.Equal("Cliente: Ana |Apellidos: García|Fin", cSitio.TextoDocx(cSitio.Valor("SELECT DOCUMENTODATOS FROM WF_PROCESO_69_DOCUMENTOS WHERE ID = 9021")))
        ' Only the prefix (view name and document id) and the extension are checked, as the middle
        ' of the stored name is not fixed.
        Assert.StartsWith("VIEW_UBS_DOC.GENERAL-9021-", cSitio.Valor("SELECT DOCUMENTO FROM WF_PROCESO_69_DOCUMENTOS WHERE ID = 9021"))
        Assert.EndsWith(".DOCX", cSitio.Valor("SELECT DOCUMENTO FROM WF_PROCESO_69_DOCUMENTOS WHERE ID = 9021"))
        Assert.Equal("Hola Ana López ", System.Text.Encoding.UTF8.GetString(cSitio.Valor("SELECT DOCUMENTODATOS FROM WF_PROCESO_69_DOCUMENTOS WHERE ID = 9023")))
    End Sub

    <Fact>
    Public Sub ErrorSinPlantillaOFueraDeLaLista()
        ' Type 95 has no template file at all.
        cSitio.BaseDatos.EjecutarComando("INSERT OR REPLACE INTO [_USB_CATDOCUMENTOS] (ID, NOMBRE) VALUES (95, 'Sin plantilla')")
        ' Type 97 has a .docx name but bytes that Word cannot open.
        Plantilla(97, "roto.docx", System.Text.Encoding.UTF8.GetBytes("esto no es Word"))
        ' Type 98 is a valid template, but document 9033 points to IDASOCIADO 99999, for which
        ' there is no form record.
        Plantilla(98, "nota.txt", System.Text.Encoding.UTF8.GetBytes("Hola [NOMBRE]"))
        cSitio.Preparar(903, "INSERT INTO WF_PROCESO_69_DOCUMENTOS (ID, PADREID, TIPODOCUMENTO, IDCLIENTE) VALUES (9031, 903, 95, 1)",
            "INSERT INTO WF_PROCESO_69_DOCUMENTOS (ID, PADREID, TIPODOCUMENTO, IDCLIENTE) VALUES (9032, 903, 97, 1)",
            "INSERT INTO WF_PROCESO_69_DOCUMENTOS (ID, PADREID, TIPODOCUMENTO, IDCLIENTE, IDASOCIADO) VALUES (9033, 903, 98, 1, 99999)")
        Dim sitio As New cSitio
        sitio.Pagina("idAgenda=903")

        ' Sin plantilla, con una plantilla Word que no se puede abrir y sin el registro de datos del formulario
        For Each id As String In {"9031", "9032", "9033"}
            ' Each failure must leave DOCUMENTODATOS NULL, so nothing is stored for a failed
            ' document.
            Assert.StartsWith("Error", Sustituir(sitio, id))
            Assert.IsType(Of DBNull)(cSitio.Valor("SELECT DOCUMENTODATOS FROM WF_PROCESO_69_DOCUMENTOS WHERE ID = " & id))
        Next
        ' Document 9999 is not in agenda 903's list, which also returns an error.
        Assert.StartsWith("Error", Sustituir(sitio, "9999"))
    End Sub

End Class
