' Maps the dbo.Customer table to a LINQ to SQL entity and takes its validation rules from a
' separate metadata class. Each column property stores into the private field named as its Storage
' in the Column attribute. A setter acts only when the value actually changes: it raises
' PropertyChanging before the write and PropertyChanged after it, which lets the data context
' track edits. CustomerMetaData holds the DataAnnotations rules, which MetadataType matches to
' Customer's properties by name.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Linq.Mapping

<MetadataType(GetType(CustomerMetaData))> _
<Table([Name] := "dbo.Customer")> _
Public Class Customer

    Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' One shared instance with an empty property name serves every PropertyChanging event, so
    ''' listeners are not told which property is about to change.
    ''' </summary>
    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)

    Private _CustomerId As Integer

    Private _Name As String

    Private _Email As String

    ''' <summary>
    ''' The nullable fields mirror columns declared without NOT NULL, and Nothing stands for a
    ''' database NULL.
    ''' </summary>
    Private _CreditLimit As Integer?

    Private _MarketingOptIn As Boolean?

    Private _AnniversaryDate As Date?

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The database assigns the identity on insert, and AutoSync copies it back into _CustomerId
    ''' afterward. A new Customer therefore reads 0 until it is submitted.
    ''' </summary>
    <Column(Storage:="_CustomerId", AutoSync:=AutoSync.OnInsert, DbType:="Int NOT NULL IDENTITY", IsPrimaryKey:=true, IsDbGenerated:=true)> _
    Public Property CustomerId() As Integer
        Get
            Return Me._CustomerId
        End Get
        Set(ByVal value As Integer)
            ' Equal values skip both events, so assigning the same id does not mark the entity as
            ' changed.
            If ((Me._CustomerId = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._CustomerId = value
                Me.SendPropertyChanged("CustomerId")
            End If

        End Set
    End Property

    <Column(Storage:="_Name", DbType:="NVarChar(50)")> _
    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set(ByVal value As String)
            ' String.Equals accepts Nothing on either side, so assigning Nothing over Nothing does
            ' nothing.
            If (String.Equals(Me._Name, value) = false) Then
                Me.SendPropertyChanging
                Me._Name = value
                Me.SendPropertyChanged("Name")
            End If

        End Set
    End Property

    <Column(Storage:="_Email", DbType:="NVarChar(50)")> _
    Public Property Email() As String
        Get
            Return Me._Email
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._Email, value) = false) Then
                Me.SendPropertyChanging
                Me._Email = value
                Me.SendPropertyChanged("Email")
            End If

        End Set
    End Property

    <Column(Storage:="_CreditLimit", DbType:="Int")> _
    Public Property CreditLimit() As Integer?
        Get
            Return Me._CreditLimit
        End Get
        Set(ByVal value As Integer?)
            ' Nullable Equals treats Nothing as equal to Nothing and unequal to any value.
            ' Changing 500 to Nothing therefore raises both events.
            If (Me._CreditLimit.Equals(value) = false) Then
                Me.SendPropertyChanging
                Me._CreditLimit = value
                Me.SendPropertyChanged("CreditLimit")
            End If

        End Set
    End Property

    <Column(Storage:="_MarketingOptIn", DbType:="Bit")> _
    Public Property MarketingOptIn() As Boolean?
        Get
            Return Me._MarketingOptIn
        End Get
        Set(ByVal value As Boolean?)
            If (Me._MarketingOptIn.Equals(value) = false) Then
                Me.SendPropertyChanging
                Me._MarketingOptIn = value
                Me.SendPropertyChanged("MarketingOptIn")
            End If

        End Set
    End Property

    <Column(Storage:="_AnniversaryDate", DbType:="Date")> _
    Public Property AnniversaryDate() As Date?
        Get
            Return Me._AnniversaryDate
        End Get
        Set(ByVal value As Date?)
            If (Me._AnniversaryDate.Equals(value) = false) Then
                Me.SendPropertyChanging
                Me._AnniversaryDate = value
                Me.SendPropertyChanged("AnniversaryDate")
            End If

        End Set
    End Property

    Public Event PropertyChanging As PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Checking the event's backing field skips the raise when no handler is attached. Overridable
    ''' lets a subclass add its own behavior.
    ''' </summary>
    Protected Overridable Sub SendPropertyChanging
        If ((Me.PropertyChangingEvent Is Nothing)  _
                    = false) Then
            RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
        End If

    End Sub

    Protected Overridable Sub SendPropertyChanged(ByVal propertyName As [String])
        If ((Me.PropertyChangedEvent Is Nothing)  _
                    = false) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If

    End Sub
End Class

''' <summary>
''' These properties declare no type and hold no data. Only their names and attributes matter,
''' because MetadataType applies the attributes to Customer's properties with the same names.
''' </summary>
Public Class CustomerMetaData
    <ScaffoldColumn(False)> _
    Public Property CustomerId

    ''' <summary>
    ''' This is tighter than the NVarChar(50) column, so a 30-character name fails validation even
    ''' though the column could store it. The pattern allows letters, hyphen, period, apostrophe and
    ''' space: "Mary-Ann O'Neil" passes and "Bob2" fails.
    ''' </summary>
    <StringLength(25)> _
    <RegularExpression("^[A-Za-z\-\.\' ]+$", ErrorMessage:="Only letters, hyphen, apostrophe and period are allowed")> _
    <Required(ErrorMessage:="Name is Required")>
    Public Property Name

    <StringLength(50, ErrorMessage:="Email Must Be No Longer than 50 Characters")> _
    Public Property Email

    ''' <summary>
    ''' Both ends are inclusive, so 100 and 1000 pass and 99 fails. There is no Required here, and
    ''' an empty CreditLimit is not checked by Range.
    ''' </summary>
    <Range(100, 1000)> _
    Public Property CreditLimit

    <DisplayName("Anniversary Date")> _
    <DisplayFormat(DataFormatString:="{0:d}", ApplyFormatInEditMode:=True)> _
    <Range(GetType(Date), "01/01/2000", "12/31/2010")> _
    <Required()> _
    Public Property AnniversaryDate

End Class
