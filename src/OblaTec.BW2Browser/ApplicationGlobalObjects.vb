''' <summary>
''' Keeps objects under string keys in a private Hashtable. SetValue adds or overwrites a value,
''' GetValue returns Nothing for an absent key, Remove ignores absent keys, and Exists tests whether
''' a key is present.
''' </summary>
Public Class ApplicationGlobalObjects
#Region "Members"
	Private m_HT As Hashtable
	Private m_App As OblaTec.BW2Browser.Application
#End Region
	Friend Sub New(ByVal App As OblaTec.BW2Browser.Application)
		m_HT = New Hashtable
		m_App = App
	End Sub
	Public Sub Remove(ByVal Key As String)
		m_HT.Remove(Key)
	End Sub
	Public Function Exists(ByVal Key As String) As Boolean
		Return m_HT.ContainsKey(Key)
	End Function
	Public Function GetValue(ByVal Key As String) As Object
		Return m_HT.Item(Key)
	End Function
	Public Sub SetValue(ByVal Key As String, ByVal Value As Object)
		m_HT.Item(Key) = Value
	End Sub
End Class
