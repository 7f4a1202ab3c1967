Imports System.Configuration
Imports System.Data.Common
Imports System.Data.Linq

''' <summary>
''' The connection comes from the MelviBex connection string, through the DbProviderFactory that its
''' providerName names, so Web.config alone says which database serves the site.
''' </summary>
Public Class MelviBexDataContext
    Inherits DataContext

    Public Sub New()
        MyBase.New(CreateConnection())
    End Sub

    Public ReadOnly Property Customers As Table(Of Customer)
        Get
            Return GetTable(Of Customer)()
        End Get
    End Property

    Private Shared Function CreateConnection() As DbConnection
        Dim setting = ConfigurationManager.ConnectionStrings("MelviBex")
        Dim connection = DbProviderFactories.GetFactory(setting.ProviderName).CreateConnection()
        connection.ConnectionString = setting.ConnectionString
        Return connection
    End Function
End Class
