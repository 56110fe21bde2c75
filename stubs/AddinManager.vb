' Stand-in for the scheduler's add-in manager, which no registry serves. An add-in ID is the
' assembly-qualified type name of the add-in's broker.
Imports ArcanaDevelopment.adTempus.AddinSupport

Namespace Global.ArcanaDevelopment.adTempus.AddinManager

    Public Class AddinManager
        ''' <summary>
        ''' Nothing when no such type is installed; throws when the type cannot be made into an
        ''' AddinBroker.
        ''' </summary>
        Public Function GetCustomTask(addinID As String) As AddinBroker
            Dim brokerType As Type = Type.GetType(addinID, False)
            If brokerType Is Nothing Then Return Nothing
            Return CType(Activator.CreateInstance(brokerType), AddinBroker)
        End Function
    End Class

End Namespace
