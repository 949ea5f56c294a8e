' Stand-in for Telerik.Web.UI (Telerik UI for ASP.NET AJAX, commercial and not served): the
' RadComboBox members the 2023bis page calls. A plain select that keeps its items and selection
' across postbacks and posts back on change when AutoPostBack is set.
Namespace Telerik.Web.UI

    Public Class RadComboBoxItem
        Public Property Text As String = ""
        Public Property Value As String = ""

        Public Sub New()
        End Sub

        Public Sub New(text As String, value As String)
            Me.Text = text
            Me.Value = value
        End Sub
    End Class

    ''' <summary>
    ''' The event args carry no data in this stub, while Telerik's
    ''' RadComboBoxSelectedIndexChangedEventArgs gives the new and old Text and Value.
    ''' </summary>
    Public Class RadComboBoxSelectedIndexChangedEventArgs
        Inherits EventArgs
    End Class

    Public Class RadComboBox
        Inherits WebControl
        Implements IPostBackDataHandler

        Public ReadOnly Property Items As New List(Of RadComboBoxItem)
        Public Property AutoPostBack As Boolean
        Public Property SelectedIndex As Integer

        Public Event SelectedIndexChanged(sender As Object, e As RadComboBoxSelectedIndexChangedEventArgs)

        Public Sub New()
            ' The control renders as a plain select element here, while Telerik renders its own
            ' markup built around a text input and a drop-down list.
            MyBase.New(HtmlTextWriterTag.Select)
        End Sub

        Public ReadOnly Property SelectedItem As RadComboBoxItem
            Get
                If SelectedIndex < 0 OrElse SelectedIndex >= Items.Count Then Return Nothing
                Return Items(SelectedIndex)
            End Get
        End Property

        Protected Overrides Function SaveViewState() As Object
            Return New Pair(SelectedIndex, Items.Select(Function(i) New Pair(i.Text, i.Value)).ToArray)
        End Function

        Protected Overrides Sub LoadViewState(state As Object)
            Dim saved As Pair = CType(state, Pair)
            SelectedIndex = CInt(saved.First)
            Items.Clear()
            Items.AddRange(CType(saved.Second, Pair()).Select(Function(p) New RadComboBoxItem(CStr(p.First), CStr(p.Second))))
        End Sub

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
            If AutoPostBack Then writer.AddAttribute("onchange", Page.ClientScript.GetPostBackEventReference(Me, ""))
            MyBase.AddAttributesToRender(writer)
        End Sub

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            For i As Integer = 0 To Items.Count - 1
                writer.Write("<option value=""{0}""{1}>{2}</option>", HttpUtility.HtmlAttributeEncode(Items(i).Value), If(i = SelectedIndex, " selected=""selected""", ""), HttpUtility.HtmlEncode(Items(i).Text))
            Next
        End Sub

        Public Function LoadPostData(postDataKey As String, postCollection As Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim index As Integer = Items.FindIndex(Function(i) i.Value = postCollection(postDataKey))
            If index < 0 OrElse index = SelectedIndex Then Return False
            SelectedIndex = index
            Return True
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
            RaiseEvent SelectedIndexChanged(Me, New RadComboBoxSelectedIndexChangedEventArgs)
        End Sub
    End Class

End Namespace
