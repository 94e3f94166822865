Imports System.Data.SqlClient
''' <summary>
''' Page class whose handlers do nothing: Page_Init only calls an empty InitializeComponent, and
''' Page_Load has no body.
''' </summary>
Public Class FM_viewLog
    Inherits BaseFMPage

    Private designerPlaceholderDeclaration As System.Object
    Public errMsg As String

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        '
        'CODEGEN: This call is required by the ASP.NET Web Form Designer.
        '
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Nothing runs on load, so the page's output comes only from its markup and base class.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '
    End Sub
End Class
