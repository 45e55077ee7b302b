' Serializable weather entry with two ways of reading the Weather table. Compile copies the
' current reader row into the instance. GetDescription looks up one description by id on its own
' connection. Compile reports failures in a ResponseInfo, while GetDescription only ever returns a
' string.
Imports System.Runtime.Serialization

<DataContract()>
Public Class Weather
    <DataMember()>
    Public Property Id As Integer
    <DataMember()>
    Public Property Description As String

    Function Compile(dr As SqlClient.SqlDataReader) As SSTools.LogHelper.ResponseInfo
        Dim response As New SSTools.LogHelper.ResponseInfo
        Try
            ' A missing column or a DBNull throws here and comes back as an error response,
            ' possibly after Id has already been set.
            Me.Id = dr.Item("weatherId")
            Me.Description = dr.Item("Description")

        Catch ex As Exception
            response.SetFromException(ex)
        End Try
        Return response
    End Function

    Public Shared Function GetDescription(weatherId As Integer) As String
        ' Passing "" makes an unmatched id and a failed lookup both return an empty string.
        Return GetDescription(weatherId, "")
    End Function
    Public Shared Function GetDescription(weatherId As Integer, noFoundText As String) As String
        Dim output As String = String.Empty
        Dim sb As New Text.StringBuilder
        Try

            sb.AppendLine(vbCrLf & "SELECT " & vbCrLf &
                          "    [WeatherId]" & vbCrLf &
                          "    ,[Description]" & vbCrLf &
                          "FROM [dbo].[Weather]" & vbCrLf &
                          "where WeatherId = @WeatherId " & vbCrLf)

            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand(sb.ToString, cn)
                    cmd.Parameters.AddWithValue("@WeatherId", weatherId)
                    cmd.CommandText = sb.ToString
                    Using dr = cmd.ExecuteReader
                        If dr.HasRows Then
                            Do While dr.Read
                                ' Concatenating with "" turns a DBNull description into an empty
                                ' string; if several rows match, the last one wins.
                                output = "" & dr.Item("Description")
                            Loop
                        Else
                            ' A Nothing fallback text yields "" instead.
                            If Not IsNothing(noFoundText) Then
                                output = noFoundText
                            Else
                                output = ""
                            End If
                        End If

                    End Using
                End Using

            End Using

        Catch ex As Exception
            ' Any exception yields "", the same result as an unmatched id under the one-argument
            ' overload.
            output = ""
        End Try
        Return output
    End Function
End Class
