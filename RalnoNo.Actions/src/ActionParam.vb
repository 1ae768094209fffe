Imports System

''' <summary>
''' Serializable covers every field, Value included. Binary serialization fails when Value holds an
''' object whose type is not serializable.
''' </summary>
<Serializable()>
Public Class ActionParam

#Region "Private Properties"
    Private _Name As String
    Private _Value As Object
    Private _ParamType As ParamTypes
#End Region

    Public Sub New()
        ' NotSet is also the default 0; a new parameter stays NotSet until a caller sets
        ' ParamType.
        ParamType = ParamTypes.NotSet
    End Sub

#Region "Public Properties"
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    ''' <summary>
    ''' Untyped; what it holds depends on ParamType, as listed in the enum below.
    ''' </summary>
    Public Property Value() As Object
        Get
            Return _Value
        End Get
        Set(ByVal value As Object)
            _Value = value
        End Set
    End Property

    Public Property ParamType() As ParamTypes
        Get
            Return _ParamType
        End Get
        Set(ByVal value As ParamTypes)
            _ParamType = value
        End Set
    End Property
#End Region

#Region "Enums"

    ''' <summary>
    ''' Types of parameters for those actions that require a return value (e.g. Each rule, get request data)
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ParamTypes
        ''' <summary>
        ''' No value set
        ''' </summary>
        ''' <remarks></remarks>
        NotSet = 0

        ''' <summary>
        ''' Constant value
        ''' </summary>
        ''' <remarks></remarks>
        ConstantValue = 1

        ''' <summary>
        ''' Request field
        ''' </summary>
        ''' <remarks></remarks>
        FieldCode = 2

        ''' <summary>
        ''' Environment attribute
        ''' </summary>
        ''' <remarks></remarks>
        Environment = 3
    End Enum

    Public Enum RequestTypes
        ITS_Word
    End Enum

#End Region

End Class
