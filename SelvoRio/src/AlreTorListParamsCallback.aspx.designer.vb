Option Strict On
Option Explicit On


Partial Public Class AlreTorListParamsCallback
    
    '''<summary>
    '''cbx control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbx As Global.Exact.Web.UI.Controls.CallBackList
End Class
