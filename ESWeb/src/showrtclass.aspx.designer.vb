Option Strict Off
Option Explicit On

Partial Public Class ShowRtClass

	''' <summary>hidRtCls 控件。</summary>
	''' <remarks>
	''' 自动生成的字段。
	''' 若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
	''' </remarks>
	Protected WithEvents hidRtCls As System.Web.UI.WebControls.TextBox

	''' <summary>tvTreeView 控件。</summary>
	''' <remarks>
	''' 自动生成的字段。
	''' 若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
	''' </remarks>
	Protected WithEvents tvTreeView As Microsoft.Web.UI.WebControls.TreeView
End Class
