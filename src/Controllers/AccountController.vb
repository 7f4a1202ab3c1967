''' <summary>
''' Pairs each account page's GET action, which shows the form, with a POST action of the same name
''' that acts only when the posted model validates. Credentials and accounts go through
''' MembershipService, and sign-in state goes through FormsService. A failed POST adds an error
''' under the empty key and redisplays the posted model. Register and ChangePassword put
''' MinPasswordLength into ViewData on every path that renders their view.
''' </summary>
Public Class AccountController
    Inherits Controller

    Private ReadOnly MembershipService As IMembershipService = New AccountMembershipService()
    Private ReadOnly FormsService As IFormsAuthenticationService = New FormsAuthenticationService()

    Public Function LogOn() As ActionResult
        Return View()
    End Function

    <HttpPost()>
    Public Function LogOn(model As LogOnModel, returnUrl As String) As ActionResult
        If ModelState.IsValid Then
            If MembershipService.ValidateUser(model.UserName, model.Password) Then
                FormsService.SignIn(model.UserName, model.RememberMe)
                ' A returnUrl is followed only when Url.IsLocalUrl accepts it. Null, empty or
                ' off-site values fall back to the customer list.
                If Url.IsLocalUrl(returnUrl) Then Return Redirect(returnUrl)
                Return RedirectToAction("Index", "Customer")
            End If
            ' Reached only when the credentials fail. The empty key makes this a form-level error,
            ' not one tied to a field.
            ModelState.AddModelError("", "The user name or password provided is incorrect.")
        End If
        Return View(model)
    End Function

    Public Function LogOff() As ActionResult
        FormsService.SignOut()
        Return RedirectToAction("Index", "Customer")
    End Function

    Public Function Register() As ActionResult
        ViewData("PasswordLength") = MembershipService.MinPasswordLength
        Return View()
    End Function

    <HttpPost()>
    Public Function Register(model As RegisterModel) As ActionResult
        If ModelState.IsValid Then
            Dim createStatus = MembershipService.CreateUser(model.UserName, model.Password, model.Email)
            If createStatus = MembershipCreateStatus.Success Then
                ' A new account is signed in at once, with RememberMe always false.
                FormsService.SignIn(model.UserName, False)
                Return RedirectToAction("Index", "Customer")
            End If
            ' Any status other than Success becomes the text ErrorCodeToString gives for it. For
            ' example, DuplicateUserName gives the "Username already exists" message.
            ModelState.AddModelError("", AccountValidation.ErrorCodeToString(createStatus))
        End If
        ViewData("PasswordLength") = MembershipService.MinPasswordLength
        Return View(model)
    End Function

    <Authorize()>
    Public Function ChangePassword() As ActionResult
        ViewData("PasswordLength") = MembershipService.MinPasswordLength
        Return View()
    End Function

    <Authorize()>
    <HttpPost()>
    Public Function ChangePassword(model As ChangePasswordModel) As ActionResult
        If ModelState.IsValid Then
            ' The account name comes from the signed-in identity, never from the form.
            If MembershipService.ChangePassword(User.Identity.Name, model.OldPassword, model.NewPassword) Then
                Return View("ChangePasswordSuccess")
            End If
            ModelState.AddModelError("", "The current password is incorrect or the new password is invalid.")
        End If
        ViewData("PasswordLength") = MembershipService.MinPasswordLength
        Return View(model)
    End Function
End Class
