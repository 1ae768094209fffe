''' <summary>
''' Metadata attribute, usable on classes only, that labels an action with a group, a title and a
''' description, each stored as literal text plus an integer term ID, and with a flag for
''' single-document support. All values are fixed in the constructor and exposed through read-only
''' properties that a derived attribute may override.
''' </summary>
<AttributeUsage(AttributeTargets.Class)>
Public Class ActionAttribute
    Inherits Attribute

#Region "Private Properties"
    Private mGroup As String
    Private mGroupTermID As Integer
    Private mTitle As String
    Private mTitleTermID As Integer
    Private mDescription As String
    Private mDescriptionTermID As Integer
    Private mImplementsSingleDocument As Boolean
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Takes the three text and term-ID pairs by position. ImplementsSingleDocument may be left out
    ''' where the attribute is applied, and it then defaults to True. No argument is checked, so
    ''' Nothing or 0 is stored as given.
    ''' </summary>
    Public Sub New(Group As String,
                   GroupTermID As Integer,
                   Title As String,
                   TitleTermID As Integer,
                   Description As String,
                   DescriptionTermID As Integer,
                   Optional ImplementsSingleDocument As Boolean = True)

        mGroup = Group
        mGroupTermID = GroupTermID
        mTitle = Title
        mTitleTermID = TitleTermID
        mDescription = Description
        mDescriptionTermID = DescriptionTermID
        mImplementsSingleDocument = ImplementsSingleDocument
    End Sub
#End Region

#Region "Public Properties"
    Public Overridable ReadOnly Property Group As String
        Get
            Return mGroup
        End Get
    End Property

    Public Overridable ReadOnly Property GroupTermID As Integer
        Get
            Return mGroupTermID
        End Get
    End Property

    Public Overridable ReadOnly Property Title As String
        Get
            Return mTitle
        End Get
    End Property

    Public Overridable ReadOnly Property TitleTermID As Integer
        Get
            Return mTitleTermID
        End Get
    End Property

    Public Overridable ReadOnly Property Description As String
        Get
            Return mDescription
        End Get
    End Property

    Public Overridable ReadOnly Property DescriptionTermID As Integer
        Get
            Return mDescriptionTermID
        End Get
    End Property

    Public Overridable ReadOnly Property ImplementsSingleDocument As Boolean
        Get
            Return mImplementsSingleDocument
        End Get
    End Property
#End Region

End Class
