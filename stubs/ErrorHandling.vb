' Stand-in for the scheduler maker's error-handling library, which no registry serves: the
' messages and result sets that the script engine returns.
Namespace Global.ArcanaDevelopment.ErrorHandling

    ''' <summary>Ordered by severity: mtInfo &lt; mtWarning &lt; mtError.</summary>
    Public Enum MessageTypeEnum
        mtInfo
        mtWarning
        mtError
    End Enum

    Public Class Message
        Public ReadOnly Property MessageType As MessageTypeEnum
        Public ReadOnly Property Message As String

        Public Sub New(messageType As MessageTypeEnum, message As String)
            Me.MessageType = messageType
            Me.Message = message
        End Sub
    End Class

    Public Class ResultSet
        Inherits List(Of Message)

        ''' <summary>The highest MessageType in the set; mtInfo for an empty set.</summary>
        Public ReadOnly Property HighestSeverity As MessageTypeEnum
            Get
                Return If(Count = 0, MessageTypeEnum.mtInfo, Me.Max(Function(m) m.MessageType))
            End Get
        End Property
    End Class

End Namespace
