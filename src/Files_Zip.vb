Option Strict On
Option Explicit On
Option Infer Off

Imports Ionic.Zip

''' <summary>
''' Zip helpers built on DotNetZip. Entry names inside an archive use "/"; paths given to or
''' returned by these functions use "\".
''' </summary>
Module Files_Zip
	''' <summary>
	''' Holds paths whose contents have already been tested, compared as exact case-sensitive
	''' strings. Nothing here removes entries.
	''' </summary>
	Friend listZipsChecked As New List(Of String)

	''' <summary>
	''' A missing file shows a message whatever bMsg is and returns False. With bCheckContents, each
	''' path gets the full extract test until it first passes.
	''' </summary>
	Friend Function IsZip(ByVal sFile As String,
								 ByVal bCheckContents As Boolean,
								 ByVal bMsg As Boolean) As Boolean
		' -----------------------------------------------------------
		' <summary>
		'   Test if an existing file is a zip file. </summary>
		'
		' <param name="sFile">    path string </param>
		' <param name="bCheckContents">       check if it really is a zip file </param>
		' <param name="bMsg">     true to display a msgbox error </param>
		'
		' <returns>
		'   true if file is a zip file (and is checked) </returns>
		' -------------------------------------------------------------

		Dim bResult As Boolean = False

		Try
			If Files_General_IO.FileExists(sFile) Then

				If bCheckContents Then
					' A path is recorded once its extract test has passed, so later calls skip it.
					If listZipsChecked.IndexOf(sFile) >= 0 Then
						bCheckContents = False
					End If
				End If

				bResult = ZipFile.IsZipFile(sFile, bCheckContents)
				If bResult AndAlso bCheckContents Then listZipsChecked.Add(sFile)

				If Not bResult And bMsg Then
					MsgBox("The file """ & sFile & _
								 """ is not a .zip file type that can " & _
								 "be extracted by this application.")
				End If
			Else
				MsgBox("The file """ & sFile & """ does not exist")
			End If

		Catch ex As System.Exception
			If bMsg Then
				Files_General_IO.ExMessage("Unable to test file", sFile, ex.Message)
			End If
		End Try

		Return bResult

	End Function

	''' <summary>
	''' Adds only the files directly in sFolder; subfolders are not included. When an error occurs
	''' and bMsg is False, the function ends without a Return and yields False, the Boolean default.
	''' </summary>
	Friend Function ZipFolder(ByVal sFolder As String,
										 ByVal sFile_Compressed As String,
										 ByVal bMsg As Boolean) As Boolean
		' ----------------------------------------------------
		' <summary>
		'   Zip a complete folder and save in given path. </summary>
		'
		' <param name="sFolder">          folder to zip </param>
		' <param name="sFile_Compressed"> file path to zip folder in </param>
		' <param name="bMsg">             true to display msgbox error </param>
		' 
		' <returns>
		'   true if successful </returns>
		' ----------------------------------------------------

		Try
			Using zip As ZipFile = New ZipFile()

				For Each fn As String In System.IO.Directory.GetFiles(sFolder)
					zip.AddFile(fn)
				Next
				zip.Save(sFile_Compressed)
			End Using

			Return True

		Catch ex As System.Exception
			If bMsg Then
				Files_General_IO.ExMessage("Unable to zip folder", sFolder, ex.Message)
				Return False
			End If
		End Try

	End Function

	''' <summary>
	''' Unlike UnzipFile_Selected and UnzipFile_Folder, this passes no overwrite action, so existing
	''' files are handled by the archive's default setting. An error partway leaves the earlier
	''' entries extracted and returns -1. An empty archive returns 0.
	''' </summary>
	Friend Function UnzipFile(ByVal sFile_Compressed As String,
									 ByVal sFolder As String,
									 ByVal bMsg As Boolean) As Integer
		' -----------------------------------------------------------
		' <summary>
		'   unzip a .zip file to a given folder.
		'   The file (and any subfolder) will be restored to its original state 
		'     </summary>
		'
		' <param name="sFile_Compressed"> file path/name </param>
		' <param name="sFolder">          folder to unzip to </param>
		' <param name="bMsg">             true to display msgbox error </param>
		' 
		' <returns>
		'   1 if any entry was extracted, 0 if none or the file is missing,
		'   or -1 if an error </returns>
		' -----------------------------------------------------------

		Dim iResult As Integer = 0

		If Files_General_IO.FileExists(sFile_Compressed, bMsg) Then

			Try
				Using zip As ZipFile = ZipFile.Read(sFile_Compressed)
					' extract the file
					For Each e As ZipEntry In zip
						e.Extract(sFolder)

						iResult = 1
					Next
				End Using
				Return iResult

			Catch ex As System.Exception
				If bMsg Then
					Files_General_IO.ExMessage("Unable to unzip file", sFile_Compressed, ex.Message)
				End If
				Return -1
			End Try

		End If
		Return 0

	End Function

	''' <summary>
	''' Entry names are compared after "/" becomes "\", by exact case-sensitive match. Returns 1
	''' even when no entry matched.
	''' </summary>
	Friend Function UnzipFile_List(ByVal sFile_Compressed As String,
											 ByVal sFolder As String,
											 ByRef listEntries As List(Of String),
											 ByVal bMsg As Boolean) As Integer
		' -----------------------------------------------------------
		' <summary>
		'   unzip a .zip file to a given folder. </summary>
		'
		' <param name="sFile_Compressed"> file path/name </param>
		' <param name="sFolder">          folder to unzip to </param>
		' <param name="listEntries">      list of files/folders to extract </param>
		' <param name="bMsg">             true to display msgbox error </param>
		' 
		' <returns>
		'   1 if successful
		'   0 if zip missing
		'   < 0 if an error </returns>
		' -----------------------------------------------------------

		Dim iResult As Integer = 0

		If Files_General_IO.FileExists(sFile_Compressed, bMsg) Then
			Try
				Using zip As ZipFile = ZipFile.Read(sFile_Compressed)
					' extract the file
					For Each e As ZipEntry In zip
						' a zip entry is a file or folder and may not be
						' in the list.

						If listEntries.Contains(e.FileName.Replace("/", "\")) Then
							e.Extract(sFolder)
						End If
					Next
				End Using

				iResult = 1

				Return iResult

			Catch ex As System.Exception
				If bMsg Then
					Files_General_IO.ExMessage("Unable to unzip file", sFile_Compressed, ex.Message)
				End If
				Return -1
			End Try
		End If

		Return 0

	End Function

	''' <summary>
	''' sSelected uses DotNetZip selection syntax, such as "*.txt". Matching files are overwritten
	''' without asking, and 1 is returned even when nothing matched.
	''' </summary>
	Friend Function UnzipFile_Selected(ByVal sFile_Compressed As String,
											 ByVal sFolder_ExtractTo As String,
											 ByVal sFolder_ExtractFrom As String,
											 ByVal sSelected As String,
											 ByVal bMsg As Boolean) As Integer
		' -----------------------------------------------------------
		' <summary>
		'   unzip the files in a zip folder that match a selection.
		'   it will extract files even if they are in subfolders </summary>
		'
		' <param name="sFile_Compressed">     file path/name </param>
		' <param name="sFolder_ExtractTo">    folder to extract files to </param>
		' <param name="sFolder_ExtractFrom">  folder in zip to extract from or Nothing for all </param>
		' <param name="sSelected">            selection criteria </param>
		' <param name="bMsg">               true to display msgbox error </param>
		' 
		' <returns>
		'   1 if successful
		'   0 if zip missing
		'   < 0 if an error </returns>
		' ----------------------------------------------------

		Dim iResult As Integer = 0

		If Files_General_IO.FileExists(sFile_Compressed, bMsg) Then

			'extract the files
			If sFolder_ExtractFrom IsNot Nothing Then
				' Archive paths use "/", so a Windows-style folder must be converted before it can
				' match.
				sFolder_ExtractFrom = sFolder_ExtractFrom.Replace("\", "/")
			End If

			Try
				Using zip As ZipFile = ZipFile.Read(sFile_Compressed)
					zip.ExtractSelectedEntries(sSelected, sFolder_ExtractFrom,
											  sFolder_ExtractTo, ExtractExistingFileAction.OverwriteSilently)
					iResult = 1
					Return iResult
				End Using

			Catch ex As System.Exception
				If bMsg Then
					Files_General_IO.ExMessage("Unable to unzip file", sFile_Compressed, ex.Message)
				End If
				Return -1
			End Try
		End If

		Return 0
	End Function

	Friend Function UnzipFile_Folder(ByVal sFile_Compressed As String,
									 ByVal sFolder_ExtractTo As String,
									 ByVal sFolder_toUnzip As String,
									 ByVal bFilesOnly As Boolean,
									 ByVal bMsg As Boolean) As Integer
		' -----------------------------------------------------------
		' <summary>
		'   unzip the files in a zip folder that start with a match string </summary>
		'
		' <param name="sFile_Compressed">     file path/name </param>
		' <param name="sFolder_ExtractTo">    folder to extract files to </param>
		' <param name="sFolder_toUnzip">  folder in zip to extract from </param>
		' <param name="bFilesOnly">           true to extract only files, false if folders too </param>
		' <param name="bMsg">               true to display msgbox error </param>
		' 
		' <returns>
		'   1 if successful
		'   0 if zip missing
		'   < 0 if an error </returns>
		' -----------------------------------------------------------

		Dim iResult As Integer = 0

		If Files_General_IO.FileExists(sFile_Compressed, bMsg) Then

			Try
				' The trailing "/" keeps "data" from matching "dataX/". The prefix test ignores
				' case.
				sFolder_toUnzip = sFolder_toUnzip.Replace("\", "/")
				If Not sFolder_toUnzip.EndsWith("/") Then sFolder_toUnzip &= "/"

				Using zip As ZipFile = ZipFile.Read(sFile_Compressed)

					For Each str As String In zip.EntryFileNames
						If str.StartsWith(sFolder_toUnzip, StringComparison.OrdinalIgnoreCase) Then
							' With bFilesOnly, only the folder's own entry is skipped; deeper
							' folder entries such as "data/sub/" are still extracted. Each entry
							' keeps its archive path under sFolder_ExtractTo.
							If Not bFilesOnly OrElse str.Length > sFolder_toUnzip.Length Then
								zip(str).Extract(sFolder_ExtractTo, ExtractExistingFileAction.OverwriteSilently)
							End If
						End If
					Next

					iResult = 1
					Return iResult
				End Using

			Catch ex As System.Exception
				If bMsg Then
					Files_General_IO.ExMessage("Unable to unzip folder", sFile_Compressed, ex.Message)
				End If
				Return -1
			End Try
		End If

		Return 0
	End Function

	''' <summary>
	''' Lists only explicit folder entries, whose names end in "/". Folders implied only by file
	''' paths do not appear. "a/b/" becomes "a\b". A missing file, an error and an archive without
	''' folder entries all return an empty list.
	''' </summary>
	Friend Function ListZippedFolders(ByVal sFile_Compressed As String,
									  ByVal bMsg As Boolean) As List(Of String)
		' --------------------------------------------------------------
		' <summary>
		'   List folders in a .zip file. </summary>
		'
		' <param name="sFile_Compressed"> zip file path/name </param>
		' <param name="bMsg">                 true to display msgbox error </param>
		' 
		' <returns>
		'   List of folder names </returns>
		' --------------------------------------------------------------

		Dim sResult As New List(Of String)

		If Files_General_IO.FileExists(sFile_Compressed, bMsg) Then

			Try
				Using zip As ZipFile = ZipFile.Read(sFile_Compressed)

					For Each e As ZipEntry In zip
						If e.FileName.EndsWith("/") Then
							sResult.Add(e.FileName.Substring(0, e.FileName.Length - 1).Replace("/", "\"))
						End If
					Next
				End Using

			Catch ex As System.Exception
				If bMsg Then Files_General_IO.ExMessage(
					"Unable to list entries in zipped file", sFile_Compressed, ex.Message)
			End Try
		End If

		Return sResult
	End Function

	''' <summary>
	''' Paths keep their folders, so "a/b.txt" becomes "a\b.txt". A missing file or an error returns
	''' the list as far as it was filled.
	''' </summary>
	Friend Function ListZippedFiles(ByVal sFile_Compressed As String,
								ByVal bMsg As Boolean) As List(Of String)
		' --------------------------------------------------------------
		' <summary>
		'   List files in a .zip file. </summary>
		'
		' <param name="sfile_compressed"> zip file path/name </param>
		' <param name="bMsg">                 true to display msgbox error </param>
		' 
		' <returns>
		'   List of file names </returns>
		' --------------------------------------------------------------

		Dim sResult As New List(Of String)

		If Files_General_IO.FileExists(sFile_Compressed, bMsg) Then

			Try
				Using zip As ZipFile = ZipFile.Read(sFile_Compressed)

					For Each e As ZipEntry In zip
						If Not e.FileName.EndsWith("/") Then
							sResult.Add(e.FileName.Replace("/", "\"))
						End If
					Next
				End Using

			Catch ex As System.Exception
				If bMsg Then Files_General_IO.ExMessage(
					 "Unable to list entries in zipped file",
					 sFile_Compressed, ex.Message)
			End Try
		End If

		Return sResult
	End Function


	''' <summary>
	''' If the file exists and bDeleteOld is False, or the delete reports failure, nothing is
	''' written and False is returned. Errors are reported whatever bMsg is.
	''' </summary>
	Friend Function CreateZip(ByVal sFile_Compressed As String,
									   ByVal sFolderToZip As String,
									   ByVal bDeleteOld As Boolean,
									   ByVal bMsg As Boolean) As Boolean
		' -----------------------------------------------------------
		' <summary>
		'   Create a .zip file from a folder. 
		'   an error message is issued if an error </summary>
		'
		' <param name="sFile_Compressed">     file path / name </param>
		' <param name="sFolderToZip">     FolderToZip data path </param>
		' <param name="bDeleteOld">       true to delete existing file </param>
		' <param name="bMsg">             true to display msgbox error </param>
		'
		' <returns>
		'   true if success, false if failure </returns>
		' -----------------------------------------------------------

		Try
			If Not Files_General_IO.FileExists(sFile_Compressed) OrElse
					(bDeleteOld AndAlso
					 Files_General_IO.DeleteFile(sFile_Compressed) >= 0) Then

				Using zip As ZipFile = New ZipFile()
					' The empty directory name puts the folder's contents, subfolders included, at
					' the archive root without the folder's own name.
					zip.AddDirectory(sFolderToZip, "")
					zip.Save(sFile_Compressed)
				End Using
				Return True
			End If

			Return False

		Catch ex As System.Exception
			Files_General_IO.ExMessage(
				 "Unable to create .zip file", sFile_Compressed, ex.Message)
			Return False
		End Try

	End Function

End Module
