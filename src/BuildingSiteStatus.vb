' Maps the current data-reader row's StatusId and Description columns onto a status, reporting any
' read or conversion failure through the returned ResponseInfo instead of throwing.
Imports System.Runtime.Serialization

<DataContract> Public Class BuildingSiteStatus

    <DataMember> Public Property Id As Integer
    <DataMember> Public Property Description As String

    Public Function Compile(dr As SqlClient.SqlDataReader) As SSTools.LogHelper.ResponseInfo
        Dim resp As New SSTools.LogHelper.ResponseInfo

        Try
            Id = dr("StatusId")
            Description = dr("Description")

        Catch ex As Exception
            resp.SetFromException(ex)
        End Try

        Return resp
    End Function

End Class
