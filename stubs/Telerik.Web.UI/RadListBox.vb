' Stand-in for Telerik UI for ASP.NET AJAX's RadListBox: a multi-select list whose items stay in view state,
' the items that the browser posts coming back selected.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized

Public Class RadListBox
    Inherits WebControl
    Implements IPostBackDataHandler

    Public ReadOnly Property Items As New RadListBoxItemCollection

    Public ReadOnly Property SelectedItem As RadListBoxItem
        Get
            Return Items.FirstOrDefault(Function(i) i.Selected)
        End Get
    End Property

    Public Sub SortItems()
        Dim sorted = Items.OrderBy(Function(i) i.Text, StringComparer.CurrentCulture).ToList()
        Items.Clear()
        sorted.ForEach(AddressOf Items.Add)
    End Sub

    Public Sub ClearSelection()
        For Each item In Items
            item.Selected = False
        Next
    End Sub

    Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
        Get
            ' Renders a native multi-select, whereas Telerik's RadListBox renders a div holding a
            ' ul of li items.
            Return HtmlTextWriterTag.Select
        End Get
    End Property

    Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
        writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
        writer.AddAttribute(HtmlTextWriterAttribute.Multiple, "multiple")
        writer.AddAttribute(HtmlTextWriterAttribute.Size, "10")
        MyBase.AddAttributesToRender(writer)
    End Sub

    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        For index = 0 To Items.Count - 1
            ' Each option's value is its index, not the item's Value, and ImageUrl is never
            ' rendered, whereas Telerik shows an item's image.
            writer.AddAttribute(HtmlTextWriterAttribute.Value, index.ToString())
            writer.AddAttribute(HtmlTextWriterAttribute.Title, Items(index).ToolTip)
            If Items(index).Selected Then writer.AddAttribute(HtmlTextWriterAttribute.Selected, "selected")
            writer.RenderBeginTag(HtmlTextWriterTag.Option)
            writer.WriteEncodedText(Items(index).Text)
            writer.RenderEndTag()
        Next
    End Sub

    Protected Overrides Function SaveViewState() As Object
        Return New Pair(MyBase.SaveViewState(), Items.Select(Function(i) CObj(i.Fields())).ToArray())
    End Function

    Protected Overrides Sub LoadViewState(savedState As Object)
        Dim state = CType(savedState, Pair)
        MyBase.LoadViewState(state.First)
        Items.Clear()
        For Each fields As String() In CType(state.Second, Object())
            Items.Add(New RadListBoxItem(fields))
        Next
    End Sub

    Public Function LoadPostData(postDataKey As String, postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
        ' Only marks the posted indices selected and never clears the rest, whereas Telerik's list
        ' takes the whole selection the browser sends.
        For Each index In postCollection.GetValues(postDataKey)
            Items(CInt(index)).Selected = True
        Next
        Return False
    End Function

    Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
    End Sub
End Class

' The items of a RadListBox: an item added here leaves the list box that held it.
Public Class RadListBoxItemCollection
    Inherits Collection(Of RadListBoxItem)

    Protected Overrides Sub InsertItem(index As Integer, item As RadListBoxItem)
        If item.Owner IsNot Nothing Then item.Owner.Remove(item)
        item.Owner = Me
        MyBase.InsertItem(Math.Min(index, Count), item)
    End Sub

    Protected Overrides Sub RemoveItem(index As Integer)
        Me(index).Owner = Nothing
        MyBase.RemoveItem(index)
    End Sub

    Protected Overrides Sub ClearItems()
        For Each listItem As RadListBoxItem In Me
            listItem.Owner = Nothing
        Next
        MyBase.ClearItems()
    End Sub
End Class

Public Class RadListBoxItem
    Friend Owner As RadListBoxItemCollection

    Public Property Text As String
    Public Property Value As String
    Public Property ImageUrl As String = ""
    Public Property ToolTip As String = ""
    Public Property Selected As Boolean
    Public ReadOnly Property Attributes As New AttributeCollection(New StateBag(True))

    Public Sub New(text As String, Optional value As String = "")
        Me.Text = text
        Me.Value = value
    End Sub

    ' Text, Value, ImageUrl, ToolTip, then each attribute's key and value: the item as view state keeps it.
    Friend Sub New(fields As String())
        Me.New(fields(0), fields(1))
        ImageUrl = fields(2)
        ToolTip = fields(3)
        For index = 4 To fields.Length - 1 Step 2
            Attributes.Add(fields(index), fields(index + 1))
        Next
    End Sub

    Friend Function Fields() As String()
        Dim list As New List(Of String) From {Text, Value, ImageUrl, ToolTip}
        For Each key As String In Attributes.Keys
            list.AddRange({key, Attributes(key)})
        Next
        Return list.ToArray()
    End Function
End Class
