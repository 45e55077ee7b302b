' Loads one configuration row from the Settings table into an instance. LoadSetting queries by
' code and passes each row to Compile, which copies the columns into the properties and reports
' cast failures through its returned response. GetSettingCode turns a settingEnum member into the
' code string that LoadSetting expects. SettingsManager.ConnectionStrings.CALTADEX2_0 must be set
' before loading.
Imports System.Data.SqlClient

<System.Runtime.Serialization.DataContract>
Public Class Setting

#Region "Fields"

    <System.Runtime.Serialization.DataMember>
    Public Property Description() As String

    <System.Runtime.Serialization.DataMember>
    Public Property Value() As String


    <System.Runtime.Serialization.DataMember>
    Public Property Code() As String


    <System.Runtime.Serialization.DataMember>
    Public Property Required() As Boolean


    ''' <summary>
    ''' Reads the Code, Description, Value and Required columns of the reader's current row. A
    ''' failed cast is caught into the returned response rather than thrown, and properties assigned
    ''' before the failure keep their new values.
    ''' </summary>
    Public Function Compile(ByVal dr As SqlDataReader) As SSTools.LogHelper.ResponseInfo

        Dim Response As New SSTools.LogHelper.ResponseInfo
        Try
            Code = CType(dr("Code"), String)
            Description = CType(dr("Description"), String)
            Value = CType(dr("Value"), String)
            Required = CType(dr("Required"), Boolean)


        Catch ex As Exception
            Response.SetFromException(ex)

        End Try

        Return Response

    End Function

    Public Enum settingEnum
        APP_VERSION = 10
        CLOUD_MINWIDTH = 20
    End Enum


#End Region

#Region "Methods"

    ''' <summary>
    ''' A value outside the two members, such as 30, matches no case and returns an empty string.
    ''' </summary>
    Public Function GetSettingCode(ByVal settingEnum As settingEnum)
        Dim settingCode As String = ""
        Select Case settingEnum
            Case Setting.settingEnum.APP_VERSION
                settingCode = "APP_VERSION"

            Case Setting.settingEnum.CLOUD_MINWIDTH
                settingCode = "CLOUD_MINWIDTH"

        End Select
        Return settingCode
    End Function

    Public Function LoadSetting(ByVal _Code As String) As SSTools.LogHelper.ResponseInfo

        Dim Response As New SSTools.LogHelper.ResponseInfo
        Dim SQL As New Text.StringBuilder

        Try
            SQL.AppendLine("select * ")
            SQL.AppendLine("FROM [Settings] ")
            SQL.AppendLine("where Code = @Code ")

            Using Cn As New SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                Cn.Open()
                Using cmd As New SqlCommand(SQL.ToString, Cn)
                    cmd.Parameters.AddWithValue("@Code", _Code)
                    cmd.CommandText = SQL.ToString
                    Using dr As SqlDataReader = cmd.ExecuteReader

                        ' Each matching row overwrites the properties, so with duplicate codes the
                        ' last row wins. With no rows, the properties keep their previous values.
                        While dr.Read
                            Response = Me.Compile(dr)
                            If Response.StatusCode <> SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then Return Response
                        End While

                    End Using
                End Using
            End Using

        Catch ex As Exception
            Response.SetFromException(ex)
        End Try

        Return Response

    End Function

#End Region

End Class
