''' <summary>
''' Process-wide singleton, reached through Instance, that holds the CurrentLicense chosen by
''' callers and maps a LicenseType to the matching finder. Only LicenseType.LockStarPk is supported;
''' any other type raises ArgumentException. GetLicense yields the first device's license or
''' Nothing. GetAllLicenses returns LicenseLockStarPk.GetAllLicenses's result directly, so it can
''' also be Nothing when no device is found, despite the empty list created first.
''' </summary>
Public Class LicenseManager

    Private _CurrentLicense As LicenseBase

    Private Shared ReadOnly _instance As LicenseManager = New LicenseManager()

    Public Shared ReadOnly Property Instance As LicenseManager
        Get
            Return _instance
        End Get
    End Property

    Public Property CurrentLicense As LicenseBase
        Get
            Return _CurrentLicense
        End Get
        Set(value As LicenseBase)
            _CurrentLicense = value
        End Set
    End Property

    Private Sub New()
        CurrentLicense = Nothing
    End Sub

    Public Function GetLicense(type As LicenseType) As LicenseBase
        Dim license As LicenseBase = Nothing
        Select Case type
            Case LicenseType.LockStarPk
                license = LicenseLockStarPk.GetLicense()
            Case Else
                Throw New ArgumentException("対応していないLicenseTypeです。")
        End Select

        Return license
    End Function

    Public Function GetAllLicenses(type As LicenseType) As System.Collections.Generic.List(Of LicenseBase)
        Dim licenses As System.Collections.Generic.List(Of LicenseBase) = New List(Of LicenseBase)
        Select Case type
            Case LicenseType.LockStarPk
                licenses = LicenseLockStarPk.GetAllLicenses()
            Case Else
                Throw New ArgumentException("対応していないLicenseTypeです。")
        End Select

        Return licenses
    End Function

End Class
