Option Strict Off
Option Explicit On

Partial Public Class ShowDeptRjobs

	''' <summary>hidMoreSeledDepsID 控件。</summary>
	''' <remarks>
	''' 自动生成的字段。
	''' 若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
	''' </remarks>
	Protected WithEvents hidMoreSeledDepsID As System.Web.UI.HtmlControls.HtmlInputHidden

	''' <summary>tvTreeView 控件。</summary>
	''' <remarks>
	''' 自动生成的字段。
	''' 若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
	''' </remarks>
	Protected WithEvents tvTreeView As Microsoft.Web.UI.WebControls.TreeView

	''' <summary>hidSelDepType 控件。</summary>
	''' <remarks>
	''' 自动生成的字段。
	''' 若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
	''' </remarks>
	Protected WithEvents hidSelDepType As System.Web.UI.HtmlControls.HtmlInputHidden

	''' <summary>hidSendDRjobs 控件。</summary>
	''' <remarks>
	''' 自动生成的字段。
	''' 若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
	''' </remarks>
	Protected WithEvents hidSendDRjobs As System.Web.UI.HtmlControls.HtmlInputHidden
End Class
