' Maps rows of the CloudPaths table to a serializable CloudPath object, keyed by the integer value
' of CloudSettingEnum stored in CloudPathId. LoadCloudPath reads one row into the instance through
' Compile. GetCloudPath returns only the trimmed Path of a row without building an object.
' SetCloudPath writes the instance back, inserting or updating depending on Id. Each method opens
' its own connection from SettingsManager and reports failures in a ResponseInfo instead of
' throwing, except GetCloudPath, which falls back to an empty string.
Imports System.Runtime.Serialization
Imports CALTADEX.Engine.CloudPath

''' <summary>
''' Under DataContract serialization only members marked DataMember are written, and that covers all
''' five properties.
''' </summary>
<DataContract()>
Public Class CloudPath

    ''' <summary>
    ''' Member values double as CloudPathId keys. Favourites is the only negative one, so an object
    ''' with that Id always goes down the insert branch of SetCloudPath.
    ''' </summary>
    Enum CloudSettingEnum
        Username = 1
        Password = 2
        BasePath = 50
        Documents = 60
        Projects = 70
        Security = 80
        PSC = 90
        Favourites = -10
    End Enum


    <DataMember()>
    Public Property Id As CloudSettingEnum

    <DataMember()>
    Public Property Code As String

    <DataMember()>
    Public Property Description As String

    <DataMember()>
    Public Property Path As String


    <DataMember()>
    Public Property [Order] As Integer

    ''' <summary>
    ''' Copies the current reader row into the properties in declaration order. A missing or
    ''' unconvertible column throws; properties assigned before that column keep their new values,
    ''' and the error is returned in ResponseInfo. On success the fresh ResponseInfo comes back
    ''' untouched.
    ''' </summary>
    Public Function Compile(dr As SqlClient.SqlDataReader) As SSTools.LogHelper.ResponseInfo
        Dim ris As New SSTools.LogHelper.ResponseInfo
        Try
            Me.Id = dr("CloudPathId")
            Me.Code = dr("Code")
            Me.Description = dr("Description")
            Me.Path = dr("Path").trim

            Me.Order = dr("Order")

        Catch ex As Exception
            ris.SetFromException(ex)
        End Try
        Return ris
    End Function

    ''' <summary>
    ''' Fills this instance from the row whose CloudPathId equals the enum value, for example 60 for
    ''' Documents, and leaves the column mapping to Compile.
    ''' </summary>
    Public Function LoadCloudPath(settingEnum As CloudSettingEnum) As SSTools.LogHelper.ResponseInfo
        Dim ris As New SSTools.LogHelper.ResponseInfo
        Dim sql As New System.Text.StringBuilder
        Try

            sql.AppendLine("select * ")
            sql.AppendLine("FROM [CloudPaths] ")

            sql.AppendLine("where CloudPathId = @CloudPathId ")


            Using c As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                c.Open()

                Using cmd As New SqlClient.SqlCommand(sql.ToString, c)

                    cmd.Parameters.AddWithValue("@CloudPathId", CInt(settingEnum))
                    cmd.CommandText = sql.ToString

                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                        ' If several rows match, the last one wins. If no row matches, the
                        ' properties stay unchanged and no error is reported. A row that fails to
                        ' compile returns its error.
                        While dr.Read

                            ris = Compile(dr)
                            If ris.StatusCode <> SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then Return ris

                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ris.SetFromException(ex)
        End Try
        Return ris
    End Function

    ''' <summary>
    ''' Ottengo il valore di una variabile di cloud.
    ''' </summary>
    ''' <param name="settingEnum">Settaggio da prendere.</param>
    Public Shared Function GetCloudPath(settingEnum As CloudSettingEnum) As String
        ' Runs the same query as LoadCloudPath but keeps only Path. The empty string is returned
        ' both when no row matches and when the connection, query or read throws. With several
        ' rows, the last one read wins.
        Dim settingValue As String = ""
        Dim sql As New System.Text.StringBuilder
        Try

            sql.AppendLine("select * ")
            sql.AppendLine("FROM [CloudPaths] ")

            sql.AppendLine("where CloudPathId = @CloudPathId ")


            Using c As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                c.Open()

                Using cmd As New SqlClient.SqlCommand(sql.ToString, c)

                    cmd.Parameters.AddWithValue("@CloudPathId", CInt(settingEnum))
                    cmd.CommandText = sql.ToString

                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                        While dr.Read

                            settingValue = "" & dr("Path").trim

                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            settingValue = ""
        End Try
        Return settingValue
    End Function


    ''' <summary>
    ''' Saves this instance. The update branch writes only Path to the row with the current Id, so
    ''' changes to Code, Description or Order reach the table only through an insert.
    ''' </summary>
    Public Function SetCloudPath() As SSTools.LogHelper.ResponseInfo
        Dim ris As New SSTools.LogHelper.ResponseInfo
        Dim sql As New System.Text.StringBuilder
        Try



            Using c As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                c.Open()

                Using cmd As New SqlClient.SqlCommand("", c)

                    ' Any Id of zero or below takes the insert branch, with that Id written as
                    ' CloudPathId. Id is then replaced by @@IDENTITY when the batch gives one.
                    If Id <= 0 Then
                        'se id = 0 insert 
                        sql.AppendLine("
INSERT INTO [dbo].[CloudPaths]
           ([CloudPathId]
           ,[Code]
           ,[Description]
           ,[Path]
           ,[Order])
     VALUES
           (@CloudPathId
           ,@Code
           ,@Description
           ,@Path
           ,@Order
);

SELECT @@IDENTITY; 
")

                    Else
                        'Else Update

                        sql.AppendLine("
UPDATE [dbo].[CloudPaths]
   SET --[CloudPathId] = @CloudPathId
      --,[Code] = @Code
      --,[Description] = @Description
      [Path] = @Path
      --,[Order] = @Order
where CloudPathId = @CloudPathId 
")

                    End If

                    ' All five parameters are bound in both branches, though the update text
                    ' references only @Path and @CloudPathId.
                    cmd.Parameters.AddWithValue("@CloudPathId", Id)
                    cmd.Parameters.AddWithValue("@Code", Code)
                    cmd.Parameters.AddWithValue("@Description", Description)
                    cmd.Parameters.AddWithValue("@Path", Path)
                    cmd.Parameters.AddWithValue("@Order", [Order])
                    cmd.CommandText = sql.ToString


                    ' The update does not check how many rows it touched, so an Id with no
                    ' matching row still returns the untouched ResponseInfo.
                    If Id > 0 Then
                        cmd.ExecuteNonQuery()
                    Else
                        ' ExecuteScalar reads the first column of the first row, which is the
                        ' value of the SELECT @@IDENTITY that ends the insert batch.
                        Dim newId = cmd.ExecuteScalar
                        If Not IsDBNull(newId) Then Me.Id = newId

                    End If


                End Using
            End Using
        Catch ex As Exception
            ris.SetFromException(ex)
        End Try
        Return ris
    End Function


End Class
