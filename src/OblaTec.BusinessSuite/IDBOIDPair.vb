''' <summary>
''' Holds two Long values, ID and BOID, set together by the constructor; the default value leaves
''' both zero.
''' </summary>
Public Structure IDBOIDPair
		Public ID As Long
		Public BOID As Long

		Public Sub New(ByVal anId As Long, ByVal aBoid As Long)
				ID = anId
				BOID = aBoid
		End Sub
End Structure
