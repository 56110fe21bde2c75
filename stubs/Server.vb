' Stand-in for the scheduler's server library, which no registry serves. The engine opens a job
' session from a session file (the token is its path); everything reported to the session is
' appended, one line each, to TOKEN.log, and captured files are saved under TOKEN.files.
Imports System.IO
Imports ArcanaDevelopment.adTempus.Client

Namespace Global.ArcanaDevelopment.adTempus.Server

    Public Interface Engine
        Function GetJobSupport(token As String) As IJobSupport
    End Interface

    Public Class EngineClass
        Implements Engine

        ''' <summary>Nothing when no session file has that path.</summary>
        Public Function GetJobSupport(token As String) As IJobSupport Implements Engine.GetJobSupport
            Dim sessionFile As String = Path.GetFullPath(token)
            If Not File.Exists(sessionFile) Then Return Nothing
            Return New JobSession(sessionFile)
        End Function
    End Class

    Friend Class JobSession
        Implements IJobSupport, IApplicationIntegration

        Private ReadOnly session As XElement
        Private ReadOnly sessionFile As String
        Private succeeded As Boolean
        Private result As Integer
        Private resultMessage As String = ""

        Public Sub New(sessionFile As String)
            Me.sessionFile = sessionFile
            session = XDocument.Load(sessionFile).Root
        End Sub

        Private Sub Report(ParamArray parts() As Object)
            File.AppendAllText(sessionFile & ".log", String.Join(vbTab, parts) & Environment.NewLine)
        End Sub

        Public ReadOnly Property ApplicationIntegration As IApplicationIntegration Implements IJobSupport.ApplicationIntegration
            Get
                Return Me
            End Get
        End Property

        ''' <summary>The licence: this stand-in grants no feature.</summary>
        Public ReadOnly Property BaseFeatures As Integer Implements IJobSupport.BaseFeatures
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property JobID As String Implements IApplicationIntegration.JobID
            Get
                Return session.@jobID
            End Get
        End Property

        Public ReadOnly Property StepNumber As Integer Implements IApplicationIntegration.StepNumber
            Get
                Return CInt(session.@stepNumber)
            End Get
        End Property

        Public Function GetObject(oid As String) As Object Implements IJobSupport.GetObject
            For Each element As XElement In session.Elements()
                If element.@oid <> oid Then Continue For
                If element.Name = "script" Then Return New StoredScript(element)
                If element.Name = "task" Then Return New StoredTask(element)
            Next
            Return Nothing
        End Function

        Public Sub LogMessage(messageType As MessageTypeEnum, messageClass As Integer, messageCode As Integer, message As String) Implements IJobSupport.LogMessage
            Report("LogMessage", messageType, messageClass, messageCode, message)
        End Sub

        Public Sub DoActions(eventID As JobEventEnum, customEventID As String, resultValue As String, message As String) Implements IJobSupport.DoActions
            Report("DoActions", eventID, customEventID, resultValue, message)
        End Sub

        Public Sub CaptureFileData(data() As Byte, fileName As String, originalPath As String, fileDate As Date) Implements IApplicationIntegration.CaptureFileData
            Dim folder As String = Directory.CreateDirectory(sessionFile & ".files").FullName
            File.WriteAllBytes(Path.Combine(folder, fileName), data)
            Report("CaptureFileData", fileName, originalPath, data.Length)
        End Sub

        Public Property TaskSucceeded As Boolean Implements IJobSupport.TaskSucceeded
            Get
                Return succeeded
            End Get
            Set(value As Boolean)
                succeeded = value
                Report("TaskSucceeded", value)
            End Set
        End Property

        Public Property ExecutionResult As Integer Implements IJobSupport.ExecutionResult
            Get
                Return result
            End Get
            Set(value As Integer)
                result = value
                Report("ExecutionResult", value)
            End Set
        End Property

        Public Property ErrorMessage As String Implements IJobSupport.ErrorMessage
            Get
                Return resultMessage
            End Get
            Set(value As String)
                resultMessage = value
                Report("ErrorMessage", value)
            End Set
        End Property
    End Class

    ''' <summary>An element of the session file that carries an oid attribute.</summary>
    Friend Class StoredObject
        Implements IADTIndependentObject

        Protected ReadOnly element As XElement

        Public Sub New(element As XElement)
            Me.element = element
        End Sub

        Public ReadOnly Property OID As String Implements IADTIndependentObject.OID
            Get
                Return element.@oid
            End Get
        End Property
    End Class

    Friend Class StoredScript
        Inherits StoredObject
        Implements IScript

        Public Sub New(element As XElement)
            MyBase.New(element)
        End Sub

        Public ReadOnly Property ScriptLanguage As String Implements IScript.ScriptLanguage
            Get
                Return element.@language
            End Get
        End Property

        Public ReadOnly Property ScriptText As String Implements IScript.ScriptText
            Get
                Return element.Value
            End Get
        End Property

        Public Function GetDescription() As String Implements IScript.GetDescription
            Return element.@description
        End Function
    End Class

    Friend Class StoredTask
        Inherits StoredObject
        Implements ICustomTask

        Public Sub New(element As XElement)
            MyBase.New(element)
        End Sub

        Public ReadOnly Property CustomTaskTypeID As String Implements ICustomTask.CustomTaskTypeID
            Get
                Return element.@type
            End Get
        End Property

        Public ReadOnly Property TaskDescription As String Implements ICustomTask.TaskDescription
            Get
                Return element.@description
            End Get
        End Property

        Public ReadOnly Property TaskDefinition As String Implements ICustomTask.TaskDefinition
            Get
                Return element.<definition>.Value
            End Get
        End Property

        Public ReadOnly Property ReferencedObjects As IIndependentObjects Implements ICustomTask.ReferencedObjects
            Get
                Dim references As New ObjectList
                For Each reference As XElement In element.<reference>
                    references.Add(New StoredObject(reference))
                Next
                Return references
            End Get
        End Property
    End Class

    Friend Class ObjectList
        Inherits List(Of IADTIndependentObject)
        Implements IIndependentObjects
    End Class

End Namespace
