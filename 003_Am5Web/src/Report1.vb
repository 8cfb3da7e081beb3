' Telerik report whose constructor sets itself up through InitializeComponent.
Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing


Partial Public Class Report1
    Inherits Telerik.Reporting.Report
    Public Sub New()
        Me.InitializeComponent()
    End Sub
End Class
