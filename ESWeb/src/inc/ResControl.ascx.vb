Imports System.Web.UI

Namespace inc

	''' <summary>
	''' Wraps one table element of the template XML; its type is read from attribute "s" and
	''' compared with the shared category numbers below.
	''' </summary>
	Public Class Table
		Private moTableNode As System.Xml.XmlElement
		Public Shared MAIN_TABLE As Int16 = 0
		Public Shared ROW_DEATIL_TABLE As Int16 = 1
		Public Shared COL_DEATIL_TABLE As Int16 = 2
		Public Shared CROSS_TABLE As Int16 = 3
		Public Sub New(ByVal tableNode As System.Xml.XmlElement)
			moTableNode = tableNode
		End Sub
		Public ReadOnly Property tableCategory() As Int16
			Get
				' CShort throws if "s" is missing or not numeric.
				Return CShort(moTableNode.GetAttribute("s"))
			End Get
		End Property
	End Class

	''' <summary>
	''' Wraps one field element whose parent node is its table element, and turns the field's
	''' attributes into sheet:row:column address strings.
	''' </summary>
	Public Class Field
		Public Shared PLAIN_FIELD As Int16 = 0
		Public Shared CROSS_TABLE_ROW As Int16 = 1
		Public Shared CROSS_TABLE_COLUMN As Int16 = 2
		Private moTableNode, moFieldNode As System.Xml.XmlElement
		Private moTable As Table
		Private msFieldId As String
		Private mlTId As Long
		Public Sub New(ByVal templateRoot As System.Xml.XmlElement, ByVal fieldId As String)
			Me.msFieldId = fieldId
			' Finds the first f element with attribute i equal to fieldId under ts/t; if none
			' matches, the next line fails on a null node.
			moFieldNode = templateRoot.SelectSingleNode("ts/t/f[@i='" & fieldId & "']")
			moTableNode = moFieldNode.ParentNode
			' The table id comes from the parent table's "i" attribute and is what coordinatesEx
			' compares tId against.
			mlTId = CLng(moTableNode.GetAttribute("i"))
		End Sub
		Public Sub New(ByVal fieldNode As System.Xml.XmlElement)
			moTableNode = fieldNode.ParentNode
			msFieldId = fieldNode.GetAttribute("i")
			moFieldNode = fieldNode
			mlTId = CLng(moTableNode.GetAttribute("i"))
		End Sub
		Private Function isNull(ByVal o As String) As Boolean
			Return o Is Nothing Or o.Length = 0
		End Function
		Public ReadOnly Property tabId() As Long
			Get
				Return mlTId
			End Get
		End Property
		Public ReadOnly Property parentTable() As Table
			Get
				' The Table wrapper is created on first access and reused after that.
				If moTable Is Nothing Then moTable = New Table(moTableNode)
				Return moTable
			End Get
		End Property
		Public ReadOnly Property tree() As String
			Get
				' GetAttribute yields an empty string for a missing attribute, so both missing and
				' empty values are returned as Nothing.
				If isNull(moFieldNode.GetAttribute("tree")) Then Return Nothing
				Return moFieldNode.GetAttribute("tree")
			End Get
		End Property
		Public ReadOnly Property tpara() As String
			Get
				If isNull(moFieldNode.GetAttribute("tpara")) Then Return Nothing
				Return moFieldNode.GetAttribute("tpara")
			End Get
		End Property
		'行列从零起始（考虑到尽量与客户端脚本一致）
		Public ReadOnly Property coordinates() As String
			Get
				' The sheet number is the table's "sh" minus one, while r1 and c1 are taken as
				' they are; for sh=2, r1=3, c1=4 the result is "1:3:4".
				Return CDbl(CType(moFieldNode.ParentNode, System.Xml.XmlElement).GetAttribute("sh")) - 1 & ":" & _
						moFieldNode.GetAttribute("r1") & ":" & moFieldNode.GetAttribute("c1")
			End Get
		End Property
		''' <summary>
		''' The tests run in order: a plain field in the main table first, then the row-expanding
		''' cases, then the column cases. A field that matches both a row and a column condition
		''' therefore gets the row form.
		''' </summary>
		Public ReadOnly Property coordinatesEx(Optional ByVal tId As Long = 0) As String
			Get
				If Me.fieldCategory = PLAIN_FIELD And Me.parentTable.tableCategory = Table.MAIN_TABLE Then
					Return coordinates
				End If
				If Me.fieldCategory = CROSS_TABLE_ROW Or Me.parentTable.tableCategory = Table.ROW_DEATIL_TABLE Then
					' Called with no tId or with this field's own table, the row becomes "n", as
					' in "1:n:4". For another table the full row span r1-r2 is given, as in
					' "1:3-7:4".
					If tId = 0 OrElse tId = mlTId Then
						Return _
							CDbl(CType(moFieldNode.ParentNode, System.Xml.XmlElement).GetAttribute("sh")) - 1 & ":n:" & _
							moFieldNode.GetAttribute("c1")
					Else
						Return _
							CDbl(CType(moFieldNode.ParentNode, System.Xml.XmlElement).GetAttribute("sh")) - 1 & ":" & _
							moFieldNode.GetAttribute("r1") & "-" & moFieldNode.GetAttribute("r2") & ":" & moFieldNode.GetAttribute("c1")
					End If
				End If
				If Me.fieldCategory = CROSS_TABLE_COLUMN Or Me.parentTable.tableCategory = Table.COL_DEATIL_TABLE Then
					' This is the column counterpart: "1:3:n" for the own table, and "1:3:4-6"
					' using c1-c2 otherwise.
					If tId = 0 OrElse tId = mlTId Then
						Return _
							CDbl(CType(moFieldNode.ParentNode, System.Xml.XmlElement).GetAttribute("sh")) _
							- 1 & ":" & moFieldNode.GetAttribute("r1") & ":n"
					Else
						Return _
							CDbl(CType(moFieldNode.ParentNode, System.Xml.XmlElement).GetAttribute("sh")) - 1 & ":" & moFieldNode.GetAttribute("r1") & ":" & _
							moFieldNode.GetAttribute("c1") & "-" & moFieldNode.GetAttribute("c2")
					End If
				End If
				Return coordinates
			End Get
		End Property
		Public ReadOnly Property fieldId() As String
			Get
				Return msFieldId
			End Get
		End Property
		Public ReadOnly Property fieldCategory() As Int16
			Get
				' The field type is the numeric "hm" attribute, compared with PLAIN_FIELD,
				' CROSS_TABLE_ROW and CROSS_TABLE_COLUMN.
				Return CShort(moFieldNode.GetAttribute("hm"))
			End Get
		End Property
	End Class

End Namespace
