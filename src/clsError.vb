' Shows error messages in boxes titled with the product name and version, taking the text either
' directly or from an embedded resource table. The nested resourcesError holds one shared
' ResourceManager, which is loaded each time a clsError is constructed. GetString therefore finds
' messages only after at least one instance exists.
Imports System.Reflection
Imports System.Resources
Public Class clsError
    Public Class resourcesError
        Private Shared gResourcesManager As ResourceManager
        Public Shared Sub InitializeResources()
            Dim assem As System.Reflection.Assembly = _
                System.Reflection.Assembly.GetExecutingAssembly

            gResourcesManager = New ResourceManager("FinIntegrateADUserBusiness.errorMessage", assem)
            gResourcesManager.IgnoreCase = True
        End Sub
        Public Shared Function GetString(ByVal key As String) As String

            Try

                ' A missing key, an empty value and an uninitialized manager all end in the Catch.
                ' The caller then gets the key in brackets, e.g. "[?:FileNotExits]", instead of an
                ' error.
                Dim s As String = gResourcesManager.GetString(key)
                If Nothing = s Then
                    Throw New Exception
                End If

                Return s

            Catch

                Return String.Format("[?:{0}]", key)

            End Try

        End Function
    End Class


    Public Sub New()
        clsError.resourcesError.InitializeResources()

    End Sub
    ''' <summary>
    ''' Shows the exception's stack trace and message in an error box with an OK button.
    ''' </summary>
    Public Sub gf_ErrorHandler(ByVal inExeption As Exception, Optional ByVal bDisplayMessage As Boolean = False)
        MessageBox.Show("Location :" + inExeption.StackTrace + vbCrLf + "Description :" + inExeption.Message, Application.ProductName + " " + Application.ProductVersion, MessageBoxButtons.OK, MessageBoxIcon.Error)

    End Sub
    Public Function gf_ErrorHandler(ByVal errorKey As String, ByVal msgboxButton As MessageBoxButtons, ByVal msgBoxIncon As MessageBoxIcon, Optional ByVal strErrorMsg As Boolean = True) As DialogResult
        ' True shows errorKey as the literal message; False treats it as a resource key and shows
        ' the looked-up text.
        If strErrorMsg = True Then
            Dim intResult As DialogResult = MessageBox.Show(errorKey, Application.ProductName + " " + Application.ProductVersion, msgboxButton, msgBoxIncon)
            Return intResult
        Else
            Dim intResult As DialogResult = MessageBox.Show(clsError.resourcesError.GetString(errorKey), Application.ProductName + " " + Application.ProductVersion, msgboxButton, msgBoxIncon)
            Return intResult
        End If

    End Function

End Class
