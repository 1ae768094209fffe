' XmlSerializer classes for a language list document. The root element is <langs> with no
' namespace, and each repeated <lang> child becomes one langsLang in the lang array. A child's
' code attribute goes to code and its text content goes to Value.
Imports System
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace Models.LanguagesXML
<System.SerializableAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="", IsNullable:=false)>  _
Public Class langs
    
    Private langField() As langsLang
    
    ''' <summary>
    ''' Each &lt;lang&gt; element maps straight to an array item, with no wrapping container
    ''' element.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("lang")>  _
    Public Property lang() As langsLang()
        Get
            Return Me.langField
        End Get
        Set
            Me.langField = value
        End Set
    End Property
End Class

<System.SerializableAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true)>  _
Public Class langsLang
    
    Private codeField As String
    
    Private valueField As String
    
    ''' <summary>
    ''' Read from the code attribute of &lt;lang&gt;, not from a child element.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property code() As String
        Get
            Return Me.codeField
        End Get
        Set
            Me.codeField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Takes the element's inner text.
    ''' </summary>
    <System.Xml.Serialization.XmlTextAttribute()>  _
    Public Property Value() As String
        Get
            Return Me.valueField
        End Get
        Set
            Me.valueField = value
        End Set
    End Property
End Class

End Namespace
