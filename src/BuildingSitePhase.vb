' Fills a site-phase record from the current row of an open SQL data reader, handing the phase
' columns to Phase.Compile; exceptions end up in the returned ResponseInfo instead of being
' thrown.
Imports System.Runtime.Serialization

<DataContract> Public Class BuildingSitePhase

    <DataMember> Public Property BuildingSiteId As Integer
    <DataMember> Public Property Phase As New Phase
    <DataMember> Public Property PhaseStatus As New PhaseStatus

    Public Function Compile(dr As SqlClient.SqlDataReader) As SSTools.LogHelper.ResponseInfo
        Dim resp As New SSTools.LogHelper.ResponseInfo

        Try
            BuildingSiteId = dr("BuildingSiteId")
            resp = Phase.Compile(dr)
            ' A null status id becomes 0, and concatenating with an empty string turns a null
            ' description into an empty one.
            PhaseStatus.Id = If(IsDBNull(dr("PhaseStatusId")), 0, dr("PhaseStatusId"))
            PhaseStatus.Description = "" & dr("PhaseStatusDescription")

        Catch ex As Exception
            resp.SetFromException(ex)
        End Try

        Return resp
    End Function

End Class
