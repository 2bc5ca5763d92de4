' Stand-in for the tree view of Microsoft's Internet Explorer web controls
' (Microsoft.Web.UI.WebControls): a server control that renders its nodes as nested lists. Each
' node is a link carrying its ID and Type (data-id, data-type) and the tree's Target frame, for the
' page's own script to act on, after a checkbox (value: the ID) where the node has one; a node's
' list item is classed expanded or collapsed. The nodes are kept in the view state; when the page
' handles SelectedIndexChange, a click on a node posts back and raises it with the node's index
' path ("0.2": Nodes(0).Nodes(2)).
Imports System.Web
Imports System.Web.UI

Namespace Microsoft.Web.UI.WebControls

    Partial Public Class TreeView
        Inherits System.Web.UI.WebControls.WebControl
        Implements IPostBackEventHandler
        Public SystemImagesPath As String = ""
        Public Target As String = ""
        Public ImageUrl As String = ""
        Public ExpandedImageUrl As String = ""
        Public SelectedNodeIndex As String = "0"
        Public ReadOnly Property Nodes As New TreeNodeCollection
        Public Event SelectedIndexChange(ByVal sender As Object, ByVal e As TreeViewSelectEventArgs)

        Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
            Get
                Return HtmlTextWriterTag.Div
            End Get
        End Property

        Protected Overrides Sub RenderContents(ByVal w As HtmlTextWriter)
            RenderNodes(w, Nodes, "")
        End Sub

        Protected Overrides Function SaveViewState() As Object
            Return New Pair(MyBase.SaveViewState(), New Pair(SelectedNodeIndex, New List(Of TreeNode)(Nodes)))
        End Function

        Protected Overrides Sub LoadViewState(ByVal state As Object)
            Dim p As Pair = CType(state, Pair)
            MyBase.LoadViewState(p.First)
            SelectedNodeIndex = CStr(CType(p.Second, Pair).First)
            Nodes.Clear()
            For Each n As TreeNode In CType(CType(p.Second, Pair).Second, List(Of TreeNode))
                Nodes.Add(n)
            Next
        End Sub

        Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            SelectedNodeIndex = eventArgument
            RaiseEvent SelectedIndexChange(Me, New TreeViewSelectEventArgs)
        End Sub

        ''' <summary>One list of nodes; a node with children shows its expanded image.</summary>
        Private Sub RenderNodes(ByVal w As HtmlTextWriter, ByVal list As TreeNodeCollection, ByVal path As String)
            If list.Count = 0 Then Return
            w.Write("<ul>")
            For i As Integer = 0 To list.Count - 1
                Dim n As TreeNode = list(i)
                Dim img As String = If(n.Nodes.Count > 0, If(n.ExpandedImageUrl, ExpandedImageUrl), If(n.ImageUrl, ImageUrl))
                w.Write("<li class=""" & If(n.Expanded, "expanded", "collapsed") & """>")
                If img <> "" Then w.Write("<img src=""" & HttpUtility.HtmlAttributeEncode(img) & """ alt="""" /> ")
                If n.CheckBox Then w.Write("<input type=""checkbox"" value=""" & HttpUtility.HtmlAttributeEncode(n.ID) & """ /> ")
                Dim href As String = ""
                If SelectedIndexChangeEvent IsNot Nothing Then href = " href=""" & HttpUtility.HtmlAttributeEncode(Page.ClientScript.GetPostBackClientHyperlink(Me, path & i)) & """"
                w.Write("<a data-id=""" & HttpUtility.HtmlAttributeEncode(n.ID) & """ data-type=""" & HttpUtility.HtmlAttributeEncode(n.Type) &
                        """ target=""" & HttpUtility.HtmlAttributeEncode(Target) & """" & href & ">" & HttpUtility.HtmlEncode(n.Text) & "</a>")
                RenderNodes(w, n.Nodes, path & i & ".")
                w.Write("</li>")
            Next
            w.Write("</ul>")
        End Sub
    End Class

    <Serializable>
    Partial Public Class TreeNode
        Public Text As String = ""
        Public ID As String = ""
        Public Type As String = ""
        Public ImageUrl As String
        Public ExpandedImageUrl As String
        Public CheckBox As Boolean
        Public Expanded As Boolean
        Public ReadOnly Property Nodes As New TreeNodeCollection
    End Class

    <Serializable>
    Public Class TreeNodeCollection
        Inherits System.Collections.ObjectModel.Collection(Of TreeNode)
    End Class

    Public Class TreeViewSelectEventArgs
        Inherits EventArgs
    End Class
End Namespace
