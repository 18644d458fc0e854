Namespace Global.DalnoZo
	''' <summary>
	''' Measures the time since Start.
	''' </summary>
	Public Class TimePeriod
		Public Stopwatch As New Stopwatch
		Public Sub Start()
			Me.Stopwatch.Restart()
		End Sub
		''' <summary>
		''' Seconds since Start. With Restart, a new period starts from now.
		''' </summary>
		Public Function GetDuration(ByVal Restart As Boolean) As Double
			Dim Duration As Double = Me.Stopwatch.Elapsed.TotalSeconds
			If Restart Then
				Me.Stopwatch.Restart()
			End If
			Return Duration
		End Function
	End Class
End Namespace
