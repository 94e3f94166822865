' Stand-in for the Telerik.Web.UI controls the site names: the upload control and its managers,
' and the combo box, text box and date picker that modData's form helpers know of.
Namespace Telerik.Web.UI

    ''' <summary>A posted file, as RadUpload hands it on.</summary>
    Public Class UploadedFile
        Private ReadOnly _file As HttpPostedFile
        Friend Sub New(ByVal file As HttpPostedFile)
            _file = file
        End Sub
        Public ReadOnly Property FileName As String
            Get
                Return _file.FileName
            End Get
        End Property
        Public ReadOnly Property ContentLength As Integer
            Get
                Return _file.ContentLength
            End Get
        End Property
        Public Sub SaveAs(ByVal fileName As String)
            _file.SaveAs(fileName)
        End Sub
    End Class

    ''' <summary>Renders a file input; the files posted under its name are its UploadedFiles.</summary>
    Public Class RadUpload
        Inherits WebControl

        Public ReadOnly Property UploadedFiles As List(Of UploadedFile)
            Get
                Dim files As New List(Of UploadedFile)
                Dim posted As HttpFileCollection = HttpContext.Current.Request.Files
                For i As Integer = 0 To posted.Count - 1
                    If posted.AllKeys(i) = UniqueID Then files.Add(New UploadedFile(posted(i)))
                Next
                Return files
            End Get
        End Property

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            If Page.Form IsNot Nothing Then Page.Form.Enctype = "multipart/form-data"
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "file")
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID)
            writer.RenderBeginTag(HtmlTextWriterTag.Input)
            writer.RenderEndTag()
        End Sub
    End Class

    ''' <summary>The upload's progress area: renders nothing here.</summary>
    Public Class RadProgressArea
        Inherits Control
    End Class

    ''' <summary>The upload's progress manager: renders nothing here.</summary>
    Public Class RadProgressManager
        Inherits Control
    End Class

    ''' <summary>The script manager: renders nothing here.</summary>
    Public Class RadScriptManager
        Inherits Control
    End Class

    ''' <summary>The style sheet manager: renders nothing here.</summary>
    Public Class RadStyleSheetManager
        Inherits Control
    End Class

    Public Class RadComboBoxItem
        Public Text As String
        Public Value As String
        Public Sub New(ByVal text As String, Optional ByVal value As String = Nothing)
            Me.Text = text
            Me.Value = If(value, text)
        End Sub
    End Class

    Public Class RadComboBox
        Inherits WebControl
        Public ReadOnly Items As New List(Of RadComboBoxItem)
        Public DataValueField As String
        Public DataTextField As String
        Public SelectedIndex As Integer = -1

        Public ReadOnly Property SelectedValue As String
            Get
                Return If(SelectedIndex >= 0 AndAlso SelectedIndex < Items.Count, Items(SelectedIndex).Value, "")
            End Get
        End Property

        Public Function FindItemIndexByValue(ByVal value As String) As Integer
            Return Items.FindIndex(Function(i) i.Value = value)
        End Function

        Public Function FindItemIndexByText(ByVal text As String) As Integer
            Return Items.FindIndex(Function(i) i.Text = text)
        End Function
    End Class

    Public Class RadTextBox
        Inherits TextBox
    End Class

    Public Class RadDatePicker
        Inherits WebControl
        Public DbSelectedDate As Object
    End Class

End Namespace
