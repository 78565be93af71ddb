Imports System.Windows.Forms
Public Class clsFinIntegrate
    Inherits clsData

    ''' <summary>
    ''' Assigned only by the TextBox overload of gf_IntializeForm and used by gf_SaveRecord, so that
    ''' initializer has to run before a save.
    ''' </summary>
    Public dtblFinIntegrate As DataTable

    Public Overrides Function gf_DeleteRecord() As Boolean

    End Function

    Public Overrides Function gf_IntializeForm() As Boolean

    End Function

    Public Overrides Function gf_RetrieveRecord() As DataSet
        Return Nothing
    End Function

    Public Overrides Function gf_SaveRecord() As Boolean

    End Function

    Public Overrides Function gf_Validate() As Boolean

    End Function

    Public Overloads Function gf_IntializeForm(ByRef txtLocation As TextBox) As Boolean

        Try
            dtblFinIntegrate = New DataTable
            ' The field points at the "FinIntegrate" table inside lDSMain, so edits made in
            ' gf_SaveRecord change that dataset directly.
            dtblFinIntegrate = lDSMain.Tables("FinIntegrate")
            With dtblFinIntegrate
                If .Rows.Count > 0 Then
                    ' Only the first row holds the location; an empty table leaves the text box as
                    ' it was.
                    txtLocation.Text = clsExtended.IsDBStrNull(.Rows(0)("FinIntegrateLocation"))
                End If
            End With
        Catch ex As Exception
            gclsError.gf_ErrorHandler(ex, False)
        End Try
    End Function

    Public Overloads Function gf_Validate(ByRef ErrorProvider As ErrorProvider, ByRef txtLocation As TextBox) As Boolean
        Try
            ' The result stays True unless a check fails or an exception is caught.
            gf_Validate = True

            ErrorProvider.Clear()


            If txtLocation.Text = "" Then
                ErrorProvider.SetError(txtLocation, clsError.resourcesError.GetString("InvalidLocation"))
                Return False
            End If

            ' The path is built by plain concatenation: "C:\Fin" becomes
            ' "C:\Fin\FinIntegrate.exe".
            If Not clsExtended.gf_DetermineIfFileExists(txtLocation.Text & "\FinIntegrate.exe") Then
                ErrorProvider.SetError(txtLocation, clsError.resourcesError.GetString("InvalidLocation"))
                Return False
            End If

        Catch ex As Exception
            gf_Validate = False
            gclsError.gf_ErrorHandler(ex, False)
        End Try

    End Function

    Public Overloads Function gf_SaveRecord(ByRef ErrorProvider As ErrorProvider, ByRef txtLocation As TextBox) As Boolean

        Try
            gf_SaveRecord = True

            ErrorProvider.Clear()

            With dtblFinIntegrate
                If .Rows.Count > 0 Then
                    ' The cell is written only when the text differs, so an unchanged location
                    ' leaves the row unmodified.
                    If txtLocation.Text <> clsExtended.IsDBStrNull(.Rows(0)("FinIntegrateLocation")) Then
                        .Rows(0)("FinIntegrateLocation") = txtLocation.Text
                    End If
                Else
                    ' With no rows, a blank row is added and becomes row 0.
                    .Rows.Add()
                    .Rows(0)("FinIntegrateLocation") = txtLocation.Text
                End If
            End With


            ' The whole of lDSMain, schema included, is written to sDataLocationPath; no
            ' validation is done here.
            lDSMain.WriteXml(sDataLocationPath, XmlWriteMode.WriteSchema)

        Catch ex As Exception
            ' Errors are reported and False is returned.
            gclsError.gf_ErrorHandler(ex, False)
            Return False
        End Try

    End Function

End Class
