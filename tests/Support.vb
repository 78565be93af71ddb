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

    Public Function StoredPassword(sLicPath As String) As String
        Dim ds As New DataSet
        ds.ReadXml(sLicPath)
        Return clsExtended.Decrypt(ds.Tables("M_SecurityInformation").Rows(0)("UserPassword"), Key)
    End Function
End Module
