''' <summary>
''' Serializable data contract that bundles a response status with a boolean, an integer, a decimal
''' and a text value, so one call can return any of these typed results.
''' </summary>
<System.Runtime.Serialization.DataContract>
Public Class SSToolsVariable

#Region "Properties"

    <System.Runtime.Serialization.DataMember>
    Property Status As New SSTools.LogHelper.ResponseInfo

    <System.Runtime.Serialization.DataMember>
    Property [Boolean] As Boolean

    <System.Runtime.Serialization.DataMember>
    Property IntNumber As Integer

    <System.Runtime.Serialization.DataMember>
    Property DecNumber As Decimal

    <System.Runtime.Serialization.DataMember>
    Property Text As String

#End Region

End Class
