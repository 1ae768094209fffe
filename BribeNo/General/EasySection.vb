''' <summary>A section as written to and read from an EasyScript export file.</summary>
Public Class EasySection
    Public Property ID As Guid
    Public Property Caption As String
    Public Property CaptionID As Integer
    Public Property Description As String
    Public Property PageID As Guid
    Public Property Script As String
    Public Property Enabled As Boolean
    Public Property RoleID As String
    Public Property Criteria As String
    Public Property CaptionXML As String
    ''' <summary>
    ''' Import stores any value other than S, T, J or W as S.
    ''' </summary>
    Public Property SectionType As String
    ''' <summary>
    ''' Guid.Empty marks a top-level section; import writes those before any children and keeps an
    ''' existing record's parent when this is empty.
    ''' </summary>
    Public Property ParentSectionID As Guid
    Public Property DisplayOrder As Integer
    Public Property FullRow As Boolean
    Public Property IsSqlCriteria As Boolean
    ''' <summary>
    ''' An empty value becomes "Synergy" when the section is read from an import file.
    ''' </summary>
    Public Property Connection As String
    Public Property CategoryID As Guid
    Public Property CategoryDescription As String
End Class
