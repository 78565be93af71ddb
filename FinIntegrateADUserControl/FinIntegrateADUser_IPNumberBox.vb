''' <summary>
''' A text box for one number of an address.
''' </summary>
Public Class FinIntegrateADUser_IPNumberBox
    Inherits TextBox

    Public Sub New()
        MaxLength = 3
    End Sub
End Class
