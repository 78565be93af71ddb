Imports System.Data.SqlClient

''' <summary>
''' The connection to the FinIntegrate SQL Server database. The server, database, user and
''' password are read from the instance file in the FinIntegrate folder.
''' </summary>
Public Class clsConnection
    Public Shared strConnection As String = ""

    Private Const sInstanceFile As String = "\LocalSQLInstance.xml"

    ''' <summary>
    ''' False, after showing InstanceFileMissing, when the folder holds no instance file.
    ''' </summary>
    Public Shared Function gf_LoadLocalSQLInstant(ByVal sLocation As String) As Boolean
        gf_LoadLocalSQLInstant = clsExtended.gf_DetermineIfFileExists(sLocation & sInstanceFile)
        If gf_LoadLocalSQLInstant = False Then
            gclsError.gf_ErrorHandler("InstanceFileMissing", MessageBoxButtons.OK, MessageBoxIcon.Error, False)
        End If
    End Function

    Public Sub LoadConnectionInfomation(ByVal sLocation As String)
        Dim ds As New DataSet
        Dim sqlBuilder As New SqlConnectionStringBuilder
        ds.ReadXml(sLocation & sInstanceFile)
        With ds.Tables("Instance").Rows(0)
            sqlBuilder.DataSource = .Item("Server")
            sqlBuilder.InitialCatalog = .Item("Database")
            sqlBuilder.UserID = .Item("UserId")
            sqlBuilder.Password = .Item("Password")
        End With
        strConnection = sqlBuilder.ConnectionString
    End Sub

    Public Shared Function gf_ExecuteDataset(ByVal strSql As String) As DataSet
        gf_ExecuteDataset = New DataSet
        Using da As New SqlDataAdapter(strSql, strConnection)
            da.Fill(gf_ExecuteDataset)
        End Using
    End Function

    ''' <summary>
    ''' True when the statement ran; otherwise the error is shown and False comes back.
    ''' </summary>
    Public Shared Function gf_ExecuteSQL(ByVal strSql As String) As Boolean
        Try
            Using conn As New SqlConnection(strConnection)
                Using cmd As New SqlCommand(strSql, conn)
                    conn.Open()
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            Return True
        Catch ex As Exception
            gclsError.gf_ErrorHandler(ex, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs a procedure or statement; entries of parameters() that are Nothing are left out.
    ''' Output parameters hold their values afterwards.
    ''' </summary>
    Public Shared Function gf_ExecuteStoredProcedure(ByVal cmdType As CommandType, ByVal strName As String, ByVal parameters() As SqlParameter) As Integer
        Using conn As New SqlConnection(strConnection)
            Using cmd As New SqlCommand(strName, conn)
                cmd.CommandType = cmdType
                For Each param As SqlParameter In parameters
                    If param IsNot Nothing Then cmd.Parameters.Add(param)
                Next
                conn.Open()
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function
End Class
