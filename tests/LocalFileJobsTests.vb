''' <summary>
''' The jobs that keep to the local files: the data file, the user file and the folder setting.
''' </summary>
Public Class LocalFileJobsTests
    <Fact>
    Public Sub OpeningCreatesTheDataFileThenLoadsIt()
        Dim sPath As String = OpenNewDataFile()
        Assert.True(File.Exists(sPath))
        ' Clearing the shared data set first means the checks below can only pass if the second
        ' gf_IntializeForm reads the tables back from the file that the first call created.
        lDSMain = Nothing
        Call New clsLogin().gf_IntializeForm(sPath)
        ' A new data file has an empty FinIntegrate table and an ActiveDirectory table with an
        ' ActiveDirectoryDomain column, and the global sDataLocationPath keeps the path opened
        ' last.
        Assert.Equal(0, lDSMain.Tables("FinIntegrate").Rows.Count)
        Assert.NotNull(lDSMain.Tables("ActiveDirectory").Columns("ActiveDirectoryDomain"))
        Assert.Equal(sPath, sDataLocationPath)
    End Sub

    <Fact>
    Public Sub LoginAcceptsTheShippedUserAndRefusesOthers()
        OpenNewDataFile()
        ' gf_RetrieveRecord is given no file path, so the shipped user file is put in the program
        ' folder for the duration and removed afterwards, even when an assertion inside fails.
        WithInstalledLic(
            Sub()
                Dim login As New clsLogin
                ' Each refused login opens a message box, which Answering closes with OK and
                ' records, so a wrong password and an unknown login must give exactly two
                ' InvalidLogin texts.
                Dim shown = Answering(DialogResult.OK,
                    Sub()
                        Assert.False(login.gf_RetrieveRecord(New TextBox With {.Text = "admin"}, New TextBox With {.Text = "wrong"}))
                        Assert.False(login.gf_RetrieveRecord(New TextBox With {.Text = "nobody"}, New TextBox With {.Text = "admin"}))
                    End Sub)
                Assert.Equal({Message("InvalidLogin"), Message("InvalidLogin")}, shown)
                Assert.True(login.gf_RetrieveRecord(New TextBox With {.Text = "admin"}, New TextBox With {.Text = "admin"}))
            End Sub)
        ' These globals are checked after the user file is removed: the login leaves gLoginId as
        ' the string "1", clsData.LoginId as the integer 1, and gCompanyName as read from the user
        ' file.
        Assert.Equal("1", gLoginId)
        Assert.Equal(1, clsData.LoginId)
        Assert.Equal("Example Company", gCompanyName)
    End Sub

    <Fact>
    Public Sub ChangingOwnPasswordChecksEachFieldAndTheOldPassword()
        OpenNewDataFile()
        ' The password is written to the copy, so the shipped user file stays as it was for the
        ' other tests.
        Dim sLic As String = Path.Combine(NewFolder(), "user.lic")
        File.Copy(ShippedLic, sLic)
        gLoginId = "1"
        Dim user As New clsUser, errors As New ErrorProvider
        Dim txtUserId As New TextBox, txtUserName As New TextBox
        Dim txtOld As New TextBox, txtNew As New TextBox With {.Text = "secret"}, txtAgain As New TextBox With {.Text = "secret"}
        user.gf_IntializeForm(sLic, txtUserId, txtUserName)
        Assert.Equal({"1", "admin"}, {txtUserId.Text, txtUserName.Text})

        ' With the old password empty, the error lands on txtOld even though the new password and
        ' its confirmation agree.
        Assert.False(user.gf_Validate(errors, txtOld, txtNew, txtAgain))
        Assert.Equal(Message("UserOldPassword"), errors.GetError(txtOld))
        txtOld.Text = "wrong"
        Assert.False(user.gf_Validate(errors, txtOld, txtNew, txtAgain))
        Assert.Equal(Message("InvalidOldPassword"), errors.GetError(txtOld))
        ' The old password is still wrong here, yet the mismatched confirmation is what is
        ' reported on txtAgain.
        txtAgain.Text = "other"
        Assert.False(user.gf_Validate(errors, txtOld, txtNew, txtAgain))
        Assert.Equal(Message("Confirmpassword"), errors.GetError(txtAgain))

        txtOld.Text = "admin" : txtAgain.Text = "secret"
        Assert.True(user.gf_Validate(errors, txtOld, txtNew, txtAgain))
        ' gf_SaveRecord writes the new password encrypted into the given file, and StoredPassword
        ' decrypts it again for the comparison.
        Assert.True(user.gf_SaveRecord(txtNew, sLic))
        Assert.Equal("secret", StoredPassword(sLic))
    End Sub

    <Fact>
    Public Sub ResettingAPasswordNeedsTheCodeOfTheSeriesNo()
        OpenNewDataFile()
        Dim reset As New clsResetPassword, errors As New ErrorProvider
        ' The series box holds the encrypted code and the second box the plain one: "4712" is
        ' refused against the encryption of "4711", and "4711" is accepted.
        Dim txtSeriesNo As New TextBox With {.Text = clsExtended.Encrypt("4711", Key)}
        Assert.False(reset.gf_Validate(errors, txtSeriesNo, New TextBox With {.Text = "4712"}))
        Assert.Equal(Message("ErrResetPasswordSeriesNo"), errors.GetError(txtSeriesNo))
        Assert.True(reset.gf_Validate(errors, txtSeriesNo, New TextBox With {.Text = "4711"}))
        ' gf_SaveRecord takes no path and writes the user file in the program folder; overwriting
        ' its stored password first shows that saving "admin" really rewrote it.
        WithInstalledLic(
            Sub()
                Dim sInstalled As String = Path.Combine(Application.StartupPath, "FinIntegrateADUser_Securities.lic")
                Dim ds As New DataSet
                ds.ReadXml(sInstalled)
                ds.Tables("M_SecurityInformation").Rows(0)("UserPassword") = clsExtended.Encrypt("forgotten", Key)
                ds.WriteXml(sInstalled)
                Assert.True(reset.gf_SaveRecord("admin"))
                Assert.Equal("admin", StoredPassword(sInstalled))
            End Sub)
    End Sub

    <Fact>
    Public Sub CompanyNameIsRequiredAndSaved()
        OpenNewDataFile()
        Dim sLic As String = Path.Combine(NewFolder(), "user.lic")
        File.Copy(ShippedLic, sLic)
        Dim company As New clsSCompany, errors As New ErrorProvider, txtName As New TextBox
        company.gf_IntializeForm(sLic, txtName)
        Assert.Equal("Example Company", txtName.Text)
        ' An empty company name fails validation with InvalidCompanyName on the name box.
        txtName.Text = ""
        Assert.False(company.gf_Validate(errors, txtName))
        Assert.Equal(Message("InvalidCompanyName"), errors.GetError(txtName))
        txtName.Text = "Other Company"
        Assert.True(company.gf_Validate(errors, txtName))
        ' Saving updates gCompanyName in memory and writes the file, which a fresh text box then
        ' reads back.
        Assert.True(company.gf_SaveRecord(sLic, txtName))
        Assert.Equal("Other Company", gCompanyName)
        Dim txtReloaded As New TextBox
        company.gf_IntializeForm(sLic, txtReloaded)
        Assert.Equal("Other Company", txtReloaded.Text)
    End Sub

    <Fact>
    Public Sub FolderMustHoldTheProgramAndIsSavedInTheDataFile()
        Dim sPath As String = OpenNewDataFile()
        Dim folder As New clsFinIntegrate, errors As New ErrorProvider
        ' A new folder is refused because it holds no FinIntegrate.exe; an empty file of that name
        ' is enough to pass.
        Dim txtLocation As New TextBox With {.Text = NewFolder()}
        folder.gf_IntializeForm(txtLocation)
        Assert.False(folder.gf_Validate(errors, txtLocation))
        Assert.Equal(Message("InvalidLocation"), errors.GetError(txtLocation))
        File.WriteAllText(Path.Combine(txtLocation.Text, "FinIntegrate.exe"), "")
        Assert.True(folder.gf_Validate(errors, txtLocation))
        Assert.True(folder.gf_SaveRecord(errors, txtLocation))
        ' Reloading the data file from disk before a new clsFinIntegrate reads the location shows
        ' the folder was stored in the file, not only kept in memory.
        Call New clsLogin().gf_IntializeForm(sPath)
        Dim txtReloaded As New TextBox
        Call New clsFinIntegrate().gf_IntializeForm(txtReloaded)
        Assert.Equal(txtLocation.Text, txtReloaded.Text)
    End Sub
End Class
