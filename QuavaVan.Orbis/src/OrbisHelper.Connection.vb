Partial Public Class OrbisHelper

    ''' <summary>
    ''' The ProgId of the task server's session object.
    ''' </summary>
    Private Const SessionProgId As String = "Orbis.Session"

    ''' <summary>
    ''' Creates the task server's session object and signs in with the server, authentication,
    ''' user and password of this helper. An open session is kept until CloseConnection.
    ''' </summary>
    Private Sub OpenConnection()
        If _Session IsNot Nothing Then Return
        _Session = CreateObject(SessionProgId)
        _Session.Connect(_server, _authentication, _username, _password)
    End Sub

End Class
