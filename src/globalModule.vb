''' <summary>
''' The state that the forms share: the error handler, the XML data file and the logged-in user.
''' </summary>
Public Module globalModule
    Public gclsError As New clsError
    Public lDSMain As DataSet
    Public sDataLocationPath As String
    Public gLoginId As String
    Public gGroupName As String
    Public gCompanyName As String
End Module
