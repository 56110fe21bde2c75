' Entry point of the job host process. It gives the log file a per-process name, installs
' last-chance exception handlers, parses the command line into options and attaches to a job
' session when a session ID is given. It then purges old logs and runs either a script or a task.
' LoadJobSupport stores the session in a module field that LogMessage reads and the runners
' receive, so the session must be loaded before either action runs. Every path out of Main returns
' an ExitCodesEnum value as the exit code.
Option Compare Text

Imports ArcanaDevelopment.adTempus.Client
Imports ArcanaDevelopment.adTempus.Server
Imports ArcanaDevelopment.CommandLineParser
Imports log4net
Imports System.Configuration
Imports System.IO
Imports System.Security.AccessControl
Imports System.Text
Imports System.Threading

<Assembly: log4net.Config.XmlConfigurator(Watch:=True)> 

''' <summary>
''' Main returns this value as the process exit code.
''' </summary>
Public Enum ExitCodesEnum
    Success = 0
    ScriptValidationError = 4
    ScriptExecutionError = 8
    LoadError = 101
    CommandLineError = 201
    ''' <summary>
    ''' This alias has the same value, 201, so both names produce the same exit code.
    ''' </summary>
    InvalidSyntax = CommandLineError
    InternalError = 202
    ''' <summary>
    ''' Alias of InternalError; Main and both exception handlers report 202 under this name.
    ''' </summary>
    UnhandledException = InternalError
End Enum

Module Module1
    Private ReadOnly log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    Friend options As New ProgramOptions()

    Private parser As CommandLineParser
    Private logFileName As String = ""
    Private JobSupport As IJobSupport = Nothing
    Private programDirectory As String = ""

    ''' <summary>
    ''' Message classes for the job log; SE_SCRIPT_HOST is LogMessage's default and the class
    ''' AddinRunner uses.
    ''' </summary>
    Public Const SE_USER As Integer = 34
    Public Const SE_SCRIPT_HOST As Integer = 36

    Public Const MC_EXTERNAL_SCRIPT_LOAD_FAILURE As Integer = 902
    Public Const MC_INTERNAL_SCRIPT_LOAD_FAILURE As Integer = 903
    Public Const MC_OBJECT_LOAD_FAILURE As Integer = 904
    Public Const MC_ADDIN_LOAD_FAILURE = 905
    Public Const MC_ADDIN_NOT_INSTALLED = 906
    Public Const MC_ADDIN_NOT_LICENSED = 907

    <STAThread()> _
    Public Function Main(args() As String) As Integer
        Try
            ' Runs first so the log file name carries the process ID before anything is logged.
            RemoveLogFile()
            Dim currentDomain As AppDomain = AppDomain.CurrentDomain
            AddHandler currentDomain.UnhandledException, AddressOf ExceptionHandler
            AddHandler Windows.Forms.Application.ThreadException, AddressOf ThreadExceptionHandler
            programDirectory = Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath)
            ' Makes relative paths resolve against the executable's folder rather than the folder
            ' the process started in.
            Directory.SetCurrentDirectory(programDirectory)
            parser = New CommandLineParser(args)
            parser.CaseSensitiveFlags = False
            parser.AllowMultiCharacterFlags = True
            parser.AllowUnflaggedArguments = False
            parser.RequireStarterCharacter = True
            parser.ExtractArgumentsFromClass(options)
            If log.IsDebugEnabled Then
                Dim buf As New StringBuilder
                For Each s As String In args
                    buf.Append(s & " ")
                Next
                log.Debug("Command line: " & buf.ToString())
            End If
            If Not ProcessArgs(args) Then
                log.Error("Command-line processing failed")
                Return CInt(ExitCodesEnum.InvalidSyntax)
            End If
            If Not ValidateArgs() Then
                log.Error("Command-line validation failed")
                Return CInt(ExitCodesEnum.InvalidSyntax)
            End If
            If options.Debug Then
                MsgBox("Attach debugger?", MsgBoxStyle.YesNo, My.Application.Info.ProductName)
            End If
            ' A String length converts to Boolean as nonzero, so a session is loaded only when a
            ' session ID was passed; otherwise JobSupport stays Nothing and job-log messages are
            ' dropped.
            If options.SessionID.Length Then
                If Not LoadJobSupport() Then
                    ' If the session can't be reached, the run ends with 202 before any action
                    ' starts.
                    Return CInt(ExitCodesEnum.UnhandledException)
                End If
                log.Debug("Job ID: " & JobSupport.ApplicationIntegration.JobID)
                log.Debug("Step Number: " & JobSupport.ApplicationIntegration.StepNumber)
            End If
            PurgeOldLogs()

            ' Option Compare Text makes this match case-insensitive, so "RunTask" also selects the
            ' task runner.
            Select Case options.Action
                Case "runscript"
                    Return CInt(RunScript())
                Case "runtask"
                    Return CInt(RunTask())
                Case Else
                    log.Error("Invalid action requested: " & options.Action)
                    Return CInt(ExitCodesEnum.InvalidSyntax)
            End Select
        Catch ex As Exception
            log.Fatal("Unhandled exception", ex)
            Return CInt(ExitCodesEnum.UnhandledException)
        End Try
    End Function

    ''' <summary>
    ''' Returns False both for parse errors and when help was shown, so Main exits with
    ''' InvalidSyntax (201) even after printing usage.
    ''' </summary>
    Private Function ProcessArgs(ByVal args() As String) As Boolean
        Try
            ' The arg parser sets its properties to the desired values based on our flag specs and the arguments we passed it upon construction.
            ' This operation can be aborted for cases where the parser determines that special processing is needed.  For example, when the /?
            ' flag is passed to an application, the parser usually aborts the operation so that the application can display help information to
            ' the user.
            parser.HelpTokenPattern = "\?|[-/]\?|[-/]help"
            ' The help pattern is a regular expression covering ?, -?, /?, -help and /help.
            Dim ok As Boolean = parser.Parse()

            ' Process errors and special cases
            If parser.SpecialProcessingPerformed Then
                ' Do not call base processing, as one of the special cases (probably /? for help) took place.
                '   This means that we should NOT proceed with our program's execution.
                Console.WriteLine(parser.GetUsageHelp())
                Return False
            ElseIf ok Then
                ' Continue processing arguments.
                ' Further processing is specific to this application.
                Return True
            Else
                ' Log any error messages from the parser.
                For Each msg As ParserMessage In parser.Messages
                    log.Error(msg.ToString())
                Next
                Return False
            End If
        Catch ex As Exception
            log.Error("Command line processing failed", ex)
            Return False
        End Try
    End Function

    Public Function ValidateArgs() As Boolean
        Dim invalid As Boolean = False

        Return Not invalid
    End Function

    ''' <summary>
    ''' Looks first in the running object table for an entry whose display name equals the session
    ''' ID, and if that finds nothing or throws, creates an engine instance and asks it for the
    ''' session. An exception from the engine lookup falls out of the function, which then returns
    ''' False.
    ''' </summary>
    Private Function LoadJobSupport() As Boolean
        Dim server As Engine

        log.Debug("Session token: " & options.SessionID)
        log.Debug("Trying ROT")
        Try
            ' If the object found does not support IJobSupport, CType throws; the error is logged
            ' and the engine route is tried.
            JobSupport = CType(GetInterfaceFromROT(options.SessionID), IJobSupport)

            If JobSupport Is Nothing Then
                log.Debug("Session not found in ROT")
            Else
                log.Debug("Got session from ROT")
                Return True
            End If
        Catch ex As Exception
            log.Error("Failed to get session from ROT", ex)
        End Try

        log.Debug("Not found on ROT; trying direct load")
        Try
            server = New EngineClass()
        Catch ex As Exception
            log.Error("Failed to load adTempus engine instance", ex)
            Return False
        End Try

        Try
            log.Debug("Instantiated engine; getting session")
            JobSupport = server.GetJobSupport(options.SessionID)
            If JobSupport Is Nothing Then
                log.Debug("Session not returned by engine")
                Return False
            End If
            log.Debug("Got session from engine")
            Return True
        Catch ex As Exception
            log.Error("Failed to get session from engine", ex)
        End Try
    End Function

    ''' <summary>
    ''' Each log4net file appender has %processID in its path replaced by the process ID padded to
    ''' five digits (1234 becomes 01234; 123456 stays 123456), and ActivateOptions reopens it under
    ''' that name, so concurrent runs write separate files.
    ''' </summary>
    Private Sub RemoveLogFile()
        For Each appender As log4net.Appender.IAppender In log.Logger.Repository.GetAppenders()
            If TypeOf appender Is log4net.Appender.FileAppender Then
                Dim fa As log4net.Appender.FileAppender = CType(appender, log4net.Appender.FileAppender)
                fa.File = fa.File.Replace("%processID", System.Diagnostics.Process.GetCurrentProcess().Id.ToString("00000"))
                logFileName = fa.File
                fa.ActivateOptions()
            End If
        Next
    End Sub

    ''' <summary>
    ''' The default class is SE_SCRIPT_HOST. Errors from the session are logged locally and
    ''' swallowed, so reporting a failure never raises a second one.
    ''' </summary>
    Public Sub LogMessage(messageType As MessageTypeEnum, messageCode As Integer, message As String, Optional ByVal messageClass As Integer = SE_SCRIPT_HOST)
        ' Without a session, messages are discarded silently.
        If JobSupport Is Nothing Then Return

        Try
            JobSupport.LogMessage(messageType, messageClass, messageCode, message)
        Catch ex As Exception
            log.Error("Failed to log message to adTempus", ex)
        End Try
    End Sub

    Private Function RunScript() As ExitCodesEnum
        Dim runner As New ScriptRunner(JobSupport)

        Return runner.RunScript()
    End Function

    Private Function RunTask() As ExitCodesEnum
        Dim runner As New TaskRunner(JobSupport)
        Dim ret As ExitCodesEnum

        ret = runner.Initialize()
        ' A failed Initialize returns its own code and RunTask is never called; once RunTask
        ' returns, the exit code is Success.
        If ret <> ExitCodesEnum.Success Then Return ret

        runner.RunTask()

        Return ExitCodesEnum.Success
    End Function

    ''' <summary>
    ''' Deletes adtjobhost.*.log files in the logs folder under the executable when their last write
    ''' is more than LogAgeLimit hours old. A missing, zero, negative or non-numeric setting falls
    ''' back to 8: for "abc", CInt throws, the error is logged and the value stays 0, which then
    ''' becomes 8. With the default, a file last written 9 hours ago is removed and one written 7
    ''' hours ago is kept.
    ''' </summary>
    Private Sub PurgeOldLogs()
        Try
            log.Debug("Purging old log files")

            Dim ageLimit As Integer = 0
            Dim ageLimitValue As String = ConfigurationManager.AppSettings.Get("LogAgeLimit")
            If Not ageLimitValue Is Nothing AndAlso ageLimitValue.Length > 0 Then
                Try
                    ageLimit = CInt(ageLimitValue)
                Catch ex As Exception
                    log.Error("Invalid value for LogAgeLimit")
                End Try
            End If
            If ageLimit <= 0 Then ageLimit = 8      ' hours

            log.Debug("Age limit: " & ageLimit & " hours")

            Dim dinfo As New DirectoryInfo(Path.Combine(programDirectory, "logs"))

            If dinfo Is Nothing OrElse Not dinfo.Exists Then
                log.Debug("No log directory found")
                Return
            End If

            Dim now As Date = Date.Now

            For Each f As FileInfo In dinfo.GetFiles("adtjobhost.*.log")
                If now.Subtract(f.LastWriteTime).TotalHours > ageLimit Then
                    log.Debug("Deleting " & f.FullName)
                    Try
                        f.Delete()
                    Catch ex As Exception
                        log.Error("Failed to delete " & f.FullName, ex)
                    End Try
                End If
            Next
        Catch ex As Exception
            log.Error("Error while purging logs", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Last-chance handler for any thread: it ignores ThreadAbortException, logs anything else and
    ''' exits immediately with 202.
    ''' </summary>
    Public Sub ExceptionHandler(sender As Object, args As UnhandledExceptionEventArgs)
        Dim ex As Exception = CType(args.ExceptionObject, Exception)

        If TypeOf ex Is Threading.ThreadAbortException Then Return

        log.Fatal("AppDomain fatal exception caught", ex)
        System.Environment.Exit(CInt(ExitCodesEnum.UnhandledException))
    End Sub

    ''' <summary>
    ''' Applies the same policy to exceptions raised on Windows Forms threads.
    ''' </summary>
    Public Sub ThreadExceptionHandler(sender As Object, t As ThreadExceptionEventArgs)
        If TypeOf t.Exception Is Threading.ThreadAbortException Then Return

        log.Fatal("Thread  fatal exception caught", t.Exception)
        System.Environment.Exit(CInt(ExitCodesEnum.UnhandledException))
    End Sub

End Module
