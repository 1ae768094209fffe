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
            Dim t = Type.GetType(className, False, True)
            If t IsNot Nothing Then Return t
            Dim parts = className.Split(","c)
            Dim asm = Reflection.Assembly.LoadFrom(Path.Combine(HostDatabase.WebRoot, "bin", parts(1).Trim() & ".dll"))
            Return asm.GetType(parts(0).Trim(), True, True)
        End Function

    End Class

End Namespace
