Imports System.Linq
Imports Aspose

Public Module AsposeLoader

    Private loadedAssembly As Reflection.Assembly

    ''' <summary>
    ''' Runs once, before the first use of any member of this module. It loads the embedded bytes
    ''' and registers the resolve handler, so later requests for Aspose.Words can be served from the
    ''' embedded copy.
    ''' </summary>
    Sub New()
        ' Manually load the embedded resource for Aspose.Words.dll
        Using stm = Reflection.Assembly.GetExecutingAssembly().
            GetManifestResourceStream("RalnoNo.Merge.Aspose.Words.dll")
            Dim data(CInt(stm.Length) - 1) As Byte
            stm.Read(data, 0, data.Length)
            loadedAssembly = Reflection.Assembly.Load(data)
        End Using

        ' Add a handler to find the assembly if the class is used from outside this assembly.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve,
            AddressOf OnResolve
    End Sub

    ''' <summary>
    ''' This is empty on purpose. Calling it only forces the module constructor above to run.
    ''' </summary>
    Sub EnsureLoaded()
        ' Allows to explicitly ensure loaded.
    End Sub

    Private Function OnResolve(sender As Object,
            args As ResolveEventArgs) As Reflection.Assembly

        ' Target name example: "System.Xaml, Version=4.0.0.0, ..."
        Dim requestedName = New Reflection.AssemblyName(args.Name).Name

        ' Only the simple name is compared, so a request for any version or culture gets the
        ' embedded copy.
        If requestedName = "Aspose.Words" Then
            If loadedAssembly IsNot Nothing Then Return loadedAssembly
            Using stm = Reflection.Assembly.GetExecutingAssembly().
                    GetManifestResourceStream("RalnoNo.Merge.Aspose.Words.dll")
                Dim data(CInt(stm.Length) - 1) As Byte
                stm.Read(data, 0, data.Length)
                loadedAssembly = Reflection.Assembly.Load(data)
                Return loadedAssembly
            End Using
        End If

        ' Returning Nothing leaves every other assembly to other resolve handlers or to the normal
        ' load failure.
        Return Nothing
    End Function

End Module
