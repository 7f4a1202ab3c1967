Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc
Imports System.Web.Security
Imports Xunit

Public Class RuleTests
    <Fact>
    Public Sub PropertiesMustMatchComparesTheNamedProperties()
        ' Each model carries its own PropertiesMustMatch rule, so the same check yields a
        ' different message per model.
        Assert.Null(MatchError(New RegisterModel With {.Password = "secret", .ConfirmPassword = "secret"}))
        Assert.Equal("The password and confirmation password do not match.", MatchError(New RegisterModel With {.Password = "secret", .ConfirmPassword = "other"}))
        Assert.Null(MatchError(New ChangePasswordModel With {.OldPassword = "old", .NewPassword = "secret", .ConfirmPassword = "secret"}))
        Assert.Equal("The new password and confirmation password do not match.", MatchError(New ChangePasswordModel With {.NewPassword = "secret", .ConfirmPassword = "other"}))
    End Sub

    Private Shared Function MatchError(model As Object) As String
        ' Runs the class-level rule alone, outside MVC. A Nothing result means the properties
        ' matched, so the helper returns Nothing.
        Dim rule = CType(Attribute.GetCustomAttribute(model.GetType(), GetType(PropertiesMustMatchAttribute)), PropertiesMustMatchAttribute)
        Return rule.GetValidationResult(model, New ValidationContext(model, Nothing, Nothing))?.ErrorMessage
    End Function

    <Fact>
    Public Sub ErrorCodeToStringGivesTheStatusTextOrUnknown()
        Assert.Equal("Username already exists. Please enter a different user name.", AccountValidation.ErrorCodeToString(MembershipCreateStatus.DuplicateUserName))
        ' Success has no message of its own and falls to the default text. StartsWith ignores
        ' whatever follows its first sentence.
        Assert.StartsWith("An unknown error occurred.", AccountValidation.ErrorCodeToString(MembershipCreateStatus.Success))
    End Sub

    <Fact>
    Public Sub ValidatePasswordLengthTakesTheConfiguredMinimum()
        ' The minimum comes from the configured membership provider, so the boundary is tested at
        ' exactly that length and one below. Nothing fails too.
        Dim rule As New ValidatePasswordLengthAttribute(), minimum = Membership.Provider.MinRequiredPasswordLength
        Assert.False(rule.IsValid(New String("x"c, minimum - 1)))
        Assert.True(rule.IsValid(New String("x"c, minimum)))
        Assert.False(rule.IsValid(Nothing))
        Assert.Equal($"'New password' must be at least {minimum} characters long.", rule.FormatErrorMessage("New password"))
    End Sub

    <Fact>
    Public Sub AccountMembershipServiceRefusesEmptyArguments()
        Dim service As New AccountMembershipService()
        ' Each call leaves the other arguments valid, so ParamName shows which argument check
        ' rejected the call.
        Assert.Equal("userName", Assert.Throws(Of ArgumentException)(Function() service.ValidateUser("", "secret1")).ParamName)
        Assert.Equal("password", Assert.Throws(Of ArgumentException)(Function() service.CreateUser("name", Nothing, "a@b.c")).ParamName)
        Assert.Equal("email", Assert.Throws(Of ArgumentException)(Function() service.CreateUser("name", "secret1", "")).ParamName)
        Assert.Equal("newPassword", Assert.Throws(Of ArgumentException)(Function() service.ChangePassword("name", "secret1", "")).ParamName)
    End Sub

    <Fact>
    Public Sub WithinDaysPassesOnlyDatesInsideTheWindow()
        ' The window runs from seven days before now to seven after. So -6 days passes, while -8
        ' and +8 fail, as do Nothing and a non-date value.
        Dim rule As New WithinDaysAttribute With {.PriorDays = -7, .SubsequentDays = 7}
        Assert.True(rule.IsValid(Date.Now.AddDays(-6)))
        Assert.False(rule.IsValid(Date.Now.AddDays(-8)))
        Assert.False(rule.IsValid(Date.Now.AddDays(8)))
        Assert.False(rule.IsValid(Nothing))
        Assert.False(rule.IsValid("not a date"))
    End Sub

    ''' <summary>
    ''' Gives the rule fixed values on a real property, so its validator metadata can be fetched.
    ''' </summary>
    Public Class Booking
        <WithinDays(PriorDays:=-7, SubsequentDays:=7, ErrorMessage:="Pick a day within a week")>
        Public Property Day As Date?
    End Class

    <Fact>
    Public Sub StartRegistersTheWithinDaysClientRule()
        ' The client rule depends on Application_Start tying WithinDaysAttribute to
        ' WithinDaysValidator.
        Call New MvcApplication().Application_Start()
        Dim metadata = ModelMetadataProviders.Current.GetMetadataForProperty(Nothing, GetType(Booking), "Day")
        ' Single demands exactly one client rule across all validators for Day. Its prior and
        ' subsequent parameters carry PriorDays and SubsequentDays.
        Dim rule = ModelValidatorProviders.Providers.GetValidators(metadata, New ControllerContext()).SelectMany(Function(v) v.GetClientValidationRules()).Single()
        Assert.Equal("withindays", rule.ValidationType)
        Assert.Equal(-7, rule.ValidationParameters("prior"))
        Assert.Equal(7, rule.ValidationParameters("subsequent"))
        Assert.Equal("Pick a day within a week", rule.ErrorMessage)
    End Sub
End Class
