Option Strict On
Option Explicit On


Partial Public Class ColorSchemePreview

    '''<summary>
    '''Control LitStyleSheetName.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LitStyleSheetName As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control LitStyleSheetFilename.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LitStyleSheetFilename As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control LitHeaderBGLogoFilename.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LitHeaderBGLogoFilename As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control LitLogoFilename.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LitLogoFilename As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control LitRightLogoFilename.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LitRightLogoFilename As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Control LitBulletFilename.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LitBulletFilename As Global.System.Web.UI.WebControls.Literal
End Class
