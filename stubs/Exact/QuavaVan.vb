' Stand-in for the parts of the host ERP's SDK that QuavaVan (020-023) calls: entity props as the
' SDK's code names them (ERProperty), rules that run after the write, tools, list items with
' suffixes, ... Plain behaviour only.
Imports Exact.Core
Imports Exact.Data
Imports System.Web.UI

Namespace Exact.Repository

    ''' <summary>A prop of an entity, as the SDK's code names it.</summary>
    Public Interface ERProperty
        ReadOnly Property Name As String
        ReadOnly Property BasicType As ERBasicType
        Property Value As Object
    End Interface

    Partial Public Class Prop
        Implements ERProperty

        ''' <summary>The number of decimals of a number prop.</summary>
        Public Property PropScale As Integer = 2

        Private ReadOnly Property ERPropertyName As String Implements ERProperty.Name
            Get
                Return Name
            End Get
        End Property

        Private ReadOnly Property ERPropertyBasicType As ERBasicType Implements ERProperty.BasicType
            Get
                Return BasicType
            End Get
        End Property

        Private Property ERPropertyValue As Object Implements ERProperty.Value
            Get
                Return Value
            End Get
            Set(v As Object)
                Value = v
            End Set
        End Property
    End Class

    Partial Public MustInherit Class ERCBase
        ''' <summary>The entity that the rule serves.</summary>
        Protected Friend m_relationValue As String
    End Class

    ''' <summary>
    ''' The write and the rules' processing after it are one transaction: a rule that throws undoes
    ''' the write, and its message is the save's error. The rules are handed the props again once
    ''' written, with the key (KeyValue) of a new record. Props beyond the table ("prop" lines) take
    ''' the rules' defaults when a record is loaded, or the value that a "lookup <Entity> <Prop>
    ''' <SourceProp> <SQL with @P1>" line reads for the record's source prop.
    ''' </summary>
    Partial Public Class BusinessComponent
        Private writeWasNew As Boolean
        Private writeKey As Object

        Private Sub DefaultRegisteredProps()
            Dim names = Registrations.Names("prop", Entity)
            If Rules.OfType(Of IErcDefault)().Any() Then PushProps()
            For Each erc In Rules.OfType(Of IErcDefault)()
                For Each n In names
                    Props(n).Value = erc.Default(n)
                Next
            Next
            For Each lookup In Registrations.Names("lookup", Entity)
                Dim parts = lookup.Split({" "c}, 3, StringSplitOptions.RemoveEmptyEntries)
                Props(parts(0)).Value = env.Connection.QueryUnsecure(parts(2), Props(parts(1)).Value, EDLQueryOptions.SingleValue)
            Next
            For Each n In names
                Props(n).Original = Props(n).Value
            Next
        End Sub

        Private Sub BeginWrite()
            writeWasNew = isNew
            writeKey = Props(KeyName).Value
            env.Connection.ExecUnsecure("save tran BCWrite")
        End Sub

        Private Function EndWrite(mode As EREditMode) As Boolean
            If Rules.Count > 0 Then PushProps()
            If Not RunProcess(mode) Then
                env.Connection.ExecUnsecure("rollback tran BCWrite")
                isNew = writeWasNew
                Props(KeyName).Value = writeKey
                Return False
            End If
            env.Connection.ExecUnsecure("commit tran BCWrite")
            Return True
        End Function

        Public ReadOnly Property Name As String
            Get
                Return Entity
            End Get
        End Property

        ''' <summary>Prop(name), as C# code calls the SDK's parameterized property.</summary>
        Public Function get_Prop(name As String) As Prop
            Return Prop(name)
        End Function
    End Class

End Namespace

Namespace Exact.Core

    Partial Public NotInheritable Class Tools
        ''' <summary>The number in a text; 0 when it holds none.</summary>
        Public Shared Function ValidateInt32(value As String) As Integer
            Dim i As Integer
            Integer.TryParse(value, i)
            Return i
        End Function

        ''' <summary>The GUID in a text, written with braces; Nothing when it holds none.</summary>
        Public Shared Function ValidateGuid(value As Object) As String
            Dim g As Guid
            If value Is Nothing OrElse Not Guid.TryParse(value.ToString(), g) Then Return Nothing
            Return g.ToString("B").ToUpperInvariant()
        End Function

        ''' <summary>A text for a single-quoted script string: quotes and line breaks escaped.</summary>
        Public Shared Function JavaScriptEncode(value As String) As String
            Return If(value, "").Replace("'", "\'").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n")
        End Function
    End Class

End Namespace

Namespace Exact.Web.UI.Controls

    Partial Public Class ListItem
        Public Sub New(value As Object, caption As String, captionID As Integer, captionSuffix As String, captionSuffixID As Integer)
            Me.New(value, caption, captionID)
            Me.CaptionSuffix = captionSuffix
            Me.CaptionSuffixID = captionSuffixID
        End Sub

        Public Property CaptionSuffix As String
        Public Property CaptionSuffixID As Integer

        ''' <summary>The caption and its suffix, joined as the host's terms join them.</summary>
        Public ReadOnly Property FullCaption As String
            Get
                If String.IsNullOrEmpty(CaptionSuffix) Then Return Caption
                Return New Exact.Core.Term(Nothing, "EN", "EN", False).ConstructTerm(CaptionID, Caption, CaptionSuffixID, CaptionSuffix)
            End Get
        End Property
    End Class

End Namespace

Namespace Exact.Web.UI.Controls

    ''' <summary>A column of check boxes: its rows carry the IDs, its Value is the IDs ticked (or Nothing).</summary>
    Partial Public Class ListViewCheckBoxColumn
        Inherits ListViewColumn

        Public Property Value As Object

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            Dim ids = If(Page.IsPostBack, Page.Request.Form.GetValues(UniqueID), Nothing)
            Value = If(ids Is Nothing OrElse ids.Length = 0, Nothing, ids)
        End Sub

        Public Sub RowCellCheck(id As String)
            CType(Parent, ListView).AppendCell("<td><input type=""checkbox"" name=""" & UniqueID & """ value=""" & Enc(id) & """/></td>")
        End Sub
    End Class

    Partial Public Class ListView
        Friend Sub AppendCell(cell As String)
            html.Append(cell)
        End Sub
    End Class

End Namespace

Namespace Exact.Data

    Partial Public Class EDLConnection
        ''' <summary>The name of the host database.</summary>
        Public ReadOnly Property Database As String = "host"
    End Class

End Namespace

Namespace Exact.Web.UI.Page

    Public Enum DirtyCheck
        None
        Standard
    End Enum

    Partial Public Class Base
        ''' <summary>The host's constants of its pages.</summary>
        Partial Public Class Constants
            Public Enum BCActions
                [New] = 0
                Edit = 1
            End Enum
        End Class

        ''' <summary>Whether the page warns of unsaved changes (not at all here).</summary>
        Public Property RenderDirtyCheck As DirtyCheck

        ''' <summary>Sends the browser to another page.</summary>
        Public Sub RedirectClient(url As String, Optional endResponse As Boolean = False)
            Response.Redirect(url, endResponse)
        End Sub
    End Class

End Namespace

Namespace Exact.Web.UI.Controls

    Partial Public Class InputField
        Public Property InputSize As Integer
        Public Property MaxLength As Integer

        Public Property [ReadOnly] As Boolean
            Get
                Return Not Enabled
            End Get
            Set(value As Boolean)
                Enabled = Not value
            End Set
        End Property
    End Class

    Partial Public Class Button
        ''' <summary>The client script of the button.</summary>
        Public Property OnClick As String
            Get
                Return Script
            End Get
            Set(value As String)
                Script = value
            End Set
        End Property
    End Class

    ''' <summary>An image that runs a client script when clicked.</summary>
    Partial Public Class Image
        Inherits ExactControl

        Public Property ImageSource As String
        Public Property ToolTip As String
        Public Property ToolTipID As Integer
        Public Property OnClick As String

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<img id=""" & ClientID & """ src=""" & Enc(ImageSource) & """ alt=""" & Enc(ToolTip) & """ title=""" & Enc(ToolTip) & """ onclick=""" & Enc(OnClick) & """/>")
        End Sub
    End Class

    Partial Public Class ComboBox
        Private mListValues As String

        ''' <summary>The items as a query of value, caption and (optionally) caption term.</summary>
        Public Property ListValues As String
            Get
                Return mListValues
            End Get
            Set(sql As String)
                mListValues = sql
                ListItems.Clear()
                If Page Is Nothing Then Return
                Dim rows = CType(Page, Exact.Web.UI.Page.Base).Environment.Connection.QueryUnsecure(sql, Nothing, Exact.Data.EDLQueryOptions.Rows)
                If rows Is Nothing Then Return
                For i = 0 To UBound(rows)
                    ListItems.Add(New ListItem(rows(i, 0), CStr(rows(i, 1)), If(UBound(rows, 2) > 1 AndAlso rows(i, 2) IsNot Nothing, CInt(rows(i, 2)), 0)))
                Next
            End Set
        End Property
    End Class

    Partial Public Class ListView
        Public Sub RowStartHeader()
            html.Append("<tr class=""Header"">")
        End Sub

        ''' <summary>A row that carries a key (data-key), as a picker's rows do.</summary>
        Public Sub RowStart(index As Integer, Optional attributes As String = "", Optional key As String = Nothing)
            html.Append("<tr data-key=""" & Enc(key) & """ " & attributes & ">")
        End Sub

        Public Sub RowCellSpace(Optional count As Integer = 1, Optional attributes As String = "")
            For i = 1 To count
                html.Append("<td " & attributes & "></td>")
            Next
        End Sub

        Public Sub RowCellTerm(termID As Integer, text As String, suffixID As Integer, suffix As String, Optional suffixID2 As Integer = 0, Optional suffix2 As String = Nothing)
            Dim t As New Exact.Core.Term(Nothing, "EN", "EN", False)
            html.Append("<td>" & Enc(t.ConstructTerm(termID, text, suffixID, suffix, suffixID2, suffix2)) & "</td>")
        End Sub
    End Class

    Partial Public Class ListViewCheckBoxColumn
        Public Sub RowCellCheck(checked As Boolean, id As String)
            CType(Parent, ListView).AppendCell("<td><input type=""checkbox"" name=""" & UniqueID & """ value=""" & Enc(id) & """" & If(checked, " checked", "") & "/></td>")
        End Sub
    End Class

    Partial Public Class BCDataSource
        ''' <summary>Errors that the page adds before the save; a save with errors is refused and shows them.</summary>
        Public ReadOnly Property Errors As New List(Of String)
    End Class

End Namespace
