Namespace Global.DalnoZo
	''' <summary>
	''' Adds no members, so it behaves exactly as a RichTextBox.
	''' </summary>
	Public Class ThemedRichTextBox
		Inherits RichTextBox
	End Class
End Namespace
