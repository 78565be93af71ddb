' Loads the Active Directory server address and domain from the ActiveDirectory table of lDSMain
' into four address boxes and a domain box, checks the boxes, and saves them back to both a
' database settings table and an XML file. gf_IntializeForm must run first, because it sets the
' dtblActiveDirectory field that gf_SaveRecord writes into, and it loads connection details when
' no connection string is set yet. The public gf_Validate checks each address box through the
' private overload, ties the domain to a complete address, and probes the directory with an LDAP
' search when every box is filled. gf_SaveRecord joins the boxes into a dotted string, stores it
' in row 0, updates M_SystemSetting, then writes lDSMain to sDataLocationPath.
Imports System.Data
Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.Windows.Forms

''' <summary>
''' The five overrides of clsData have empty bodies, so they return False or Nothing; the form uses
''' the overloads that take its controls.
''' </summary>
Public Class clsActiveDirectory
    Inherits clsData

    ''' <summary>
    ''' Set by gf_IntializeForm and written by gf_SaveRecord, so calling save before initialize
    ''' leaves it Nothing; the save then throws, the exception is handled, and save returns False.
    ''' </summary>
    Dim dtblActiveDirectory As DataTable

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

    ''' <summary>
    ''' Fills the four address boxes and the domain box from the first ActiveDirectory row.
    ''' blnCloseForm comes back True when no database connection can be loaded, or when loading
    ''' fails, after the error is shown.
    ''' </summary>
    Public Overloads Function gf_IntializeForm(ByRef txtIP1 As FinIntegrateADUserControl.FinIntegrateADUser_IPNumberBox, ByRef txtIP2 As FinIntegrateADUserControl.FinIntegrateADUser_IPNumberBox, ByRef txtIP3 As FinIntegrateADUserControl.FinIntegrateADUser_IPNumberBox, ByRef txtIP4 As FinIntegrateADUserControl.FinIntegrateADUser_IPNumberBox, ByRef txtDomainName As TextBox, ByRef blnCloseForm As Boolean) As Boolean
        Try
            dtblActiveDirectory = New DataTable
            Dim strADServer As String = ""
            blnCloseForm = False

            With lDSMain
                ' IndexOf gives -1 when the table is missing, so the lookup throws; the Catch
                ' below then sets blnCloseForm.
                dtblActiveDirectory = .Tables(.Tables.IndexOf("ActiveDirectory"))
            End With

            With dtblActiveDirectory
                If .Rows.Count > 0 Then
                    strADServer = clsExtended.IsDBStrNull(.Rows(0).Item("ActiveDirectoryServer"))
                    txtDomainName.Text = clsExtended.IsDBStrNull(.Rows(0).Item("ActiveDirectoryDomain"))
                End If
            End With

            If strADServer <> "" Then
                Dim resultActiveServer() As String = strADServer.Trim().Split("."c)

                For i As Integer = 0 To resultActiveServer.Length - 1
                    Select Case i
                        Case 0
                            txtIP1.Text = resultActiveServer(i)
                        Case 1
                            txtIP2.Text = resultActiveServer(i)
                        Case 2
                            txtIP3.Text = resultActiveServer(i)
                        Case 3
                            txtIP4.Text = resultActiveServer(i)
                    End Select
                Next
            End If

            ' Connection details are loaded only when no connection string exists yet. The
            ' location comes from row 0 of FinIntegrate, or stays "" when that table has no rows.
            If clsConnection.strConnection = "" Then
                Dim dtblSource As DataTable

                With lDSMain
                    dtblSource = .Tables(.Tables.IndexOf("FinIntegrate"))
                End With

                Dim strSource As String = ""
                With dtblSource
                    If .Rows.Count > 0 Then
                        strSource = .Rows(0).Item("FinIntegrateLocation")
                    End If
                End With

                If clsConnection.gf_LoadLocalSQLInstant(strSource) Then
                    Dim objclsConnection As clsConnection = New clsConnection()
                    objclsConnection.LoadConnectionInfomation(strSource)
                Else
                    ' Asks the form to close when gf_LoadLocalSQLInstant reports it could not load
                    ' the location.
                    blnCloseForm = True
                End If
            End If

        Catch ex As Exception
            blnCloseForm = True
            gclsError.gf_ErrorHandler(ex, False)
        End Try
    End Function

    ''' <summary>
    ''' Rules run in order and stop at the first failure, leaving one error on one control. The
    ''' function returns True only when every rule passes.
    ''' </summary>
    Public Overloads Function gf_Validate(ByRef ErrorProvider As ErrorProvider, ByRef txtIP1 As FinIntegrateADUserControl.FinIntegrateADUser_IPNumberBox, ByRef txtIP2 As FinIntegrateADUserControl.FinIntegrateADUser_IPNumberBox, ByRef txtIP3 As FinIntegrateADUserControl.FinIntegrateADUser_IPNumberBox, ByRef txtIP4 As FinIntegrateADUserControl.FinIntegrateADUser_IPNumberBox, ByRef txtDomainName As TextBox) As Boolean
        Try

            gf_Validate = True
            ErrorProvider.Clear()

            ' A box is checked only when another box is filled, so a fully blank address passes.
            ' For example, with 10, blank, blank, blank, box 1 is skipped, but box 2 is then
            ' checked and fails because box 1 is filled.
            If txtIP2.Text.Trim <> "" Or txtIP3.Text.Trim <> "" Or txtIP4.Text.Trim <> "" Then
                If gf_Validate(ErrorProvider, txtIP1) = False Then
                    gf_Validate = False
                    Exit Function
                End If
            End If

            If txtIP1.Text.Trim <> "" Or txtIP3.Text.Trim <> "" Or txtIP4.Text.Trim <> "" Then
                If gf_Validate(ErrorProvider, txtIP2) = False Then
                    gf_Validate = False
                    Exit Function
                End If
            End If

            If txtIP1.Text.Trim <> "" Or txtIP2.Text.Trim <> "" Or txtIP4.Text.Trim <> "" Then
                If gf_Validate(ErrorProvider, txtIP3) = False Then
                    gf_Validate = False
                    Exit Function
                End If
            End If

            If txtIP1.Text.Trim <> "" Or txtIP2.Text.Trim <> "" Or txtIP3.Text.Trim <> "" Then
                If gf_Validate(ErrorProvider, txtIP4) = False Then
                    gf_Validate = False
                    Exit Function
                End If
            End If

            ' Once all four boxes hold text, a domain becomes mandatory.
            If txtIP1.Text.Trim <> "" And txtIP2.Text.Trim <> "" And txtIP3.Text.Trim <> "" And txtIP4.Text <> "" Then
                If txtDomainName.Text.Trim = "" Then
                    ErrorProvider.SetError(txtDomainName, clsError.resourcesError.GetString("InvalidADServerDomain"))
                    gf_Validate = False
                    Exit Function
                End If

            End If

            ' The reverse rule: a domain requires all four boxes to pass the per-box check.
            If txtDomainName.Text.Trim <> "" Then
                If gf_Validate(ErrorProvider, txtIP1) = False Then
                    gf_Validate = False
                    Exit Function
                End If

                If gf_Validate(ErrorProvider, txtIP2) = False Then
                    gf_Validate = False
                    Exit Function
                End If

                If gf_Validate(ErrorProvider, txtIP3) = False Then
                    gf_Validate = False
                    Exit Function
                End If

                If gf_Validate(ErrorProvider, txtIP4) = False Then
                    gf_Validate = False
                    Exit Function
                End If
            End If

            ' Clearing every field is refused while any M_User row has a null or empty
            ' UserPassword; the error is placed on box 1.
            If txtIP1.Text = "" And txtIP2.Text = "" And txtIP3.Text = "" And txtIP4.Text = "" And txtDomainName.Text = "" Then
                Dim strSQL As String = "SELECT * FROM M_User WITH (NOLOCK) WHERE ISNULL(UserPassword,'') = ''"
                Dim dSet As DataSet = clsConnection.gf_ExecuteDataset(strSQL)

                With dSet
                    If .Tables.Count > 0 Then
                        With .Tables(0)
                            If .Rows.Count > 0 Then
                                ErrorProvider.SetError(txtIP1, clsError.resourcesError.GetString("ErrFinIntegrateADUser"))
                                gf_Validate = False
                                Exit Function
                            End If
                        End With
                    End If
                End With
            End If

            If txtIP1.Text <> "" And txtIP2.Text <> "" And txtIP3.Text <> "" And txtIP4.Text <> "" And txtDomainName.Text <> "" Then
                Dim strIPAddress As String = txtIP1.Text & "." & txtIP2.Text & "." & txtIP3.Text & "." & txtIP4.Text

                Dim strDomain As String = txtDomainName.Text

                Dim strSplit() As String = strDomain.Split("."c)
                Dim strDesiredDomain As String = String.Empty
                For iDomainItem As Integer = 0 To strSplit.Length - 1
                    If iDomainItem = strSplit.Length - 1 Then
                        strDesiredDomain &= "DC=" & strSplit(iDomainItem)
                    Else
                        strDesiredDomain &= "DC=" & strSplit(iDomainItem) & ","
                    End If
                Next

                Dim AD As DirectoryEntry = New DirectoryEntry("LDAP://" & strIPAddress & "/CN=Users," & strDesiredDomain)

                ' FindOne makes the entry bind to the server. Any failure there becomes
                ' InvalidActiveDirectory on box 1 instead of reaching the outer handler.
                Try
                    Dim DS As DirectorySearcher = New DirectorySearcher(AD)
                    DS.FindOne()
                Catch ex As Exception
                    ErrorProvider.SetError(txtIP1, clsError.resourcesError.GetString("InvalidActiveDirectory"))
                    gf_Validate = False
                    Exit Function
                End Try
            End If

        Catch ex As Exception
            gf_Validate = False
            gclsError.gf_ErrorHandler(ex, False)
        End Try
    End Function

    ''' <summary>
    ''' Clear wipes every error on the provider, not only this box's. That works only because
    ''' callers exit at the first failure.
    ''' </summary>
    Private Overloads Function gf_Validate(ByRef ErrorProvider As ErrorProvider, ByRef txtIP As FinIntegrateADUserControl.FinIntegrateADUser_IPNumberBox) As Boolean
        Try
            gf_Validate = True
            ErrorProvider.Clear()

            If txtIP.Text.Trim = "" Then
                ErrorProvider.SetError(txtIP, clsError.resourcesError.GetString("InvalidADServerIP"))
                gf_Validate = False
                Exit Function
            End If

            ' A value above 255 fails and the message is prefixed with the text, so 256 shows as
            ' "256 " followed by the resource string.
            If clsExtended.IsDBNumberNothing(txtIP.Text) > 255 Then
                Dim strError As String = clsError.resourcesError.GetString("InvalidADServerIP")

                ErrorProvider.SetError(txtIP, txtIP.Text & " " & strError)
                gf_Validate = False
                Exit Function
            End If

        Catch ex As Exception
            gf_Validate = False
            gclsError.gf_ErrorHandler(ex, False)
        End Try
    End Function

    Public Overloads Function gf_SaveRecord(ByRef txtIP1 As FinIntegrateADUserControl.FinIntegrateADUser_IPNumberBox, ByRef txtIP2 As FinIntegrateADUserControl.FinIntegrateADUser_IPNumberBox, ByRef txtIP3 As FinIntegrateADUserControl.FinIntegrateADUser_IPNumberBox, ByRef txtIP4 As FinIntegrateADUserControl.FinIntegrateADUser_IPNumberBox, ByRef txtDomainName As TextBox) As Boolean
        Try
            gf_SaveRecord = True

            Dim strADServer As String = ""

            If txtIP1.Text = "" And txtIP2.Text = "" And txtIP3.Text = "" And txtIP4.Text = "" Then

            ElseIf txtIP1.Text = "0" And txtIP2.Text = "0" And txtIP3.Text = "0" And txtIP4.Text = "0" Then

            Else
                strADServer = txtIP1.Text & "." & txtIP2.Text & "." & txtIP3.Text & "." & txtIP4.Text
            End If

            With dtblActiveDirectory
                If .Rows.Count > 0 Then
                    .Rows(0).Item("ActiveDirectoryServer") = strADServer
                    .Rows(0).Item("ActiveDirectoryDomain") = txtDomainName.Text
                Else
                    ' When the table has no rows, a row is added with default values and then
                    ' filled as row 0.
                    .Rows.Add()
                    .Rows(0).Item("ActiveDirectoryServer") = strADServer
                    .Rows(0).Item("ActiveDirectoryDomain") = txtDomainName.Text
                End If
            End With

            ' No WHERE clause, so every M_SystemSetting row gets the values. Single quotes are
            ' doubled before the values are placed in the literals.
            Dim strSQL As String = "UPDATE M_SystemSetting SET ADServer = '" & strADServer.Replace("'", "''") & "', ADDomain = '" & txtDomainName.Text.Replace("'", "''") & "'"

            ' If the update fails, save returns False without writing the XML file, though row 0
            ' in memory already holds the new values.
            If clsConnection.gf_ExecuteSQL(strSQL) = False Then
                gf_SaveRecord = False
                Exit Function
            End If

            ' Writes all of lDSMain, not only this table, with its schema so it can be read back
            ' with the same structure.
            lDSMain.WriteXml(sDataLocationPath, XmlWriteMode.WriteSchema)

        Catch ex As Exception
            gclsError.gf_ErrorHandler(ex, False)
            gf_SaveRecord = False
        End Try
    End Function
End Class
