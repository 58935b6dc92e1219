Namespace Tools.OfficeIntegration
	''' <summary>
	''' I moved all common code here
	''' </summary>
	''' <remarks></remarks>
	Public Class Utilities

		''' <summary>
		''' Returns caption "Application Not installed"
		''' </summary>
		''' <param name="Portal"></param>
		''' <param name="ApplicationName">Application name: Word, Excel,...</param>
		''' <returns></returns>
		''' <remarks></remarks>
		Shared Function GetApplicationNotInstalledCaption(ByVal Portal As Portal, ByVal ApplicationName As String) As String
			' The placeholder is replaced case-insensitively.
			Return Replace(Portal.Translation.GetFieldCurrentCaption("BW2ApplicationNotInstalled", "d09c0f31-f7ca-4d8a-8dbc-a4df3b137ea7"), "[{ApplicationName}]", ApplicationName, , , CompareMethod.Text)
		End Function

		''' <summary>
		''' Returns the path as given if that file exists. Otherwise it returns the path with the
		''' first existing extension, tried in the order tif, eps, jpg, jpeg, bmp, wmf, gif, or an
		''' empty string if none exists. For "logo" with both logo.jpg and logo.gif present, the
		''' result is "logo.jpg".
		''' </summary>
		Shared Function FindImageFile(ByVal s As String) As String
			If Not System.IO.File.Exists(s) Then
				If Not System.IO.File.Exists(s & ".tif") Then
					If Not System.IO.File.Exists(s & ".eps") Then
						If Not System.IO.File.Exists(s & ".jpg") Then
							If Not System.IO.File.Exists(s & ".jpeg") Then
								If Not System.IO.File.Exists(s & ".bmp") Then
									If Not System.IO.File.Exists(s & ".wmf") Then
										If Not System.IO.File.Exists(s & ".gif") Then
											s = ""
										Else
											s &= ".gif"
										End If
									Else
										s &= ".wmf"
									End If
								Else
									s &= ".bmp"
								End If
							Else
								s &= ".jpeg"
							End If
						Else
							s &= ".jpg"
						End If
					Else
						s &= ".eps"
					End If
				Else
					s &= ".tif"
				End If
			End If
			Return s
		End Function

		''' <summary>
		''' Matches the same extensions as FindImageFile, ignoring case. Any other name returns
		''' False.
		''' </summary>
		Shared Function IsImage(ByVal FileName As String) As Boolean
			FileName = FileName.ToLower(System.Globalization.CultureInfo.InvariantCulture)
			If FileName.EndsWith(".tif") OrElse FileName.EndsWith(".eps") OrElse FileName.EndsWith(".jpg") OrElse _
			  FileName.EndsWith(".jpeg") OrElse FileName.EndsWith(".bmp") OrElse FileName.EndsWith(".wmf") OrElse _
			  FileName.EndsWith(".gif") Then IsImage = True
		End Function


		Friend Shared Function ExcludeAdditionals(ByVal Tag As String, ByVal PInfo As TagReplacer.TagInfo) As String
			' exclude additional text, if any
			Tag = Replace(Tag, PInfo.AdditionalText, "")

			' exclude "+" if "SQL link", if any
			Tag = Replace(Tag, "+", "")

			' exclude BusinessItem prefix, if any

			' The problem: Multi-Language Tags. If you use tag's Language tag and this tag is a Type tag (BusinessItem) you get desired result only for one tag (first *.*) in text. Others will have a first tag.Id prefix.
			' For Example you have tag [{Language=de}{Type=Task}{Id=150108}{simple text}{Order=2}.{Project.Name}] and [{Language=en}{Type=Task}{Id=150108}{simple text}{Order=2}.{Project.Summary}] in text.
			' The prefix up to the first dot is therefore removed for the current tag
			Dim i As Integer = Tag.IndexOf(".")
			' Without a dot the tag is kept whole. "Task.Project.Name" becomes "Project.Name".
			' Every "+" has already been removed, wherever it stood.
			If i >= 0 Then Tag = Tag.Substring(i + 1)

			Return Tag
		End Function

	End Class

End Namespace
