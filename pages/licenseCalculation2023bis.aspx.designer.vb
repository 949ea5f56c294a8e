Partial Public Class editor_licensing_licenseCalculation2023bis

    '''<summary>
    '''cmb_customers control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cmb_customers As Global.Telerik.Web.UI.RadComboBox

    '''<summary>
    '''cmb_schemes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cmb_schemes As Global.Telerik.Web.UI.RadComboBox

    '''<summary>
    '''btn_get control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_get As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''tbl_pdfResults control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbl_pdfResults As Global.System.Web.UI.WebControls.Table

    '''<summary>
    '''div_results control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_results As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''div_licenseCalculation_console control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_licenseCalculation_console As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
