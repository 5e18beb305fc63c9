Option Strict On
Option Explicit On


Partial Public Class sys_yonetimbaglanti

    '''<summary>
    '''ScriptManager1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager

    '''<summary>
    '''servertex control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents servertex As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''usertex control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents usertex As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''paswordtex control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents paswordtex As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''baglanbutton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents baglanbutton As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''baglantiok control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents baglantiok As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''baglantierr control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents baglantierr As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''logodatatex control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents logodatatex As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''logofirmatex control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents logofirmatex As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''logodonemtex control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents logodonemtex As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''rposdatatex control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rposdatatex As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''servisport control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents servisport As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''unvantex control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents unvantex As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''dataadi control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dataadi As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''yenidatabutton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents yenidatabutton As Global.System.Web.UI.WebControls.Button
End Class
