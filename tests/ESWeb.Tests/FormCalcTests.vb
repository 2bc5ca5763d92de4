Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The form page's server calls after an edit, on a new case of "Purchase request" (template 5):
''' Appfunc/common.aspx keeps the typed cells, RequestUrl/requestCal.aspx recalculates (C5 of sheet 0
''' is (C3)*(100+C4)/100, red over 1000; C7 of sheet 1 the sum of the lines' quantities C2:C6) and
''' runs the Amount's own rule (Priority C7: High over 1000); RequestUrl/applyRules.aspx applies the
''' rules of stubs/data/rules.xml (1: the tax rate C4 from the input variable Rate; 2: Priority's options).
''' </summary>
<Collection("site")>
Public Class FormCalcTests

    ''' <summary>A browser of alice's with a new case open, and the book's key (hidCssFile).</summary>
    Friend Shared Function OpenNewCase(ByRef key As String) As Browser
        Dim b As Browser = LogIn("alice")
        Dim page As String = b.Get("Appfunc/main.aspx?repref=5&isReadOnly=0")
        key = Regex.Match(page, "id=""hidCssFile"" type=""hidden"" value=""([^""]*)""").Groups(1).Value
        Return b
    End Function

    Friend Shared Function Post(ByVal b As Browser, ByVal url As String, ByVal ParamArray fields() As String) As String
        Dim data As New Dictionary(Of String, String)
        For i As Integer = 0 To fields.Length - 2 Step 2
            data(fields(i)) = fields(i + 1)
        Next
        Return b.Post(url, data)
    End Function

    ''' <summary>requestCal's answer for an edit of cell r, c of sheet t, its JSON unescaped.</summary>
    Private Shared Function Edit(ByVal b As Browser, ByVal key As String, ByVal t As Integer, ByVal r As Integer, ByVal c As Integer, ByVal v As String) As String
        Return Post(b, "RequestUrl/requestCal.aspx?k=" & key, "data", "[{""t"":" & t & ",""r"":" & r & ",""c"":" & c & ",""v"":""" & v & """}]",
                    "t", CStr(t), "r", CStr(r), "c", CStr(c), "auto", "9").Replace("\""", """")
    End Function

    <Fact>
    Public Sub FlushedCellsAreKeptInTheServersBook()
        Dim key As String = Nothing
        Dim b As Browser = OpenNewCase(key)
        Assert.Equal("{""isOk"":true}", Post(b, "Appfunc/common.aspx?k=" & key, "opType", "flush", "data", "[{""t"":0,""r"":3,""c"":3,""v"":""2000""}]"))
        Dim answer As String = Post(b, "RequestUrl/requestCal.aspx?k=" & key, "data", "[]", "t", "0", "r", "4", "c", "3", "auto", "1").Replace("\""", """")
        Assert.Contains("""txt"":""2,400.00""", answer)
        Assert.Contains("""errNum"":""71""", Post(b, "Appfunc/common.aspx?k=nobook", "opType", "flush", "data", "[]"))
    End Sub

    <Fact>
    Public Sub AnEditRecalculatesTheFormulasAndTheirFormats()
        Dim key As String = Nothing
        Dim b As Browser = OpenNewCase(key)
        Dim answer As String = Edit(b, key, 0, 3, 3, "1200")
        Assert.Matches("\{(?=[^}]*""r"":""5"")(?=[^}]*""txt"":""1,440.00"")[^}]*\}", answer)
        Assert.Matches("\{(?=[^}]*""r"":""5"")(?=[^}]*""xl"":""xlOver"")[^}]*\}", answer)
        answer = Edit(b, key, 0, 3, 3, "many")
        Assert.Contains("""txt"":""0.00""", answer)
        Assert.Contains("""xl"":""xlTotal""", answer)
        Edit(b, key, 1, 2, 3, "4")
        Assert.Contains("""txt"":""6.5""", Edit(b, key, 1, 4, 3, "2.5"))
        Assert.Contains("""errNum"":""64""", Edit(b, "nobook", 0, 3, 3, "1"))
    End Sub

    <Fact>
    Public Sub AnEditRunsTheCellsOwnRule()
        Dim key As String = Nothing
        Dim b As Browser = OpenNewCase(key)
        Dim answer As String = Post(b, "RequestUrl/requestCal.aspx?k=" & key, "data", "[{""t"":0,""r"":3,""c"":3,""v"":""1200""}]",
                                    "useBy", "cal", "t", "0", "r", "3", "c", "3", "auto", "3").Replace("\""", """")
        Assert.Matches("\{(?=[^}]*""r"":""7"")(?=[^}]*""txt"":""High"")[^}]*\}", answer)
    End Sub

    <Fact>
    Public Sub AppliedRulesSetAFieldFromAnInputVariableAndGiveOptions()
        Dim key As String = Nothing
        Dim b As Browser = OpenNewCase(key)
        Assert.Contains("data-name='Rate'", b.Get("Appfunc/InputVar.aspx?k=" & key & "&sSelRules=1,2"))
        Dim answer As String = Post(b, "RequestUrl/applyRules.aspx?k=" & key, "data", "[{""t"":0,""r"":3,""c"":3,""v"":""1000""}]",
                                    "useBy", "rules", "t", "Grid0", "r", "0", "c", "0", "rules", "1", "input", "1,Rate,5")
        Assert.Matches("\{(?=[^}]*""r"":""4"")(?=[^}]*""txt"":""5"")[^}]*\}", answer)
        Assert.Matches("\{(?=[^}]*""r"":""5"")(?=[^}]*""txt"":""1,050.00"")[^}]*\}", answer)
        answer = Post(b, "RequestUrl/applyRules.aspx?k=" & key, "data", "[]", "useBy", "rules", "t", "Grid0", "r", "0", "c", "0", "rules", "2", "input", "")
        Assert.Contains("""ops"":{""supplier"":[],""priority"":[""Low"",""Normal"",""High"",""Urgent""]}", answer)
        answer = Post(b, "RequestUrl/applyRules.aspx?k=" & key, "data", "[]", "useBy", "rules", "t", "Grid0", "r", "0", "c", "0", "rules", "9", "input", "")
        Assert.Contains("""errMsg"":""No rule 9""", answer)
    End Sub
End Class
