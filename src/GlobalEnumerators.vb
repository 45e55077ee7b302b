''' <summary>
''' Shared enumerations with explicit integer values, so reordering members keeps each value while
''' renumbering changes it.
''' </summary>
Public Enum EnumUserStatus
    NotConfirmed = 10
    Active = 20
    Disabled = 30
End Enum

Public Enum LogTypeEnum
    Login = 1
    LoginAttempts = 2
    Debug = 3
    Report = 4
End Enum

Public Enum UserPermissionEnum
    AppAdmin = 1
    ReportingEnabled = 2
    WasteEnabled = 3
    CloseJob = 4
    OpenJob = 5
    MergeJob = 6
    ReviewReports = 7
End Enum

Public Enum CloudViewModeEnum
    KiteBlue = 10
    CaltadexView = 20
End Enum

Public Enum LoginStatusEnum
    ''' <summary>
    ''' ND, being zero, is the default of an unassigned variable of this type.
    ''' </summary>
    ND = 0
    Logged = 1
    ''' <summary>
    ''' Brackets let the keyword Error serve as a member name.
    ''' </summary>
    [Error] = 2
End Enum

Public Enum BuildingSiteStatusEnum
    Open = 1
    Close = 2
    ToConfirm = 3
End Enum

Public Enum UserTypeId
    All = 0
    DataBaseLogin = 1
    DomainLogin = 2
End Enum
