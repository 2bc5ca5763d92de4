Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Agent settings and the pickers of users, departments, jobs and template folders, over the
''' organisation of stubs/data/depts.xml: Head Office (1) with Sales (3: dave, gary) and Finance
''' (4: fiona), Partners (2); roles Manager (dave) and Clerk (gary, fiona).
''' </summary>
<Collection("site")>
Public Class PickTests

    Private Shared Function Tree(ByVal page As String) As String
        ' Takes the tree's markup up to the first </div> after its opening tag.
        Return Regex.Match(page, "<div id=""tvTreeView"".*?</div>", RegexOptions.Singleline).Value
    End Function

    Private Shared Function Options(ByVal page As String, ByVal list As String) As String
        ' The select's markup, found by its id, up to its closing tag.
        Dim sel As String = Regex.Match(page, "<select[^>]*id=""" & list & """.*?</select>", RegexOptions.Singleline).Value
        ' Joins the options as value:text, separated by commas, for example "20:Dave
        ' Miller,21:Fiona Green". An empty value gives a leading colon, and only options whose
        ' value attribute ends the tag are read.
        Return String.Join(",", Regex.Matches(sel, "<option[^>]*value=""([^""]*)"">([^<]*)<").Cast(Of Match)().Select(Function(m) m.Groups(1).Value & ":" & m.Groups(2).Value))
    End Function

    <Fact>
    Public Sub DeputyForTwoTemplatesIsKeptFoundAtLoginAndRevoked()
        Dim b As Browser = LogIn("dave", "dave123")
        ' The popup: Finance's people, Fiona ticked, saved back to the opener.
        Dim pop As String = b.Get("Agent/frmSelectUserS.aspx?aname=")
        ' The tree-node postback loads a department's people into the popup.
        pop = b.PostBack(pop, "Agent/frmSelectUserS.aspx?aname=", "__EVENTTARGET", "tvTreeView", "__EVENTARGUMENT", "0.1")
        ' The checkbox's full name is generated, so it is read from the page by its chk_sel
        ' ending.
        Dim chk As String = Regex.Match(pop, "name=""([^""]*chk_sel)""").Groups(1).Value
        pop = b.PostBack(pop, "Agent/frmSelectUserS.aspx?aname=", "__EVENTTARGET", chk, chk, "on")
        ' Save must resend the tick and the typed name.
        pop = b.PostBack(pop, "Agent/frmSelectUserS.aspx?aname=", chk, "on", "tb_name", "Fiona Green", "bt_Save", "Save")
        ' The saved choice goes to the opener as department name, user name, user id 21 and
        ' department id 4, and then triggers the opener's btnAddUser postback.
        Assert.Contains("opener.set_value('Finance','Fiona Green','21','4');opener.__doPostBack('btnAddUser','');", pop)
        ' A typed name that is no user is left out of every list.
        Assert.Contains("opener.set_value('Finance','Fiona Green','21','4')",
                        b.PostBack(pop, "Agent/frmSelectUserS.aspx?aname=", chk, "on", "tb_name", "Fiona Green,Nobody", "bt_Save", "Save"))

        ' Each postback below resends these fields, so every step sees Fiona in Finance; due picks
        ' the rdo_Yes option.
        Dim f() As String = {"tb_deptN", "Finance", "tb_agentN", "Fiona Green", "tb_agentId", "21", "tb_deptId", "4", "due", "rdo_Yes"}
        Dim page As String = b.Get("Agent/AgentSet.aspx")
        Dim begin As String = Regex.Match(page, "value=""([^""]*)"" name=""tb_beginDate""").Groups(1).Value
        ' The start date defaults to today.
        Assert.Equal(Today, CDate(begin))
        page = b.PostBack(page, "Agent/AgentSet.aspx", f.Concat({"__EVENTTARGET", "btnAddUser"}).ToArray())
        ' btnAddTmps attaches the templates named in tb_TmpsId to the row; after saving, they show
        ' as Sales Order and Expense Claim.
        page = b.PostBack(page, "Agent/AgentSet.aspx", f.Concat({"__EVENTTARGET", "btnAddTmps", "tb_TmpsId", "1|1,2"}).ToArray())
        ' The scope list's generated name is read from the page.
        Dim scope As String = Regex.Match(page, "name=""([^""]*cboSphere)""").Groups(1).Value
        page = b.PostBack(page, "Agent/AgentSet.aspx", f.Concat({"btn_save", "Save", scope, "Selected templates"}).ToArray())
        Assert.Contains("alert('Saved successfully.')", page)

        page = b.Get("Agent/AgentSet.aspx")
        Assert.Matches("(?s)Finance</span>.*Fiona Green</span>.*selected=""selected"" value=""Selected templates"".*Sales Order,Expense Claim</span>", page)
        ' Once saved, the start date is kept and shown disabled.
        Assert.Contains("value=""" & begin & """ name=""tb_beginDate"" disabled=""disabled""", page)

        Dim deputy As New Browser
        Dim loginPage As String = deputy.Get("main/login.aspx")
        deputy.PostBack(loginPage, "main/login.aspx", "txtUid", "fiona", "txtPwd", "fiona123", "chkWorkByReplacer", "on", "btnSubmit", "Login")
        ' Logged in as a deputy, fiona is offered to work for Dave Miller, user 20.
        Assert.Contains("<option value=""20"">Dave Miller</option>", deputy.Get("main/selectReplacer.aspx"))

        ' Revoke removes the setting, and the next page shows no agent.
        page = b.PostBack(page, "Agent/AgentSet.aspx", "tbn_revoke", "Revoke", "due", "rdo_Yes")
        Assert.Contains("alert('The agent settings were revoked.')", page)
        Assert.DoesNotContain("Fiona Green</span>", b.Get("Agent/AgentSet.aspx"))
        deputy.Get("main/selectReplacer.aspx")
        ' With no one left to work for, selectReplacer sends the deputy straight to the frameset.
        Assert.EndsWith("/main/frameset.aspx", deputy.LastUrl)
    End Sub

    <Fact>
    Public Sub DeputyRowIsDeletedWithItsSlotOfEveryList()
        Dim b As Browser = LogIn("dave", "dave123")
        ' Each comma list holds one slot per row, aligned by position. tb_Tmps has Sales Order in
        ' the first slot and an empty second slot.
        Dim f() As String = {"tb_deptN", "Finance,Sales", "tb_agentN", "Fiona Green,Gary Hall", "tb_agentId", "21,22", "tb_deptId", "4,3", "tb_Tmps", "Sales Order|", "due", "rdo_Yes"}
        Dim page As String = b.PostBack(b.Get("Agent/AgentSet.aspx"), "Agent/AgentSet.aspx", f.Concat({"__EVENTTARGET", "btnAddUser"}).ToArray())
        Assert.Matches("(?s)Fiona Green</span>.*Sales Order</span>.*Gary Hall</span>", page)
        ' The grid control posted here removes the first row, Fiona's, as the asserts show.
        page = b.PostBack(page, "Agent/AgentSet.aspx", f.Concat({"__EVENTTARGET", "dbGrid1$ctl01$ctl00"}).ToArray())
        Assert.DoesNotContain("Fiona Green", page)
        Assert.Contains("Gary Hall</span>", page)
        ' Fiona's slot is cut from every list, which leaves only Gary's id 22 and department 3.
        Assert.Contains("value=""22"" name=""tb_agentId""", page)
        Assert.Contains("value=""3"" name=""tb_deptId""", page)
    End Sub

    <Fact>
    Public Sub SelUser1PicksUsersOfTwoDepartmentsOrOfARole()
        Dim b As Browser = LogIn("dave", "dave123")
        ' uid and unm preselect Fiona, through the showUsersToList call checked below.
        Dim page As String = b.Get("Appfunc/selUser1.aspx?uid=21&unm=Fiona%20Green")
        ' Department nodes are valued T_ plus the id, with Sales and Finance listed under Head
        ' Office and before Partners.
        Assert.Matches("(?s)value=""T_1"".*Head Office.*value=""T_3"".*Sales.*value=""T_4"".*Finance.*value=""T_2"".*Partners", Tree(page))
        Assert.Contains("showUsersToList('Fiona Green','21');", page)
        ' Asking for departments 3 and 4 together lists the users of both: Dave and Gary from
        ' Sales and Fiona from Finance.
        Assert.Equal("20:Dave Miller,21:Fiona Green,22:Gary Hall", Options(b.Get("Appfunc/SelGrid.aspx?p=Dept&u=3,4"), "lstUsers"))

        ' cboDR posts back on change; Role rebuilds the tree with roles instead of departments.
        page = b.PostBack(page, "Appfunc/selUser1.aspx?uid=21&unm=Fiona%20Green", "__EVENTTARGET", "cboDR", "cboDR", "Role")
        Assert.Matches("(?s)^<div[^>]*>\s*<ul><li[^>]*><input type=""checkbox"" value=""T_1"" /> <a[^>]*>Manager</a></li><li[^>]*><input type=""checkbox"" value=""T_2"" /> <a[^>]*>Clerk</a></li></ul>", Tree(page))
        ' The department filter's values are paths such as Head Office/Sales; the first entry has
        ' an empty value.
        Assert.Equal(":-- Select a department --,Head Office/Sales:Sales,Head Office/Finance:Finance", Options(page, "cboDept"))
        ' With m empty, every Clerk is listed; a department path in m narrows the list to that
        ' department's clerks.
        Assert.Equal("21:Fiona Green,22:Gary Hall", Options(b.Get("Appfunc/SelGrid.aspx?p=Role&u=2&m="), "lstUsers"))
        Assert.Equal("21:Fiona Green", Options(b.Get("Appfunc/SelGrid.aspx?p=Role&u=2&m=Head%20Office/Finance"), "lstUsers"))
    End Sub

    <Fact>
    Public Sub SelUser1LimitsDepartmentsByJobAndScopeAndCanLeaveTheUserOut()
        Dim b As Browser = LogIn("dave", "dave123")
        Dim page As String = b.Get("Appfunc/selUser1.aspx?m=3&n=0&k=0")
        ' With these parameters, Sales is left out of the tree while Head Office and Finance stay.
        Assert.Matches("(?s)Head Office.*Finance", Tree(page))
        Assert.DoesNotContain("Sales", Tree(page))
        page = b.Get("Appfunc/selUser1.aspx?n=2&k=0")
        Assert.DoesNotContain("Finance", Tree(page))
        ' Sales now lists only Gary: the logged-in Dave Miller, who the previous test saw listed,
        ' is left out.
        Assert.Equal("22:Gary Hall", Options(b.Get("Appfunc/SelGrid.aspx?p=Dept&u=3"), "lstUsers"))
    End Sub

    <Fact>
    Public Sub SelUser1WithoutASessionShowsTheLostSessionMessage()
        ' With no session, the error page is reached with the lost-session message.
        Assert.Contains("showError.aspx?errMessage=Your+session+has+expired.+Please+log+in+again.&errNumber=3859", New Browser().Get("Appfunc/selUser1.aspx"))
    End Sub

    <Fact>
    Public Sub DepartmentsArePickedWithTheirJobs()
        Dim b As Browser = LogIn("admin", "admin123")
        Dim page As String = b.Get("sys/showdeptrjobs.aspx?sSeledDepartsID=3,4&sSeledRjobs=1&sDepType=job")
        Assert.Matches("(?s)value=""1"".*Head Office.*value=""3"".*Sales.*value=""4"".*Finance", Tree(page))
        ' The departments given in sSeledDepartsID come back ticked through setcheck.
        Assert.Contains("setcheck('root','3,4');", page)
        ' The job list passed in sSeledRjobs is kept in the hidden field.
        Assert.Contains("value=""1"" />", Regex.Match(page, "<input[^>]*hidSendDRjobs[^>]*>").Value)
        ' A leading comma in sSelDepID is accepted. The answer lists the jobs and roles of both
        ' departments, with isOk true.
        Assert.Equal("{""sDJobs"":[""Accountant:3:2"",""Sales clerk:2:2"",""Sales manager:1:1""],""isOk"":true,""sDRoles"":[""Clerk:2"",""Manager:1""],""sSelDepType"":""job""}",
                     b.Get("sys/getDepartRjobs.aspx?sSelDepID=,3,4&sSelDepType=job"))
        ' Department 4 alone yields just its own job.
        Assert.Contains("""sDJobs"":[""Accountant:3:2""]", b.Get("sys/getDepartRjobs.aspx?sSelDepID=4&sSelDepType=job"))
        ' Without a session, the answer is isOk false.
        Assert.Contains("""isOk"":false", New Browser().Get("sys/getDepartRjobs.aspx?sSelDepID=4&sSelDepType=job"))
    End Sub

    <Fact>
    Public Sub TemplateFoldersArePickedWithTheOneGivenTicked()
        Dim b As Browser = LogIn("admin", "admin123")
        Dim page As String = b.Get("sys/showrtclass.aspx?sRtClass=Finance,Claims")
        ' Folder nodes are valued by their full comma-joined path, so Claims under Finance is
        ' "Finance,Claims".
        Assert.Matches("(?s)value=""Finance"".*value=""Finance,Budgets"".*>Budgets<.*value=""Finance,Claims"".*>Claims<.*value=""Human Resources"".*value=""Sales""", Tree(page))
        ' The folder given in sRtClass is ticked as the single choice.
        Assert.Contains("setTreeNodeSingleChked('tvTreeView','root','Finance,Claims',true);", page)
    End Sub
End Class
