' Reads every row of the CalendarDatesType table into an in-memory list of CalendarDateType
' objects that satisfies the IPaginationList contract. The constructor creates the empty Items
' list that Load appends to. Load reports failures through the returned ResponseInfo instead of
' throwing, and it never sets TotalItems.
Imports SSTools

Namespace Calendar
    Public Class CalendarDateTypeList
        Implements IPaginationList(Of CalendarDateType)

        Public Sub New()
            Items = New List(Of CalendarDateType)
        End Sub

        Public Property TotalItems As Integer Implements IPaginationList(Of CalendarDateType).TotalItems

        Public Property Items As List(Of CalendarDateType) Implements IPaginationList(Of CalendarDateType).Items

        ''' <summary>
        ''' Appends to Items without clearing it, so a second call adds every row again. If an error
        ''' occurs mid-read, the rows added before it stay in the list.
        ''' </summary>
        Public Function Load() As LogHelper.ResponseInfo
            Dim response As New LogHelper.ResponseInfo

            Try
                Using Connection As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                    Dim SqlQuery As New System.Text.StringBuilder
                    SqlQuery.AppendLine("SELECT ")
                    SqlQuery.AppendLine(" DateTypeId")
                    SqlQuery.AppendLine(", Description")
                    SqlQuery.AppendLine(" FROM CalendarDatesType")

                    Using Command As New SqlClient.SqlCommand(SqlQuery.ToString, Connection)
                        Connection.Open()

                        Using reader As SqlClient.SqlDataReader = Command.ExecuteReader()

                            While reader.Read()
                                Dim dateType As New CalendarDateType

                                With dateType
                                    ' TryParse sets Id to 0 when the text is not an integer; for
                                    ' example, "abc" gives 0.
                                    Integer.TryParse("" & reader("DateTypeId"), .Id)
                                    .Description = "" & reader("Description")
                                End With

                                Me.Items.Add(dateType)
                            End While

                        End Using
                    End Using

                End Using

            Catch ex As Exception
                ' Any exception from connecting, opening or reading ends up here and is returned
                ' rather than rethrown.
                response.SetFromException(ex)
            End Try

            Return response
        End Function

    End Class

End Namespace
