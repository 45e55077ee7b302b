' Defines reply envelopes for cloud-path calls: one CloudPath, a FileCloudNavigation view or a
' FileCloudFavouritesNavigation view, each beside ResponseInfo.
Imports CALTADEX.Engine.CloudPath
Imports System.Runtime.Serialization
Imports SSTools

Namespace WCF
<DataContract()>
Public Class CloudPath_Response

    <DataMember()> Property ResponseInfo As New LogHelper.ResponseInfo
    <DataMember()> Property CloudPath As New CloudPath
End Class

Public Class getFileList_Response
    Property ResponseInfo As New LogHelper.ResponseInfo
    Property cloudHtmlFile As New FileCloudNavigation
    ''' <summary>
    ''' AskedPath has no initializer, so it stays Nothing until the handler sets it.
    ''' </summary>
    Property AskedPath As String
End Class

Public Class getFileCloudFavouriteList_Response
    Property ResponseInfo As New LogHelper.ResponseInfo
    Property Favourites As New FileCloudFavouritesNavigation
    Property AskedPath As String
End Class


End Namespace
