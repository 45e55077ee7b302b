' Two response classes without DataContract attributes. One returns a ReportList and exposes its
' status through Generic_Response. The other returns SummaryReports. Both constructors create
' every member, so callers can fill them directly without null checks.
Namespace WCF
Public Class ReportList_Response
    Implements Wcf.Generic_Response

    Public Property ResponseInfo As SSTools.LogHelper.ResponseInfo = New SSTools.LogHelper.ResponseInfo() Implements Wcf.Generic_Response.ResponseInfo
    Public Property Reports As ReportList

    Public Sub New()
        Me.ResponseInfo = New SSTools.LogHelper.ResponseInfo()
        Me.Reports = New ReportList
    End Sub

End Class

''' <summary>
''' Unlike ReportList_Response, this class does not implement Generic_Response, so code written
''' against that interface cannot reach its status.
''' </summary>
Public Class createWord_Response
    Public Property ResponseInfo As SSTools.LogHelper.ResponseInfo = New SSTools.LogHelper.ResponseInfo()
    Public Property summary As SummaryReports

    Public Sub New()
        Me.ResponseInfo = New SSTools.LogHelper.ResponseInfo()
        Me.summary = New SummaryReports
    End Sub
End Class
End Namespace
