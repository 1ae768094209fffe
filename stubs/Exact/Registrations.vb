' Stand-in for the host ERP's registration of add-ons: which class serves which host page, menu entry
' or entity. Each part ships a plain text file (*.reg, copied to App_Data/registrations) with lines
' "<kind> <name> <class>, <assembly>"; '#' starts a comment.
Imports System.IO
Imports Exact.Data

Namespace Exact.Core

    Partial Public NotInheritable Class Registrations
        Public Shared Function Find(kind As String, name As String) As List(Of Type)
            Return Lines(kind, name).Select(Function(l) Type.GetType(l, True, True)).ToList()
        End Function

        ''' <summary>The rest of each line of that kind and name.</summary>
        Public Shared Function Lines(kind As String, name As String) As List(Of String)
            Dim result As New List(Of String)
            Dim folder = Path.Combine(HostDatabase.WebRoot, "App_Data", "registrations")
            If Not Directory.Exists(folder) Then Return result
            For Each f In Directory.GetFiles(folder, "*.reg").OrderBy(Function(x) x)
                For Each line In File.ReadAllLines(f)
                    Dim parts = line.Split({" "c, ControlChars.Tab}, 3, StringSplitOptions.RemoveEmptyEntries)
                    If parts.Length < 3 OrElse parts(0).StartsWith("#") Then Continue For
                    If parts(0).Equals(kind, StringComparison.OrdinalIgnoreCase) AndAlso parts(1).Equals(name, StringComparison.OrdinalIgnoreCase) Then result.Add(parts(2).Trim())
                Next
            Next
            Return result
        End Function
    End Class

End Namespace
