''' <summary>
''' Wraps a checked list with a title label and select-all and clear-all buttons, and exchanges
''' selections as string arrays in which a lone "*" means every item. InitCheckListBox loads and
''' checks the list from such an array, and GetSelection returns one in the same form. Button clicks
''' and selected-index changes raise Activated with no arguments.
''' </summary>
Public Class SelectBox

	Private _title As String

	Public Property Title() As String
		Get
			Return _title
		End Get
		Set(ByVal Value As String)
			_title = Value
			_label.Text = _title
		End Set
	End Property

	Public Sub InitCheckListBox(ByVal items As String(), ByVal selectedItems As String())
		_list.Items.Clear()
		_list.Items.AddRange(items)
		If items.Length = 0 Then
			' With no items, the list's whole parent container is disabled.
			_list.Parent.Enabled = False
		Else
			_list.Parent.Enabled = True
			If Not selectedItems Is Nothing Then
				' When selectedItems is not Nothing, it must hold at least one element, since only
				' element 0 is tested for "*".
				If selectedItems(0) = "*" Then
					CheckedListBoxSelectAll(_list)
				Else
					For Each s As String In selectedItems
						' Names without an exact match are skipped; {"A","Z"} over items {"A","B"}
						' checks only A.
						Dim index As Integer = _list.FindStringExact(s)
						If index >= 0 Then
							_list.SetItemChecked(index, True)
						End If
					Next
				End If
			End If
		End If
	End Sub

	Public Function GetSelection() As String()
		If _list.CheckedItems.Count = 0 Then
			' Nothing, not an empty array, signals an empty selection.
			Return Nothing
		Else
			Dim selection As String()
			' A full selection collapses to {"*"}: 3 of 3 checked gives {"*"}, 2 of 3 gives those
			' two names.
			If _list.CheckedItems.Count = _list.Items.Count Then
				ReDim selection(0)
				selection(0) = "*"
			Else
				ReDim selection(_list.CheckedItems.Count - 1)

				For i As Integer = 0 To _list.CheckedItems.Count - 1
					selection(i) = CType(_list.CheckedItems(i), String)
				Next
			End If
			Return selection
		End If
	End Function

	Private Sub CheckedListBoxSelectAll(ByVal listBox As CheckedListBox)
		For i As Integer = 0 To listBox.Items.Count - 1
			listBox.SetItemChecked(i, True)
		Next
	End Sub

	Private Sub CheckedListBoxClearAll(ByVal listBox As CheckedListBox)
		For i As Integer = 0 To listBox.Items.Count - 1
			listBox.SetItemChecked(i, False)
		Next
	End Sub

	Public Delegate Sub SimpleEvent()

	Public Event Activated As SimpleEvent

	Private Sub _selectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _selectAll.Click
		CheckedListBoxSelectAll(_list)
		InvokeActivated()
	End Sub

	Private Sub _clearAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _clearAll.Click
		CheckedListBoxClearAll(_list)
		InvokeActivated()
	End Sub

	Private Sub _list_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _list.SelectedIndexChanged
		InvokeActivated()
	End Sub

	Private Sub InvokeActivated()
		RaiseEvent Activated()
	End Sub
End Class
