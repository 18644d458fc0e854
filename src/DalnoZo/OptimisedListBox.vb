Namespace Global.DalnoZo
	''' <summary>
	''' A ListBox that draws each owner-drawn item's background and focus, and leaves the rest to
	''' OnDrawItemForeground.
	''' </summary>
	Public Class OptimisedListBox
		Inherits ListBox
		Protected Overrides Sub OnDrawItem(ByVal e As DrawItemEventArgs)
			' An empty list still paints one item, with Index -1.
			If e.Index >= 0 AndAlso e.Index < Me.Items.Count Then
				e.DrawBackground()
				Me.OnDrawItemForeground(e)
				e.DrawFocusRectangle()
			End If
			MyBase.OnDrawItem(e)
		End Sub
		Public Overridable Sub OnDrawItemForeground(ByVal e As DrawItemEventArgs)
		End Sub
	End Class
End Namespace
