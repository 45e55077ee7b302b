' Records a user's work day on a building site and refreshes the site's spent-days total in one
' SQL batch. The row keyed by site, date and user is updated if it exists, else inserted, with its
' day value computed by the database function fnBuildingSite_GetDayValue.
Imports System.Text

Public Class BuildingSiteWorkUserTime

	Public Property BuildingSiteId As Integer
	Public Property WorkDate As Date
	Public Property UserId As Integer
	Public Property DayValue As Double

	Public Function SetBuildingSiteWorkUserTime() As SSTools.LogHelper.ResponseInfo
		Dim resp As New SSTools.LogHelper.ResponseInfo

		Try

			Dim sb As New StringBuilder
			' An insert starts WorkedMinutes at 0 and an update leaves it untouched; the last
			' statement recomputes SpentDays after the upsert, so the total includes this day.
			sb.AppendLine("
IF EXISTS (SELECT BuildingSiteId FROM BuildingSitesWorkUserTime WHERE WorkDate = @WorkDate and UserId = @UserId and BuildingSiteId = @BuildingSiteId) 
BEGIN
	UPDATE [dbo].[BuildingSitesWorkUserTime]
	  SET 
	    [DayValue] = (select [dbo].[fnBuildingSite_GetDayValue](@BuildingSiteId, @UserId, @WorkDate))
	WHERE 
		[BuildingSiteId] = @BuildingSiteId
		and [WorkDate] = @WorkDate
		and [UserId] = @UserId
END
ELSE
BEGIN
	INSERT INTO [dbo].[BuildingSitesWorkUserTime]
           ([BuildingSiteId]
           ,[WorkDate]
           ,[UserId]
           ,[WorkedMinutes]
           ,[DayValue])
     VALUES
           (
				@BuildingSiteId
				,@WorkDate
				,@UserId
				,0
				,(select [dbo].[fnBuildingSite_GetDayValue](@BuildingSiteId, @UserId, @WorkDate))
		   )
END

--ora aggiorno nel cantiere il valore
update BuildingSites
	set SpentDays = [dbo].[fnBuildingSite_GetSpendDays](BuildingSiteId)
where BuildingSiteId = @BuildingSiteId
")

			Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
				cn.Open()
				Using cmd As New SqlClient.SqlCommand(sb.ToString, cn)
					cmd.Parameters.AddWithValue("@BuildingSiteId", Me.BuildingSiteId)
					' Only the date part is sent, so entries made at different times of the same
					' day hit the same row.
					cmd.Parameters.AddWithValue("@WorkDate", Me.WorkDate.Date)
					cmd.Parameters.AddWithValue("@UserId", Me.UserId)
					cmd.CommandText = sb.ToString
					cmd.ExecuteNonQuery()
				End Using
			End Using

		Catch ex As Exception
			resp.SetFromException(ex)
		End Try

		Return resp
	End Function

End Class
