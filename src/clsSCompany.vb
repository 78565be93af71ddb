' Reads and updates the company name held in the M_CompanyProfile table of an XML file whose path
' the caller passes in. gf_IntializeForm copies the first row's CompanyName into the text box, and
' gf_Validate requires the box to be non-empty. gf_SaveRecord reopens the file, writes the box's
' text into the first row, mirrors it into gCompanyName and saves the file with its schema. No
' state is kept between calls, because each method rereads the file.
Imports System.IO
Imports System.Windows.Forms

Public Class clsSCompany
    Inherits clsData

#Region "\ Control Procedures /"
    Public Overloads Function gf_IntializeForm(ByRef sPath As String, ByRef txtCompanyName As TextBox) As Boolean
        Dim dtblCompany As Data.DataTable
        Dim fs As FileStream
        Dim ds As Data.DataSet
        Try
            ds = New Data.DataSet
            fs = New FileStream(sPath, FileMode.Open)
            ds.ReadXml(fs)
            fs.Close()
            fs.Dispose()
            ' Only the first profile row is read, and with no rows the text box keeps its current
            ' text.
            dtblCompany = ds.Tables(ds.Tables.IndexOf("M_CompanyProfile"))
            With dtblCompany
                If .Rows.Count > 0 Then
                    txtCompanyName.Text = .Rows(0)("CompanyName")
                End If
            End With
        Catch ex As Exception
            gclsError.gf_ErrorHandler(ex, False)
        End Try
    End Function
    Public Overloads Function gf_Validate(ByRef ErrorProvider As ErrorProvider, ByRef txtCompanyName As TextBox) As Boolean
        Try
            gf_Validate = True
            ' Clearing first removes the marker left by an earlier failed attempt.
            ErrorProvider.Clear()
            ' Only emptiness is checked, so a name made of spaces passes.
            If txtCompanyName.Text = "" Then
                ErrorProvider.SetError(txtCompanyName, clsError.resourcesError.GetString("InvalidCompanyName"))
                gf_Validate = False
                Exit Function
            End If
        Catch ex As Exception
            gf_Validate = False
            gclsError.gf_ErrorHandler(ex, False)
        End Try
    End Function
    Public Overloads Function gf_SaveRecord(ByRef sPath As String, ByRef txtCompanyName As TextBox) As Boolean
        Dim dtblCompany As Data.DataTable
        Dim fs As FileStream
        Dim ds As Data.DataSet
        Try
            gf_SaveRecord = False
            ds = New Data.DataSet
            fs = New FileStream(sPath, FileMode.Open)
            ds.ReadXml(fs)
            fs.Close()
            fs.Dispose()
            dtblCompany = ds.Tables(ds.Tables.IndexOf("M_CompanyProfile"))
            With dtblCompany
                ' With no profile rows nothing is changed, but the file is still rewritten and
                ' True is returned.
                If .Rows.Count > 0 Then
                    .Rows(0)("CompanyName") = txtCompanyName.Text
                    gCompanyName = txtCompanyName.Text
                End If
            End With

            ' WriteSchema keeps the table definitions in the file, so the next ReadXml restores
            ' the same layout.
            ds.WriteXml(sPath, Data.XmlWriteMode.WriteSchema)
            gf_SaveRecord = True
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
