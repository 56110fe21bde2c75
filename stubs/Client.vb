' Stand-in for the scheduler's client library, which no registry serves: the job-session
' interfaces and enumerations that the job host uses. Server.vb implements them over a session file.
<Assembly: CLSCompliant(True)>

Namespace Global.ArcanaDevelopment.adTempus.Client

    Public Enum MessageTypeEnum
        mtInfo
        mtWarning
        mtError
        mtProgramError
    End Enum

    Public Enum JobEventEnum
        evtTaskSucceeded
        evtTaskFailed
        evtCustom
    End Enum

    Public Interface IADTIndependentObject
        ReadOnly Property OID As String
    End Interface

    Public Interface IIndependentObjects
        Inherits IEnumerable(Of IADTIndependentObject)
    End Interface

    Public Interface IScript
        Inherits IADTIndependentObject
        ReadOnly Property ScriptLanguage As String
        ReadOnly Property ScriptText As String
        Function GetDescription() As String
    End Interface

    Public Interface ICustomTask
        Inherits IADTIndependentObject
        ReadOnly Property CustomTaskTypeID As String
        ReadOnly Property TaskDescription As String
        ReadOnly Property TaskDefinition As String
        ReadOnly Property ReferencedObjects As IIndependentObjects
    End Interface

    Public Interface IApplicationIntegration
        ReadOnly Property JobID As String
        ReadOnly Property StepNumber As Integer
        Sub CaptureFileData(data() As Byte, fileName As String, originalPath As String, fileDate As Date)
    End Interface

    Public Interface IJobSupport
        ReadOnly Property ApplicationIntegration As IApplicationIntegration
        ReadOnly Property BaseFeatures As Integer
        Property TaskSucceeded As Boolean
        Property ExecutionResult As Integer
        Property ErrorMessage As String
        Function GetObject(oid As String) As Object
        Sub LogMessage(messageType As MessageTypeEnum, messageClass As Integer, messageCode As Integer, message As String)
        Sub DoActions(eventID As JobEventEnum, customEventID As String, resultValue As String, message As String)
    End Interface

End Namespace
