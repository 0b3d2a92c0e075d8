' The example's Report Manager and Report Server: the subscription page shows the delivery
' extension's control, Save validates and keeps the subscription, Deliver fires it once.
Imports Microsoft.ReportingServices.Interfaces
Imports Sample.SPSLibraryDelivery

Public Class SubscriptionPage
    Inherits System.Web.UI.Page

    ' The subscription last saved without errors, kept for the life of the application.
    Private Shared s_subscription As Setting()

    Protected SubscriptionHolder As PlaceHolder
    Protected WithEvents SaveButton As Button
    Protected WithEvents DeliverButton As Button
    Protected Result As Label

    Private ReadOnly _provider As New SPSLibraryDeliveryProvider
    Private ReadOnly _control As New SPSLibraryDeliveryUIProvider

    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        _provider.SetConfiguration(Configuration.ConfigurationManager.AppSettings("DeliveryConfiguration"))
        If s_subscription IsNot Nothing Then _control.UserData = s_subscription
        SubscriptionHolder.Controls.Add(_control)
    End Sub

    Private Sub SaveButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SaveButton.Click
        Dim settings As Setting() = _provider.ValidateUserData(_control.UserData)
        Dim errors As String() = (From s In settings Where s.Error IsNot Nothing Select s.Error).ToArray()
        If errors.Length = 0 Then s_subscription = settings
        Result.Text = HttpUtility.HtmlEncode(If(errors.Length = 0, "Subscription saved.", String.Join(" ", errors)))
    End Sub

    Private Sub DeliverButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DeliverButton.Click
        Dim report As New Report(Server.MapPath(Configuration.ConfigurationManager.AppSettings("ReportFile")))
        Dim notification As New Notification With {.UserData = s_subscription, .Report = report}
        _provider.Deliver(notification)
        Result.Text = HttpUtility.HtmlEncode(notification.SavedStatus)
    End Sub
End Class
