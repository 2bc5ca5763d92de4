' Stand-in for the tree view of Microsoft's Internet Explorer web controls
' (Microsoft.Web.UI.WebControls): a server control that renders its nodes as nested lists. Each
' node is a link carrying its ID and Type (data-id, data-type) and the tree's Target frame, for the
' page's own script to act on.
Imports System.Web
Imports System.Web.UI

Namespace Microsoft.Web.UI.WebControls

    Partial Public Class TreeView
        Inherits System.Web.UI.WebControls.WebControl
        Public SystemImagesPath As String = ""
        Public Target As String = ""
        Public ImageUrl As String = ""
        Public ExpandedImageUrl As String = ""
        Public ReadOnly Property Nodes As New TreeNodeCollection

        Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
            Get
                Return HtmlTextWriterTag.Div
            End Get
        End Property

        Protected Overrides Sub RenderContents(ByVal w As HtmlTextWriter)
            RenderNodes(w, Nodes)
        End Sub

        ''' <summary>One list of nodes; a node with children shows its expanded image.</summary>
        Private Sub RenderNodes(ByVal w As HtmlTextWriter, ByVal list As TreeNodeCollection)
            If list.Count = 0 Then Return
            w.Write("<ul>")
            For Each n As TreeNode In list
                Dim img As String = If(n.Nodes.Count > 0, If(n.ExpandedImageUrl, ExpandedImageUrl), If(n.ImageUrl, ImageUrl))
                w.Write("<li>")
                If img <> "" Then w.Write("<img src=""" & HttpUtility.HtmlAttributeEncode(img) & """ alt="""" /> ")
                w.Write("<a data-id=""" & HttpUtility.HtmlAttributeEncode(n.ID) & """ data-type=""" & HttpUtility.HtmlAttributeEncode(n.Type) &
                        """ target=""" & HttpUtility.HtmlAttributeEncode(Target) & """>" & HttpUtility.HtmlEncode(n.Text) & "</a>")
                RenderNodes(w, n.Nodes)
                w.Write("</li>")
            Next
            w.Write("</ul>")
        End Sub
    End Class

    Partial Public Class TreeNode
        Public Text As String = ""
        Public ID As String = ""
        Public Type As String = ""
        Public ImageUrl As String
        Public ExpandedImageUrl As String
        Public ReadOnly Property Nodes As New TreeNodeCollection
    End Class

    Public Class TreeNodeCollection
        Inherits System.Collections.ObjectModel.Collection(Of TreeNode)
    End Class
End Namespace
