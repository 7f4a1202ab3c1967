Imports Xunit

Public Class AccountTests
    ''' <summary>
    ''' Twelve hex digits of a fresh GUID give each test its own account, so tests sharing one
    ''' running site and database do not clash.
    ''' </summary>
    Private Shared Function NewName() As String
        Return "user" & Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    Private Shared Function Register(visitor As Browser, name As String, Optional confirm As String = "secret1") As String
        ' A different confirm value breaks only the password match, and the other fields stay
        ' valid. Returns the decoded page.
        Return visitor.Post("Account/Register", $"UserName={name}&Email={name}@example.com&Password=secret1&ConfirmPassword={confirm}")
    End Function

    Private Shared Function SignedInAs(visitor As Browser) As String
        Dim page = visitor.GetPage("Account/LogOn")
        Dim start = page.IndexOf("Signed in as <b>")
        ' Reads the text between "Signed in as <b>" (16 characters) and the next "</b>". Gives
        ' Nothing when the marker is absent, meaning this visitor's cookies carry no sign-in.
        Return If(start < 0, Nothing, page.Substring(start + 16, page.IndexOf("</b>", start) - start - 16))
    End Function

    <Fact>
    Public Sub RegisterSignsInTheNewUser()
        Dim visitor As New Browser(), name = NewName()
        Register(visitor, name)
        Assert.Equal(name, SignedInAs(visitor))
    End Sub

    <Fact>
    Public Sub RegisterRefusesADuplicateNameAndUnmatchedPasswords()
        Dim name = NewName()
        ' The first registration uses a throwaway visitor, so only the duplicate attempt is
        ' judged.
        Register(New Browser(), name)
        Assert.Contains("Username already exists. Please enter a different user name.", Register(New Browser(), name))
        Dim visitor As New Browser()
        Assert.Contains("The password and confirmation password do not match.", Register(visitor, NewName(), "secret2"))
        ' A failed registration must leave the visitor signed out.
        Assert.Null(SignedInAs(visitor))
    End Sub

    <Fact>
    Public Sub LogOnChecksThePassword()
        Dim name = NewName(), visitor As New Browser()
        ' Registered from another visitor, so this one starts signed out and only its own log-on
        ' posts can sign it in.
        Register(New Browser(), name)
        Assert.Contains("The user name or password provided is incorrect.", visitor.Post("Account/LogOn", $"UserName={name}&Password=wrong1"))
        Assert.Null(SignedInAs(visitor))
        visitor.Post("Account/LogOn", $"UserName={name}&Password=secret1")
        Assert.Equal(name, SignedInAs(visitor))
    End Sub

    <Fact>
    Public Sub LogOffSignsOut()
        Dim visitor As New Browser()
        Register(visitor, NewName())
        visitor.GetPage("Account/LogOff")
        Assert.Null(SignedInAs(visitor))
    End Sub

    <Fact>
    Public Sub ChangePasswordNeedsTheCurrentOne()
        Dim name = NewName(), visitor As New Browser(), later As New Browser()
        Register(visitor, name)
        ' The wrong current password is tried first, so the next post still changes secret1. The
        ' fresh visitor then proves secret2 works for log-on.
        Assert.Contains("The current password is incorrect or the new password is invalid.", visitor.Post("Account/ChangePassword", "OldPassword=wrong1&NewPassword=secret2&ConfirmPassword=secret2"))
        Assert.Contains("Your password has been changed successfully.", visitor.Post("Account/ChangePassword", "OldPassword=secret1&NewPassword=secret2&ConfirmPassword=secret2"))
        later.Post("Account/LogOn", $"UserName={name}&Password=secret2")
        Assert.Equal(name, SignedInAs(later))
    End Sub
End Class
