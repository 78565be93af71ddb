' Supports changing the password of the signed-in user, identified by gLoginId, in a security XML
' file. gf_IntializeForm loads the file and keeps its M_SecurityInformation table in the field
' dtblSecurities, then shows that user's id and name. gf_Validate checks the three password boxes
' and compares the old password against that cached table, so it must run after gf_IntializeForm.
' If it runs first, the field is Nothing and the Catch returns False. gf_SaveRecord rereads the
' file at sPath on its own and stores the encrypted new password. Login decrypts with the same
' key, so the new password works at the next sign-in.
Imports System.IO
Imports System.Windows.Forms

Public Class clsUser
    Inherits clsData

#Region "\ Declaration /"
    ''' <summary>
    ''' It is filled by gf_IntializeForm and read by gf_Validate. gf_SaveRecord declares a local of
    ''' the same name, so it neither reads nor changes this field.
    ''' </summary>
    Private dtblSecurities As Data.DataTable
#End Region

#Region "\ Control Procedures /"
    Public Overloads Function gf_IntializeForm(ByRef sPath As String, ByRef txtUserID As TextBox, ByRef txtUserName As TextBox) As Boolean
        Dim fs As FileStream
        Dim ds As Data.DataSet
        Try
            ds = New Data.DataSet
            fs = New FileStream(sPath, FileMode.Open)
            ds.ReadXml(fs)
            fs.Close()
            dtblSecurities = ds.Tables(ds.Tables.IndexOf("M_SecurityInformation"))
            With dtblSecurities
                If .Rows.Count > 0 Then
                    ' gLoginId is placed inside quotes in the filter, and only the first matching
                    ' row is shown.
                    Dim row() As Data.DataRow = .Select("UserId = '" & gLoginId & "'")
                    If row.Length > 0 Then
                        txtUserID.Text = row(0)("UserId")
                        txtUserName.Text = row(0)("UserName")
                    End If
                End If
            End With
        Catch ex As Exception
            gclsError.gf_ErrorHandler(ex, False)
        End Try
    End Function
    Public Overloads Function gf_Validate(ByRef ErrorProvider As ErrorProvider, ByRef txtOldPassword As TextBox, ByRef txtPassword As TextBox, ByRef txtRepassword As TextBox) As Boolean
        Dim sOldPassword As String
        Dim Decryptedpass As String
        Try
            gf_Validate = True
            ErrorProvider.Clear()
            ' The checks run in order and stop at the first failure, so at most one box shows an
            ' error at a time.
            If txtOldPassword.Text = "" Then
                ErrorProvider.SetError(txtOldPassword, clsError.resourcesError.GetString("UserOldPassword"))
                gf_Validate = False
                Exit Function
            End If
            If txtPassword.Text = "" Then
                ErrorProvider.SetError(txtPassword, clsError.resourcesError.GetString("UserPassword"))
                gf_Validate = False
                Exit Function
            End If
            If txtRepassword.Text = "" Then
                ErrorProvider.SetError(txtRepassword, clsError.resourcesError.GetString("UserRepassword"))
                gf_Validate = False
                Exit Function
            End If
            ' Both entries must be identical, which guards against a mistyped new password.
            If txtRepassword.Text <> txtPassword.Text Then
                ErrorProvider.SetError(txtRepassword, clsError.resourcesError.GetString("Confirmpassword"))
                gf_Validate = False
                Exit Function
            End If

            ' The old password is checked only when a row for gLoginId exists; if there is none,
            ' validation passes.
            With dtblSecurities
                If .Rows.Count > 0 Then
                    Dim row() As Data.DataRow = .Select("UserId = '" & gLoginId & "'")
                    If row.Length > 0 Then
                        sOldPassword = row(0)("UserPassword")
                        Decryptedpass = clsExtended.Decrypt(sOldPassword, "ENCRYPTION_KEY_PLACEHOLDER")
                        If txtOldPassword.Text <> Decryptedpass Then
                            ErrorProvider.SetError(txtOldPassword, clsError.resourcesError.GetString("InvalidOldPassword"))
                            gf_Validate = False
                            Exit Function
                        End If
                    End If
                End If
            End With

        Catch ex As Exception
            gf_Validate = False
            gclsError.gf_ErrorHandler(ex, False)
        End Try
    End Function

    Public Overloads Function gf_SaveRecord(ByRef txtPassword As TextBox, ByRef sPath As String) As Boolean
        Dim dtblSecurities As Data.DataTable
        Dim fs As FileStream
        Dim ds As Data.DataSet
        Dim lLoopCtr As Integer
        Dim Encryptedpass As String
        Try
            ' Unlike the other save methods, this one starts at True. It stays True even when no
            ' row matches gLoginId and the file is rewritten unchanged.
            gf_SaveRecord = True
            ds = New Data.DataSet
            fs = New FileStream(sPath, FileMode.Open)
            ds.ReadXml(fs)
            fs.Close()
            fs.Dispose()
            dtblSecurities = ds.Tables(ds.Tables.IndexOf("M_SecurityInformation"))
            With dtblSecurities
                If .Rows.Count > 0 Then
                    ' The loop is a linear scan that stops at the first row whose UserId equals
                    ' gLoginId, so any later duplicates are left unchanged.
                    For lLoopCtr = 0 To .Rows.Count - 1
                        With .Rows(lLoopCtr)
                            If .Item("UserId") = gLoginId Then
                                ' The same key is used that gf_RetrieveRecord in the login class
                                ' decrypts with, so the new password is accepted at the next
                                ' sign-in.
                                Encryptedpass = clsExtended.Encrypt(txtPassword.Text, "ENCRYPTION_KEY_PLACEHOLDER")
                                .Item("UserPassword") = Encryptedpass
                                Exit For
                            End If
                        End With
                    Next
                End If
            End With

            ' The whole dataset is written back with its schema, so the other tables in the file
            ' are preserved.
            ds.WriteXml(sPath, Data.XmlWriteMode.WriteSchema)

        Catch ex As Exception
            gclsError.gf_ErrorHandler(ex, False)
            gf_SaveRecord = False
        End Try
    End Function
#End Region

#Region " \ Public Procedures / "
    Public Overrides Function gf_SaveRecord() As Boolean
        'Function for interface implemetation
    End Function
    Public Overrides Function gf_RetrieveRecord() As DataSet
        'Function for interface implemetation
        Return Nothing
    End Function
    Public Overrides Function gf_DeleteRecord() As Boolean
        'Function for interface implemetation
    End Function
    Public Overrides Function gf_IntializeForm() As Boolean
        'Function for interface implemetation
    End Function
    Public Overrides Function gf_Validate() As Boolean
        'Function for interface implemetation
    End Function
#End Region
End Class
