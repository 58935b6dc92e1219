Imports System
Imports System.Collections
Imports System.Collections.Specialized
Imports System.Diagnostics
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Reflection
Imports System.Threading
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.Constants
Imports OblaTec.BW2Global.Xml
Imports OblaTec.BW2Global.Security
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BScheduler

Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.UserProfiles
Imports OblaTec.BW2Browser.Database.DBFieldsPropertyGrid
Imports Nortavex
Imports Nortavex.ImportSolution
Imports OblaTec.BW2Browser.Configuration

Partial Public Class Portal
	Implements IDisposable


	Public Function ImportSolution(ByVal Filename As String, ByVal prog As IProgressBarProvider, Optional ByVal isLastImport As Boolean = True, Optional ByVal checkIsStepEnabled As Func(Of ImportSolutionStep, Boolean) = Nothing) As Boolean

		SyncLock isImportedSolutionLocker
			m_IsImportedSolution = True
		End SyncLock
		' The file is opened read-only and shared for reading. Every path that reaches the end of
		' the Using disposes it, including the path where it was already closed after being
		' buffered for decryption.
		Using FS As System.IO.FileStream = New System.IO.FileStream(Filename, System.IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
			' Three bytes is the minimum because the trailing three-byte marker below is read
			' before anything else.
			If FS.Length < 3 Then
				Throw New BW2Exception("Invalid solution file")
			End If
			Dim BR As System.IO.BinaryReader = Nothing
			Try
				Dim H(0 To 2) As Byte
				' The last three bytes decide the format. A file ending in 01 01 01 is read whole
				' and decrypted into memory; any other ending is treated as a deflate stream
				' starting at offset zero.
				FS.Seek(-3, IO.SeekOrigin.End)
				FS.Read(H, 0, 3)
				FS.Seek(0, IO.SeekOrigin.Begin)
				If H(0) = 1 AndAlso H(1) = 1 AndAlso H(2) = 1 Then
					' The whole file is buffered here, marker included, because the decryptor
					' works on the complete byte array.
					Dim B(0 To CInt(FS.Length) - 1) As Byte
					FS.Read(B, 0, B.Length)
					' The file stream is closed before decryption. If Decrypt then throws, CanRead
					' is False and the catch rethrows instead of retrying as deflate.
					FS.Close()
					Dim CP As New CryptoProvider
					B = CP.Decrypt(B, "<solution-file-key>")
					Dim MS As MemoryStream = New MemoryStream(B, False)
					BR = New BinaryReader(MS)
				Else
					Dim DS As System.IO.Compression.DeflateStream = New System.IO.Compression.DeflateStream(FS, System.IO.Compression.CompressionMode.Decompress)
					BR = New BinaryReader(DS)
				End If
			Catch ex As Exception
				' A failure while the stream is still open, such as during the marker read, falls
				' back to the deflate format from the start of the file.
				If Not FS.CanRead Then Throw
				FS.Seek(0, IO.SeekOrigin.Begin)
				Dim DS As System.IO.Compression.DeflateStream = New System.IO.Compression.DeflateStream(FS, System.IO.Compression.CompressionMode.Decompress)
				BR = New BinaryReader(DS)
			End Try
			' The cache and item GUIDs are refreshed before parsing, so the GUID lookups that
			' follow see current portal data.
			UpdateCache(prog, -1)
			SetItemGuids()

			' ------------------------------------
			' Do analysis of solution file
			' ------------------------------------
			Dim Version As Integer = 1
			' The header starts with a string. Only an empty string is followed by an explicit
			' Int32 version. Any other value leaves Version at 1, which the next check rejects.
			' For example, "" followed by 12 yields Version 12, which passes here and later
			' enables the item block.
			Dim SolutionConstructionID As String = BR.ReadString
			If SolutionConstructionID = "" Then
				Version = BR.ReadInt32
			End If
			If Version < 11 Then
				Throw New BW2SecurityException("Solution File Version no longer supported.")
			End If

			Dim SolutionPortal As String = BR.ReadString
			Dim SolutionPortalName As String = BR.ReadString
			Dim SolutionGUID As String = BR.ReadString
			Dim IsSolutionCreation As Boolean = True
			Try
				' A solution GUID that already maps to an item marks this as an update rather than
				' a fresh install. Lookup exceptions are swallowed, so a failed lookup counts as a
				' creation.
				If GetItemIDbyGUID(SolutionGUID) <> 0 Then
					IsSolutionCreation = False
				End If
			Catch ex As Exception
			End Try
			Dim SolutionType As String = BR.ReadString
			Dim SolutionName As String = BR.ReadString
			Dim SolutionVersion As String = BR.ReadString
			Dim CreationDate As Date
			' The creation date is stored as a tick count.
			CreationDate = New Date(BR.ReadInt64)
			Dim Initiator As String = BR.ReadString
			Dim InitiatorName As String = BR.ReadString
			Dim CreationOS As String = BR.ReadString
			Dim CreationUser As String = BR.ReadString
			Dim CreationPortal As Integer = BR.ReadInt32
			Dim VersionMajor As String = BR.ReadString
			Dim SolutionPrivacy As Integer = BR.ReadInt32
			Dim XtraInfoKeys As New Hashtable
			' The count is converted to an upper bound. A stored count of 0 gives II = -1, so the
			' loop body never runs. Later keys overwrite earlier duplicates.
			Dim II As Integer = BR.ReadInt32 - 1
			Dim I As Integer
			For I = 0 To II
				Dim Key As String = BR.ReadString
				Dim Value As String = BR.ReadString
				XtraInfoKeys(Key) = Value
			Next

			Trace.Log("Solution import of " & SolutionName & "(" & SolutionGUID & ") from portal " & SolutionPortalName & " (" & SolutionPortal & ") on " & GUID, Me)

			' Privacy value 1 restricts import to the user whose GUID matches the initiator stored
			' in the file; other values are not checked.
			If SolutionPrivacy = 1 Then
				If User.GUID <> Initiator Then
					Throw New BW2SecurityException("This is a private Solution which can only be imported by its owner (" & InitiatorName & ").")
				End If
			End If

			Dim T_Items As Tools.Table
			Dim T_Streams As Tools.Table
			Dim T_Roles As Tools.Table
			Dim T_SecurityGroups As Tools.Table
			Dim T_Translations As Tools.Table
			Dim T_Images As Tools.Table
			Dim T_Numbers As Tools.Table
			Dim T_RoleSecuritySettings As Tools.Table

			' The fragment is the quoted solution GUID, with single quotes doubled for SQL. It is
			' appended before a column name to produce filters such as " AND 'guid' =
			' Stream_BusinessSolution_GUID".
			Dim BusinessSolutionGuid As String = " AND '" & SolutionGUID.Replace("'", "''") & "' = "

			' The nine tables are stored back to back, so they must be read in exactly this order.
			' Each read leaves the reader positioned at the next table.
			T_Items = New Tools.Table
			T_Items.CreateFromBinaryReader(BR)

			T_Streams = New Tools.Table
			T_Streams.CreateFromBinaryReader(BR)

			T_Roles = New Tools.Table
			T_Roles.CreateFromBinaryReader(BR)

			T_SecurityGroups = New Tools.Table
			T_SecurityGroups.CreateFromBinaryReader(BR)

			' This table is read in full even though nothing here consumes it, so that the
			' translations table after it starts at the right position.
			Dim T_Reserved As New Tools.Table
			T_Reserved.CreateFromBinaryReader(BR)

			T_Translations = New Tools.Table
			T_Translations.CreateFromBinaryReader(BR)

			T_Images = New Tools.Table
			T_Images.CreateFromBinaryReader(BR)

			T_Numbers = New Tools.Table
			T_Numbers.CreateFromBinaryReader(BR)

			T_RoleSecuritySettings = New Tools.Table
			T_RoleSecuritySettings.CreateFromBinaryReader(BR)

			Dim T_mapping_Item_ID As New Hashtable

			' This builds a map from each Item_ID in the file to its Item_Guid. Hashtable.Add
			' throws if the file contains the same Item_ID twice.
			I = 0
			Do Until I > T_Items.RowCount - 1
				T_mapping_Item_ID.Add(CLng(T_Items.GetValue(I, "Item_ID")), CStr(T_Items.GetValue(I, "Item_Guid")))
				I += 1
			Loop

			Dim BO_Importers As New ArrayList
			Dim BO_Updates As New ArrayList
			Dim rs As ResultSet = Nothing

			Dim ImporterType As System.Type
			Dim BO_Importer As IDBImport
			' This script is configured with a transaction and limits but receives no commands in
			' this block. It is disposed when the block ends.
			Using scContainer As DBScript = Application.CreateDBScript
				' Construct da container
				scContainer.AddBeginTransaction()
				scContainer.AddCommitAllTransactionsOnExecute()
				scContainer.Timeout = 300000
				scContainer.ExecuteOnServer = True
				scContainer.BlockSize = 10000

				' These three business object IDs are resolved in the local configuration by fixed
				' GUID keys. Stream rows whose BOID matches one of them get rewritten below.
				Dim BOID_FileBus As Long = m_App.Portal.ConfigurationInfo.BusinessObjectInfos("a7c63bd7-ce6a-40c9-825c-220ea34903b1").ID
				Dim BOID_Portal As Long = m_App.Portal.ConfigurationInfo.BusinessObjectInfos("fdd6c153-1360-46b2-b4cf-6d31648c4f6c").ID
				Dim BOID_BusinessSolution As Long = m_App.Portal.ConfigurationInfo.BusinessObjectInfos("6757bd16-bb73-4418-96b9-0371e087edee").ID

				' find file assemblies
				' temporarily add new Files
				Dim FileAssemblies As New ArrayList
				II = T_Streams.RowCount - 1
				I = 0
				Do Until I > II
					' Each stream row is classified by its BOID. Rows that match none of the three
					' IDs pass through unchanged.
					Dim BOID As Long = CLng(T_Streams.GetValue(I, "Stream_BOID"))
					If BOID = BOID_FileBus Then
						Dim TmpBytes As Byte() = T_Streams.GetValue(I, "Stream_Stream0")
						Dim Parameters As New Tools.Table
						Parameters.SetStreamRowBytes(TmpBytes)
						' The Current* columns are added only when missing, so a parameter row
						' that already has them is reused rather than duplicated.
						If Not Parameters.Columns("CurrentFileCreationDate") Then
							Parameters.Columns.Add("CurrentFileCreationDate", DataTypeEnum.tDate)
						End If
						If Not Parameters.Columns("CurrentFileType") Then
							Parameters.Columns.Add("CurrentFileType", DataTypeEnum.tString)
						End If
						If Not Parameters.Columns("CurrentSolutionVersion") Then
							Parameters.Columns.Add("CurrentSolutionVersion", DataTypeEnum.tString)
						End If
						If Not Parameters.Columns("CurrentSolutionHashCode") Then
							Parameters.Columns.Add("CurrentSolutionHashCode", DataTypeEnum.tByteArray)
						Else
							' A hash column stored as a string is dropped and re-added as a byte
							' array, because the hash set below is a byte array.
							If Parameters.Columns.Column("CurrentSolutionHashCode").DataType = DataTypeEnum.tString Then
								Parameters.Columns.Delete(Parameters.Columns.Column("CurrentSolutionHashCode"))
								Parameters.Columns.Add("CurrentSolutionHashCode", DataTypeEnum.tByteArray)
							End If
						End If
						' Rows whose upload type is Assembly are remembered by row index; the
						' loading pass below works from these indexes.
						Dim UploadFileTypes As Integer = CInt(Parameters.GetValue(0, "UploadFileType"))
						If UploadFileTypes = CInt(BusinessObjects.FileManager.UploadFileTypes.Assembly) Then
							FileAssemblies.Add(I)
						End If
						' The Upload* values in parameter row 0 are copied into the Current*
						' columns, which makes the uploaded file the current one after import.
						Parameters.SetValue(0, "CurrentFileType", Parameters.GetValue(0, "UploadFileType"))
						Parameters.SetValue(0, "CurrentFileCreationDate", Parameters.GetValue(0, "UploadFileCreationDate"))
						Parameters.SetValue(0, "CurrentSolutionVersion", Parameters.GetValue(0, "UploadSolutionVersion"))
						Dim T1 As New Tools.Table
						Dim T2 As New Tools.Table
						T1.SetStreamRowBytes(T_Streams.GetValue(I, "Stream_Stream2"))
						T2.SetStreamRowBytes(T_Streams.GetValue(I, "Stream_Stream3"))
						If Not T1.Columns("CurrentFileData") Then
							T1.Columns.Add("CurrentFileData", DataTypeEnum.tByteArray)
						End If
						' An empty Stream2 table gets one row so that the SetValue on row 0 has a
						' target.
						If T1.RowCount = 0 Then
							T1.Rows.Add(1)
						End If
						' The uploaded bytes move from Stream3's UploadFileData to Stream2's
						' CurrentFileData. The hash is computed over those same bytes and stored
						' with the parameters.
						Dim FileData As Byte() = T2.GetValue(0, "UploadFileData")
						T1.SetValue(0, "CurrentFileData", FileData)
						T_Streams.SetValue(I, "Stream_Stream2", T1.GetStreamRowBytes)

						Dim hash As Byte() = FileManager.GetFileHash(FileData)
						Parameters.SetValue(0, "CurrentSolutionHashCode", hash)

						' The modified parameter table is serialized back into the row, so the
						' import later stores the rewritten stream.
						T_Streams.SetValue(I, "Stream_Stream0", Parameters.GetStreamRowBytes)
					ElseIf BOID = BOID_Portal Then
						Dim TmpBytes As Byte() = T_Streams.GetValue(I, "Stream_Stream0")
						Dim Parameters As New Tools.Table
						Parameters.SetStreamRowBytes(TmpBytes)
						If Not Parameters.Columns("CurrentVersion") Then
							Parameters.Columns.Add("CurrentVersion", DataTypeEnum.tString)
						End If
						Parameters.SetValue(0, "CurrentVersion", Parameters.GetValue(0, "UploadVersion"))
						T_Streams.SetValue(I, "Stream_Stream0", Parameters.GetStreamRowBytes)
					ElseIf BOID = BOID_BusinessSolution Then
						Dim TmpBytes As Byte() = T_Streams.GetValue(I, "Stream_Stream0")
						Dim Parameters As New Tools.Table
						Parameters.SetStreamRowBytes(TmpBytes)
						' Only business-solution rows that carry an ItemTables list are compared
						' with the local definition.
						If Parameters.Columns("ItemTables") Then
							Dim TablesList As String = CStr(Parameters.GetValue(0, "ItemTables"))
							' BOGUID first holds the ID from the file. It is translated to a GUID
							' through the file's item map, and then to the local ID if that
							' business object exists here.
							Dim BOGUID As Long = CLng(T_Streams.GetValue(I, "Stream_ID"))
							Dim ImportedBOCode As String = CStr(T_mapping_Item_ID.Item(BOGUID))
							If ConfigurationInfo.BusinessObjectInfos.Exists(ImportedBOCode) Then
								BOGUID = ConfigurationInfo.BusinessObjectInfos(ImportedBOCode).ID
								Dim BusinessObjectInfo As Infos.BusinessObjectInfo = ConfigurationInfo.BusinessObjectInfos(BOGUID)
								' The strings are compared exactly. Lists that differ only in case
								' or order still go through the set comparison, which may find
								' nothing missing.
								If BusinessObjectInfo.Tables <> TablesList Then
									Dim SolutionTableSort As String() = Split(TablesList.ToLower(Globalization.CultureInfo.InvariantCulture), ";")
									Array.Sort(SolutionTableSort)
									Dim BOTableSort As String() = Split(BusinessObjectInfo.Tables.ToLower(Globalization.CultureInfo.InvariantCulture), ";")
									Array.Sort(BOTableSort)
									Dim BOT As String
									' Both lists are lowercased and sorted, so the inner scan can
									' stop at the first local table that sorts after the current
									' solution table. For example, solution "tA;tB" against local
									' "tA" gives ["ta","tb"] and ["ta"]. "tb" is not found, so
									' (ID, "tb") is queued.
									For Each BOT In SolutionTableSort
										Dim SOT As String
										Dim Found As Boolean = False
										For Each SOT In BOTableSort
											If SOT > BOT Then
												Exit For
											End If
											If SOT = BOT Then
												Found = True
											End If
										Next
										If Not Found Then
											Trace.Log("Tables changed for " & BusinessObjectInfo.CurrentCaption & " (" & BusinessObjectInfo.Code & ")", Me)
											prog.ProgressBarText = "Tables changed for " & BusinessObjectInfo.Code
											Application.DoEvents(True)
											' The queued entries drive the table consistency
											' checks added to the merge script further down.
											BO_Updates.Add(New DictionaryEntry(BOGUID, BOT))
										End If
									Next
								End If
							End If
						End If
					End If
					I += 1
				Loop
				' The resolver is registered only for the duration of loading. The Finally removes
				' it even when loading or instantiation throws.
				AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveSolutionImportDllDependencies
				Try
					I = 0
					Do Until I > FileAssemblies.Count - 1
						' Each assembly gets a fresh GUID-based name under the startup path's
						' Imports\Assemblies folder, so repeated imports never reuse a file name.
						Dim AssemblyFileName As String = "import_" & System.Guid.NewGuid.ToString & ".dll"
						AssemblyFileName = Application.StartupPath & "\" & "Imports\Assemblies" & "\" & AssemblyFileName
						FileTools.AssertPathExists(AssemblyFileName, True)
						Dim FileData As Byte()
						Dim AssemblyRow As Integer = CInt(FileAssemblies(I))
						FileData = T_Streams.GetValue(AssemblyRow, "Stream_Stream2")
						Dim Parameters As New Tools.Table
						Parameters.SetStreamRowBytes(FileData)
						' The bytes written out come from the CurrentFileData column filled in
						' during the first pass, not from the upload column.
						FileData = Parameters.GetValue(0, "CurrentFileData")
						Dim FIS As FileStream = File.Create(AssemblyFileName)
						FIS.Write(FileData, 0, FileData.Length)
						FIS.Close()
						FileData = T_Streams.GetValue(AssemblyRow, "Stream_Stream0")
						Parameters.SetStreamRowBytes(FileData)
						' The file's creation time is set to the upload date recorded in the
						' solution.
						File.SetCreationTime(AssemblyFileName, CDate(Parameters.GetValue(0, "UploadFileCreationDate")))
						Dim Ass As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(AssemblyFileName)
						TrustAssembly(AssemblyFileName, Ass)
						Trace.Log("Trust Assembly: " & AssemblyFileName & " ass=" & Ass.GetHashCode, Me)
						' Every exported type that implements IDBImport is created with its
						' parameterless constructor. The list keeps load order, and each later
						' phase calls the importers in that order.
						For Each ImporterType In Ass.GetExportedTypes
							For Each T As System.Type In ImporterType.GetInterfaces()
								If T Is GetType(IDBImport) Then
									' Instantiate requested importer
									BO_Importer = CType(Activator.CreateInstance(ImporterType), IDBImport)
									BO_Importers.Add(BO_Importer)
									' Inform v12+ solution importers of original solution installer version
									Dim dbImportBO As DBImport = TryCast(BO_Importer, DBImport)
									If dbImportBO IsNot Nothing AndAlso IsSolutionCreation = False Then
										' On updates, the importer receives the installed
										' solution's current version as formatted from the cache.
										' If the placeholder comes back unexpanded, there is no
										' value and "0" is used.
										dbImportBO.m_CurrentSolutionVersion = Cache.GetItemTextFormatted(GetItemIDbyGUID(SolutionGUID), "[{Stream_Stream0_CurrentVersion}]")
										If dbImportBO.m_CurrentSolutionVersion = "[{Stream_Stream0_CurrentVersion}]" Then
											dbImportBO.m_CurrentSolutionVersion = "0"
										End If
									End If
								End If
							Next
						Next
						I += 1
					Loop
				Finally
					RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveSolutionImportDllDependencies
				End Try
			End Using

			' With no callback supplied, this and every later step check default to True, so all
			' steps run.
			Dim needImport As Boolean = If(checkIsStepEnabled?.Invoke(ImportSolutionStep.PrepareStep), True)
			Dim needStepImages As Boolean
			Using sc As DBScript = Application.CreateDBScript
				' Construct da container
				sc.AddBeginTransaction()
				sc.AddCommitAllTransactionsOnExecute()
				sc.Timeout = 300000
				sc.ExecuteOnServer = True
				sc.BlockSize = 10000
				' Automatic cache updates are off here and in the merge script. The cache is
				' reloaded explicitly near the end.
				sc.AutomaticCacheUpdate = False

				If needImport Then
					' Only MissingMethodException and AmbiguousMatchException from Check are
					' traced and skipped. Any other exception aborts the import before anything is
					' merged.
					For Each BO_Importer In BO_Importers
						Try
							prog.ProgressBarText = "Checking " & BO_Importer.Name
							Application.DoEvents(True)
							BO_Importer.Check(sc, SolutionType, Me)
						Catch ex As MissingMethodException
							Trace.BW2Trace(ex, BO_Importer)
						Catch ex As System.Reflection.AmbiguousMatchException
							Trace.BW2Trace(ex, BO_Importer)
						End Try
					Next
				End If

				' The negated fragment selects rows owned by a different solution GUID. The union
				' below uses it to collect items that belong to other solutions.
				Dim BusinessSolutionGuidNot As String = " AND '" & SolutionGUID.Replace("'", "''") & "' <> "

				' Prepare inserts by reading in definitions all current data
				Dim SQLGetBusinessSolutionItemGUIDs As String = "SELECT Item_Guid" _
					& " FROM tbw2Streams" _
					& " LEFT JOIN tbw2BusinessObjectInfos ON BusinessObjectInfo_ID = Stream_ID" _
					& " INNER JOIN tbw2Items ON Item_ID = Stream_ID" _
					& " WHERE (Item_BOID IN " & m_ImportExportBOIDs & BusinessSolutionGuidNot & "Stream_BusinessSolution_GUID )" _
					& " UNION" _
					& " SELECT Item_Guid" _
					& " FROM tbw2Roles INNER JOIN tbw2Items ON Item_ID = Role_ID" _
					& " WHERE Item_BOID IN " & m_ImportExportBOIDs & BusinessSolutionGuidNot & "Role_BusinessSolution_GUID" _
					& " UNION" _
					& " SELECT Item_Guid" _
					& " FROM tbw2SecurityGroups INNER JOIN tbw2Items ON Item_ID = SecurityGroup_ID" _
					& " WHERE Item_BOID IN " & m_ImportExportBOIDs & BusinessSolutionGuidNot & "SecurityGroup_BusinessSolution_GUID" _
					& " UNION" _
					& " SELECT Item_Guid" _
					& " FROM tbw2Translations INNER JOIN tbw2Items ON Item_ID = Translation_ID" _
					& " WHERE Item_BOID IN " & m_ImportExportBOIDs & BusinessSolutionGuidNot & "Translation_BusinessSolution_GUID" _
					& " UNION" _
					& " SELECT Item_Guid" _
					& " FROM tbw2Images INNER JOIN tbw2Items ON Item_ID = Image_ID" _
					& " WHERE Item_BOID IN " & m_ImportExportBOIDs & BusinessSolutionGuidNot & "Image_BusinessSolution_GUID" _
					& " UNION" _
					& " SELECT Item_Guid" _
					& " FROM tbw2Numbers INNER JOIN tbw2Items ON Item_ID = Number_ID" _
					& " WHERE Item_BOID IN " & m_ImportExportBOIDs & BusinessSolutionGuidNot & "Number_BusinessSolution_GUID"

				' The existing rows for this solution are loaded for comparison: its own item row
				' by GUID, plus every import/export stream tagged with this solution's GUID.
				sc.AddSelect("streams", "SELECT *" _
					 & " FROM tbw2Streams" _
					 & " LEFT JOIN tbw2BusinessObjectInfos ON BusinessObjectInfo_ID = Stream_ID" _
					 & " INNER JOIN tbw2Items ON Item_ID = Stream_ID" _
					 & " WHERE (Item_Guid = '" & SolutionGUID.Replace("'", "''") & "') OR (Item_BOID IN " & m_ImportExportBOIDs & BusinessSolutionGuid & "Stream_BusinessSolution_GUID )")

				sc.AddSelect("roles", "SELECT * FROM tbw2Roles INNER JOIN tbw2Items ON Item_ID = Role_ID WHERE Item_BOID IN " & m_ImportExportBOIDs & BusinessSolutionGuid & "Role_BusinessSolution_GUID")
				sc.AddSelect("secgroups", "SELECT * FROM tbw2SecurityGroups INNER JOIN tbw2Items ON Item_ID = SecurityGroup_ID WHERE Item_BOID IN " & m_ImportExportBOIDs & BusinessSolutionGuid & "SecurityGroup_BusinessSolution_GUID")
				sc.AddSelect("translations", "SELECT * FROM tbw2Translations INNER JOIN tbw2Items ON Item_ID = Translation_ID WHERE Item_BOID IN " & m_ImportExportBOIDs & BusinessSolutionGuid & "Translation_BusinessSolution_GUID")
				sc.AddSelect("images", "SELECT * FROM tbw2Images INNER JOIN tbw2Items ON Item_ID = Image_ID WHERE Item_BOID IN " & m_ImportExportBOIDs & BusinessSolutionGuid & "Image_BusinessSolution_GUID")
				sc.AddSelect("numbers", "SELECT * FROM tbw2Numbers INNER JOIN tbw2Items ON Item_ID = Number_ID WHERE Item_BOID IN " & m_ImportExportBOIDs & BusinessSolutionGuid & "Number_BusinessSolution_GUID")

				' Find all items that were overridden by the user, in order not to overwrite them
				Dim SqlSelect_donttouch As String = SQLGetBusinessSolutionItemGUIDs & " UNION SELECT BusinessObjectSetting_Item_Guid" _
				& " FROM tbw2BusinessObjectSettings WHERE BusinessObjectSetting_Overridden=1"
				' The protected set combines items owned by other solutions with items whose
				' settings were overridden locally. Because exceptions are ignored, this result
				' table can be missing, which the merge checks for.
				sc.AddSelectIgnoreException("donttouch", SqlSelect_donttouch)

				sc.AddCommitAllTransactionsOnExecute()
				rs = sc.Execute()
			End Using
			prog.ProgressBarText = "Merging solutions..."
			Application.DoEvents(True)

			Using sc As DBScript = Application.CreateDBScript
				' Construct da container
				sc.ExecuteOnServer = True
				sc.BlockSize = 10000
				' The merge script allows one hour overall and ten minutes per command, both in
				' milliseconds.
				sc.Timeout = 3600000
				sc.AddCommandTimeout(600000)
				sc.AddBeginTransaction()
				sc.AddCommitAllTransactionsOnExecute()
				sc.AutomaticCacheUpdate = False

				' call pre-processing aspect
				Dim needStepPreprocess As Boolean = If(checkIsStepEnabled?.Invoke(ImportSolutionStep.BeforeMerge), True)
				If needStepPreprocess Then
					For Each BO_Importer In BO_Importers
						prog.ProgressBarText = "Preprocessing " & BO_Importer.Name
						Application.DoEvents(True)
						BO_Importer.BeforeMerge(sc, SolutionType, Me)
					Next
				End If

				' Despite the name, the keys are the GUIDs of protected items, each set to True.
				' Every ProcessTable call receives this same set.
				Dim BOC_ToTouch As New Hashtable
				Dim T_DontTouch As Tools.Table = rs.GetTable("donttouch")
				If Not T_DontTouch Is Nothing Then
					For I = 0 To T_DontTouch.RowCount - 1
						BOC_ToTouch(CStr(T_DontTouch.GetValue(I, 0))) = True
					Next
				End If

				Dim T_Streams2 As Tools.Table = rs.GetTable("streams")
				' The business-solution ID is resolved here through GetItemIDbyGUID. Each existing
				' stream of that type is flagged in m_UpdateItemCache before the streams are
				' merged.
				Dim BOID_BusinessSolution2 As Int64 = GetItemIDbyGUID("6757bd16-bb73-4418-96b9-0371e087edee")
				For I = 0 To T_Streams2.RowCount - 1
					If CType(T_Streams2.GetValue(I, "Stream_BOID"), Int64) = BOID_BusinessSolution2 Then
						' Temporarily update the UpdateItemCache table
						ConfigurationInfo.BusinessObjectInfos.m_UpdateItemCache(CType(T_Streams2.GetValue(I, "Stream_ID"), Int64)) = 1
					End If
				Next

				' Now actually import the data
				Dim needStepStreams As Boolean = If(checkIsStepEnabled?.Invoke(ImportSolutionStep.AfterStreams), True)
				If needStepStreams Then
					' The semicolon lists pair up by position: tbw2Streams with Stream_ID and
					' Stream_BOID, and tbw2BusinessObjectInfos with the matching
					' BusinessObjectInfo columns.
					ProcessTable(sc, T_Streams, T_Streams2, "tbw2Streams;tbw2BusinessObjectInfos", "Stream_ID;BusinessObjectInfo_ID", "Stream_BOID;BusinessObjectInfo_BOID", T_mapping_Item_ID, BOC_ToTouch, Nothing)
				End If
				Dim needStepRoles As Boolean = If(checkIsStepEnabled?.Invoke(ImportSolutionStep.AfterRoles), True)
				If needStepRoles Then
					ProcessTable(sc, T_Roles, rs.GetTable("roles"), "tbw2Roles", "Role_ID", "Role_BOID", T_mapping_Item_ID, BOC_ToTouch, Nothing)
					ProcessTable(sc, T_SecurityGroups, rs.GetTable("secgroups"), "tbw2SecurityGroups", "SecurityGroup_ID", "SecurityGroup_BOID", T_mapping_Item_ID, BOC_ToTouch, Nothing)
					sc.AddMark("Importing RoleSecuritySettings")
					' Role security settings are passed to a dedicated importer together with a
					' BOID resolved by a fixed GUID, the solution GUID and the session.
					Dim xOBject_BOID As Int64 = ConfigurationInfo.BusinessObjectInfos("5f78a63b-a24e-45a2-9835-aeada917f64e").ID
					RoleSecuritySettingsImporter.Execute(sc, T_RoleSecuritySettings, xOBject_BOID, SolutionGUID, SessionID)
				End If
				Dim needStepTranslations As Boolean = If(checkIsStepEnabled?.Invoke(ImportSolutionStep.AfterTranslations), True)
				If needStepTranslations Then
					ProcessTable(sc, T_Translations, rs.GetTable("translations"), "tbw2Translations", "Translation_ID", "Translation_BOID", T_mapping_Item_ID, BOC_ToTouch, Nothing)
				End If
				needStepImages = If(checkIsStepEnabled?.Invoke(ImportSolutionStep.AfterImages), True)
				If needStepImages Then
					ProcessTable(sc, T_Images, rs.GetTable("images"), "tbw2Images", "Image_ID", "Image_BOID", T_mapping_Item_ID, BOC_ToTouch, Nothing)
				End If

				' The case-insensitive set holding Number_Next is passed only for the numbers
				' table. Every other ProcessTable call passes Nothing.
				Dim BOC_ToMax As Hashtable = Specialized.CollectionsUtil.CreateCaseInsensitiveHashtable()
				BOC_ToMax.Add("Number_Next", 1)
				Dim needStepNumbers As Boolean = If(checkIsStepEnabled?.Invoke(ImportSolutionStep.AfterNumbers), True)
				If needStepNumbers Then
					ProcessTable(sc, T_Numbers, rs.GetTable("numbers"), "tbw2Numbers", "Number_ID", "Number_BOID", T_mapping_Item_ID, BOC_ToTouch, BOC_ToMax)
				End If

				' Read now Informations
				Dim Tables As Integer = BR.ReadInt32

				' These information tables are read in full so the reader reaches the data block;
				' none of them is stored.
				II = Tables - 1
				I = 0
				Do Until I > II
					Dim Name As String = BR.ReadString
					Dim DT As New Tools.Table
					DT.CreateFromBinaryReader(BR)
					I += 1
				Loop

				Using sc_d As DBScript = Application.CreateDBScript
					' The data tables are always read, so the reader position stays correct. Their
					' statements go into a separate script that is appended to the merge script
					' only when AfterData is enabled.
					Tables = BR.ReadInt32

					II = Tables - 1
					I = 0
					Do Until I > II
						Dim CTN As String = BR.ReadString
						prog.ProgressBarText = "Importing Data: " & CTN
						Application.DoEvents(True)
						sc_d.AddMark("Importing Data: " & CTN)
						' Tables named "System Attachments" go through the attachment importer;
						' all others use the generic table importer.
						If CTN = "System Attachments" Then
							ImportAttachmentTable(BR, sc_d, True, Nothing, False)
						Else
							ImportTable(BR, sc_d, True, Nothing, False, Infos.BusinessObjectInfo.ExportDataStyle.None, Nothing)
						End If
						I += 1
					Loop

					needStepImages = If(checkIsStepEnabled?.Invoke(ImportSolutionStep.AfterData), True)
					If needStepImages = True Then
						sc.AddScript(sc_d)
					End If
				End Using

				' call post-processing aspect
				needStepImages = If(checkIsStepEnabled?.Invoke(ImportSolutionStep.AfterFlatImportData), True)
				If needStepImages = True Then
					' AfterMerge calls are added after the data tables, so importers see the
					' merged definitions and the flat data in the same script.
					For Each BO_Importer In BO_Importers
						prog.ProgressBarText = "Processing " & BO_Importer.Name
						Application.DoEvents(True)
						sc.AddMark("Processing " & BO_Importer.Name)
						BO_Importer.AfterMerge(sc, SolutionType, Me)
					Next
				End If

				' Check data consistency
				needStepImages = If(checkIsStepEnabled?.Invoke(ImportSolutionStep.AfterAttachments), True)
				If needStepImages = True Then
					Dim BOC As DictionaryEntry
					Dim test As New Hashtable
					For Each BOC In BO_Updates
						Dim BOID As Int64 = CLng(BOC.Key)
						Dim BOI As BusinessObjectInfo = ConfigurationInfo.BusinessObjectInfos(BOID)
						sc.AddMark("Checking consistency of " & BOI.Code & " on table " & CStr(BOC.Value))
						Trace.Log("Checking consistency of " & BOI.Code & " on table " & CStr(BOC.Value), Me)

						' The item count per BOID is selected only once, even if several tables
						' are queued for the same business object.
						If Not test.ContainsKey(BOC.Key) Then
							sc.AddSelect("testBOI_" & CStr(BOC.Key), "SELECT count(*) AS cnt FROM tbw2Items WHERE Item_BOID=" & CStr(BOC.Key))
							test.Add(BOC.Key, 1)
						End If

						' Add commands to check and fill record for the current BO
						sc.AddSelect("BOID_COL", "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME LIKE '" & CStr(BOC.Value) & "' AND COLUMN_NAME LIKE '%[_]BOID' ORDER BY ORDINAL_POSITION")
						sc.AddSelect("ID_COL", "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME LIKE '" & CStr(BOC.Value) & "' AND COLUMN_NAME LIKE '%[_]ID' ORDER BY ORDINAL_POSITION")
						' Inject BOIDs for the current BO that are already in tbw2Items and for which there are no entries in table
						sc.AddSQL("INSERT INTO [" & CStr(BOC.Value) & "] ([{ResultSet.ID_COL.COLUMN_NAME}],[{ResultSet.BOID_COL.COLUMN_NAME}]) SELECT Item_ID, Item_BOID FROM tbw2Items WHERE Item_BOID=" & CStr(BOC.Key) & " AND NOT EXISTS (SELECT * FROM [" & CStr(BOC.Value) & "] WHERE [{ResultSet.ID_COL.COLUMN_NAME}]=Item_ID)")
						' Check current number of entries in table
						sc.AddSelectIgnoreException("testBO_" & CStr(BOC.Key), "SELECT count(*) AS cnt FROM [" & CStr(BOC.Value) & "] WHERE [{ResultSet.BOID_COL.COLUMN_NAME}]=" & CStr(BOC.Key))
						' If the table has no rows for this BOID, it is filled from tbw2Items.
						' Otherwise, rows with no matching item are deleted and the script checks
						' that the two counts are equal.
						sc.AddIf(DBCondition.NonEmpty, "[{ResultSet.testBO_" & CStr(BOC.Key) & ".cnt}]=0")
						sc.AddMark("Trying to fill table " & CStr(BOC.Value) & " with items for Item_BOID=" & CStr(BOC.Key))
						sc.AddSQL("INSERT INTO [" & CStr(BOC.Value) & "] ([{ResultSet.ID_COL.COLUMN_NAME}],[{ResultSet.BOID_COL.COLUMN_NAME}]) SELECT Item_ID, Item_BOID FROM tbw2Items WHERE Item_BOID=" & CStr(BOC.Key))
						sc.AddElse()
						sc.AddSQL("DELETE FROM [" & CStr(BOC.Value) & "] WHERE [{ResultSet.BOID_COL.COLUMN_NAME}]=" & CStr(BOC.Key) & " AND NOT EXISTS (SELECT * FROM tbw2Items WHERE [{ResultSet.ID_COL.COLUMN_NAME}]=Item_ID AND Item_BOID=" & CStr(BOC.Key) & ")")
						sc.AddMark("Table " & CStr(BOC.Value) & " was not empty and number of entries differs from tbw2Items for Item_BOID=" & CStr(BOC.Key))
						sc.AddCheck(CheckType.NonEmpty, "[{ResultSet.testBOI_" & CStr(BOC.Key) & ".cnt}]=[{ResultSet.testBO_" & CStr(BOC.Key) & ".cnt}]")
						sc.AddEndIf()
					Next
				End If

				' call completion aspect
				needStepImages = If(checkIsStepEnabled?.Invoke(ImportSolutionStep.AfterOverlaps), True)
				If needStepImages = True Then
					' Complete runs for each importer after the consistency statements and before
					' the registry cleanup, all within the same script.
					For Each BO_Importer In BO_Importers
						prog.ProgressBarText = "Completing " & BO_Importer.Name
						Application.DoEvents(True)
						sc.AddMark("Completing " & BO_Importer.Name)
						BO_Importer.Complete(sc, SolutionType, Me)
					Next
				End If

				' Fix registry values
				needStepImages = If(checkIsStepEnabled?.Invoke(ImportSolutionStep.RemoveUnusedRegistryEntries), True)
				If needStepImages = True Then
					sc.AddMark("Cleaning up Registry Values")
					Try
						Dim BOID_REGISTRYENTRIESBOID As Long = GetItemIDbyGUID("e4d0ec4a-a166-4b54-94c8-e66de76da9cf")
						' User registry entries whose registry entry no longer exists are
						' collected. Their mutations, locks and entries are deleted using the same
						' subquery.
						Dim sql As String = "SELECT UserRegistryEntry_ID FROM tbw2UserRegistryEntries" _
						& " WHERE UserRegistryEntry_RegistryEntry_ID NOT IN" _
						& " (SELECT RegistryEntry_ID FROM tbw2RegistryEntries)"
						sc.AddSelect("UserRegEnt", sql)
						sc.AddSQL("DELETE FROM tbw2Mutations WHERE Mutation_Item_ID IN (" & sql & ")")
						sc.AddSQL("DELETE FROM tbw2ItemsLocks WHERE ItemLock_Item_ID IN (" & sql & ")")
						sc.AddSQL("DELETE FROM tbw2UserRegistryEntries WHERE UserRegistryEntry_ID IN (" & sql & ")")
						' The item rows are deleted per ID from the UserRegEnt result, which was
						' selected before the entries were deleted, so the IDs are still
						' available.
						sc.AddSQL("DELETE FROM tbw2Items WHERE Item_ID=[{ForEach.ResultSet.UserRegEnt.UserRegistryEntry_ID}]")
					Catch
						' Ignore Registry cleanup issues in case anything changed in the core
					End Try
				End If

				' Finally really run the import script
				sc.AddMark("Executing Delayed Statements")
				prog.ProgressBarText = "Executing DB Request"
				Application.DoEvents(True)

				Trace.Log("Solution import summary" & vbCrLf _
					& "Updating " & sc.IntegerItem("SolutionImportBusinessObjectUpdated") & " BusinessObjects" & vbCrLf _
					& "Creating " & sc.IntegerItem("SolutionImportBusinessObjectInserted") & " BusinessObjects" & vbCrLf _
					& "Deleting " & sc.IntegerItem("SolutionImportBusinessObjectDeleted") & " BusinessObjects" & vbCrLf _
					, Me)
				' The whole merge — streams, roles, translations, images, numbers, data, importer
				' statements and cleanup — runs here as one script with a single transaction.
				sc.Execute()
			End Using

			' Read Data
			' Dataspaces
			Dim Dataspaces As Integer = BR.ReadInt32

			If Dataspaces > 0 Then
				' Import of data following the Dataspace
				Dim dataspacesRead As Boolean = False
				Try
					Using sc As DBScript = Application.CreateDBScript
						sc.AddBeginTransaction()
						sc.AddCommitAllTransactionsOnExecute()

						Dim II_d As Integer = Dataspaces - 1
						Dim I_d As Integer = 0
						Do While I_d <= II_d
							Dim CTN As String = BR.ReadString
							sc.AddMark("ImportTable " + CTN)
							ImportTable(BR, sc, True, Nothing, False, Infos.BusinessObjectInfo.ExportDataStyle.None, Nothing)
							I_d = I_d + 1
						Loop
						dataspacesRead = True

						needStepImages = If(checkIsStepEnabled?.Invoke(ImportSolutionStep.AfterAfterFlatImportData), True)
						If needStepImages Then
							sc.Execute()
						End If
					End Using
				Catch ex As Exception
					Trace.BW2Trace(ex, Me)
					If Not dataspacesRead Then Throw
				End Try
			End If

			' call preparation aspect
			needStepImages = If(checkIsStepEnabled?.Invoke(ImportSolutionStep.Refresh), True)
			If needStepImages Then
				' BeforeRestart receives no script; it runs after the merge has committed and
				' before the cache is reloaded.
				For Each BO_Importer In BO_Importers
					prog.ProgressBarText = "Preparing " & BO_Importer.Name
					Application.DoEvents(True)
					BO_Importer.BeforeRestart(SolutionType, Me)
				Next
			End If

			' Restart the application and the BlackBox in order that the BAs can understand the new structures and the Cache knows about them
			needStepImages = If(checkIsStepEnabled?.Invoke(ImportSolutionStep.CacheDataUpdate), True)
			If needStepImages = True Then
				prog.ProgressBarText = "Updating Cache..."
				Application.DoEvents(True)
				' The cache is reloaded so that new business object structures are known before
				' content types are regenerated.
				ReloadAllCachedData(prog)
			End If

			' Reinitialize or adjust all the ContentTypeProperties
			needStepImages = If(checkIsStepEnabled?.Invoke(ImportSolutionStep.RegenerateContentTypes), True)
			If needStepImages = True Then
				prog.ProgressBarText = "Regenerating Content types..."
				Application.DoEvents(True)
				' Failures while regenerating content type properties are swallowed, and the
				' import continues.
				Try
					RegenerateContentTypeProperties(prog, True)
				Catch
				End Try
			End If

			' Update Cache
			needStepImages = If(checkIsStepEnabled?.Invoke(ImportSolutionStep.CacheUpdate), True)
			If needStepImages = True Then
				prog.ProgressBarText = "Updating Cache..."
				Application.DoEvents(True)
				UpdateCache(prog, -1)
			End If

			' Read Data
			' Items
			prog.ProgressBarText = "Importing items..."
			Application.DoEvents(True)

			' Resetting item guids should no longer be necessary, since the item guids are set
			'		correctly from the solution file
			SetItemGuids()
			If Version > 11 Then
				' Two Int32 values are read; the first is replaced by the second, which is the
				' item count.
				Dim Items As Integer = BR.ReadInt32

				Items = BR.ReadInt32

				If Items > 0 Then
					Try
						Using scItems As DBScript = Application.CreateDBScript
							scItems.AddBeginTransaction()

							scItems.AddCommitAllTransactionsOnExecute()
							' The items importer comes from the container. It is told whether this
							' is a fresh install, as determined from the solution GUID lookup.
							Nortavex.ContainerFactory.GetItem(Of IBusinessItemsImporter)(Nothing).Import(scItems, BR, prog, Items, IsSolutionCreation)
							prog.ProgressBarText = "Importing Data..."

							Application.DoEvents(True)

							Trace.Log("Solution import summary" & vbCrLf _
								& "Updating " & scItems.IntegerItem("ImportItemsUpdated") & " Items" & vbCrLf _
								& "Creating " & scItems.IntegerItem("ImportItemsInserted") & " Items" & vbCrLf _
								& "Deleting " & scItems.IntegerItem("ImportItemsDeleted") & " Items" & vbCrLf _
								, Me)

							needStepImages = If(checkIsStepEnabled?.Invoke(ImportSolutionStep.Items), True)
							If needStepImages = True Then
								scItems.Execute()
							End If
						End Using
					Catch ex As Exception
						' On an item import failure the user is asked whether to continue. No
						' rethrows; Yes leaves the item changes unapplied and carries on.
						Trace.BW2Trace(ex, Me)
						Dim prompton As IInteractive = ContainerFactory.GetItem(Of IInteractive)(Nothing)
						prompton.Init(Application.StartItem)
						Dim answer = prompton.Ask(New AskInformationInfo(Of YesNoResult)() With {
							 .Message = ex.Message & vbCrLf & "Do you want to continue?",
							 .IsExclamation = True
						})

						If answer = YesNoResult.No Then Throw
					End Try
				End If
			End If


			' call HandleImportData aspect
			needStepImages = If(checkIsStepEnabled?.Invoke(ImportSolutionStep.AfterImportData), True)
			If needStepImages Then
				For Each BO_Importer In BO_Importers
					' Only importers that also implement IDBImportData get the AfterImportData
					' call, in the same order as the other phases.
					If TypeOf BO_Importer Is IDBImportData Then
						prog.ProgressBarText = "Preparing " & BO_Importer.Name
						Application.DoEvents(True)
						Dim dbImportDataObj As IDBImportData = TryCast(BO_Importer, IDBImportData)
						dbImportDataObj.AfterImportData(SolutionType, Me)
					End If
				Next
			End If

			' Read Data
			' Subs
			needStepImages = If(checkIsStepEnabled?.Invoke(ImportSolutionStep.SubSolutions), True)
			If needStepImages Then
				' Each nested solution is prefixed by a boolean, and the rest is read by Import
				' from the same reader. An ArgumentException from one sub-solution is swallowed,
				' and the loop moves on to the next.
				Dim Subs As Integer = BR.ReadInt32
				II = Subs - 1
				I = 0
				Do Until I > II
					Dim DBP As Boolean = BR.ReadBoolean
					Try
						Import(BR, m_App.m_StartItem, DBP, False, True)
					Catch ex As System.ArgumentException
					End Try
					I += 1
				Loop
			End If

			' Closing the reader also closes the stream beneath it. The outer Using then disposes
			' the file stream.
			BR.Close()
		End Using
		' Every path that does not throw returns True.
		Return True
	End Function

End Class
