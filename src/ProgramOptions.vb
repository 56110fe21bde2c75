' Holds the command-line settings: each public field is bound by an attribute to a named argument,
' and the field names match those the script and task runners read.
Option Strict On
Option Explicit On

Imports ArcanaDevelopment.CommandLineParser

Friend Class ProgramOptions

	<CommandLineStringArgument("action", True)> Public Action As String = ""
	<CommandLineUsageSummary(False)> _
	<CommandLineBooleanArgument("debug", False, "Runs the program in debug mode")> Public Debug As Boolean = False

	<CommandLineStringArgument("session", False)> Public SessionID As String = ""

	''' <summary>
	''' Empty means not supplied; RunScript tries ControlFile first, then this ID, then
	''' ExternalDataFile.
	''' </summary>
	<CommandLineStringArgument("id", False)> Public ObjectID As String = ""

	<CommandLineStringArgument("control", False)> Public ControlFile As String = ""

	<CommandLineStringArgument("file", False)> Public ExternalDataFile As String = ""
	<CommandLineStringArgument("language", False)> Public ExternalScriptLanguage As String = ""
	<CommandLineStringArgument("mode", False)> Public Mode As String = ""
	''' <summary>
	''' Both default to True, so warnings are logged and do not stop a script from running unless
	''' turned off.
	''' </summary>
	<CommandLineBooleanArgument("logwarnings", False, "Logs warning messages from script compilation")> Public LogWarnings As Boolean = True
	<CommandLineBooleanArgument("ignorewarnings", False, "Run the script if warnings are encountered during compilation")> Public IgnoreWarnings As Boolean = True
	<CommandLineBooleanArgument("logresult", False, "Logs the script's result to the job log")> Public LogResult As Boolean = False
	<CommandLineBooleanArgument("interactive", False, "Determines whether the script is allowed to be interactive")> Public AllowUserInterface As Boolean = False

End Class
