' Loads or creates the application's XML data file and signs a user in against the security file
' kept beside the executable. gf_IntializeForm reads the file at sPath into the inherited dataset
' lDSMain. If that file does not exist yet, it builds a two-table layout and writes it out.
' gf_RetrieveRecord reads the separate .lic file, finds the user by name and compares the
' decrypted stored password with the typed one. On success it fills the globals gLoginId,
' gGroupName, intLoginId and gCompanyName. Failures are reported through gclsError.gf_ErrorHandler
' rather than thrown to the caller.
Imports System.IO
Imports System.Windows.Forms

Public Class clsLogin
    Inherits clsData

#Region "\ Control Procedures /"
    Public Overloads Function gf_IntializeForm(ByRef sPath As String) As Boolean
        Dim dtblCompany As Data.DataTable
        Dim dtblActiveDirectory As Data.DataTable
        Dim fs As FileStream
        Try
            lDSMain = New Data.DataSet
            ' The path is stored before the existence check, so sDataLocationPath is set whether
            ' the file is loaded or created.
            sDataLocationPath = sPath
            dtblCompany = New Data.DataTable
            dtblActiveDirectory = New Data.DataTable
            If clsExtended.gf_DetermineIfFileExists(sPath) = True Then
                fs = New FileStream(sPath, FileMode.Open)
                lDSMain.ReadXml(fs)
                fs.Close()
            Else
                ' A fresh file gets the FinIntegrate table with one string column and the
                ' ActiveDirectory table with two string columns, and no rows.
                With dtblCompany
                    .TableName = "FinIntegrate"
                    .Columns.Add("FinIntegrateLocation", GetType(System.String))
                End With
                With dtblActiveDirectory
                    .TableName = "ActiveDirectory"
                    .Columns.Add("ActiveDirectoryServer", GetType(System.String))
                    .Columns.Add("ActiveDirectoryDomain", GetType(System.String))
                End With

                With lDSMain
                    .Tables.Add(dtblCompany)
                    .Tables.Add(dtblActiveDirectory)
                    ' WriteSchema embeds the table definitions, so a later ReadXml of this file
                    ' rebuilds both tables and their columns even while they hold no rows.
                    .WriteXml(sPath, XmlWriteMode.WriteSchema)
                End With
            End If
        Catch ex As Exception
            gclsError.gf_ErrorHandler(ex, False)
        End Try
    End Function
    Public Overloads Function gf_RetrieveRecord(ByRef txtUserId As TextBox, ByRef txtPassword As TextBox) As Boolean
        Dim dtblCompany As Data.DataTable
        Dim dtblSecurities As Data.DataTable
        Dim sUserPassword As String
        Dim Decryptedpass As String
        Dim sFilePath As String
        Dim fs As FileStream
        Dim ds As Data.DataSet
        Try
            ' The result stays False on every path except a full password match.
            gf_RetrieveRecord = False
            ds = New Data.DataSet
            sFilePath = Application.StartupPath & "\FinIntegrateADUser_Securities.lic"
            ' FileMode.Open throws if the .lic file is missing; the outer Catch then reports it
            ' and returns False.
            fs = New FileStream(sFilePath, FileMode.Open)
            ' A parse failure is only shown in a message box, and execution continues with
            ' whatever ReadXml loaded.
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
                    ' Single quotes in the typed name are doubled so that the filter literal stays
                    ' intact, for example O'Neil becomes 'O''Neil'; only the first matching row is
                    ' used.
                    Dim row() As Data.DataRow = .Select("UserName = '" & Replace(txtUserId.Text, "'", "''") & "'")
                    If row.Length = 0 Then
                        gclsError.gf_ErrorHandler("InvalidLogin", MessageBoxButtons.OK, MessageBoxIcon.Error, False)
                        Exit Function
                    End If
                    sUserPassword = row(0)("UserPassword")
                    ' The stored value is decrypted with the same key string that the other
                    ' classes pass to Encrypt, and then compared with the typed text.
                    Decryptedpass = clsExtended.Decrypt(sUserPassword, "ENCRYPTION_KEY_PLACEHOLDER")
                    If Decryptedpass <> txtPassword.Text Then
                        gclsError.gf_ErrorHandler("InvalidLogin", MessageBoxButtons.OK, MessageBoxIcon.Error, False)
                        Exit Function
                    End If
                    gLoginId = row(0)("UserId")
                    gGroupName = row(0)("UserName")
                    ' UserId is converted to Integer; a non-numeric value throws and the Catch
                    ' returns False.
                    intLoginId = CType(gLoginId, Integer)
                    gf_RetrieveRecord = True
                Else
                    ' With an empty security table, any non-blank input is rejected, while two
                    ' blank boxes fall through with the result still False.
                    If txtUserId.Text <> "" Or txtPassword.Text <> "" Then
                        gclsError.gf_ErrorHandler("InvalidLogin", MessageBoxButtons.OK, MessageBoxIcon.Error, False)
                        Exit Function
                    End If
                End If
            End With

            ' The company name is read after a successful match, or when the table is empty and
            ' both boxes are blank; only the first profile row is used.
            dtblCompany = ds.Tables(ds.Tables.IndexOf("M_CompanyProfile"))
            With dtblCompany
                If .Rows.Count > 0 Then
                    gCompanyName = .Rows(0)("CompanyName")
                End If
            End With

        Catch ex As Exception
            gf_RetrieveRecord = False
            gclsError.gf_ErrorHandler(ex, False)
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
