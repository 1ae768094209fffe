Imports System.Web.UI

''' <summary>
''' Hides the host's standard Word merge buttons on a search page or a card, for companies that
''' merge with this product only (setting RalnoNoDisableStdWM).
''' </summary>
Public Class ButtonHelper
    ''' <summary>The ID of the host's standard Word merge button, on its search pages and cards.</summary>
    Private Const STANDARD_WORDMERGE_BUTTON As String = "btnWordMerge"

    Private ReadOnly page As Exact.Web.UI.Page.Base

    Public Sub New(page As Exact.Web.UI.Page.Base)
        Me.page = page
    End Sub

    Public Sub HideButtonsSearch()
        HideButton()
    End Sub

    Public Sub HideButtonsPage()
        HideButton()
    End Sub

    Private Sub HideButton()
        Dim button As Control = page.FindControl(STANDARD_WORDMERGE_BUTTON)
        If button IsNot Nothing Then button.Visible = False
    End Sub
End Class
