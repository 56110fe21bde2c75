' Stand-in for the scheduler's add-in support library, which no registry serves: the types that
' a task add-in implements, and the context (AddinServerContext) that the job host hands it.
Imports ArcanaDevelopment.adTempus.AddinSupport.Server
Imports ArcanaDevelopment.adTempus.Client

Namespace Global.ArcanaDevelopment.adTempus.AddinSupport

    Public MustInherit Class AddinBroker
        ''' <summary>
        ''' The licence check. This stand-in of the licensing always refuses: no feature set,
        ''' key or add-in makes it pass.
        ''' </summary>
        Public Function FeatureAvailable(features As Integer) As Boolean
            Return False
        End Function
    End Class

    Public MustInherit Class CustomTaskBroker
        Inherits AddinBroker

        Public MustOverride Function CreateInstance(definition As String) As CustomTaskInstance
        Public MustOverride Function CreateExecutor(context As AddinServerContext, instance As CustomTaskInstance) As CustomTaskExecutor
    End Class

    ''' <summary>A task's settings, made by its broker from the stored definition.</summary>
    Public Class CustomTaskInstance
    End Class

    Public MustInherit Class CustomTaskExecutor
        Public MustOverride Sub Start()
        ''' <summary>False when the task was aborted; -1 waits with no timeout.</summary>
        Public MustOverride Function Wait(milliseconds As Integer) As Boolean
        Public MustOverride ReadOnly Property TaskSucceeded As Boolean
        Public MustOverride ReadOnly Property TaskResult As Integer
        Public MustOverride ReadOnly Property ResultMessage As String
    End Class

End Namespace

Namespace Global.ArcanaDevelopment.adTempus.AddinSupport.Server

    Public Interface AddinServerContext
        ReadOnly Property ApplicationIntegration As IApplicationIntegration
        ReadOnly Property ReferencedObjects As Dictionary(Of String, IADTIndependentObject)
        Sub DoActions(eventID As JobEventEnum, message As String, Optional resultValue As String = "")
        Sub DoCustomActions(customEventID As String, message As String, Optional resultValue As String = "")
        Sub LogMessage(severity As MessageTypeEnum, messageCode As Integer, message As String)
        Sub CaptureFile(fileName As String, Optional newFileName As String = "")
        Sub CaptureFile(fileContents() As Byte, fileName As String, fileDate As Date, Optional originalPath As String = "")
    End Interface

End Namespace
