' Serializable container for a document's bytes, together with its IDs, file name, subject and
' format, plus three nested lists of further documents of the same type. The constructor creates
' all three lists empty, and Clone copies the whole tree recursively. The FileName and Subject
' setters cap their lengths. Extension is derived lazily from FileName and cached, and the
' FileName setter reads it so that a shortened name keeps its extension; the two properties
' therefore depend on each other.
Imports System
Imports Exact.Common.Shared
Imports System.IO

<Serializable()>
Public Class BinaryDocument

#Region "Private properties"
    Private _ID As String
    Private _HID As Integer
    Private _Subject As String
    Private _Data() As Byte
    Private _FileName As String
    Private _Attachments As List(Of BinaryDocument)
    Private _MergedAttachments As List(Of BinaryDocument)
    Private _DocumentImages As List(Of BinaryDocument)
    Private _Format As Enums.DocumentFormat
    Private _Extension As String = Nothing
#End Region

    ''' <summary>
    ''' Because the lists start empty, callers can Add to Attachments, MergedAttachments and
    ''' DocumentImages without first checking for Nothing.
    ''' </summary>
    Public Sub New()
        Me.Attachments = New List(Of BinaryDocument)
        Me.MergedAttachments = New List(Of BinaryDocument)
        Me.DocumentImages = New List(Of BinaryDocument)
    End Sub

#Region "Public properties"
    Public Property ID As String
        Get
            Return _ID
        End Get
        Set(ByVal value As String)
            _ID = value
        End Set
    End Property

    Public Property HID As Integer
        Get
            Return _HID
        End Get
        Set(ByVal value As Integer)
            _HID = value
        End Set
    End Property

    Public Property Data() As Byte()
        Get
            Return _Data
        End Get
        Set(ByVal value As Byte())
            _Data = value
        End Set
    End Property

    Public Property Attachments As List(Of BinaryDocument)
        Get
            Return _Attachments
        End Get

        Set(value As List(Of BinaryDocument))
            _Attachments = value
        End Set
    End Property

    Public Property MergedAttachments As List(Of BinaryDocument)
        Get
            Return _MergedAttachments
        End Get
        Set(value As List(Of BinaryDocument))
            _MergedAttachments = value
        End Set
    End Property

    Public Property DocumentImages As List(Of BinaryDocument)
        Get
            Return _DocumentImages
        End Get
        Set(value As List(Of BinaryDocument))
            _DocumentImages = value
        End Set
    End Property

    Public Property Format() As Enums.DocumentFormat
        Get
            Return _Format
        End Get
        Set(ByVal value As Enums.DocumentFormat)
            _Format = value
        End Set
    End Property

    ''' <summary>
    ''' Extension of the document
    ''' When showing the extension while document is not created yet it is determined by the filename
    ''' When value is set it is used as a cache
    ''' When document is created the extension of the file is used
    ''' </summary>
    ''' <value>Extension of document/file</value>
    ''' <returns>Extension of document/file</returns>
    ''' <remarks>When setting the value it is cached and returned back without using the filename</remarks>
    Public Property Extension As String
        Get
            ' Derivation runs only while the cache is Nothing. Once a value is cached, by this
            ' getter or by the setter, later FileName changes leave it as it is.
            ' "report.final.docx" gives "docx". "notes" and ".hidden" give "", because the dot
            ' must come after position 0, and "draft." also gives "".
            If _Extension Is Nothing AndAlso Me.FileName IsNot Nothing AndAlso Me.FileName.Length > 0 Then
                'Get extension from filename if set (e.g. if template was selected or file was attached)
                If Me.FileName.LastIndexOf(".") > 0 Then
                    _Extension = Me.FileName.Substring(Me.FileName.LastIndexOf(".") + 1)
                Else
                    _Extension = ""
                End If
            End If
            Return _Extension
        End Get
        Set(value As String)
            'Cache value here
            _Extension = value
        End Set
    End Property

    Public Function Clone() As BinaryDocument
        Dim NewDocument As New BinaryDocument

        With NewDocument
            .ID = Me.ID
            .HID = Me.HID
            .Subject = Me.Subject
            ' Extension is copied before FileName, so the copy's FileName setter truncates a long
            ' name using the source's extension instead of deriving one again.
            .Extension = Me.Extension
            .FileName = Me.FileName
            .Format = Me.Format
            ' Array.Clone gives the copy its own byte array, so changing one document's bytes
            ' leaves the other's untouched.
            .Data = DirectCast(Me.Data.Clone, Byte())
            .Attachments = New List(Of BinaryDocument)
            ' Each nested document is cloned through this same method, so attachments of
            ' attachments are copied to any depth.
            For Each Doc As BinaryDocument In Me.Attachments
                .Attachments.Add(Doc.Clone)
            Next
            .MergedAttachments = New List(Of BinaryDocument)
            For Each Doc As BinaryDocument In Me.MergedAttachments
                .MergedAttachments.Add(Doc.Clone)
            Next
            .DocumentImages = New List(Of BinaryDocument)
            ' Images are copied only when the list is set and not empty; otherwise the copy keeps
            ' the new empty list created above.
            If Me.DocumentImages IsNot Nothing AndAlso Me.DocumentImages.Count > 0 Then
                For Each Doc As BinaryDocument In Me.DocumentImages
                    .DocumentImages.Add(Doc.Clone)
                Next
            End If
        End With

        Return NewDocument
    End Function

    Public Property FileName As String
        Get
            Return _FileName
        End Get
        Set(ByVal value As String)
            _FileName = value
            If Not String.IsNullOrEmpty(value) Then
                ' Names over 128 characters are cut to 128 while keeping the extension. Example: a
                ' 200-character name ending in ".docx" keeps its first 123 characters, trimmed,
                ' and then gets ".docx" appended, for at most 128 characters in total. With no
                ' extension, or one of 128 characters or more, only the first 128 characters are
                ' kept.
                If value.Length > 128 Then
                    Dim Ext As String = Me.Extension
                    If Ext.Length > 0 AndAlso Ext.Length < 128 Then
                        'Taking the first 128-(lenExt+1) chars and then
                        'adding . + Ext
                        value = value.Substring(0, 128 - (Ext.Length + 1)).Trim
                        value = value & "." & Ext
                    Else
                        value = value.Substring(0, 128)
                    End If
                    _FileName = value
                End If
            End If
        End Set
    End Property

    Public Property Subject As String
        Get
            Return _Subject
        End Get
        Set(value As String)
            ' Subjects longer than 256 characters are cut to their first 256; Nothing and "" are
            ' stored unchanged.
            If Not String.IsNullOrEmpty(value) AndAlso value.Length > 256 Then
                value = value.Substring(0, 256)
            End If
            _Subject = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return FileName
    End Function

#End Region

End Class
