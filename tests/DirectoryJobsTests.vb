''' <summary>
''' The directory server settings against both stand-ins, and the directory lookup at the end of
''' a user's validation.
''' </summary>
<Collection("Stand-ins")>
Public Class DirectoryJobsTests
    Private ReadOnly settings As New clsActiveDirectory, errors As New ErrorProvider, txtDomain As New TextBox
    Private ReadOnly txtIP() As FinIntegrateADUser_IPNumberBox = {New FinIntegrateADUser_IPNumberBox, New FinIntegrateADUser_IPNumberBox, New FinIntegrateADUser_IPNumberBox, New FinIntegrateADUser_IPNumberBox}
    Private blnCloseForm As Boolean = True

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from a freshly opened folder
    ''' and freshly initialized settings; blnCloseForm starts True so the first test can see the
    ''' initializer clear it.
    ''' </summary>
    Public Sub New()
        OpenWithFinIntegrateFolder()
        settings.gf_IntializeForm(txtIP(0), txtIP(1), txtIP(2), txtIP(3), txtDomain, blnCloseForm)
    End Sub

    Private Function Validate(sAddress As String, sDomain As String) As Boolean
        ' The appended dots give at least four parts. "10.1" splits into "10", "1", "", "", "", so
        ' short addresses fill the boxes without an index error.
        Dim parts() As String = (sAddress & "...").Split("."c)
        For i As Integer = 0 To 3
            txtIP(i).Text = parts(i)
        Next
        txtDomain.Text = sDomain
        Return settings.gf_Validate(errors, txtIP(0), txtIP(1), txtIP(2), txtIP(3), txtDomain)
    End Function

    <Fact>
    Public Sub SettingsAreReadFromTheDataFileAndTheConnectionFromTheFolder()
        Assert.False(blnCloseForm)
        Assert.NotEqual("", clsConnection.strConnection)
        ' A row is added straight to the loaded data file's table, and a second initialization
        ' must copy it into the four boxes and the domain box.
        lDSMain.Tables("ActiveDirectory").Rows.Add("10.1.2.3", "corp.example.com")
        settings.gf_IntializeForm(txtIP(0), txtIP(1), txtIP(2), txtIP(3), txtDomain, blnCloseForm)
        Assert.Equal({"10", "1", "2", "3", "corp.example.com"}, {txtIP(0).Text, txtIP(1).Text, txtIP(2).Text, txtIP(3).Text, txtDomain.Text})
        lDSMain.Tables.Remove("ActiveDirectory")
        clsConnection.strConnection = ""
        ' With no ActiveDirectory table and no connection string, initialization must show exactly
        ' one message and ask the caller to close the form.
        Assert.Single(Answering(DialogResult.OK, Sub() settings.gf_IntializeForm(txtIP(0), txtIP(1), txtIP(2), txtIP(3), txtDomain, blnCloseForm)))
        Assert.True(blnCloseForm)
    End Sub

    <Fact>
    Public Sub ValidationNeedsAWholeAddressWithADomainThatTheDirectoryKnows()
        ' Each case checks which box gets the message: a blank part marks its own box, an
        ' out-of-range part such as 300 is prefixed to the message, and an empty address with an
        ' empty domain gives one combined message on the first box.
        Assert.False(Validate("10.1", ""))
        Assert.Equal(Message("InvalidADServerIP"), errors.GetError(txtIP(2)))
        Assert.False(Validate("10.1.300.4", ""))
        Assert.Equal("300 " & Message("InvalidADServerIP"), errors.GetError(txtIP(2)))
        Assert.False(Validate("127.0.0.1", ""))
        Assert.Equal(Message("InvalidADServerDomain"), errors.GetError(txtDomain))
        Assert.False(Validate("", "example.com"))
        Assert.Equal(Message("InvalidADServerIP"), errors.GetError(txtIP(0)))
        Assert.False(Validate("", ""))
        Assert.Equal(Message("ErrFinIntegrateADUser"), errors.GetError(txtIP(0)))
        Assert.False(Validate("127.0.0.1", "example.org"))
        Assert.Equal(Message("InvalidActiveDirectory"), errors.GetError(txtIP(0)))
        Assert.True(Validate("127.0.0.1", "example.com"))
    End Sub

    <Fact>
    Public Sub SavingWritesTheDataFileAndTheSystemSettings()
        ' An all-zero address is expected to be stored as an empty ADServer.
        Validate("0.0.0.0", "example.com")
        Assert.True(settings.gf_SaveRecord(txtIP(0), txtIP(1), txtIP(2), txtIP(3), txtDomain))
        Assert.Equal({"", "example.com"}, Query("SELECT ADServer, ADDomain FROM M_SystemSetting").Rows(0).ItemArray)
        Validate("127.0.0.1", "example.com")
        Assert.True(settings.gf_SaveRecord(txtIP(0), txtIP(1), txtIP(2), txtIP(3), txtDomain))
        Assert.Equal({"127.0.0.1", "example.com"}, Query("SELECT ADServer, ADDomain FROM M_SystemSetting").Rows(0).ItemArray)
        Dim ds As New DataSet
        ds.ReadXml(sDataLocationPath)
        Assert.Equal({"127.0.0.1", "example.com"}, ds.Tables("ActiveDirectory").Rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub AUserMustBeInTheDirectory()
        Validate("127.0.0.1", "example.com")
        settings.gf_SaveRecord(txtIP(0), txtIP(1), txtIP(2), txtIP(3), txtDomain)
        Using form As New UserForm
            ' The lookup runs against the directory settings saved just above; a name the
            ' directory lacks is marked on the user id box.
            Assert.True(form.FillAndValidate("EXAMPLE\mlee", 3, 1))
            Assert.False(form.FillAndValidate("nobody", 3, 1))
            Assert.Equal(Message("InvalidADUser"), form.Errors.GetError(form.txtUserId))
        End Using
    End Sub

    <Fact>
    Public Sub AFailedDatabaseUpdateLeavesTheDataFileAsItWas()
        Validate("127.0.0.1", "example.com")
        ' Port 1 with a two-second timeout makes the update fail quickly; the data file's
        ' ActiveDirectory table must still be empty afterwards.
        clsConnection.strConnection = "Data Source=127.0.0.1,1;Connect Timeout=2"
        Assert.Single(Answering(DialogResult.OK, Sub() Assert.False(settings.gf_SaveRecord(txtIP(0), txtIP(1), txtIP(2), txtIP(3), txtDomain))))
        Dim ds As New DataSet
        ds.ReadXml(sDataLocationPath)
        Assert.Equal(0, ds.Tables("ActiveDirectory").Rows.Count)
    End Sub
End Class
