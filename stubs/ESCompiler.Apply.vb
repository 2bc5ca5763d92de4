' Stand-in for the application server's rule engine (ESSvr.ESMgr.AppRules1 runs it): a rule of the
' store (table rules) sets one field of the form page's record XML (column field, a field id) to
' the value of its expression (column expr: numbers, "text", the record's fields F<id>, the rule's
' input variables [name], worked out by ESCalculator.Calculator), or gives that field's drop-down
' list the options of its column options (a comma list).
Imports System.Data
Imports System.Text.RegularExpressions
Imports System.Xml

Namespace ESCompiler

    Friend Module RuleEngine

        ''' <summary>
        ''' Applies rule r to the record rc of template tp, with the input variables inputs
        ''' (allInputVars/InputVars[@id]/InputVar[@name, @bt]). The field it set is added to fldLst,
        ''' the field it gave options to opsFlds.
        ''' </summary>
        Friend Sub Apply(ByVal r As DataRow, ByVal tp As XmlDocument, ByVal rc As XmlDocument, ByVal inputs As XmlDocument, ByRef fldLst As String, ByRef opsFlds As String)
            Dim fldId As String = Txt(r, "field")
            Dim f As XmlElement = tp.SelectSingleNode("//ts/t/f[@i='" & fldId & "']")
            If f Is Nothing Then Return
            If Txt(r, "options") <> "" Then
                Dim ops As XmlElement = rc.DocumentElement.SelectSingleNode("ops[@sn='" & f.GetAttribute("sn") & "']")
                If ops Is Nothing Then
                    ops = rc.DocumentElement.AppendChild(rc.CreateElement("ops"))
                    ops.SetAttribute("sn", f.GetAttribute("sn"))
                End If
                ops.IsEmpty = True
                For Each o As String In Split(Txt(r, "options"), ",")
                    ops.AppendChild(rc.CreateElement("op")).InnerText = o.Trim()
                Next
                AddTo(opsFlds, fldId)
            End If
            If Txt(r, "expr") = "" Then Return
            Dim tId As String = CType(f.ParentNode, XmlElement).GetAttribute("i")
            Dim d As XmlElement = rc.DocumentElement.SelectSingleNode("d")
            If d Is Nothing Then d = rc.DocumentElement.AppendChild(rc.CreateElement("d"))
            Dim t As XmlElement = d.SelectSingleNode("t[@i='" & tId & "']")
            If t Is Nothing Then
                t = d.AppendChild(rc.CreateElement("t"))
                t.SetAttribute("i", tId)
            End If
            If t.SelectSingleNode("r") Is Nothing Then CType(t.AppendChild(rc.CreateElement("r")), XmlElement).SetAttribute("n", "1")
            Dim vars As XmlElement = inputs.SelectSingleNode("//InputVars[@id='" & Txt(r, "id") & "']")
            For Each row As XmlElement In t.SelectNodes("r")
                Dim expr As String = Regex.Replace(Txt(r, "expr"), "\bF(\d+)\b", Function(m) FieldValue(tp, rc, row, m.Groups(1).Value))
                expr = Regex.Replace(expr, "\[(\w+)\]", Function(m) VarValue(vars, m.Groups(1).Value))
                Dim v As String = New ESCalculator.Calculator().Calculate(expr, CInt(Val(f.GetAttribute("bt"))), False)
                If v.Length > 1 AndAlso v.StartsWith("""") AndAlso v.EndsWith("""") Then v = v.Substring(1, v.Length - 2)
                Dim x As XmlElement = row.SelectSingleNode("f[@i='" & fldId & "']")
                If x Is Nothing Then
                    x = row.AppendChild(rc.CreateElement("f"))
                    x.SetAttribute("i", fldId)
                    x.SetAttribute("bt", f.GetAttribute("bt"))
                End If
                ' The record keeps the field's style, styles -1 and -3 as 0.
                If Not x.HasAttribute("s") Then x.SetAttribute("s", CStr(IIf(Val(f.GetAttribute("s")) < 0, 0, Val(f.GetAttribute("s")))))
                x.SetAttribute("v", v)
            Next
            AddTo(fldLst, fldId)
        End Sub

        Private Sub AddTo(ByRef list As String, ByVal id As String)
            If ("," & list & ",").Contains("," & id & ",") Then Return
            list = CStr(IIf(list = "", id, list & "," & id))
        End Sub

        ''' <summary>A value as a formula literal: a number as it is (text as 0) where bt is 1, else quoted text.</summary>
        Private Function Literal(ByVal v As String, ByVal bt As String) As String
            If bt = "1" Then Return "(" & CStr(IIf(IsNumeric(v), v, "0")) & ")"
            Return """" & v.Replace("""", """""") & """"
        End Function

        ''' <summary>Field id's value in the same row of the record, else in its first row holding it.</summary>
        Private Function FieldValue(ByVal tp As XmlDocument, ByVal rc As XmlDocument, ByVal row As XmlElement, ByVal id As String) As String
            Dim x As XmlElement = row.SelectSingleNode("f[@i='" & id & "']")
            If x Is Nothing Then x = rc.SelectSingleNode("//d/t/r/f[@i='" & id & "']")
            Dim f As XmlElement = tp.SelectSingleNode("//ts/t/f[@i='" & id & "']")
            Return Literal(If(x Is Nothing, "", x.GetAttribute("v")), If(f Is Nothing, "", f.GetAttribute("bt")))
        End Function

        Private Function VarValue(ByVal vars As XmlElement, ByVal name As String) As String
            Dim x As XmlElement = If(vars Is Nothing, Nothing, vars.SelectSingleNode("InputVar[@name='" & name & "']"))
            If x Is Nothing Then Return """"""
            Return Literal(x.InnerText, x.GetAttribute("bt"))
        End Function
    End Module
End Namespace
