Imports System.ComponentModel.DataAnnotations
Imports System.Web.Security
Imports Xunit

Public Class RuleTests
    <Fact>
    Public Sub PropertiesMustMatchComparesTheNamedProperties()
        Assert.Null(MatchError(New RegisterModel With {.Password = "secret", .ConfirmPassword = "secret"}))
        Assert.Equal("The password and confirmation password do not match.", MatchError(New RegisterModel With {.Password = "secret", .ConfirmPassword = "other"}))
        Assert.Null(MatchError(New ChangePasswordModel With {.OldPassword = "old", .NewPassword = "secret", .ConfirmPassword = "secret"}))
        Assert.Equal("The new password and confirmation password do not match.", MatchError(New ChangePasswordModel With {.NewPassword = "secret", .ConfirmPassword = "other"}))
    End Sub

    Private Shared Function MatchError(model As Object) As String
        Dim rule = CType(Attribute.GetCustomAttribute(model.GetType(), GetType(PropertiesMustMatchAttribute)), PropertiesMustMatchAttribute)
        Return rule.GetValidationResult(model, New ValidationContext(model, Nothing, Nothing))?.ErrorMessage
    End Function

    <Fact>
    Public Sub ErrorCodeToStringGivesTheStatusTextOrUnknown()
        Assert.Equal("Username already exists. Please enter a different user name.", AccountValidation.ErrorCodeToString(MembershipCreateStatus.DuplicateUserName))
        Assert.StartsWith("An unknown error occurred.", AccountValidation.ErrorCodeToString(MembershipCreateStatus.Success))
    End Sub
End Class
