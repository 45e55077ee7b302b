Imports System.Runtime.Serialization

''' <summary>
''' Users searching parameters
''' </summary>
<DataContract()>
Public Class UserList_SearchParameters

    ''' <summary>
    ''' Class constructor
    ''' </summary>
    Public Sub New()
        ' The collections start empty, which UserList.Load reads as no filter. DataContract
        ' deserialization does not run this constructor, so a deserialized instance keeps
        ' Nothing for any list its payload omits.
        UserIds = New List(Of Integer)
        Roles = New UserRoleList
        Status = New List(Of UserStatus)
        LoadAlsoUserOccupation = False
    End Sub

    ''' <summary>
    ''' User ids
    ''' </summary>
    <DataMember()>
    Public Property UserIds() As List(Of Integer)
    ''' <summary>
    ''' Name
    ''' </summary>
    <DataMember()>
    Public Property Name() As String
    ''' <summary>
    ''' Surname
    ''' </summary>
    <DataMember()>
    Public Property Surname() As String

    ''' <summary>
    ''' Note
    ''' </summary>
    <DataMember()>
    Public Property Note() As String

    ''' <summary>
    ''' Description
    ''' </summary>
    <DataMember()>
    Public Property Description() As String

    ''' <summary>
    ''' User type
    ''' </summary>
    <DataMember()>
    Public Property TypeId() As UserTypeId

    ''' <summary>
    ''' Username
    ''' </summary>
    <DataMember()>
    Public Property Username() As String

    ''' <summary>
    ''' Roles
    ''' </summary>
    <DataMember()>
    Public Property Roles() As UserRoleList

    ''' <summary>
    ''' Email
    ''' </summary>
    <DataMember()>
    Public Property Mail() As String

    ''' <summary>
    ''' Permissions of the user (calculations with all the roles added to the user and singly assigned to the user)
    ''' </summary>
    <DataMember()>
    Public Property Permissions() As List(Of UserPermission)

    ''' <summary>
    ''' User groups
    ''' </summary>
    <DataMember()>
    Public Property Groups() As UserGroup_List

    ''' <summary>
    ''' Show only enabled user
    ''' </summary>
    <DataMember()>
    Public Property Enabled() As Integer

#Region "Custom fields"
    ''' <summary>
    ''' Statuses list
    ''' </summary>
    <DataMember()>
    Public Property Status() As List(Of UserStatus)

    ''' <summary>
    ''' Permission group id
    ''' </summary>
    <DataMember()>
    Public Property PermissionGroupId() As Integer

    ''' <summary>
    ''' Id del cantiere
    ''' </summary>
    <DataMember()>
    Public Property BuildingSiteId As Integer

    ''' <summary>
    ''' Filters on the participants of this chat. Zero or less means no chat filter. With this
    ''' filter the user list comes back without roles.
    ''' </summary>
    <DataMember()>
    Public Property ChatId As Integer

    ''' <summary>
    ''' Get/set if load also list of user occupacy
    ''' </summary>
    <DataMember()>
    Public Property LoadAlsoUserOccupation As Boolean

    ''' <summary>
    ''' Filter the users that are in the participants in a calendardateid
    ''' </summary>
    <DataMember()>
    Public Property CalendarDateId As Integer

#End Region

End Class
