''' <summary>
''' Exercises LicenseManager against a licence library that refuses every booking. Each test creates
''' its own manager in a Using block and builds a complete License with LicenseBuilder. BookLicense
''' and FreeLicense must fail and report each failure, with the library's refusal text, through
''' OnResult. GetLicense must give an empty list with a single successful result. SetLicense rejects
''' licences without code or user id, and CheckBitSetManuell reads bits of a value itself.
''' </summary>
Public Class LicenseManagerTests

    Private Shared Function FullLicense() As License
        Return New LicenseBuilder().AddLicenseCode("ABCD-1234").AddProgrammCode("TS").AddProgrammVersion("1.0").AddUserName("max").AddHostName("host").AddUserId("7").Build()
    End Function

    <Fact>
    Public Sub BookingIsRefusedWithTheLibrarysText()
        Using manager = LicenseManager.Create()
            Dim results As New List(Of LicenseResult)
            ' Every OnResult is collected, so the count below shows how many results the calls
            ' raised.
            AddHandler manager.OnResult, Sub(sender, result) results.Add(result)
            Assert.True(manager.SetLicense(FullLicense()))

            Assert.False(manager.BookLicense())
            Assert.False(manager.FreeLicense())

            ' Two results, one from each refused call, so SetLicense raised none.
            Assert.Equal(2, results.Count)
            Assert.All(results, Sub(r)
                                    Assert.False(r.Success)
                                    Assert.NotEqual(0UI, r.ErrorCode)
                                    Assert.Contains("verweigert", r.Errortext)
                                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub GetLicenseReturnsNoRecordAndNoFeatureBit()
        Using manager = LicenseManager.Create()
            manager.SetLicense(FullLicense())
            Dim results As New List(Of LicenseResult)
            ' The handler is added after SetLicense, so only GetLicense's result is collected.
            AddHandler manager.OnResult, Sub(sender, result) results.Add(result)
            Assert.Empty(manager.GetLicense())
            Assert.True(Assert.Single(results).Success, results(0).Errortext)
            ' Gives False even for -1, whose bits are all set.
            Assert.False(manager.CheckBitSet(-1, 0))
        End Using
    End Sub

    <Fact>
    Public Sub SetLicenseNeedsCodeAndUserId()
        Using manager = LicenseManager.Create()
            Dim withoutCode = FullLicense()
            ' A code of blanks counts as missing, like an empty user id.
            withoutCode.LicenseCode = " "
            Assert.False(manager.SetLicense(withoutCode))
            Dim withoutUser = FullLicense()
            withoutUser.UserId = ""
            Assert.False(manager.SetLicense(withoutUser))
            Assert.False(manager.SetLicense(Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub CheckBitSetManuellReadsTheMap()
        Using manager = LicenseManager.Create()
            ' &B101 is 5: bits 0 and 2 are set, bit 1 is not.
            Assert.True(manager.CheckBitSetManuell(&B101, 0))
            Assert.False(manager.CheckBitSetManuell(&B101, 1))
            Assert.True(manager.CheckBitSetManuell(&B101, 2))
        End Using
    End Sub

End Class
