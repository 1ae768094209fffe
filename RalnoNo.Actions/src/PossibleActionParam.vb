' Describes one parameter an action can accept: a validated name, a data type from the nested
' enum, a mandatory flag, and an optional caption with a term ID. When no caption is set, Caption
' falls back to the name and the term ID reads 0.
Imports Exact.Common.Shared
Imports System

Public Class PossibleActionParam

    Private mName As String
    Private mCaption As String
    Private mCaptionTermID As Integer

    Public Property Name As String
        Get
            Return mName
        End Get
        Set(value As String)
            ' Rejects Nothing, empty and whitespace-only names. After that, each character must be
            ' a letter, a digit, '-' or '_', and Char.IsLetterOrDigit also accepts non-ASCII
            ' letters. For example, "ItemCode_2" passes, while "Start date" throws on the space. A
            ' rejected value leaves the previous name in place.
            If String.IsNullOrEmpty(value) OrElse String.IsNullOrWhiteSpace(value) Then
                Throw New ArgumentNullException("Name")
            Else
                For Each c As Char In value.ToCharArray()
                    If Not Char.IsLetterOrDigit(c) AndAlso c <> "-" AndAlso c <> "_" Then
                        Throw New ArgumentOutOfRangeException("Name can only contain letters and numbers.")
                    End If
                Next
                mName = value
            End If
        End Set
    End Property

    Public Property DataType As DataTypes
    Public Property Mandatory As Boolean

    Public Property Caption As String
        Get
            If String.IsNullOrEmpty(mCaption) Then
                Return mName
            Else
                Return mCaption
            End If
        End Get
        Set(value As String)
            mCaption = value
        End Set
    End Property

    Public Property CaptionTermID As Integer
        Get
            If String.IsNullOrEmpty(mCaption) Then
                Return 0
            Else
                Return mCaptionTermID
            End If
        End Get
        Set(value As Integer)
            mCaptionTermID = value
        End Set
    End Property

#Region "Enums"
    Public Enum DataTypes
        [String]
        [Integer]
        [Double]
        YesNo
        NoYes
        [Guid]
        [Date]
        [DateTime]
        Documents
    End Enum
#End Region

End Class
