' Replacement of the maker's JSON list control: headings, actions, options and rows for the pages' list script.
Imports System.Web.Script.Serialization

Namespace CylaTia.Web.UI.WebControls
    ''' <summary>A column of the list: its title, the row field it shows, and how the page script draws it.</summary>
    Public Class JSON_Heading
        Public Title As String
        Public Field As String
        Public Width As String
        Public Type As String
        Public Renderer As String
        Public CssClass As String

        Public Sub New(ByVal sTitle As String, ByVal sField As String, ByVal sWidth As String, ByVal sType As String, ByVal sRenderer As String, ByVal sCssClass As String)
            Title = sTitle
            Field = sField
            Width = sWidth
            Type = sType
            Renderer = sRenderer
            CssClass = sCssClass
        End Sub

        Friend Function ToDictionary() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {{"title", Title}, {"field", Field}, {"width", Width}, {"type", Type}, {"renderer", Renderer}, {"css", CssClass}}
        End Function
    End Class

    ''' <summary>An action on a row: its label, its id and the page script function that runs it.</summary>
    Public Class JSON_Action
        Public Label As String
        Public Id As String
        Public Handler As String

        Public Sub New(ByVal sLabel As String, ByVal sId As String, ByVal sHandler As String)
            Label = sLabel
            Id = sId
            Handler = sHandler
        End Sub

        Friend Function ToDictionary() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {{"label", Label}, {"id", Id}, {"handler", Handler}}
        End Function
    End Class

    ''' <summary>
    ''' A list for the page script: GetJSONList gives the whole definition (id, handlers, headings,
    ''' actions, options, rows), GetJSONData the rows (and actions) that a list command answers.
    ''' </summary>
    Public Class JSON_List
        Public Id As String = ""
        Public dtData As DataTable

        Private sActionsHandler As String
        Private sShell As String
        Private sContainer As String
        Private oHeadings As New List(Of Object)
        Private oActions As New List(Of Object)
        Private oOptions As New Dictionary(Of String, Object)

        Public Sub New(ByVal sId As String, ByVal sActionsHandler As String, ByVal sShell As String, ByVal sContainer As String, ByVal sReserved As String)
            Id = sId
            Me.sActionsHandler = sActionsHandler
            Me.sShell = sShell
            Me.sContainer = sContainer
        End Sub

        Public Sub AddHeading(ByVal oHeading As JSON_Heading)
            oHeadings.Add(oHeading.ToDictionary())
        End Sub

        Public Sub AddAction(ByVal oAction As JSON_Action)
            oActions.Add(oAction.ToDictionary())
        End Sub

        ''' <summary>bString: the value is a string (a page script function's name, for example); otherwise a JSON value as written.</summary>
        Public Sub SetOption(ByVal sName As String, ByVal sValue As String, ByVal bString As Boolean)
            If bString Then
                oOptions(sName) = sValue
            Else
                oOptions(sName) = New JavaScriptSerializer().DeserializeObject(sValue)
            End If
        End Sub

        Public Function GetJSONList() As String
            Dim oList As New Dictionary(Of String, Object) From {{"id", Id}, {"actionsHandler", sActionsHandler}, {"shell", sShell}, {"container", sContainer}, {"headings", oHeadings}, {"actions", oActions}, {"options", oOptions}, {"rows", GetRows(dtData)}}
            Return New JavaScriptSerializer().Serialize(oList)
        End Function

        ''' <summary>{"rows": [...]}, with the list's "actions" when bIncludeActions.</summary>
        Public Function GetJSONData(ByVal bIncludeActions As Boolean) As String
            Dim oData As New Dictionary(Of String, Object) From {{"rows", GetRows(dtData)}}
            If bIncludeActions Then oData("actions") = oActions
            Return New JavaScriptSerializer().Serialize(oData)
        End Function

        ''' <summary>The rows of a table as a JSON array of objects, one member per column.</summary>
        Public Shared Function GetJson(ByVal oTable As DataTable, ByVal oReserved1 As Object, ByVal oReserved2 As Object) As String
            Return New JavaScriptSerializer().Serialize(GetRows(oTable))
        End Function

        Private Shared Function GetRows(ByVal oTable As DataTable) As List(Of Object)
            Dim oRows As New List(Of Object)
            If oTable Is Nothing Then Return oRows
            For Each oRow As DataRow In oTable.Rows
                Dim oValues As New Dictionary(Of String, Object)
                For Each oColumn As DataColumn In oTable.Columns
                    oValues(oColumn.ColumnName) = If(IsDBNull(oRow(oColumn)), Nothing, oRow(oColumn))
                Next
                oRows.Add(oValues)
            Next
            Return oRows
        End Function
    End Class
End Namespace
