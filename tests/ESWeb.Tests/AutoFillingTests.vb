Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' AutoFillingAgent through the README's example (AutoFillingAgent/example, built by
''' test.sh), run as its user runs it: Fill on a template for alice, over the stand-in's store. The
''' host's registry (AppPath, where Fill logs a failure) is a registry of Mono's own in a temporary
''' folder (MONO_REGISTRY_PATH).
''' </summary>
Public Class AutoFillingTests

    ''' <summary>Runs the example on template rtId; gives its output, and the log in log.</summary>
    Private Shared Function RunExample(ByVal rtId As String, ByRef log As String) As String
        Dim top As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."))
        Dim host As String = Path.Combine(Path.GetTempPath(), "afa-" & Guid.NewGuid().ToString("N"))
        ' The key AppPath opens, as Mono keeps it: a folder of the key's path in lower case.
        Dim src As String = File.ReadAllText(Path.Combine(top, "AutoFillingAgent/src/AutoFillingAgent.vb"))
        Dim name As String = Regex.Match(src, "OpenSubKey\(""([^""]*)""").Groups(1).Value.ToLower()
        Dim key As String = Path.Combine(host, "LocalMachine", String.Join("/", name.Split(New Char() {"\"c}, StringSplitOptions.RemoveEmptyEntries)))
        Directory.CreateDirectory(key)
        File.WriteAllText(Path.Combine(key, "values.xml"), "<values><value name=""AppPath"" type=""string"">" & host & "</value></values>")
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(top, "AutoFillingAgent/example/bin/Debug/net48/FillExample.exe") & """ " & rtId)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.EnvironmentVariables("MONO_REGISTRY_PATH") = host
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim p As Process = Process.Start(psi)
        Dim output As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Dim logFile As String = Path.Combine(host, "ESLog.txt")
        log = If(File.Exists(logFile), File.ReadAllText(logFile), "")
        Directory.Delete(host, True)
        Return output
    End Function

    <Fact>
    Public Sub FillSavesTheNewCaseWithTheFormulaComputedAndTheWhenNewRuleApplied()
        Dim log As String = Nothing
        Dim output As String = RunExample("5", log)
        Assert.StartsWith("Fill: True", output)
        Assert.Contains("field 2 = 1500", output)
        Assert.Contains("field 7 = 10", output)
        Assert.Contains("field 8 = 1650", output)
        Assert.Contains("field 5 = 2026-12-31", output)
        Assert.Contains("field 6 = High", output)
        Assert.Equal("", log)
    End Sub

    <Fact>
    Public Sub FillOfAnUnknownTemplateReturnsFalseAndLogsTheServersError()
        Dim log As String = Nothing
        Dim output As String = RunExample("99", log)
        Assert.Equal("Fill: False", output.Trim())
        Assert.Matches("\tAutoFillingAgent\t-1\t.*No template 99", log)
    End Sub
End Class
