' Adapts the current job session (an IJobSupport) to the AddinServerContext interface that add-ins
' call, so an add-in can raise job events, write to the job log, capture files and reach the
' objects the job references. Every member forwards to the session and does nothing, or returns
' Nothing, when the host was built without one. The log message class and the table of referenced
' objects are both fixed once, in the constructor.
Option Compare Text

Imports ArcanaDevelopment.adTempus.Server
Imports ArcanaDevelopment.adTempus.AddinSupport.Server
Imports ArcanaDevelopment.adTempus.Client
Imports System.IO

<Assembly: CLSCompliant(True)> 

Public Class AddinHost
    Implements AddinServerContext

    ' This class is an implementation of the interface that AddinBrokers know about.
    ' Keeping this class out of the adTempus server assembly prevents the assembly from
    ' being changed each time we modify the interface.

    Private jobSupport As IJobSupport
    ''' <summary>
    ''' This is only a starting value, because the only constructor always replaces it with the
    ''' caller's message class.
    ''' </summary>
    Private messageClass As Integer = 37
    Private addinReferencedObjects As New Dictionary(Of String, IADTIndependentObject)

    Public Sub New(ByVal support As IJobSupport, ByVal logMessageClass As Integer, ByVal references As IIndependentObjects)
        MyBase.New()
        jobSupport = support
        messageClass = logMessageClass
        If Not references Is Nothing Then
            For Each o As IADTIndependentObject In references
                ' A repeated OID makes Dictionary.Add throw, so construction fails; a Nothing
                ' collection just leaves the table empty.
                addinReferencedObjects.Add(o.OID, o)
            Next
        End If
    End Sub

    Public ReadOnly Property ApplicationIntegration() As IApplicationIntegration Implements AddinServerContext.ApplicationIntegration
        Get
            If jobSupport Is Nothing Then
                Return Nothing
            Else
                Return jobSupport.ApplicationIntegration
            End If
        End Get
    End Property

    Public Sub DoActions(ByVal eventID As JobEventEnum, ByVal message As String, Optional ByVal resultValue As String = "") Implements AddinServerContext.DoActions
        If jobSupport Is Nothing Then Return

        ' The session takes the custom event ID second and the message last, so the arguments are
        ' reordered here; standard events pass an empty custom ID.
        jobSupport.DoActions(eventID, "", resultValue, message)
    End Sub

    Public Sub DoActions(ByVal customEventID As String, ByVal message As String, Optional ByVal resultValue As String = "") Implements AddinServerContext.DoCustomActions
        If jobSupport Is Nothing Then Return

        ' All custom events travel as evtCustom and are told apart only by the customEventID
        ' string.
        jobSupport.DoActions(JobEventEnum.evtCustom, customEventID, resultValue, message)
    End Sub

    Public Sub LogMessage(ByVal severity As MessageTypeEnum, ByVal messageCode As Integer, ByVal message As String) Implements AddinServerContext.LogMessage
        If jobSupport Is Nothing Then Return

        ' Every add-in message goes out under the class chosen at construction, so the add-in
        ' supplies only severity and code.
        jobSupport.LogMessage(severity, messageClass, messageCode, message)
    End Sub

    Public Sub CaptureFile(ByVal fileName As String, Optional ByVal newFileName As String = "") Implements AddinServerContext.CaptureFile
        If jobSupport Is Nothing Then Return

        Dim fileData() As Byte
        Using stream As New FileStream(fileName, FileMode.Open, FileAccess.Read)
            ' The whole file is read into memory. CInt throws for files larger than
            ' Integer.MaxValue bytes, and an empty file gives ReDim fileData(-1), which is an
            ' empty array.
            Dim fileLength As Integer = CInt(stream.Length)

            ReDim fileData(fileLength - 1)

            stream.Read(fileData, 0, fileLength)
        End Using

        ' The file is recorded by its bare name, with the full path as its original location and
        ' the UTC last-write time as its date.
        jobSupport.ApplicationIntegration.CaptureFileData(fileData, Path.GetFileName(fileName), Path.GetFullPath(fileName), File.GetLastWriteTimeUtc(fileName))
    End Sub

    Public Sub CaptureFile(ByVal fileContents() As Byte, ByVal fileName As String, ByVal fileDate As Date, Optional ByVal originalPath As String = "") Implements AddinServerContext.CaptureFile
        If jobSupport Is Nothing Then Return

        jobSupport.ApplicationIntegration.CaptureFileData(fileContents, fileName, originalPath, fileDate)
    End Sub

    Public ReadOnly Property ReferencedObjects() As System.Collections.Generic.Dictionary(Of String, IADTIndependentObject) Implements AddinServerContext.ReferencedObjects
        Get
            ' This hands out the host's own dictionary, so the host sees any change an add-in
            ' makes to it.
            Return addinReferencedObjects
        End Get
    End Property
End Class
