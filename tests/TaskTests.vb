Imports System.IO
Imports System.Reflection
Imports ArcanaDevelopment.adTempus.AddinSupport
Imports ArcanaDevelopment.adTempus.Client
Imports ArcanaDevelopment.adTempus.Server
Imports Xunit

Public Class TaskTests

    ''' <summary>
    ''' Builds a one-task session for job J7, step 3, and returns its path; task T1 references
    ''' script S1 and R2, and its definition is the broker's input, "data.bin" unless a path is
    ''' given.
    ''' </summary>
    Private Shared Function WriteSession(taskType As String, Optional definition As String = "data.bin") As String
        Return Host.WriteFile("session.xml", "<session jobID=""J7"" stepNumber=""3"">" &
            "<script oid=""S1"" language=""CSharp"">" & Host.CSharpScript("return 1;") & "</script>" &
            "<task oid=""T1"" description=""Copy"" type=""" & taskType & """><definition>" & definition & "</definition>" &
            "<reference oid=""S1""/><reference oid=""R2""/></task></session>")
    End Function

    ''' <summary>
    ''' Expected outcomes per case: an unloadable type gives 906, a type that is not a broker gives
    ''' 905, the default definition gives 907, an id naming the script gives 904, an unknown id
    ''' exits 202 and a missing id exits 201.
    ''' </summary>
    <Theory>
    <InlineData("No.Such.Broker, NoSuchAddin", "/id=T1", 101, "906")>
    <InlineData("System.Text.StringBuilder, mscorlib", "/id=T1", 101, "905")>
    <InlineData("adtjobhost.tests.CopyBroker, adtjobhost.tests", "/id=T1", 101, "907")>
    <InlineData("adtjobhost.tests.CopyBroker, adtjobhost.tests", "/id=S1", 101, "904")>
    <InlineData("adtjobhost.tests.CopyBroker, adtjobhost.tests", "/id=T9", 202, "")>
    <InlineData("adtjobhost.tests.CopyBroker, adtjobhost.tests", "", 201, "")>
    Public Sub RunTaskOutcomes(taskType As String, id As String, exitCode As Integer, messageCode As String)
        Dim session As String = WriteSession(taskType)
        Dim run As Host.Run = Host.Start("/action=runtask /session=" & session & " " & id)
        Assert.Equal(exitCode, run.ExitCode)
        ' An empty message code makes this Contains("") check pass on any log, so the 202 and 201
        ' cases check only the exit code.
        Assert.Contains(If(messageCode = "", "", vbTab & "36" & vbTab & messageCode & vbTab), Host.JobLog(session))
    End Sub

    <Fact>
    Public Sub RunTaskWithoutSessionExits201()
        ' With no /session argument, the run exits 201 even though a task id is given.
        Assert.Equal(201, Host.Start("/action=runtask /id=T1").ExitCode)
    End Sub

    ''' <summary>
    ''' The licence check always refuses here, so this begins behind it: the instance and the
    ''' executor are built as Initialize builds them, with AddinHost as the context.
    ''' </summary>
    <Fact>
    Public Sub RunTaskHandsTheExecutorsOutcomeToTheSession()
        ' Writes a real file and passes its full path as the definition, so the broker has content
        ' "abc" to capture and copy.
        Dim data As String = Host.WriteFile("data.bin", "abc")
        Dim session As String = WriteSession("adtjobhost.tests.CopyBroker, adtjobhost.tests", data)
        Dim support As IJobSupport = New EngineClass().GetJobSupport(session)
        Dim task As ICustomTask = CType(support.GetObject("T1"), ICustomTask)
        Dim broker As New CopyBroker
        ' The 39 passed here is the number expected in the LogMessage entry asserted below.
        Dim addinHost As New AddinHost(support, 39, task.ReferencedObjects)
        Dim executor As CustomTaskExecutor = broker.CreateExecutor(addinHost, broker.CreateInstance(task.TaskDefinition))
        Dim runner As New TaskRunner(support)
        ' RunTask uses the executor held in this non-public property, so the lookup fails at run
        ' time if the property is renamed.
        GetType(TaskRunner).GetProperty("executor", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(runner, executor)

        Assert.True(runner.RunTask())

        Dim jobLog As String = Host.JobLog(session)
        Assert.Contains("LogMessage" & vbTab & "mtInfo" & vbTab & "39" & vbTab & "1" & vbTab & "Copying J7", jobLog)
        Assert.Contains("CaptureFileData" & vbTab & "data.bin" & vbTab & data & vbTab & "3", jobLog)
        Assert.Equal(File.ReadAllBytes(data), File.ReadAllBytes(session & ".files/data.bin"))
        ' The log was read before this write, so the copy.bin assertion that follows checks the
        ' earlier capture; the write itself succeeds only if the capture did not leave the file
        ' held open.
        File.WriteAllText(data, "the capture left it closed")
        Assert.Contains("CaptureFileData" & vbTab & "copy.bin" & vbTab & data & vbTab & "3", jobLog)
        Assert.Contains("DoActions" & vbTab & "evtTaskSucceeded" & vbTab & vbTab & "ok" & vbTab & "copied", jobLog)
        Assert.Contains("DoActions" & vbTab & "evtCustom" & vbTab & "CopyDone" & vbTab & vbTab & "custom", jobLog)
        Assert.Contains("TaskSucceeded" & vbTab & "True", jobLog)
        Assert.Contains("ExecutionResult" & vbTab & "2", jobLog)
        Assert.Contains("ErrorMessage" & vbTab & "Copied data.bin", jobLog)
        ' The reference lookup is keyed by OID and returns the object whose OID is R2.
        Assert.Equal("R2", addinHost.ReferencedObjects("R2").OID)
    End Sub

    <Fact>
    Public Sub AddinHostWithoutSessionDoesNothing()
        ' Passes no session and no references; each call below must return without throwing.
        Dim addinHost As New AddinHost(Nothing, 39, Nothing)
        addinHost.LogMessage(MessageTypeEnum.mtError, 1, "lost")
        addinHost.DoActions(JobEventEnum.evtTaskFailed, "lost")
        addinHost.DoActions("Custom", "lost")
        addinHost.CaptureFile("/no/such/file")
        addinHost.CaptureFile(New Byte() {1}, "lost.bin", Date.Now)
        ' Without a session there is no application integration object, and the reference
        ' collection is empty rather than null.
        Assert.Null(addinHost.ApplicationIntegration)
        Assert.Empty(addinHost.ReferencedObjects)
    End Sub

End Class
