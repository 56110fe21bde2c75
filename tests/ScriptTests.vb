Imports Xunit

Public Class ScriptTests

    <Fact>
    Public Sub RunsScriptFromControlFile()
        ' CDATA keeps the C# source out of XML parsing. With no session, the result appears only
        ' in the host's own log.
        Dim control As String = Host.WriteFile("control.xml", "<script language=""CSharp""><![CDATA[" & Host.CSharpScript("return 6 * 7;") & "]]></script>")
        Dim run As Host.Run = Host.Start("/action=runscript /control=" & control)
        Assert.Equal(0, run.ExitCode)
        Assert.Contains("Script result: 42", run.Log)
    End Sub

    <Fact>
    Public Sub RunsStoredScriptFromSessionAndLogsResult()
        ' JobSession reads jobID and stepNumber from the session root, and GetObject finds the
        ' script by its oid S1.
        Dim session As String = Host.WriteFile("session.xml", "<session jobID=""J1"" stepNumber=""2""><script oid=""S1"" description=""Sum"" language=""CSharp"">" & Host.CSharpScript("return 6 * 7;") & "</script></session>")
        Dim run As Host.Run = Host.Start("/action=runscript /session=" & session & " /id=S1 /logresult")
        Assert.Equal(0, run.ExitCode)
        Assert.Contains("Failed to get session from ROT", run.Log)
        Assert.Contains("Job ID: J1", run.Log)
        Assert.Contains("Step Number: 2", run.Log)
        ' Report joins its parts with tabs, so a LogMessage line ends with "100975", a tab and the
        ' message. The check matches the message code and the text together.
        Assert.Contains("100975" & vbTab & "Result from script: ""42""", Host.JobLog(session))
    End Sub

    <Fact>
    Public Sub RunsExternalScriptFile()
        Dim script As String = Host.WriteFile("script.cs", Host.CSharpScript("return ""external"";"))
        ' A plain script file carries no language, so /language has to be given with /file.
        Dim run As Host.Run = Host.Start("/action=runscript /file=" & script & " /language=CSharp")
        Assert.Equal(0, run.ExitCode)
        Assert.Contains("Script result: external", run.Log)
    End Sub

    ''' <summary>A control file as the source, with a session for the job log.</summary>
    <Theory>
    <InlineData("return x;", "", 4, "100973" & vbTab & "Line 1: The name `x' does not exist")>
    <InlineData("throw new System.Exception(""boom"");", "", 8, "100973" & vbTab & "boom")>
    <InlineData("int unused; return 1;", "", 0, "100972" & vbTab & "Line 1: The variable `unused' is declared but never used")>
    <InlineData("int unused; return 1;", "/ignorewarnings=false", 4, "100974" & vbTab & "Script not run due to compilation errors")>
    Public Sub CompileAndRunOutcomesReachTheJobLog(body As String, switches As String, exitCode As Integer, logged As String)
        Dim session As String = Host.WriteFile("session.xml", "<session jobID=""J1"" stepNumber=""1""/>")
        Dim control As String = Host.WriteFile("control.xml", "<script language=""CSharp"">" & Host.CSharpScript(body) & "</script>")
        Dim run As Host.Run = Host.Start("/action=runscript /session=" & session & " /control=" & control & " " & switches)
        Assert.Equal(exitCode, run.ExitCode)
        Assert.Contains(logged, Host.JobLog(session))
    End Sub

    <Fact>
    Public Sub WarningsStayOutOfTheJobLogWithoutLogWarnings()
        Dim session As String = Host.WriteFile("session.xml", "<session jobID=""J1"" stepNumber=""1""/>")
        Dim control As String = Host.WriteFile("control.xml", "<script language=""CSharp"">" & Host.CSharpScript("int unused; return 1;") & "</script>")
        Assert.Equal(0, Host.Start("/action=runscript /session=" & session & " /control=" & control & " /logwarnings=false").ExitCode)
        ' An empty string means nothing at all was reported to the session: neither the warning
        ' nor any result, as /logresult is absent.
        Assert.Equal("", Host.JobLog(session))
    End Sub

    <Theory>
    <InlineData("<script>return 1;</script>")>
    <InlineData(Nothing)>
    Public Sub UnusableControlFileExits101(content As String)
        Dim control As String = Host.WriteFile("control.xml", If(content, ""))
        ' With Nothing, the file is written and then deleted, so the path names no file. The other
        ' case is a script element with no language attribute.
        If content Is Nothing Then IO.File.Delete(control)
        Assert.Equal(101, Host.Start("/action=runscript /control=" & control).ExitCode)
    End Sub

    <Fact>
    Public Sub UnknownStoredScriptLogs903AndExits101()
        Dim session As String = Host.WriteFile("session.xml", "<session jobID=""J1"" stepNumber=""1""/>")
        ' S9 is not in the session, so GetObject gives Nothing. The host must then log code 903
        ' and exit with 101.
        Assert.Equal(101, Host.Start("/action=runscript /session=" & session & " /id=S9").ExitCode)
        Assert.Contains("903" & vbTab & "The script could not be executed due to an internal error.", Host.JobLog(session))
    End Sub

    <Fact>
    Public Sub MissingExternalFileLogs902AndExits101()
        Dim session As String = Host.WriteFile("session.xml", "<session jobID=""J1"" stepNumber=""1""/>")
        ' The 902 message quotes the missing path exactly as passed on the command line.
        Assert.Equal(101, Host.Start("/action=runscript /session=" & session & " /file=/no/such/script.cs /language=CSharp").ExitCode)
        Assert.Contains("902" & vbTab & "The specified script file ""/no/such/script.cs"" could not be found", Host.JobLog(session))
    End Sub

    <Fact>
    Public Sub UnknownSessionExits202()
        ' EngineClass gives Nothing for a path with no file, and the host must turn that into exit
        ' code 202.
        Assert.Equal(202, Host.Start("/action=runscript /session=/no/such/session.xml /id=S1").ExitCode)
    End Sub

    <Fact>
    Public Sub UncaughtExceptionIsLoggedAsFatalAndExits202()
        ' CInt in StepNumber throws on "first". The test needs that exception to reach the host's
        ' unhandled-exception path, which logs FATAL and exits with 202. Otherwise the missing S1
        ' would give 101.
        Dim session As String = Host.WriteFile("session.xml", "<session jobID=""J1"" stepNumber=""first""/>")
        Dim run As Host.Run = Host.Start("/action=runscript /session=" & session & " /id=S1")
        Assert.Equal(202, run.ExitCode)
        Assert.Contains("FATAL adtjobhost.Module1 - Unhandled exception", run.Log)
    End Sub

End Class
