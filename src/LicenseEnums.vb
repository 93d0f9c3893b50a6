''' <summary>
''' Numeric codes for a master mode, a master version and the kind of license device or service;
''' None is zero in each.
''' </summary>
Public Enum DobokuMasterMode
    None
    ''' <summary>
    ''' 通常
    ''' </summary>
    通常 = 1
    ''' <summary>
    ''' 社内
    ''' </summary>
    社内 = 8
End Enum

Public Enum DobokuMasterVersion
    None
    Ver5 = 1
End Enum

Public Enum LicenseType
    None
    Hasp4 = 1
    Superpro = 2
    Server = 3
    Pasori = 4
    Cloud = 5
    LockStarPk = 6
End Enum
