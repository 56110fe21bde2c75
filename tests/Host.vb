Imports System.IO

''' <summary>Runs the built exe as the scheduler does, and reads what a run leaves behind.</summary>
Public Module Host

    Public Class Run
        Public ExitCode As Integer
        Public Output As String
        Public Log As String
    End Class

    ''' <summary>Starts adtjobhost.exe in folder (the test output by default) and waits for it.</summary>
    Public Function Start(arguments As String, Optional folder As String = Nothing) As Run
        folder = If(folder, AppDomain.CurrentDomain.BaseDirectory)
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(folder, "adtjobhost.exe") & """ " & arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Path.GetTempPath()}
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Dim logFile As String = Path.Combine(folder, "logs", "adtjobhost." & p.Id.ToString("00000") & ".log")
            Return New Run With {.ExitCode = p.ExitCode, .Output = output, .Log = If(File.Exists(logFile), File.ReadAllText(logFile), "")}
        End Using
    End Function

    ''' <summary>Writes content to name in a new folder and returns the file's full path.</summary>
    Public Function WriteFile(name As String, content As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, name), content)
        Return Path.Combine(folder, name)
    End Function

    ''' <summary>What the job host reported to the session whose file is session.</summary>
    Public Function JobLog(session As String) As String
        Return If(File.Exists(session & ".log"), File.ReadAllText(session & ".log"), "")
    End Function

    Public Function CSharpScript(body As String) As String
        Return "public static class Script { public static object Main() { " & body & " } }"
    End Function

End Module
