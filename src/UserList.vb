' Loads one page of users from the database into a serializable list that implements the
' pagination interface, and can also load each user's occupation. Load builds the SQL in steps:
' base columns from fnUsers_GetUsers with a left join to user roles, optional inner joins picked
' by the search parameters, then filters and ordering. It hands that text to
' GlobalFunctions.AddPagination before running it. Rows are merged by user id, so a user who spans
' several role rows appears once with the roles attached. LoadOccupation runs only after a
' successful Load and reads the Items that Load filled.
Imports System.Runtime.Serialization
Imports CALTADEX.Engine.WCF
Imports SSTools

''' <summary>
''' User list
''' </summary>
<System.Runtime.Serialization.DataContract()>
Public Class UserList
	Implements IPaginationList(Of User)

	''' <summary>
	''' Users
	''' </summary>
	<DataMember()>
	Public Property Items As List(Of User) Implements IPaginationList(Of User).Items

	''' <summary>
	''' User occupacy items
	''' </summary>
	<DataMember()>
	Public Property OccupationItems As List(Of UserOccupation)

	''' <summary>
	''' Total number of items
	''' </summary>
	<DataMember()>
	Public Property TotalItems As Integer Implements IPaginationList(Of User).TotalItems

	''' <summary>
	''' Current page
	''' </summary>
	<DataMember()>
	Public Property Page As Integer

	''' <summary>
	''' Page size
	''' </summary>
	<DataMember()>
	Public Property PageSize As Integer

	''' <summary>
	''' Object language
	''' </summary>
	<DataMember()>
	Public Property LanguageCode As String

	''' <summary>
	''' Class constructor
	''' </summary>
	''' <param name="langCode">Object language</param>
	Public Sub New(langCode As String)
		' The language code is passed to every User that Load creates. Both lists are created here
		' so that Load and LoadOccupation can add to them without null checks.
		LanguageCode = langCode
		Items = New List(Of User)
		OccupationItems = New List(Of UserOccupation)
	End Sub

	''' <summary>
	''' Loading user list
	''' </summary>
	''' <param name="userParams">Searching parameters</param>
	Public Function Load(userParams As UserList_SearchParameters, pagination As PaginationClass) As LogHelper.ResponseInfo
		Dim result As New LogHelper.ResponseInfo
		Dim strSQL As New System.Text.StringBuilder
		Try
			' Each column is selected by name from the function's alias, and the outer query from
			' AddPagination selects from this inner result.
			strSQL.AppendLine("SELECT distinct TOP 100 PERCENT ")
			strSQL.AppendLine(" fnUsers_GetUsers_1.UserId ")
			strSQL.AppendLine(",fnUsers_GetUsers_1.Name ")
			strSQL.AppendLine(",fnUsers_GetUsers_1.Surname ")
			strSQL.AppendLine(",fnUsers_GetUsers_1.Username ")
			strSQL.AppendLine(",fnUsers_GetUsers_1.Password ")
			strSQL.AppendLine(",fnUsers_GetUsers_1.Email ")
			strSQL.AppendLine(",fnUsers_GetUsers_1.Phone ")
			strSQL.AppendLine(",fnUsers_GetUsers_1.Note ")
			strSQL.AppendLine(",fnUsers_GetUsers_1.StatusId ")
			strSQL.AppendLine(",fnUsers_GetUsers_1.StatusDescription ")
			strSQL.AppendLine(",fnUsers_GetUsers_1.EmailUsername ")
			strSQL.AppendLine(",fnUsers_GetUsers_1.EmailPassword ")
			strSQL.AppendLine(",fnUsers_GetUsers_1.CarsId ")
			strSQL.AppendLine(",fnUsers_GetUsers_1.Profession ")
			strSQL.AppendLine(",fnUsers_GetUsers_1.CloudViewMode ")

			strSQL.AppendLine(" FROM dbo.fnUsers_GetUsers() AS fnUsers_GetUsers_1 LEFT JOIN dbo.UsersRoles ON fnUsers_GetUsers_1.UserId = dbo.UsersRoles.UserId ")

			' These inner joins drop users who have no link to the given building site, calendar
			' date or chat. The later filters use the aliases ubsr, cdp and chatp, so each join
			' must be added whenever its filter is.
			If (Not userParams Is Nothing AndAlso userParams.BuildingSiteId > 0) Then
				strSQL.AppendLine("inner join UsersBuildingSiteRoles as ubsr on ubsr.UserId = fnUsers_GetUsers_1.UserId ")
			End If

			If (Not userParams Is Nothing AndAlso userParams.CalendarDateId > 0) Then
				strSQL.AppendLine("inner join CalendarDatesParticipants as cdp on cdp.UserId = fnUsers_GetUsers_1.UserId ")
			End If
			If (Not userParams Is Nothing AndAlso userParams.ChatId > 0) Then
				strSQL.AppendLine("inner join QChatUserBuildingSites as chatp on chatp.UserId = fnUsers_GetUsers_1.UserId ")
			End If


			' "1=1" lets every later filter start with "and" whatever the combination of filters.
			strSQL.AppendLine(" where 1=1 ")


			Dim orderBy As String = " ORDER BY "
			' Only NAME and SURNAME are accepted, in any case. Any other value, such as "email",
			' falls back to NAME and is written back into the caller's pagination object.
			Select Case pagination.OrderField.ToUpper()
				Case "NAME"
					orderBy = orderBy & "NAME"
				Case "SURNAME"
					orderBy = orderBy & "SURNAME"
				Case Else
					pagination.OrderField = "NAME"
					orderBy = orderBy & "NAME"
			End Select
			If Not pagination.OrderAsc Then
				orderBy = orderBy & " DESC"
			End If

			Using conn As New System.Data.SqlClient.SqlConnection(CALTADEX.Engine.SettingsManager.ConnectionStrings.CALTADEX2_0)
				conn.Open()
				' The command is created with partial text. Filters are still appended to strSQL
				' afterwards, and CommandText is replaced below with the full paginated text, so
				' those later filters do take effect.
				Using cmd As New System.Data.SqlClient.SqlCommand(strSQL.ToString(), conn)
					If (Not userParams.UserIds Is Nothing AndAlso userParams.UserIds.Count > 0) Then
						' The ids are integers joined with commas, for example {3, 7} gives "IN
						' (3,7)".
						strSQL.AppendLine("and fnUsers_GetUsers_1.userid IN (" & String.Join(",", userParams.UserIds) & ") ")
					End If

					If (Not userParams.Name Is Nothing AndAlso userParams.Name.Length > 0) Then
						strSQL.AppendLine("and Name like '%' + @Name + '%' ")
						cmd.Parameters.AddWithValue("@name", userParams.Name)
					End If

					If (Not userParams.Surname Is Nothing AndAlso userParams.Surname.Length > 0) Then
						strSQL.AppendLine("and Surname like '%' + @Surname + '%' ")
						cmd.Parameters.AddWithValue("@Surname", userParams.Surname)
					End If

					If (Not userParams.Mail Is Nothing AndAlso userParams.Mail.Length > 0) Then
						strSQL.AppendLine("and eMail like '%' + @Mail + '%' ")
						cmd.Parameters.AddWithValue("@Mail", userParams.Mail)
					End If

					If (Not userParams.Status Is Nothing AndAlso userParams.Status.Count > 0) Then
						strSQL.AppendLine("and fnUsers_GetUsers_1.StatusId IN (" & String.Join(",", userParams.Status.Select(Function(x) x.Id).ToArray) & ") ")
					End If

					If (Not userParams.Roles Is Nothing AndAlso userParams.Roles.Items.Count > 0) Then
						' This filters on the left-joined UsersRoles row, so only users holding at
						' least one of the listed roles remain.
						strSQL.AppendLine("and UsersRoles.RoleId IN (" & String.Join(",", userParams.Roles.Items.Select(Function(x) x.Id).ToArray) & ")  ")
					End If

					If (userParams.BuildingSiteId > 0) Then
						strSQL.AppendLine("and ubsr.BuildingSiteId = @BuildingSiteId ")
						cmd.Parameters.AddWithValue("@BuildingSiteId", userParams.BuildingSiteId)
					End If
					If (userParams.CalendarDateId > 0) Then
						strSQL.AppendLine("and cdp.DateId = @DateId ")
						cmd.Parameters.AddWithValue("@DateId", userParams.CalendarDateId)
					End If

					If (Not userParams Is Nothing AndAlso userParams.ChatId > 0) Then
						strSQL.AppendLine("and chatp.ChatId = @ChatId ")
						cmd.Parameters.AddWithValue("@ChatId", userParams.ChatId)
						' In the chat case the outer select is DISTINCT and does not list
						' UsersRoles.RoleId, unlike the other branch.
						cmd.CommandText = GlobalFunctions.AddPagination(strSQL.ToString(), orderBy, pagination, "DISTINCT tblnumerata.*, tblconteggio.* from", " LEFT JOIN dbo.UsersRoles ON tblnumerata.UserId = dbo.UsersRoles.UserId ")
					Else
						cmd.CommandText = GlobalFunctions.AddPagination(strSQL.ToString(), orderBy, pagination, "tblnumerata.*, tblconteggio.*, UsersRoles.RoleId from", " LEFT JOIN dbo.UsersRoles ON tblnumerata.UserId = dbo.UsersRoles.UserId ")
					End If


					Using rdr As System.Data.SqlClient.SqlDataReader = cmd.ExecuteReader
						If rdr.HasRows Then
							Dim roleList As New UserRoleList
							' All roles are loaded once with default parameters. Role ids from the
							' rows are matched against this list instead of loading each role
							' separately.
							roleList.Load(New UserRoleList_SearchParameters, New PaginationClass)
							Dim userDict As New Dictionary(Of Integer, User)
							While rdr.Read()
								Dim u As User
								' The left join to UsersRoles can return one row per role of a
								' user. Only the first row for a user id builds the User; later
								' rows only add roles to it.
								If (Not userDict.ContainsKey(rdr("UserId"))) Then
									u = New User(LanguageCode)
									result = u.CompileBaseData(rdr)
									If result.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then
										Return result
									End If
									Items.Add(u)
									userDict.Add(u.Id, u)
									' Prefixing "0" before the implicit conversion to Integer
									' keeps the numeric value unchanged, for example 37 becomes
									' "037", which converts to 37.
									TotalItems = "0" & rdr("totalRecords")
								End If

								' The RoleId column may be missing from the result, as in the chat
								' select, so it is checked before it is read.
								If (GlobalFunctions.isFieldInDataReader(rdr, "RoleId")) Then
									If (rdr("RoleId") IsNot DBNull.Value) Then
										u = userDict(rdr("UserId"))
										Dim role As UserRole = roleList.Items.Find(Function(x) x.Id = rdr("RoleId"))
										If (role IsNot Nothing) Then
											u.Roles.Items.Add(role)
										End If
									End If
								End If
							End While
						Else
							TotalItems = 0
						End If
						Page = pagination.Page
						PageSize = pagination.PageSize
					End Using
				End Using
			End Using

			' Occupation loading runs only if the user load succeeded and the caller asked for it.
			If (result.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK AndAlso userParams IsNot Nothing AndAlso userParams.LoadAlsoUserOccupation) Then
				result = LoadOccupation()
			End If

		Catch ex As Exception
			result.SetFromException(ex)
		End Try
		Return result
	End Function

	Private Function LoadOccupation() As LogHelper.ResponseInfo
		Dim response As New LogHelper.ResponseInfo
		Try
			Dim item As UserOccupation
			' One UserOccupation is loaded per user in Items. The first failure is returned at
			' once, and the occupations already loaded stay in OccupationItems.
			For Each u As User In Me.Items
				item = New UserOccupation
				item.User = u
				response = item.Load()
				If response.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then
					Return response
				End If

				Me.OccupationItems.Add(item)
			Next
		Catch ex As Exception
			response.SetFromException(ex)
		End Try
		Return response
	End Function
End Class
