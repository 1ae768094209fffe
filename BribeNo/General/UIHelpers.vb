Imports Exact.Core
Imports Exact.Data
Imports Exact.Web.UI.Controls

Public Module UIHelpers

    ''' <summary>
    ''' Fills the combo with the host pages that sections can be placed on (BribeNoSupportedPages),
    ''' by caption; a maintenance screen gets the "Edit" suffix, as the section list shows it.
    ''' </summary>
    Public Sub LoadSupportedPages(ByRef env As Environment, ByRef cmb As ComboBox)
        cmb.ListItems.Clear()

        Dim q As New QueryBuilder(env.Connection)
        q.Select = "ID, Caption, CaptionID, CaptionSuffix, CaptionSuffixID, IsMaintScreen"
        q.From = "BribeNoSupportedPages"
        q.OrderBy = "Caption, IsMaintScreen"
        Dim res As Object = env.Connection.Query(q)
        If res Is Nothing Then Return

        For i As Integer = 0 To UBound(res)
            Dim caption As String = env.Term.ConstructTerm(res(i, 2), res(i, 1), res(i, 4), res(i, 3))
            If res(i, 5) Then caption = env.Term.ConstructTerm(0, caption, 25319, "-Edit")
            cmb.ListItems.Add(New ListItem(res(i, 0).ToString(), caption, 0))
        Next
    End Sub

    ''' <summary>
    ''' Adds the EasyScript licence errors, under a "Demo license" heading, when the module is not
    ''' validly licensed.
    ''' </summary>
    Public Sub ShowLicenseMessage(ByRef env As Environment, ByRef errMsg As BCErrorMessages)
        Dim licHelper As New GarlaTor.General.LicenseHelper(env)
        Dim licenseModule = licHelper.GetLicenseModule(GarlaTor.General.Models.License.Modules.EasyScript)
        Dim errors As List(Of String) = licHelper.GetLicenseModuleErrors(licenseModule)
        If errors IsNot Nothing Then
            errMsg.Errors.Add(env.Term.String(508, "Demo license"))
            For Each licenseError As String In errors
                errMsg.Errors.Add(licenseError)
            Next
        End If
    End Sub

End Module
