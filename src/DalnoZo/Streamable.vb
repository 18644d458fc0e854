Namespace Global.DalnoZo
	''' <summary>
	''' Content that can be opened as a stream.
	''' </summary>
	Public Interface IStreamable
		Function Open(ByVal Read As Boolean, ByVal Write As Boolean) As IO.Stream
	End Interface
	''' <summary>
	''' A file of a FileSystem. IgnoreCase and ForWriting find it as GetPhysicalPath does.
	''' </summary>
	Public Class FileSystemStreamable
		Implements IStreamable
		Public FileSystem As FileSystem
		Public Path As String
		Public IgnoreCase As Boolean
		Public ForWriting As Boolean
		Public Sub New(ByVal FileSystem As FileSystem, ByVal Path As String, ByVal IgnoreCase As Boolean, ByVal ForWriting As Boolean)
			Me.FileSystem = FileSystem
			Me.Path = Path
			Me.IgnoreCase = IgnoreCase
			Me.ForWriting = ForWriting
		End Sub
		Public Function Open(ByVal Read As Boolean, ByVal Write As Boolean) As IO.Stream Implements IStreamable.Open
			Dim Access As IO.FileAccess = If(Write, If(Read, IO.FileAccess.ReadWrite, IO.FileAccess.Write), IO.FileAccess.Read)
			Return New IO.FileStream(Me.FileSystem.GetPhysicalPath(Me.Path, Me.IgnoreCase, Me.ForWriting), If(Write, IO.FileMode.OpenOrCreate, IO.FileMode.Open), Access, IO.FileShare.Read)
		End Function
	End Class
	''' <summary>
	''' A stream shared through a Releasable. It holds a reference of its own until disposed. Open
	''' hands out a copy of the whole content from its start, so the shared stream stays open and
	''' where it was.
	''' </summary>
	Public Class StreamStreamable
		Implements IStreamable, IDisposable
		Public Releasable As Releasable(Of IO.Stream)
		Public Sub New(ByVal Releasable As Releasable(Of IO.Stream))
			Me.Releasable = Releasable
			Me.Releasable.AddReference()
		End Sub
		Public Function Open(ByVal Read As Boolean, ByVal Write As Boolean) As IO.Stream Implements IStreamable.Open
			Dim Copy As New IO.MemoryStream
			SyncLock Me.Releasable
				Dim Position As Long = Me.Releasable.Value.Position
				Me.Releasable.Value.Position = 0
				Me.Releasable.Value.CopyTo(Copy)
				Me.Releasable.Value.Position = Position
			End SyncLock
			Copy.Position = 0
			Return Copy
		End Function
		Public Sub Dispose() Implements IDisposable.Dispose
			If Me.Releasable IsNot Nothing Then
				Me.Releasable.Release()
				Me.Releasable = Nothing
			End If
		End Sub
	End Class
End Namespace
