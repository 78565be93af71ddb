''' <summary>
''' The user form's jobs against the SQL Server stand-in, along the path the forms take.
''' </summary>
<Collection("Stand-ins")>
Public Class UserJobsTests
    ''' <summary>
    ''' A new instance is made for each test, so every test starts from a fresh data file pointing
    ''' at the shared FinIntegrate folder, with the connection string emptied.
    ''' </summary>
    Public Sub New()
        OpenWithFinIntegrateFolder()
    End Sub

    <Fact>
    Public Sub UserListShowsDirectoryUsersAndSetsUpTheGroups()
        ' Initialising the form fills the grid with directory users; admin is absent from the
        ' list.
        Using form As New UserForm
            Dim grid As DataGridView = form.dgvSummary.dgvData
            Dim logins = grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("UserLogin").Value)).ToList()
            Assert.Contains("jdoe", logins)
            Assert.Contains("asmith", logins)
            Assert.DoesNotContain("admin", logins)
            Assert.Equal({"User ID", "User Name"}, {grid.Columns("UserLogin").HeaderText, grid.Columns("UserName").HeaderText})
            ' LoginId and UserPassword stay in the grid as hidden columns.
            Assert.False(grid.Columns("LoginId").Visible Or grid.Columns("UserPassword").Visible)
            ' Group codes are compared after sorting, so their order in the combo does not matter.
            Dim groups = CType(form.cboUserGroup.DataSource, DataTable).Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToList()
            Assert.Equal({2, 3, 4}, groups.OrderBy(Function(g) g))
            Assert.Equal(clsConnection.strConnection, form.cboGroupFile.ConnectionString)
            Assert.Equal("GroupName", form.cboGroupFile.ReturnValue)
            ' The lookup uses the connection string loaded during initialisation, shows GroupName,
            ' and ReturnID selects a group file by its code.
            form.cboGroupFile.ReturnID(2, "GroupCode")
            Assert.Equal("Branch Office", form.cboGroupFile.Text)
        End Using
        Using form As New UserForm(True)
            ' When retrieving, the group list starts with an empty row of 0 and "".
            Assert.Equal({0, ""}, CType(form.cboUserGroup.DataSource, DataTable).Rows(0).ItemArray)
        End Using
    End Sub

    <Fact>
    Public Sub ValidationStopsAtTheFirstMissingOrWrongField()
        Using form As New UserForm(True)
            ' Each case fixes the fields that failed before it: a blank id, a taken login, the
            ' same login with a domain prefix, group 0, then no group file.
            Assert.False(form.FillAndValidate(" ", 3, 1))
            Assert.Equal(Message("UserId"), form.Errors.GetError(form.txtUserId))
            Assert.False(form.FillAndValidate("jdoe", 3, 1))
            Assert.Equal(Message("RedundantUserId"), form.Errors.GetError(form.txtUserId))
            Assert.False(form.FillAndValidate("DOMAIN\jdoe", 3, 1))
            Assert.Equal(Message("RedundantUserId"), form.Errors.GetError(form.txtUserId))
            Assert.False(form.FillAndValidate("newuser", 0, 1))
            Assert.Equal(Message("UserGroup"), form.Errors.GetError(form.cboUserGroup))
            ' FillAndValidate leaves the lookup alone when given Nothing, so the selection made
            ' earlier is cleared here with -1.
            form.cboGroupFile.ReturnID(-1, "GroupCode")
            Assert.False(form.FillAndValidate("newuser", 3, Nothing))
            Assert.Equal(Message("DefineFinIntegrateGrpFile"), form.Errors.GetError(form.cboGroupFile))
        End Using
    End Sub

    <Fact>
    Public Sub TheLastAdministratorCanNeitherLeaveGroupTwoNorBeDeleted()
        Using form As New UserForm
            ' This leaves login 2 as the only member of group 2, so moving it to group 3 fails,
            ' and the final True argument runs the delete check instead.
            clsConnection.gf_ExecuteSQL("DELETE FROM M_UserGroup_Access WHERE Fin_UserGroupCode = 2 AND LoginId <> 2")
            Assert.False(form.FillAndValidate("admin", 3, 1, "2", 2))
            Assert.Equal(Message("checkAdminEdit"), form.Errors.GetError(form.cboUserGroup))
            Assert.False(form.User.gf_Validate(form.Errors, form.txtUserId, form.txtUserName, form.cboUserGroup, "2", form.cboGroupFile, 2, True))
            Assert.Equal(Message("CheckAdminDelete"), form.Errors.GetError(form.cboUserGroup))
        End Using
    End Sub

    <Fact>
    Public Sub SavingWritesTheUserAndOneAccessRowPerGroupFile()
        Using form As New UserForm
            ' Group 2 with no group file gets one access row for each group file, read back as "2
            ' 1" and "2 2".
            form.FillAndValidate("admin2", 2, Nothing)
            Assert.True(form.Save())
            Dim sAdmin As String = Query("SELECT LoginId FROM M_User WHERE UserLogin = 'admin2'").Rows(0)(0).ToString
            Assert.Equal({"2 1", "2 2"}, AccessRows(sAdmin))

            ' The login is stored without its domain prefix, while UserName keeps the typed text
            ' and UserPassword is empty.
            form.FillAndValidate("DOMAIN\clerk", 3, 2)
            Assert.True(form.Save())
            Dim user As DataRow = Query("SELECT * FROM M_User WHERE UserLogin = 'clerk'").Rows(0)
            Assert.Equal({"DOMAIN\clerk name", ""}, {user("UserName"), user("UserPassword")})
            Dim sClerk As String = user("LoginId").ToString
            Assert.Equal({"3 2"}, AccessRows(sClerk))
            ' Saving with the user's id and previous group replaces the access rows instead of
            ' adding to them: "3 2" becomes "3 1", then "4 2".
            form.FillAndValidate("clerk", 3, 1)
            Assert.True(form.Save(sClerk, 3))
            Assert.Equal({"3 1"}, AccessRows(sClerk))
            form.FillAndValidate("clerk", 4, 2)
            Assert.True(form.Save(sClerk, 3))
            Assert.Equal({"4 2"}, AccessRows(sClerk))

            ' Moving admin2 from group 2 to group 4 with one file leaves a single access row, and
            ' the new name is stored.
            form.FillAndValidate("admin2", 4, 1)
            form.txtUserName.Text = "Renamed"
            Assert.True(form.Save(sAdmin, 2))
            Assert.Equal({"4 1"}, AccessRows(sAdmin))
            Assert.Equal("Renamed", Query("SELECT UserName FROM M_User WHERE LoginId = " & sAdmin).Rows(0)(0))

            Dim iUsers As Integer = Query("SELECT * FROM M_User").Rows.Count
            ' A prefix and a change of case still clash with the stored "jdoe"; the save shows a
            ' message and adds no row.
            form.FillAndValidate("DOMAIN\JDOE", 3, 1)
            Dim shown = Answering(DialogResult.OK, Sub() Assert.False(form.Save()))
            Assert.Equal({"User login already present!"}, shown)
            Assert.Equal(iUsers, Query("SELECT * FROM M_User").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub RetrievingAUserGivesItsRowItsGroupAndItsGroupFile()
        Using form As New UserForm(True)
            ' Given only an id, the call returns the user's data set; given a group variable and
            ' the lookup, it fills in the group code and selects the user's group file.
            Dim ds As DataSet = form.User.gf_RetrieveRecord("3")
            Assert.Equal("jdoe", ds.Tables(0).Rows(0)("UserLogin"))
            Dim sGroup As String = ""
            Assert.True(form.User.gf_RetrieveRecord("3", sGroup, form.cboGroupFile))
            Assert.Equal("3", sGroup)
            Assert.Equal("Head Office", form.cboGroupFile.Text)
            Assert.Equal("1", form.cboGroupFile.Text("GroupCode"))
        End Using
    End Sub

    <Fact>
    Public Sub DeletingRefusesBuiltInUsersAndAsksFirst()
        Using form As New UserForm
            ' Or, not OrElse, runs all three calls: the empty id gives ErrorDelete, and ids 1 and
            ' 2 give UserGroupDelete.
            Dim shown = Answering(DialogResult.OK, Sub() Assert.False(form.User.gf_DeleteRecord("") Or form.User.gf_DeleteRecord("1") Or form.User.gf_DeleteRecord("2")))
            Assert.Equal({Message("ErrorDelete"), Message("UserGroupDelete"), Message("UserGroupDelete")}, shown)

            form.FillAndValidate("temp", 3, 1)
            form.Save()
            Dim sId As String = Query("SELECT LoginId FROM M_User WHERE UserLogin = 'temp'").Rows(0)(0).ToString
            ' Answering No still returns True but keeps the access row; answering Yes removes the
            ' access rows and the user row.
            Answering(DialogResult.No, Sub() Assert.True(form.User.gf_DeleteRecord(sId)))
            Assert.Single(AccessRows(sId))
            Answering(DialogResult.Yes, Sub() Assert.True(form.User.gf_DeleteRecord(sId)))
            Assert.Empty(AccessRows(sId))
            Assert.Equal(0, Query("SELECT * FROM M_User WHERE LoginId = " & sId).Rows.Count)
        End Using
    End Sub

    ''' <summary>
    ''' Each row is formatted as "Fin_UserGroupCode GroupCode", ordered by GroupCode, and the login
    ''' id is joined straight into the SQL.
    ''' </summary>
    Private Function AccessRows(sLoginId As String) As String()
        Return Query("SELECT Fin_UserGroupCode, GroupCode FROM M_UserGroup_Access WHERE LoginId = " & sLoginId & " ORDER BY GroupCode").Rows.Cast(Of DataRow).Select(Function(r) $"{r(0)} {r(1)}").ToArray()
    End Function
End Class
