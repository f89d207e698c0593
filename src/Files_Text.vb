Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text
Imports System.Xml

''' <summary>
''' Helpers for text files, line lists, XML and "name=value" settings lists. Read functions return 1
''' on success, 0 when the file is missing and -1 after reporting an error.
''' </summary>
Module Files_Text

	''' <summary>
	''' The encoding comes from the file's byte-order mark via GetFileEncoding. sFile is only
	''' assigned on success, so on 0 or -1 it keeps whatever the caller passed in.
	''' </summary>
	Friend Function ReadTextFile(ByVal sPath As String,
								ByRef sFile As String) As Integer
		' ------------------------------------------------------
		' <summary>
		'   Read a text file into a string. </summary>
		'
		' <param name="sPath">    file path </param>
		' <param name="sFile">    ref string </param>
		'
		' <returns>
		'   1 if successful,
		'   0 if file is not present,
		'   < 0 if an error </returns>
		' ------------------------------------------------------

		Dim tsr As System.IO.StreamReader = Nothing

		' Checking first lets a missing file return 0 quietly instead of going through the error
		' message.
		If Files_General_IO.FileExists(sPath) Then
			Try
				' GetFileEncoding is evaluated first and closes its own reader, so the file is
				' never held open twice.
				tsr = My.Computer.FileSystem _
					.OpenTextFileReader(sPath, GetFileEncoding(sPath))
				sFile = tsr.ReadToEnd()
				' The Finally block still runs after this Return, so the reader is closed on every
				' path.
				Return 1

			Catch ex As Exception
				Files_General_IO.ExMessage("Unable to read", sPath, ex.Message, True)
				Return -1

			Finally
				If tsr IsNot Nothing Then
					tsr.Close()
					tsr.Dispose()
				End If
			End Try

		End If
		Return 0

	End Function

	''' <summary>
	''' Lines are split on CRLF only, so a file with bare LF endings comes back as one element. A
	''' trailing CRLF yields a final empty element: "a" CRLF "b" CRLF gives {"a", "b", ""}, and an
	''' empty file gives {""}.
	''' </summary>
	Friend Function ReadTextFile_Line(ByVal sPath As String,
									  ByRef sFile As String()) As Integer
		' ------------------------------------------------------
		' <summary>
		'   Read a text file into a string array. </summary>
		'
		' <param name="sPath">    file path </param>
		' <param name="sFile">    string array </param>
		'
		' <returns>
		'   1 if successful,
		'   0 if file is not present,
		'   < 0 if an error </returns>
		' ------------------------------------------------------

		Dim tsr As System.IO.StreamReader = Nothing

		If Files_General_IO.FileExists(sPath) Then
			Try
				tsr = My.Computer.FileSystem _
					.OpenTextFileReader(sPath, GetFileEncoding(sPath))
				sFile = Split(tsr.ReadToEnd(), vbCrLf)
				Return 1

			Catch ex As Exception
				Files_General_IO.ExMessage("Unable to read", sPath, ex.Message, True)
				Return -1

			Finally
				If tsr IsNot Nothing Then
					tsr.Close()
					tsr.Dispose()
				End If
			End Try

		End If
		Return 0

	End Function

	''' <summary>
	''' Lines are appended to listFile, which must already exist and is not cleared first. ReadLine
	''' accepts CR, LF or CRLF endings, each line is trimmed, and blank lines are kept as "". If
	''' reading fails partway, the lines already added stay in the list.
	''' </summary>
	Friend Function ReadTextFile_List(ByVal sPath As String,
								ByRef listFile As List(Of String)) As Integer
		' ------------------------------------------------------
		' <summary>
		'   Read a text file into a string list. </summary>
		'
		' <param name="sPath">    file path </param>
		' <param name="listFile">     string list ref </param>
		'
		' <returns>
		'   1 if successful,
		'   0 if file is not present,
		'   < 0 if an error </returns>
		' ------------------------------------------------------

		Dim iResult As Integer
		Dim tsr As System.IO.StreamReader = Nothing

		If Files_General_IO.FileExists(sPath) Then
			Try
				tsr = My.Computer.FileSystem _
					.OpenTextFileReader(sPath, GetFileEncoding(sPath))

				Do While Not tsr.EndOfStream
					listFile.Add(tsr.ReadLine().Trim())
				Loop
				iResult = 1

			Catch ex As Exception
				Files_General_IO.ExMessage("Unable to read", sPath, ex.Message, True)
				iResult = -1

			Finally
				If tsr IsNot Nothing Then
					tsr.Close()
					tsr.Dispose()
				End If
			End Try
		Else
			iResult = 0
		End If

		' Lets the form process pending messages after the read, whatever its outcome.
		Application.DoEvents()
		Return iResult

	End Function

	''' <summary>
	''' Reads the first four bytes only. A file shorter than four bytes keeps the ANSI default even
	''' if it starts with a two- or three-byte mark. Any failure opening or reading the file also
	''' keeps the default.
	''' </summary>
	Private Function GetEncoding(ByVal sPath As String) As System.Text.Encoding
		' ------------------------------------------------------
		' <summary>
		'   Try to get the encoding type for the given file. 
		'   Note - the default is ANSI </summary>
		'
		' <param name="sPath">  file path </param>
		'
		' <returns>
		'   Encoding type if successful/default </returns>
		' ------------------------------------------------------

		Dim fsFile As System.IO.FileStream = Nothing
		' An upper bound of 3 gives the four bytes the longest mark needs.
		Dim bBOM(3) As Byte
		Dim enc As Encoding = Encoding.Default

		If Files_General_IO.FileExists(sPath) Then

			Try
				fsFile = New System.IO.FileStream(sPath,
												   System.IO.FileMode.Open,
												   System.IO.FileAccess.Read,
												   System.IO.FileShare.Read)

				If fsFile.CanSeek Then
					If fsFile.Read(bBOM, 0, 4) = 4 Then
						'EF BB BF UTF-8 
						'FF FE UTF-16, little endian 
						'FE FF UTF-16, big endian 
						'00 00 FE FF UTF-32, big-endian 

						' Each mark keeps the file in its own encoding.
						If (bBOM(0) = &HEF AndAlso
							bBOM(1) = &HBB AndAlso
							bBOM(2) = &HBF) Then
							enc = Encoding.UTF8
						ElseIf (bBOM(0) = &HFF AndAlso
							bBOM(1) = &HFE) Then
							enc = Encoding.Unicode
						ElseIf (bBOM(0) = &HFE AndAlso
							bBOM(1) = &HFF) Then
							enc = Encoding.BigEndianUnicode
						ElseIf (bBOM(0) = &H0 AndAlso
							bBOM(1) = &H0 AndAlso
							bBOM(2) = &HFE AndAlso
							bBOM(3) = &HFF) Then
							enc = New UTF32Encoding(True, True)
						End If
					End If
				End If

			Catch ex As Exception
			Finally
				If fsFile IsNot Nothing Then
					fsFile.Close()
				End If
			End Try
		End If
		Return enc
	End Function

	''' <summary>
	''' With detection on, StreamReader only settles CurrentEncoding after the first Read. With no
	''' byte-order mark, including an empty file, the reported encoding stays UTF-8. This throws if
	''' the file cannot be opened; the callers here check existence first and call it inside their
	''' Try.
	''' </summary>
	Public Function GetFileEncoding(filePath As String) As Encoding
		Using reader As New IO.StreamReader(filePath, True)
			reader.Read()
			Return reader.CurrentEncoding
		End Using
	End Function

	''' <summary>
	''' Overwrites the file, backing it up as fBackupFiles directs and taking the encoding from the
	''' existing file.
	''' </summary>
	Friend Function WriteTextFile(ByVal sPath As String,
								  ByRef sFile As String) As Boolean
		' ------------------------------------------------------
		' <summary>
		'   write a string to a text file. </summary>
		'
		' <param name="sPath">    file path </param>
		' <param name="sFile">      string reference </param>
		'
		' <returns>
		'   false if unable to create path, true otherwise </returns>
		' ------------------------------------------------------

		Return WriteTextFile(sPath, sFile, False,
													   fBackupFiles, Nothing)

	End Function

	Friend Function WriteTextFile(ByVal sPath As String,
								  ByRef sFile As String,
								  ByRef bAppend As Boolean) As Boolean
		' ------------------------------------------------------
		' <summary>
		'   write a string to a text file. </summary>
		'
		' <param name="sPath">    file path </param>
		' <param name="sFile">		string reference </param>
		' <param name="bAppend">    true to append </param>
		'
		' <returns>
		'   false if unable to create path, true otherwise </returns>
		' ------------------------------------------------------

		Return WriteTextFile(sPath, sFile, bAppend,
											 fBackupFiles, Nothing)

	End Function

	''' <summary>
	''' Never appends.
	''' </summary>
	Friend Function WriteTextFile(ByVal sPath As String,
								  ByRef sFile As String,
								  ByVal fBackup As Integer) As Boolean
		' ------------------------------------------------------
		' <summary>
		'   write a string to a text file. </summary>
		'
		' <param name="sPath">    file path </param>
		' <param name="sFile">      string reference </param>
		' <param name="fBackup">    code to backup:
		'							-1 backs up file if file exists 
		'							 0 does not back up 
		'							 1 always backs up </param>
		'
		' <returns>
		'   false if unable to create path, true otherwise </returns>
		' ------------------------------------------------------

		Return WriteTextFile(sPath, sFile, False, fBackup)

	End Function

	Friend Function WriteTextFile(ByVal sPath As String,
								  ByRef sFile As String,
								  ByRef bAppend As Boolean,
								  ByVal fBackup As Integer) As Boolean
		' ------------------------------------------------------
		' <summary>
		'   write a string to a text file. </summary>
		'
		' <param name="sPath">    file path </param>
		' <param name="sFile">      string reference </param>
		' <param name="bAppend">    true to append </param>
		' <param name="fBackup">    code to backup:
		'						-1 backs up file if file exists 
		'						 0 does not back up 
		'						 1 always backs up </param>
		'
		' <returns>
		'   false if unable to create path, true otherwise </returns>
		' ------------------------------------------------------

		Return WriteTextFile(sPath, sFile, bAppend, fBackup, Nothing)
	End Function
	
	''' <summary>
	''' Nothing is written unless the backup step returns a non-negative result. OrElse skips
	''' BackupFile entirely when fBackup is 0. A failed backup or a failed write returns False. This
	''' overload does not create a missing folder, so a missing folder is reported as a write error.
	''' </summary>
	Friend Function WriteTextFile(sPath As String, ByRef sFile As String, ByRef bAppend As Boolean, fBackup As Integer, enc As Encoding) As Boolean
		' ------------------------------------------------------
		' <summary>
		'   write a string to a text file. </summary>
		'
		' <param name="sPath">    file path </param>
		' <param name="sFile">      string reference </param>
		' <param name="bAppend">    true to append </param>
		' <param name="fBackup">    code to backup:
		'						-1 backs up file if file exists 
		'						 0 does not back up 
		'						 1 always backs up </param>
		' <param name="enc">    Encoding type (Nothing to determine from file) </param>
		'
		' <returns>
		'   false if unable to create path, true otherwise </returns>
		' ------------------------------------------------------

		If fBackup = 0 OrElse
			Files_General_IO.BackupFile(sPath, fBackup > 0) >= 0 Then

			Try 
				' The encoding must be taken before WriteAllText replaces the content. A missing
				' file yields the ANSI default.
				If enc Is Nothing Then
					enc = GetEncoding(sPath)
				End If

				My.Computer.FileSystem.WriteAllText(sPath, sFile,
				 bAppend, enc)
				Return True

			Catch ex As Exception
				Files_General_IO.ExMessage("Unable to write", sPath, ex.Message, True)
			End Try
		End If
		Return False

	End Function

	''' <summary>
	''' Overwrites the file, with the backup taken as fBackupFiles directs.
	''' </summary>
	Friend Function WriteTextFile_List(ByVal sPath As String,
								  ByRef listFile As List(Of String)) As Boolean
		' ------------------------------------------------------
		' <summary>
		'   write a string to a text file. </summary>
		'
		' <param name="sPath">    file path </param>
		' <param name="listFile">      string list reference </param>
		'
		' <returns>
		'   false if unable to create path, true otherwise </returns>
		' ------------------------------------------------------

		Return WriteTextFile_List(sPath, listFile, False,
											fBackupFiles, Nothing)

	End Function

	''' <summary>
	''' Backs up only an existing file (-1), rather than using fBackupFiles as the two-argument form
	''' does.
	''' </summary>
	Friend Function WriteTextFile_List(ByVal sPath As String,
								  ByRef listFile As List(Of String),
								  ByVal bAppend As Boolean) As Boolean
		' ------------------------------------------------------
		' <summary>
		'   write a string to a text file. </summary>
		'
		' <param name="sPath">    file path </param>
		' <param name="listFile">      string list reference </param>
		' <param name="bAppend">    true to append </param>
		'
		' <returns>
		'   false if unable to create path, true otherwise </returns>
		' ------------------------------------------------------

		Return WriteTextFile_List(sPath, listFile, bAppend,
											   -1, Nothing)

	End Function

	Friend Function WriteTextFile_List(ByVal sPath As String,
								  ByRef listFile As List(Of String),
								  ByVal fBackup As Integer) As Boolean
		' ------------------------------------------------------
		' <summary>
		'   write a string to a text file. </summary>
		'
		' <param name="sPath">    file path </param>
		' <param name="listFile">      string list reference </param>
		' <param name="fBackup">    code to backup:
		'							-1 backs up file if file exists 
		'							 0 does not back up 
		'							 1 always backs up </param>
		'
		' <returns>
		'   false if unable to create path, true otherwise </returns>
		' ------------------------------------------------------

		Return WriteTextFile_List(sPath, listFile, False, fBackup, Nothing)

	End Function

	Friend Function WriteTextFile_List(ByVal sPath As String,
								  ByRef listFile As List(Of String),
								  ByVal bAppend As Boolean,
								  ByVal fBackup As Integer) As Boolean
		' ------------------------------------------------------
		' <summary>
		'   write a string to a text file. </summary>
		'
		' <param name="sPath">    file path </param>
		' <param name="listFile">       string list reference </param>
		' <param name="bAppend">          true to append </param>
		' <param name="fBackup">    code to backup:
		'							-1 backs up file if file exists 
		'							 0 does not back up 
		'							 1 always backs up </param>
		'
		' <returns>
		'   false if unable to create path, true otherwise </returns>
		' ------------------------------------------------------

		Return WriteTextFile_List(sPath, listFile, bAppend, fBackup, Nothing)

	End Function

	Friend Function WriteTextFile_List(ByVal sPath As String,
								  ByRef listFile As List(Of String),
								  ByVal fBackup As Integer,
								  ByVal enc As Encoding) As Boolean
		' ------------------------------------------------------
		' <summary>
		'   write a string to a text file. </summary>
		'
		' <param name="sPath">    file path </param>
		' <param name="listFile">       string list reference </param>
		' <param name="fBackup">    code to backup:
		'							-1 backs up file if file exists 
		'							 0 does not back up 
		'							 1 always backs up </param>
		' <param name="enc">    encoding type (Nothing to determine from file) </param>
		'
		' <returns>
		'   false if unable to create path, true otherwise </returns>
		' ------------------------------------------------------

		Return WriteTextFile_List(sPath, listFile, False, fBackup, enc)

	End Function

	''' <summary>
	''' Creates a missing folder before opening the writer. Every item, the last one included, is
	''' followed by the writer's line terminator (CRLF on Windows). Reading the file back with
	''' ReadTextFile_Line therefore gives one extra empty element. An empty list leaves an empty
	''' file when not appending.
	''' </summary>
	Friend Function WriteTextFile_List(ByVal sPath As String,
								  ByRef listFile As List(Of String),
								  ByVal bAppend As Boolean,
								  ByVal fBackup As Integer,
								  ByVal enc As Encoding) As Boolean
		' ------------------------------------------------------
		' <summary>
		'   write a string to a text file. </summary>
		'
		' <param name="sPath">    file path </param>
		' <param name="listFile">       string list reference </param>
		' <param name="bAppend">          true to append </param>
		' <param name="fBackup">    code to backup:
		'							-1 backs up file if file exists 
		'							 0 does not back up 
		'							 1 always backs up </param>
		' <param name="enc">    Encoding type (Nothing to determine from file) </param>
		'
		' <returns>
		'   false if unable to create path, true otherwise </returns>
		' ------------------------------------------------------

		Dim tsw As System.IO.StreamWriter = Nothing
		Dim bResult As Boolean = False

		If fBackup = 0 OrElse
			Files_General_IO.BackupFile(sPath, fBackup > 0) >= 0 Then

			Try
				Dim sFolder As String = System.IO.Path.GetDirectoryName(sPath)
				If Not Files_General_IO.FolderExists(sFolder) Then
					Files_General_IO.CreateFolder(sFolder)
				End If

				If enc Is Nothing Then
					enc = GetEncoding(sPath)
				End If

				' If a write fails partway, Finally still closes the writer, flushing what was
				' buffered, and the function returns False.
				tsw = My.Computer.FileSystem _
					.OpenTextFileWriter(sPath, bAppend, enc)

				For Each sLine As String In listFile
					tsw.WriteLine(sLine)
				Next

				bResult = True

			Catch ex As Exception
				Files_General_IO.ExMessage("Unable to write", sPath, ex.Message, True)

			Finally
				If tsw IsNot Nothing Then
					tsw.Close()
					tsw.Dispose()
				End If
			End Try
		End If
		Return bResult

	End Function

	''' <summary>
	''' doc must be an XmlDocument the caller created; it is loaded in place. The text is decoded
	''' first using the byte-order mark and then parsed from a string. An encoding named in the XML
	''' declaration therefore does not change how the bytes are read.
	''' </summary>
	Friend Function ReadXmlFile(ByVal sPath As String,
								ByRef doc As XmlDocument) As Integer
		' ------------------------------------------------------
		' <summary>
		'   Read an xml file into an XmlDocument. </summary>
		'
		' <param name="sPath">    file path </param>
		' <param name="doc">      retrieves the xml data </param>
		'
		' <returns>
		'   1 if successful,
		'   0 if file is not present,
		'   < 0 if an error </returns>
		' ------------------------------------------------------

		Dim iResult As Integer
		Dim tsr As System.IO.StreamReader = Nothing

		If Files_General_IO.FileExists(sPath) Then
			Try

				tsr = My.Computer.FileSystem _
					.OpenTextFileReader(sPath, GetFileEncoding(sPath))
				Dim sFile As String = tsr.ReadToEnd()

				' With no resolver, Load does not fetch external resources such as a referenced
				' DTD.
				doc.XmlResolver = Nothing
				doc.Load(New IO.StringReader(sFile))
				iResult = 1

			Catch ex As Exception
				Files_General_IO.ExMessage("Unable to read", sPath, ex.Message, True)
				iResult = -1

			Finally
				If tsr IsNot Nothing Then
					tsr.Close()
					tsr.Dispose()
				End If
			End Try
		Else
			iResult = 0
		End If

		Application.DoEvents()
		Return iResult

	End Function

	''' <summary>
	''' Same lookup as GetVarFromList: the name matches regardless of case, the first match wins,
	''' and surrounding quotes are removed from the value.
	''' </summary>
	Friend Function GetIniVar(ByVal sField As String,
										ByRef listVar As List(Of String)) As String
		' ------------------------------------------------------
		' <summary>
		'   Get a var from a list without changing case. </summary>
		'
		' <param name="listVar">  file lines in a string list </param>
		' <param name="sField">   the field to get </param>
		'
		' <returns>
		'   the value string if successful, otherwise "" </returns>
		' ------------------------------------------------------
		Return GetVarFromList(sField, listVar)
	End Function

	''' <summary>
	''' Replaces the last line that begins with sName and leaves earlier duplicates as they are. The
	''' test is a case-sensitive prefix test that does not look for "=". A new setting goes at the
	''' end of the whole list, not inside any section.
	''' </summary>
	Friend Sub UpdateIniFile(ByVal sName As String,
						   ByVal sValue As String,
						   ByRef listini As List(Of String))
		' -----------------------------------------------------------
		' <summary>
		'   Add or update a setting in an ini file list. </summary>
		'
		' <param name="sName">      string name of setting </param>
		' <param name="sValue">     value              string </param>
		' <param name="listini">    ini string list to be updated </param>
		' -----------------------------------------------------------

		'since we start from the bottom of the sect, we will encounter last occurance
		Dim iIndex As Integer = listini.Count - 1
		Do While iIndex >= 0
			If listini(iIndex).StartsWith(sName) Then
				listini(iIndex) = sName & "=" & sValue
				Exit Do
			End If
			iIndex -= 1
		Loop

		'If setting not found, add it at the end
		If iIndex < 0 Then
			listini.Add(sName & "=" & sValue)
		End If

	End Sub

	''' <summary>
	''' The name must be followed by optional spaces and then "=", so "Scale" does not match
	''' "ScaleMax=1". Matching ignores case and the first match wins, whereas UpdateIniFile changes
	''' the last one. A missing name and an empty value both return "".
	''' </summary>
	Friend Function GetVarFromList(ByVal sField As String,
								   ByRef listVar As List(Of String)) As String
		' ------------------------------------------------------
		' <summary>
		'   Get var from a list. </summary>
		'
		' <param name="listVar">  file lines in a string list </param>
		' <param name="sField">   the field to get </param>
		'
		' <returns>
		'   the value string if successful, otherwise "" </returns>
		' ------------------------------------------------------

		Dim n As Integer

		For n = 0 To listVar.Count - 1
			Dim sVar As String = CStr(listVar(n))
			If sVar.StartsWith(sField,
							   StringComparison.InvariantCultureIgnoreCase) AndAlso
				sVar.Substring(sField.Length).Trim().StartsWith("=") Then
				Return (GetStringValue(sVar, True))
			End If
		Next

		Return ""

	End Function

	''' <summary>
	''' Only the opening bracket is added. Without a closing "]" in sSection, any header that starts
	''' with it matches. The test ignores case and needs the bracket in the first column. An iStart
	''' at or past the end returns -1.
	''' </summary>
	Friend Function FindCfgSection(ByRef listCfg As List(Of String),
										 ByVal iStart As Integer,
										 ByVal sSection As String) As Integer
		' ------------------------------------------------------
		' <summary>
		'   Return the index of a section line. </summary>
		'
		' <param name="ByRef listCfg">  file lines in a string list </param>
		' <param name="iStart">     the index to start looking </param>
		' <param name="sSection">         the name of the section </param>
		'
		' <returns>
		'   the index of the line that starts the section
		'     or -1 if not found </returns>
		' ------------------------------------------------------

		If Not sSection.StartsWith("[") Then sSection = "[" & sSection
		Dim iIndex As Integer = iStart

		Do While iIndex <= listCfg.Count - 1
			If listCfg(iIndex).StartsWith(sSection,
										  StringComparison.OrdinalIgnoreCase) Then
				Exit Do
			End If
			iIndex += 1
		Loop

		If iIndex >= listCfg.Count Then
			iIndex = -1
		End If

		Return iIndex

	End Function

	''' <summary>
	''' The section runs to the line before the next line starting with "[", so trailing blank lines
	''' belong to it. Example: header at 3 and next header at 8 gives 7; with no later header in a
	''' 10-line list it gives 9.
	''' </summary>
	Friend Function FindCfgSectionEnd(ByRef listCfg As List(Of String),
									  ByVal iStart As Integer) As Integer
		' ------------------------------------------------------
		' <summary>
		'   Return the index of the last line of section. </summary>
		'
		' <param name="listCfg">  file lines in a string list </param>
		' <param name="iStart">     the index to start looking </param>
		'
		' <returns>
		'   the index of the last line in this section
		'   the file if second section missing </returns>
		' ------------------------------------------------------

		Dim iIndex As Integer = iStart + 1

		Do While iIndex <= listCfg.Count - 1
			If listCfg(iIndex).StartsWith("[") Then
				Exit Do
			End If
			iIndex += 1
		Loop

		Return iIndex - 1

	End Function

	''' <summary>
	''' A found item always has an index of at least 1, because the search starts after the header.
	''' When the item is not found, the result is the negative insertion point: the next header's
	''' index (or Count), moved back over the blank lines just before it. Example: header at 2,
	''' items at 3 and 4, blank at 5 and next header at 6 gives -5. 0 means sItem was empty or the
	''' section index was out of range.
	''' </summary>
	Friend Function FindCfgItem(ByRef listCfg As List(Of String),
									 ByVal nSectionIndex As Integer,
									 ByVal sItem As String) As Integer
		' ------------------------------------------------------
		' <summary>
		'   Return the index of a section item line. </summary>
		'
		' <param name="listCfg">  file lines in a string list </param>
		' <param name="nSectionIndex">     the index of the section start </param>
		' <param name="sItem">    the name of the item </param>
		'
		' <returns>
		'   the index of the item if found,
		'   the negative index of the next section (or end) if not </returns>
		' ------------------------------------------------------

		Dim iIndex As Integer = 0

		If sItem <> "" Then
			If (nSectionIndex >= 0) And
				(nSectionIndex <= listCfg.Count - 1) Then

				iIndex = nSectionIndex + 1
				Do While iIndex <= listCfg.Count - 1
					If listCfg(iIndex).StartsWith(sItem, StringComparison.OrdinalIgnoreCase) Then
						' An empty trim array trims whitespace, so "Item = 1" and "Item=1" both
						' match while "ItemX=1" does not.
						If listCfg(iIndex).Substring(sItem.Length).TrimStart(New Char() {}).StartsWith("=") Then
							Exit Do
						End If
					End If
					If listCfg(iIndex).StartsWith("[") Then
						Exit Do
					End If
					iIndex += 1
				Loop

				If iIndex < listCfg.Count AndAlso Not listCfg(iIndex).StartsWith("[") Then
					Return iIndex
				End If

				' find the first blank line preceding the section start
				' this is where the item should go
				Do While iIndex < listCfg.Count AndAlso
					(iIndex >= 1 AndAlso listCfg(iIndex - 1).Trim() = "")
					iIndex -= 1
				Loop

				' At the end of the list no blank lines are skipped back over, so a missing item
				' in the last section gives -Count.
				iIndex = -iIndex
			End If
		End If

		Return iIndex

	End Function

	Friend Function GetCfgItem(ByRef listCfg As List(Of String),
									   ByVal iSectionIndex As Integer,
									   ByVal sItem As String) As String
		' ------------------------------------------------------
		' <summary>
		'   Get an item from a section. </summary>
		'
		' <param name="listCfg">  file lines in a string list </param>
		' <param name="iSectionIndex">     the index of the section start </param>
		' <param name="sItem">    the name of the item </param>
		'
		' <returns>
		'   the value string if successful, otherwise "" </returns>
		' -------------------------------------------------------
		Return GetCfgItem(listCfg, iSectionIndex, sItem, False)

	End Function

	''' <summary>
	''' Example: "Scale = 2.5 // m" gives "2.5". A "//" without a space before it stays in the
	''' value.
	''' </summary>
	Friend Function GetCfgItem(ByRef listCfg As List(Of String),
									   ByVal iSectionIndex As Integer,
									   ByVal sItem As String,
									   ByVal bMayBeQuoted As Boolean) As String
		' ------------------------------------------------------
		' <summary>
		'   Get an item from a section. </summary>
		'
		' <param name="listCfg">  file lines in a string list </param>
		' <param name="iSectionIndex">     the index of the section start </param>
		' <param name="sItem">    the name of the item </param>
		' <param name="bMayBeQuoted">     true if the entry could be quoted </param>
		'
		' <returns>
		'   the value string if successful, otherwise "" </returns>
		' ------------------------------------------------------

		Dim iItemIndex As Integer
		Dim sResult As String

		If iSectionIndex >= 0 Then
			iItemIndex = FindCfgItem(listCfg, iSectionIndex, sItem)
			If iItemIndex > 0 Then
				sResult = listCfg(iItemIndex)

				' Found item lines always contain "=", so this keeps the text after the first one.
				sResult = sResult.Substring((sResult & "= ").IndexOf("=") + 1)

				' Appending the marker makes IndexOf return the full length when the marker is
				' absent, so nothing is cut.
				sResult = sResult.Substring(0, (sResult & vbCrLf).IndexOf(vbCrLf))

				sResult = sResult.Substring(0, (sResult & " //").IndexOf(" //")).Trim()

				If bMayBeQuoted Then
					' StripQuotes changes sResult in place; its return value is not needed here.
					StripQuotes(sResult)
				End If

				Return sResult.Trim()
			End If
		End If

		Return ""

	End Function
   
	''' <summary>
	''' Returns the trimmed name left of the first "=", not the value. A line with no "=", or one
	''' starting with "=", gives "".
	''' </summary>
	Friend Function GetCfgVarName(ByRef sCfg As String) As String
		' ------------------------------------------------------
		' <summary>
		'   Get var from line. </summary>
		'
		' <param name="sCfg">     a line from the config file </param>
		'
		' <returns>
		'   the value string if successful, otherwise "" </returns>
		' ------------------------------------------------------

		Dim r As Integer = sCfg.IndexOf("=")
		If r > 0 Then
			Return sCfg.Substring(0, r).Trim()
		End If
		Return ""

	End Function

	''' <summary>
	''' Without bQuoted, or without a leading quote, the value is the whole trimmed text after the
	''' first "=", any trailing comment included. With a leading quote it stops at the next quote:
	''' key = "a b" c gives a b. A line with no "=", or an opening quote with no closing one, gives
	''' "".
	''' </summary>
	Friend Function GetStringValue(ByVal sLine As String,
								   ByVal bQuoted As Boolean) As String
		' ------------------------------------------------------
		' <summary>
		'   Get a text value from a line of a config file. </summary>
		' 
		' <param name="sLine">    a line from the config </param>
		' <param name="bQuoted">      true if .cfg value can be in quotes </param>
		'
		' <returns>
		'   the value string if successful, otherwise "" </returns>
		' -------------------------------------------------------

		Dim iStart, iEnd As Integer

		' find the equals
		iStart = sLine.IndexOf("=")

		If iStart >= 0 Then
			sLine = sLine.Substring(iStart + 1).Trim()

			iStart = 0
			iEnd = sLine.Length
			If bQuoted Then

				If sLine.StartsWith("""") Then
					iStart = 1
					iEnd = sLine.Substring(1).IndexOf("""") + 1
				End If
			End If

		End If

		If (iStart >= 0) And (iEnd > iStart) Then
			Return (sLine.Substring(iStart, iEnd - iStart)).Trim()
		Else
			Return ""
		End If

	End Function

	''' <summary>
	''' Changes sItem in place and returns it. A closing quote is removed only after a leading one,
	''' and spaces are trimmed only when both are present: " a" in quotes gives "a", while a lone
	''' leading quote before " a" leaves " a".
	''' </summary>
	Friend Function StripQuotes(ByRef sItem As String) As String
		' ------------------------------------------------------
		' <summary>
		'   Strip leading/trailing quotes. </summary>
		'
		' <param name="sItem">    the item to change </param>
		'
		' <returns>
		'   the stripped value </returns>
		' ------------------------------------------------------

		If sItem.StartsWith("""") Then
			sItem = sItem.Substring(1)
			If sItem.EndsWith("""") Then
				sItem = sItem.Substring(0, sItem.Length - 1).Trim()
			End If
		End If

		Return sItem

	End Function

	''' <summary>
	''' Val reads leading numeric text with "." as the decimal point whatever the culture and stops
	''' at the first other character. "12.5 m" gives 12.5, and "" gives 0.
	''' </summary>
	Friend Function GetNumericValue(ByRef sLine As String,
									ByVal bQuoted As Boolean) As Double
		' ------------------------------------------------------
		' <summary>
		'   Get a value from a line of a config file. </summary>
		' 
		' <param name="sLine">    a line from the config </param>
		' <param name="bQuoted">      true if .cfg value can be in quotes </param>
		'
		' <returns>
		'   the value as a double
		'</returns>
		' ------------------------------------------------------

		Return Val(GetStringValue(sLine, bQuoted))

	End Function

	''' <summary>
	''' Val never fails on text, so non-numeric input gives 0 without a message. Only an
	''' out-of-range number reaches the error report.
	''' </summary>
	Friend Function MakeInt(ByVal sNumber As String,
								ByVal sErrMsg As String) As Integer
		' ----------------------------------------------------
		' <summary>
		'   Return 0 if the number is non-numeric or to a null string </summary>
		'
		' <param name="sNumber">      the numeric string </param>
		' <param name="sErrMsg">      error msg name </param>
		'
		' <returns>integer </returns>
		' ----------------------------------------------------

		Return MakeInt(Val(sNumber), sErrMsg)

	End Function

	''' <summary>
	''' CInt rounds halves to the nearest even number: 2.5 gives 2 and 3.5 gives 4. A value outside
	''' the Integer range throws and returns 0. The message is shown unless sErrMsg is "", and a
	''' name starting with "*" is replaced by a generic one.
	''' </summary>
	Friend Function MakeInt(ByVal dNumber As Double,
								ByVal sErrMsg As String) As Integer
		' ----------------------------------------------------
		' <summary>
		'   Return 0 if the number is non-numeric </summary>
		'
		' <param name="dNumber">      the numeric value </param>
		' <param name="sErrMsg">      error msg name </param>
		'
		' <returns>integer </returns>
		' ----------------------------------------------------

		Try
			Return CInt(dNumber)
		Catch ex As System.Exception
			If sErrMsg <> "" Then
				If sErrMsg.StartsWith("*") Then sErrMsg = "The entered value"
				Files_General_IO.ExMessage(sErrMsg &
							" is/contains an invalid numeric quantity.", "", ex.Message)
			End If

			Return 0
		End Try

	End Function

End Module
