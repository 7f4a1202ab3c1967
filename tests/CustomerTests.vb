Imports System.Text.RegularExpressions
Imports Xunit

Public Class CustomerTests
    Private Shared Function NewName() As String
        ' Maps each of the 16 GUID bytes to a lowercase letter, since ChrW(97) is "a". For
        ' example, byte 27 gives 27 Mod 26 = 1, which is "b". Names stay letters-only, so they
        ' pass the Name rule and stay unique.
        Return "Cust" & String.Concat(Guid.NewGuid().ToByteArray().Select(Function(b) ChrW(97 + b Mod 26)))
    End Function

    ''' <summary>
    ''' The default rest is a valid set of the other fields, so a call with just a name creates a
    ''' customer.
    ''' </summary>
    Private Shared Function Create(name As String, Optional rest As String = "Email=ann@example.com&CreditLimit=500&MarketingOptIn=true&AnniversaryDate=2005-06-01") As String
        Return New Browser().Post("Customer/Create", $"Name={name}&{rest}")
    End Function

    ''' <summary>The customer's row in the list, as its text, or Nothing when the list lacks it.</summary>
    Private Shared Function ListedRow(name As String, Optional ByRef editPath As String = Nothing) As String
        Dim page = New Browser().GetPage("")
        ' The empty path reaches the customer list through the default route. The row is found by
        ' its exact name cell.
        Dim start = page.IndexOf($"<td>{name}</td>")
        If start < 0 Then Return Nothing
        Dim row = page.Substring(start, page.IndexOf("</tr>", start) - start)
        ' editPath is set only when the row exists. It holds the Customer/Edit/<id> link used for
        ' posting edits.
        editPath = Regex.Match(row, "Customer/Edit/\d+").Value
        Return Regex.Replace(Regex.Replace(row, "<[^>]+>", " "), "\s+", " ").Trim()
    End Function

    <Fact>
    Public Sub CreatedCustomersAreListed()
        Dim first = NewName(), second = NewName()
        Create(first)
        Create(second, "Email=bo@example.com&CreditLimit=100&MarketingOptIn=false&AnniversaryDate=2010-12-31")
        ' Posted ISO dates come back in month/day/year form.
        Assert.Equal($"{first} ann@example.com 500 True 06/01/2005 Edit", ListedRow(first))
        Assert.Equal($"{second} bo@example.com 100 False 12/31/2010 Edit", ListedRow(second))
    End Sub

    <Fact>
    Public Sub CreateRefusesACustomerThatBreaksTheRules()
        Dim name = NewName() & "1"
        ' A digit in the name, an empty Email and AnniversaryDate, and a limit above 1000 break
        ' several rules in one post. The customer must then not be listed.
        Dim page = Create(name, "Email=&CreditLimit=5000&AnniversaryDate=")
        Assert.Contains("Only letters, hyphen, apostrophe and period are allowed", page)
        Assert.Contains("The field CreditLimit must be between 100 and 1000.", page)
        Assert.Contains("The Anniversary Date field is required.", page)
        Assert.Null(ListedRow(name))
    End Sub

    <Fact>
    Public Sub EditUpdatesTheStoredCustomer()
        Dim name = NewName(), renamed = NewName(), editPath As String = Nothing
        Create(name)
        ListedRow(name, editPath)
        Call New Browser().Post(editPath, $"Name={renamed}&Email=new@example.com&CreditLimit=1000&MarketingOptIn=false&AnniversaryDate=2000-01-01")
        Assert.Null(ListedRow(name))
        Assert.Equal($"{renamed} new@example.com 1000 False 01/01/2000 Edit", ListedRow(renamed))
    End Sub

    <Fact>
    Public Sub EditWithAnEmptyNameChangesNothing()
        Dim name = NewName(), editPath As String = Nothing
        Create(name)
        Dim before = ListedRow(name, editPath)
        Assert.Contains("Name is Required", New Browser().Post(editPath, "Name=&Email=new@example.com&CreditLimit=1000&AnniversaryDate=2000-01-01"))
        ' The refused edit must leave the stored row's text exactly as before.
        Assert.Equal(before, ListedRow(name))
    End Sub
End Class
