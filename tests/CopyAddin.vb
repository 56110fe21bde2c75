Imports System.IO
Imports System.Threading.Tasks
Imports ArcanaDevelopment.adTempus.AddinSupport
Imports ArcanaDevelopment.adTempus.AddinSupport.Server
Imports ArcanaDevelopment.adTempus.Client

''' <summary>
''' A task add-in of the tests' own: its executor captures the file that the definition names and
''' reports through every member of the context it is given.
''' </summary>
Public Class CopyBroker
    Inherits CustomTaskBroker

    ''' <summary>
    ''' The definition text is taken as the path of the file to capture.
    ''' </summary>
    Public Overrides Function CreateInstance(definition As String) As CustomTaskInstance
        Return New CopyInstance With {.SourceFile = definition}
    End Function

    Public Overrides Function CreateExecutor(context As AddinServerContext, instance As CustomTaskInstance) As CustomTaskExecutor
        ' The cast needs an instance that this broker's CreateInstance made; any other
        ' CustomTaskInstance throws InvalidCastException.
        Return New CopyExecutor With {.Context = context, .SourceFile = CType(instance, CopyInstance).SourceFile}
    End Function
End Class

Public Class CopyInstance
    Inherits CustomTaskInstance
    Public SourceFile As String
End Class

Public Class CopyExecutor
    Inherits CustomTaskExecutor

    Public Context As AddinServerContext
    Public SourceFile As String
    Private worker As Task
    Private referenceCount As Integer

    ''' <summary>
    ''' Start returns at once and the work runs on the thread pool. Wait and TaskSucceeded read
    ''' worker, so Start must come first.
    ''' </summary>
    Public Overrides Sub Start()
        worker = Task.Run(Sub()
                              ' The calls run in this order. If one throws, the task faults, the
                              ' later calls are skipped and referenceCount stays 0.
                              Context.LogMessage(MessageTypeEnum.mtInfo, 1, "Copying " & Context.ApplicationIntegration.JobID)
                              Context.CaptureFile(SourceFile)
                              Context.CaptureFile(File.ReadAllBytes(SourceFile), "copy.bin", Date.Now, SourceFile)
                              Context.DoActions(JobEventEnum.evtTaskSucceeded, "copied", "ok")
                              Context.DoCustomActions("CopyDone", "custom")
                              ' TaskResult reports how many referenced objects the host put in the
                              ' context.
                              referenceCount = Context.ReferencedObjects.Count
                          End Sub)
    End Sub

    Public Overrides Function Wait(milliseconds As Integer) As Boolean
        ' With -1 this waits without limit. If the task faulted, Task.Wait throws an
        ' AggregateException instead of returning.
        Return worker.Wait(milliseconds)
    End Function

    Public Overrides ReadOnly Property TaskSucceeded As Boolean
        Get
            ' The status is RanToCompletion only when the lambda finished without an exception.
            Return worker.Status = TaskStatus.RanToCompletion
        End Get
    End Property

    Public Overrides ReadOnly Property TaskResult As Integer
        Get
            Return referenceCount
        End Get
    End Property

    Public Overrides ReadOnly Property ResultMessage As String
        Get
            Return "Copied " & Path.GetFileName(SourceFile)
        End Get
    End Property
End Class
