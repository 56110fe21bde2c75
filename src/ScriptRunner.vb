' Loads a script from one of three sources, compiles it and runs it, turning each outcome into an
' exit code. RunScript picks the source from the options. Each loader calls CreateScriptEngine,
' which stores the engine in a shared field that RunScript then compiles and executes. Messages
' from compiling and running pass through LogResults to the job log, and warnings reach it only
' when enabled.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Xml
Imports log4net
Imports ArcanaDevelopment.ErrorHandling
Imports ArcanaDevelopment.adTempus.Server
Imports ArcanaDevelopment.adTempus.Client
Imports ArcanaDevelopment.adTempus.ScriptEngine
Imports System.Reflection

Public Class ScriptRunner

	Private ReadOnly log As ILog = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)

	''' <summary>
	''' Assigned by CreateScriptEngine during loading; RunScript reads it only after a loader has
	''' returned True.
	''' </summary>
	Private engine As ScriptEngine

	''' <summary>
	''' Comes from the constructor and is passed to each engine created. LoadScriptFromSession also
	''' calls GetObject on it to fetch stored scripts.
	''' </summary>
	Private JobSupport As IJobSupport = Nothing

	Public Sub New(ByVal support As IJobSupport)
		MyBase.New()
		JobSupport = support
	End Sub

	''' <summary>
	''' Fetches the script by ObjectID and creates an engine for its language before loading it. A
	''' failed cast, a Nothing result, a load returning False and an exception all yield False.
	''' </summary>
	Private Function LoadScriptFromSession() As Boolean

		log.Debug("Loading script from session using token " & options.ObjectID)

		Dim scriptInfo As IScript
		Try
			scriptInfo = CType(JobSupport.GetObject(options.ObjectID), IScript)
		Catch ex As Exception
			log.Error("Failed to get script for ID " & options.ObjectID, ex)
			Return False
		End Try
		If scriptInfo Is Nothing Then
			log.Error("No script returned for ID " & options.ObjectID)
			Return False
		End If

		log.Debug("Script: " & scriptInfo.OID & " (" & scriptInfo.GetDescription & ")")
		log.Debug("Language: " & scriptInfo.ScriptLanguage)

		If Not CreateScriptEngine(scriptInfo.ScriptLanguage) Then Return False

		Try
			If engine.LoadFromScript(scriptInfo) Then
				Return True
			Else
				log.Warn("Failed to load script")
				Return False
			End If
		Catch ex As Exception
			log.Error("Exception while loading script", ex)
			Return False
		End Try

	End Function

	''' <summary>
	''' Reads the control file as XML. The root element must carry a language attribute, which
	''' selects the engine, and the whole root element is then handed to the engine to load.
	''' </summary>
	Private Function LoadScriptFromXMLFile() As Boolean

		Dim xmlDoc As New XmlDocument
		' With no resolver, resources that the file references externally are not fetched while
		' loading.
		xmlDoc.XmlResolver = Nothing

		If log.IsDebugEnabled Then log.Debug("Loading script from control file """ & options.ControlFile & """")

		Try

			' The inner handler logs a failed load with the file name. The outer handler catches
			' errors from the attribute lookup and the engine calls and logs them as fatal.
			Try
				xmlDoc.Load(options.ControlFile)
			Catch ex As Exception
				log.Error("Failed to load script from file """ & options.ControlFile & """", ex)
				Return False
			End Try

			Dim languageAttribute As XmlAttribute = xmlDoc.DocumentElement.Attributes("language")
			If languageAttribute Is Nothing Then
				log.Error("""language"" attribute not specified for script")
				Return False
			End If
			log.Debug("Script language: " & languageAttribute.Value)

			If Not CreateScriptEngine(languageAttribute.Value) Then Return False

			If Not engine.LoadFromXML(xmlDoc.DocumentElement) Then
				log.Error("Failed to load script")
				Return False
			End If

			Return True

		Catch ex As Exception
			log.Fatal("Failed to load script from file", ex)
			Return False
		End Try

	End Function

	''' <summary>
	''' Checks that the file exists before creating an engine, so a missing file is reported to the
	''' job log as well as the debug log. The language comes from the options, not from the file.
	''' </summary>
	Private Function LoadScriptFromExternalFile() As Boolean

		If log.IsDebugEnabled Then log.Debug("Loading script from external script file """ & options.ExternalDataFile & """")

		If Not File.Exists(options.ExternalDataFile) Then
			log.Error("Specified external script file does not exist")
			LogMessage(ArcanaDevelopment.adTempus.Client.MessageTypeEnum.mtError, MC_EXTERNAL_SCRIPT_LOAD_FAILURE, "The specified script file " & Chr(34) & options.ExternalDataFile & Chr(34) & " could not be found", SE_SCRIPT_HOST)
			Return False
		End If

		If Not CreateScriptEngine(options.ExternalScriptLanguage) Then Return False
		Try
			If Not engine.LoadFromFile(options.ExternalDataFile) Then
				log.Warn("Failed to load from file")
				Return False
			End If
		Catch ex As Exception
			log.Error("Failed to load script from file """ & options.ExternalDataFile & """", ex)
			Return False
		End Try
		Return True

	End Function

	''' <summary>
	''' Warnings go to the job log only when LogWarnings is set. Every other message type,
	''' informational ones included, is logged as an error.
	''' </summary>
	Private Sub LogResults(ByVal results As ResultSet)

		For Each msg As Message In results

			If msg.MessageType = ArcanaDevelopment.ErrorHandling.MessageTypeEnum.mtWarning Then
				If options.LogWarnings Then adtjobhost.Module1.LogMessage(ArcanaDevelopment.adTempus.Client.MessageTypeEnum.mtWarning, 100972, msg.Message, SE_SCRIPT_HOST)
				If log.IsDebugEnabled Then log.Debug("Warning: " & msg.Message)
			Else
				adtjobhost.Module1.LogMessage(ArcanaDevelopment.adTempus.Client.MessageTypeEnum.mtError, 100973, msg.Message, SE_SCRIPT_HOST)
				If log.IsDebugEnabled Then log.Debug("Error:   " & msg.Message)
			End If

		Next

	End Sub

	''' <summary>
	''' Replaces the engine field with one built for the given language and JobSupport.
	''' </summary>
	Private Function CreateScriptEngine(ByVal language As String) As Boolean

		engine = ScriptEngine.CreateScriptEngine(language, JobSupport)
		Return True

	End Function

	''' <summary>
	''' Chooses the script source by precedence: control file, then session object ID, then external
	''' file. Of the three, only the session path writes a job-log message here when loading fails.
	''' </summary>
	Public Function RunScript() As ExitCodesEnum

		Try

			If options.ControlFile.Length > 0 Then
				If Not LoadScriptFromXMLFile() Then
					Return ExitCodesEnum.LoadError
				End If

			ElseIf options.ObjectID.Length > 0 Then
				If Not LoadScriptFromSession() Then
					adtjobhost.Module1.LogMessage(ArcanaDevelopment.adTempus.Client.MessageTypeEnum.mtError, MC_INTERNAL_SCRIPT_LOAD_FAILURE, "The script could not be executed due to an internal error.", SE_SCRIPT_HOST)
					Return ExitCodesEnum.LoadError
				End If

			ElseIf options.ExternalDataFile.Length > 0 Then
				If Not LoadScriptFromExternalFile() Then
					Return ExitCodesEnum.LoadError
				End If

			Else
				log.Error("Invalid command line options: don't know where to get script")
				Return ExitCodesEnum.CommandLineError
			End If

			' This can only be set after loading, because the engine exists only once a loader has
			' run.
			engine.AllowUserInterface = options.AllowUserInterface

			Dim results As ResultSet = engine.Compile()
			LogResults(results)
			' Severities are compared as ordered enum values, so mtError or anything above it
			' stops the run before warnings are looked at.
			If results.HighestSeverity >= ArcanaDevelopment.ErrorHandling.MessageTypeEnum.mtError Then
				log.Info("Errors encountered during compilation; not running")
				adtjobhost.Module1.LogMessage(ArcanaDevelopment.adTempus.Client.MessageTypeEnum.mtError, 100974, "Script not run due to compilation errors", SE_SCRIPT_HOST)
				Return ExitCodesEnum.ScriptValidationError
			End If

			' Reached only when no errors were found. With IgnoreWarnings off, warnings block the
			' run with the same exit code and job-log message as errors.
			If results.HighestSeverity >= ArcanaDevelopment.ErrorHandling.MessageTypeEnum.mtWarning Then
				If options.IgnoreWarnings Then
					log.Info("Warnings encountered during compilation; ignoring")
				Else
					log.Info("Warnings encountered during compilation; not running")
					adtjobhost.Module1.LogMessage(ArcanaDevelopment.adTempus.Client.MessageTypeEnum.mtError, 100974, "Script not run due to compilation errors", SE_SCRIPT_HOST)
					Return ExitCodesEnum.ScriptValidationError
				End If
			End If

			' Exceptions from Execute get their own exit code. Without this inner handler they
			' would reach the outer one and be reported as InternalError.
			Try
				results = engine.Execute()
			Catch ex As Exception
				log.Warn("Could not run script", ex)
				adtjobhost.Module1.LogMessage(ArcanaDevelopment.adTempus.Client.MessageTypeEnum.mtError, 100974, ex.Message, SE_SCRIPT_HOST)
				Return ExitCodesEnum.ScriptExecutionError
			End Try
			LogResults(results)
			' Success requires every execution message to be below mtError, so warnings at runtime
			' do not fail the script. The result goes to the job log only if LogResult is set.
			If results.HighestSeverity < ArcanaDevelopment.ErrorHandling.MessageTypeEnum.mtError Then
				log.Debug("Script result: " & engine.ScriptResult.ToString())
				If options.LogResult Then
					adtjobhost.Module1.LogMessage(ArcanaDevelopment.adTempus.Client.MessageTypeEnum.mtInfo, 100975, "Result from script: """ & engine.ScriptResult.ToString() & """", SE_SCRIPT_HOST)
				End If
				Return ExitCodesEnum.Success
			Else
				log.Warn("Script execution failed")
				Return ExitCodesEnum.ScriptExecutionError
			End If

		Catch ex As Exception
			log.Fatal("Failed to run script", ex)
			Return ExitCodesEnum.InternalError
		End Try

	End Function

End Class
