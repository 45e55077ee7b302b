' Holds one link with its description for a building site as a serializable data contract and
' fills itself from a reader row.
Imports SSTools
Imports SSTools.LogHelper
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports SSTools.DatabaseHelper

<DataContract>
Public Class BuildingSiteLink

    <DataMember>
    Public Property Id As Integer
    <DataMember>
    Public Property BuildingSiteId As Integer
    <DataMember>
    Public Property Link As String
    <DataMember>
    Public Property Description As String


    ''' <summary>
    ''' A missing column or null value throws. The exception goes into the response, leaving fields
    ''' read earlier set.
    ''' </summary>
    Public Function Compile(ByVal dr As SqlClient.SqlDataReader) As LogHelper.ResponseInfo
        Dim resp As New LogHelper.ResponseInfo()

        Try

            Me.Id = dr("linkid")
            Me.BuildingSiteId = dr("BuildingSiteId")
            Me.Link = dr("Link")
            Me.Description = dr("Description")
        Catch ex As Exception
            resp.SetFromException(ex)
        End Try

        Return resp
    End Function

End Class
