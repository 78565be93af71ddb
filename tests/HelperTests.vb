''' <summary>
''' The shared parts the jobs rest on: form helpers, messages, conversions and the connection's
''' folder check.
''' </summary>
Public Class HelperTests
    <Fact>
    Public Sub ShowFormOpensAFormAloneOrInsideItsParent()
        Using parent As New Form With {.IsMdiContainer = True}, child As New Form With {.Name = "frmChild"}, alone As New Form With {.Name = "frmAlone"}
            parent.Show()
            clsData.ShowForm(child, parent)
            Assert.Same(parent, child.MdiParent)
            Assert.True(child.Visible)
            clsData.ShowForm(alone)
            ' ShowForm is expected to copy each form's Name into its Tag, whether or not it gets a
            ' parent.
            Assert.Equal({"frmChild", "frmAlone"}, {child.Tag, alone.Tag})
            Assert.True(alone.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingAFormAsksOnlyWhenItHasChanges()
        Dim clean As New Form, dirty As New Form
        clean.Show() : dirty.Show()
        ' A clean form closes without any message; the list Answering returns holds the texts of
        ' the boxes shown.
        Assert.Empty(Answering(DialogResult.Yes, Sub() clsData.gf_CloseForm(clean, clsData.Modified.Clean)))
        Assert.False(clean.Visible)
        Dim answer As DialogResult
        ' Answering No to a dirty form disposes it and hands No back to the caller.
        Assert.Single(Answering(DialogResult.No, Sub() answer = clsData.gf_CloseForm(dirty, clsData.Modified.Dirty)))
        Assert.Equal(DialogResult.No, answer)
        Assert.True(dirty.IsDisposed)
        Dim tabs As New TabControl, panel As New VbPowerPack.BlendPanel, kept As New Form
        tabs.TabPages.AddRange({New TabPage, New TabPage})
        panel.Controls.Add(tabs)
        kept.Controls.Add(panel)
        ' After a cancel, the form stays open, and the tab control nested in the BlendPanel is
        ' expected to end on its second page.
        Answering(DialogResult.Cancel, Sub() clsData.gf_CloseForm(kept, clsData.Modified.Dirty))
        Assert.True(kept.Visible)
        Assert.Equal(1, tabs.SelectedIndex)
        Dim plain As New Form
        plain.Show()
        Answering(DialogResult.Cancel, Sub() answer = clsData.gf_CloseForm(plain, clsData.Modified.Dirty))
        Assert.Equal(DialogResult.Cancel, answer)

        ' Without a form, a clean state returns None without asking, while a dirty state asks and
        ' returns the answer given.
        Assert.Equal(DialogResult.None, clsData.gf_CloseForm(clsData.Modified.Clean))
        Assert.Equal({"Save the changes?"}, Answering(DialogResult.Yes, Sub() answer = clsData.gf_CloseForm(clsData.Modified.Dirty)))
        Assert.Equal(DialogResult.Yes, answer)
        Assert.Equal({"Do you want to delete this information?"}, Answering(DialogResult.Cancel, Sub() answer = clsData.gf_DeleteInfo(clsData.Modified.Dirty)))
        Assert.Equal(DialogResult.Cancel, answer)
    End Sub

    <Fact>
    Public Sub ErrorHandlerShowsTheResourceTextOrTheGivenText()
        OpenNewDataFile()
        Dim answer As DialogResult
        Dim shown = Answering(DialogResult.Yes,
            Sub()
                ' A resource key is shown as its text, an unknown key as the given text itself,
                ' and an exception with its message after "Description :".
                answer = gclsError.gf_ErrorHandler("InvalidLogin", MessageBoxButtons.YesNo, MessageBoxIcon.Question, False)
                gclsError.gf_ErrorHandler("Plain text", MessageBoxButtons.OK, MessageBoxIcon.Error)
                gclsError.gf_ErrorHandler(New InvalidOperationException("Broken"))
            End Sub)
        Assert.Equal(DialogResult.Yes, answer)
        Assert.Equal("You are not higher then manager.", shown(0))
        Assert.Equal("Plain text", shown(1))
        Assert.EndsWith("Description :Broken", shown(2))
        ' A key missing from the resources yields a marked placeholder instead of throwing.
        Assert.Equal("[?:NoSuchKey]", clsError.resourcesError.GetString("NoSuchKey"))
    End Sub

    <Fact>
    Public Sub DatabaseValuesConvertWithDefaults()
        ' Null, empty or unparsable values become "" or 0, and strings come back trimmed.
        Assert.Equal("", clsExtended.IsDBStrNull(DBNull.Value))
        Assert.Equal("a b", clsExtended.IsDBStrNull(" a b "))
        Assert.Equal(0.0, clsExtended.IsDBNumberNull(Nothing))
        Assert.Equal(0.0, clsExtended.IsDBNumberNull(DBNull.Value))
        Assert.Equal(0.0, clsExtended.IsDBNumberNull(""))
        Assert.Equal(2.5, clsExtended.IsDBNumberNull("2.5"))
        Assert.Equal(0.0, clsExtended.IsDBNumberNull("x"))
        Assert.Equal(300, clsExtended.IsDBNumberNothing("300"))
        Assert.Equal(0, clsExtended.IsDBNumberNothing("x"))
    End Sub

    <Fact>
    Public Sub EncryptedTextDecryptsOnlyWithItsKey()
        Dim sEncrypted As String = clsExtended.Encrypt("pass word", Key)
        Assert.NotEqual("pass word", sEncrypted)
        Assert.Equal("pass word", clsExtended.Decrypt(sEncrypted, Key))
        ' Decrypting with another key, or from text that is not base64, must throw instead of
        ' returning wrong text.
        Assert.ThrowsAny(Of Exception)(Function() clsExtended.Decrypt(sEncrypted, "OTHERKEY"))
        Assert.ThrowsAny(Of Exception)(Function() clsExtended.Decrypt("not base64", Key))
    End Sub

    <Fact>
    Public Sub PasswordVerificationMatchesTheLoggedInUsersStoredPassword()
        ' LoginId chooses whose stored password in the shipped file is compared: "admin" matches
        ' user 1 but not user 2.
        clsData.LoginId = 1
        Assert.True(clsExtended.gf_PasswordVerification(clsExtended.Encrypt("admin", Key), ShippedLic))
        Assert.False(clsExtended.gf_PasswordVerification(clsExtended.Encrypt("other", Key), ShippedLic))
        clsData.LoginId = 2
        Assert.False(clsExtended.gf_PasswordVerification(clsExtended.Encrypt("admin", Key), ShippedLic))
    End Sub

    <Fact>
    Public Sub MissingFileIsMarkedOnTheControl()
        Dim errors As New ErrorProvider, txtFile As New TextBox
        Assert.True(clsExtended.gf_DetermineIfFileExists(ShippedLic, errors, txtFile))
        ' A missing file sets the message on the given control and returns False.
        Assert.False(clsExtended.gf_DetermineIfFileExists(ShippedLic & ".missing", errors, txtFile))
        Assert.Equal("File does not exist.", errors.GetError(txtFile))
    End Sub

    <Fact>
    Public Sub FolderWithoutInstanceFileHasNoConnection()
        OpenNewDataFile()
        Dim bLoaded As Boolean = True
        ' A new folder holds no instance file, so exactly one InstanceFileMissing message must
        ' appear and the call must return False.
        Assert.Equal({Message("InstanceFileMissing")}, Answering(DialogResult.OK, Sub() bLoaded = clsConnection.gf_LoadLocalSQLInstant(NewFolder())))
        Assert.False(bLoaded)
    End Sub
End Class
