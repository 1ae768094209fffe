Option Strict On
Option Explicit On


Partial Public Class AlreTorListEntry
    
    '''<summary>
    '''Control ExactCSS.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ExactCSS As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
