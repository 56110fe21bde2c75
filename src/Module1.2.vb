Option Strict On
Option Explicit On
Option Compare Text

Imports System
Imports System.IO
Imports log4net
Imports log4net.Config
Imports ArcanaDevelopment.ErrorHandling
Imports ArcanaDevelopment.CommandLineParser
Imports ArcanaDevelopment.adTempus.Server
Imports ArcanaDevelopment.adTempus.Client
Imports ArcanaDevelopment.adTempus.AddinSupport
Imports ArcanaDevelopment.adTempus.AddinSupport.Server
Imports ArcanaDevelopment.adTempus.AddinManager
Imports ArcanaDevelopment.adTempus.ScriptEngine
Imports ArcanaDevelopment.Threading

<Assembly: log4net.Config.XmlConfigurator(Watch:=True)> 

''' <summary>
''' Main passes this value to Environment.Exit as the process exit code. InternalError is
''' &amp;HCA, which is 202.
''' </summary>
Public Enum ExitCodesEnum
	Success = 0
	ScriptValidationError = 4
	ScriptExecutionError = 8
	LoadError = 101
	CommandLineError = 201
	InternalError = &HCA
End Enum

Module Module1

	Friend options As ProgramOptions

	''' <summary>
	''' Every path ends in Environment.Exit. Any exception that escapes runScript or runTask
	''' becomes InternalError.
	''' </summary>
	Sub Main()

		Dim log As ILog = LogManager.GetLogger(GetType(Module1))
		Dim exitCode As ExitCodesEnum = ExitCodesEnum.Success

		Try

			Dim parser As New CommandLineParser(GetType(ProgramOptions))
			options = CType(parser.Parse(), ProgramOptions)
			If parser.UsageRequested Then
				Console.WriteLine(parser.GetUsageHelp())
				' Printing usage help skips the action entirely, and the process exits with
				' Success.
				Exit Try
			End If

			' This blocks on a message box before any work starts, which leaves time to attach
			' a debugger.
			If options.Debug Then
				MsgBox("Attach debugger?", MsgBoxStyle.YesNo, My.Application.Info.ProductName)
			End If

			log.Info("Starting task script execution")

			If options.Action Is Nothing OrElse options.Action.Length = 0 Then
				log.Error("Action not specified on command line")
				exitCode = ExitCodesEnum.CommandLineError
				Exit Try
			End If
			log.Debug("Requested action: " & options.Action)
			' Option Compare Text makes this match case-insensitive, so "RUN" also selects
			' runScript.
			Select Case options.Action

				Case "run" :
					exitCode = runScript()

				Case "runtask" :
					exitCode = runTask()

				Case Else :
					log.Error("Invalid action specified")
					exitCode = ExitCodesEnum.CommandLineError

			End Select

		Catch ex As Exception
			log.Fatal("Failed to execute job", ex)
			exitCode = ExitCodesEnum.InternalError
		End Try

		Environment.Exit(CInt(exitCode))

	End Sub

	Private Function runScript() As ExitCodesEnum

		Dim support As IJobSupport = getJobControlObject()
		Dim runner As New ScriptRunner(support)
		Return runner.RunScript()

	End Function

	''' <summary>
	''' The Boolean from RunTask is not used. Once Initialize succeeds, the exit code is Success
	''' and the task outcome travels through the JobSupport properties.
	''' </summary>
	Private Function runTask() As ExitCodesEnum

		Dim support As IJobSupport = getJobControlObject()
		Dim runner As New TaskRunner(support)
		Dim initCode As ExitCodesEnum = runner.Initialize()
		If initCode <> ExitCodesEnum.Success Then
			Return initCode
		End If
		runner.RunTask()
		Return ExitCodesEnum.Success

	End Function
	''' <summary>
	''' The resource file sits next to the executable and shares its base name. For example,
	''' C:\x\host.exe gives C:\x\host.resources.
	''' </summary>
	Private Function getJobControlObject() As IJobSupport

		Dim appPath As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
		Dim resourceFile As String = Path.Combine(appPath, Path.GetFileNameWithoutExtension(System.Reflection.Assembly.GetExecutingAssembly().Location) & ".resources")
		Return New JobSupport(resourceFile)

	End Function

	''' <summary>
	''' A fresh JobSupport writes to the job log. If that fails, only a log4net warning is
	''' written, so logging never aborts the run.
	''' </summary>
	Friend Sub LogMessage(ByVal messageType As ArcanaDevelopment.adTempus.Client.MessageTypeEnum, ByVal messageID As Integer, ByVal messageText As String, ByVal messageCategory As Integer)

		Try

			Dim support As New JobSupport()
			support.LogMessage(messageType, messageID, messageText, messageCategory)

		Catch ex As Exception
			Dim log As ILog = LogManager.GetLogger(GetType(Module1))
			log.Warn("Failed to log message " & messageID, ex)
		End Try

	End Sub

End Module
