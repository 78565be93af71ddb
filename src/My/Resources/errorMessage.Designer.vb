Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class errorMessage
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("FinIntegrateADUserBusiness.errorMessage", GetType(errorMessage).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Administrator cannot delete.
        '''</summary>
        Friend Shared ReadOnly Property CheckAdminDelete() As String
            Get
                Return ResourceManager.GetString("CheckAdminDelete", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Please select from the list to modify..
        '''</summary>
        Friend Shared ReadOnly Property checkAdminEdit() As String
            Get
                Return ResourceManager.GetString("checkAdminEdit", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Error : Confirm Password does not match..
        '''</summary>
        Friend Shared ReadOnly Property Confirmpassword() As String
            Get
                Return ResourceManager.GetString("Confirmpassword", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Cannot find the file FinIntegrateGroup.XML.  Please make sure that it exists in the home directory of the client..
        '''</summary>
        Friend Shared ReadOnly Property DefineFinIntegrateGrpFile() As String
            Get
                Return ResourceManager.GetString("DefineFinIntegrateGrpFile", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Please enter a Active Directory Server IP..
        '''</summary>
        Friend Shared ReadOnly Property ErrADServerIP() As String
            Get
                Return ResourceManager.GetString("ErrADServerIP", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Error in saving FinIntegrateADUser.  Some information are missing.  Please try again later..
        '''</summary>
        Friend Shared ReadOnly Property ErrFinIntegrateADUser() As String
            Get
                Return ResourceManager.GetString("ErrFinIntegrateADUser", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Error in deleting information..
        '''</summary>
        Friend Shared ReadOnly Property ErrorDelete() As String
            Get
                Return ResourceManager.GetString("ErrorDelete", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Please key in the reset password instance series No. before testing.  If there is no default series No. please contact your system administrator..
        '''</summary>
        Friend Shared ReadOnly Property ErrResetPasswordSeriesNo() As String
            Get
                Return ResourceManager.GetString("ErrResetPasswordSeriesNo", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Instance file missing!  Please make sure the file is in the home directory of the client..
        '''</summary>
        Friend Shared ReadOnly Property InstanceFileMissing() As String
            Get
                Return ResourceManager.GetString("InstanceFileMissing", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Invalid Active Directory Domain or Account!.
        '''</summary>
        Friend Shared ReadOnly Property InvalidActiveDirectory() As String
            Get
                Return ResourceManager.GetString("InvalidActiveDirectory", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Invalid Active Directory Information!.
        '''</summary>
        Friend Shared ReadOnly Property InvalidActiveDirectoryInformation() As String
            Get
                Return ResourceManager.GetString("InvalidActiveDirectoryInformation", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Please enter Active Directory Server Domain Name..
        '''</summary>
        Friend Shared ReadOnly Property InvalidADServerDomain() As String
            Get
                Return ResourceManager.GetString("InvalidADServerDomain", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Please enter a Active Directory Server IP..
        '''</summary>
        Friend Shared ReadOnly Property InvalidADServerIP() As String
            Get
                Return ResourceManager.GetString("InvalidADServerIP", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Account not found in the Active Directory, please try again..
        '''</summary>
        Friend Shared ReadOnly Property InvalidADUser() As String
            Get
                Return ResourceManager.GetString("InvalidADUser", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Please enter company name.
        '''</summary>
        Friend Shared ReadOnly Property InvalidCompanyName() As String
            Get
                Return ResourceManager.GetString("InvalidCompanyName", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Please enter confirm password..
        '''</summary>
        Friend Shared ReadOnly Property InvalidConfirmPassword() As String
            Get
                Return ResourceManager.GetString("InvalidConfirmPassword", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Invalid FinIntegrate Server Name!.
        '''</summary>
        Friend Shared ReadOnly Property InvalidFinIntegrate() As String
            Get
                Return ResourceManager.GetString("InvalidFinIntegrate", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Please enter location.
        '''</summary>
        Friend Shared ReadOnly Property InvalidLocation() As String
            Get
                Return ResourceManager.GetString("InvalidLocation", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to You are not higher then manager..
        '''</summary>
        Friend Shared ReadOnly Property InvalidLogin() As String
            Get
                Return ResourceManager.GetString("InvalidLogin", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Invalid Old Password.
        '''</summary>
        Friend Shared ReadOnly Property InvalidOldPassword() As String
            Get
                Return ResourceManager.GetString("InvalidOldPassword", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Invalid reset password code.
        '''</summary>
        Friend Shared ReadOnly Property InvalidResetPasswordCode() As String
            Get
                Return ResourceManager.GetString("InvalidResetPasswordCode", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Invalid reset password instance series No..
        '''</summary>
        Friend Shared ReadOnly Property InvalidResetPasswordSeriesNo() As String
            Get
                Return ResourceManager.GetString("InvalidResetPasswordSeriesNo", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Registration number does not exist! Please check and try again..
        '''</summary>
        Friend Shared ReadOnly Property NoRegister() As String
            Get
                Return ResourceManager.GetString("NoRegister", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to SQL Server is not available. Please contact your System Administrator..
        '''</summary>
        Friend Shared ReadOnly Property NoSQL() As String
            Get
                Return ResourceManager.GetString("NoSQL", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Person ID already present!.
        '''</summary>
        Friend Shared ReadOnly Property RedundantUserId() As String
            Get
                Return ResourceManager.GetString("RedundantUserId", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to This Registration No. does not exist..
        '''</summary>
        Friend Shared ReadOnly Property RegisterNoExists() As String
            Get
                Return ResourceManager.GetString("RegisterNoExists", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Reset user password?.
        '''</summary>
        Friend Shared ReadOnly Property ResetPassword() As String
            Get
                Return ResourceManager.GetString("ResetPassword", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Test succeed, you can save current record now..
        '''</summary>
        Friend Shared ReadOnly Property ResetPasswordSeriesNoTestSuccess() As String
            Get
                Return ResourceManager.GetString("ResetPasswordSeriesNoTestSuccess", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Please enter user group ID and Name.
        '''</summary>
        Friend Shared ReadOnly Property UserGroup() As String
            Get
                Return ResourceManager.GetString("UserGroup", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Please delete the person under the user group before delete..
        '''</summary>
        Friend Shared ReadOnly Property UserGroupDelete() As String
            Get
                Return ResourceManager.GetString("UserGroupDelete", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Please enter user ID.
        '''</summary>
        Friend Shared ReadOnly Property UserId() As String
            Get
                Return ResourceManager.GetString("UserId", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Please enter old password..
        '''</summary>
        Friend Shared ReadOnly Property UserOldPassword() As String
            Get
                Return ResourceManager.GetString("UserOldPassword", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Please enter person password..
        '''</summary>
        Friend Shared ReadOnly Property UserPassword() As String
            Get
                Return ResourceManager.GetString("UserPassword", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Please re-enter person password..
        '''</summary>
        Friend Shared ReadOnly Property UserRepassword() As String
            Get
                Return ResourceManager.GetString("UserRepassword", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
