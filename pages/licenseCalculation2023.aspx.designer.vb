Partial Public Class editor_licensing_licenseCalculation2023

    '''<summary>
    '''btn_get_calranex_lite control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_get_calranex_lite As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_get_calranex_basic control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_get_calranex_basic As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_get_calranex_trial control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_get_calranex_trial As Global.System.Web.UI.WebControls.Button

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

    '''<summary>
    '''Profile property.
    '''</summary>
    '''<remarks>
    '''Auto-generated property.
    '''</remarks>
    Protected ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    '''<summary>
    '''ApplicationInstance property.
    '''</summary>
    '''<remarks>
    '''Auto-generated property.
    '''</remarks>
    Protected ReadOnly Property ApplicationInstance() As Global.Global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, Global.Global_asax)
        End Get
    End Property
End Class
