' ASP.NET page code-behind whose load handler currently does no work.
Imports System.Web.UI

Partial Public Class AlertController
    Inherits Page

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub

End Class
