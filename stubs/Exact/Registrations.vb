' Stand-in for the host ERP's registration of add-ons: which class serves which host page, menu entry
' or entity. Each part ships a plain text file (*.reg, copied to App_Data/registrations) with lines
' "<kind> <name> <class>, <assembly>"; '#' starts a comment.
Imports System.IO
Imports Exact.Data

Namespace Exact.Core

    Partial Public NotInheritable Class Registrations
        Public Shared Function Find(kind As String, name As String) As List(Of Type)
            Return Lines(kind, name).Select(AddressOf Load).ToList()
        End Function

        ''' <summary>A registered class, "Namespace.Class, Assembly": from the loaded assemblies, else from the web root's bin.</summary>
        Private Shared Function Load(className As String) As Type
            Dim t = If(System.Web.HttpRuntime.AppDomainAppId IsNot Nothing, System.Web.Compilation.BuildManager.GetType(className, False, True), Type.GetType(className, False, True))
            If t IsNot Nothing Then Return t
            Dim parts = className.Split(","c)
            Dim name = parts(1).Trim()
            Dim asm = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(Function(a) a.GetName().Name.Equals(name, StringComparison.OrdinalIgnoreCase))
            If asm Is Nothing Then
                Try
                    asm = Reflection.Assembly.Load(name)
                Catch ex As IO.FileNotFoundException
                    asm = Reflection.Assembly.LoadFrom(Path.Combine(HostDatabase.WebRoot, "bin", name & ".dll"))
                End Try
            End If
            Return asm.GetType(parts(0).Trim(), True, True)
        End Function

    End Class

End Namespace
