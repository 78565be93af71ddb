' A caller's part, done once: open the data file, log in, save the FinIntegrate folder and list
' the directory users. Usage: Example.exe <user> <password> <FinIntegrate folder>
Imports FinIntegrateADUserBusiness
Imports FinIntegrateADUserControl

Module Program
    Sub Main(args() As String)
        Dim login As New clsLogin
        ' The path is built from the executable's folder, so the data file must sit beside the
        ' program.
        login.gf_IntializeForm(IO.Path.Combine(Application.StartupPath, "FinIntegrateADUser.xml"))
        ' The login call reads the user and password from controls, so the two arguments are
        ' wrapped in text boxes; on failure the program stops without printing anything.
        If Not login.gf_RetrieveRecord(New TextBox With {.Text = args(0)}, New TextBox With {.Text = args(1)}) Then Exit Sub
        ' gLoginId and gCompanyName are shared module fields, read after the login call returns.
        Console.WriteLine("Logged in: " & args(0) & " (user " & gLoginId & ")")
        Console.WriteLine("Company: " & gCompanyName)

        Dim folder As New clsFinIntegrate, errors As New ErrorProvider, txtLocation As New TextBox
        ' The text is set after gf_IntializeForm, so the folder given on the command line is what
        ' gets validated, whatever the initializer put in the box.
        folder.gf_IntializeForm(txtLocation)
        txtLocation.Text = args(2)
        ' Because of OrElse, saving runs only after validation passes; either failure leaves its
        ' message on txtLocation in the ErrorProvider.
        If Not folder.gf_Validate(errors, txtLocation) OrElse Not folder.gf_SaveRecord(errors, txtLocation) Then
            Console.WriteLine(errors.GetError(txtLocation))
            Exit Sub
        End If

        Using form As New Form
            Dim dgvSummary As New FinIntegrateADUser_DataGridView_Ext, txtUserId As New TextBox
            Dim cboUserGroup As New ComboBox, cboGroupFile As New FinIntegrateADUser_LookUp
            form.Controls.AddRange({dgvSummary, txtUserId, cboUserGroup, cboGroupFile})
            Call New clsFinIntegrateUser().gf_IntializeForm(dgvSummary, txtUserId, cboUserGroup, cboGroupFile, False, False)
            For Each row As DataGridViewRow In dgvSummary.dgvData.Rows
                ' The grid's placeholder row for new entries holds no user, so it is skipped.
                If Not row.IsNewRow Then Console.WriteLine("User: " & row.Cells("UserLogin").Value & " - " & row.Cells("UserName").Value)
            Next
        End Using
    End Sub
End Module
