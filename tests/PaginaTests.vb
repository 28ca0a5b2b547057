' ----------------------------------------------------------------------------------
' La página: las dos tablas de la agenda y el script que encadena los trabajos
' ----------------------------------------------------------------------------------
Public Class PaginaTests

    <Fact>
    Public Sub ListaLosDocumentosYPacksDeLaAgenda()
        ' Agenda 901 has a parent document 9011, its child 9012 going into the tag '{{ANEXO}}',
        ' and one pack 9013 of group 91.
        cSitio.Preparar(901,
            "INSERT OR REPLACE INTO CATGRUPODOC VALUES (91, 'Expediente inicial')",
            "INSERT OR REPLACE INTO [_USB_CATDOCUMENTOS] (ID, NOMBRE) VALUES (91, 'Informe')",
            "INSERT INTO WF_PROCESO_69_DOCUMENTOS (ID, PADREID, TIPODOCUMENTO, IDCLIENTE) VALUES (9011, 901, 91, 1)",
            "INSERT INTO WF_PROCESO_69_DOCUMENTOS (ID, PADREID, TIPODOCUMENTO, IDCLIENTE, DOCPADRE, TAG) VALUES (9012, 901, 91, 1, 9011, '{{ANEXO}}')",
            "INSERT INTO WF_PROCESO_69_PACKS (ID, PADREID, NOMBRE) VALUES (9013, 901, 91)")

        ' A new cSitio per request gives a new cookie container, so each page load starts a fresh
        ' session.
        Dim html As String = New cSitio().Pagina("idAgenda=901")

        ' El hijo va antes que su padre, los dos con el nombre de la clienta
        Assert.Matches("<td>Ana Garc&#237;a L&#243;pez</td><td id=""row0""[^<]*>Esperando...</td>", html)
        ' Each document gets its own status cell, numbered from row0 in list order.
        Assert.Matches("<td id=""row1""[^<]*>Esperando...</td>", html)
        ' The child's call (9012) must come before its parent's (9011), so the parent finds the
        ' child's generated document.
        Assert.True(html.IndexOf("sustituirElementosEnPlantillas(91,9012,") < html.IndexOf("sustituirElementosEnPlantillas(91,9011,"))
        Assert.Matches("<td>Expediente inicial</td><td id=""rowUnir0""", html)
        ' The call carries the agenda, group, pack id, group name as title, the pdf flag '0' and
        ' the timeout 0.
        Assert.Contains("unirDocumentos(901,91,9013,'Expediente inicial','0',0)", html)
        ' After the last job the chain ends by closing the window.
        Assert.Contains("setTimeout(mostrarCerrarVentana,", html)

        ' pdf y timeOut que no son números no pasan al script
        html = New cSitio().Pagina("idAgenda=901&pdf=si&timeOut=2s")
        ' "pdf=si" is not a number, so the flag stays '0'.
        Assert.Contains("unirDocumentos(901,91,9013,'Expediente inicial','0',0)", html)
        ' "timeOut=2s" is not a number either, so the first step keeps a 1000 ms delay.
        Assert.Contains("setTimeout(sustituir0,1000);", html)
    End Sub

    <Fact>
    Public Sub SinAgendaLasTablasQuedanVacias()
        ' With an empty agenda there are no rows, yet the script still defines unir0, which goes
        ' straight to closing the window.
        Dim html As String = New cSitio().Pagina("idAgenda=")

        Assert.DoesNotContain("id=""row0""", html)
        Assert.DoesNotContain("id=""rowUnir0""", html)
        ' The whole chain is just this one step.
        Assert.Contains("function unir0() {setTimeout(mostrarCerrarVentana,", html)
    End Sub

    <Fact>
    Public Sub ConvertDataTableToHTML_DosFilas()
        Dim tabla As New DataTable
        tabla.Columns.Add("ID")
        tabla.Columns.Add("NOMBRE")
        tabla.Rows.Add("1", "Ana")
        tabla.Rows.Add("2", "Luis")

        ' The first row holds the column names, then one row per data row, each value in its own
        ' td, with no other markup.
        Assert.Equal("<table><tr><td>ID</td><td>NOMBRE</td></tr><tr><td>1</td><td>Ana</td></tr><tr><td>2</td><td>Luis</td></tr></table>",
                     ws_GenerarDocumentosUBS.ConvertDataTableToHTML(tabla))
    End Sub

End Class
