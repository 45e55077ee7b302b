' Holds a calendar date category record, a list that loads every row of the
' CalendarDatesCategories table, and a set of search filters for calendar dates. Load opens its
' own connection and adds each row to Items in the order the database returns them, since the
' query has no filter or ORDER BY. Errors are caught and returned in the ResponseInfo rather than
' thrown.
Imports System.Data.SqlClient
Imports System.Runtime.Serialization
Imports System.Text
Imports SSTools

Namespace Calendar
<DataContractAttribute>   _
Public Class CalendarDateCategory

  <DataMemberAttribute>   _
  Public Property Id As Int32 = 0
  <DataMemberAttribute>   _
  Public Property Description As String = String.Empty

Public Enum CategoryEnum As Int32
Counted = 10
NotCounted = 20
End Enum


End Class

Public Class CalendarDateCategoryList
  Implements IPaginationList(Of CalendarDateCategory)

  <DataMemberAttribute>   _
  Public Property TotalItems As Int32 Implements IPaginationList(Of CalendarDateCategory).TotalItems
  <DataMemberAttribute>   _
  Public Property Items As List(Of CalendarDateCategory) Implements IPaginationList(Of CalendarDateCategory).Items

  Public Sub New()
    ' Items is created here so Load can add to it without a null check.
    Me.Items = New List(Of CalendarDateCategory)
  End Sub

  ''' <summary>
  ''' Rows are appended to Items without clearing it first, so calling Load twice adds every row
  ''' again.
  ''' </summary>
  Public Function Load() As LogHelper.ResponseInfo

    Dim resp As New LogHelper.ResponseInfo

    Try

      Using db As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)

        Dim sb As New Text.StringBuilder

        sb.AppendLine("SELECT ")
        sb.AppendLine(" DateCategoryId")
        sb.AppendLine(", Description")

        sb.AppendLine(" FROM CalendarDatesCategories")

        Using q As New SqlClient.SqlCommand(sb.ToString, db)

          db.Open()

          Using dr = q.ExecuteReader

            Do While dr.Read
              Dim _CalendarDateCategory As New CalendarDateCategory
              With _CalendarDateCategory

                ' Prefixing "" turns a DBNull into an empty string, so TryParse fails and leaves
                ' Id at 0.
                Int32.TryParse("" & dr("DateCategoryId"), .Id)
                .Description = "" & dr("Description")

              End With

              Me.Items.Add(_CalendarDateCategory)
            Loop
          End Using
        End Using
      End Using

    Catch ex As Exception

      ' Any rows read before the failure stay in Items.
      resp.SetFromException(ex)

    End Try

    Return resp
  End Function


End Class

Public Class CalendarDatesList_SearchParameters

  Public Property UserIds As List(Of Int32)
  Public Property DateFrom As Date?
  Public Property DateTo As Date?

  Public Property DatesTypes As List(Of CalendarDateType)
  Public Property DatesCategory As List(Of CalendarDateCategory)

  Public Property BuildingSiteId As Int32 = 0
  Public Property BuildingSiteIdForDayRepresentation As Int32 = 0

End Class

End Namespace
