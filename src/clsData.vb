' Base for record-editing forms: subclasses supply validation, save, delete, setup and retrieval,
' while shared helpers open forms, ask before closing or deleting, and hold the current group and
' login IDs in shared fields that every form sees. The confirm helpers prompt only for Dirty data
' and return the user's DialogResult, so the caller decides whether to save. Clean data gets no
' prompt and returns DialogResult.None.
Imports VbPowerPack
Imports System.Data.SqlClient
Imports System.Windows.Forms
Public MustInherit Class clsData
    Public Enum FormInitialize
        InitializeStart = 0
        InitializeEnd = 1
    End Enum
    Public Enum Modified
        Clean = 0
        Dirty = 1
    End Enum

    ''' <summary>
    ''' Shared by all instances; the password check in clsExtended filters on the login value.
    ''' </summary>
    Public Shared intGroupId, intLoginId As Integer


    Public MustOverride Function gf_Validate() As Boolean
    Public MustOverride Function gf_SaveRecord() As Boolean
    Public MustOverride Function gf_DeleteRecord() As Boolean
    Public MustOverride Function gf_IntializeForm() As Boolean
    Public MustOverride Function gf_RetrieveRecord() As DataSet
    Public Shared Property GroupId() As Integer
        Get
            Return intGroupId
        End Get
        Set(ByVal value As Integer)
            intGroupId = value
        End Set
    End Property
    Public Shared Property LoginId() As Integer
        Get
            Return intLoginId
        End Get
        Set(ByVal value As Integer)
            intLoginId = value
        End Set
    End Property
    ''' <summary>
    ''' Opens the form as an MDI child that cannot be maximized; KeyPreview lets the form see key
    ''' presses before its controls do.
    ''' </summary>
    Public Shared Sub ShowForm(ByVal frmName As Form, ByVal mdiForm As Form)

        frmName.Tag = frmName.Name
        frmName.MdiParent = mdiForm
        frmName.MaximizeBox = False
        frmName.KeyPreview = True
        frmName.Show()
        frmName.StartPosition = FormStartPosition.Manual
        frmName.BringToFront()
    End Sub
    ''' <summary>
    ''' Opens the form as a top-level window that may be maximized.
    ''' </summary>
    Public Shared Sub ShowForm(ByVal frmName As Form)

        frmName.Tag = frmName.Name
        frmName.MaximizeBox = True
        frmName.KeyPreview = True
        frmName.Show()
        frmName.StartPosition = FormStartPosition.CenterScreen
        frmName.BringToFront()
    End Sub
    Public Shared Function gf_CloseForm(ByVal inForm As Form, ByVal blnDirty As clsData.Modified) As System.Windows.Forms.DialogResult
        Dim objTabCntrol As TabControl
        Dim intResult As DialogResult
        Dim objBlendPanel As Control
        Dim objPanel1 As Panel

        ' Scans only direct children for BlendPanels and takes the first TabControl in each, so
        ' with several such panels the last one found wins.
        For Each objControl As Control In inForm.Controls
            If TypeOf objControl Is BlendPanel Then
                objBlendPanel = objControl
                For Each objChildBlend As Control In objBlendPanel.Controls
                    If TypeOf objChildBlend Is TabControl Then
                        objTabCntrol = objChildBlend
                        Exit For
                    End If
                Next
            End If
        Next

        ' Any exception is swallowed, and the function then returns the default DialogResult.None.
        Try
            ' Cancel keeps the form open on tab index 1 if a TabControl was found, and No disposes
            ' the form unsaved. Yes does nothing here, so the caller saves when it sees Yes.
            If blnDirty = Modified.Dirty Then
                intResult = MessageBox.Show("Save the changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Information)
                Select Case intResult
                    Case DialogResult.Cancel
                        inForm.Show()
                        inForm.Refresh()
                        If Not objTabCntrol Is Nothing Then objTabCntrol.SelectedIndex = 1
                    Case DialogResult.No
                        inForm.Dispose()
                    Case DialogResult.Yes
                End Select
            Else
                ' Clean data closes the form with no prompt, leaving the result at
                ' DialogResult.None.
                inForm.Close()
                If Not objPanel1 Is Nothing Then
                    If objPanel1.Controls.Count <> 1 Then
                        objPanel1.Controls(inForm.Name).Dispose()
                        objPanel1.Refresh()
                    End If
                End If

            End If
            inForm.Cursor = Cursors.Default
            Return intResult
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Yes/No prompt only; it neither closes nor disposes a form.
    ''' </summary>
    Public Shared Function gf_CloseForm(ByVal blnDirty As clsData.Modified) As System.Windows.Forms.DialogResult
        Try

            Dim intResult As DialogResult
            If blnDirty = Modified.Dirty Then
                intResult = MessageBox.Show("Save the changes?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
            End If
            Return intResult
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Works like the prompt above but offers Cancel; Clean returns DialogResult.None without
    ''' asking.
    ''' </summary>
    Public Shared Function gf_DeleteInfo(ByVal blnDirty As clsData.Modified) As System.Windows.Forms.DialogResult
        Try

            Dim intResult As DialogResult
            If blnDirty = Modified.Dirty Then
                Dim sTitle As String = "Do you want to delete this information?"
                intResult = MessageBox.Show(sTitle, "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Information)
            End If
            Return intResult
        Catch ex As Exception
        End Try
    End Function
End Class
