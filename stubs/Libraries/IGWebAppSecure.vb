' Stand-in for the IGWebAppSecure sign-in framework: signs each request in from HTTP Basic
' authentication against tblSecLogins (there is no password store), fills the session values the
' site reads, and provides the framework's login look-ups and its redirect and target controls.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Web.SessionState

Namespace IGWebAppSecure

    Public Module Main

        Friend Function Query(ByVal sql As String, ParamArray args() As Object) As Object
            Using cnn As New SqlConnection(ConfigurationManager.ConnectionStrings("BizSense").ConnectionString)
                cnn.Open()
                Using cmd As New SqlCommand(sql, cnn)
                    For i As Integer = 0 To args.Length - 1
                        cmd.Parameters.AddWithValue("@p" & i, args(i))
                    Next
                    Return cmd.ExecuteScalar()
                End Using
            End Using
        End Function

        ''' <summary>The signed-in login, 0 when no one is signed in.</summary>
        Public Function GetCurrentLoginID() As Integer
            If HttpContext.Current Is Nothing OrElse HttpContext.Current.Items("LoginID") Is Nothing Then Return 0
            Return CInt(HttpContext.Current.Items("LoginID"))
        End Function

        Public Function GetLoginID(ByVal UserName As String) As Integer
            Dim id As Object = Query("SELECT LoginID FROM tblSecLogins WHERE UserName = @p0", UserName)
            Return If(id Is Nothing OrElse IsDBNull(id), 0, CInt(id))
        End Function

        Public Function GetUsername(ByVal LoginID As Integer) As String
            Dim name As Object = Query("SELECT UserName FROM tblSecLogins WHERE LoginID = @p0", LoginID)
            Return If(name Is Nothing OrElse IsDBNull(name), "", CStr(name))
        End Function

        ''' <summary>Sets the display name of a login; the two further settings are not kept here.</summary>
        Public Function UpdateUser(ByVal LoginID As String, ByVal DisplayName As String, ByVal Setting1 As Object, ByVal Setting2 As Object) As Boolean
            Query("UPDATE tblSecLogins SET DispName = @p0 WHERE LoginID = @p1", If(DisplayName, ""), CInt(LoginID))
            Return True
        End Function

    End Module

    ''' <summary>
    ''' Signs a request in from its HTTP Basic user name, or answers 401 with a challenge.
    ''' Registered in Web.config.
    ''' </summary>
    Public Class SignInModule
        Implements IHttpModule

        Public Sub Init(ByVal app As HttpApplication) Implements IHttpModule.Init
            AddHandler app.AuthenticateRequest, AddressOf OnAuthenticate
            AddHandler app.PostAcquireRequestState, AddressOf OnSessionReady
        End Sub

        Private Sub OnAuthenticate(ByVal sender As Object, ByVal e As EventArgs)
            Dim context As HttpContext = CType(sender, HttpApplication).Context
            Dim userName As String = ""
            Dim header As String = context.Request.Headers("Authorization")
            If header IsNot Nothing AndAlso header.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) Then
                Try
                    Dim pair As String = Text.Encoding.UTF8.GetString(Convert.FromBase64String(header.Substring(6).Trim()))
                    userName = pair.Split(":"c)(0)
                Catch ex As FormatException
                End Try
            End If
            Dim loginID As Integer = If(userName = "", 0, GetLoginID(userName))
            If loginID = 0 Then
                context.Response.StatusCode = 401
                context.Response.AddHeader("WWW-Authenticate", "Basic realm=""File Manager""")
                context.Response.Write("Sign-in required.")
                CType(sender, HttpApplication).CompleteRequest()
                Return
            End If
            context.Items("LoginID") = loginID
            context.Items("UserName") = userName
            context.User = New Security.Principal.GenericPrincipal(New Security.Principal.GenericIdentity(userName, "Basic"), New String() {})
            context.Items("WebPartID") = "iFM"
        End Sub

        Private Sub OnSessionReady(ByVal sender As Object, ByVal e As EventArgs)
            Dim context As HttpContext = CType(sender, HttpApplication).Context
            If context.Session Is Nothing OrElse context.Items("LoginID") Is Nothing Then Return
            context.Session("SkinPath") = ConfigurationManager.AppSettings("SkinPath")
            context.Session("RecipientString") = RecipientString(CInt(context.Items("LoginID")), CStr(context.Items("UserName")))
        End Sub

        ''' <summary>
        ''' SQL condition on the column Target matching the {Name} tokens of the user and of the
        ''' user's groups, e.g. (Target LIKE N'%{jdoe}%' OR Target LIKE N'%{Staff}%'). Targets join
        ''' tokens with ";" (the last one may have none), so the pattern does not include it.
        ''' </summary>
        Private Shared Function RecipientString(ByVal loginID As Integer, ByVal userName As String) As String
            Dim names As New List(Of String) From {userName}
            Using cnn As New SqlConnection(ConfigurationManager.ConnectionStrings("BizSense").ConnectionString)
                cnn.Open()
                Using cmd As New SqlCommand("SELECT G.SecGroupName FROM tblSecGroups G INNER JOIN tblSecGroupPersons P ON P.SecGroupID = G.SecGroupID WHERE P.LoginID = @p0", cnn)
                    cmd.Parameters.AddWithValue("@p0", loginID)
                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        While reader.Read()
                            names.Add(reader.GetString(0))
                        End While
                    End Using
                End Using
            End Using
            Return "(" & String.Join(" OR ", names.Select(Function(n) "Target LIKE N'%{" & n.Replace("'", "''").Replace("[", "[[]") & "}%'")) & ")"
        End Function

        Public Sub Dispose() Implements IHttpModule.Dispose
        End Sub
    End Class

    ''' <summary>A button that takes the browser to its URL when clicked.</summary>
    Public Class RedirectButton
        Inherits Button

        Public Property URL As String
            Get
                Return CStr(ViewState("URL"))
            End Get
            Set(value As String)
                ViewState("URL") = value
            End Set
        End Property

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            OnClientClick = "window.location.href='" & HttpUtility.JavaScriptStringEncode(URL) & "'; return false;"
        End Sub

        ''' <summary>A click that posts back (no script) is sent on to the URL by the server.</summary>
        Protected Overrides Sub OnClick(e As EventArgs)
            MyBase.OnClick(e)
            If Not String.IsNullOrEmpty(URL) Then Page.Response.Redirect(URL)
        End Sub
    End Class

    ''' <summary>A link that takes the browser to its URL.</summary>
    Public Class RedirectLinkButton
        Inherits HyperLink

        Public Property URL As String
            Get
                Return NavigateUrl
            End Get
            Set(value As String)
                NavigateUrl = value
            End Set
        End Property
    End Class

    ''' <summary>A text box holding a list of {Name}; targets.</summary>
    Public Class TargetPickerTextBox
        Inherits TextBox

        ''' <summary>Adds the {Name}; tokens of the given list that this box lacks.</summary>
        Public Sub AppendTarget(ByVal Targets As String)
            Dim current As String = Text.Trim()
            If current <> "" AndAlso Not current.EndsWith(";") Then current &= ";"
            For Each token As String In (If(Targets, "")).Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim t As String = token.Trim()
                If t <> "" AndAlso (";" & current).IndexOf(";" & t & ";", StringComparison.OrdinalIgnoreCase) < 0 Then current &= t & ";"
            Next
            Text = current
        End Sub
    End Class

End Namespace
