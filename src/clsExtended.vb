' Provides shared helpers that read database values with defaults, check a password against an XML
' file, test whether files exist, and turn strings into Base64 DES ciphertext and back. The
' password check uses the login set through clsData.LoginId. The file checks report problems
' through clsError's resource messages. Encrypt and Decrypt must get the same key for a round
' trip.
Imports System.IO
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Windows.Forms
Imports System.Math
Imports System.Security.Cryptography
Imports System.Text
Public Class clsExtended

    ''' <summary>
    ''' Returns the trimmed text of the value, or an empty string for DBNull or for a value that
    ''' cannot be converted to a string.
    ''' </summary>
    Public Shared Function IsDBStrNull(ByVal sString As Object) As String

        Try
            If IsDBNull(sString) Then
                Return String.Empty
            Else
                Return Trim(CStr(sString))
            End If

        Catch ex As System.Exception
            Return ("")
        End Try
    End Function
    ''' <summary>
    ''' Nothing, DBNull and empty text give 0. Anything CDbl cannot parse, such as "abc", also gives
    ''' 0 through the Catch, while "12.5" gives 12.5.
    ''' </summary>
    Public Shared Function IsDBNumberNull(ByVal sValue As Object) As Double
        Try
            If IsNothing(sValue) Then
                Return 0
            End If
            If IsDBNull(sValue) Then
                Return 0
            Else
                If sValue.ToString = "" Then
                    Return 0
                Else
                    Return CDbl(sValue)
                End If
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' No return type is declared, so the result is an Object. Any value that cannot be compared or
    ''' converted by CInt yields 0 through the Catch. CInt rounds half to even, so 2.5 gives 2.
    ''' </summary>
    Public Shared Function IsDBNumberNothing(ByVal sValue As Object)
        Try


            Select Case sValue
                Case IsDBNull(sValue)
                    Return 0

                Case Else
                    Return CInt(sValue)
            End Select


        Catch ex As Exception
            Return 0
        End Try
    End Function




    ''' <summary>
    ''' Loads the XML file into a DataSet and looks in M_SecurityInformation for a row that matches
    ''' the current LoginId and the given password. Any failure, including a missing file or table,
    ''' returns False.
    ''' </summary>
    Public Shared Function gf_PasswordVerification(ByRef sPassword As String, ByRef sPath As String) As Boolean
        Dim dtbTable As DataTable
        Dim dstDataSet As DataSet
        Dim Dr As DataRow()
        Dim fs As IO.FileStream
        Try
            dstDataSet = New DataSet
            fs = New IO.FileStream(sPath, IO.FileMode.Open)
            Dim xmlSettings As New Xml.XmlReaderSettings()
            xmlSettings.DtdProcessing = Xml.DtdProcessing.Parse
            ' With no resolver, external references are not fetched while the DTD is parsed.
            xmlSettings.XmlResolver = Nothing
            dstDataSet.ReadXml(Xml.XmlReader.Create(fs, xmlSettings))
            fs.Close()
            fs.Dispose()
            dtbTable = dstDataSet.Tables(dstDataSet.Tables.IndexOf("M_SecurityInformation"))
            ' Single quotes in the password are doubled so they stay literal inside the filter
            ' expression; for example ab'c becomes ab''c.
            Dr = dtbTable.Select("UserID = '" & clsData.LoginId & "' AND UserPassword = '" & Replace(sPassword, "'", "''") & "'")

            If Dr.Length > 0 Then
                Return (True)
            Else
                Return (False)
            End If

        Catch ex As Exception
            Return (False)
        End Try

    End Function
    ''' <summary>
    ''' Returns True when the file exists. Otherwise it sets the FileNotExits resource message on
    ''' the given control through the ErrorProvider. An invalid path throws inside FileInfo, is
    ''' reported through the global error handler, and returns False.
    ''' </summary>
    Public Shared Function gf_DetermineIfFileExists(ByVal sFileName As String, ByRef ErrorProvider As ErrorProvider, ByRef ErrorObject As Object) As Boolean
        Try
            Dim fi As New IO.FileInfo(sFileName)
            gf_DetermineIfFileExists = True
            If fi.Exists() = False Then
                ErrorProvider.SetError(ErrorObject, clsError.resourcesError.GetString("FileNotExits"))
                gf_DetermineIfFileExists = False
            End If
        Catch ex As Exception
            gf_DetermineIfFileExists = False
            globalModule.gclsError.gf_ErrorHandler(ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Runs the same check without an ErrorProvider, so a missing file just returns False.
    ''' </summary>
    Public Shared Function gf_DetermineIfFileExists(ByVal sFileName As String) As Boolean
        Try
            Dim fi As New IO.FileInfo(sFileName)
            gf_DetermineIfFileExists = True
            If fi.Exists() = False Then
                gf_DetermineIfFileExists = False
            End If
        Catch ex As Exception
            gf_DetermineIfFileExists = False
            globalModule.gclsError.gf_ErrorHandler(ex, True)
        End Try
    End Function

    Public Shared Function Encrypt(ByVal strText As String, ByVal strEncrKey As String) As String
        Dim byKey() As Byte = {}
        Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}

        ' Only the first 8 characters of the key are used, and DES needs exactly 8 key bytes. A
        ' shorter key, or one with multi-byte characters, is therefore rejected by
        ' CreateEncryptor.
        byKey = System.Text.Encoding.UTF8.GetBytes(Microsoft.VisualBasic.Left(strEncrKey, 8))

        Dim des As New DESCryptoServiceProvider()
        Dim inputByteArray() As Byte = Encoding.UTF8.GetBytes(strText)
        Dim ms As New System.IO.MemoryStream()
        ' The IV must match the one in Decrypt. With the default PKCS7 padding, an 11-byte text
        ' becomes 16 bytes of ciphertext, which Base64 turns into 24 characters.
        Dim cs As New CryptoStream(ms, des.CreateEncryptor(byKey, IV), CryptoStreamMode.Write)

        cs.Write(inputByteArray, 0, inputByteArray.Length)
        ' FlushFinalBlock writes the padded last block; without it the final bytes would be
        ' missing from the result.
        cs.FlushFinalBlock()
        Return Convert.ToBase64String(ms.ToArray())
    End Function
    Public Shared Function Decrypt(ByVal strText As String, ByVal sDecrKey As String) As String
        Dim byKey() As Byte = {}
        Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
        Dim inputByteArray() As Byte

        byKey = System.Text.Encoding.UTF8.GetBytes(Microsoft.VisualBasic.Left(sDecrKey, 8))
        Dim des As New DESCryptoServiceProvider()
        ' Reverses Encrypt. The input must be valid Base64 and must have been made with a key that
        ' shares the same first 8 characters; otherwise the conversion or the padding check
        ' typically throws, and nothing here catches it.
        inputByteArray = Convert.FromBase64String(strText)
        Dim ms As New System.IO.MemoryStream()
        Dim cs As New CryptoStream(ms, des.CreateDecryptor(byKey, IV), CryptoStreamMode.Write)

        cs.Write(inputByteArray, 0, inputByteArray.Length)
        cs.FlushFinalBlock()

        Return Encoding.UTF8.GetString(ms.ToArray())
    End Function
End Class
