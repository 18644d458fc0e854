Namespace Global.DalnoZo
	''' <summary>
	''' String values read and written by name. Section names a part below these settings, or
	''' Nothing for these settings themselves.
	''' </summary>
	Public MustInherit Class Settings
		''' <summary>
		''' Gives Nothing for a value never stored.
		''' </summary>
		Public MustOverride Function GetString(ByVal Section As String, ByVal Name As String) As String
		Public MustOverride Sub SetString(ByVal Section As String, ByVal Name As String, ByVal Value As String)
	End Class
	''' <summary>
	''' Settings kept in the current user's registry under Software\Name, each section a key below
	''' that one.
	''' </summary>
	Public Class RegistrySettings
		Inherits Settings
		Public KeyName As String
		Public Sub New(ByVal Name As String)
			Me.KeyName = "Software\" & Name
		End Sub
		Public Function GetKeyName(ByVal Section As String) As String
			Return If(Section Is Nothing, Me.KeyName, Me.KeyName & "\" & Section)
		End Function
		Public Overrides Function GetString(ByVal Section As String, ByVal Name As String) As String
			Using Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Me.GetKeyName(Section))
				Return If(Key Is Nothing, Nothing, CStr(Key.GetValue(Name)))
			End Using
		End Function
		Public Overrides Sub SetString(ByVal Section As String, ByVal Name As String, ByVal Value As String)
			Using Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(Me.GetKeyName(Section))
				Key.SetValue(Name, Value)
			End Using
		End Sub
	End Class
	''' <summary>
	''' Settings kept in the section Name of other settings.
	''' </summary>
	Public Class SubSettings
		Inherits Settings
		Public BaseSettings As Settings
		Public Name As String
		Public Sub New(ByVal BaseSettings As Settings, ByVal Name As String)
			Me.BaseSettings = BaseSettings
			Me.Name = Name
		End Sub
		Public Function GetSection(ByVal Section As String) As String
			Return If(Section Is Nothing, Me.Name, Me.Name & "\" & Section)
		End Function
		Public Overrides Function GetString(ByVal Section As String, ByVal Name As String) As String
			Return Me.BaseSettings.GetString(Me.GetSection(Section), Name)
		End Function
		Public Overrides Sub SetString(ByVal Section As String, ByVal Name As String, ByVal Value As String)
			Me.BaseSettings.SetString(Me.GetSection(Section), Name, Value)
		End Sub
	End Class
End Namespace
