' Manages application user accounts that are matched to Active Directory logins. It fills a user
' form's grid, group combo box and group file lookup, checks the form's entries against M_User,
' M_UserGroup_Access and the directory, and then writes the user and its group access rows. The
' form's controls are passed ByRef together with the edited LoginId, which is empty for a new
' user, and the group the user had before editing. Every query goes through the shared
' clsConnection.strConnection, which gf_IntializeForm loads when it is still empty. Group code 2
' is handled apart throughout: such users get one access row per M_GroupProfile entry and need no
' group file.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports FinIntegrateADUserControl

Public Class clsFinIntegrateUser
    Inherits clsData

#Region "Overides Functions"
    ''' <summary>
    ''' The parameterless overrides have empty bodies, so each returns its type's default (False, or
    ''' Nothing for gf_RetrieveRecord); the form work is done by the Overloads versions below.
    ''' </summary>
    Public Overrides Function gf_DeleteRecord() As Boolean
    End Function
    Public Overrides Function gf_IntializeForm() As Boolean
    End Function
    Public Overrides Function gf_RetrieveRecord() As DataSet
    End Function
    Public Overrides Function gf_SaveRecord() As Boolean
    End Function
    Public Overrides Function gf_Validate() As Boolean
    End Function
#End Region

#Region "Initialize Form"
    ''' <summary>
    ''' Sets blnCloseForm to True when the connection cannot be loaded or any step throws, so the
    ''' caller can tell whether the form is usable; blnIsRetrieveRecord only changes the rows
    ''' offered in the user group combo box.
    ''' </summary>
    Public Overloads Function gf_IntializeForm(ByRef dgvSummary As FinIntegrateADUser_DataGridView_Ext, _
                                     ByRef txtUserId As TextBox, ByRef cboUserGroup As ComboBox, _
                                     ByRef cboFinIntegrateGroupFile As FinIntegrateADUser_LookUp, ByRef blnCloseForm As Boolean, _
                                     ByRef blnIsRetrieveRecord As Boolean) As Boolean
        Try
            Dim tblFinIntegrate As DataTable
            Dim strSql As String
            Dim dsTemp As DataSet
            Dim strFinIntegrateConfig As String
            Dim clsFin As clsConnection

            blnCloseForm = False
            ' The connection is loaded only once per process: when strConnection is already set,
            ' the lookup of FinIntegrateLocation and the local instance check are skipped.
            If clsConnection.strConnection = "" Then
                ' IndexOf returns -1 when there is no "FinIntegrate" table, and Tables(-1) throws.
                ' The Catch then shows the error and sets blnCloseForm.
                tblFinIntegrate = lDSMain.Tables(lDSMain.Tables.IndexOf("FinIntegrate"))

                strFinIntegrateConfig = ""

                With tblFinIntegrate
                    If .Rows.Count > 0 Then
                        ' Only the first row of the FinIntegrate table is read; with no rows the
                        ' location stays empty and is still passed on.
                        strFinIntegrateConfig = .Rows(0).Item("FinIntegrateLocation")
                    End If
                End With

                ' When gf_LoadLocalSQLInstant returns anything but True, no connection is built
                ' and every query below is skipped through blnCloseForm.
                If clsConnection.gf_LoadLocalSQLInstant(strFinIntegrateConfig) = True Then
                    clsFin = New clsConnection
                    clsFin.LoadConnectionInfomation(strFinIntegrateConfig)
                Else
                    blnCloseForm = True
                End If
            End If

            If blnCloseForm = False Then
                ' The grid lists only users whose password is NULL or empty, and gf_SaveRecord
                ' always writes an empty password, so users saved here show up in this list.
                strSql = "SELECT * FROM M_User WITH (NOLOCK) WHERE ISNULL(UserPassword,'') = ''"
                dsTemp = clsConnection.gf_ExecuteDataset(strSql)

                ' $Formatting for the Summary DataGridView
                With dgvSummary
                    .dgvData.DataSource = dsTemp.Tables(0)
                    .dgvData.Refresh()

                    ' These names must match columns returned by SELECT * on M_User; LoginId and
                    ' UserPassword stay in the bound table but are hidden.
                    .dgvData.Columns("UserLogin").HeaderText = "User ID"
                    .dgvData.Columns("UserName").HeaderText = "User Name"
                    .dgvData.Columns("LoginId").Visible = False
                    .dgvData.Columns("UserPassword").Visible = False
                End With

                ' Group code '1' is never offered. In retrieve mode a blank row with code 0 is
                ' added, and because '' sorts before any other GroupName it comes first, so the
                ' combo box can show no group.
                If blnIsRetrieveRecord = False Then
                    strSql = "SELECT Fin_UserGroupCode,GroupName FROM M_UserGroup_Main WITH (NOLOCK) WHERE Fin_UserGroupCode<>'1' ORDER BY GroupName"
                Else
                    strSql = "" & _
                                ";WITH tblTemp(Fin_UserGroupCode, GroupName) AS " & _
                                    "    ( " & _
                                        "        SELECT 0 AS Fin_UserGroupCode, '' AS GroupName " & _
                                        "        UNION ALL " & _
                                        "        SELECT Fin_UserGroupCode,GroupName FROM M_UserGroup_Main WITH (NOLOCK) WHERE Fin_UserGroupCode<>'1' " & _
                                    "    ) " & _
                            "SELECT * FROM tblTemp ORDER BY GroupName"
                End If
                ' The user query's DataSet is released before the variable is reused for the group
                ' list.
                dsTemp.Dispose()
                dsTemp = clsConnection.gf_ExecuteDataset(strSql)

                ' $Formatting for the User Group ComboBox
                With cboUserGroup
                    .DropDownStyle = ComboBoxStyle.DropDownList
                    .DataSource = dsTemp.Tables(0)
                    ' The display text is the second column (GroupName) and the value is the first
                    ' (Fin_UserGroupCode), so SelectedValue is the group code that gf_Validate and
                    ' SaveM_UserGroup_Access compare with 2.
                    .DisplayMember = dsTemp.Tables(0).Columns(1).ToString
                    .ValueMember = dsTemp.Tables(0).Columns(0).ToString
                End With

                txtUserId.Enabled = True

                ' $Formatting for the Fin Integrate Group File ComboBox
                With cboFinIntegrateGroupFile
                    ' The lookup gets the same connection string and a query over M_GroupProfile
                    ' that returns GroupCode, GroupCode as text, and GroupName.
                    .ConnectionString = clsConnection.strConnection
                    .SetQuerry = "SELECT GroupCode, CAST(GroupCode AS NVARCHAR) GroupCode2, GroupName FROM M_GroupProfile WITH (NOLOCK)"
                    .WhereClause = ""
                    .OrderBy = "ORDER BY GroupName"
                    .ReturnValue = "GroupName"
                End With
            End If
        Catch ex As Exception
            blnCloseForm = True
            gclsError.gf_ErrorHandler(ex, False)
        End Try
    End Function
#End Region

#Region "Validation"
    ''' <summary>
    ''' Checks run in a fixed order and stop at the first failure, leaving one message on the
    ''' ErrorProvider. When saving, they are: user id given, login not already used, group chosen,
    ''' group file chosen unless the group is 2, last group 2 login kept, and account found in the
    ''' directory. When bIsDelete is True, only the user id and last group 2 login checks run.
    ''' </summary>
    Public Overloads Function gf_Validate(ByRef ErrorProvider As ErrorProvider, _
                                ByRef txtUserId As TextBox, ByRef txtUserName As TextBox, ByRef cboUserGroup As ComboBox, _
                                ByRef sUserId As String, ByRef cboFinIntegrateGroupFile As FinIntegrateADUser_LookUp, _
                                ByRef iPreviousGroupId As Integer, _
                                Optional ByRef bIsDelete As Boolean = False) As Boolean
        Try
            Dim sGroupCode As String

            gf_Validate = True

            ' The helpers called below also clear the ErrorProvider before they run, so only the
            ' message of the check that failed remains.
            ErrorProvider.Clear()

            If txtUserId.Text.Trim = "" Then
                ErrorProvider.SetError(txtUserId, clsError.resourcesError.GetString("UserId"))
                gf_Validate = False
                Exit Function
            End If

            If bIsDelete = False Then
                ' Called with three arguments, this resolves to the private overload that checks
                ' for a duplicate login, not back to this function.
                If gf_Validate(ErrorProvider, txtUserId, sUserId) = False Then
                    gf_Validate = False
                    Exit Function
                End If

                If cboUserGroup.Text.Trim = "" Then
                    ErrorProvider.SetError(cboUserGroup, clsError.resourcesError.GetString("UserGroup"))
                    gf_Validate = False
                    Exit Function
                End If

                ' Option Strict is Off, so SelectedValue is converted to a string here; when
                ' nothing is selected the empty-text check above has already returned.
                sGroupCode = cboUserGroup.SelectedValue
                ' Only group 2 may be saved without a group file, because SaveM_UserGroup_Access
                ' gives such users every group profile instead of one chosen file.
                If sGroupCode <> "2" Then
                    If cboFinIntegrateGroupFile.Text.Trim() = "" Then
                        ErrorProvider.SetError(cboFinIntegrateGroupFile, clsError.resourcesError.GetString("DefineFinIntegrateGrpFile"))
                        gf_Validate = False
                        Exit Function
                    End If
                End If

                ' Runs only for an existing user who was in group 2 and is being moved to another
                ' group. For example, with iPreviousGroupId 2 and new group 3, the move is refused
                ' when no other login holds a group 2 row.
                If sUserId <> "" Then
                    If (iPreviousGroupId = 2) Then
                        If (sGroupCode <> "2") Then
                            If gf_ValidateAdminUser(ErrorProvider, sUserId, cboUserGroup, bIsDelete) = False Then
                                gf_Validate = False
                                Exit Function
                            End If
                        End If
                    End If
                End If
                ' The directory lookup is the last check, so a login that is missing from the
                ' database but also missing from the directory is still refused.
                If gf_ValidateActiveDirectory(ErrorProvider, txtUserId) = False Then
                    gf_Validate = False
                    Exit Function
                End If
            Else
                ' When deleting, the check runs whenever the user's previous group was 2, whatever
                ' the combo box now shows.
                If sUserId <> "" Then
                    If (iPreviousGroupId = 2) Then
                        If gf_ValidateAdminUser(ErrorProvider, sUserId, cboUserGroup, bIsDelete) = False Then
                            gf_Validate = False
                            Exit Function
                        End If
                    End If
                End If
            End If

            Return gf_Validate

        Catch ex As Exception
            gf_Validate = False
            gclsError.gf_ErrorHandler(ex, False)

        End Try
    End Function

    ''' <summary>
    ''' Reports a duplicate when another M_User row already has the same login after the domain
    ''' prefix is removed. While editing, the record's own LoginId is excluded, so saving a user
    ''' under an unchanged login passes.
    ''' </summary>
    Private Overloads Function gf_Validate(ByRef ErrorProvider As ErrorProvider, _
                                 ByRef txtObject As TextBox, ByRef sUserId As String) As Boolean
        Try
            Dim strSql As String
            Dim dsTemp As DataSet
            Dim tblTemp As DataTable

            gf_Validate = True

            ErrorProvider.Clear()

            ' The login is compared in the form ExtractUserName returns. For example, "CORP\anna"
            ' is checked as UserLogin = 'anna', which matches what gf_SaveRecord stores.
            strSql = "SELECT * FROM M_User WITH (NOLOCK) WHERE UserLogin = @UserLogin "

            ' @LoginId is passed to RunQuery in both cases, but the SQL refers to it only when a
            ' record is being edited.
            If sUserId <> "" Then
                strSql = strSql & " AND LoginId <> @LoginId"
            End If

            dsTemp = RunQuery(strSql, CreateParameter("@UserLogin", ExtractUserName(txtObject.Text)), CreateParameter("@LoginId", sUserId))

            With dsTemp
                If .Tables.Count > 0 Then
                    tblTemp = .Tables(0)

                    If tblTemp.Rows.Count > 0 Then
                        ErrorProvider.SetError(txtObject, clsError.resourcesError.GetString("RedundantUserId"))
                        gf_Validate = False
                        Exit Function
                    End If

                    tblTemp = Nothing
                End If
            End With

            dsTemp = Nothing

        Catch ex As Exception
            gf_Validate = False
            gclsError.gf_ErrorHandler(ex, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns False when no login other than sUserId holds a group 2 access row, so the last such
    ''' user can be neither moved out of group 2 nor deleted. bIsDelete only selects which message
    ''' is shown.
    ''' </summary>
    Private Function gf_ValidateAdminUser(ByRef ErrorProvider As ErrorProvider, ByRef sUserId As String, _
                                          ByRef cboUserGroup As ComboBox, ByRef bIsDelete As Boolean) As Boolean
        Try
            Dim strSql As String
            Dim dsTemp As DataSet
            Dim tblTemp As DataTable
            Dim sMessageName As String

            gf_ValidateAdminUser = True

            ErrorProvider.Clear()

            ' Fin_UserGroupCode is compared with 2 here, while LoginId <> @LoginId leaves out
            ' every row of the user being changed.
            strSql = "SELECT * FROM M_UserGroup_Access WITH (NOLOCK) WHERE Fin_UserGroupCode = 2 AND LoginId <> @LoginId"
            dsTemp = RunQuery(strSql, CreateParameter("@LoginId", sUserId))

            With dsTemp
                If .Tables.Count > 0 Then
                    tblTemp = .Tables(0)

                    ' Zero rows means every group 2 row belongs to this user.
                    If tblTemp.Rows.Count = 0 Then
                        gf_ValidateAdminUser = False
                        sMessageName = ""
                        If bIsDelete = True Then
                            sMessageName = clsError.resourcesError.GetString("CheckAdminDelete")
                        Else
                            sMessageName = clsError.resourcesError.GetString("checkAdminEdit")
                        End If
                        ErrorProvider.SetError(cboUserGroup, sMessageName)
                        Exit Function
                    End If

                    tblTemp = Nothing
                End If
            End With

            dsTemp = Nothing

        Catch ex As Exception
            gf_ValidateAdminUser = False
            gclsError.gf_ErrorHandler(ex, False)
        End Try
    End Function

    ''' <summary>
    ''' Confirms that the login exists as an account under the CN=Users container of the configured
    ''' domain. Server and domain come from the first row of the ActiveDirectory table in lDSMain,
    ''' and both stay empty when that table has no rows.
    ''' </summary>
    Private Function gf_ValidateActiveDirectory(ByRef ErrorProvider As ErrorProvider, ByRef txtUserId As TextBox) As Boolean
        Try
            Dim sDomain As String
            Dim sServer As String
            Dim sDomainGroup() As String
            Dim sDomainName As String
            Dim objDirEntry As System.DirectoryServices.DirectoryEntry
            Dim objDirSearcher As System.DirectoryServices.DirectorySearcher
            Dim tblTemp As DataTable
            Dim itemIn As System.DirectoryServices.SearchResult

            gf_ValidateActiveDirectory = True

            sServer = ""
            sDomain = ""

            With lDSMain
                tblTemp = .Tables(.Tables.IndexOf("ActiveDirectory"))
            End With

            With tblTemp
                If .Rows.Count > 0 Then
                    sServer = clsExtended.IsDBStrNull(.Rows(0).Item("ActiveDirectoryServer"))
                    sDomain = clsExtended.IsDBStrNull(.Rows(0).Item("ActiveDirectoryDomain"))
                End If
            End With

            sDomainGroup = sDomain.Split(".")
            sDomainName = String.Empty
            For iSubDomain As Integer = 0 To sDomainGroup.Length - 1
                If iSubDomain = sDomainGroup.Length - 1 Then
                    ' $Last Value
                    sDomainName = sDomainName & "DC=" & sDomainGroup(iSubDomain)
                Else
                    sDomainName = sDomainName & "DC=" & sDomainGroup(iSubDomain) & ","
                End If
            Next

            ' Creating a DirectoryEntry does not contact the server; binding happens at FindOne,
            ' so a wrong server or path fails inside the inner Try below.
            objDirEntry = New System.DirectoryServices.DirectoryEntry( _
                                        "LDAP://" & sServer & "/CN=Users," & sDomainName)

            objDirSearcher = New System.DirectoryServices.DirectorySearcher(objDirEntry)

            ' Any failure during the search, such as an unreachable server or a bad path, is
            ' reported on the text box as an invalid user rather than passed to the general error
            ' handler.
            Try
                objDirSearcher.SearchScope = DirectoryServices.SearchScope.Subtree
                ' The search looks under the configured server and domain for the short name.
                objDirSearcher.Filter = String.Format("(SAMAccountName={0})", EscapeLdapFilterValue(ExtractUserName(txtUserId.Text)))
                objDirSearcher.PropertiesToLoad.Add("SAMAccountName")
                itemIn = objDirSearcher.FindOne()

                If itemIn Is Nothing Then
                    ErrorProvider.SetError(txtUserId, clsError.resourcesError.GetString("InvalidADUser"))
                    gf_ValidateActiveDirectory = False
                    Exit Function
                End If
            Catch errADPath As Exception
                ' A failed search shows the same message as a missing account, so the user cannot
                ' tell the two apart.
                ErrorProvider.SetError(txtUserId, clsError.resourcesError.GetString("InvalidADUser"))
                gf_ValidateActiveDirectory = False
                Exit Function
            End Try

        Catch ex As Exception
            gf_ValidateActiveDirectory = False
            gclsError.gf_ErrorHandler(ex, False)

        End Try
    End Function

    ''' <summary>
    ''' Keeps only the text after the last backslash. For example, "CORP\anna" gives "anna", a value
    ''' with no backslash is returned unchanged, and "a\b\c" gives "c".
    ''' </summary>
    Private Function ExtractUserName(ByVal path As String) As String
        Dim part() As String = path.Split("\")
        Return part(part.Length - 1)
    End Function

    ''' <summary>
    ''' Escapes the characters that are special in an LDAP filter. The backslash is replaced first,
    ''' so the backslashes added by the later escapes are not escaped again; for example, "a*b"
    ''' becomes "a\2ab".
    ''' </summary>
    Private Function EscapeLdapFilterValue(ByVal value As String) As String
        Return value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(Chr(0), "\00")
    End Function

    ''' <summary>
    ''' A Nothing value is stored as DBNull.Value, so the parameter is sent as SQL NULL instead of
    ''' being left without a value.
    ''' </summary>
    Private Function CreateParameter(ByVal sName As String, ByVal oValue As Object) As SqlParameter
        Dim param As New SqlParameter()
        param.ParameterName = sName
        param.Value = If(oValue Is Nothing, DBNull.Value, oValue)
        Return param
    End Function

    ''' <summary>
    ''' SqlDataAdapter.Fill opens and closes the connection itself, and the Using blocks dispose the
    ''' connection, command and adapter even when Fill throws. Exceptions reach the caller's Catch.
    ''' </summary>
    Private Function RunQuery(ByVal strSql As String, ByVal ParamArray parameters() As SqlParameter) As DataSet
        Dim dsResult As New DataSet
        Using conn As New SqlConnection(clsConnection.strConnection)
            Using cmd As New SqlCommand(strSql, conn)
                cmd.Parameters.AddRange(parameters)
                Using da As New SqlDataAdapter(cmd)
                    da.Fill(dsResult)
                End Using
            End Using
        End Using
        Return dsResult
    End Function

    ''' <summary>
    ''' Unlike Fill, ExecuteNonQuery needs an open connection, so it is opened explicitly; each call
    ''' uses its own connection, and nothing is run as one transaction across calls.
    ''' </summary>
    Private Sub RunCommand(ByVal strSql As String, ByVal ParamArray parameters() As SqlParameter)
        Using conn As New SqlConnection(clsConnection.strConnection)
            Using cmd As New SqlCommand(strSql, conn)
                cmd.Parameters.AddRange(parameters)
                conn.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
#End Region

#Region "Save Record"
    ''' <summary>
    ''' A non-empty sUserId updates that user through Finproc_M_UserUpdate; an empty one inserts a
    ''' new user through Finproc_M_UserInsert. Either way, the group access rows are then written by
    ''' SaveM_UserGroup_Access using the resulting LoginId.
    ''' </summary>
    Public Overloads Function gf_SaveRecord(ByRef sUserId As String, _
                                  ByRef txtUserId As TextBox, ByRef txtUserName As TextBox, _
                                  ByRef cboUserGroup As ComboBox, ByRef cboFinIntegrateGroupFile As FinIntegrateADUser_LookUp, _
                                  ByRef iPreviousGroupId As Integer) As Boolean
        Try
            Dim dsTemp As DataSet
            Dim tblTemp As DataTable
            Dim arrList As ArrayList
            Dim sqlLoginId As SqlParameter
            Dim sqlLoginIdRtn As SqlParameter
            Dim sqlUserLogin As SqlParameter
            Dim sqlUserName As SqlParameter
            Dim sqlUserPassword As SqlParameter
            Dim I As Integer
            Dim iLoopCounter As Integer
            Dim sProcName As String

            gf_SaveRecord = True
            arrList = New ArrayList

            ' The declared sizes limit the login and password to 20 characters and the name to
            ' 100.
            sqlLoginId = New SqlParameter("@LoginId", SqlDbType.Int)
            sqlUserLogin = New SqlParameter("@UserLogin", SqlDbType.NVarChar, 20)
            sqlUserName = New SqlParameter("@UserName", SqlDbType.NVarChar, 100)
            sqlUserPassword = New SqlParameter("@UserPassword", SqlDbType.NVarChar, 20)
            sqlLoginIdRtn = New SqlParameter("@LoginIdRtn", SqlDbType.Int)

            If sUserId <> "" Then
                sProcName = "Finproc_M_UserUpdate"
                ' For an update, the return parameter keeps the existing id as its value and is
                ' not sent to the procedure, so the same id reaches SaveM_UserGroup_Access below.
                sqlLoginIdRtn.Value = sUserId
                sqlLoginId.Value = sUserId
            Else
                ' $Generate new Login Id
                ' The whole user table is loaded, and logins are compared case-insensitively in
                ' memory across all users, whatever their password.
                dsTemp = clsConnection.gf_ExecuteDataset("SELECT * FROM M_User WITH (NOLOCK)")

                With dsTemp
                    If .Tables.Count > 0 Then
                        tblTemp = .Tables(0)

                        If tblTemp.Rows.Count > 0 Then
                            For I = 0 To tblTemp.Rows.Count - 1
                                arrList.Add(tblTemp.Rows(I).Item("UserLogin"))
                            Next
                        End If
                        tblTemp = Nothing
                    End If
                End With

                dsTemp = Nothing

                For iLoopCounter = 0 To arrList.Count - 1
                    ' A new login is refused when it equals any stored login while ignoring case.
                    ' For example, "CORP\Anna" is refused when "anna" exists.
                    If ExtractUserName(txtUserId.Text).ToLower() = arrList(iLoopCounter).ToString().ToLower() Then
                        gclsError.gf_ErrorHandler("InvalidUserLogin", MessageBoxButtons.OK, MessageBoxIcon.Error, False)
                        gf_SaveRecord = False
                        Exit Function
                    End If
                Next
                sProcName = "Finproc_M_UserInsert"
                ' Only the insert sends this parameter, as Output, so its Value holds whatever the
                ' procedure returns for it once the call finishes.
                sqlLoginIdRtn.Direction = ParameterDirection.Output
            End If

            ' The login is stored without a domain prefix, the same form used by the duplicate
            ' checks and the directory search.
            sqlUserLogin.Value = ExtractUserName(txtUserId.Text)
            sqlUserName.Value = txtUserName.Text
            ' The password is always written as empty, which keeps the user in the summary grid's
            ' empty-password list.
            sqlUserPassword.Value = ""

            ' $Insert or Update Record to M_User table
            clsConnection.gf_ExecuteStoredProcedure(CommandType.StoredProcedure, sProcName, _
                                     New SqlParameter(4) {sqlLoginId, sqlUserLogin, sqlUserName, _
                                                          sqlUserPassword, IIf(sUserId = "", sqlLoginIdRtn, Nothing)})

            ' sqlLoginIdRtn.Value, the new id after an insert or the edited id after an update, is
            ' converted to Integer for RtnLoginId because Option Strict is Off.
            SaveM_UserGroup_Access(cboUserGroup, sUserId, sqlLoginIdRtn.Value, iPreviousGroupId, _
                                   cboFinIntegrateGroupFile)


        Catch ex As Exception
            gf_SaveRecord = False
            gclsError.gf_ErrorHandler(ex, True)
        End Try
    End Function

    ''' <summary>
    ''' For a new user, group 2 gets one access row per M_GroupProfile GroupCode, and any other
    ''' group gets a single row with the chosen group file code. For an existing user, rows change
    ''' when the group changed, or when it is not group 2, so a new group file is saved.
    ''' </summary>
    Private Sub SaveM_UserGroup_Access(ByRef cboUserGroup As ComboBox, ByRef sUserId As String, _
                                       ByRef RtnLoginId As Integer, ByRef iPreviousGroupId As Integer, _
                                       ByRef cboFinIntegrateGroupFile As FinIntegrateADUser_LookUp)
        Try
            Dim dsTemp As DataSet
            Dim tblTemp As DataTable
            Dim strSQL As String
            Dim iIndex As Integer

            ' A new user always has the access rows created. For an edited user, nothing is
            ' written when the group is 2 both before and after, because those rows already cover
            ' every profile.
            If sUserId = "" Then
                ' One row is inserted for each current M_GroupProfile GroupCode; with no profiles,
                ' a group 2 user gets no access rows.
                If cboUserGroup.SelectedValue = 2 Then
                    ' $Pick up the Group Code FROM M_GroupProfile TABLE
                    strSQL = "SELECT GroupCode FROM M_GroupProfile WITH (NOLOCK)"
                    dsTemp = clsConnection.gf_ExecuteDataset(strSQL)
                    tblTemp = dsTemp.Tables(0)

                    If tblTemp.Rows.Count > 0 Then
                        For iIndex = 0 To tblTemp.Rows.Count - 1
                            strSQL = "INSERT INTO M_UserGroup_Access(Fin_UserGroupCode, GroupCode, LoginId) " & _
                                     "VALUES ('2', @GroupCode, @LoginId)"
                            RunCommand(strSQL, CreateParameter("@GroupCode", tblTemp.Rows(iIndex).Item("GroupCode")), _
                                       CreateParameter("@LoginId", RtnLoginId))
                        Next
                    End If
                    tblTemp = Nothing
                Else
                    ' For any other group, a single row ties the user to the group file chosen in
                    ' the lookup.
                    strSQL = "INSERT INTO M_UserGroup_Access(Fin_UserGroupCode, GroupCode, LoginId) " & _
                                     "VALUES (@Fin_UserGroupCode, @GroupCode, @LoginId)"
                    RunCommand(strSQL, CreateParameter("@Fin_UserGroupCode", cboUserGroup.SelectedValue), _
                               CreateParameter("@GroupCode", cboFinIntegrateGroupFile.Text("GroupCode")), _
                               CreateParameter("@LoginId", RtnLoginId))
                End If
            Else
                ' $Editing the Access Account
                If (iPreviousGroupId <> cboUserGroup.SelectedValue) Or (cboUserGroup.SelectedValue <> 2) Then

                    ' $Processing the Comboboxes
                    If (cboUserGroup.SelectedValue <> 2) Then
                        ' Only the first returned row's group code decides which path is taken.
                        strSQL = "SELECT Fin_UserGroupCode FROM M_UserGroup_Access WITH (NOLOCK) WHERE LoginId=@LoginId"
                        dsTemp = RunQuery(strSQL, CreateParameter("@LoginId", sUserId))
                        tblTemp = dsTemp.Tables(0)

                        If tblTemp.Rows.Count > 0 Then
                            If (tblTemp.Rows(0).Item("Fin_UserGroupCode") = 2) Then
                                ' A user leaving group 2 has several rows, one per profile, so all
                                ' of them are removed before the single row for the new group is
                                ' added.
                                strSQL = "DELETE FROM M_UserGroup_Access WHERE LoginId=@LoginId"
                                RunCommand(strSQL, CreateParameter("@LoginId", sUserId))

                                strSQL = "INSERT INTO M_UserGroup_Access(Fin_UserGroupCode, GroupCode, LoginId) " & _
                                 "VALUES (@Fin_UserGroupCode, @GroupCode, @LoginId) "
                                RunCommand(strSQL, CreateParameter("@Fin_UserGroupCode", cboUserGroup.SelectedValue), _
                                           CreateParameter("@GroupCode", cboFinIntegrateGroupFile.Text("GroupCode")), _
                                           CreateParameter("@LoginId", sUserId))
                            Else
                                ' The row first takes the newly chosen GroupCode, so the update
                                ' below matches it.
                                strSQL = "UPDATE M_UserGroup_Access SET GroupCode=@GroupCode WHERE LoginId=@LoginId"
                                RunCommand(strSQL, CreateParameter("@GroupCode", cboFinIntegrateGroupFile.Text("GroupCode")), _
                                           CreateParameter("@LoginId", sUserId))
                                strSQL = "UPDATE M_UserGroup_Access SET Fin_UserGroupCode=@Fin_UserGroupCode " & _
                                         "WHERE GroupCode=@GroupCode AND LoginId=@LoginId "
                                RunCommand(strSQL, CreateParameter("@Fin_UserGroupCode", cboUserGroup.SelectedValue), _
                                           CreateParameter("@GroupCode", cboFinIntegrateGroupFile.Text("GroupCode")), _
                                           CreateParameter("@LoginId", sUserId))
                            End If
                        Else
                            If cboUserGroup.SelectedValue = 2 Then
                                ' $Pick up the Group Code FROM M_GroupProfile TABLE
                                strSQL = "SELECT GroupCode FROM M_GroupProfile WITH (NOLOCK)"
                                dsTemp = clsConnection.gf_ExecuteDataset(strSQL)
                                tblTemp = dsTemp.Tables(0)

                                If tblTemp.Rows.Count > 0 Then
                                    For iIndex = 0 To tblTemp.Rows.Count - 1
                                        strSQL = "INSERT INTO M_UserGroup_Access(Fin_UserGroupCode, GroupCode, LoginId) " & _
                                                 "VALUES ('2', @GroupCode, @LoginId)"
                                        RunCommand(strSQL, CreateParameter("@GroupCode", tblTemp.Rows(iIndex).Item("GroupCode")), _
                                                   CreateParameter("@LoginId", RtnLoginId))
                                    Next
                                End If
                                tblTemp = Nothing
                            Else
                                strSQL = "INSERT INTO M_UserGroup_Access(Fin_UserGroupCode, GroupCode, LoginId) " & _
                                 "VALUES (@Fin_UserGroupCode, @GroupCode, @LoginId)"
                                RunCommand(strSQL, CreateParameter("@Fin_UserGroupCode", cboUserGroup.SelectedValue), _
                                           CreateParameter("@GroupCode", cboFinIntegrateGroupFile.Text("GroupCode")), _
                                           CreateParameter("@LoginId", RtnLoginId))
                            End If
                        End If
                        tblTemp = Nothing
                    Else
                        ' A user moving into group 2 loses existing rows and gets one row per
                        ' current profile, so the set matches M_GroupProfile at save time.
                        strSQL = "DELETE FROM M_UserGroup_Access WHERE LoginId=@LoginId"
                        RunCommand(strSQL, CreateParameter("@LoginId", sUserId))

                        strSQL = "SELECT GroupCode FROM M_GroupProfile WITH (NOLOCK)"
                        dsTemp = clsConnection.gf_ExecuteDataset(strSQL)
                        tblTemp = dsTemp.Tables(0)

                        If tblTemp.Rows.Count > 0 Then
                            For iIndex = 0 To tblTemp.Rows.Count - 1
                                strSQL = "INSERT INTO M_UserGroup_Access(Fin_UserGroupCode, GroupCode, LoginId) " & _
                                         "VALUES ('2', @GroupCode, @LoginId)"
                                RunCommand(strSQL, CreateParameter("@GroupCode", tblTemp.Rows(iIndex).Item("GroupCode")), _
                                           CreateParameter("@LoginId", sUserId))
                            Next
                        End If
                        tblTemp = Nothing
                    End If
                End If
            End If
        Catch ex As Exception
            ' Exceptions here are reported and not rethrown, so they do not change the value
            ' gf_SaveRecord returns.
            gclsError.gf_ErrorHandler(ex, True)
        End Try
    End Sub
#End Region

#Region "Edit Record"
    ''' <summary>
    ''' Returns the user's M_User row, or Nothing after the error is reported; an unknown id gives
    ''' an empty table.
    ''' </summary>
    Public Overloads Function gf_RetrieveRecord(ByRef sUserId As String) As DataSet
        Try
            Dim strSQL As String

            strSQL = "SELECT * FROM M_User WITH (NOLOCK) WHERE LoginId = @LoginId"

            Return RunQuery(strSQL, CreateParameter("@LoginId", sUserId))

        Catch ex As Exception
            gclsError.gf_ErrorHandler(ex, True)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the user's group code through sFinUserGroupCode and, for any group other than 2,
    ''' shows the user's group file in the lookup. A group 2 user has one row per profile, so no
    ''' single file is selected.
    ''' </summary>
    Public Overloads Function gf_RetrieveRecord(ByRef sUserId As String, ByRef sFinUserGroupCode As String, _
                                      ByRef cboFinIntegrateGroupFile As FinIntegrateADUser_LookUp) As Boolean
        Try
            Dim strSQL As String
            Dim dsTemp As DataSet
            Dim tblTemp As DataTable

            gf_RetrieveRecord = True

            ' DISTINCT with ORDER BY GroupCode makes the first row the lowest group code, which is
            ' the only row read below.
            strSQL = "SELECT DISTINCT GroupCode, Fin_UserGroupCode " & _
                        "FROM M_User A WITH (NOLOCK) INNER JOIN M_UserGroup_Access B WITH (NOLOCK) ON A.LoginId= B.LoginId " & _
                        "WHERE A.LoginId = @LoginId ORDER BY GroupCode"
            dsTemp = RunQuery(strSQL, CreateParameter("@LoginId", sUserId))

            With dsTemp
                If .Tables.Count > 0 Then
                    tblTemp = .Tables(0)

                    If tblTemp.Rows.Count > 0 Then
                        ' When the user has no access rows, sFinUserGroupCode keeps the value it
                        ' was given and the lookup is not touched.
                        sFinUserGroupCode = tblTemp.Rows(0).Item("Fin_UserGroupCode")
                        If sFinUserGroupCode <> "2" Then
                            cboFinIntegrateGroupFile.ReturnID(tblTemp.Rows(0).Item("GroupCode"), "GroupCode")
                        End If
                    End If
                    tblTemp = Nothing
                End If
            End With
        Catch ex As Exception
            gclsError.gf_ErrorHandler(ex, True)
            gf_RetrieveRecord = False
        End Try
    End Function
#End Region

#Region "Delete Record"
    ''' <summary>
    ''' Refuses an empty id and LoginIds 1 and 2 before asking for confirmation. Only a Yes answer
    ''' deletes anything; any other answer still returns True with nothing removed.
    ''' </summary>
    Public Overloads Function gf_DeleteRecord(ByRef sUserId As String) As Boolean
        Dim strSql As String
        Dim sqlLoginId As SqlParameter
        Dim dsTemp As DataSet

        gf_DeleteRecord = True

        ' These checks run before the Try, so errors they raise are not caught here.
        If sUserId = "" Then
            gclsError.gf_ErrorHandler("ErrorDelete", MessageBoxButtons.OK, MessageBoxIcon.Error, False)
            gf_DeleteRecord = False
            Exit Function
        ElseIf sUserId = "1" Or sUserId = "2" Then
            ' LoginIds 1 and 2 are compared as strings, so " 1" or "01" would not match them.
            gclsError.gf_ErrorHandler("UserGroupDelete", MessageBoxButtons.OK, MessageBoxIcon.Error, False)
            gf_DeleteRecord = False
            Exit Function
        End If

        Try
            sqlLoginId = New SqlParameter("@LoginId", SqlDbType.Int)

            ' The user row is removed by the stored procedure first, and the access rows for the
            ' same LoginId are removed afterwards by a separate command.
            If gf_DeleteInfo(Modified.Dirty) = DialogResult.Yes Then
                strSql = "Finproc_M_UserDelete"
                sqlLoginId.Value = sUserId
                clsConnection.gf_ExecuteStoredProcedure(CommandType.StoredProcedure, strSql, _
                                     New SqlParameter(0) {sqlLoginId})

                ' RunQuery is used to run a DELETE; the returned DataSet holds no table rows and
                ' is not read.
                dsTemp = RunQuery("DELETE FROM M_UserGroup_Access WHERE LoginId=@LoginId", CreateParameter("@LoginId", sUserId))
            End If
            gf_DeleteRecord = True

        Catch ex As Exception
            gclsError.gf_ErrorHandler(ex, True)
            gf_DeleteRecord = False
        End Try
    End Function
#End Region

 End Class
