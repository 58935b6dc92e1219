''' <summary>
''' Holds a business solution, its application and a new empty Hashtable. All three are set once by
''' the Friend constructor.
''' </summary>
Public Class SolutionGlobalObjects
#Region "Members"
	Private m_Solution As Infos.BusinessSolutionInfo
	Private m_App As OblaTec.BW2Browser.Application
	Private m_HT As Hashtable
#End Region
	Friend Sub New(ByVal Solution As Infos.BusinessSolutionInfo, ByVal App As OblaTec.BW2Browser.Application)
		m_HT = New Hashtable
		m_Solution = Solution
		m_App = App
	End Sub
End Class
