''' <summary>
''' The captcha of the login page. LoginForm creates one and uses none of its members.
''' </summary>
Public Class CaptchaClass
End Class
