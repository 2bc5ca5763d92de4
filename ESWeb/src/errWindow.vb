' Builds HTML script blocks as text and registers them on an ASP.NET page, either from script
' content the caller supplies or as an error display. errDebug writes a script that either opens a
' popup on showError.aspx with the message and number in the query string, or shows them in an
' alert with labels taken from the ResourceManager kept in Application("RM").
Option Strict On
Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Text
Imports System.Resources

Public Class errWindow
    ''2011/05/04 Add   Start
    ''Javascriptスクリプトをページに登録
    ''引数にスクリプトの内容を渡すと、スクリプトをページの<script>タグとしてセットしてくれます。
    Public Shared Sub innerScript(ByRef page As Page, ByVal scriptContent As String _
        , Optional ByVal scriptName As String = "JavaScript", Optional ByVal ScriptId As String = "showMsgClientScript", _
        Optional ByVal isDefer As Boolean = True, Optional ByVal scriptType As Integer = 0)
        '2011/05/04 Add   End

        Dim sb As New StringBuilder
        '2011/05/04 Modify Start JavaScriptで記述されたものと決めつけるのをやめる。
        If isDefer Then
            sb.Append("<script language=" & scriptName & " defer>" & vbCrLf)
        Else
            sb.Append("<script language=" & scriptName & ">" & vbCrLf)
        End If
        With sb
            .Append(scriptContent)
            .Append(vbCrLf & "<")
            .Append("/script>" & vbCrLf)
        End With
        Dim newScript As String = sb.ToString
        ' A scriptType of 0 registers the block as a client script block, and any other value
        ' registers it as a startup script, which ASP.NET emits near the end of the form. ScriptId
        ' is the registration key, so a second block with the same key on one page is not emitted.
        If scriptType = 0 Then
            page.RegisterClientScriptBlock(ScriptId, newScript)
        Else
            page.RegisterStartupScript(ScriptId, newScript)
        End If
        '2011/05/04 Modify End

    End Sub

    ''エラー情報をポップアップウィンドウに表示する
    Public Shared Sub errDebug(ByRef page As Page, ByVal errNumber As String, ByVal errmessage As String, Optional ByVal showType As Boolean = True)

        Dim rm As ResourceManager = CType(page.Application.Item("RM"), ResourceManager)

        Dim newScript As String
        Dim sb As New StringBuilder
        sb.Append("<script language=javascript>" & vbCrLf)
        errmessage = publicCls.instead(errmessage, 2)

        With sb
            If showType Then
                Dim sdir As String = page.TemplateSourceDirectory
                If sdir.Length > 1 Then
                    If Left(sdir, 1) <> "/" Then sdir &= "/"
                End If
                .Append("window.open(""")
                ' Pages whose directory path contains one of these folder names get a path one
                ' level up; for example /ESWeb/appFunc lowercases to contain /appfunc, so the
                ' popup opens ../main/showError.aspx, while any other page uses
                ' main/showError.aspx relative to itself.
                If InStr(sdir.ToLower, "/appfunc") > 0 Or InStr(sdir.ToLower, "/main") > 0 _
                Or InStr(sdir.ToLower, "/sa") > 0 Or InStr(sdir.ToLower, "/temp") > 0 _
                Or InStr(sdir.ToLower, "/requesturl") > 0 Or InStr(sdir.ToLower, "/sys") > 0 _
                Or InStr(sdir.ToLower, "/externallink") > 0 Or InStr(sdir.ToLower, "/agent") > 0 Then
                    .Append("../main/showError.aspx?errMessage=")
                Else
                    .Append("main/showError.aspx?errMessage=")
                End If
                ' The message is URL-encoded, but errNumber is appended as given.
                .Append(page.Server.UrlEncode(errmessage))
                .Append("&errNumber=")
                .Append(errNumber)
                .Append("""" & ",""errorPage"",""width=400,height=300,resizable=yes"");" & vbCrLf & "<")
            Else
                .Append("alert(""")

                .Append(rm.GetString("00066"))
                .Append(errNumber)
                .Append("\n")
                .Append(rm.GetString("00067"))
                ' CRLFs in the message become \n escapes so the alert string literal stays on one
                ' line.
                .Append(Replace(errmessage, vbCrLf, "\n"))
                .Append("\n"")" & vbCrLf & "<")
            End If

            .Append("/script>" & vbCrLf)
        End With
        newScript = sb.ToString
        If Not page.IsClientScriptBlockRegistered("errClientScript") Then
            page.RegisterStartupScript("errClientScript", newScript)
        End If
    End Sub

End Class
