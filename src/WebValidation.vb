' Adds a date-window validation attribute and an MVC adapter that passes the same limits to the
' browser. WithinDaysAttribute performs the check on the server. WithinDaysValidator copies the
' attribute's message and offsets into a client rule named withindays, which client script has to
' implement for the check to run in the browser.
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc

Public Class WithinDaysAttribute
    Inherits System.ComponentModel.DataAnnotations.ValidationAttribute

    Public Property PriorDays As Integer
    Public Property SubsequentDays As Integer

    ''' <summary>
    ''' Both offsets are added to Date.Now, so a negative PriorDays reaches into the past. With
    ''' PriorDays -7 and SubsequentDays 7, dates from a week ago to a week ahead pass, measured from
    ''' the current time of day. Nothing or an unparsable value fails.
    ''' </summary>
    Public Overrides Function IsValid(value As Object) As Boolean
        Dim ParmDate As Date
        If IsNothing(value) Then Return False
        If Not Date.TryParse(value.ToString(), ParmDate) Then Return False
        Return (ParmDate >= Date.Now.AddDays(PriorDays)) And (ParmDate <= Date.Now.AddDays(SubsequentDays))
    End Function
End Class

' This custom model validator extends DataAnnotationsModelValidator and 
' is used to implement client-side validation for the WithinDays
' data annotation attribute class defined above.
Public Class WithinDaysValidator
    Inherits DataAnnotationsModelValidator(Of WithinDaysAttribute)

    Private _priorDays As Integer
    Private _subsequentDays As Integer
    Private _message As String

    Public Sub New(metadata As ModelMetadata, context As ControllerContext, attribute As WithinDaysAttribute)
        MyBase.New(metadata, context, attribute)
        _message = attribute.ErrorMessage
        _priorDays = attribute.PriorDays
        _subsequentDays = attribute.SubsequentDays

    End Sub

    Public Overrides Function GetClientValidationRules() As System.Collections.Generic.IEnumerable(Of System.Web.Mvc.ModelClientValidationRule)
        Dim rule As ModelClientValidationRule = New ModelClientValidationRule()
        rule.ErrorMessage = _message
        rule.ValidationType = "withindays"
        rule.ValidationParameters.Add("prior", _priorDays)
        rule.ValidationParameters.Add("subsequent", _subsequentDays)

        ' The keys "prior" and "subsequent" are the names the client script reads to get the
        ' window.
        Return {rule}
    End Function
End Class
