' Links attachments to a report under one of three phases, and reads, inserts and deletes those
' links in the ReportsAttachments table. Compile fills one instance from a data reader row.
' LoadList filters on the ReportId and ReportPhaseId already set on the instance, builds a fresh
' instance per row through Compile, loads each attachment's data, file and preview, and collects
' them in AttachmentList. InsertReportAttachment writes the current instance's fields, while the
' shared delete removes a link and the attachment itself inside one transaction.
Imports System.Runtime.Serialization
Imports System.Text
Imports SSTools

<DataContract>
Public Class ReportAttachment
    Sub New()
        ' Attachment is created up front because Compile and InsertReportAttachment read and write
        ' Attachment.Id directly, which would otherwise fail on a null reference.
        Me.Attachment = New Attachment
        Me.AttachmentList = New List(Of ReportAttachment)
    End Sub

#Region "Properties"
    <DataMember>
    Public Property ReportId As Integer
    <DataMember>
    Public Property Attachment As Attachment
    <DataMember>
    Public Property ReportPhaseId As AttachmentPhaseEnum
    <DataMember>
    Public Property Description As String
#End Region

#Region "Compile"
    ''' <summary>
    ''' Copies four columns of the reader's current row into this instance: ReportId, AttachmentId,
    ''' ReportPhaseId and Description. Any read or conversion failure, such as a null Description
    ''' that cannot become a String, is caught and reported in the returned response rather than
    ''' thrown, so callers must check StatusCode.
    ''' </summary>
    Public Overridable Function Compile(dr As SqlClient.SqlDataReader) As LogHelper.ResponseInfo
        Dim resp As New LogHelper.ResponseInfo

        Try
            Me.ReportId = dr("ReportId")
            Me.Attachment.Id = dr("AttachmentId")
            Me.ReportPhaseId = dr("ReportPhaseId")
            Me.Description = dr("Description")
        Catch ex As Exception
            resp.SetFromException(ex)
        End Try

        Return resp
    End Function

#End Region

#Region "Load"
    ''' <summary>
    ''' LoadList clears and refills this same list object, so a caller that keeps one result while
    ''' loading another must copy it first, as ReportList.Load does with ToList.
    ''' </summary>
    Public Property AttachmentList As List(Of ReportAttachment)


    'Soluzione di compromesso basata sulla struttura esistente per minimizzare l'impatto della modifica
    Public Function LoadList() As LogHelper.ResponseInfo
        Dim resp As New LogHelper.ResponseInfo
        Try
            Me.AttachmentList.Clear()
            Dim sql As New StringBuilder
            sql.AppendLine("select * ")
            sql.AppendLine("from ReportsAttachments ")
            ' Only links that match both the instance's ReportId and its ReportPhaseId are
            ' returned, in ascending AttachmentId order.
            sql.AppendLine("where reportId = @rid and ReportPhaseId = @ReportPhaseId order by AttachmentId ASC; ")

            Using conn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                conn.Open()
                Using cmd As New SqlClient.SqlCommand(sql.ToString, conn)
                    cmd.Parameters.AddWithValue("@rid", Me.ReportId)
                    cmd.Parameters.AddWithValue("@ReportPhaseId", Me.ReportPhaseId)

                    cmd.CommandText = sql.ToString

                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                        Do While dr.Read
                            Dim oRep As New ReportAttachment
                            resp = oRep.Compile(dr)
                            ' A row that fails to compile stops the load and returns that failure,
                            ' and rows already added stay in AttachmentList.
                            If resp.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then Return resp

                            ' Each attachment is loaded with both its database data and its file,
                            ' then its preview image, before it is added to the list.
                            resp = oRep.Attachment.LoadAttachment(Attachment.loadDataType.DBDataAndFile)
                            oRep.Attachment.LoadPreviewImage()

                            Me.AttachmentList.Add(oRep)
                        Loop
                    End Using
                End Using
            End Using

        Catch ex As Exception
            resp.SetFromException(ex)
        End Try
        Return resp
    End Function
#End Region


#Region "Salva"
    Public Function InsertReportAttachment() As LogHelper.ResponseInfo
        Dim resp As New LogHelper.ResponseInfo
        Dim sql As New StringBuilder

        Try
            Using conn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                conn.Open()
                Using cmd As New SqlClient.SqlCommand("", conn)
                    sql.AppendLine("INSERT INTO [dbo].[ReportsAttachments] ")
                    sql.AppendLine("(ReportId,AttachmentId,ReportPhaseId,Description) ")
                    sql.AppendLine("VALUES ")
                    sql.AppendLine("(@ReportId,@AttachmentId,@ReportPhaseId,@Description); ")

                    cmd.Parameters.AddWithValue("@ReportId", Me.ReportId)
                    cmd.Parameters.AddWithValue("@AttachmentId", Me.Attachment.Id)
                    cmd.Parameters.AddWithValue("@ReportPhaseId", Me.ReportPhaseId)
                    cmd.Parameters.AddWithValue("@Description", Me.Description)
                    cmd.CommandText = sql.ToString
                    cmd.ExecuteNonQuery()


                End Using
            End Using
        Catch ex As Exception
            resp.SetFromException(ex)
        End Try

        Return resp
    End Function

    'Soluzione di compromesso basata sulla struttura esistente per minimizzare l'impatto della modifica
    Public Shared Function DeleteReportAttachmentFull(attachmentId) As LogHelper.ResponseInfo
        Dim resp As New LogHelper.ResponseInfo
        Dim sql As New StringBuilder

        Try
            ' The connection opened inside the scope joins its ambient transaction. The link row
            ' is deleted first, then the attachment itself, and Complete runs only when that
            ' attachment delete reports OK. On any other outcome, including an exception, the
            ' scope is disposed without Complete and the link delete is rolled back.
            Using scope As New Transactions.TransactionScope(Transactions.TransactionScopeOption.Required)
                Using conn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                    conn.Open()
                    Using cmd As New SqlClient.SqlCommand("", conn)
                        sql.AppendLine("delete from[dbo].[ReportsAttachments] ")
                        sql.AppendLine("where ")
                        sql.AppendLine("AttachmentId = @AttachmentId; ")

                        cmd.Parameters.AddWithValue("@AttachmentId", attachmentId)
                        cmd.CommandText = sql.ToString
                        cmd.ExecuteNonQuery()

                        Dim oAtt As New Attachment
                        oAtt.Id = attachmentId
                        resp = oAtt.DeleteFullAttachment()

                        If resp.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then
                            scope.Complete()
                        End If
                    End Using
                End Using
            End Using

        Catch ex As Exception
            resp.SetFromException(ex)
        End Try

        Return resp
    End Function
#End Region

#Region "Enum"
    ''' <summary>
    ''' These numeric values are what ReportPhaseId stores in ReportsAttachments and what LoadList
    ''' filters on.
    ''' </summary>
    Public Enum AttachmentPhaseEnum
        Inspection = 10
        NonCompliance = 20
        VerificationCard = 30
    End Enum
#End Region

End Class
