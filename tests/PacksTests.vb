' ----------------------------------------------------------------------------------
' Unir cada pack: la cadena de la página llama a UnirDocumentos
' ----------------------------------------------------------------------------------
Public Class PacksTests

    ''' <summary>
    ''' Inserts an already generated document of type and group 96 with its ORDEN, the _SELECCIONADO
    ''' flag (1 = in the pack) and its file name, then stores its bytes.
    ''' </summary>
    Private Shared Sub Documento(ByVal id As Integer, ByVal idAgenda As Integer, ByVal orden As Integer, ByVal seleccionado As Integer, ByVal nombre As String, ByVal datos() As Byte)
        cSitio.BaseDatos.EjecutarComando("INSERT INTO WF_PROCESO_69_DOCUMENTOS (ID, PADREID, TIPODOCUMENTO, GRUPODOC, ORDEN, _SELECCIONADO, DOCUMENTO) VALUES (" &
            id & ", " & idAgenda & ", 96, 96, " & orden & ", " & seleccionado & ", '" & nombre & "')")
        cSitio.BaseDatos.GuardarArchivo("WF_PROCESO_69_DOCUMENTOS", "DOCUMENTODATOS", " WHERE ID = " & id, datos)
    End Sub

    ''' <summary>
    ''' The page is opened first with the same client, so the AJAX call carries the session cookie
    ''' of that visit; the pack id is the agenda followed by "0", e.g. 904 gives "9040", matching
    ''' PrepararPack.
    ''' </summary>
    Private Shared Function Unir(ByVal idAgenda As Integer, ByVal pdf As String) As String
        Dim sitio As New cSitio
        sitio.Pagina("idAgenda=" & idAgenda)
        Return sitio.Llamar("UnirDocumentos", "idAgenda", idAgenda, "grupo", "96", "idPacks", idAgenda & "0", "titulo", "Pack" & idAgenda, "guardarEnPDF", pdf)
    End Function

    ''' <summary>
    ''' Creates group 96 named 'Pack' and one pack row whose ID is the agenda id with a "0" appended
    ''' and whose NOMBRE is the group.
    ''' </summary>
    Private Shared Sub PrepararPack(ByVal idAgenda As Integer)
        cSitio.Preparar(idAgenda,
            "INSERT OR REPLACE INTO CATGRUPODOC VALUES (96, 'Pack')",
            "INSERT OR REPLACE INTO [_USB_CATDOCUMENTOS] (ID, NOMBRE) VALUES (96, 'Documento del pack')",
            "INSERT INTO WF_PROCESO_69_PACKS (ID, PADREID, NOMBRE) VALUES (" & idAgenda & "0, " & idAgenda & ", 96)")
    End Sub

    <Fact>
    Public Sub UneLosDocumentosSeleccionadosEnOrden()
        PrepararPack(904)
        Documento(9041, 904, 2, 1, "b.DOCX", cSitio.Docx(cSitio.Parrafo("Segundo")))
        Documento(9042, 904, 1, 1, "a.DOCX", cSitio.Docx(cSitio.Parrafo("Primero")))
        ' Not selected, so it must not appear in the pack.
        Documento(9043, 904, 3, 0, "c.DOCX", cSitio.Docx(cSitio.Parrafo("No seleccionado")))
        ' A .TXT document is selected but is absent from the expected text, so it is left out of
        ' the Word pack.
        Documento(9044, 904, 4, 1, "d.TXT", System.Text.Encoding.UTF8.GetBytes("Texto"))

        Assert.Equal("OK", Unir(904, "0"))
        Assert.Equal("Pack904.DOCX", cSitio.Valor("SELECT DOCUMENTO FROM WF_PROCESO_69_PACKS WHERE ID = 9040"))
        ' Joined by ORDEN, not by ID: 9042 (order 1) comes before 9041 (order 2), with one empty
        ' paragraph between the two documents giving the "||".
        Assert.Equal("Primero||Segundo", cSitio.TextoDocx(cSitio.Valor("SELECT DOCUMENTODATOS FROM WF_PROCESO_69_PACKS WHERE ID = 9040")))

        ' Repeating with guardarEnPDF "1" overwrites the same pack row with a .PDF name and data
        ' that start with the "%PDF" header.
        Assert.Equal("OK", Unir(904, "1"))
        Assert.Equal("Pack904.PDF", cSitio.Valor("SELECT DOCUMENTO FROM WF_PROCESO_69_PACKS WHERE ID = 9040"))
        Assert.Equal("%PDF", System.Text.Encoding.ASCII.GetString(cSitio.Valor("SELECT DOCUMENTODATOS FROM WF_PROCESO_69_PACKS WHERE ID = 9040"), 0, 4))
    End Sub

    <Fact>
    Public Sub UnDocumentoQueNoEsWordDaElError()
        PrepararPack(905)
        Documento(9051, 905, 1, 1, "a.DOCX", cSitio.Docx(cSitio.Parrafo("Primero")))
        ' A .DOC name with plain text bytes is taken as Word and fails to open, unlike the .TXT in
        ' the other test, which is skipped.
        Documento(9052, 905, 2, 1, "b.DOC", System.Text.Encoding.UTF8.GetBytes("esto no es Word"))

        Assert.Equal("El documento no es un fichero Word", Unir(905, "0"))
        ' After that failure no pack data is stored.
        Assert.IsType(Of DBNull)(cSitio.Valor("SELECT DOCUMENTODATOS FROM WF_PROCESO_69_PACKS WHERE ID = 9050"))
    End Sub

End Class
