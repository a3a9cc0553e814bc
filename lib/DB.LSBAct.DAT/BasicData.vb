Namespace DB.LSBAct.DAT

    ''' <summary>Sign-in checks of the pages.</summary>
    Public Class BasicData

        ''' <summary>The portal's sign-in, where a visitor without a user in the Session is sent.</summary>
        Private Const LoginUrl As String = "~/Portal/Login.ashx"

        ''' <summary>Sends a visitor without a signed-in user to the sign-in and ends the page.</summary>
        Public Shared Sub CheckSession(ByVal parPage As Page, ByVal parUserName As Object, Optional ByVal parLevel As UserLevelEnum = UserLevelEnum.AppUser)
            If parUserName & "" = "" Then HttpContext.Current.Response.Redirect(LoginUrl, True)
        End Sub

    End Class

End Namespace
