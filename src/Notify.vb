Imports System.Net
Imports System.Text
Imports System.Threading
Imports SSTools
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Transactions
Imports System.Collections.Generic

''' <summary>
''' Sends push notifications to the devices a user has subscribed and records device subscriptions
''' in PhoneSubscriptions.
''' </summary>
Public Class Notify
    ''' <summary>
    ''' Loads all of the user's subscribed device keys first and closes the connection, then sends
    ''' to each one by device type, and returns the device count with every response or error text
    ''' in StatusDescription, each followed by " ## ".
    ''' </summary>
    Public Shared Function SendPush(userId As Integer, title As String, message As String, page As String, pageParams As String) As LogHelper.ResponseInfo
        Dim r As New LogHelper.ResponseInfo
        Dim lst As New List(Of PushMessageDeviceTypeKey)
        Dim shortMessage As String = If(message, "")
        ' A message longer than 100 characters is cut to 90 characters plus " [...]", so 150
        ' characters become 96; lengths from 91 to 100 are kept whole, and a null message becomes
        ' empty.
        If shortMessage.Length > 100 Then shortMessage = shortMessage.Substring(0, 90) & " [...]"

        Dim ris As String = ""
        Try
            ' Suppress runs the read outside any ambient transaction of the caller, so it does not
            ' enlist in that transaction.
            Using scope As New TransactionScope(TransactionScopeOption.Suppress)
                Using cn As New SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                    Using cm As New SqlCommand("SELECT [KEY], DeviceType FROM [dbo].[PhoneSubscriptions] WHERE [UserId] = @UserId AND Subscribed = 1", cn)
                        cm.Parameters.AddWithValue("@UserId", userId)
                        cn.Open()
                        Using dr As SqlDataReader = cm.ExecuteReader
                            If dr.HasRows Then
                                Do While dr.Read
                                    ' DeviceType is read as text and then parsed, so a non-numeric
                                    ' value throws into the outer Catch before any device is sent
                                    ' to.
                                    lst.Add(New PushMessageDeviceTypeKey(CStr(dr("KEY")), Integer.Parse(CStr(dr("DeviceType")))))
                                Loop
                            End If
                        End Using
                    End Using
                End Using
            End Using
            For Each subs In lst
                ' A device that fails is noted in the reply and the next devices are still sent to.
                Try
                    Select Case subs.DeviceType
                        Case SSTools.PhoneSubscriptionsTypeEnum.Android
                            ' Android devices get a JSON POST to the configured FCM URL,
                            ' authorized by the key and sender headers.
                            Dim tRequest As WebRequest = WebRequest.Create(SettingsManager.PushNotificationKeys.FcmSendUrl)
                            tRequest.Method = "post"
                            tRequest.ContentType = "application/json"
                            tRequest.Headers.Add(String.Format("Authorization: key={0}", SettingsManager.PushNotificationKeys.PushApplicationId))
                            tRequest.Headers.Add(String.Format("Sender: id={0}", SettingsManager.PushNotificationKeys.PushSenderId))
                            ' A data-only payload addressed by the device key; only this branch
                            ' uses shortMessage, page and pageParams, and badge is always 0.
                            Dim mex = New With {.to = subs.Key, .data = New With {.body = shortMessage, .title = title, .badge = 0, .page = page, .page_params = pageParams}}
                            Dim strNJson As String = JsonConvert.SerializeObject(mex)
                            Dim byteNArray As Byte() = Encoding.UTF8.GetBytes(strNJson)
                            tRequest.ContentLength = byteNArray.Length
                            Dim dataStream As IO.Stream = tRequest.GetRequestStream()
                            dataStream.Write(byteNArray, 0, byteNArray.Length)
                            dataStream.Close()

                            ' GetResponse throws for an HTTP error status, and that lands in the
                            ' per-device Catch.
                            Dim tResponse As WebResponse = tRequest.GetResponse()
                            dataStream = tResponse.GetResponseStream()

                            Using tReader As New IO.StreamReader(dataStream)
                                ris &= tReader.ReadToEnd() & " ## "
                            End Using
                            dataStream.Close()
                            tResponse.Close()
                        ' iOS subscriptions count in the device total, but nothing is sent to them
                        ' and nothing is added to the response text.
                        Case SSTools.PhoneSubscriptionsTypeEnum.Ios
                        Case SSTools.PhoneSubscriptionsTypeEnum.Windows
                            ' For Windows devices the stored key is itself the URL that the toast
                            ' is posted to.
                            Dim request As HttpWebRequest = CType(WebRequest.Create(subs.Key), HttpWebRequest)
                            ' Escaping keeps <, & and quotes in the title or the full, untrimmed
                            ' message from breaking the toast XML.
                            Dim Titolo As String = System.Security.SecurityElement.Escape(title)
                            Dim NMessage As String = System.Security.SecurityElement.Escape(message)

                            request.Method = "POST"

                            ' The Param page is fixed here, so the page arguments do not reach
                            ' Windows devices.
                            Dim msg As String = "<?xml version=""1.0"" encoding=""utf-8""?>" +
                                                "<wp:Notification xmlns:wp=""WPNotification"">" +
                                                    "<wp:Toast>" +
                                                        "<wp:Text1>" + Titolo + "</wp:Text1>" +
                                                        "<wp:Text2>" + NMessage + "</wp:Text2>" +
                                                        "<wp:Param>/Page2.xaml?NavigatedFrom=Toast Notification</wp:Param>" +
                                                    "</wp:Toast> " +
                                                "</wp:Notification>"

                            Dim messageBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(msg)
                            request.ContentLength = messageBytes.Length
                            request.ContentType = "text/xml"
                            request.Headers.Add("X-WindowsPhone-Target", "toast")
                            request.Headers.Add("X-NotificationClass", "2")

                            Using messageStream As IO.Stream = request.GetRequestStream()
                                messageStream.Write(messageBytes, 0, messageBytes.Length)
                            End Using

                            Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)

                            Dim notificationStatus As String = response.Headers("X-NotificationStatus")
                            Dim subscriptionStatus As String = response.Headers("X-SubscriptionStatus")
                            Dim deviceConnectionStatus As String = response.Headers("X-DeviceConnectionStatus")
                            response.Close()
                            'Aspetto un attimo per prevenire un problema di invio in sequenza delle notifiche (testato con 3 demo account saltava a caso una delle notifiche)
                            Thread.Sleep(1000)
                    End Select
                Catch ex As Exception
                    r.SetFromException(ex)
                    ris &= ex.Message & " ## "
                End Try
            Next
            ' Assigned after the loop, so it replaces whatever description a device failure had
            ' set, for example "Device interessati: 2 - Response: {…} ## timeout ## ".
            r.StatusDescription = "Device interessati: " & lst.Count & " - Response: " & ris
        Catch ex As Exception
            ' Reached when the subscription read fails; StatusDescription is then not set.
            r.SetFromException(ex)
        End Try
        Return r
    End Function
    ''' <summary>
    ''' Deleting any row with the same key before inserting means that a device key belongs to only
    ''' one user, so registering it again moves it to userId and marks it subscribed with the
    ''' current time.
    ''' </summary>
    Public Shared Function UpdateSubscription(userId As Integer, key As String, devicetype As String) As LogHelper.ResponseInfo
        Dim r As New LogHelper.ResponseInfo
        Try
            Using cn As New SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                Using cm As New SqlCommand("", cn)
                    cn.Open()
                    cm.CommandText = "DELETE FROM [dbo].[PhoneSubscriptions] WHERE [KEY] = @KEY; "
                    cm.CommandText &= "INSERT INTO [dbo].[PhoneSubscriptions] ([UserId],[KEY],[DeviceType],[SUBSCRIBED],[SubscribedData]) VALUES (@UserId,@KEY,@DeviceType,@SUBSCRIBED,@SubscribedData) "
                    ' Parameter names are given without @; SqlClient still matches them to @UserId
                    ' and the other placeholders.
                    cm.Parameters.AddWithValue("UserId", userId)
                    cm.Parameters.AddWithValue("KEY", key)
                    ' Stored exactly as given, and SendPush later parses it with Integer.Parse, so
                    ' it must be a numeric string matching PhoneSubscriptionsTypeEnum.
                    cm.Parameters.AddWithValue("DeviceType", devicetype)
                    cm.Parameters.AddWithValue("SUBSCRIBED", 1)
                    cm.Parameters.AddWithValue("SubscribedData", Date.Now)
                    cm.ExecuteNonQuery()
                    cn.Close()
                End Using
            End Using
        Catch ex As Exception
            r.SetFromException(ex)
        End Try
        Return r
    End Function
    ''' <summary>
    ''' Holds the key and the device type of one subscription row between the database read and the
    ''' send loop in SendPush.
    ''' </summary>
    Private Class PushMessageDeviceTypeKey
        Property Key As String
        Property DeviceType As Integer
        Public Sub New(deviceKey As String, devType As Integer)
            Key = deviceKey
            DeviceType = devType
        End Sub
    End Class
End Class
