' Runs a custom task add-in in two phases. Initialize fetches the task object by ID, loads the
' add-in broker for its type, builds an instance from the stored definition and creates an
' executor. RunTask then starts that executor, waits for it and copies its outcome into
' JobSupport. RunTask depends on the executor field that a successful Initialize has set.
Option Strict On
Option Explicit On

Imports log4net
Imports ArcanaDevelopment.ErrorHandling
Imports ArcanaDevelopment.adTempus.Server
Imports ArcanaDevelopment.adTempus.Client
Imports ArcanaDevelopment.adTempus.AddinSupport
Imports ArcanaDevelopment.adTempus.AddinSupport.Server
Imports ArcanaDevelopment.adTempus.AddinManager
Imports ArcanaDevelopment.adTempus.ScriptEngine
Imports System.Reflection
Imports ArcanaDevelopment.Threading

Public Class TaskRunner
	Inherits AddinRunner

	Private ReadOnly log As ILog = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)

	''' <summary>
	''' Assigned only in Initialize and used by RunTask.
	''' </summary>
	Private WithEvents executor As CustomTaskExecutor

	Public Sub New(ByVal support As IJobSupport)
		MyBase.New(support, "task")
	End Sub

	''' <summary>
	''' A missing ID or JobSupport gives CommandLineError. A failure to fetch, to load the add-in or
	''' to create the instance or executor gives LoadError. Any other exception gives InternalError.
	''' </summary>
	Public Function Initialize() As ExitCodesEnum

		Try

			If options.ObjectID.Length = 0 Then
				log.Error("Invalid command-line options: don't know where to get task")
				Return ExitCodesEnum.CommandLineError
			End If

			If JobSupport Is Nothing Then
				log.Error("JobSupport interface not available; cannot execute tasks")
				Return ExitCodesEnum.CommandLineError
			End If

			log.Info("Looking for task " & options.ObjectID)

			Dim task As ICustomTask

			Try
				task = CType(JobSupport.GetObject(options.ObjectID), ICustomTask)
			Catch ex As Exception
				log.Error("Failed to get object for ID " & options.ObjectID, ex)
				Module1.LogMessage(ArcanaDevelopment.adTempus.Client.MessageTypeEnum.mtError, MC_OBJECT_LOAD_FAILURE, "The task could not be executed due to an internal error.", SE_SCRIPT_HOST)
				Return ExitCodesEnum.LoadError
			End Try

			log.Debug("Task type: " & task.CustomTaskTypeID)
			log.Debug("Task description: " & task.TaskDescription)
			log.Debug("Task OID: " & task.OID)

			Dim addin As AddinBroker = LoadAddinBroker(task.CustomTaskTypeID)
			If addin Is Nothing Then Return ExitCodesEnum.LoadError

			' The broker for the task's type ID must be a CustomTaskBroker, because the instance
			' and the executor are created through that type.
			If Not (TypeOf (addin) Is CustomTaskBroker) Then
				log.Error("Requested addin is not a custom task")
				LogNotConfigured(Nothing)
				Return ExitCodesEnum.LoadError
			End If

			Dim taskAddin As CustomTaskBroker = CType(addin, CustomTaskBroker)

			Dim taskDefinition As CustomTaskInstance

			Try
				taskDefinition = taskAddin.CreateInstance(task.TaskDefinition)
			Catch ex As Exception
				log.Error("Failed to create instance")
				LogNotConfigured(ex)
				Return ExitCodesEnum.LoadError
			End Try

			' The host gives the executor JobSupport and the task's referenced objects.
			Dim host As New AddinHost(JobSupport, 39, task.ReferencedObjects)

			Try
				executor = taskAddin.CreateExecutor(host, taskDefinition)
			Catch ex As Exception
				log.Error("Failed to create executor")
				LogNotConfigured(ex)
				Return ExitCodesEnum.LoadError
			End Try

		Catch ex As Exception
			log.Fatal("Failed to execute task", ex)
			Return ExitCodesEnum.InternalError
		End Try

	End Function

	''' <summary>
	''' Wait(-1) blocks with no timeout. Whether the task ended or was aborted, its success flag,
	''' result and message are copied to JobSupport. True means only that no exception was thrown.
	''' </summary>
	Public Function RunTask() As Boolean
		Try
			log.Info("Starting task")
			executor.Start()
			log.Info("Waiting")
			If executor.Wait(-1) Then
				log.Info("Task ended")
			Else
				log.Info("Task aborted")
			End If
			JobSupport.TaskSucceeded = executor.TaskSucceeded
			JobSupport.ExecutionResult = executor.TaskResult
			JobSupport.ErrorMessage = executor.ResultMessage
			Return True
		Catch ex As Exception
			log.Warn("Task threw exception", ex)
			Return False
		End Try
	End Function

End Class
