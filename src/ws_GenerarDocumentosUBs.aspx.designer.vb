Partial Public Class ws_GenerarDocumentosUBS

    '''<summary>
    '''MyStylesheet control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MyStylesheet As Global.System.Web.UI.HtmlControls.HtmlLink

    '''<summary>
    '''MyFavicon control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MyFavicon As Global.System.Web.UI.HtmlControls.HtmlLink

    '''<summary>
    '''MiTablaHTML control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MiTablaHTML As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''MiTablaHTML2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MiTablaHTML2 As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''MyBody control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MyBody As Global.System.Web.UI.HtmlControls.HtmlGenericControl

End Class
