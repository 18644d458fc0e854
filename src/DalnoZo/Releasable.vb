Namespace Global.DalnoZo
	''' <summary>
	''' Counts references to a disposable value. New holds the first; the value is disposed when
	''' the last is released.
	''' </summary>
	Public Class Releasable(Of T As IDisposable)
		Public Value As T
		Public ReferenceCount As Integer = 1
		Public Sub New(ByVal Value As T)
			Me.Value = Value
		End Sub
		Public Sub AddReference()
			Threading.Interlocked.Increment(Me.ReferenceCount)
		End Sub
		Public Sub Release()
			If Threading.Interlocked.Decrement(Me.ReferenceCount) = 0 Then
				Me.Value.Dispose()
			End If
		End Sub
	End Class
End Namespace
