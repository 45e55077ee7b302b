Imports System.Text
Imports System.Data.SqlClient
Imports SSTools

''' <summary>
''' Every public property except LanguageCode carries DataMember, so LanguageCode is left out when a
''' User is serialized through the data contract. All other values, including Password,
''' EmailPassword and Token, are part of the serialized form.
''' </summary>
<System.Runtime.Serialization.DataContract()> _
Public Class User

#Region "properties"
    ''' <summary>
    ''' Zero or less means the user is not stored yet. SetUser inserts instead of updating in that
    ''' case, and LoadUser refuses to run. The value is filled by DoDBLogin, DoDomainLogin,
    ''' GetUserId, CompileBaseData and the identity returned on insert.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> Public Property Id As Integer
    <System.Runtime.Serialization.DataMember()> Public Property Name As String
    <System.Runtime.Serialization.DataMember()> Public Property Surname As String
    <System.Runtime.Serialization.DataMember()> Public Property Phone As String
    <System.Runtime.Serialization.DataMember()> Public Property Note As String
    <System.Runtime.Serialization.DataMember()> Public Property Description As String
    ''' <summary>
    ''' Decides which login name SetUser validates and writes. DataBaseLogin uses Username,
    ''' DomainLogin uses DomainUser, and the column of the other kind is written as NULL.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> Public Property TypeId As UserTypeId
    ''' <summary>
    ''' Serves several purposes: the key for counting and clearing failed login attempts, the name
    ''' matched by DoDBLogin, and the Domain_Username matched by DoDomainLogin.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> Public Property Username As String
    ''' <summary>
    ''' Created inline so LoadRoles can append to Roles.Items at once. Each LoadRoles call adds rows
    ''' to whatever the list already holds.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> Public Property Roles As New UserRoleList
    ''' <summary>
    ''' Holds the password as typed. DoDBLogin and SetUser hash it inside SQL, and on update a blank
    ''' value leaves the stored hash as it is.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> Public Property Password As String
    <System.Runtime.Serialization.DataMember()> Public Property Mail As String
    ''' <summary>
    ''' Permission list
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> Public Property Permissions As List(Of UserPermission)
    ''' <summary>
    ''' Filled by LoadGroups and written back by SetUser through Groups.SetToUser after the user row
    ''' is saved.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> Public Property Groups As UserGroup_List
    <System.Runtime.Serialization.DataMember()> Public Property Enabled As Integer
    ''' <summary>
    ''' Created inline so CompileBaseData can set Id and Description directly. CheckField requires
    ''' Id to be a defined EnumUserStatus value, and SetUser clears the attempt logs when it is
    ''' Active.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> Public Property Status As New UserStatus
    ''' <summary>
    ''' Select permission base group
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> Public Property PermissionGroupId As Integer
    <System.Runtime.Serialization.DataMember()> Public Property LockAttempts As Integer
    <System.Runtime.Serialization.DataMember()> Public Property Language As String
    <System.Runtime.Serialization.DataMember()> Public Property RefreshInterval As Integer
    ''' <summary>
    ''' Set by SetNewToken to the text of the GUID that SQL Server generates and stores in
    ''' UsersTokens.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> Public Property Token As String
    <System.Runtime.Serialization.DataMember()> Public Property DomainUser As String
    ''' <summary>
    ''' Zero means no signature. LoadUser fetches the signature file only when this is greater than
    ''' zero, and a NULL column is read back as zero.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> Public Property SignatureAttachmentId As Integer
    ''' <summary>
    ''' Base64 text of the whole signature file, produced by LoadSignature; it is set to an empty
    ''' string when loading throws.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> Public Property SignatureBase64 As String
    ''' <summary>
    ''' Read from the row by CompileBaseData. SetUser writes KiteBlue on insert and leaves the
    ''' column out of its update, so an existing mode is kept.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> Public Property CloudViewMode As CloudViewModeEnum
    <System.Runtime.Serialization.DataMember()> Public Property EmailUsername As String
    <System.Runtime.Serialization.DataMember()> Public Property EmailPassword As String
    ''' <summary>
    ''' Language used to pick resource texts in messages through GlobalFunctions.GetResource. It is
    ''' set by the constructor and kept apart from Language, the stored user preference.
    ''' </summary>
    Public Property LanguageCode As String

    <System.Runtime.Serialization.DataMember()> Public Property Profession As String
    ''' <summary>
    ''' Created inline so CompileBaseData can set Car.Id. A NULL CarsId becomes -1, and SetUser
    ''' writes that value back unchanged.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> Public Property Car As New UserCars
    ''' <summary>
    ''' Giorni/persona lavorati
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> Public Property WorkedDays As Double = 0

#End Region

#Region "New"

    ''' <summary>
    ''' Create a new User
    ''' </summary>
    Public Sub New()
        ' Permissions and Groups are created here rather than inline. LoadPermissions and
        ' LoadGroups append to them, and HasPermission searches Permissions.
        MyBase.New()

        Me.Permissions = New List(Of UserPermission)

        Me.Groups = New UserGroup_List
    End Sub

    ''' <summary>
    ''' Create a new User vuoto
    ''' </summary>
    Public Sub New(ByVal languageCode As String)
        ' Chains to the parameterless constructor first, so the collections exist before the
        ' language is set.
        Me.New()


        Me.LanguageCode = languageCode
    End Sub

#End Region

#Region "Login"


    ''' <summary>
    ''' Login utente
    ''' </summary>
    Public Function Login(ByVal applicationCode As String) As LogHelper.ResponseInfo
        ' UserTypeId.All allows the domain fallback when the database login finds no matching row.
        Return Login(applicationCode, UserTypeId.All)
    End Function

    ''' <summary>
    ''' Login in base al tipo utente
    ''' </summary>
    Public Function Login(ByVal applicationCode As String, ByVal typeLogin As UserTypeId) As LogHelper.ResponseInfo
        ' Flow: check the lockout count, try database credentials, fall back to the domain, then
        ' load the full user, issue a token and write a log entry. Failures overwrite ris, so
        ' success is whatever remains untouched.
        Dim ris As New LogHelper.ResponseInfo

        Try
            ' Counts the failed-attempt log entries recorded under this username. A successful
            ' login clears them, and so does saving the user as Active.
            Dim attempts = Log.GetLogAttempts(Me.Username)

            ' The comparison is strictly greater. With a maximum of 3, a user who already has 3
            ' recorded failures may still try; with 4 the request is denied before any credential
            ' check.
            If attempts.IntNumber > SettingsManager.Login.MaxUserLoginAttempts Then
                ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.AccessDenied
                ris.StatusDescription = GlobalFunctions.GetResource(49, LanguageCode)
                'Blocco account
                Me.DisableUser(Username)

                ' The blocked path returns before the log is written at the end, so further
                ' attempts on a locked account do not add entries. The result of DisableUser is
                ' not inspected.
                Return ris
            End If


            'Provo il DB Login
            ris = Me.DoDBLogin
            'Provo il Login sul dominio
            If ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.BadRequest AndAlso
                (typeLogin = UserTypeId.All Or typeLogin = UserTypeId.DomainLogin) Then
                ' Falls back only when DoDBLogin returned BadRequest, meaning no row matched the
                ' name and hash. AccessDenied for an inactive database user skips the domain
                ' attempt, as does the result of an exception.
                ris = DoDomainLogin()
            End If


            ' Reached with OK only when one of the two credential checks resolved Me.Id. The load
            ' and token steps then run in order, and the first failing one replaces ris.
            If ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then
                'Carico tutti i dati
                Dim risLoad = Me.LoadUser
                ' LoadUser must succeed before a token is issued, so a token is never stored for a
                ' user whose data failed to load.
                If risLoad.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then
                    ris = risLoad
                Else
                    'Genero e salvo il token
                    Dim risToken = Me.SetNewToken(applicationCode)
                    If risToken.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then
                        ris = risToken
                    Else

                    End If
                End If
            Else
                ' Any credential failure becomes AccessDenied with one resource text. The specific
                ' description from DoDBLogin or DoDomainLogin is overwritten. A failure from
                ' LoadUser or SetNewToken is not rewritten here, because that happens inside the
                ' OK branch.
                ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.AccessDenied
                ris.StatusDescription = GlobalFunctions.GetResource(50, LanguageCode)
            End If

            Dim l As New Log

            ' The log entry is always written when no exception occurred. The kind of entry
            ' depends on the final status, including failures from loading or token creation.
            If ris.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then
                l.Type = LogTypeEnum.LoginAttempts
                ' Failed attempts are not tied to a user id. The username in Description is what
                ' links the entry to the count used by GetLogAttempts.
                l.UserId = 0 ' Solo per non fare casino
                l.Description = Me.Username
            Else
                l.Type = LogTypeEnum.Login
                l.UserId = Me.Id
                ' On success the previous failed attempts are deleted just below, so the lockout
                ' count starts again from zero.
                l.Description = Me.Name & " " & Me.Surname
                'Cancello tutti i log dei tentativi precedenti
                Log.DeleteLogAttempts(Me.Username)
            End If
            l.InsertLog()
        Catch ex As Exception
            ' An exception skips the log write, so the attempt is not counted.
            ris.SetFromException(ex)
        End Try

        Return ris
    End Function
    ''' <summary>
    ''' Token-based login: it skips the lockout count and the credential checks. A valid token
    ''' resolves the id through GlobalFunctions, then the same load and new-token chain runs, so
    ''' each call adds another token row.
    ''' </summary>
    Public Function Login(ByVal applicationCode As String, ByVal token As Guid) As LogHelper.ResponseInfo
        Dim ris As New LogHelper.ResponseInfo
        ' A Guid's ToString gives the hyphenated 36-character form, which is what IsValidUserToken
        ' receives.
        If GlobalFunctions.IsValidUserToken(token.ToString) Then
            Me.Id = GlobalFunctions.GetUserId(token)
        Else
            ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.AccessDenied
            ris.StatusDescription = GlobalFunctions.GetResource(51, LanguageCode)
        End If

        ' ris is changed only in the invalid-token branch, so this branch runs exactly when the
        ' token was accepted and ris was left as created.
        If ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then
            'Carico tutti i dati
            Dim risLoad = Me.LoadUser
            If risLoad.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then
                ris = risLoad
            Else
                'Genero e salvo il token
                Dim risToken = Me.SetNewToken(applicationCode)
                If risToken.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then
                    ris = risToken
                Else

                End If
            End If
        End If


        ' A log entry is written on every outcome. On failure, Type and UserId keep the defaults
        ' of a new Log. Description is just the single space between Name and Surname unless the
        ' caller had set them.
        Dim l As New Log
        l.Description = Me.Name & " " & Me.Surname
        If ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then
            l.Type = LogTypeEnum.Login
            l.UserId = Me.Id
        End If
        l.InsertLog()
        Return ris
    End Function

    ''' <summary>
    ''' Login utente su dominio
    ''' </summary>
    Private Function DoDomainLogin() As LogHelper.ResponseInfo
        ' Authenticates against the domain through DomainLogin, then maps the domain name to a
        ' local user row to obtain Me.Id and the enabled flag.
        Dim ris As New LogHelper.ResponseInfo

        Try

            Dim dl As New DomainLogin
            Dim risDomainLogin As LogHelper.ResponseInfo
            With dl
                .Username = Me.Username
                .Password = Me.Password
            End With

            ' The same Username and Password typed for the database login are passed to the domain
            ' check.
            risDomainLogin = dl.Login()
            ' ris then refers to the DomainLogin result object, but the method continues and
            ' decides on LoginStatus. Later assignments change that same object.
            If risDomainLogin.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then ris = risDomainLogin


            ' Only a Logged status counts as authenticated; any other status ends in AccessDenied
            ' below.
            If dl.LoginStatus = LoginStatusEnum.Logged Then
                ' Reset before the lookup, so a non-OK status copied from the domain call does not
                ' survive a successful authentication.
                ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK
                Dim strSQL As New StringBuilder
                Try
                    strSQL.AppendLine("select user_id, enabled ")
                    strSQL.AppendLine("FROM users ")
                    ' Matches the typed Username against Domain_Username, which SetUser fills only
                    ' for DomainLogin users.
                    strSQL.AppendLine("where Domain_Username = @username ")

                    Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                        cn.Open()
                        Using cmd As New SqlClient.SqlCommand(strSQL.ToString, cn)
                            cmd.Parameters.AddWithValue("@username", Me.Username)
                            cmd.Parameters.AddWithValue("@psw", Me.Password)
                            cmd.CommandText = strSQL.ToString
                            Using dr As SqlDataReader = cmd.ExecuteReader()
                                ' If several rows match, each overwrites Me.Id and the status, so
                                ' the last row decides.
                                If dr.HasRows Then
                                    While dr.Read
                                        Me.Id = dr("user_id")
                                        ' Only an enabled value of exactly 1 is accepted. Any
                                        ' other value gives AccessDenied with resource text 10,
                                        ' which Login then replaces.
                                        If dr("enabled") <> 1 Then
                                            ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.AccessDenied
                                            ris.StatusDescription = GlobalFunctions.GetResource(10, LanguageCode)
                                        Else
                                            ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK
                                        End If
                                    End While
                                Else
                                    ' BadRequest for an authenticated domain account with no local
                                    ' row. Login turns this into AccessDenied.
                                    ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.BadRequest
                                    ris.StatusDescription = GlobalFunctions.GetResource(50, LanguageCode)
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ris.SetFromException(ex)
                End Try

            Else
                ' Keeps any description copied from the domain result, because ris may be that
                ' same object.
                ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.AccessDenied
            End If

        Catch ex As Exception
            ris.SetFromException(ex)
        End Try

        Return ris
    End Function

    ''' <summary>
    ''' Login utente su database
    ''' </summary>
    Private Function DoDBLogin() As LogHelper.ResponseInfo
        ' Checks the username and password against Users. The result decides whether Login tries
        ' the domain next: BadRequest when nothing matched, AccessDenied when the user is not
        ' Active.
        Dim ris As New LogHelper.ResponseInfo

        Dim strSQL As New StringBuilder
        Try
            ' Assigning to an nvarchar(200) variable truncates longer input silently, so only the
            ' first 200 characters are hashed. SetUser uses the same declaration, so stored and
            ' checked hashes agree.
            strSQL.AppendLine("declare @p as nvarchar(200) =  @psw; ")
            strSQL.AppendLine("select UserId, StatusId ")
            strSQL.AppendLine("FROM Users ")
            ' HashBytes on an nvarchar hashes its UTF-16 bytes. CONVERT style 2 renders the
            ' 16-byte MD5 as 32 hex digits without a prefix, so the compared value is '0x' plus 32
            ' characters, 34 in all, matching the format SetUser stores.
            strSQL.AppendLine("where username = @username and Password = '0x' + CONVERT(NVARCHAR(200), HashBytes('MD5', @p), 2)")

            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL.ToString, cn)
                    cmd.Parameters.AddWithValue("@username", Me.Username)
                    cmd.Parameters.AddWithValue("@psw", Me.Password)
                    cmd.CommandText = strSQL.ToString
                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        ' Any matching row sets Me.Id even when the status check fails. Login
                        ' ignores that id unless the result is OK.
                        If dr.HasRows Then
                            While dr.Read
                                Me.Id = dr("UserId")
                                ' Only EnumUserStatus.Active passes. Any other status returns
                                ' AccessDenied, which also prevents the domain fallback.
                                If dr("StatusId") <> EnumUserStatus.Active Then
                                    ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.AccessDenied
                                    ris.StatusDescription = "User not active"
                                End If
                            End While
                        Else
                            ' This specific code is what Login reads as a cue to try the domain
                            ' login.
                            ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.BadRequest
                            ris.StatusDescription = "User not found"
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ris.SetFromException(ex)
        End Try

        Return ris
    End Function

#End Region

    ''' <summary>
    ''' Verify if the user has the permission
    ''' </summary>
    ''' <param name="code">Operation code</param>
    ''' <returns>True if successful</returns>
    Public Function HasPermission(ByVal code As String)
        ' No return type is declared, so the Boolean comes back typed as Object. Permissions is
        ' empty until LoadPermissions runs, so every code returns False on a user that was not
        ' loaded.
        Dim flag As Boolean = False
        Try
            ' Find returns the first permission with an equal Code. String equality in VB is
            ' case-sensitive under the default Option Compare Binary.
            Dim per As UserPermission = Me.Permissions.Find(Function(x) x.Code = code)
            If Not per Is Nothing Then Return True Else Return False
        Catch ex As Exception
            flag = False
        End Try
        Return flag
    End Function
#Region "Load"

    ''' <summary>
    ''' Compila i dati basilari utente
    ''' </summary>
    ''' <param name="dr">IDatareader utente</param>
    Public Function CompileBaseData(ByVal dr As SqlDataReader) As LogHelper.ResponseInfo
        ' Maps one row of fnUsers_GetUser onto this object. Concatenating "" turns DBNull into an
        ' empty string for the text columns. Columns used without a guard must exist and be
        ' non-null, or the exception is captured in the result.
        Dim ris As New LogHelper.ResponseInfo
        Try
            ' An exception stops the mapping at the failing column. Fields assigned earlier keep
            ' their new values, and later ones keep their old ones.
            Me.Status.Id = dr("StatusId")
            Me.Status.Description = "" & dr("StatusDescription")
            Me.Phone = "" & dr("Phone")
            Me.Note = "" & dr("Note")
            ' A user without a car gets -1 rather than 0, and SetUser stores that value as CarsId.
            Me.Car.Id = If(IsDBNull(dr("CarsId")), -1, dr("CarsId"))
            Me.Id = dr("userid")
            Me.Name = "" & dr("name")
            Me.Surname = "" & dr("surname")
            Me.Username = "" & dr("username")
            Me.Mail = "" & dr("email")
            Me.EmailUsername = "" & dr("EmailUsername")
            Me.EmailPassword = "" & dr("EmailPassword")
            Me.Profession = "" & dr("Profession")

            ' The column is optional in the row shape. Missing or NULL both give 0, which LoadUser
            ' treats as no signature.
            If GlobalFunctions.isFieldInDataReader(dr, "SignatureAttachmentId") Then
                Me.SignatureAttachmentId = If(IsDBNull(dr("SignatureAttachmentId")), 0, dr("SignatureAttachmentId"))
            Else
                Me.SignatureAttachmentId = 0
            End If
            Me.CloudViewMode = dr("CloudViewMode")
            ' Missing column leaves Language as it was, NULL sets it to Nothing. A missing or NULL
            ' Refresh_Interval likewise keeps the old value or gives 0.
            If GlobalFunctions.isFieldInDataReader(dr, "Language") Then Me.Language = If(IsDBNull(dr("Language")), Nothing, dr("Language"))
            If GlobalFunctions.isFieldInDataReader(dr, "Refresh_Interval") Then Me.RefreshInterval = If(IsDBNull(dr("Refresh_Interval")), 0, dr("Refresh_Interval"))
        Catch ex As Exception
            ris.SetFromException(ex)
        End Try

        Return ris
    End Function

    ''' <summary>
    ''' Valorizza i dati utente
    ''' </summary>
    Public Function LoadUser() As LogHelper.ResponseInfo
        Dim ris As New LogHelper.ResponseInfo
        ' Requires an id from a login, a token lookup or an earlier save. Without one it returns
        ' InternalServerError with no description.
        If Me.Id <= 0 Then
            ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
            Return ris
        End If

        Dim strSQL As New StringBuilder
        Try
            strSQL.AppendLine("select * ")
            strSQL.AppendLine("FROM dbo.fnUsers_GetUser(@uid) ")

            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL.ToString, cn)
                    cmd.Parameters.AddWithValue("@uid", Me.Id)
                    cmd.CommandText = strSQL.ToString
                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        ' With several rows each one is mapped over the last, and ris holds the
                        ' result of the final row.
                        If dr.HasRows Then
                            While dr.Read
                                ris = CompileBaseData(dr)
                            End While
                            ' Permissions, roles and groups load in that order. Each runs only if
                            ' the previous step returned OK, so the first failure is what ris
                            ' holds.
                            If ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then
                                ris = Me.LoadPermissions
                                If ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then
                                    ris = Me.LoadRoles
                                    If ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then
                                        ris = Me.LoadGroups()
                                    End If
                                End If
                            End If
                            ' Runs whatever the chain returned, and its result replaces ris. After
                            ' a successful signature load, ris reads OK even if an earlier step
                            ' had failed.
                            If Me.SignatureAttachmentId > 0 Then ris = Me.LoadSignature
                        Else
                            ' No row for the id gives InternalServerError, not the BadRequest used
                            ' by DoDBLogin.
                            ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
                            ris.StatusDescription = "User not found"
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ris.SetFromException(ex)
        End Try

        Return ris
    End Function

    ''' <summary>
    ''' Carica i ruoli
    ''' </summary>
    Function LoadRoles() As LogHelper.ResponseInfo
        ' Appends one UserRole per row of UsersRoles joined to Roles for this user. Nothing is
        ' cleared first, so calling it again adds the same roles again.
        Dim ris As New LogHelper.ResponseInfo
        Try
            Using cn As New SqlClient.SqlConnection(Engine.SettingsManager.ConnectionStrings.CALTADEX2_0)
                Dim sqlCmd As New System.Text.StringBuilder
                sqlCmd.AppendLine(" SELECT dbo.Roles.RoleId") _
                    .AppendLine(" ,dbo.Roles.Description") _
                    .AppendLine(" ,dbo.Roles.Cost") _
                    .AppendLine(" ,dbo.Roles.CalendarDateCategoryId") _
                    .AppendLine(" FROM dbo.UsersRoles INNER JOIN") _
                    .AppendLine(" dbo.Roles ON dbo.UsersRoles.RoleId = dbo.Roles.RoleId") _
                    .AppendLine(" WHERE (dbo.UsersRoles.UserId = @UserId)")

                Using cmd As New SqlClient.SqlCommand(sqlCmd.ToString, cn)
                    With cmd.Parameters
                        .AddWithValue("@UserId", Me.Id)
                    End With

                    cn.Open()
                    Using rd As SqlDataReader = cmd.ExecuteReader()
                        While rd.Read
                            Dim rl As New UserRole
                            With rl
                                ' TryParse leaves Id at 0 and Cost at 0 when the text does not
                                ' parse. CalendarDateCategoryId is assigned directly, so a NULL
                                ' there throws and is returned through the catch.
                                Integer.TryParse("" & rd("RoleId"), .Id)
                                .Description = "" & rd("Description")
                                Double.TryParse("" & rd("Cost"), .Cost)
                                .CalendarDateCategoryId = rd("CalendarDateCategoryId")
                            End With
                            Me.Roles.Items.Add(rl)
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
    ''' Carica i permessi attraverso i gruppi
    ''' </summary>
    Function LoadPermissions() As LogHelper.ResponseInfo
        ' Reads the distinct permissions the table function returns for this user and appends each
        ' one to Permissions. HasPermission later searches that list.
        Dim ris As New LogHelper.ResponseInfo
        Dim strSQL As New StringBuilder
        Try


            strSQL.AppendLine("select distinct PermissionId, code, description ")
            strSQL.AppendLine("FROM fnUser_Permissions(@UserId) ")

            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL.ToString, cn)
                    cmd.Parameters.AddWithValue("@UserId", Me.Id)
                    cmd.CommandText = strSQL.ToString
                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        If dr.HasRows Then
                            While dr.Read
                                Me.Permissions.Add(New UserPermission(dr))
                            End While

                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ris.SetFromException(ex)
        End Try

        Return ris
    End Function

    ''' <summary>
    ''' Carica i gruppi
    ''' </summary>
    Function LoadGroups() As LogHelper.ResponseInfo
        ' The function returns one row per group level, so several rows can belong to one group.
        ' For example, rows (G1, L1), (G1, L2), (G2, L1) yield two groups, G1 with two levels and
        ' G2 with one.
        Dim ris As New LogHelper.ResponseInfo
        Try
            Using cn As New SqlClient.SqlConnection(Engine.SettingsManager.ConnectionStrings.CALTADEX2_0)
                Dim sqlCmd As New System.Text.StringBuilder
                sqlCmd.AppendLine("select *") _
                    .AppendLine(" from dbo.fnUser_GetGroups(@UserId)") _
                    .AppendLine("")

                Using cmd As New SqlClient.SqlCommand(sqlCmd.ToString, cn)
                    With cmd.Parameters
                        .AddWithValue("@UserId", Me.Id)
                    End With

                    cn.Open()
                    Using rd As SqlDataReader = cmd.ExecuteReader()
                        ' Local to this call, so only rows of this read are merged. Groups already
                        ' in Groups.Items from an earlier call are not reused.
                        Dim dic As New Dictionary(Of Integer, UserGroup)
                        While rd.Read
                            'Get the instance of the group list or create a new one
                            Dim g As UserGroup
                            If dic.ContainsKey(rd("GroupId")) Then
                                g = dic.Item(rd("GroupId"))
                            Else
                                g = New UserGroup
                                ' Groups are added in the order their first row appears. The same
                                ' object is kept in the dictionary, so levels added later also
                                ' show up in Groups.
                                Me.Groups.Items.Add(g)
                                With g
                                    Integer.TryParse("" & rd("GroupId"), .Id)
                                    .Code = "" & rd("Code")
                                    .Description = "" & rd("GroupDescription")
                                End With
                                dic.Add(g.Id, g)
                            End If

                            'Create the new level
                            Dim l As New UserGroupLevel
                            With l
                                .Description = "" & rd("ProfileDescription")
                                .GroupId = g.Id
                                Integer.TryParse("" & rd("GroupLevelId"), .Id)
                                Integer.TryParse("" & rd("ProfileLevel"), .LevelNumber)
                                ' Every level loaded here is marked visible.
                                .Visible = True
                            End With

                            'Add the new level
                            g.Levels.Add(l)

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
    ''' Carica la firma
    ''' </summary>
    Function LoadSignature() As LogHelper.ResponseInfo
        ' Loads the signature attachment, both database data and file, and stores its bytes as
        ' base64. For example, a 300-byte file gives 400 characters, since each 3 bytes become 4
        ' characters.
        Dim ris As New LogHelper.ResponseInfo
        Try
            Dim att As New Attachment
            att.Id = Me.SignatureAttachmentId
            ris = att.LoadAttachment(Attachment.loadDataType.DBDataAndFile)

            If ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then
                ' Rewinds so the copy starts at the first byte, wherever loading left the stream
                ' position.
                att.StreamFile.Position = 0
                Using ms As New IO.MemoryStream()
                    att.StreamFile.CopyTo(ms)

                    Me.SignatureBase64 = Convert.ToBase64String(ms.ToArray())
                End Using
            End If
        Catch ex As Exception
            ris.SetFromException(ex)
            ' Only an exception clears the signature. A non-OK result from LoadAttachment leaves
            ' SignatureBase64 as it was.
            Me.SignatureBase64 = ""
        End Try

        Return ris
    End Function

    ''' <summary>
    ''' Shared lookup that needs no loaded instance. It returns 0 when the user has no row or when
    ''' the query throws; with several rows the last one wins.
    ''' </summary>
    Shared Function GetCloudViewMode(ByVal userId As Integer) As Integer
        Dim ris = 0
        Try
            Using cn As New SqlClient.SqlConnection(Engine.SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand("
select CloudViewMode
from users
where UserId = @uid
", cn)
                    cmd.Parameters.AddWithValue("@uid", userId)
                    Using dr = cmd.ExecuteReader
                        While dr.Read
                            ris = dr("CloudViewMode")
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ris = 0
        End Try

        Return ris
    End Function

#End Region

#Region "Set"

    ''' <summary>
    ''' Controlla i dati obbligatori
    ''' </summary>
    Function CheckField() As LogHelper.ResponseInfo
        ' Checks the required fields. Each failing check overwrites the description, so only the
        ' last failure is reported: with an empty Name and an empty Mail the message is the e-mail
        ' one. SetUser does not call this itself.
        Dim ris As New LogHelper.ResponseInfo
        Try
            If String.IsNullOrWhiteSpace(Me.Name) Then
                ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.BadRequest
                ris.StatusDescription = "Nome utente non compilato."
            End If
            If String.IsNullOrWhiteSpace(Me.Surname) Then
                ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.BadRequest
                ris.StatusDescription = "Cognome utente non compilato."
            End If
            ' Only the login name for the user's type is required. A DomainLogin user may have an
            ' empty Username, and the reverse also holds.
            If Me.TypeId = UserTypeId.DataBaseLogin Then
                If String.IsNullOrWhiteSpace(Me.Username) Then
                    ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.BadRequest
                    ris.StatusDescription = "Username utente non compilato"
                End If
            End If
            If Me.TypeId = UserTypeId.DomainLogin Then
                If String.IsNullOrWhiteSpace(Me.DomainUser) Then
                    ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.BadRequest
                    ris.StatusDescription = "Dominio utente non compilato."
                End If
            End If
            If String.IsNullOrWhiteSpace(Me.Mail) Then
                ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.BadRequest
                ris.StatusDescription = "eMail non corretta."
            End If

            'Check status
            If [Enum].IsDefined(GetType(EnumUserStatus), Me.Status.Id) = False Then
                ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.BadRequest
                ris.StatusDescription = "Lo stato utente non è corretto."
            End If

        Catch ex As Exception
            ris.SetFromException(ex)
        End Try

        Return ris
    End Function

    ''' <summary>
    ''' Salvo l'utente
    ''' </summary>
    Public Function SetUser(ByVal idSaveUser As Integer) As LogHelper.ResponseInfo
        ' Saves the user row, then its groups and roles. It first checks the login name for
        ' uniqueness: Username for DataBaseLogin, DomainUser for every other type.
        Dim ris As New LogHelper.ResponseInfo
        Dim strSQL As New StringBuilder
        Try

            If TypeId = UserTypeId.DataBaseLogin Then
                If Me.IsUsernameAlreadyUsed(Id, Username) Then
                    ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.BadRequest
                    ris.StatusDescription = "Username già in uso."
                    Return ris
                End If
            Else
                ' A Nothing DomainUser throws on Trim here, and the exception is returned through
                ' the catch.
                If Me.IsDomainUsernameAlreadyUsed(Id, DomainUser.Trim) Then
                    ' A duplicate domain name is reported as InternalServerError, while a
                    ' duplicate username gives BadRequest.
                    ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
                    ris.StatusDescription = "Username già in uso."
                    Return ris
                End If

            End If

            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand("", cn)
                    ' Id decides between insert and update. The same parameter set below serves
                    ' both statements.
                    If Me.Id <= 0 Then
                        ' @Password_Hash carries the typed password, and the hash is computed in
                        ' SQL. For a user that is not DataBaseLogin it is NULL, so the stored
                        ' Password is NULL as well.
                        strSQL.AppendLine("declare @p as nvarchar(200) =  @Password_Hash; ")

                        strSQL.AppendLine("INSERT INTO [dbo].[USERS] ")
                        strSQL.AppendLine("([Name],[Surname],[Username],[Domain_Username],[Password],[EMail],[Phone],[Note],StatusId,EmailUsername,EmailPassword,CarsId,Profession,CloudViewMode) ")
                        strSQL.AppendLine("VALUES ")
                        strSQL.AppendLine("(@Name,@Surname,@Username,@Domain_Username, '0x' + CONVERT(NVARCHAR(200), HashBytes('MD5', @p), 2),@EMail,@Phone,@Note,@StatusId,@EmailUsername,@EmailPassword,@car,@profes,@CloudViewMode); ")
                        ' ExecuteScalar below reads the new key from this select and stores it in
                        ' Me.Id.
                        strSQL.AppendLine("SELECT @@IDENTITY; ")
                    Else
                        strSQL.AppendLine("declare @p as nvarchar(200) =  @Password_Hash; ")

                        strSQL.AppendLine("UPDATE [dbo].[USERS] ")
                        strSQL.AppendLine("SET ")
                        strSQL.AppendLine("[Name] = @Name ")
                        strSQL.AppendLine(",[Surname] = @Surname ")
                        strSQL.AppendLine(",[Phone] = @Phone ")
                        strSQL.AppendLine(",[Note] = @Note ")
                        strSQL.AppendLine(",[Username] = @Username ")
                        strSQL.AppendLine(",[Domain_Username] = @Domain_Username ")

                        ' A blank Password leaves the stored hash unchanged, so editing other
                        ' fields does not require retyping it.
                        If Not String.IsNullOrWhiteSpace(Me.Password) Then strSQL.AppendLine(",[Password] = '0x' + CONVERT(nVARCHAR(200), HashBytes('MD5', @p), 2) ")

                        strSQL.AppendLine(",[EMail] = @EMail ")
                        strSQL.AppendLine(",[StatusId] = @StatusId ")
                        strSQL.AppendLine(",[EmailUsername] = @EmailUsername ")
                        strSQL.AppendLine(",[EmailPassword] = @EmailPassword ")
                        strSQL.AppendLine(",[CarsId] = @car ")
                        strSQL.AppendLine(",[Profession] = @profes ")
                        strSQL.AppendLine("where userid = @uid ")

                        ' Only the update references @uid. The insert relies on the identity
                        ' column instead.
                        cmd.Parameters.AddWithValue("@uid", Me.Id)
                    End If
                    cmd.Parameters.AddWithValue("@Name", Me.Name)
                    cmd.Parameters.AddWithValue("@Surname", Me.Surname)
                    cmd.Parameters.AddWithValue("@Description", If(Not String.IsNullOrEmpty(Me.Description), Me.Description, DBNull.Value))
                    cmd.Parameters.AddWithValue("@User_Type_Id", Me.TypeId)
                    ' The name of the other login kind is written as NULL, so changing TypeId
                    ' clears the previous login name.
                    cmd.Parameters.AddWithValue("@Domain_Username", If(Me.TypeId <> UserTypeId.DomainLogin, DBNull.Value, Me.DomainUser.Trim))
                    cmd.Parameters.AddWithValue("@Username", If(Me.TypeId <> UserTypeId.DataBaseLogin, DBNull.Value, Me.Username.Trim))
                    cmd.Parameters.AddWithValue("@Password_Hash", If(Me.TypeId <> UserTypeId.DataBaseLogin, DBNull.Value, Me.Password))
                    ' An empty Mail is stored as NULL. A Nothing Mail throws on Length and is
                    ' returned through the catch.
                    cmd.Parameters.AddWithValue("@EMail", If(Me.Mail.Length <> 0, Me.Mail, DBNull.Value))
                    cmd.Parameters.AddWithValue("@StatusId", Me.Status.Id)
                    cmd.Parameters.AddWithValue("@Phone", Me.Phone)
                    cmd.Parameters.AddWithValue("@Note", Me.Note)
                    cmd.Parameters.AddWithValue("@EmailUsername", If(Not String.IsNullOrWhiteSpace(Me.EmailUsername), Me.EmailUsername, DBNull.Value))
                    cmd.Parameters.AddWithValue("@EmailPassword", If(Not String.IsNullOrWhiteSpace(Me.EmailPassword), Me.EmailPassword, DBNull.Value))
                    cmd.Parameters.AddWithValue("@car", Me.Car.Id)
                    cmd.Parameters.AddWithValue("@profes", Me.Profession)
                    ' The insert always stores KiteBlue regardless of the CloudViewMode property,
                    ' and the update does not touch the column.
                    cmd.Parameters.AddWithValue("@CloudViewMode", CloudViewModeEnum.KiteBlue)
                    cmd.CommandText = strSQL.ToString

                    If Me.Id > 0 Then
                        cmd.ExecuteNonQuery()
                    Else
                        ' Sets Me.Id before groups and roles are saved, so both are attached to
                        ' the new row.
                        Me.Id = cmd.ExecuteScalar()
                    End If

                    'Salvataggio gruppi
                    Me.Groups.SetToUser(Me.Id)

                    'Salvataggio ruoli
                    Me.Roles.SetToUser(Me.Id)

                    ' Saving a user as Active deletes failed-attempt logs under both login names.
                    ' Otherwise the count checked by Login would deny access again right after
                    ' reactivation.
                    If Me.Status.Id = EnumUserStatus.Active Then
                        ''elimino i log che tengono conto dei tentativi di accesso al sito
                        Log.DeleteLogAttempts(Me.Username)
                        Log.DeleteLogAttempts(Me.DomainUser)
                    End If

                End Using
            End Using

        Catch ex As Exception
            ris.SetFromException(ex)
        End Try

        Return ris
    End Function

    ''' <summary>
    ''' Controlla se gli username sono in uso
    ''' </summary>
    Public Function IsUsernameAlreadyUsed(ByVal idToExclude As Integer, ByVal username As String) As Boolean
        ' Starts True so that any error, including a failed connection, reports the name as taken
        ' and blocks the save.
        Dim flag As Boolean = True
        Dim strSQL As New StringBuilder
        Try
            strSQL.AppendLine("select userid ")
            strSQL.AppendLine("FROM users ")
            strSQL.AppendLine("where username = @usn ")

            Using cn As New SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand("", cn)
                    ' A positive id excludes the user's own row, so an update that keeps the same
                    ' username is not a conflict. The clause is appended before CommandText is
                    ' set.
                    If idToExclude > 0 Then
                        strSQL.AppendLine("and userid <> @uid ")
                        cmd.Parameters.AddWithValue("@uid", idToExclude)
                    End If
                    cmd.Parameters.AddWithValue("@usn", username.Trim)
                    cmd.CommandText = strSQL.ToString

                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        If dr.HasRows Then
                            flag = True
                        Else
                            flag = False
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            flag = True
        End Try

        Return flag
    End Function

    ''' <summary>
    ''' Same check as IsUsernameAlreadyUsed but against Domain_Username and the user_id column.
    ''' "where 1=1" lets each condition be appended with "and".
    ''' </summary>
    Public Function IsDomainUsernameAlreadyUsed(ByVal idToExclude As Integer, ByVal username As String) As Boolean
        Dim flag As Boolean = True
        Dim strSQL As New StringBuilder
        Try
            strSQL.AppendLine("select user_id ")
            strSQL.AppendLine("FROM users ")
            strSQL.AppendLine("where 1=1 ")

            Using cn As New SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand("", cn)
                    If idToExclude > 0 Then
                        strSQL.AppendLine("and user_id <> @uid ")
                        cmd.Parameters.AddWithValue("@uid", idToExclude)
                    End If
                    strSQL.AppendLine("and Domain_Username = @usn ")
                    cmd.Parameters.AddWithValue("@usn", username.Trim)
                    cmd.CommandText = strSQL.ToString

                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        If dr.HasRows Then
                            flag = True
                        Else
                            flag = False
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            flag = True
        End Try

        Return flag
    End Function

    ''' <summary>
    ''' Salva la lingua scelta dall'utente
    ''' </summary>
    Function SetLanguage(ByVal newLanguageCode As String) As LogHelper.ResponseInfo
        Dim ris As New LogHelper.ResponseInfo
        Dim strSQL As New StringBuilder
        Try
            ' Normalizes the input: Nothing becomes empty, then spaces are trimmed, quotes removed
            ' and the text upper-cased. For example, " it'" becomes "IT".
            Dim code = If(newLanguageCode, "").Trim.Replace("""", "").Replace("'", "").ToUpper

            ' Returns before touching the database when nothing remains after cleaning.
            If String.IsNullOrEmpty(code) Then
                ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
                ris.StatusDescription = GlobalFunctions.GetResource(13, Me.LanguageCode)
                Return ris
            End If

            strSQL.AppendLine("update users ")
            strSQL.AppendLine("set Language = @newLanguage ")
            strSQL.AppendLine("where user_id = @uid")

            Using cn As New SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL.ToString, cn)
                    cmd.Parameters.AddWithValue("@uid", Me.Id)
                    cmd.Parameters.AddWithValue("@newLanguage", code)
                    cmd.CommandText = strSQL.ToString

                    cmd.ExecuteNonQuery()
                End Using
            End Using
            ' Updated only after the statement ran. The number of affected rows is not checked, so
            ' an unknown id still changes the property.
            Me.Language = code

        Catch ex As Exception
            ris.SetFromException(ex)
        End Try

        Return ris
    End Function

    ''' <summary>
    ''' Salva l'intervallo per il refresh automatico
    ''' </summary>
    Function SetRefreshInterval(ByVal newInterval As Integer) As LogHelper.ResponseInfo
        ' Stores the interval as given, without range checks, then mirrors it on the object after
        ' the update runs.
        Dim ris As New LogHelper.ResponseInfo
        Dim strSQL As New StringBuilder
        Try
            strSQL.AppendLine("update users ")
            strSQL.AppendLine("set Refresh_Interval = @Refresh_Interval ")
            strSQL.AppendLine("where user_id = @uid")

            Using cn As New SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL.ToString, cn)
                    cmd.Parameters.AddWithValue("@uid", Me.Id)
                    cmd.Parameters.AddWithValue("@Refresh_Interval", newInterval)
                    cmd.CommandText = strSQL.ToString

                    cmd.ExecuteNonQuery()
                End Using
            End Using
            Me.RefreshInterval = newInterval
        Catch ex As Exception
            ris.SetFromException(ex)
        End Try

        Return ris
    End Function

    ''' <summary>
    ''' Blocco l'account
    ''' </summary>
    Public Function DisableUser(ByVal username As String) As LogHelper.ResponseInfo
        ' Sets Enabled to 0 on every row whose username or domain username equals the argument.
        ' Login calls it when the attempt limit is exceeded.
        Dim ris As New LogHelper.ResponseInfo
        Dim strSQL As New StringBuilder
        Try
            strSQL.AppendLine("update users ")
            strSQL.AppendLine("set Enabled = @Enabled ")
            strSQL.AppendLine("where username = @uid or domain_username = @uid")

            Using cn As New SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL.ToString, cn)
                    cmd.Parameters.AddWithValue("@uid", username)
                    cmd.Parameters.AddWithValue("@Enabled", 0)
                    cmd.CommandText = strSQL.ToString

                    cmd.ExecuteNonQuery()
                End Using
            End Using

        Catch ex As Exception
            ris.SetFromException(ex)
        End Try

        Return ris
    End Function


    ''' <summary>
    ''' Aggiorna l'id allegato della firma
    ''' </summary>
    Function UpdateSignatureAttachmentId(ByVal attachmentId As Integer) As LogHelper.ResponseInfo
        ' Writes the new attachment id, then mirrors it on the object, so a following LoadUser or
        ' LoadSignature uses the new file.
        Dim ris As New LogHelper.ResponseInfo
        Dim strSQL As New StringBuilder
        Try
            strSQL.AppendLine("update users ")
            strSQL.AppendLine("set SignatureAttachmentId = @SignatureAttachmentId ")
            strSQL.AppendLine("where UserId = @uid")

            Using cn As New SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL.ToString, cn)
                    cmd.Parameters.AddWithValue("@uid", Me.Id)
                    cmd.Parameters.AddWithValue("@SignatureAttachmentId", attachmentId)
                    cmd.CommandText = strSQL.ToString

                    cmd.ExecuteNonQuery()
                End Using
            End Using
            Me.SignatureAttachmentId = attachmentId
        Catch ex As Exception
            ris.SetFromException(ex)
        End Try

        Return ris
    End Function

    ''' <summary>
    ''' Shared: sets the column to NULL for any user id. CompileBaseData reads NULL back as 0, so
    ''' LoadUser skips the signature afterwards.
    ''' </summary>
    Public Shared Function DeleteSignatureAttachmentId(ByVal userId As Integer) As LogHelper.ResponseInfo
        Dim ris As New LogHelper.ResponseInfo
        Dim strSQL As New StringBuilder
        Try
            strSQL.AppendLine("update users ")
            strSQL.AppendLine("set SignatureAttachmentId = @SignatureAttachmentId ")
            strSQL.AppendLine("where UserId = @uid")

            Using cn As New SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL.ToString, cn)
                    cmd.Parameters.AddWithValue("@uid", userId)
                    cmd.Parameters.AddWithValue("@SignatureAttachmentId", DBNull.Value)
                    cmd.CommandText = strSQL.ToString

                    cmd.ExecuteNonQuery()
                End Using
            End Using

        Catch ex As Exception
            ris.SetFromException(ex)
        End Try

        Return ris
    End Function

    ''' <summary>
    ''' Set new token
    ''' </summary>
    Function SetNewToken(ByVal applicationCode As String) As LogHelper.ResponseInfo
        ' SQL generates the token with newid(), inserts it with the user id and application code,
        ' and returns it in the same batch. Each call adds a row, and earlier tokens are not
        ' removed here.
        Dim ris As New LogHelper.ResponseInfo
        Try
            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                Using cmd As New SqlClient.SqlCommand("DECLARE @tk uniqueidentifier = newid(); INSERT INTO UsersTokens (userId, token, AppCode) VALUES (@uid, @tk, @AppCode); SELECT @tk as TOKEN", cn)
                    cn.Open()
                    cmd.Parameters.AddWithValue("uid", Me.Id)
                    cmd.Parameters.AddWithValue("@AppCode", applicationCode)
                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        ' If no row comes back, Token keeps its previous value and the status is
                        ' left as created.
                        If dr.HasRows Then
                            While dr.Read()

                                Me.Token = If(dr("TOKEN").ToString, "")

                            End While
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ris.SetFromException(ex)
        End Try

        Return ris
    End Function

#End Region

#Region "Get"
    ''' <summary>
    ''' Return the id from the token
    ''' </summary>
    ''' <param name="token">Token value</param>
    Public Function GetUserId(ByVal token As String) As LogHelper.ResponseInfo
        ' Sets Me.Id from the UsersTokens row for the token. An unknown token leaves Id unchanged
        ' and the result untouched, so the status alone does not show whether a match was found.
        Dim ris As New LogHelper.ResponseInfo
        Dim strSQL As New StringBuilder

        Try
            strSQL.AppendLine("select [userid] ")
            strSQL.AppendLine("from [UsersTOKENS] ")
            strSQL.AppendLine("where [Token] = @token")

            Using cn As New SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                Using cmd As New SqlCommand(strSQL.ToString(), cn)
                    cmd.Parameters.AddWithValue("token", token)
                    cn.Open()
                    Using dr As SqlDataReader = cmd.ExecuteReader
                        While dr.Read
                            Me.Id = dr("userid")
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ris.SetFromException(ex)
        End Try

        Return ris
    End Function

#End Region

End Class
