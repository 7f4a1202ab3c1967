''' <summary>
''' Lists, creates and edits Customer rows through one data context per controller instance, which
''' Dispose releases. Changes are saved only when validation passes. CustomerId is excluded from
''' binding in both Create and Edit, so the key never comes from the form.
''' </summary>
Public Class CustomerController
    Inherits Controller

    Private ReadOnly db As New MelviBexDataContext()

    Public Function Index() As ActionResult
        Return View(db.Customers.ToList())
    End Function

    Public Function Create() As ActionResult
        Return View()
    End Function

    <HttpPost()>
    Public Function Create(<Bind(Exclude:="CustomerId")> customer As Customer) As ActionResult
        If Not ModelState.IsValid Then Return View(customer)
        db.Customers.InsertOnSubmit(customer)
        db.SubmitChanges()
        Return RedirectToAction("Index")
    End Function

    Public Function Edit(id As Integer) As ActionResult
        ' Single throws when no customer has this id, so an unknown id errors rather than showing
        ' an empty form.
        Return View(db.Customers.Single(Function(c) c.CustomerId = id))
    End Function

    <HttpPost()>
    Public Function Edit(id As Integer, form As FormCollection) As ActionResult
        Dim customer = db.Customers.Single(Function(c) c.CustomerId = id)
        If Not TryUpdateModel(customer, Nothing, Nothing, {"CustomerId"}) Then Return View(customer)
        db.SubmitChanges()
        Return RedirectToAction("Index")
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then db.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
