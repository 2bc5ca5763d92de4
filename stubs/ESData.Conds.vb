' Stand-in for the application server's ESData library, its query conditions: the <conds> XML
' that the condition pages write (dataCond: <cond tabName id op v1 v2 baseType fldName …/>, viewCond:
' <cond fldName op v1 v2 baseType/>), applied to the saved rows of a table (Store.vb, tabledata:
' a field's value is the column F<field id>); the field types; a table's fields.
Imports System.Data
Imports System.Text.RegularExpressions

Namespace ESData

    ''' <summary>The base types of a field that the condition pages tell apart; others are text.</summary>
    Public Enum ESDataType
        esTypeInteger = 1
        esTypeDateTime = 3
    End Enum

    ''' <summary>One field of a table.</summary>
    Public Class ESField
        Public fldId As Integer
        Public fldName As String = ""
        Public [alias] As String = ""
        Public BaseType As Integer
        Public isIndex As Boolean

        Friend Sub New(ByVal r As DataRow)
            fldId = CInt(Num(r, "id"))
            fldName = Txt(r, "name")
            [alias] = Txt(r, "alias")
            BaseType = CInt(Num(r, "baseType"))
            isIndex = Flag(r, "isIndex")
        End Sub
    End Class

    ''' <summary>The fields of a table, counted from 1.</summary>
    Public Class ESFields
        Private ReadOnly mItems As New List(Of ESField)

        Friend Sub New(ByVal tableId As Integer)
            For Each r As DataRow In Find("fields", "tableId", tableId).OrderBy(Function(f) Num(f, "id"))
                mItems.Add(New ESField(r))
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As ESField
            Get
                Return mItems(index - 1)
            End Get
        End Property
    End Class

    Partial Public Class ESTable
        Public style As Integer

        Public ReadOnly Property Fields As ESFields
            Get
                Return New ESFields(Id)
            End Get
        End Property

        ''' <summary>
        ''' The table's rows that pass the conditions (a &lt;conds&gt; XML, or "" for all). A condition
        ''' on a field of another table of the template keeps the rows of the cases that have a row
        ''' passing it there. Nothing, with the error set, when the conditions are no such XML.
        ''' </summary>
        Friend Function Filtered(ByVal conds As String) As DataRow()
            Dim rows() As DataRow = Data("")
            If conds Is Nothing OrElse conds.Trim() = "" Then Return rows
            Dim doc As New Xml.XmlDocument
            Try
                doc.LoadXml(conds)
            Catch ex As Xml.XmlException
                Fail(-47, "The condition is wrong: " & ex.Message)
                Return Nothing
            End Try
            For Each c As Xml.XmlElement In doc.DocumentElement.SelectNodes("cond")
                Dim f As DataRow
                If c.HasAttribute("id") Then
                    f = FindOne("fields", "id", c.GetAttribute("id"))
                Else
                    f = Find("fields", "tableId", Id).FirstOrDefault(Function(x) Txt(x, "name") = c.GetAttribute("fldName"))
                End If
                If f Is Nothing Then
                    Fail(-48, "No field " & c.GetAttribute("fldName") & c.GetAttribute("id"))
                    Return Nothing
                End If
                Dim col As String = "F" & Txt(f, "id")
                Dim cond As Xml.XmlElement = c
                Dim baseType As Integer = CInt(Num(f, "baseType"))
                If Txt(f, "tableId") = CStr(Id) Then
                    rows = rows.Where(Function(r) Passes(Txt(r, col), cond, baseType)).ToArray()
                Else
                    Dim cases As New HashSet(Of String)(Find("tabledata", "tableId", Txt(f, "tableId")).Where(
                        Function(r) Passes(Txt(r, col), cond, baseType)).Select(Function(r) Txt(r, "rcId")))
                    rows = rows.Where(Function(r) cases.Contains(Txt(r, "rcId"))).ToArray()
                End If
            Next
            Return rows
        End Function

        ''' <summary>
        ''' Whether a value passes a condition (op: = &lt;&gt; &gt; &gt;= &lt; &lt;= between like notnull
        ''' isnull), compared as a number (base type 1), a date (3) or text, ignoring case. like (or
        ''' Contains, popupList's) takes % and _ as wildcards; a text without % matches where it is contained.
        ''' </summary>
        Private Shared Function Passes(ByVal value As String, ByVal c As Xml.XmlElement, ByVal baseType As Integer) As Boolean
            Dim op As String = c.GetAttribute("op"), v1 As String = c.GetAttribute("v1")
            Select Case op
                Case "isnull"
                    Return value = ""
                Case "notnull"
                    Return value <> ""
                Case "like", "Contains"
                    If Not v1.Contains("%") Then v1 = "%" & v1 & "%"
                    Return Regex.IsMatch(value, "^" & Regex.Escape(v1).Replace("%", ".*").Replace("_", ".") & "$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            End Select
            Dim cmp As Integer? = Compare(value, v1, baseType)
            If Not cmp.HasValue Then Return False
            Select Case op
                Case "="
                    Return cmp = 0
                Case "<>"
                    Return cmp <> 0
                Case ">"
                    Return cmp > 0
                Case ">="
                    Return cmp >= 0
                Case "<"
                    Return cmp < 0
                Case "<="
                    Return cmp <= 0
                Case "between"
                    Dim cmp2 As Integer? = Compare(value, c.GetAttribute("v2"), baseType)
                    Return cmp >= 0 AndAlso cmp2.HasValue AndAlso cmp2 <= 0
            End Select
            Return False
        End Function

        ''' <summary>value against v by the base type; Nothing when either is empty or not of the type.</summary>
        Private Shared Function Compare(ByVal value As String, ByVal v As String, ByVal baseType As Integer) As Integer?
            If value = "" OrElse v = "" Then Return Nothing
            Select Case baseType
                Case ESDataType.esTypeInteger
                    If Not IsNumeric(value) OrElse Not IsNumeric(v) Then Return Nothing
                    Return CDbl(value).CompareTo(CDbl(v))
                Case ESDataType.esTypeDateTime
                    If Not IsDate(value) OrElse Not IsDate(v) Then Return Nothing
                    Return CDate(value).CompareTo(CDate(v))
            End Select
            Return String.Compare(value, v, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class
End Namespace
