<%@ Page Language="C#" AutoEventWireup="false" Inherits="ws_GenerarDocumentosUBS" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Generar documentos</title>
    <link id="MyStylesheet" runat="server" rel="stylesheet" href="estilos.css" />
    <link id="MyFavicon" runat="server" rel="icon" href="data:," />
    <script type="text/javascript">
        // Llamadas síncronas al servidor a través del manejador Ajax
        function llamarServidor(metodo, datos) {
            var respuesta = 'Error';
            $.ajax({ url: 'ajax.axd?tipo=ws_GenerarDocumentosUBS&metodo=' + metodo, type: 'POST', data: datos, async: false,
                success: function (texto) { respuesta = texto; },
                error: function (xhr) { respuesta = 'Error ' + xhr.status; } });
            return respuesta;
        }
        function escribir(idCelda, texto) {
            var celda = document.getElementById(idCelda);
            if (celda) { celda.textContent = texto; }
        }
        function WaIt() { document.body.style.cursor = 'wait'; }
        function procesando(idCelda) { escribir(idCelda, 'Procesando...'); }
        function sustituirElementosEnPlantillas(tipo, id, nombre, formulario, pdf, idCliente, fila) {
            escribir('row' + fila, llamarServidor('SustituirValorEnDocumento', { tipoDocumento: tipo, idVistaRegistroForm: id, nombre: nombre, formulario: formulario, guardarComoPDF: pdf, idCliente: idCliente }));
        }
        function unirDocumentos(idAgenda, grupo, idPack, titulo, fila, pdf) {
            escribir('rowUnir' + fila, llamarServidor('UnirDocumentos', { idAgenda: idAgenda, grupo: grupo, idPacks: idPack, titulo: titulo, guardarEnPDF: pdf }));
        }
        function mostrarCerrarVentana() {
            document.body.style.cursor = 'default';
            document.getElementById('cerrar').style.display = '';
        }
    </script>
</head>
<body id="MyBody" runat="server">
    <form id="form1" runat="server">
        <table id="MiTablaHTML" runat="server"></table>
        <table id="MiTablaHTML2" runat="server"></table>
        <input id="cerrar" type="button" value="Cerrar" style="display: none" onclick="window.close();" />
    </form>
</body>
</html>
