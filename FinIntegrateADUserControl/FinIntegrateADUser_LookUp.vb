Imports System.Data.SqlClient

''' <summary>
''' A drop-down list of the rows that "SetQuerry WhereClause OrderBy" returns. It shows the
''' chosen row's ReturnValue column. The rows are read when the list first opens, or when
''' ReturnID chooses a row.
''' </summary>
Public Class FinIntegrateADUser_LookUp
    Inherits ComboBox

    Public Property ConnectionString As String
    Public Property SetQuerry As String
    Public Property WhereClause As String
    Public Property OrderBy As String
    Public Property ReturnValue As String

    Public Sub New()
        DropDownStyle = ComboBoxStyle.DropDownList
    End Sub

    ''' <summary>
    ''' One column of the chosen row, or "" when no row is chosen.
    ''' </summary>
    Public Overloads ReadOnly Property Text(ByVal sColumn As String) As String
        Get
            If SelectedIndex < 0 Then Return ""
            Return CType(SelectedItem, DataRowView)(sColumn).ToString
        End Get
    End Property

    ''' <summary>
    ''' Chooses the row whose sColumn holds oValue; with no such row nothing is chosen.
    ''' </summary>
    Public Sub ReturnID(ByVal oValue As Object, ByVal sColumn As String)
        Dim iFound As Integer = -1
        LoadRows()
        For iIndex As Integer = 0 To Items.Count - 1
            If CType(Items(iIndex), DataRowView)(sColumn).ToString = oValue.ToString Then
                iFound = iIndex
                Exit For
            End If
        Next
        ' A list bound to rows takes -1 only at the second try.
        SelectedIndex = iFound
        SelectedIndex = iFound
    End Sub

    Protected Overrides Sub OnDropDown(ByVal e As EventArgs)
        LoadRows()
        MyBase.OnDropDown(e)
    End Sub

    Private Sub LoadRows()
        If DataSource IsNot Nothing Then Exit Sub
        Dim tblRows As New DataTable
        Using da As New SqlDataAdapter(SetQuerry & " " & WhereClause & " " & OrderBy, ConnectionString)
            da.Fill(tblRows)
        End Using
        DisplayMember = ReturnValue
        DataSource = tblRows
        SelectedIndex = -1
        SelectedIndex = -1
    End Sub
End Class
