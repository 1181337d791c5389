Partial Public Class PurchaseviewBrowseReport

    '''<summary>
    '''lblMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMessage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblrepotName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblrepotName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''CRReport control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CRReport As Global.CrystalDecisions.Web.CrystalReportViewer

    '''<summary>
    '''hdParentPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdParentPage As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hdfPageName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdfPageName As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''PDFReports control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PDFReports As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''hdfDev control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdfDev As Global.System.Web.UI.WebControls.HiddenField
End Class
