' Represents a labour record from the Labors table. Labor maps a reader row through Compile, loads
' itself by Id, inserts or updates itself through SetLabor, and soft-deletes itself by setting its
' status to Deleted. ReportLabor reuses the same row mapping and adds a Quantity column. LaborList
' runs a filtered, sorted query of active labours through AddPagination, building one Labor per
' row and taking the total match count from the totalRecords column. Every method reports failures
' in its returned response instead of throwing.
Imports CALTADEX.Engine.WCF
Imports SSTools.LogHelper
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Transactions

<DataContract>
Public Class Labor

#Region "Proprieta"
    <DataMember>
    Property Id As Integer
    <DataMember>
    Property Description As String

    <DataMember>
    Property Status As StatusEnum

    ''' <summary>
    ''' The integer values are stored in the status column. DeleteLabor writes Deleted (0), and
    ''' LaborList only returns Active (1) rows.
    ''' </summary>
    Public Enum StatusEnum As Integer
        Active = 1
        Deleted = 0
    End Enum

#End Region

#Region "Procedure"
    ''' <summary>
    ''' Copies LaborId, Description and status from the reader's current row, so the caller must
    ''' have called Read first. A missing column or a value that cannot be converted is caught and
    ''' reported in the response, and any fields already set keep their values.
    ''' </summary>
    Public Overridable Function Compile(dr As SqlClient.SqlDataReader) As ResponseInfo
        Dim ris As New ResponseInfo
        Try
            Me.Id = dr("LaborId")
            Me.Description = dr("Description")
            Me.Status = dr("status")
        Catch ex As Exception
            ris.SetFromException(ex)
        End Try
        Return ris
    End Function
    ''' <summary>
    ''' Id must be set above zero before calling. Otherwise it returns InternalServerError without
    ''' touching the database. The row is mapped through the overridable Compile, so a derived class
    ''' needs its extra columns present in Labors. If no row matches, the result is
    ''' InternalServerError with a description.
    ''' </summary>
    Public Function Load() As ResponseInfo
        Dim Ris As New ResponseInfo
        If Me.Id <= 0 Then
            Ris.StatusCode = EnumResponseInfo_StatusCode.InternalServerError
            Return Ris
        End If
        Dim sb As New StringBuilder
        Try
            sb.AppendLine("select * ")
            sb.AppendLine("FROM Labors ")
            sb.AppendLine("where LaborId = @id ")
            Using mySQLConnection As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                mySQLConnection.Open()
                Using mySQLCommand As New SqlClient.SqlCommand(sb.ToString, mySQLConnection)
                    mySQLCommand.Parameters.AddWithValue("@id", Me.Id)
                    mySQLCommand.CommandText = sb.ToString
                    Using rdr As SqlClient.SqlDataReader = mySQLCommand.ExecuteReader()
                        If rdr.HasRows = True Then
                            While rdr.Read
                                Ris = Me.Compile(rdr)

                            End While
                        Else
                            Ris.StatusCode = EnumResponseInfo_StatusCode.InternalServerError
                            Ris.StatusDescription = "Contatto non trovato"
                        End If
                    End Using
                End Using
            End Using

        Catch ex As Exception
            Ris.SetFromException(ex)
        End Try

        Return Ris
    End Function

    Public Function SetLabor() As ResponseInfo
        Dim Ris As New ResponseInfo

        Dim sb As New StringBuilder
        Try
            Using mySQLConnection As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                mySQLConnection.Open()
                Using mySQLCommand As New SqlClient.SqlCommand("", mySQLConnection)
                    If Me.Id <= 0 Then
                        sb.AppendLine("INSERT INTO [dbo].[Labors] ")
                        sb.AppendLine("([Description],[status]) ")
                        sb.AppendLine("VALUES ")
                        sb.AppendLine("(@Description,@Status); ")
                        sb.AppendLine("SELECT @@IDENTITY; ")
                    Else
                        sb.AppendLine("UPDATE [dbo].[Labors] ")
                        sb.AppendLine("SET ")
                        sb.AppendLine("[Description] = @Description ")
                        sb.AppendLine(",[Status] = @Status ")
                        sb.AppendLine("where LaborId = @LaborId ")
                        mySQLCommand.Parameters.AddWithValue("@LaborId", Me.Id)

                    End If
                    mySQLCommand.Parameters.AddWithValue("@Description", Me.Description)
                    mySQLCommand.Parameters.AddWithValue("@Status", Me.Status)

                    mySQLCommand.CommandText = sb.ToString
                    If Me.Id > 0 Then
                        mySQLCommand.ExecuteNonQuery()
                    Else
                        Me.Id = mySQLCommand.ExecuteScalar()
                    End If
                End Using
            End Using

        Catch ex As Exception
            Ris.SetFromException(ex)
        End Try
        Return Ris
    End Function

    ''' <summary>
    ''' Soft-deletes by setting status to Deleted (0) instead of removing the row, so the record
    ''' remains loadable by Id but drops out of LaborList. The result is an SSToolsVariable, whose
    ''' Status carries the outcome.
    ''' </summary>
    Public Function DeleteLabor() As SSToolsVariable
        Dim Ris As New SSToolsVariable
        If Me.Id <= 0 Then
            Ris.Status.StatusCode = EnumResponseInfo_StatusCode.InternalServerError
            Ris.Status.StatusDescription = "Id non valido"
            Return Ris
        End If
        Dim sb As New StringBuilder
        Try
            Using mySQLConnection As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                mySQLConnection.Open()
                ' The command starts with empty text. The real text is assigned just before
                ' ExecuteNonQuery, after the statement has been built.
                Using mySQLCommand As New SqlClient.SqlCommand(sb.ToString, mySQLConnection)
                    mySQLCommand.Parameters.AddWithValue("@id", Id)
                    mySQLCommand.Parameters.AddWithValue("@s", StatusEnum.Deleted)
                    sb.AppendLine("update labors ")
                    sb.AppendLine("set status = @s ")
                    sb.AppendLine("where laborId = @id ")
                    mySQLCommand.CommandText = sb.ToString
                    mySQLCommand.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            Ris.Status.SetFromException(ex)
        End Try
        Return Ris
    End Function

#End Region
End Class
<DataContract>
Public Class ReportLabor
    Inherits Labor

#Region "proprieta"
    <DataMember>
    Property Quantity As Integer

#End Region

#Region "procedure"

    ''' <summary>
    ''' Maps the base columns first, then Quantity. If the base reports an error, Quantity is still
    ''' read. If Quantity itself fails, that exception is recorded into the same response.
    ''' </summary>
    Public Overrides Function Compile(dr As SqlClient.SqlDataReader) As ResponseInfo
        Dim Ris As New ResponseInfo
        Try
            Ris = MyBase.Compile(dr)
            Quantity = dr("Quantity")
        Catch ex As Exception
            Ris.SetFromException(ex)
        End Try


        Return Ris
    End Function


#End Region

End Class
''' <summary>
''' One page of labour items plus the total match count.
''' </summary>
<DataContract>
Public Class LaborList
    Implements IPaginationList(Of Labor)

#Region "Properties"

    ''' <summary>
    ''' Items starts as an empty list, so Load can add to it directly.
    ''' </summary>
    <DataMember> Property Items As New List(Of Labor) Implements IPaginationList(Of Labor).Items
    <DataMember> Property TotalItems As Integer Implements IPaginationList(Of Labor).TotalItems
    <DataMember>
    Property Page As Integer
    <DataMember>
    Property PageSize As Integer
#End Region


#Region "Procedure"

    ''' <summary>
    ''' Builds a query over the labors table, always filtered to Active rows, with an optional
    ''' Description substring filter. It wraps the query with AddPagination and fills Items from the
    ''' requested page. A null pagination object, or a search object whose Description is Nothing,
    ''' throws, and the error is reported in the response.
    ''' </summary>
    Public Function Load(searchParams As LaborList_SearchParameters, pagination As WCF.PaginationClass) As ResponseInfo
        Dim Ris As New ResponseInfo
        Dim sb As New StringBuilder

        Try


            sb.AppendLine("SELECT TOP 100 PERCENT ")
            sb.AppendLine("* ")
            sb.AppendLine("FROM labors ")
            sb.AppendLine("where 1=1 ")

            Dim orderby As String = " ORDER BY "
            ' Only Description is accepted as a sort column, and any other field falls back to
            ' laborId. The pagination object is rewritten so the caller can see which order was
            ' applied. Because orderby is never blank, AddPagination always adds the NumRiga and
            ' totalRecords columns read below.
            Select Case pagination.OrderField.ToUpper
                Case "Description".ToUpper
                    orderby &= "Description"
                Case Else
                    pagination.OrderField = "laborId"
                    orderby &= "laborId"
            End Select

            If Not pagination.OrderAsc Then
                orderby &= " DESC"
            End If

            Using mySQLConnection As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                mySQLConnection.Open()
                Using mySQLCommand As New SqlClient.SqlCommand(sb.ToString, mySQLConnection)
                    ' The status filter is added after the command was created from the earlier
                    ' text. It still takes effect, because CommandText is assigned from the
                    ' finished text further down.
                    sb.AppendLine("and status = @s ")
                    mySQLCommand.Parameters.AddWithValue("s", Labor.StatusEnum.Active)
                    If Not IsNothing(searchParams) Then
                        If searchParams.Description.Length > 0 Then
                            ' The wildcards are joined in SQL around the bound parameter, so the
                            ' search text matches anywhere in Description. An empty string adds no
                            ' filter.
                            sb.AppendLine("and Description like '%' + @Description + '%' ")
                            mySQLCommand.Parameters.AddWithValue("@Description", searchParams.Description)
                        End If

                    End If
                    mySQLCommand.CommandText = AddPagination(sb.ToString, orderby, pagination)

                    Using rdr As SqlClient.SqlDataReader = mySQLCommand.ExecuteReader()
                        If rdr.HasRows = True Then
                            While rdr.Read
                                Dim o As New Labor
                                Ris = o.Compile(rdr)
                                If Ris.StatusCode <> EnumResponseInfo_StatusCode.OK Then
                                    ' A row that fails to map stops the load at once. Items then
                                    ' keeps the rows added so far, and Page and PageSize are not
                                    ' set.
                                    Return Ris
                                Else
                                    Me.Items.Add(o)
                                    ' totalRecords is the same on every row, so assigning it on
                                    ' each row is harmless. The "0" prefix makes a string that is
                                    ' converted to Integer; for example, 42 becomes "042" and then
                                    ' 42.
                                    Me.TotalItems = "0" & rdr("totalRecords")
                                End If
                            End While
                        Else
                            Me.TotalItems = 0
                        End If
                        ' The requested page and size are echoed back so the caller can relate
                        ' Items to TotalItems, for example to work out a page count.
                        Me.Page = pagination.Page
                        Me.PageSize = pagination.PageSize
                    End Using
                End Using
            End Using

        Catch ex As Exception
            Ris.SetFromException(ex)
        End Try
        Return Ris
    End Function


#End Region


End Class

''' <summary>
''' Carries the optional search filters for LaborList.Load. Description is matched as a substring,
''' and an empty value applies no filter.
''' </summary>
<DataContract>
Public Class LaborList_SearchParameters
    <DataMember>
    Property Description As String
End Class
