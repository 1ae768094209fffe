Public Interface IMerge
    ''' <summary>
    ''' Let the document be converted, and overwrite the document that is given with the document in the other format
    ''' </summary>
    ''' <returns>The document in the updated format</returns>
    Function ConvertDocumentTo(ByVal Format As Enums.DocumentFormat, ByRef Document As BinaryDocument) As BinaryDocument
    ''' <summary>
    ''' Let the document be converted, using the format specified in the settings of our object
    ''' </summary>
    ''' <returns>The given document with the updated contents</returns>
    Function ConvertDocumentTo(ByRef Document As BinaryDocument) As BinaryDocument
    ''' <summary>
    ''' Let the documents be converted and merge several A(or B) conform 
    ''' documents.
    ''' </summary>
    ''' <returns>A flow document containing the merged documents.</returns>
    Function ConvertDocumentsTo(ByVal Format As Enums.DocumentFormat, ByRef Documents As List(Of BinaryDocument)) As BinaryDocument
    ''' <summary>
    ''' Let the documents be converted, using the format specified in the settings of our object
    ''' </summary>
    ''' <returns>The converted document</returns>
    Function ConvertDocumentsTo(ByRef Documents As List(Of BinaryDocument)) As BinaryDocument
    ''' <summary>
    ''' ReadOnly only blocks reassigning the property; callers can still add to or remove from the
    ''' returned list.
    ''' </summary>
    ReadOnly Property FixedFileAttachments() As List(Of BinaryDocument)
End Interface
