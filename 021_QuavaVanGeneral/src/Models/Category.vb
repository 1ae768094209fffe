Namespace Models
    ''' <summary>
    ''' A category of rules: GarlaTor's category (table GarlaTorCategories), under the name that
    ''' QuavaVan's queries and pages use.
    ''' </summary>
    Public Class Category
        Inherits GarlaTor.General.Models.Category
    End Class
End Namespace
