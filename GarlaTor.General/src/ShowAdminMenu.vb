' A menu security extension that shows the admin menu only when the admin add-on is deployed under
' env.LocalRoot. That means three assemblies in bin, one XML definition in xml and two pages in
' docs. Each folder is checked only if every file in the one before was found, and the first
' missing file ends the check. Any exception, such as a file-system error, hides the menu by
' returning False.
Imports Exact.Core
Imports System.IO

Public Class ShowAdminMenu
    Inherits MenuSecurityExtension

    Public Sub New(ByRef e As Exact.Core.Environment)
        MyBase.New(e)
    End Sub

    Protected Overrides Function CheckSecurity(app As Application) As Boolean
        Try
            Dim requiredModules As List(Of String) = New List(Of String) From {
                "AlreTorAdmin.dll",
                "AlreTorAdmin.Extensions.dll",
                "AlreTorAdmin.General.dll"
            }
            Dim requiredXMLs As List(Of String) = New List(Of String) From {
                "Custom.AlreTorAdmin.xml"
            }
            Dim requiredDocs As List(Of String) = New List(Of String) From {
                "AlreTorAdminSettings.aspx",
                "AlreTorAdminGenerateLicense.aspx"
            }
            ' Starts True, so the result stays True only if no check below clears it.
            Dim filesFound As Boolean = True
            'Check CS files in bin folder
            For Each module_name In requiredModules
                ' Builds a path such as LocalRoot\bin\AlreTorAdmin.dll. File.Exists also returns
                ' False for a path it cannot access.
                If Not (File.Exists(Path.Combine(env.LocalRoot, "bin", module_name))) Then
                    filesFound = False
                    Exit For
                End If
            Next
            'Check XML files in xml folder
            If filesFound Then
                For Each module_name In requiredXMLs
                    If Not (File.Exists(Path.Combine(env.LocalRoot, "xml", module_name))) Then
                        filesFound = False
                        Exit For
                    End If
                Next
            End If
            'Check documents in docs folder
            If filesFound Then
                For Each Document As String In requiredDocs
                    If Not (File.Exists(Path.Combine(env.LocalRoot, "docs", Document))) Then
                        filesFound = False
                        Exit For
                    End If
                Next
            End If
            Return filesFound
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
