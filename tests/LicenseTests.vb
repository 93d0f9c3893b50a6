Imports Xunit

''' <summary>
''' Checks the license layer with no key or native library present, so every call is expected to
''' fail, throw or return an empty result. It covers a derived NorsaVik class whose server lookup
''' always fails, the EH, DH and XorH hex text helpers, and LicenseManager, which only accepts
''' LockStarPk. It also covers the LockStarPkIf and LicenseLockStarPk argument checks that reject
''' bad input before any device is reached.
''' </summary>
Public Class LicenseTests

    ''' <summary>
    ''' NorsaVik is MustInherit: a caller derives its own protection class.
    ''' </summary>
    Private Class Protection
        Inherits NorsaVik.NorsaVik
        ''' <summary>
        ''' Always reports failure with a fixed message, so any check that consults a server takes
        ''' its failure path.
        ''' </summary>
        Public Overrides Function Server_Get(intPro As Integer, ByRef strMessage As String) As Boolean
            strMessage = "no server"
            Return False
        End Function
    End Class

    <Fact>
    Public Sub EncodesDecodesAndChecksHexText()
        Dim encoded As String = NorsaVik.NorsaVik.EH(5, 66, "AB漢")
        ' Three characters become 24 hex digits, which is eight digits per character, and the
        ' multi-byte character round-trips through DH with the same two arguments.
        Assert.Equal(24, encoded.Length)
        Assert.Equal("AB漢", NorsaVik.NorsaVik.DH(5, 66, encoded))
        Assert.Equal("3   ", NorsaVik.NorsaVik.XorH(5, 66, NorsaVik.NorsaVik.EH(5, 66, "AB")))
        ' Digits that are not hex do not throw: with both arguments zero, "zzzzzzzz" decodes to a
        ' single NUL character.
        Assert.Equal(ChrW(0).ToString(), NorsaVik.NorsaVik.DH(0, 0, "zzzzzzzz"))
        ' With a first argument of 200, this eight-digit block decodes to an empty string instead
        ' of raising an error.
        Assert.Equal("", NorsaVik.NorsaVik.DH(200, 0, "00FF00FF"))
    End Sub

    <Fact>
    Public Sub WithoutAKeyTheProtectionCheckFails()
        Dim protection As New Protection
        Dim message As String = ""
        ' With no key, Hard_Check returns False and leaves a message containing "sx32w", the type
        ' at None and the server name at -1.
        Assert.False(protection.Hard_Check(message))
        Assert.Contains("sx32w", message)
        Assert.Equal(LicenseType.None, protection.Protection_Type)
        Assert.Equal(-1S, protection.SP_ServerName)
        message = ""
        Assert.False(protection.InitaInitialize(message))
        Assert.Contains("sx32w", message)
        ' Passing 1 as the second argument does not change the outcome, and the type stays None.
        Assert.False(protection.InitaInitialize(message, 1))
        Assert.Equal(LicenseType.None, protection.Protection_Type)

        protection.SetLicenseInfo()
        ' SetLicenseInfo without a license leaves the code at 0, and both the "False" check and
        ' the release report failure.
        Assert.Equal(0, protection.Protection_Code)
        Assert.False(protection.SetAndCheckLicenseInfo(message, "False"))
        Assert.False(protection.Superpro_ReleaseLicense())
    End Sub

    <Fact>
    Public Sub LicenseManagerServesLockStarPkOnly()
        ' Any type other than LockStarPk is refused with ArgumentException before the native
        ' library is needed; LockStarPk then fails with DllNotFoundException because that library
        ' cannot be found.
        Assert.Throws(Of ArgumentException)(Function() LicenseManager.Instance.GetLicense(LicenseType.Superpro))
        Assert.Throws(Of ArgumentException)(Function() LicenseManager.Instance.GetAllLicenses(LicenseType.Cloud))
        Assert.Throws(Of DllNotFoundException)(Function() LicenseManager.Instance.GetLicense(LicenseType.LockStarPk))
        Assert.Throws(Of DllNotFoundException)(Function() LicenseManager.Instance.GetAllLicenses(LicenseType.LockStarPk))
    End Sub

    <Fact>
    Public Sub AdminPasswordsAreCheckedBeforeTheDevice()
        ' An empty string counts as ASCII, so the null result for an empty password comes from a
        ' separate emptiness rule.
        Assert.True(LockStarPkIf.IsAsciiString(""))
        Assert.False(LockStarPkIf.IsAsciiString("pässword"))
        Assert.Null(LockStarPkIf.CheckAndConvertToAsciiAdminPassword(""))
        Assert.Null(LockStarPkIf.CheckAndConvertToAsciiAdminPassword("パスワード"))
        ' The length limit is 15: sixteen "a"s give Nothing, while fifteen come back unchanged.
        Assert.Null(LockStarPkIf.CheckAndConvertToAsciiAdminPassword(New String("a"c, 16)))
        Assert.Equal(New String("a"c, 15), LockStarPkIf.CheckAndConvertToAsciiAdminPassword(New String("a"c, 15)))
        ' Passing an explicit encoding still returns the same ASCII text for a plain password.
        Assert.Equal("Pass1234", LockStarPkIf.CheckAndConvertToAsciiAdminPassword("Pass1234", Text.Encoding.Unicode))

        ' Guid.Empty is never used because the argument checks return InvalidArgument first: an
        ' empty old password or a non-ASCII new one is enough to fail.
        Assert.Equal(LockStarPkIfResult.InvalidArgument, LockStarPkIf.ChangeAdminPassword(Guid.Empty, "", "new"))
        Assert.Equal(LockStarPkIfResult.InvalidArgument, LockStarPkIf.ChangeAdminPassword(Guid.Empty, "old", "ñew"))
        ' New Byte(62) holds 63 bytes, and that buffer is refused just as Nothing is.
        Assert.Equal(LockStarPkIfResult.InvalidArgument, LockStarPkIf.WriteUserArea(Guid.Empty, 0, New Byte(62) {}))
        Assert.Equal(LockStarPkIfResult.InvalidArgument, LockStarPkIf.WriteUserArea(Guid.Empty, 0, Nothing))
    End Sub

    <Fact>
    Public Sub LockStarPkRefusesBadArgumentsBeforeTheDevice()
        Dim license As New LicenseLockStarPk(Guid.Empty)
        ' Initialize with an empty string throws InvalidOperationException and leaves
        ' IsInitialized False; WriteData(Nothing) throws ArgumentException.
        Assert.Throws(Of InvalidOperationException)(Sub() license.Initialize(""))
        Assert.False(license.IsInitialized)
        Assert.Throws(Of ArgumentException)(Sub() license.WriteData(Nothing))
    End Sub

End Class
