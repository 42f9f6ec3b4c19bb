' Stand-in for Telerik UI for ASP.NET AJAX's RadComboBox: a drop-down list whose items stay in view state.
Public Class RadComboBox
    Inherits WebControl

    Public ReadOnly Property Items As New List(Of RadComboBoxItem)

    Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
        Get
            ' Renders a native select, whereas Telerik's RadComboBox renders its own input and
            ' drop-down markup. This stub also reads no posted selection back.
            Return HtmlTextWriterTag.Select
        End Get
    End Property

    Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
        writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
        MyBase.AddAttributesToRender(writer)
    End Sub

    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        For Each item In Items
            writer.AddAttribute(HtmlTextWriterAttribute.Value, item.Value)
            writer.RenderBeginTag(HtmlTextWriterTag.Option)
            writer.WriteEncodedText(item.Text)
            writer.RenderEndTag()
        Next
    End Sub

    Protected Overrides Function SaveViewState() As Object
        Return New Pair(MyBase.SaveViewState(), Items.Select(Function(i) CObj(New String() {i.Text, i.Value})).ToArray())
    End Function

    Protected Overrides Sub LoadViewState(savedState As Object)
        Dim state = CType(savedState, Pair)
        MyBase.LoadViewState(state.First)
        Items.Clear()
        For Each fields As String() In CType(state.Second, Object())
            Items.Add(New RadComboBoxItem With {.Text = fields(0), .Value = fields(1)})
        Next
    End Sub
End Class

Public Class RadComboBoxItem
    Public Property Text As String = ""
    Public Property Value As String = ""
End Class
