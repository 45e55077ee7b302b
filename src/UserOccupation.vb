' Loads the building sites linked to one user through their site roles and sums them up as a
' count, the earliest start date and the latest end date. The caller sets User.Id, then calls
' Load. Load appends the rows it reads to BuildingSites and derives the three summary properties
' from that list. Failures are returned in the ResponseInfo instead of being thrown.
Imports System.Runtime.Serialization
Imports System.Text
Imports SSTools
Imports SSTools.LogHelper
Imports CALTADEX.Engine.Enumerations

<DataContract>
Public Class UserOccupation

    <DataMember>
    Public Property User As User

    <DataMember>
    Public Property BuildingSites As List(Of BuildingSite)

    <DataMember>
    Public Property BuildingSitesNumber As Integer = 0

    <DataMember>
    Public Property BuildingSitesMinStartDate As Date?


    <DataMember>
    Public Property BuildingSitesMaxEndDate As Date?


    ''' <summary>
    ''' Both objects are created here so that Load can read User.Id and add to BuildingSites
    ''' straight away. A DataContractSerializer deserialization does not run this constructor.
    ''' </summary>
    Public Sub New()
        Me.User = New User
        Me.BuildingSites = New List(Of BuildingSite)
    End Sub

    ''' <summary>
    ''' Requires User.Id to be set beforehand. Rows are appended to whatever BuildingSites already
    ''' holds, so the count and the date range cover every site in the list, not only the ones read
    ''' by this call.
    ''' </summary>
    Public Function Load() As SSTools.LogHelper.ResponseInfo
        Dim info As New SSTools.LogHelper.ResponseInfo
        Dim sql As New StringBuilder

        Try

            ' DISTINCT collapses the repeated site rows that the role join produces when the user
            ' holds several roles on the same site.
            sql.AppendLine("SELECT distinct ")
            sql.AppendLine("dbo.BuildingSites.BuildingSiteId, dbo.BuildingSites.Description, dbo.BuildingSites.DescriptionShort, dbo.BuildingSites.StartDate, dbo.BuildingSites.EndDate, dbo.Users.Name, dbo.Users.Surname, dbo.Users.UserId ")
            sql.AppendLine("FROM dbo.BuildingSites INNER JOIN
                         dbo.UsersBuildingSiteRoles ON dbo.BuildingSites.BuildingSiteId = dbo.UsersBuildingSiteRoles.BuildingSiteId INNER JOIN
                         dbo.Users ON dbo.UsersBuildingSiteRoles.UserId = dbo.Users.UserId ")
            sql.AppendLine("WHERE (dbo.Users.UserId = @uid) ")
            sql.AppendLine("ORDER BY dbo.BuildingSites.StartDate ")

            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)


                cn.Open()

                Using cmd As New SqlClient.SqlCommand(sql.ToString, cn)
                    cmd.Parameters.AddWithValue("uid", Me.User.Id) 'necessario per individuare queste persone
                    cmd.CommandText = sql.ToString
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()

                        If dr.HasRows Then

                            While dr.Read

                                Dim s As New BuildingSite
                                With s
                                    .Id = dr.Item("buildingsiteid")
                                    .Description = dr.Item("description")
                                    .DescriptionShort = dr.Item("descriptionShort")
                                    ' DBNull cannot be assigned to a date, so a null column is
                                    ' turned into Nothing before assignment.
                                    .StartDate = If(IsDBNull(dr.Item("startdate")), Nothing, dr.Item("startdate"))
                                    .EndDate = If(IsDBNull(dr.Item("enddate")), Nothing, dr.Item("enddate"))
                                End With

                                BuildingSites.Add(s)

                            End While
                        End If
                    End Using
                End Using
            End Using

            If IsNothing(BuildingSites) Then
                BuildingSites = New List(Of BuildingSite)
            End If

            ' Taken from the whole list after the loop, so it also includes sites added before
            ' Load ran. Example: three rows read into an empty list give 3.
            Me.BuildingSitesNumber = BuildingSites.Count

            Dim dt As Date?

            ' dt is only a probe. When Min yields a date, that earliest start becomes the
            ' property; otherwise the property is cleared to Nothing.
            dt = BuildingSites.Min(Function(x) x.StartDate)
            If dt.HasValue Then
                Me.BuildingSitesMinStartDate = BuildingSites.Min(Function(x) x.StartDate)
            Else
                Me.BuildingSitesMinStartDate = Nothing
            End If

            ' Same pattern for the latest end date. With end dates on two sites, the later one is
            ' kept.
            dt = BuildingSites.Max(Function(x) x.EndDate)
            If dt.HasValue Then
                Me.BuildingSitesMaxEndDate = BuildingSites.Max(Function(x) x.EndDate)
            Else
                Me.BuildingSitesMaxEndDate = Nothing
            End If


        Catch ex As Exception
            ' A failed connection, a missing column or a bad conversion ends here. Properties set
            ' before the failure keep their values.
            info.SetFromException(ex)
        End Try

        Return info

    End Function

End Class
