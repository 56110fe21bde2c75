Imports System.IO
Imports Xunit

Public Class CommandLineTests

    <Fact>
    Public Sub HelpPrintsUsageAndExits201()
        ' The expected texts follow GetUsageHelp's line format: a string switch prints =<value>,
        ' two spaces and (required), and a Boolean switch prints [=true|false]. /debug must not
        ' show up anywhere in the help.
        Dim run As Host.Run = Host.Start("/?")
        Assert.Equal(201, run.ExitCode)
        Assert.Contains("/action=<value>  (required)", run.Output)
        Assert.Contains("/logresult[=true|false]", run.Output)
        Assert.DoesNotContain("/debug", run.Output)
    End Sub

    ''' <summary>Host.Start reads each run's log from logs/adtjobhost.NNNNN.log (the process ID).</summary>
    <Theory>
    <InlineData("/action=runscript /bogus=1", "Unknown switch: /bogus=1")>
    <InlineData("/action=runscript stray", "Unflagged argument not allowed: stray")>
    <InlineData("/control=x.xml", "Required switch not specified: /action")>
    <InlineData("/action=runscript /logresult=maybe", "Invalid Boolean value for logresult")>
    <InlineData("-ACTION:foo", "Invalid action requested: foo")>
    Public Sub CommandLineErrorsAreLoggedAndExit201(arguments As String, logged As String)
        ' Every case must end with exit code 201 and must leave its message in the host's own log.
        ' The log is not in standard output. Unknown switches are logged with the whole argument,
        ' so "/bogus=1" appears as given. The "maybe" case is checked only up to the switch name,
        ' before ": maybe". The last case gets through the parser only if the host allows
        ' multi-character, case-insensitive flags: '-' is a starter, ':' a separator, and ACTION
        ' must match action. The action check then rejects foo.
        Dim run As Host.Run = Host.Start(arguments)
        Assert.Equal(201, run.ExitCode)
        Assert.Contains(logged, run.Log)
    End Sub

    ''' <summary>An invalid LogAgeLimit falls back to 8 hours: a 9-hour-old log goes, a 7-hour-old one stays.</summary>
    <Fact>
    Public Sub StartPurgesOldLogFiles()
        ' WriteFile is used here only to get a fresh, empty temporary folder; the placeholder file
        ' in it is never read.
        Dim folder As String = Path.GetDirectoryName(Host.WriteFile("placeholder", ""))
        ' GetFiles returns full paths, and Path.Combine keeps those as they are, while the two
        ' bare names are joined to the base directory. GetFileName then puts each copy directly in
        ' folder, so the host runs from there and writes its logs under folder/logs.
        For Each f As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll").Concat({"adtjobhost.exe", "adtjobhost.exe.config"})
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f), Path.Combine(folder, Path.GetFileName(f)))
        Next
        Dim config As String = Path.Combine(folder, "adtjobhost.exe.config")
        ' If the config text does not hold this exact attribute, Replace changes nothing and the
        ' assertion on "Invalid value for LogAgeLimit" fails.
        File.WriteAllText(config, File.ReadAllText(config).Replace("key=""LogAgeLimit"" value=""8""", "key=""LogAgeLimit"" value=""soon"""))
        ' The numbers only mimic the process-ID part of real log names, so the host's purge treats
        ' these files like its own logs.
        Dim old As String = Path.Combine(folder, "logs", "adtjobhost.00001.log")
        Dim recent As String = Path.Combine(folder, "logs", "adtjobhost.00002.log")
        Directory.CreateDirectory(Path.GetDirectoryName(old))
        File.WriteAllText(old, "")
        File.WriteAllText(recent, "")
        ' With the fallback limit of 8 hours, the file aged 9 hours is past the limit and the one
        ' aged 7 hours is within it.
        File.SetLastWriteTime(old, Date.Now.AddHours(-9))
        File.SetLastWriteTime(recent, Date.Now.AddHours(-7))

        ' An invalid action is enough here: the test checks the log and the two files, not the
        ' exit code.
        Dim run As Host.Run = Host.Start("/action=foo", folder)

        Assert.Contains("Invalid value for LogAgeLimit", run.Log)
        Assert.False(File.Exists(old))
        Assert.True(File.Exists(recent))
    End Sub

End Class
