' Stand-in for the Telerik.Web.UI controls that the popup uses; no registry serves Telerik.
' The script and AJAX controls are plain controls; RadComboBox is a working drop-down.

Public Class RadCodeBlock
    Inherits Control
End Class

Public Class RadScriptManager
    Inherits Control
End Class

Public Class RadAjaxManager
    Inherits Control
End Class

Public Class RadAjaxPanel
    Inherits Panel
End Class

Public Class RadComboBoxItem
    Public Property Text As String
    Public Property Value As String
    Public Property Selected As Boolean

    Public Sub New()
    End Sub

    Public Sub New(text As String, value As String)
        Me.Text = text
        Me.Value = value
    End Sub
End Class

' The items live in the drop-down's own list, so they are kept across the postback.
Public Class RadComboBoxItemCollection
    Private ReadOnly Items As ListItemCollection

    Public Sub New(items As ListItemCollection)
        Me.Items = items
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property

    Public Sub Add(item As RadComboBoxItem)
        Insert(Items.Count, item)
    End Sub

    Public Sub Insert(index As Integer, item As RadComboBoxItem)
        Items.Insert(index, New ListItem(item.Text, item.Value) With {.Selected = item.Selected})
    End Sub
End Class

' Items is shadowed, so the markup's parser must not look for it as the default property.
<ParseChildren(False)>
Public Class RadComboBox
    Inherits DropDownList

    Public Shadows ReadOnly Property Items As RadComboBoxItemCollection
        Get
            Return New RadComboBoxItemCollection(MyBase.Items)
        End Get
    End Property
End Class
