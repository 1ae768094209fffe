' Replacement document library (see Document.vb): the document's built-in properties (the
' package's core and extended properties) and its custom properties.
Imports DocumentFormat.OpenXml.Packaging
Imports X = DocumentFormat.OpenXml.ExtendedProperties
Imports C = DocumentFormat.OpenXml.CustomProperties
Imports VT = DocumentFormat.OpenXml.VariantTypes

Namespace Aspose.Words.Properties

    Public Class BuiltInDocumentProperties
        Private ReadOnly doc As Document

        Friend Sub New(doc As Document)
            Me.doc = doc
        End Sub

        ''' <summary>The number of built-in properties that a document has (all of them, set or not).</summary>
        Public ReadOnly Property Count As Integer
            Get
                Return 16
            End Get
        End Property

        Private ReadOnly Property Core As IPackageProperties
            Get
                Return doc.Package.PackageProperties
            End Get
        End Property

        Private ReadOnly Property App As X.Properties
            Get
                ' Even a read adds an extended-properties part when the package has none, so
                ' reading these properties changes the package, which Aspose.Words does not do.
                Dim part = If(doc.Package.ExtendedFilePropertiesPart, doc.Package.AddExtendedFilePropertiesPart())
                If part.Properties Is Nothing Then part.Properties = New X.Properties()
                Return part.Properties
            End Get
        End Property

        Private Function GetApp(name As String) As String
            Dim el = App.ChildElements.FirstOrDefault(Function(e) e.LocalName = name)
            Return If(el Is Nothing, Nothing, el.InnerText)
        End Function

        Private Sub SetApp(value As OpenXmlLeafTextElement)
            Dim old = App.ChildElements.FirstOrDefault(Function(e) e.LocalName = value.LocalName)
            If old IsNot Nothing Then old.Remove()
            App.AppendChild(value)
        End Sub

        Public Property CreatedTime As Date
            Get
                Return If(Core.Created, Date.MinValue)
            End Get
            Set(value As Date)
                Core.Created = value
            End Set
        End Property

        Public Property RevisionNumber As Integer
            Get
                Dim n As Integer
                Integer.TryParse(Core.Revision, n)
                Return n
            End Get
            Set(value As Integer)
                Core.Revision = value.ToString()
            End Set
        End Property

        ''' <summary>The version of the application that made the document: major in the high word, build in the low.</summary>
        Public Property Version As Integer
            Get
                Dim parts = If(GetApp("AppVersion"), "0.0").Split("."c)
                Dim major, build As Integer
                Integer.TryParse(parts(0), major)
                If parts.Length > 1 Then Integer.TryParse(parts(1), build)
                Return (major << 16) Or build
            End Get
            Set(value As Integer)
                SetApp(New X.ApplicationVersion((value >> 16).ToString() & "." & (value And &HFFFF).ToString("0000")))
            End Set
        End Property

        Public Property NameOfApplication As String
            Get
                Return GetApp("Application")
            End Get
            Set(value As String)
                SetApp(New X.Application(value))
            End Set
        End Property

        Public Property Company As String
            Get
                Return GetApp("Company")
            End Get
            Set(value As String)
                SetApp(New X.Company(value))
            End Set
        End Property

        Public Property Manager As String
            Get
                Return GetApp("Manager")
            End Get
            Set(value As String)
                SetApp(New X.Manager(value))
            End Set
        End Property

        Public Property Template As String
            Get
                Return GetApp("Template")
            End Get
            Set(value As String)
                SetApp(New X.Template(value))
            End Set
        End Property

        Public Property Author As String
            Get
                Return Core.Creator
            End Get
            Set(value As String)
                Core.Creator = value
            End Set
        End Property

        Public Property Category As String
            Get
                Return Core.Category
            End Get
            Set(value As String)
                Core.Category = value
            End Set
        End Property

        Public Property Comments As String
            Get
                Return Core.Description
            End Get
            Set(value As String)
                Core.Description = value
            End Set
        End Property

        Public Property ContentStatus As String
            Get
                Return Core.ContentStatus
            End Get
            Set(value As String)
                Core.ContentStatus = value
            End Set
        End Property

        Public Property ContentType As String
            Get
                Return Core.ContentType
            End Get
            Set(value As String)
                Core.ContentType = value
            End Set
        End Property

        Public Property Keywords As String
            Get
                Return Core.Keywords
            End Get
            Set(value As String)
                Core.Keywords = value
            End Set
        End Property

        Public Property Subject As String
            Get
                Return Core.Subject
            End Get
            Set(value As String)
                Core.Subject = value
            End Set
        End Property

        Public Property Title As String
            Get
                Return Core.Title
            End Get
            Set(value As String)
                Core.Title = value
            End Set
        End Property
    End Class

    ''' <summary>One custom property; a value set is stored as text.</summary>
    Public Class DocumentProperty
        Private ReadOnly element As C.CustomDocumentProperty

        Friend Sub New(element As C.CustomDocumentProperty)
            Me.element = element
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return element.Name.Value
            End Get
        End Property

        Public Property Value As Object
            Get
                Dim v = element.FirstChild
                ' The getter always gives the inner text as a String, whatever variant type is
                ' stored, so a number, boolean or date property reads back as text; Aspose.Words
                ' returns the typed value.
                Return If(v Is Nothing, Nothing, v.InnerText)
            End Get
            Set(value As Object)
                element.RemoveAllChildren()
                element.AppendChild(New VT.VTLPWSTR(If(value Is Nothing, "", value.ToString())))
            End Set
        End Property
    End Class

    Public Class CustomDocumentProperties
        Private ReadOnly doc As Document

        Friend Sub New(doc As Document)
            Me.doc = doc
        End Sub

        Private ReadOnly Property Items As List(Of C.CustomDocumentProperty)
            Get
                Dim part = doc.Package.CustomFilePropertiesPart
                If part Is Nothing OrElse part.Properties Is Nothing Then Return New List(Of C.CustomDocumentProperty)
                Return part.Properties.Elements(Of C.CustomDocumentProperty)().ToList()
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As DocumentProperty
            Get
                Return New DocumentProperty(Items(index))
            End Get
        End Property
    End Class

End Namespace
