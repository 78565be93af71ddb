Imports System.Reflection

''' <summary>
''' What the tests share: answering message boxes as a person would, and fresh copies of the
''' shipped files.
''' </summary>
Friend Module Support
    Public Const Key As String = "ENCRYPTION_KEY_PLACEHOLDER"
    Public ReadOnly ShippedLic As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FinIntegrateADUser_Securities.lic")

    ''' <summary>
    ''' Runs action, answering each message box that opens with answer; gives their texts.
    ''' </summary>
    Public Function Answering(answer As DialogResult, action As Action) As List(Of String)
        Dim shown As New List(Of String)
        Dim textField As FieldInfo = GetType(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic).GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       For Each box As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType() Is textField.DeclaringType).ToList()
                                           shown.Add(CStr(textField.GetValue(box)))
                                           box.DialogResult = answer
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return shown
    End Function

    Public Function Message(key As String) As String
        Return clsError.resourcesError.GetString(key)
    End Function

    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Opens a new data file, as the login form does first.
    ''' </summary>
    Public Function OpenNewDataFile() As String
        Dim sPath As String = Path.Combine(NewFolder(), "FinIntegrateADUser.xml")
        Call New clsLogin().gf_IntializeForm(sPath)
        Return sPath
    End Function

    ''' <summary>
    ''' Puts the shipped user file in the program's folder for the time of action.
    ''' </summary>
    Public Sub WithInstalledLic(action As Action)
        Dim sInstalled As String = Path.Combine(Application.StartupPath, "FinIntegrateADUser_Securities.lic")
        File.Copy(ShippedLic, sInstalled, True)
        Try
            action()
        Finally
            File.Delete(sInstalled)
        End Try
    End Sub

    Public FinIntegrateFolder As String

    ''' <summary>
    ''' The path the forms take before the user form: a data file opened, the FinIntegrate folder
    ''' saved, and no connection loaded yet.
    ''' </summary>
    Public Sub OpenWithFinIntegrateFolder()
        OpenNewDataFile()
        Dim folder As New clsFinIntegrate, txtLocation As New TextBox With {.Text = FinIntegrateFolder}
        folder.gf_IntializeForm(txtLocation)
        folder.gf_SaveRecord(New ErrorProvider, txtLocation)
        clsConnection.strConnection = ""
    End Sub

    Public Function Query(sSql As String) As DataTable
        Return clsConnection.gf_ExecuteDataset(sSql).Tables(0)
    End Function

    ''' <summary>
    ''' The user form's controls on a form, initialised as the form does.
    ''' </summary>
    Friend Class UserForm
        Inherits Form
        Public ReadOnly User As New clsFinIntegrateUser, Errors As New ErrorProvider
        Public ReadOnly dgvSummary As New FinIntegrateADUser_DataGridView_Ext, cboGroupFile As New FinIntegrateADUser_LookUp
        Public ReadOnly txtUserId As New TextBox, txtUserName As New TextBox, cboUserGroup As New ComboBox
        Public blnCloseForm As Boolean

        Public Sub New(Optional bRetrieve As Boolean = False)
            Controls.AddRange({dgvSummary, cboGroupFile, txtUserId, txtUserName, cboUserGroup})
            User.gf_IntializeForm(dgvSummary, txtUserId, cboUserGroup, cboGroupFile, blnCloseForm, bRetrieve)
        End Sub

        ''' <summary>Fills the form for a user and validates it, as the save button does first.</summary>
        Public Function FillAndValidate(sLogin As String, iGroup As Integer, oGroupFile As Object, Optional sUserId As String = "", Optional iPreviousGroup As Integer = 0) As Boolean
            txtUserId.Text = sLogin
            txtUserName.Text = sLogin & " name"
            cboUserGroup.SelectedValue = iGroup
            If oGroupFile IsNot Nothing Then cboGroupFile.ReturnID(oGroupFile, "GroupCode")
            Return User.gf_Validate(Errors, txtUserId, txtUserName, cboUserGroup, sUserId, cboGroupFile, iPreviousGroup)
        End Function

        Public Function Save(Optional sUserId As String = "", Optional iPreviousGroup As Integer = 0) As Boolean
            Return User.gf_SaveRecord(sUserId, txtUserId, txtUserName, cboUserGroup, cboGroupFile, iPreviousGroup)
        End Function
    End Class

    Public Function StoredPassword(sLicPath As String) As String
        Dim ds As New DataSet
        ds.ReadXml(sLicPath)
        Return clsExtended.Decrypt(ds.Tables("M_SecurityInformation").Rows(0)("UserPassword"), Key)
    End Function
End Module
