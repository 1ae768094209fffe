' Test helper: a fresh host database set up for SelmeRo (request types, a connection to the one
' replacement e-signing server that the tests share), and dossier and signer requests saved
' through the host's Request entity as a user would.
Imports Exact.Core
Imports Exact.Repository

Public Class SelmeRoData
    Public Const Dossier = 301, Signer = 302, [Error] = 303

    ''' <summary>One server for all tests: the client helper is one per process and keeps its connections.</summary>
    Public Shared ReadOnly ESign As New ESignFixture()

    Public ReadOnly Env As Environment
    Public ReadOnly ConnectionId As Integer

    Public Sub New()
        HostSession.FreshDatabase()
        Env = New Environment()
        For Each s In {({"AlreTorSelmeRoReqTypeDossier", "301"}), ({"AlreTorSelmeRoReqTypeSigner", "302"}), ({"AlreTorSelmeRoReqTypeError", "303"}), ({"AlreTorSelmeRoURL", ESign.Server.BaseUrl})}
            Env.Setting(SettingType.Company, s(0)) = s(1)
        Next
        Env.Connection.ExecUnsecure("insert into SelmeRoConnections (Name, ClientId, Secret) values ('Main', 7, 'secret')")
        ConnectionId = CInt(Env.Connection.QueryUnsecure("select max(ID) from SelmeRoConnections", Nothing, Exact.Data.EDLQueryOptions.SingleValue))
    End Sub

    Public Function Save(id As Object, ParamArray fields As Object()) As String
        Dim bc As New BusinessComponent(Env, "Request")
        If id Is Nothing Then bc.AddNew() Else bc.Edit(id)
        For i = 0 To fields.Length - 1 Step 2
            bc.Prop(CStr(fields(i))).Value = fields(i + 1)
        Next
        If Not bc.Update() Then Throw New Exception(String.Join("; ", bc.Errors))
        Return CStr(bc.Prop("ID").Value)
    End Function

    ''' <summary>A host document (status 30) holding one file.</summary>
    Public Function NewDocument(fileName As String, content As Byte()) As String
        Dim id = Guid.NewGuid().ToString()
        Env.Connection.ExecUnsecure("insert into BacoDiscussions (ID, Type, Status, Subject) values (@P1, 0, 30, @P2)", New Object() {id, fileName})
        Call New Exact.Documents.Common.DocFunctionsInc(Env).InsertDocumentAttachment(id, 2, fileName, content)
        Return id
    End Function

    Public Function NewDossier(title As String, ParamArray signers As String()) As String
        Dim doc = NewDocument("contract.pdf", Text.Encoding.ASCII.GetBytes("%PDF-1.4 " & title))
        Dim id = Save(Nothing, "Type", Dossier, "Description", title, "DocumentID", doc, "FreeIntField_01", 0, "FreeIntField_02", 2, "FreeTextField_02", "1", "FreeIntField_05", ConnectionId, "FreeBoolField_01", False)
        For Each email In signers
            NewSigner(id, email)
        Next
        Return id
    End Function

    ''' <summary>A signer by free text (name and e-mail); iDIN when the name says so.</summary>
    Public Function NewSigner(dossierID As String, email As String, ParamArray fields As Object()) As String
        Dim all As New List(Of Object) From {"Type", Signer, "RelatedRequestID", dossierID, "FreeTextField_02", email.Split("@"c)(0), "FreeTextField_03", email,
            "FreeIntField_01", 0, "FreeIntField_02", If(email.StartsWith("idin"), 2, 0), "FreeIntField_03", 4, "FreeTextField_10", "1", "FreeTextField_11", "0", "FreeTextField_12", "0", "FreeTextField_13", "0", "FreeBoolField_01", False}
        all.AddRange(fields)
        Return Save(Nothing, all.ToArray())
    End Function

    Public Function Value(sql As String, ParamArray parameters As Object()) As Object
        Return Env.Connection.QueryUnsecure(sql, parameters, Exact.Data.EDLQueryOptions.SingleValue)
    End Function
End Class
