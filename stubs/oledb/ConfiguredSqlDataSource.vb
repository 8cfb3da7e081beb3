' Stands in for the provider lookup of ASP.NET's SqlDataSource: Mono's DbProviderFactories keeps System.Data's
' own OleDb factory (not implemented) whatever the configuration registers under System.Data.OleDb, so
' web.config maps every asp:SqlDataSource to this one, which takes the factory that the configuration's
' DbProviderFactories names for ProviderName.
Imports System.Configuration
Imports System.Data.Common

Public Class ConfiguredSqlDataSource
    Inherits System.Web.UI.WebControls.SqlDataSource

    Protected Overrides Function GetDbProviderFactory() As DbProviderFactory
        Dim config As DataSet = TryCast(ConfigurationManager.GetSection("system.data"), DataSet)
        If config IsNot Nothing Then
            For Each row As DataRow In config.Tables("DbProviderFactories").Rows
                If CStr(row("InvariantName")) = ProviderName Then Return DbProviderFactories.GetFactory(row)
            Next
        End If
        Return MyBase.GetDbProviderFactory()
    End Function
End Class
