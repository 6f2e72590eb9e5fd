Option Strict On
Option Explicit On


Partial Public Class LandingPage_Elim

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''lblStatus control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''pnlTakeAtt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlTakeAtt As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''TakeAtt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TakeAtt As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''TakeAtt1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TakeAtt1 As Global.IGWebAppSecure.RedirectLinkButton

    '''<summary>
    '''TakeAtt2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TakeAtt2 As Global.IGWebAppSecure.RedirectLinkButton

    '''<summary>
    '''pnlUpdProfile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlUpdProfile As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''UpdProfile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UpdProfile As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''pnlDLCell control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlDLCell As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''DLCell control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DLCell As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''pnlEditHist control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlEditHist As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''EditHist control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EditHist As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''EditHist1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EditHist1 As Global.IGWebAppSecure.RedirectLinkButton

    '''<summary>
    '''EditHist2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EditHist2 As Global.IGWebAppSecure.RedirectLinkButton

    '''<summary>
    '''pnlMyCtc control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlMyCtc As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''MyCtc control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MyCtc As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''MyCtc1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MyCtc1 As Global.IGWebAppSecure.RedirectLinkButton

    '''<summary>
    '''MyCtc2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MyCtc2 As Global.IGWebAppSecure.RedirectLinkButton

    '''<summary>
    '''pnlContactZP control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlContactZP As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblContactZP control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblContactZP As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ContactZP control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ContactZP As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''pnlViewRpts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlViewRpts As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''ViewRpts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ViewRpts As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''pnlContactDP control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlContactDP As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''ContactDP control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ContactDP As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''pnlContactDJCL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlContactDJCL As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''ContactDJCL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ContactDJCL As Global.System.Web.UI.WebControls.HyperLink
End Class
