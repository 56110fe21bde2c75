' Finds a COM object registered in the running object table by comparing each entry's display name
' with a tag; Module1 uses it to look up a job session by its ID. Returns Nothing when the table
' can't be opened or no name matches.
Option Compare Text

Imports log4net
Imports System.Runtime.InteropServices.ComTypes

Module interop
    Private ReadOnly log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    Public Function GetInterfaceFromROT(ByVal tag As String) As Object
        Dim prot As IRunningObjectTable = Nothing
        Dim res As Object = Nothing
        Dim ret As Integer

        '  Grab a read-only handle to the running object table
        ret = GetRunningObjectTable(0, prot)

        If 0 <> ret Then
            log.Error("Failed to get ROT: " & ret)
            Return Nothing
        End If

        '  Enumerate the running object table
        Dim enumMoniker As IEnumMoniker = Nothing
        Dim monikers(1) As IMoniker
        Dim bctx As IBindCtx = Nothing
        Dim name As String = ""

        prot.EnumRunning(enumMoniker)

        Dim fetched As New IntPtr
        While enumMoniker.Next(1, monikers, fetched) = 0 And Not monikers(0) Is Nothing
            CreateBindCtx(0, bctx)
            monikers(0).GetDisplayName(bctx, Nothing, name)

            ' Option Compare Text makes this comparison case-insensitive.
            If name = tag Then
                prot.GetObject(monikers(0), res)
                Return res
            End If

            ' Cleared so that an empty fetch leaves Nothing here and ends the loop.
            monikers(0) = Nothing
        End While

        ' No matches
        Return Nothing
    End Function

    Declare Function GetRunningObjectTable Lib "ole32.dll" (ByVal reserved As Integer, ByRef prot As Runtime.InteropServices.ComTypes.IRunningObjectTable) As Integer

    Declare Function CreateBindCtx Lib "ole32.dll" (ByVal reserved As Integer, ByRef bindCtx As Runtime.InteropServices.ComTypes.IBindCtx) As Integer
End Module
