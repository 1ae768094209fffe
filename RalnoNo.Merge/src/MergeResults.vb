' Reports how a merge ended: a status, the produced documents as a list or a single entry, and the
' collected error and notification texts. Each SaveDocumentInformation carries one document's
' content and metadata, its source data table, its tags and the action to take when a matching
' document already exists.
Imports RalnoNo.Actions

Public Class MergeResults
    Enum Results
        NoDefinition
        NoDataFound
        Errors
        Generated
    End Enum

    Property Result As Results
    ''' <summary>
    ''' Documents has no initializer, so it stays Nothing until it is set, unlike Errors and
    ''' Notifications, which start as empty lists.
    ''' </summary>
    Property Documents As List(Of SaveDocumentInformation)
    Property SingleDocument As SaveDocumentInformation

    Property Errors As New List(Of String)
    Property Notifications As New List(Of String)

    Class SaveDocumentInformation
        Public Property DocumentFileName As String
        Public Property DocumentSubject As String
        Public Property DocumentType As Integer
        Public Property ProjectNr As Object
        Public Property Assortment As Object
        Public Property ItemCode As Object
        Public Property CustomerID As Object
        Public Property ContactID As Object
        Public Property SecurityLevel As Object
        Public Property Resource As Object
        Public Property Opportunity As Object
        Public Property Document As BinaryDocument

        '0=New Version
        '1=New Document
        '2=Overwrite
        '3=Delete and new version
        Private mExistingDocumentAction As Integer = 0
        ''' <summary>
        ''' Reads 0 (new version) whenever ID is Nothing, whatever was stored. For example, setting
        ''' 2 with no ID reads back 0, and it reads 2 once an ID is assigned.
        ''' </summary>
        Public Property ExistingDocumentAction As Integer
            Get
                If ID Is Nothing Then
                    Return 0
                Else
                    Return mExistingDocumentAction
                End If
            End Get
            Set(value As Integer)
                mExistingDocumentAction = value
            End Set
        End Property

        Public Property ID As Object
        Public Property HID As Object
        Public Property Version As Object
        Public Property Owner As Object
        Public Property OwnerType As Object
        Public Property OwnerTypeValue As Object
        Public Property DataTable As DataTable
        Public Property Tags As New List(Of String)
    End Class
End Class
