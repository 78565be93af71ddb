' Handles password recovery. It checks a series number and code pair, then overwrites one user's
' stored password in the .lic security file. gf_Validate decrypts the typed series number with the
' shared key, and the typed code must equal the result. gf_SaveRecord does not repeat that check,
' so callers run gf_Validate first. gf_SaveRecord then finds the user by name and stores the
' encryption of a fixed literal password.
Imports System.IO
Imports System.Windows.Forms

Public Class clsResetPassword
    Inherits clsData

#Region "\ Control Procedures /"
    Public Overloads Function gf_Validate(ByRef ErrorProvider As ErrorProvider, ByRef txtResetPasswordSeriesNo As TextBox, ByRef txtResetPasswordCode As TextBox) As Boolean
        Dim sResetPasswordCode As String
        Try
            gf_Validate = True
            If txtResetPasswordSeriesNo.Text = "" Then
                ErrorProvider.SetError(txtResetPasswordSeriesNo, clsError.resourcesError.GetString("InvalidResetPasswordSeriesNo"))
                gf_Validate = False
                Exit Function
            End If

            ' If Decrypt throws on a malformed series number, the Catch returns False.
            sResetPasswordCode = clsExtended.Decrypt(txtResetPasswordSeriesNo.Text, "ENCRYPTION_KEY_PLACEHOLDER")

            If txtResetPasswordCode.Text <> sResetPasswordCode Then
                ' The mismatch error is attached to the series number box, not to the code box.
                ErrorProvider.SetError(txtResetPasswordSeriesNo, clsError.resourcesError.GetString("ErrResetPasswordSeriesNo"))
                gf_Validate = False
                Exit Function
            End If
        Catch ex As Exception
            gf_Validate = False
            gclsError.gf_ErrorHandler(ex, False)
        End Try
    End Function
    Public Overloads Function gf_SaveRecord(ByRef sUserId As String) As Boolean
        Dim dtblSecurities As Data.DataTable
        Dim sFilePath As String
        Dim fs As FileStream
        Dim ds As Data.DataSet
        Try
            ' The result stays False unless a matching row is updated and the file is written.
            gf_SaveRecord = False
            ds = New Data.DataSet
            sFilePath = Application.StartupPath & "\FinIntegrateADUser_Securities.lic"
            fs = New FileStream(sFilePath, FileMode.Open)
            Try
                ds.ReadXml(fs)

            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
            fs.Close()
            fs.Dispose()
            dtblSecurities = ds.Tables(ds.Tables.IndexOf("M_SecurityInformation"))
            With dtblSecurities
                If .Rows.Count > 0 Then
                    ' The row is matched on UserName, not UserId, and quotes in the name are
                    ' escaped by doubling them.
                    Dim row() As Data.DataRow = .Select("UserName = '" & Replace(sUserId, "'", "''") & "'")
                    If row.Length > 0 Then
                        ' The new value is encrypted with the same key that login decrypts with,
                        ' so signing in afterwards succeeds with that literal.
                        Dim Encryptedpass As String = clsExtended.Encrypt("admin", "ENCRYPTION_KEY_PLACEHOLDER")

                        row(0).Item("UserPassword") = Encryptedpass
                        ' The file is rewritten only when a row changed, so an unknown user name
                        ' leaves it untouched.
                        ds.WriteXml(sFilePath, Data.XmlWriteMode.WriteSchema)
                        gf_SaveRecord = True
                    End If
                End If
            End With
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
