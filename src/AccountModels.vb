' Defines the form models for changing a password, logging on and registering, the validation
' attributes those models carry, and thin services over the membership provider and forms
' authentication. Property attributes such as Required and ValidatePasswordLength check single
' fields, while PropertiesMustMatch sits on a class and compares two of its properties by name.
' AccountMembershipService rejects null or empty arguments before handing each call to the one
' MembershipProvider chosen at construction. FormsAuthenticationService wraps the static
' FormsAuthentication calls. ErrorCodeToString turns a creation status into a message for the
' user.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Globalization
Imports System.Web.Security

#Region "Models"
''' <summary>
''' Compares NewPassword with ConfirmPassword on the whole object. The names are plain strings
''' looked up at validation time, so renaming either property without updating them means the lookup
''' no longer finds it.
''' </summary>
<PropertiesMustMatch("NewPassword", "ConfirmPassword", ErrorMessage:="The new password and confirmation password do not match.")>
Public Class ChangePasswordModel
    ''' <summary>
    ''' The current password is only required, not length-checked, so a password shorter than the
    ''' present minimum can still be entered to authorize the change.
    ''' </summary>
    <Required(), _
     DataType(DataType.Password), _
     DisplayName("Current password")> _
    Public Property OldPassword As String
        Get
            Return oldPasswordValue
        End Get
        Set(value As String)
            oldPasswordValue = value
        End Set
    End Property
    Private oldPasswordValue As String

    ''' <summary>
    ''' The length rule sits only on the new password. ConfirmPassword needs none because the
    ''' class-level attribute forces it to equal this value.
    ''' </summary>
    <Required(), _
     ValidatePasswordLength(), _
     DataType(DataType.Password), _
     DisplayName("New password")> _
    Public Property NewPassword As String
        Get
            Return newPasswordValue
        End Get
        Set(value As String)
            newPasswordValue = value
        End Set
    End Property
    Private newPasswordValue As String

    <Required(), _
     DataType(DataType.Password), _
     DisplayName("Confirm new password")> _
    Public Property ConfirmPassword As String
        Get
            Return confirmPasswordValue
        End Get
        Set(value As String)
            confirmPasswordValue = value
        End Set
    End Property
    Private confirmPasswordValue As String
End Class

''' <summary>
''' There is no class-level comparison here. An unbound Boolean stays False, so RememberMe needs no
''' Required attribute.
''' </summary>
Public Class LogOnModel
    <Required(), _
     DisplayName("User name")> _
    Public Property UserName As String
        Get
            Return userNameValue
        End Get
        Set(value As String)
            userNameValue = value
        End Set
    End Property
    Private userNameValue As String

    <Required(), _
     DataType(DataType.Password), _
     DisplayName("Password")> _
    Public Property Password As String
        Get
            Return passwordValue
        End Get
        Set(value As String)
            passwordValue = value
        End Set
    End Property
    Private passwordValue As String

    <DisplayName("Remember me?")> _
    Public Property RememberMe As Boolean
        Get
            Return rememberMeValue
        End Get
        Set(value As Boolean)
            rememberMeValue = value
        End Set
    End Property
    Private rememberMeValue As Boolean
End Class

''' <summary>
''' Same pairing as ChangePasswordModel, here between Password and ConfirmPassword.
''' </summary>
<PropertiesMustMatch("Password", "ConfirmPassword", ErrorMessage:="The password and confirmation password do not match.")>
Public Class RegisterModel
    <Required(), _
     DisplayName("User name")> _
    Public Property UserName As String
        Get
            Return userNameValue
        End Get
        Set(value As String)
            userNameValue = value
        End Set
    End Property
    Private userNameValue As String

    <Required(), _
     DisplayName("Email address"), _
     DataType(DataType.EmailAddress)> _
    Public Property Email As String
        Get
            Return emailValue
        End Get
        Set(value As String)
            emailValue = value
        End Set
    End Property
    Private emailValue As String

    <Required(), _
     ValidatePasswordLength(), _
     DataType(DataType.Password), _
     DisplayName("Password")> _
    Public Property Password As String
        Get
            Return passwordValue
        End Get
        Set(value As String)
            passwordValue = value
        End Set
    End Property
    Private passwordValue As String

    <DisplayName("Confirm password"), Required,
        DataType(DataType.Password)> _
    Public Property ConfirmPassword As String
        Get
            Return confirmPasswordValue
        End Get
        Set(value As String)
            confirmPasswordValue = value
        End Set
    End Property
    Private confirmPasswordValue As String
End Class
#End Region

#Region "Validation"
''' <summary>
''' Forwards membership operations to a single provider. Null or empty string arguments raise
''' ArgumentException before the provider sees them.
''' </summary>
Public Class AccountMembershipService
    Implements IMembershipService

    ''' <summary>
    ''' Set once in the constructor, and every member of this class goes through it.
    ''' </summary>
    Private ReadOnly _provider As MembershipProvider

    ''' <summary>
    ''' Passes Nothing to the other constructor, which then selects the application's default
    ''' provider.
    ''' </summary>
    Public Sub New()
        Me.New(Nothing)
    End Sub

    Public Sub New(provider As MembershipProvider)
        ' If() keeps the given provider unless it is Nothing. A test can therefore inject its own
        ' provider, while normal use falls back to Membership.Provider.
        Me._provider = If(provider, Membership.Provider)
    End Sub

    ''' <summary>
    ''' Read from the held provider on each access. This can differ from the value
    ''' ValidatePasswordLengthAttribute captured from the default provider.
    ''' </summary>
    Public ReadOnly Property MinPasswordLength As Integer Implements IMembershipService.MinPasswordLength
        Get
            Return Me._provider.MinRequiredPasswordLength
        End Get
    End Property

    ''' <summary>
    ''' Returns the provider's answer unchanged. Blank input throws instead of returning False, so a
    ''' form posted with blanks has to be stopped by the Required attributes before this call.
    ''' </summary>
    Public Function ValidateUser(userName As String, password As String) As Boolean Implements IMembershipService.ValidateUser
        If String.IsNullOrEmpty(userName) Then
            Throw New ArgumentException("Value cannot be null or empty.", "userName")
        End If
        If String.IsNullOrEmpty(password) Then
            Throw New ArgumentException("Value cannot be null or empty.", "password")
        End If

        Return Me._provider.ValidateUser(userName, password)
    End Function

    Public Function CreateUser(userName As String, password As String, email As String) As MembershipCreateStatus Implements IMembershipService.CreateUser
        If String.IsNullOrEmpty(userName) Then
            Throw New ArgumentException("Value cannot be null or empty.", "userName")
        End If
        If String.IsNullOrEmpty(password) Then
            Throw New ArgumentException("Value cannot be null or empty.", "password")
        End If
        If String.IsNullOrEmpty(email) Then
            Throw New ArgumentException("Value cannot be null or empty.", "email")
        End If

        ' The result arrives through the ByRef status argument rather than an exception. For
        ' example, a taken name comes back as DuplicateUserName for ErrorCodeToString to describe.
        Dim status As MembershipCreateStatus
        ' Nothing is passed for the password question, answer and provider key, and True creates
        ' the user already approved.
        Me._provider.CreateUser(userName, password, email, Nothing, Nothing, True, Nothing, status)
        Return status

    End Function

    Public Function ChangePassword(userName As String, oldPassword As String, newPassword As String) As Boolean Implements IMembershipService.ChangePassword
        If String.IsNullOrEmpty(userName) Then
            Throw New ArgumentException("Value cannot be null or empty.", "username")
        End If
        If String.IsNullOrEmpty(oldPassword) Then
            Throw New ArgumentException("Value cannot be null or empty.", "oldPassword")
        End If
        If String.IsNullOrEmpty(newPassword) Then
            Throw New ArgumentException("Value cannot be null or empty.", "newPassword")
        End If

        Dim changePasswordSucceeded As Boolean
        Try
            ' The True argument tells the provider the user is online, which updates their
            ' last-activity time as a side effect of looking them up.
            Dim currentUser As MembershipUser = Me._provider.GetUser(userName, True)
            changePasswordSucceeded = currentUser.ChangePassword(oldPassword, newPassword)
        Catch ex As ArgumentException
            changePasswordSucceeded = False
        Catch ex As MembershipPasswordException
            changePasswordSucceeded = False
        End Try

        Return changePasswordSucceeded
    End Function
End Class

Public Interface IMembershipService
    ReadOnly Property MinPasswordLength As Integer

    Function ValidateUser(userName As String, password As String) As Boolean
    Function CreateUser(userName As String, password As String, email As String) As MembershipCreateStatus
    Function ChangePassword(userName As String, oldPassword As String, newPassword As String) As Boolean
End Interface

Public Interface IFormsAuthenticationService
    Sub SignIn(userName As String, createPersistentCookie As Boolean)
    Sub SignOut()
End Interface

Public Class FormsAuthenticationService
    Implements IFormsAuthenticationService

    ''' <summary>
    ''' Only issues the forms authentication cookie and checks no password, so it has to follow a
    ''' successful ValidateUser. With createPersistentCookie True, the cookie outlives the browser
    ''' session.
    ''' </summary>
    Public Sub SignIn(userName As String, createPersistentCookie As Boolean) Implements IFormsAuthenticationService.SignIn
        If String.IsNullOrEmpty(userName) Then
            Throw New ArgumentException("Value cannot be null or empty.", "userName")
        End If
        FormsAuthentication.SetAuthCookie(userName, createPersistentCookie)
    End Sub

    Public Sub SignOut() Implements IFormsAuthenticationService.SignOut
        FormsAuthentication.SignOut()
    End Sub
End Class

Public NotInheritable Class AccountValidation
    ''' <summary>
    ''' Maps a creation status to user-facing text. Success is not listed, so passing it yields the
    ''' unknown-error text from Case Else.
    ''' </summary>
    Public Shared Function ErrorCodeToString(createStatus As MembershipCreateStatus) As String
        ' See http://go.microsoft.com/fwlink/?LinkID=177550 for
        ' a full list of status codes.
        Select Case createStatus
            Case MembershipCreateStatus.DuplicateUserName
                Return "Username already exists. Please enter a different user name."

            Case MembershipCreateStatus.DuplicateEmail
                Return "A username for that e-mail address already exists. Please enter a different e-mail address."

            Case MembershipCreateStatus.InvalidPassword
                Return "The password provided is invalid. Please enter a valid password value."

            Case MembershipCreateStatus.InvalidEmail
                Return "The e-mail address provided is invalid. Please check the value and try again."

            Case MembershipCreateStatus.InvalidAnswer
                Return "The password retrieval answer provided is invalid. Please check the value and try again."

            Case MembershipCreateStatus.InvalidQuestion
                Return "The password retrieval question provided is invalid. Please check the value and try again."

            Case MembershipCreateStatus.InvalidUserName
                Return "The user name provided is invalid. Please check the value and try again."

            Case MembershipCreateStatus.ProviderError
                Return "The authentication provider returned an error. Please verify your entry and try again. If the problem persists, please contact your system administrator."

            Case MembershipCreateStatus.UserRejected
                Return "The user creation request has been canceled. Please verify your entry and try again. If the problem persists, please contact your system administrator."

            Case Else
                Return "An unknown error occurred. Please verify your entry and try again. If the problem persists, please contact your system administrator."
        End Select
    End Function
End Class

''' <summary>
''' Password length validation
''' </summary>
<AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)>
Public NotInheritable Class ValidatePasswordLengthAttribute
    Inherits ValidationAttribute

    ''' <summary>
    ''' {0} is the display name and {1} the minimum. For example, "New password" with a minimum of 6
    ''' gives "'New password' must be at least 6 characters long."
    ''' </summary>
    Private Const _defaultErrorMessage As String = "'{0}' must be at least {1} characters long."
    ''' <summary>
    ''' Read from the default Membership.Provider when each attribute instance is built, not from
    ''' the provider given to AccountMembershipService.
    ''' </summary>
    Private ReadOnly _minCharacters As Integer = Membership.Provider.MinRequiredPasswordLength

    Public Sub New()
        MyBase.New(_defaultErrorMessage)
    End Sub

    Public Overrides Function FormatErrorMessage(name As String) As String
        ' ErrorMessageString is the base class's resolved message. It is this default unless
        ' ErrorMessage is set, so a custom message can also use {1}.
        Return String.Format(CultureInfo.CurrentUICulture, ErrorMessageString, name, _minCharacters)
    End Function

    Public Overrides Function IsValid(value As Object) As Boolean
        Dim valueAsString As String = TryCast(value, String)
        ' A non-string or Nothing fails. With a minimum of 6, "abc12" (5 characters) fails and
        ' "abc123" (6 characters) passes.
        Return (valueAsString IsNot Nothing) AndAlso (valueAsString.Length >= _minCharacters)

    End Function
End Class
''' <summary>
''' Applied to a class, so IsValid receives the whole model object rather than one property value.
''' </summary>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=True)>
Public NotInheritable Class PropertiesMustMatchAttribute
    Inherits ValidationAttribute

    Private Const _defaultErrorMessage As String = "'{0}' and '{1}' do not match."

    Public Sub New(originalProperty As String, confirmProperty As String)
        MyBase.New(_defaultErrorMessage)
        Me.OriginalProperty = originalProperty
        Me.ConfirmProperty = confirmProperty
    End Sub

    Public ReadOnly Property OriginalProperty As String
    Public ReadOnly Property ConfirmProperty As String

    Public Overrides Function FormatErrorMessage(name As String) As String
        ' The name argument is ignored and the message always names the two properties. With no
        ' ErrorMessage set, it reads "'Password' and 'ConfirmPassword' do not match."
        Return String.Format(CultureInfo.CurrentUICulture, ErrorMessageString, OriginalProperty, ConfirmProperty)
    End Function

    Public Overrides Function IsValid(value As Object) As Boolean
        ' The True argument to Find ignores case, so "password" would also match Password.
        ' Object.Equals treats two Nothing values as equal, so two empty fields pass here and are
        ' left to Required.
        Dim properties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(value)
        Return Object.Equals(properties.Find(OriginalProperty, True).GetValue(value), properties.Find(ConfirmProperty, True).GetValue(value))
    End Function
End Class
#End Region
