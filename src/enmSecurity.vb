''' <summary>
''' The level stored in [User].iLevel.
''' </summary>
Public Enum enmSecurityUserLevel
    Guest = 0
    Limited = 1
    Admin = 2
    Custom = 3
End Enum

''' <summary>
''' Each mode is one decimal digit of a security object's access value: IsAccessed compares the
''' value's last digits with the mode's.
''' </summary>
Public Enum enmSecurityAccessMod
    Read = 1
    Write = 10
    Delete = 100
    Play = 1000
    CreateUser = 10000
    DelUser = 100000
    OnlinePlay = 1000000
End Enum
