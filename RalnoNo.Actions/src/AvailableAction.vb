' Holds display data for actions that can be offered. A group has its own term ID and owns a list
' of actions sorted by a string key. Each action carries a class name, a single-document flag, and
' optional title and description texts with term IDs. When text is missing, the getters fall back
' from description to title to class name. The term-ID getters follow the same chain, so each
' returned ID matches the returned text, and they yield 0 when the text comes from the class name.
Imports System
Imports Exact.Common.Shared

Public Class AvailableActionGroup
#Region "Private properties"
    Private _Group As String
    Private _GroupTermID As Integer
    ''' <summary>
    ''' Ordered by key with the default string comparer, and adding a duplicate key throws. The list
    ''' is not created here and stays Nothing until a caller assigns one.
    ''' </summary>
    Private _Actions As SortedList(Of String, AvailableAction)
#End Region

#Region "Public properties"
    Public Property Group As String
        Get
            Return _Group
        End Get
        Set(value As String)
            _Group = value
        End Set
    End Property

    Public Property GroupTermID As Integer
        Get
            Return _GroupTermID
        End Get
        Set(value As Integer)
            _GroupTermID = value
        End Set
    End Property

    Public Property Actions As SortedList(Of String, AvailableAction)
        Get
            Return _Actions
        End Get
        Set(value As SortedList(Of String, AvailableAction))
            _Actions = value
        End Set
    End Property
#End Region

End Class

Public Class AvailableAction

#Region "Private properties"
    Private _ClassName As String
    Private _ImplementsSingleDocument As Boolean

    Private mTitle As String = Nothing
    Private mTitleTermID As Integer
    Private mDescription As String = Nothing
    Private mDescriptionTermID As Integer
#End Region

#Region "Public properties"
    Public Property ClassName As String
        Get
            Return _ClassName
        End Get
        Set(value As String)
            _ClassName = value
        End Set
    End Property

    Public Property ImplementsSingleDocument As Boolean
        Get
            Return _ImplementsSingleDocument
        End Get
        Set(value As Boolean)
            _ImplementsSingleDocument = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the title of the action
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Title As String
        Get
            ' An empty string counts as unset, just like Nothing, so assigning "" brings back the
            ' class-name fallback.
            If String.IsNullOrEmpty(mTitle) Then
                Return ClassName
            Else
                Return mTitle
            End If
        End Get
        Set(value As String)
            mTitle = value
        End Set
    End Property

    Public Property TitleTermID As Integer
        Get
            ' Returns 0 whenever Title falls back to ClassName, so a stored term ID is ignored
            ' until title text is also set.
            If String.IsNullOrEmpty(mTitle) Then
                Return 0
            Else
                Return mTitleTermID
            End If
        End Get
        Set(value As Integer)
            mTitleTermID = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the description of the action
    ''' Returns the Action Title if not defined
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Description As String
        Get
            ' Example: with ClassName "X", title "Send" and no description, Description returns
            ' "Send" and DescriptionTermID returns the title's term ID. With neither title nor
            ' description set, the two return "X" and 0.
            If String.IsNullOrEmpty(mDescription) Then
                If String.IsNullOrEmpty(mTitle) Then
                    Return ClassName
                Else
                    Return mTitle
                End If
            Else
                Return mDescription
            End If
        End Get
        Set(value As String)
            mDescription = value
        End Set
    End Property

    Public Property DescriptionTermID As Integer
        Get
            If String.IsNullOrEmpty(mDescription) Then
                If String.IsNullOrEmpty(mTitle) Then
                    Return 0
                Else
                    Return mTitleTermID
                End If
            Else
                Return mDescriptionTermID
            End If
        End Get
        Set(value As Integer)
            mDescriptionTermID = value
        End Set
    End Property

#End Region

End Class
