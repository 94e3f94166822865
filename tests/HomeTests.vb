Imports System.Net
Imports Xunit

Public Class HomeTests

    <Fact>
    Public Sub HomePageOpensForASignedInUser()
        ' A login name makes the request arrive as that signed-in user; the body checks look for
        ' the main container and a link to the folder view, so a 200 error page would still fail.
        Dim page As WebPage = New Browser("jdoe").Get("FMHome.aspx")
        Assert.Equal(HttpStatusCode.OK, page.Status)
        Assert.Contains("id=""divMain""", page.Body)
        Assert.Contains("FM_viewFolder.aspx", page.Body)
    End Sub

    <Fact>
    Public Sub RequestWithoutSignInGetsTheChallenge()
        ' Both a request with no user and one from a login name with no account must get 401
        ' instead of the page.
        Dim page As WebPage = New Browser(Nothing).Get("FMHome.aspx")
        Assert.Equal(HttpStatusCode.Unauthorized, page.Status)
        Dim unknown As WebPage = New Browser("nobody").Get("FMHome.aspx")
        Assert.Equal(HttpStatusCode.Unauthorized, unknown.Status)
    End Sub

End Class
