' Wraps the Windows Forms open, save and folder dialogs and the My.Computer.FileSystem calls in
' helpers that show failures through ExMessage message boxes and hand back flags or status codes.
' The dialog functions build their filters with MakeFileFilter from a template prefix and an
' extension. They return the chosen folder through ByRef directory arguments, using ParseFilePath
' or GetDirectoryName, so the next dialog opens where the last one ended. FileExists and
' FolderExists gate the copy, move, delete, rename and backup helpers, so a missing item usually
' yields 0 or False without a message. The module-wide fBackupFiles value is read by both
' MakeFileFilter and BackupFile and decides whether backups are offered, made, or replaced by
' deletion.
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports System.Text.RegularExpressions

Module Files_General_IO

    ' File type filters
    Friend Const TEMPLATE_ALL As String = ""
    ''' <summary>
    ''' Each template name serves both as the expected file-name prefix, as in Flightplans_x.txt,
    ''' and as the label in dialog filters. MakeFileFilter treats the empty TEMPLATE_ALL as the case
    ''' that offers every source type in one entry.
    ''' </summary>
    Friend Const TEMPLATE_AIRCRAFT As String = "Aircraft"
    Friend Const TEMPLATE_AIRPORTS As String = "Airports"
    Friend Const TEMPLATE_FLIGHTPLANS As String = "Flightplans"
    Friend Const TEMPLATE_CFG As String = "AIFPCfg"
    Friend Const TEMPLATE_TRAFFIC As String = "Traffic"

    ''' <summary>
    ''' Backup mode shared by MakeFileFilter and BackupFile. Above zero, BackupFile makes .bak
    ''' copies. Below zero, it sends the file to the Recycle Bin instead. At zero it does neither.
    ''' The .bak filter entry is offered only while the value is zero or less.
    ''' </summary>
    Friend fBackupFiles As Integer = 0

    '--------------------------------------------------------------------------------
    '   'OPEN' dialog box.
    '      RUN      GetFileToOpen        select and open file
    '--------------------------------------------------------------------------------

    Friend Function GetFileToOpen(ByRef sInitialDirectory As String,
                               ByVal bUpdate As Boolean,
                               ByVal sTemplate As String,
                               ByVal sType As String,
                               ByRef sTitle As String) As String

        ' Shows an open dialog filtered by template and extension. It returns the chosen full
        ' path, or an empty string on cancel or failure. With bUpdate set, sInitialDirectory is
        ' rewritten to the chosen file's folder so the next call opens there.
        Dim odlgFile As New System.Windows.Forms.OpenFileDialog
        Dim sFileName As String = ""
        Dim xDiag As Exception

        Try

            ' A missing or empty folder leaves the dialog at its own default location instead of
            ' failing.
            If FolderExists(sInitialDirectory) Then odlgFile.InitialDirectory = sInitialDirectory

            Try
                ' The extension may come with or without its dot. MakeFileFilter expects it bare,
                ' so ".txt" becomes "txt".
                If sType.StartsWith(".") Then sType = sType.Substring(1)
                odlgFile.Filter = MakeFileFilter(sTemplate, sType)
                If sTitle <> "" Then odlgFile.Title = sTitle
                If odlgFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    sFileName = odlgFile.FileName
                    If bUpdate Then
                        ' Only the directory argument is supplied, so ParseFilePath fills just
                        ' sInitialDirectory with the folder part, e.g. "C:\FP\Flightplans_a.txt"
                        ' sets it to "C:\FP".
                        ParseFilePath(sFileName, sInitialDirectory)
                    End If
                Else
                    sFileName = ""
                End If

            Catch xDiag
                ' Any error while setting the filter or showing the dialog lands here, and
                ' sFileName keeps whatever it held before.
                ExMessage("Unable to open selected file.", "", xDiag.Message, True)
            End Try

        Catch ex As Exception
            ' The outer handler reports only an access message that names the starting folder.
            MsgBox("Your access privileges do not include """ & sInitialDirectory & """. If you are not the Administrator, try running as Administrator.")

        End Try
        ' Disposal happens on every path that reaches this point, including after either handler
        ' has run.
        odlgFile.Dispose()
        Return sFileName

    End Function

    ''' <summary>
    ''' Overload for a picker tied to a text box. The caller supplies a ready-made filter string and
    ''' says whether the file must exist. The chosen folder is always written back to sInitialDir,
    ''' and the text box, when given, shows the chosen path. On cancel, the text box's current text
    ''' is returned, so the caller's field keeps its previous value instead of being cleared.
    ''' </summary>
    Friend Function GetFileToOpen(ByRef tbPath As TextBox,
                                  ByRef sInitialDir As String,
                                  ByVal sFilter As String,
                                  ByVal bCheckExists As Boolean,
                                  ByRef sTitle As String) As String

        Dim odlgFile As New OpenFileDialog

        Dim sFileName As String
        '------------------------------------------------------------
        odlgFile.InitialDirectory = sInitialDir
        ' sFilter must already use the dialog's alternating "label|pattern" format, like the
        ' strings MakeFileFilter builds.
        odlgFile.Filter = sFilter
        odlgFile.CheckFileExists = bCheckExists
        If sTitle <> "" Then odlgFile.Title = sTitle

        If odlgFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
            sFileName = odlgFile.FileName
            If sFileName <> "" Then
                ' Here the folder is written back unconditionally, unlike the first overload,
                ' where bUpdate decides.
                ParseFilePath(sFileName, sInitialDir)
                If tbPath IsNot Nothing Then tbPath.Text = sFileName
            Else
                sFileName = ""
            End If

            odlgFile.Dispose()
        Else
            If tbPath IsNot Nothing Then
                sFileName = tbPath.Text
            Else
                sFileName = ""
            End If
        End If

        Return sFileName

    End Function

    '--------------------------------------------------------------------------------
    '   Builds the filter string for the open and save dialog boxes.
    '--------------------------------------------------------------------------------
    Friend Function MakeFileFilter(ByVal sTemplate As String, ByVal sType As String) As String

        ' Builds a dialog filter of description and pattern parts joined by '|', always ending
        ' with the "All files" pair. A leading '*' in sType builds a combined source-files entry
        ' from the template. "cfg" and "csv" give fixed entries. Any other non-empty type gives a
        ' template entry, an optional .bak entry and an all-of-that-type entry. An empty sType
        ' yields only "All files (*.*)|*.*".
        Dim sMask As String
        Dim sFilter As String = ""

        ' Worked case: sTemplate "Aircraft" with sType "*" gives "Aircraft/Traffic Files
        ' (Aircraft*.txt; *.bgl)|Aircraft*.txt;Traffic*.bgl|Aircraft files
        ' (Aircraft*.txt)|Aircraft*.txt|Traffic files (Traffic*.bgl)|Traffic*.bgl|All files
        ' (*.*)|*.*".
        If sType.StartsWith("*") Then
            If sTemplate = "" Then
                sFilter = "AIFP Source Files (Flightplans*.txt;Traffic*.bgl; *.zip"
            ElseIf sTemplate = TEMPLATE_AIRCRAFT Then
                sFilter = "Aircraft/Traffic Files (Aircraft*.txt; *.bgl"
            Else
                sFilter = "FP Text Files (Flightplans*.txt; *.zip"
            End If
            If sTemplate = TEMPLATE_AIRCRAFT Then
                sFilter += ")|Aircraft*.txt;"
            Else
                sFilter += ")|Flightplans*.txt;"
            End If
            ' These tests read the description already written, so the .bgl and .zip patterns are
            ' added to the first entry only when the chosen description mentions them. The
            ' patterns in that entry are separated by ';', the dialog's syntax for several
            ' patterns in one entry.
            If sFilter.IndexOf("*.bgl") >= 0 Then sFilter += "Traffic*.bgl"
            If sFilter.IndexOf("*.zip") >= 0 Then sFilter += ";*.zip"
            ' The second entry narrows to the template's own text files, such as
            ' "Flightplans*.txt". With the empty template it becomes plain "*.txt".
            sMask = sTemplate & "*.txt"
            sFilter = sFilter & "|" & sTemplate & " files (" & sMask & ")|" & sMask
            ' The accumulated string still holds the first entry's description, so the extra
            ' single-type Traffic and Compressed entries appear only for the templates whose
            ' description named those types.
            If sFilter.IndexOf("*.bgl") >= 0 Then
                sMask = "Traffic*.bgl"
                sFilter = sFilter & "|Traffic files (" & sMask & ")|" & sMask
            End If
            If sFilter.IndexOf("*.zip") >= 0 Then
                sMask = "*.zip"
                sFilter = sFilter & "|Compressed files (" & sMask & ")|" & sMask
            End If
        ElseIf sType.Equals("cfg", StringComparison.OrdinalIgnoreCase) Then
            sFilter = "FS Config files (*.cfg)|*.cfg"
        ElseIf sType.Equals("csv", StringComparison.OrdinalIgnoreCase) Then
            sFilter = "CSV files (*.csv)|*.csv"
        ElseIf sType <> "" Then
            ' Worked case: sTemplate "Flightplans", sType "txt" and fBackupFiles 0 give
            ' "Flightplans files (Flightplans*.txt)|Flightplans*.txt|Backup files
            ' (Flightplans*.bak)|Flightplans*.bak|All .txt files (*.txt)|*.txt", before the
            ' closing "All files" pair is appended.
            sFilter = sTemplate & "*." & sType
            sFilter = sTemplate & " files (" & sFilter & ")|" & sFilter
            ' Backup files are listed only while fBackupFiles is zero or below, and never for the
            ' Traffic template.
            If fBackupFiles <= 0 And Not sTemplate = TEMPLATE_TRAFFIC Then
                sFilter = sFilter & "|Backup files (" & sTemplate & "*.bak)|" & sTemplate & "*.bak"
            End If
            ' For compiled bgl files the template entry stands alone, with no separate all-of-type
            ' entry.
            If Not sType.Equals("bgl", StringComparison.OrdinalIgnoreCase) Then
                sFilter = sFilter & "|All ." & sType & " files (*." & sType & ")|*." & sType
            End If
        End If
        ' The separator is inserted only when something precedes the catch-all pair, so an empty
        ' filter still yields one valid pair.
        If sFilter <> "" Then sFilter += "|"
        Return sFilter & "All files (*.*)|*.*"

    End Function

    ''' <summary>
    ''' Callback run on the save dialog's chosen path. It returns the path to use, possibly changed,
    ''' or an empty string to abandon the save. CheckSaveFileName_Standard also takes a template, so
    ''' it fits this delegate only through a wrapper that supplies one.
    ''' </summary>
    Public Delegate Function CheckSaveFileName(ByVal sFile As String) As String
    'prepend filenames with sTemplate if not already there.

    Public Function CheckSaveFileName_Standard(ByVal sPath As String,
                                               ByVal sTemplate As String) As String
        ' Enforces the template prefix convention on a save path. When the bare file name does not
        ' start with sTemplate (case ignored), the user chooses to prepend "Template_", keep the
        ' name, or cancel. The result is the original path, the prefixed path, or an empty string.
        ' For example, "C:\FP\mine.txt" with template "Aircraft" and a Yes answer becomes
        ' "C:\FP\Aircraft_mine.txt".
        Dim iResponse As Integer
        Dim sType As String
        Dim sFileName As String
        Dim sDirectory As String = ""

        ' sFileName must be non-Nothing for ParseFilePath to fill it. With no type argument, the
        ' name comes back with its extension, e.g. "mine.txt".
        sFileName = ""
        ParseFilePath(sPath, sDirectory, sFileName)
        If Not sFileName.StartsWith(sTemplate,
                                        StringComparison.OrdinalIgnoreCase) Then
            If sTemplate = TEMPLATE_FLIGHTPLANS Then
                ' For flight plans, Yes means saving the plan alone under the typed name, so the
                ' answer is turned into No, which leaves sPath unchanged. No leads to a second
                ' question about prepending.
                iResponse = MsgBox("Companion aircraft and airport files cannot be saved under this name.  Do you wish to save just the flight plan file?",
                                   MsgBoxStyle.YesNo)
                ' MsgBox returns MsgBoxResult values, which share their numbers with DialogResult
                ' Yes, No and Cancel, so these comparisons work across the two enumerations.
                If iResponse = DialogResult.No Then
                    iResponse = MsgBox("Prepend entered file name with """ & sTemplate & "_""?",
                                       MsgBoxStyle.YesNoCancel)
                ElseIf iResponse = DialogResult.Yes Then
                    iResponse = MsgBoxResult.No
                End If
            Else
                ' The prompt names the kind of file: Traffic files are called compiled, and the
                ' others are called text files named after the template, e.g. "aircraft text".
                If sTemplate = TEMPLATE_TRAFFIC Then
                    sType = "compiled traffic"
                Else
                    sType = sTemplate.ToLower & " text"
                End If
                iResponse = MsgBox("By convention, " & sType & " files have names begining with """ _
                                & sTemplate & """.  Do you wish this name to be prepended?",
                                MsgBoxStyle.YesNoCancel)
            End If
            ' Cancel returns an empty path, which GetFileForSave passes on as a cancelled save. No
            ' falls through and keeps the typed path.
            If iResponse = DialogResult.Cancel Then
                sPath = ""
            ElseIf iResponse = DialogResult.Yes Then
                ' The separator is added only when there is a folder, so a bare "mine.txt" becomes
                ' "Aircraft_mine.txt".
                If sDirectory <> "" Then sDirectory += "\"
                sPath = sDirectory & sTemplate & "_" & sFileName
            End If
        End If
        Return sPath
    End Function

    ''' <summary>
    ''' Signatures for per-file and per-folder callbacks. Each receives the path by reference, so
    ''' the callee may alter it, and returns an integer result.
    ''' </summary>
    Delegate Function ProcessQualify_File(ByRef sPath As String) As Integer
    Delegate Function ProcessQualify_Dir(ByRef sPath As String) As Integer

    '--------------------------------------------------------------------------------
    '   'BROWSE' dialog box.
    '      RUN      BrowseFolders(initialfolder) returns "" or folder
    '--------------------------------------------------------------------------------
    Friend Function BrowseFolders(ByRef sInitialDirectory As String,
                               ByRef sDescription As String) As String

        ' Shows a folder picker starting at sInitialDirectory and returns the selected folder, or
        ' an empty string on cancel or error. Unlike GetFileToOpen, it does not write the choice
        ' back to sInitialDirectory.
        Dim odlgFolder As New System.Windows.Forms.FolderBrowserDialog
        Dim sFolderPath As String = ""

        If sDescription <> "" Then odlgFolder.Description = sDescription

        Try
            ' An error while setting the starting folder or showing the dialog is reported as an
            ' access problem with that folder.
            odlgFolder.SelectedPath = sInitialDirectory
            If odlgFolder.ShowDialog() = Windows.Forms.DialogResult.OK Then
                sFolderPath = odlgFolder.SelectedPath
            End If
        Catch ex As Exception
            MsgBox("Your access privileges do not include """ & sInitialDirectory & """. If you are not the Administrator, try running as Administrator.")
        End Try
        odlgFolder.Dispose()
        Return sFolderPath

    End Function

    '--------------------------------------------------------------------------------
    '   'SAVE AS' dialog box.
    '      RUN      sn = GetFileForSave(...). returns "" if cancel;
    '               sn is a fully qualified filename
    '
    '   This function asks for and returns a filename. It does not run a SAVE; it
    '   just gets a filename.
    '--------------------------------------------------------------------------------
    Friend Function GetFileForSave(ByRef sInitialDirectory As String,
                                    ByVal bUpdate As Boolean,
                                    ByVal sInitialFile As String,
                                    ByVal sTemplate As String,
                                    ByRef sType As String,
                                    ByVal bOverwrite As Boolean,
                                    ByRef callForCheck As CheckSaveFileName,
                                    ByRef sTitle As String) As String

        ' Shows a save dialog and returns the chosen full path, passed through callForCheck when
        ' one is given. It returns an empty string if the user cancels or the check rejects the
        ' name. Nothing is written to disk here. Overwrite prompting follows bOverwrite, and with
        ' bUpdate the chosen folder is written back to sInitialDirectory.
        Dim odlgFile As New System.Windows.Forms.SaveFileDialog
        Dim sFileName As String

        odlgFile.InitialDirectory = sInitialDirectory
        odlgFile.OverwritePrompt = bOverwrite
        ' RestoreDirectory puts the process's current directory back after the dialog closes, so
        ' later relative paths do not depend on where the user browsed.
        odlgFile.RestoreDirectory = True

        If sTitle <> "" Then odlgFile.Title = sTitle

        ' sType is ByRef, so the caller also sees the extension with its dot removed.
        If sType.StartsWith(".") Then sType = sType.Substring(1)
        ' DefaultExt lets the dialog append the extension when the user types a name without one.
        If sType <> "" Then odlgFile.DefaultExt = sType
        odlgFile.Filter = MakeFileFilter(sTemplate, sType)
        If sInitialFile <> "" Then
            odlgFile.FileName = sInitialFile
        Else
            ' With no suggested name, the box starts with the template prefix, e.g.
            ' "Flightplans_", steering the user toward the naming convention.
            odlgFile.FileName = sTemplate & "_"
        End If
        sFileName = ""
        If odlgFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
            sFileName = odlgFile.FileName
            ' The check may rename the path or clear it. A cleared result skips the folder update
            ' below and reaches the caller as a cancel.
            If callForCheck IsNot Nothing Then sFileName = callForCheck(sFileName)
            If bUpdate AndAlso sFileName <> "" Then sInitialDirectory = System.IO.Path.GetDirectoryName(sFileName)
        End If
        odlgFile.Dispose()
        Return sFileName

    End Function

    '--------------------------------------------------------------------------------
    '   PATH PARSE:
    '      Run   ParseFilePath (path, folder, fn)         returns folder path & fn
    '      Run   ParseFilePath (path, folder)              returns folder path
    '--------------------------------------------------------------------------------
    Friend Sub ParseFilePath(ByRef sPath As String,
                              ByRef sDirectory As String,
                              Optional ByRef sFileName As String = Nothing,
                              Optional ByRef sFileType As String = Nothing)

        ' Splits a path into folder, name and extension. Only the ByRef arguments the caller
        ' supplied are filled, because an omitted Optional ByRef string arrives as Nothing. A
        ' caller that wants a part must pass a non-Nothing string, even an empty one. When
        ' sFileType is omitted, the extension stays on the name: "C:\FP\a.txt" gives "C:\FP" and
        ' "a.txt", or "C:\FP", "a" and "txt" when all three are supplied.
        Dim sFileType_ As String
        Dim sFileName_ As String
        '--------------------------------------------------------------------------------

        If sPath <> "" Then
            sFileType_ = Path.GetExtension(sPath)
            ' GetExtension includes the leading dot, so ".txt" is trimmed to "txt". A name without
            ' an extension keeps the empty string.
            If sFileType_ <> "" Then sFileType_ = sFileType_.Substring(1)
            sFileName_ = Path.GetFileNameWithoutExtension(sPath)
            If sFileName IsNot Nothing Then sFileName = sFileName_
            If sFileType IsNot Nothing Then
                sFileType = sFileType_
            Else
                If sFileName IsNot Nothing Then
                    ' The type is not returned on its own here, so it is put back on the name and
                    ' no part of the path is lost.
                    If sFileType_ <> "" Then sFileName = sFileName & "." & sFileType_
                End If
            End If
            ' GetDirectoryName returns the folder without a trailing separator.
            If sDirectory IsNot Nothing Then sDirectory = Path.GetDirectoryName(sPath)
        Else
            ' An empty path clears every supplied part, so values from an earlier call are not
            ' left in place.
            If sFileType IsNot Nothing Then sFileType = ""
            If sFileName IsNot Nothing Then sFileName = ""
            If sDirectory IsNot Nothing Then sDirectory = ""
        End If

    End Sub

    'Determine the last element in a filename path.
    '--------------------------------------------------------------------------------
    Friend Function GetLastPathElement(ByRef sPath As String) As String
        '==================================================================
        'IN:   sPath - a folder, filepath or blank
        'OUT:  "" if input is empty, otherwise the last element
        '          in the fully qualified path name
        '      ie- "c:\windows\system32" yields "system32"
        '      if input = "temp" then output = temp
        '      if input = "newfolder\temp" then output = temp
        '==================================================================
        '--------------------------------------------------------------------------------

        If sPath = "" Then
            Return ""
        Else
            ' GetFileName returns the text after the last separator, so a path that ends in a
            ' separator, such as "c:\temp\", yields an empty string.
            Return Path.GetFileName(sPath)
        End If

    End Function

    'Determine the folder element in a filename path.
    '--------------------------------------------------------------------------------
    Friend Function GetFileFolder(ByRef sPath As String) As String
        '==================================================================
        'OUT:  "" if input is empty, otherwise the folder element
        '      ie "c:\windows\system32\sounds" yields "c:\windows\system32"
        '         if input = "temp" then output = ""
        '         if input = "newfolder\temp" then output = newfolder
        '==================================================================
        '--------------------------------------------------------------------------------
        Dim sFolder As String

        If sPath <> "" Then
            sFolder = Path.GetDirectoryName(sPath)
            ' GetDirectoryName returns Nothing for a root such as "C:\". That is turned into an
            ' empty string so callers can concatenate without a null check.
            If sFolder Is Nothing Then sFolder = ""
        Else
            sFolder = ""
        End If
        Return sFolder

    End Function

    'Determine the file type element in a filename path.
    '--------------------------------------------------------------------------------
    Friend Function GetFileType(ByRef sPath As String) As String
        '==================================================================
        'OUT:  file type element, or "" if input is empty or has no file type.
        '==================================================================
        '--------------------------------------------------------------------------------
        Dim sFileType As String

        If sPath <> "" Then
            ' GetExtension gives an empty string when there is no dot. So "readme" gives "", and
            ' "a.tar.gz" gives "gz" once the dot is trimmed.
            sFileType = Path.GetExtension(sPath)
            If sFileType Is Nothing Then sFileType = ""
            If sFileType.StartsWith(".") Then sFileType = sFileType.Substring(1)
        Else
            sFileType = ""
        End If
        Return sFileType

    End Function

    ''' <summary>
    ''' Strips a known prefix from the bare file name and returns the rest, keeping the extension
    ''' only when bFileType is set. For "C:\FP\Flightplans_abc.txt" and prefix "Flightplans", the
    ''' result is "_abc.txt", or "_abc" without the type. A name that does not start with the prefix
    ''' comes back whole but without its extension. An empty prefix returns an empty string.
    ''' </summary>
    Friend Function UniquePartOfFilename(ByRef sPath As String,
                                         ByVal sStartsWith As String,
                                         ByVal bFileType As Boolean) As String
        '----------------------------------------------------------------
        ' Does not require existence of file.

        Dim ip As Integer
        Dim sFilename As String = "", sType As String = ""

        If sStartsWith <> "" Then
            sFilename = GetLastPathElement(sPath)
            ' The last dot marks the extension, so "a.b.txt" splits into "a.b" and ".txt", with
            ' the dot kept on sType.
            ip = sFilename.LastIndexOf(".")
            If ip >= 0 Then
                If bFileType Then sType = sFilename.Substring(ip)
                sFilename = sFilename.Substring(0, ip)
            End If
            If sFilename.StartsWith(sStartsWith, StringComparison.OrdinalIgnoreCase) Then
                sFilename = sFilename.Substring(sStartsWith.Length) & sType
            End If
        End If

        Return sFilename

    End Function

    Friend Function GetFolder(ByVal sPath As String) As String
        '----------------------------------------------------------------
        ' Does not check existence of directory or path.

        Dim ip As Integer

        ip = sPath.LastIndexOfAny({"\"c, Path.DirectorySeparatorChar})
        ' Backslash and the system's separator count. Without one, the text before a drive colon
        ' is returned, so "C:\a\b.txt" gives "C:\a" and "C:file.txt" gives "C".
        If ip < 0 Then ip = sPath.IndexOf(":")
        If ip >= 0 Then
            Return sPath.Substring(0, ip)
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Removes, rather than replaces, every character the platform forbids in file names, including
    ''' path separators, so "a/b" becomes "ab" and the result is a single name. An empty input
    ''' returns an empty string.
    ''' </summary>
    Friend Function MakeValidFolderName(ByVal sName As String) As String
        '----------------------------------------------------------------

        Dim listIllegalChars() As Char
        Dim i As Integer

        listIllegalChars = Path.GetInvalidFileNameChars
        ' The loop runs from the end so that removing a character does not shift the positions
        ' still to be checked.
        For i = sName.Length - 1 To 0 Step -1
            If listIllegalChars.Contains(sName(i)) Then
                sName = sName.Substring(0, i) & sName.Substring(i + 1)
            End If
        Next

        Return sName

    End Function

    '--------------------------------------------------------------------------------
    '   +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '   FILE/FOLDER MANAGEMENT
    '   ======================
    '   CreateFolder
    '   DeleteFolder
    '
    '   FileExists            - see if a file exists.
    '   FolderExists          - boolean tests if a folder exists.
    '
    '   CopyFile(ToFolder)  - copy file
    '   DeleteFiles         - delete files
    '   MoveFiles           - move files
    '
    '   BackupFile(s)        (creates .bak backups)
    '
    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '--------------------------------------------------------------------------------
    '   CHECK FILE & FOLDER EXISTENCE
    '--------------------------------------------------------------------------------
    '   See if file or folder exists.
    '--------------------------------------------------------------------------------
    Friend Function FileExists(ByRef sPath As String) As Boolean
        ' Quiet form: returns False with no message for a missing, empty or inaccessible path.
        Return FileExists(sPath, False)
    End Function

    ''' <summary>
    ''' An empty path returns False without a message. With bMsg set, a missing file or an access
    ''' error is shown, but the result is still just True or False and nothing is thrown.
    ''' </summary>
    Friend Function FileExists(ByRef sPath As String, ByVal bMsg As Boolean) As Boolean
        '================================================================
        'OUT       True if file exists
        '          False if file dosen't exist (no error condition)
        '================================================================

        Dim bFileExists As Boolean = False
        Dim xDiag As Exception

        If sPath <> "" Then
            Try
                If My.Computer.FileSystem.FileExists(sPath) Then
                    bFileExists = True
                Else
                    If bMsg Then MsgBox("Can't find file """ & sPath & """")
                End If
            Catch xDiag
                If bMsg Then ExMessage("Unable to access file", sPath, xDiag.Message, True)
            End Try
        End If
        Return bFileExists

    End Function

    Friend Function FolderExists(ByRef sFolder As String) As Boolean
        ' Quiet form: a missing or inaccessible folder returns False without a message.
        Return FolderExists(sFolder, False)
    End Function

    ''' <summary>
    ''' Same contract as FileExists, applied to directories. An empty name is simply False.
    ''' </summary>
    Friend Function FolderExists(ByRef sFolder As String, ByVal bMsg As Boolean) As Boolean
        '================================================================
        'IN:   sFolder - full path of directory
        'OUT:  True if directory exists
        '      False if directory does not exist (no error condition)
        '================================================================

        Dim bFolderExists As Boolean = False
        Dim xDiag As Exception

        If sFolder <> "" Then
            Try
                If My.Computer.FileSystem.DirectoryExists(sFolder) Then
                    bFolderExists = True
                Else
                    If bMsg Then MsgBox("Can't find folder """ & sFolder & """")
                End If
            Catch xDiag
                If bMsg Then ExMessage("Unable to access folder", sFolder, xDiag.Message, True)
            End Try
        End If
        Return bFolderExists

    End Function

    '--------------------------------------------------------------------------------
    '   MOVE FILES 
    '--------------------------------------------------------------------------------
    '   MoveFile        - move single file
    '   MoveFiles       - move files matching search criteria from folder A to folder B
    '--------------------------------------------------------------------------------
    '   Move one file.  File must exist.
    '--------------------------------------------------------------------------------

    Friend Sub MoveFile(ByVal sPath As String, ByVal sFolder_Dest As String, ByVal bMsg As Boolean)
        '----------------------------------------------------------------
        'IN:   sPath - file to move
        '      sFolder_dest - destination folder file will be moved into
        '----------------------------------------------------------------

        Dim xDiag As Exception

        ' A missing source is skipped without a message, whatever bMsg says.
        If FileExists(sPath) Then
            Try
                ' Prepending a backslash before searching puts the start index just after the last
                ' backslash of sPath. So "C:\a\b.txt" yields "b.txt", and a path without a
                ' backslash is used whole. The move overwrites a same-named file in the
                ' destination.
                My.Computer.FileSystem.MoveFile(sPath, sFolder_Dest & "\" & sPath.Substring(("\" & sPath).LastIndexOf("\")), True)
            Catch xDiag
                If bMsg Then ExMessage("Unable to move file", sPath, xDiag.Message, True)
            End Try
        End If

    End Sub

    '--------------------------------------------------------------------------------
    '   Moves files from one folder to another.  The source folder is checked
    '   for existence.
    '--------------------------------------------------------------------------------

    Friend Sub MoveFiles(ByVal sFolder_Source As String, ByVal sFolder_Dest As String,
                          ByVal sMask As String, ByVal bMsg As Boolean)
        '================================================================
        'IN:   sFolder_Source - path to folder containing files to be moved
        '      sFolder_Dest - path to destination folder
        '================================================================

        Dim s As String

        ' Only files in the top level of the source are matched, and an empty mask means every
        ' file.
        If FolderExists(sFolder_Source) Then
            If sMask = "" Then sMask = "*.*"
            ' The Try has no handler, so an error while listing the folder reaches the caller.
            ' Each MoveFile shows its own failures when bMsg is set.
            Try
                For Each s In My.Computer.FileSystem.GetFiles(sFolder_Source, FileIO.SearchOption.SearchTopLevelOnly, sMask)
                    MoveFile(s, sFolder_Dest, bMsg)
                Next
            Finally
            End Try
        End If

    End Sub


    '--------------------------------------------------------------------------------
    '   COPY FILE(S)
    '   ============
    '   CopyFile(Path_A, Path_B)        - copy single file
    '   CopyFileToFolder(Path_A, Folder_B) - copy single file to folder
    '--------------------------------------------------------------------------------

    Friend Function CopyFile(ByVal sFile_Source As String,
                             ByVal sFile_Dest As String) As Integer
        ' Quiet form: a missing source gives 0 with no message, though copy errors are still
        ' shown.
        Return CopyFile(sFile_Source, sFile_Dest, False)
    End Function

    ''' <summary>
    ''' The destination is a full file path and is overwritten if present. Copy errors are shown
    ''' whatever bMsg says, and only the not-found message depends on it.
    ''' </summary>
    Friend Function CopyFile(ByVal sFile_Source As String,
                             ByVal sFile_Dest As String,
                             ByVal bMsg As Boolean) As Integer
        '----------------------------------------------------------------
        'IN:   sFile_Source - old file path
        '      sFile_Dest - new file path
        'RET:  1 = success
        '      0 = file not found
        '      -1 = file not copied
        '----------------------------------------------------------------
        Dim ex As Exception
        Try
            If FileExists(sFile_Source, False) Then
                My.Computer.FileSystem.CopyFile(sFile_Source, sFile_Dest, True)
                Return 1
            Else
                If bMsg Then MsgBox("File """ & sFile_Source & """ not found.")
                Return 0
            End If
        Catch ex
            ExMessage("Unable to copy files", sFile_Source, ex.Message, True)
            Return -1
        Finally
        End Try

    End Function

    Friend Function CopyFileToFolder(ByVal sFile_Source As String,
                                     ByVal sFolder_Dest As String,
                                     ByVal bMsg As Boolean) As Integer
        ' The destination is built from the folder, a backslash and the source's file name, so
        ' copying "C:\a\x.txt" to "D:\b" writes "D:\b\x.txt".
        Return CopyFile(sFile_Source, sFolder_Dest & "\" & Path.GetFileName(sFile_Source), bMsg)
    End Function

    ''' <summary>
    ''' Copies every top-level file of the source folder into the destination, overwriting. Returns
    ''' 1 on completion and 0 when the source is missing. The first error stops the loop and returns
    ''' -1 after a message.
    ''' </summary>
    Friend Function CopyFiles(ByRef sFolder_Source As String,
                              ByVal sFolder_Dest As String,
                              ByVal bMsg As Boolean) As Integer
        Try
            If FolderExists(sFolder_Source, False) Then
                For Each sPath As String In My.Computer.FileSystem.GetFiles(sFolder_Source,
                        FileIO.SearchOption.SearchTopLevelOnly)
                    ' The destination name keeps the part of the path after the source folder,
                    ' leading separator included. Source "C:\a" and file "C:\a\x.txt" give
                    ' "\x.txt", so "D:\b" receives "D:\b\x.txt". This relies on sFolder_Source
                    ' having no trailing separator.
                    My.Computer.FileSystem.CopyFile(sPath, sFolder_Dest & sPath.Substring(sFolder_Source.Length), True)
                    ' DoEvents lets the window repaint and respond between files during a long
                    ' copy.
                    Application.DoEvents()
                Next
                Return 1
            End If
            Return 0
        Catch ex As Exception
            ExMessage("Unable to copy files.", "", ex.Message, True)
            Return -1
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Like CopyFiles, but limited to names matching sWildcards, where an empty pattern means all
    ''' files. The same 1, 0 and -1 codes apply.
    ''' </summary>
    Friend Function CopyFiles_Wildcard(ByRef sFolder_Source As String,
                                                 ByVal sFolder_Dest As String,
                                                 ByVal sWildcards As String) As Integer
        '================================================================
        'IN:   sFolder_Source - path to folder containing files to be copied
        '      sFolder_Dest - path to destination folder
        '================================================================

        Dim sFile As String
        Dim xcpt As Exception

        If FolderExists(sFolder_Source) And FolderExists(sFolder_Source) Then
            Try
                If sWildcards = "" Then sWildcards = "*.*"
                For Each sFile In My.Computer.FileSystem.GetFiles(sFolder_Source, FileIO.SearchOption.SearchTopLevelOnly, sWildcards)
                    My.Computer.FileSystem.CopyFile(sFile, sFolder_Dest & sFile.Substring(sFolder_Source.Length), True)
                    Application.DoEvents()
                Next
                Return 1
            Catch xcpt
                ExMessage("Unable to copy files.", "", xcpt.Message, True)
                Return -1
            Finally
            End Try
        Else
            Return 0
        End If

    End Function

    '--------------------------------------------------------------------------------
    '   Copies each file in the list into the destination folder.  Returns the
    '   last file that could not be copied, or "" if all were copied.
    '--------------------------------------------------------------------------------
    Friend Function CopyFiles_List(ByRef listFiles As List(Of String),
                                   ByVal sFolder_Dest As String) As String

        Dim i As Integer
        ' Each file keeps its own name in the destination and overwrites an existing copy. A
        ' missing source raises no message here, though a copy error still does.
        Dim sFailed As String = ""

        For i = 0 To listFiles.Count - 1
            ' A missing source (0) and an error (-1) both count as failures. Each one replaces
            ' sFailed, so only the last failure survives.
            If CopyFile(listFiles(i), sFolder_Dest & "\" & GetLastPathElement(listFiles(i)), False) <= 0 Then
                sFailed = listFiles(i)
            End If
            Application.DoEvents()
        Next

        Return sFailed

    End Function

    ''' <summary>
    ''' Ensures a folder exists, optionally replacing an existing one. AndAlso binds tighter than
    ''' OrElse, so the folder is created when it is absent, or when bDeleteOld is set and
    ''' DeleteFolder has removed it. Returns True whenever no exception escapes, including when an
    ''' existing folder was kept. Returns False after reporting a creation error.
    ''' </summary>
    Friend Function CreateFolder(ByRef sFolder As String,
                                  Optional ByVal bDeleteOld As Boolean = False) As Boolean

        Dim xDiag As Exception

        Try
            ' DeleteFolder is asked for a permanent delete with messages on failure. If it fails,
            ' creation is skipped but the result is still True.
            If Not FolderExists(sFolder, False) OrElse bDeleteOld AndAlso DeleteFolder(sFolder, False, True) Then
                My.Computer.FileSystem.CreateDirectory(sFolder)
            End If
            Return True
        Catch xDiag
            ExMessage("Unable to create folder", sFolder, xDiag.Message, True)
            Return False
        End Try

    End Function

    '--------------------------------------------------------------------------------
    '   CopyFolder
    '--------------------------------------------------------------------------------
    '   Copy folder including all subfolders.  The source folder is checked for
    '   existence.
    '--------------------------------------------------------------------------------

    Friend Function CopyFolder(ByRef sFolder_Source As String,
                               ByVal sFolder_Dest As String,
                               ByVal bMsg As Boolean) As Boolean

        ' Copies a whole folder tree with CopyDirectory, merging into an existing destination and
        ' overwriting same-named files. Returns True only when the copy finished. Returns False
        ' when the source is missing or an error was reported.
        Dim bResult As Boolean = False, ex As Exception

        Try
            If FolderExists(sFolder_Source, False) Then
                My.Computer.FileSystem.CopyDirectory(sFolder_Source, sFolder_Dest, True)
                bResult = True
            Else

                If bMsg Then MsgBox("Folder """ & sFolder_Source & """ not found.")
            End If
        Catch ex
            ExMessage("Unable to copy files", sFolder_Source, ex.Message, True)

        Finally
        End Try

        Return bResult

    End Function

    '--------------------------------------------------------------------------------
    '   CopyFolders
    '--------------------------------------------------------------------------------
    '   Copy all folders in A to B that match wildcard.  Folders in B are created as
    '   necessary.  Files are overwritten.
    '--------------------------------------------------------------------------------

    Friend Function CopyFolders(ByVal sFolder_Source As String,
                                ByVal sFolder_Dest As String,
                                ByVal sMask As String,
                                ByVal bOverwrite As Boolean,
                                ByVal bMsg As Boolean) As Boolean

        ' Copies each top-level subfolder of the source whose name matches sMask to a same-named
        ' folder under the destination, through CopyFolder. The loop stops at the first failed
        ' copy and returns False. An empty mask matches every subfolder, and a source with no
        ' matching subfolders returns True.
        Dim bResult As Boolean = True, sPath As String

        If FolderExists(sFolder_Source, False) Then
            If sMask = "" Then sMask = "*"
            Try
                For Each sFolder As String In My.Computer.FileSystem.GetDirectories(sFolder_Source, FileIO.SearchOption.SearchTopLevelOnly, sMask)
                    ' The target is the destination root plus the subfolder's last name element,
                    ' e.g. "C:\src\Pack1" goes to "D:\dst\Pack1".
                    sPath = sFolder_Dest & "\" & GetLastPathElement(sFolder)
                    If (bOverwrite OrElse Not FolderExists(sPath, False)) Or
                            My.Computer.FileSystem.GetDirectories(sFolder_Source, FileIO.SearchOption.SearchTopLevelOnly).Count = 0 Then
                        bResult = CopyFolder(sFolder, sPath, bMsg)
                        ' The jump leaves the loop with bResult False. The Try has no handler, so
                        ' errors while listing folders still reach the caller.
                        If Not bResult Then GoTo Wrapup1
                    End If
                    Application.DoEvents()
                Next
Wrapup1:
            Finally
            End Try
        Else
            bResult = False
        End If

        Return bResult

    End Function

    '--------------------------------------------------------------------------------
    '  FolderEmpty
    '--------------------------------------------------------------------------------
    '   Returns true if no files or subfolders in folder.
    '   
    '--------------------------------------------------------------------------------

    Friend Function FolderEmpty(ByVal sFolder As String) As Boolean

        ' A missing folder or empty name also counts as empty, because the checks run only for an
        ' existing folder.
        If FolderExists(sFolder) Then
            If My.Computer.FileSystem.GetDirectories(sFolder, FileIO.SearchOption.SearchTopLevelOnly).Count <> 0 Then Return False
            If My.Computer.FileSystem.GetFiles(sFolder, FileIO.SearchOption.SearchTopLevelOnly).Count <> 0 Then Return False
        End If
        Return True

    End Function

    '--------------------------------------------------------------------------------
    '   DELETE FILE(S)
    '   ==============
    '   DeleteFile      - delete one file
    '   DeleteFile_AllDialogs - delete one file with dialogs interaction
    '   DeleteFiles     - delete files from a single folder using a wildcard.
    '   DeleteFilesInFolder - delete all files from a folder, optionally including
    '                       all subfolders
    '--------------------------------------------------------------------------------

    Friend Function DeleteFile(ByRef sPath As String, Optional ByVal bRecycle As Boolean = False) As Integer
        '----------------------------------------------------------------
        'RET        0 = file not deleted (not found)
        '           1 = file deleted
        '          -1 = file not deleted (error)
        '----------------------------------------------------------------
        Dim ex As Exception
        '----------------------------------------------------------------

        Try
            ' A missing file, including an empty path, returns 0 without a message. bRecycle sends
            ' the file to the Recycle Bin; otherwise it is removed permanently.
            If FileExists(sPath, False) Then
                If bRecycle Then
                    My.Computer.FileSystem.DeleteFile(sPath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
                Else
                    My.Computer.FileSystem.DeleteFile(sPath)
                End If
                Return 1
            Else
                Return 0
            End If

        Catch ex
            ExMessage("Unable to delete", sPath, ex.Message, True)
            Return -1

        Finally
        End Try

    End Function

    Friend Function DeleteFile_AllDialogs(ByRef sPath As String, ByVal bRecycle As Boolean) As Integer
        '----------------------------------------------------------------
        'RET        0 = file not deleted (not found)
        '           1 = file deleted
        '          -1 = file not deleted (error)
        '----------------------------------------------------------------
        Dim ex As Exception
        '----------------------------------------------------------------

        Try
            ' Unlike DeleteFile, a missing file is always reported, and a permanent delete shows
            ' the shell's full dialogs. If the user cancels there, the library raises an
            ' exception, which ends in the -1 branch below.
            If FileExists(sPath, False) Then
                If bRecycle Then
                    My.Computer.FileSystem.DeleteFile(sPath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
                Else
                    My.Computer.FileSystem.DeleteFile(sPath, FileIO.UIOption.AllDialogs, FileIO.RecycleOption.DeletePermanently)
                End If
                Return 1
            Else
                MsgBox("The file """ & sPath & """ was not found.")
                Return 0
            End If

        Catch ex
            ExMessage("Unable to delete", sPath, ex.Message, True)
            Return -1

        Finally
        End Try

    End Function

    Friend Function DeleteFiles(ByVal sFolder As String,
                                 ByVal sMask As String,
                                 ByVal bRecycle As Boolean) As Boolean
        '================================================================
        'IN:   sFolder - full path "like c:\folder1\folder2"
        'RET:  True if directory exists (matching files deleted)
        '      False if directory not found
        '================================================================

        Dim bDirectoryExists As Boolean
        Dim sPath As String

        ' Deletes the matching top-level files of a folder. Returns True whenever the folder
        ' existed, even if nothing matched. The Try has no handler, so a failed delete stops the
        ' loop and the exception reaches the caller.
        bDirectoryExists = FolderExists(sFolder, False)
        If bDirectoryExists Then

            If sMask = "" Then sMask = "*.*"
            Try
                For Each sPath In My.Computer.FileSystem.GetFiles(sFolder, FileIO.SearchOption.SearchTopLevelOnly, sMask)
                    If bRecycle Then
                        My.Computer.FileSystem.DeleteFile(sPath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
                    Else
                        My.Computer.FileSystem.DeleteFile(sPath)
                    End If
                    Application.DoEvents()
                Next
            Finally
            End Try
            Return True
        Else
            Return False
        End If


    End Function

    Friend Function DeleteFilesInFolder(ByVal sFolder As String,
                                         ByVal so As FileIO.SearchOption,
                                         ByVal bRecycle As Boolean) As Integer
        '================================================================
        'IN:   sFolder - full path "like c:\folder1\folder2"
        '      so - top level only, or include all subfolders
        'RET    0       Folder does not exist
        '       1       Files deleted
        '       -1      Error condtion
        '================================================================

        Dim sPath As String, xcpt As Exception

        Try
            ' With SearchOption.SearchAllSubDirectories, files inside subfolders are deleted too,
            ' but the subfolders themselves remain. The first error stops the loop and returns -1
            ' after a message.
            If FolderExists(sFolder, False) Then
                For Each sPath In My.Computer.FileSystem.GetFiles(sFolder, so)
                    If bRecycle Then
                        My.Computer.FileSystem.DeleteFile(sPath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
                    Else
                        My.Computer.FileSystem.DeleteFile(sPath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
                    End If
                    Application.DoEvents()
                Next
                Return 1
            End If
            Return 0
        Catch xcpt
            ExMessage("Unable to delete files from folder", sFolder, xcpt.Message, True)
            Return -1
        Finally
        End Try

    End Function

    Friend Function DeleteFoldersInFolder(ByVal sFolder As String,
                                         ByVal so As FileIO.SearchOption,
                                         ByVal bRecycle As Boolean) As Integer
        '================================================================
        'IN:   sFolder - full path "like c:\folder1\folder2"
        '          all top level subfolders are deleted
        'RET    0       Folder does not exist
        '       1       Subfolders deleted
        '       -1      Error condtion
        '================================================================

        Dim sPath As String, xcpt As Exception

        Try
            ' Removes each top-level subfolder with its contents and leaves files directly in
            ' sFolder untouched. The 1, 0 and -1 results mean what they do in DeleteFilesInFolder,
            ' and the first error stops the loop.
            If FolderExists(sFolder, False) Then
                For Each sPath In My.Computer.FileSystem.GetDirectories(sFolder, FileIO.SearchOption.SearchTopLevelOnly)
                    If bRecycle Then
                        My.Computer.FileSystem.DeleteDirectory(sPath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
                    Else
                        My.Computer.FileSystem.DeleteDirectory(sPath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
                    End If
                    Application.DoEvents()
                Next
                Return 1
            End If
            Return 0
        Catch xcpt
            ExMessage("Unable to delete files from folder", sFolder, xcpt.Message, True)
            Return -1
        Finally
        End Try

    End Function

    '--------------------------------------------------------------------------------
    '   RENAME FILE
    '   ===========
    '   RenameFile      - change filename using v-b.net.
    '   RenameFolder    - change folder name using v-b.net.
    '--------------------------------------------------------------------------------

    Friend Function RenameFile(ByVal sPath_Old As String, ByRef sName_New As String) As Integer
        '----------------------------------------------------------------
        'IN     sPath_Old - full unchanged path
        '       sName_New - new filename, no path, to replace existing
        '                   Note: sName_New does not have a return path.
        'RET    0 - file not found, no filename changed
        '       1 - new filename
        '      -1 - error, no filename changed
        '---------------------------------------------------------------
        Dim xcpt As Exception, sPath_New As String
        '----------------------------------------------------------------

        RenameFile = 0 'no file changed
        ' Assigning to RenameFile sets the return value. It starts at 0, which remains when the
        ' old file is missing.
        If FileExists(sPath_Old, False) Then

            ' sName_New must be a bare name. The full new path is built only for the clash check
            ' below, e.g. renaming "C:\x\a.txt" to "b.txt" checks "C:\x\b.txt".
            sPath_New = System.IO.Path.GetDirectoryName(sPath_Old) & "\" & sName_New
            ' My.Computer.FileSystem.RenameFile throws when the target name exists, so any file
            ' already holding the new name is first sent to the Recycle Bin, unless that name is
            ' the old file's own in another case.
            If Not sPath_New.Equals(sPath_Old, StringComparison.OrdinalIgnoreCase) Then DeleteFile(sPath_New, True)

            Try
                ' The library's rename takes only the new name, not a path, which matches
                ' sName_New's contract.
                My.Computer.FileSystem.RenameFile(sPath_Old, sName_New)
                RenameFile = 1
            Catch xcpt
                ExMessage("Unable to rename", sPath_Old, xcpt.Message, True)
                RenameFile = -1
            Finally
            End Try
        End If

    End Function

    '--------------------------------------------------------------------------------
    '   RenameFolder - change folder name using v-b.net.
    '       sPath_Old   full path of existing old folder
    '       sName_New   new NAME, no directory path, to replace existing
    '       bDeleteNew  delete old version of new folder if exists.
    '--------------------------------------------------------------------------------

    Friend Function RenameFolder(ByVal sPath_Old As String, ByRef sName_New As String,
                                 ByVal bDeleteNew As Boolean) As Integer

        ' Returns 1 on success and -1 on a rename or delete error. Returns 0 when the old folder
        ' is missing or the new name is taken and not removed. Every outcome except success shows
        ' a message.
        RenameFolder = 0
        Dim sPath_New As String = System.IO.Path.GetDirectoryName(sPath_Old) & "\" & sName_New

        If FolderExists(sPath_Old) Then
            Try
                ' An existing target is removed first only when bDeleteNew is set, via the Recycle
                ' Bin with messages on failure. If that delete fails, DeleteFolder returns False
                ' and the "already exists" message follows.
                If Not FolderExists(sPath_New, False) OrElse (bDeleteNew AndAlso DeleteFolder(sPath_New, True, True)) Then
                    Try
                        My.Computer.FileSystem.RenameDirectory(sPath_Old, sName_New)
                        RenameFolder = 1
                    Catch ex As Exception
                        ExMessage("Unable to rename", sPath_Old, ex.Message, True)
                        RenameFolder = -1
                    End Try
                Else
                    ExMessage("Unable to rename", sPath_Old, """" & sName_New & """ already exists", True)
                End If
            Catch ex As Exception
                ExMessage("Unable to delete", sPath_Old, "", True)
                RenameFolder = -1
            End Try
        Else
            ExMessage("Unable to rename", sPath_Old, "File doesn't exist", True)
        End If

    End Function

    '--------------------------------------------------------------------------------
    '   DISABLE FILE
    '   ============
    '   Append .xxx to file.  File is not examined by FS.
    '       sPath       path to file to be renamed
    '       sExt        new extension added to file name, "" = ".xxx"
    '--------------------------------------------------------------------------------

    Friend Function DisableFile(ByVal sPath As String, ByVal sExt As String) As Integer
        '--------------------------------------------------------------------------------

        If sExt = "" Then sExt = ".xxx"
        ' The extension is compared ignoring case and includes its dot. So by default "C:\x\a.bgl"
        ' becomes "a.bgl.xxx", while a file already ending in the extension returns 1 without any
        ' rename.
        If Not sPath.EndsWith(sExt, StringComparison.OrdinalIgnoreCase) Then
            Return RenameFile(sPath, System.IO.Path.GetFileName(sPath) & sExt)
        Else
            Return 1
        End If

    End Function

    '--------------------------------------------------------------------------------
    '   REENABLE FILE
    '   ============
    '       sPath       path to file to be renamed
    '--------------------------------------------------------------------------------

    Friend Function ReEnableFile(ByVal sPath As String) As Integer
        '--------------------------------------------------------------------------------

        If sPath.EndsWith(".xxx", StringComparison.OrdinalIgnoreCase) Then
            ' Either the disabled or the enabled path is accepted: "C:\x\a.bgl.xxx" and
            ' "C:\x\a.bgl" both rename "C:\x\a.bgl.xxx" back to "a.bgl". RenameFile returns 0 when
            ' no such file exists.
            sPath = sPath.Substring(0, sPath.Length - 4)
        End If
        Return RenameFile(sPath & ".xxx", System.IO.Path.GetFileName(sPath))

    End Function

    '--------------------------------------------------------------------------------
    '   BACKUP FILES
    '   ============
    '   
    '       sPath       path to file to be backed up
    '--------------------------------------------------------------------------------

    Friend Function BackupFile(ByRef sPath As String) As Integer
        'services global variable fBackupFiles to determine action.
        'fBackupFiles = 0           no backups
        'fBackupFiles > 0           backups files created
        'fBackupFiles < 0           files deleted
        Return BackupFile(sPath, False, False)
    End Function

    ''' <summary>
    ''' Makes a backup copy next to the file, or deletes the file, according to fBackupFiles, unless
    ''' bAlwaysBackup forces a copy. Returns 1 when a copy or delete happened, 0 when the file is
    ''' missing or backups are off, and -1 after reporting an error. The copy overwrites an existing
    ''' backup of the same name.
    ''' </summary>
    Friend Function BackupFile(ByRef sPath As String, ByVal bAlwaysBackup As Boolean,
                               Optional ByVal bNumbered As Boolean = False) As Integer
        '--------------------------------------------------------------------------------
        'IN:    sPath           path to source file
        '       bAlwaysBackup   always backup file regardless of global setting
        '       bNumbered       file is numbered
        'RET:   -1          file not backed up or deleted (error)
        '       0           file not backed up or deleted
        '       1           file backed up or deleted
        '--------------------------------------------------------------------------------

        Dim sPath_Backup As String, ex As Exception, sBackup As String
        Dim i, iSuffix As Integer

        '----------------------------------------------------------------
        Try
            ' Assigning to BackupFile sets the return value. 0 stands unless a branch below sets
            ' 1.
            BackupFile = 0
            If FileExists(sPath) Then
                If fBackupFiles > 0 Or bAlwaysBackup Then
                    sPath_Backup = sPath & ".bak"
                    If bNumbered Then
                        ' Numbered backups scan the names that begin with the .bak name and parse
                        ' the text after it as a number; a failed parse gives 0. For "C:\d\a.txt"
                        ' with a.txt.bak and a.txt.bak2 present, the suffixes read 0 and 2, so the
                        ' new copy is a.txt.bak3. With only a.txt.bak present it is a.txt.bak1,
                        ' and with none the plain a.txt.bak is used.
                        iSuffix = -1
                        For Each sBackup In My.Computer.FileSystem.GetFiles(System.IO.Path.GetDirectoryName(sPath),
                                FileIO.SearchOption.SearchTopLevelOnly, System.IO.Path.GetFileName(sPath_Backup) & "*")
                            Integer.TryParse((sBackup & "").Substring(sPath_Backup.Length), i)
                            If i > iSuffix Then iSuffix = i
                            Application.DoEvents()
                        Next
                        If iSuffix >= 0 Then sPath_Backup += (iSuffix + 1).ToString
                    End If
                    My.Computer.FileSystem.CopyFile(sPath, sPath_Backup, True)
                    BackupFile = 1
                ElseIf fBackupFiles < 0 Then
                    ' A negative setting turns the step into removal: the original is sent to the
                    ' Recycle Bin instead of being copied.
                    My.Computer.FileSystem.DeleteFile(sPath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
                    BackupFile = 1
                End If
            End If
        Catch ex
            ExMessage("Unable to backup", sPath, ex.Message, True)
            Return -1
        Finally
        End Try

    End Function

    '--------------------------------------------------------------------------------
    '   DeleteFolder
    '--------------------------------------------------------------------------------
    '   Deletes folder including its contents.
    '--------------------------------------------------------------------------------
    Friend Function DeleteFolder(ByVal sFolder As String,
                                 ByVal bRecycle As Boolean, ByVal bMsg As Boolean) As Boolean

        ' Deletes a folder and everything in it, to the Recycle Bin or permanently. Returns True
        ' also when the folder was already absent, which lets CreateFolder and RenameFolder go on
        ' to create or rename. Returns False only after an exception, which is shown when bMsg is
        ' set.
        Dim bResult As Boolean = False, ex As Exception

        Try
            If FolderExists(sFolder, False) Then
                If bRecycle Then
                    My.Computer.FileSystem.DeleteDirectory(sFolder, FileIO.UIOption.OnlyErrorDialogs,
                                            FileIO.RecycleOption.SendToRecycleBin)
                Else
                    My.Computer.FileSystem.DeleteDirectory(sFolder, FileIO.UIOption.OnlyErrorDialogs,
                                            FileIO.RecycleOption.DeletePermanently)
                End If
            End If
            bResult = True
        Catch ex
            If bMsg Then ExMessage("Unable to delete folder", sFolder, ex.Message, True)
        End Try

        Return bResult

    End Function

    '--------------------------------------------------------------------------------
    '   Universal Exception Message - creates text for error message and displays
    '       Exception Message if MsgBox option is set.
    '--------------------------------------------------------------------------------

    Friend Function ExMessage(ByVal sUnable As String, ByVal sItem As String,
                              ByVal sExMessage As String, Optional ByVal bMsgBox As Boolean = True) As String
        '--------------------------------------------------------------------------------
        'IN:    sUnable         what we were unable to do
        '       sItem           item on which action would be performed
        '       sExMessage      exception message text
        '       bMsgBox         display messagebox if true; if false only return text
        'RET:   output text
        '--------------------------------------------------------------------------------

        If sItem <> "" Then sItem = " """ & sItem & """."
        ' Worked text: ("Unable to copy files", "C:\a.txt", "Access denied") gives Unable to copy
        ' files "C:\a.txt". followed by a blank line and (ExMessage: Access denied). With an empty
        ' item the quoted name is left out entirely. The text is returned whether or not the box
        ' is shown.
        ExMessage = sUnable & sItem & vbCrLf & vbCrLf & "(ExMessage: " & sExMessage & ")"
        If bMsgBox Then MsgBox(ExMessage, MsgBoxStyle.Critical)

    End Function

End Module
