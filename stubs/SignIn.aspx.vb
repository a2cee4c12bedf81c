' Stand-in for the hospital system's sign-in, which is not part of this program:
' it puts the UserCode and HoCode that it is sent into the session, as the real sign-in does.
Public Class Stubs_SignIn
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        Session("UserCode") = Request("UserCode")
        Session("HoCode") = Request("HoCode")
    End Sub
End Class
