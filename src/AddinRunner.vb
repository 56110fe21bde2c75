' Serves as the base for runners that need an add-in broker before they can work. LoadAddinBroker
' asks AddinManager for the broker by add-in ID, checks that the session's licensed features allow
' it, and returns Nothing on any failure after writing one job-log message that names the object
' being run. Derived classes supply the session and that description through the constructor.
Option Compare Text

Imports ArcanaDevelopment.adTempus.AddinManager
Imports ArcanaDevelopment.adTempus.AddinSupport
Imports ArcanaDevelopment.adTempus.AddinSupport.Server
Imports ArcanaDevelopment.adTempus.Client
Imports ArcanaDevelopment.adTempus.Server
Imports log4net

''' <summary>
''' Base for runners that load an add-in broker. Failures are reported to the job log under
''' SE_SCRIPT_HOST with the MC_ADDIN_ codes 905 to 907.
''' </summary>
Public MustInherit Class AddinRunner
    Private ReadOnly log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    Protected JobSupport As IJobSupport = Nothing
    ''' <summary>
    ''' Inserted after "The " in each failure message, so a description of "task" gives "The task
    ''' could not be executed because...".
    ''' </summary>
    Private objectDescription As String = ""

    Public Sub New(ByVal support As IJobSupport, ByVal objectType As String)
        JobSupport = support
        objectDescription = objectType
    End Sub

    Protected Function LoadAddinBroker(addinID As String) As AddinBroker
        Try
            Dim mgr As New AddinManager()
            Dim broker As AddinBroker

            Try
                broker = mgr.GetCustomTask(addinID)
            Catch ex As Exception
                log.Error("Failed to load addin broker", ex)
                LogNotConfigured()
                Return Nothing
            End Try
            If broker Is Nothing Then
                log.Warn("Broker not found")
                LogNotInstalled()
                Return Nothing
            End If

            ' This check reads the session's BaseFeatures, so JobSupport must be set; a Nothing
            ' session throws here and lands in the outer Catch.
            If Not broker.FeatureAvailable(JobSupport.BaseFeatures) Then
                log.Warn("Broker reports feature not available")
                LogNotLicensed()
                Return Nothing
            End If
            Return broker
        Catch ex As Exception
            log.Fatal("Failed to load object", ex)
            LogNotConfigured()
        End Try
    End Function

    ''' <summary>
    ''' Messages go through Module1.LogMessage, so they are dropped when the process has no session.
    ''' </summary>
    Protected Sub LogNotConfigured(Optional ByVal ex As Exception = Nothing)
        If ex Is Nothing Then
            LogMessage(MessageTypeEnum.mtProgramError, MC_ADDIN_LOAD_FAILURE, "The " & objectDescription & " could not be executed because a required software component is not configured correctly.", SE_SCRIPT_HOST)
        Else
            LogMessage(MessageTypeEnum.mtProgramError, MC_ADDIN_LOAD_FAILURE, "The " & objectDescription & " could not be executed because a required software component is not configured correctly. Additional information: " & ex.Message, SE_SCRIPT_HOST)
        End If
    End Sub

    Protected Sub LogNotInstalled()
        LogMessage(MessageTypeEnum.mtProgramError, MC_ADDIN_NOT_INSTALLED, "The " & objectDescription & " could not be executed because a required software component is not installed on this computer.", SE_SCRIPT_HOST)
    End Sub

    Protected Sub LogNotLicensed()
        LogMessage(MessageTypeEnum.mtProgramError, MC_ADDIN_NOT_LICENSED, "The " & objectDescription & " could not be executed because it is not licensed on this computer.", SE_SCRIPT_HOST)
    End Sub
End Class
