' Loads a building site's GPS attachment record, unpacks its geo file, reads coordinates from it
' and writes them to the site, or removes the attachment. The methods form a chain over shared
' instance state. Compile fills the ids and archive name. extractFileGeo turns ZipName into
' StreamFile. readKmlFile turns StreamFile into latitude and longitude. updateBSCoordString
' formats those into the site's coordinate string. Each public method catches exceptions into the
' returned ResponseInfo instead of throwing, so callers must check it before taking the next step.
Imports System.Text
Imports System.IO
Imports System.Xml
Imports System.Runtime.Serialization
Imports SSTools
Imports SSTools.DatabaseHelper
Imports SSTools.LogHelper

<DataContract>
Public Class BuildingSiteGeo

    <DataMember>
    Public Property BuildingSiteId As Integer

    ''' <summary>
    ''' Id of the attachment row holding the geo file; deleteGeoFile deletes the Attachments row
    ''' with this id.
    ''' </summary>
    <DataMember>
    Public Property gpsCoord As Integer

    <DataMember>
    Public Property FileName As String

    <DataMember>
    Public Property ZipName As String

    ''' <summary>
    ''' Unpacked geo document; it is excluded from serialization and set only by extractFileGeo.
    ''' </summary>
    <IgnoreDataMember>
    Public Property StreamFile As Stream

    ''' <summary>
    ''' Holds the text exactly as found in the document; updateBSCoordString parses it later with
    ''' the invariant culture.
    ''' </summary>
    <DataMember>
    Public Property latitude As String

    <DataMember>
    Public Property longitude As String

    ''' <summary>
    ''' A null FileName or ZipName becomes an empty string through the concatenation, while a null
    ''' or missing id column throws and leaves the exception in the response.
    ''' </summary>
    Public Function Compile(ByVal dr As SqlClient.SqlDataReader) As LogHelper.ResponseInfo
        Dim resp As New LogHelper.ResponseInfo()

        Try

            BuildingSiteId = dr("BuildingSiteId")
            gpsCoord = dr("GPSCoord")
            FileName = "" & dr("FileName")
            ZipName = "" & dr("ZipName")

        Catch ex As Exception
            resp.SetFromException(ex)
        End Try
        Return resp
    End Function

    Public Function extractFileGeo() As LogHelper.ResponseInfo
        Dim resp As New LogHelper.ResponseInfo()
        Try
            ' Unpacks twice, first from the archive named by ZipName in the attachment folder,
            ' then from the resulting stream; each position reset makes the next reader start at
            ' the beginning.
            StreamFile = GlobalFunctions.UnZipGeo(IO.Path.Combine(SettingsManager.CustomPaths.Attachment, Me.ZipName))
            StreamFile.Position = 0
            StreamFile = GlobalFunctions.UnZipGeo(Me.StreamFile)
            StreamFile.Position = 0
        Catch ex As Exception
            resp.SetFromException(ex)
        End Try
        Return resp
    End Function

    Public Function readKmlFile() As LogHelper.ResponseInfo
        Dim resp As New LogHelper.ResponseInfo()
        Try
            Dim doc As New XmlDocument
            ' With no resolver, loading does not fetch external entities or DTDs referenced by the
            ' file.
            doc.XmlResolver = Nothing
            doc.Load(StreamFile)
            ' Takes the first latitude and longitude elements anywhere in the document; if either
            ' is absent the response is BadRequest and the fields stay unchanged.
            If doc.GetElementsByTagName("latitude").Count > 0 AndAlso doc.GetElementsByTagName("longitude").Count > 0 Then
                Dim latitude As XmlElement = doc.GetElementsByTagName("latitude")(0)
                Dim longitude As XmlElement = doc.GetElementsByTagName("longitude")(0)
                Me.latitude = latitude.InnerText
                Me.longitude = longitude.InnerText
            Else
                resp.StatusCode = EnumResponseInfo_StatusCode.BadRequest
                resp.StatusDescription = "Non è stato possibile leggere i dati"
            End If
        Catch ex As Exception
            resp.SetFromException(ex)
        End Try
        Return resp
    End Function

    Public Function deleteGeoFile() As LogHelper.ResponseInfo
        Dim resp As New LogHelper.ResponseInfo
        Dim sb As New StringBuilder

        ' A non-positive id returns OK with a message and changes nothing, so status alone does
        ' not distinguish a skip from success.
        If Me.BuildingSiteId <= 0 Or Me.gpsCoord <= 0 Then
            resp.StatusCode = EnumResponseInfo_StatusCode.OK
            resp.StatusDescription = "id non valido"
            Return resp
        End If
        Try
            Using cmd As New SqlClient.SqlCommand()
                sb.AppendLine("UPDATE BuildingSites ")
                sb.AppendLine("SET ")
                sb.AppendLine("GPSCoord = @coord ")
                sb.AppendLine(",GPSCoordString = NULL ")
                sb.AppendLine("where BuildingSiteId = @idsite ;")
                sb.AppendLine("DELETE FROM [Attachments] ")
                sb.AppendLine("WHERE AttachmentId = @idcoord ;")

                ' The batch resets the site's GPSCoord to 0, clears its string, then deletes the
                ' attachment row.
                cmd.Parameters.AddWithValue("@coord", 0)
                cmd.Parameters.AddWithValue("@idcoord", Me.gpsCoord)
                cmd.Parameters.AddWithValue("@idsite", Me.BuildingSiteId)

                cmd.CommandText = sb.ToString
                Dim Executor As New TransactionExecutor()
                resp = Executor.StoreDataIntoSQLDB(cmd, SettingsManager.ConnectionStrings.CALTADEX2_0)
            End Using
        Catch ex As Exception
            resp.SetFromException(ex)
        End Try
        Return resp
    End Function

    Public Function updateBSCoordString() As LogHelper.ResponseInfo
        Dim resp As New LogHelper.ResponseInfo
        Dim sb As New StringBuilder

        If Me.BuildingSiteId <= 0 Then
            resp.StatusCode = EnumResponseInfo_StatusCode.OK
            resp.StatusDescription = "id non valido"
            Return resp
        End If
        Try
            Using cmd As New SqlClient.SqlCommand()
                sb.AppendLine("UPDATE BuildingSites ")
                sb.AppendLine("SET ")
                sb.AppendLine("GPSCoordString = @gstring ")
                sb.AppendLine("where BuildingSiteId = @idsite ;")


                ' The KML holds dotted coordinates such as "45.4642", read whatever the culture.
                ' Null latitude or longitude throws, so readKmlFile must run first.
                cmd.Parameters.AddWithValue("@gstring", ConvertDegrees_v2(Double.Parse(latitude, Globalization.CultureInfo.InvariantCulture), "NS") & ", " & ConvertDegrees_v2(Double.Parse(longitude, Globalization.CultureInfo.InvariantCulture), "WE"))
                cmd.Parameters.AddWithValue("@idsite", Me.BuildingSiteId)

                cmd.CommandText = sb.ToString
                Dim Executor As New TransactionExecutor()
                resp = Executor.StoreDataIntoSQLDB(cmd, SettingsManager.ConnectionStrings.CALTADEX2_0)
            End Using
        Catch ex As Exception
            resp.SetFromException(ex)
        End Try
        Return resp
    End Function

    ''' <summary>
    ''' For example, 45.4642 gives minutes 27.852 and seconds 51.12, floored to 51; minutes round to
    ''' 28, giving 45°28'51". Decimal.Parse reads the minutes as culture text, and commas become
    ''' dots. On failure the degree comes back as plain number text.
    ''' </summary>
    Private Function ConvertDegrees(degree As Double) As String
        Try
            Dim minutes = (degree - Math.Floor(degree)) * 60
            Dim seconds = (minutes - Math.Floor(minutes)) * 60
            seconds = Math.Floor(seconds)
            Return Math.Floor(degree) & "°" & Decimal.Round(Decimal.Parse(minutes), 0).ToString.Replace(",", ".") & "'" & seconds & """"
        Catch ex As Exception
            Return degree
        End Try

    End Function

    ''' <summary>
    ''' Passes the letters given as format to GeoAngle's ToString; on failure it returns the plain
    ''' number text.
    ''' </summary>
    Private Function ConvertDegrees_v2(degree As Double, format As String) As String
        Try
            Return GeoAngle.FromDouble(degree).ToString(format)
        Catch ex As Exception
            Return degree
        End Try
    End Function

End Class
