Imports Microsoft.Web.Services3.Security.Tokens

''' <summary>
''' Username token of the signing user, made from the user name and password.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class ActiveUserToken
    Inherits UsernameToken

    Public Sub New(ByVal username As String, ByVal password As String)
        MyBase.New(username, password)
    End Sub
End Class
