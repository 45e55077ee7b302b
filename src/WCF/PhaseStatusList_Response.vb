' Response carrying a phase-status list, which exposes its status through Generic_Response. It has
' no DataContract attribute, so the serializer falls back to its public read/write properties.
Namespace WCF
Public Class PhaseStatusList_Response
    Implements Wcf.Generic_Response

    Public Property ResponseInfo As SSTools.LogHelper.ResponseInfo = New SSTools.LogHelper.ResponseInfo() Implements Wcf.Generic_Response.ResponseInfo
    Public Property PhaseStatus As PhaseStatusList

    ''' <summary>
    ''' Creates the status and the list, replacing the ResponseInfo already made by the initializer,
    ''' so neither is Nothing.
    ''' </summary>
    Public Sub New()
        Me.ResponseInfo = New SSTools.LogHelper.ResponseInfo()
        Me.PhaseStatus = New PhaseStatusList
    End Sub

End Class
End Namespace
