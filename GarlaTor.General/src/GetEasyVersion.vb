Imports System.Reflection
Imports System.IO

''' <summary>
''' Loads the assembly at a path and returns, as text, the result of the first public static
''' GetVersion found among its types; a missing file or any loading or invocation failure yields "".
''' </summary>
Public Module GetEasyVersion
    Public Function GetVersionFromDLL(dllPath As String) As String
        If File.Exists(dllPath) Then
            Try
                Dim asm = Assembly.LoadFrom(dllPath)
                For Each t In asm.GetTypes()
                    Dim method = t.GetMethod("GetVersion", BindingFlags.Public Or BindingFlags.Static)
                    If method IsNot Nothing Then
                        Return CStr(method.Invoke(Nothing, Nothing))
                    End If
                Next
            Catch
            End Try
        End If
        Return ""
    End Function
End Module
