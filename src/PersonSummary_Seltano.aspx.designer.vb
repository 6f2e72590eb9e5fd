Partial Public Class PersonSummary_Seltano

    '''<summary>
    '''sr1 control.
    '''</summary>
    Protected WithEvents sr1 As Global.iControls.SkinResource

    '''<summary>
    '''form1 control.
    '''</summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''lblError control.
    '''</summary>
    Protected WithEvents lblError As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblTitle control.
    '''</summary>
    Protected WithEvents lblTitle As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Photo control.
    '''</summary>
    Protected WithEvents Photo As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''LastName control.
    '''</summary>
    Protected WithEvents LastName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''OtherName control.
    '''</summary>
    Protected WithEvents OtherName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''MiddleName control.
    '''</summary>
    Protected WithEvents MiddleName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''FirstName control.
    '''</summary>
    Protected WithEvents FirstName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''DisplayName control.
    '''</summary>
    Protected WithEvents DisplayName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Sex control.
    '''</summary>
    Protected WithEvents Sex As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Congregation control.
    '''</summary>
    Protected WithEvents Congregation As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''MaritalStatus control.
    '''</summary>
    Protected WithEvents MaritalStatus As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''BirthdayDD control.
    '''</summary>
    Protected WithEvents BirthdayDD As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''BirthdayMM control.
    '''</summary>
    Protected WithEvents BirthdayMM As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''BirthdayYY control.
    '''</summary>
    Protected WithEvents BirthdayYY As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Age control.
    '''</summary>
    Protected WithEvents Age As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''CurrentSchool control.
    '''</summary>
    Protected WithEvents CurrentSchool As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''EducationalLevel control.
    '''</summary>
    Protected WithEvents EducationalLevel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Occupation control.
    '''</summary>
    Protected WithEvents Occupation As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''MemberNo control.
    '''</summary>
    Protected WithEvents MemberNo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''MemberType control.
    '''</summary>
    Protected WithEvents MemberType As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Status control.
    '''</summary>
    Protected WithEvents Status As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Efffrom control.
    '''</summary>
    Protected WithEvents Efffrom As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''BapDate control.
    '''</summary>
    Protected WithEvents BapDate As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''BapHS control.
    '''</summary>
    Protected WithEvents BapHS As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''SalDate control.
    '''</summary>
    Protected WithEvents SalDate As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ServiceDate control.
    '''</summary>
    Protected WithEvents ServiceDate As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Tel1 control.
    '''</summary>
    Protected WithEvents Tel1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Mobile control.
    '''</summary>
    Protected WithEvents Mobile As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Tel2 control.
    '''</summary>
    Protected WithEvents Tel2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Fax control.
    '''</summary>
    Protected WithEvents Fax As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''FullAddress control.
    '''</summary>
    Protected WithEvents FullAddress As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Email1 control.
    '''</summary>
    Protected WithEvents Email1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Email2 control.
    '''</summary>
    Protected WithEvents Email2 As Global.System.Web.UI.WebControls.Label
End Class
