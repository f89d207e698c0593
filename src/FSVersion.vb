' Finds which flight-simulator editions are installed and keeps, per edition index, their install
' folder, configuration file, SDK folder and tool paths in shared module arrays that the other
' routines read. FindFSVersions fills these arrays from registry lookups through GetRegItem. It
' reuses folders already loaded by Version_GetIniFile when they still hold the edition's
' executable, and Version_SaveIniFile writes them back as "Path to ..." lines. The same edition
' index, FSVER_FS9 to FSVER_PV9, drives the cfg parsing in GetCfgData, which feeds the
' aircraft-folder and scenery-library readers, the scenery.cfg editors and the compiler launch in
' CompileBGL. The FSControls_ routines build and lay out one row of radio button, check box, text
' box and button per detected edition, and later map a checked or clicked control back to its
' edition index. An empty sPathFS entry marks an edition as not installed for the registration,
' enable and installed-check routines.
Option Explicit On
Imports System.Net.NetworkInformation
Imports System.Text
Imports System.IO
Imports System.Xml

Module FSVersion
    ''' <summary>
    ''' Edition indices run from FSVER_FS9 (0) to FSVER_PV9 (11). FSVER_TOP is that last index, and
    ''' FSVER_ALL (12) is the count used to size the per-edition arrays. FSVER_P3D shares the value
    ''' 4 with FSVER_PV2, so "&lt; FSVER_P3D" picks out FSVER_FSX, FSVER_SE and FSVER_PV1 (1 to 3),
    ''' and "&gt;= FSVER_P3D" picks out FSVER_PV2 upward. FSVER_NONE is -1, which is also the value
    ''' a downward For loop over the editions ends on when nothing matched.
    ''' </summary>
    Friend Const FSVER_NONE = -1, FSVER_FS9 = 0, FSVER_FSX = 1, FSVER_SE = 2, FSVER_PV1 = 3, FSVER_P3D = 4, FSVER_PV2 = 4, FSVER_PV3 = 5, FSVER_PV4 = 6, FSVER_PV5 = 7, FSVER_PV6 = 8, FSVER_PV7 = 9, FSVER_PV8 = 10, FSVER_PV9 = 11, FSVER_TOP = 11, FSVER_ALL = 12
    ''' <summary>
    ''' Display names indexed by edition constant. They serve as control captions, INI key parts and
    ''' file-name suffixes, so their order must follow the constants.
    ''' </summary>
    Friend FSVER_STR() As String = {"FS9", "FSX", "FSX:SE", "P3Dv1", "P3Dv2", "P3Dv3", "P3Dv4", "P3Dv5", "P3Dv6", "P3Dv7", "P3Dv8", "P3Dv9"}
    ''' <summary>
    ''' Short forms with the same indexing, returned by the _Abv helpers and matched by
    ''' MakeFSVerFlag_Abv.
    ''' </summary>
    Friend FSVER_STR_ABV() As String = {"FS9", "FSX", "SE", "PV1", "PV2", "PV3", "PV4", "PV5", "PV6", "PV7", "PV8", "PV9"}
    ''' <summary>
    ''' Per-edition state shared by the whole module, each array with indices 0 to FSVER_ALL - 1.
    ''' sBaseFolderFS holds the folder found in the registry or loaded from the INI. sPathFS is the
    ''' copy the rest of the code treats as the install path, and an empty entry there means the
    ''' edition is not installed. The other arrays cache the cfg file, BGL compiler, SDK folder and
    ''' shp2vec paths.
    ''' </summary>
    Friend sPathFS(FSVER_ALL - 1), sBaseFolderFS(FSVER_ALL - 1), sPath_CfgFS(FSVER_ALL - 1), sPath_BGLComp(FSVER_ALL - 1), sPath_SDK(FSVER_ALL - 1), sPath_Shp2Vec(FSVER_ALL - 1) As String
    ''' <summary>
    ''' Written only by EnumWindowProc during GetRunningVersion. Most functions below take a
    ''' parameter of the same name, which hides this field inside them.
    ''' </summary>
    Private fFSVer As Integer = FSVER_NONE
    Private Const INI_VERSION_P3D As String = "Target P3D FSVER"
    Friend bMsgIssued_SL As Boolean = False

    ''' <summary>
    ''' Returns True when at least one edition has an install folder. For each edition it keeps a
    ''' cached base folder only if the edition's executable is still in it, and otherwise asks the
    ''' registry. It then fills the cfg, SDK, compiler and shp2vec caches for installed editions and
    ''' clears them for the rest.
    ''' </summary>
    Friend Function FindFSVersions() As Boolean
        Dim sReg() As String
        ' Rows are editions. Column 0 is the registry key, column 1 the value holding the install
        ' folder, and column 2 the executable that must exist there for GetRegItem to accept the
        ' folder.
        Dim sRegKeys(,) As String = New String(FSVER_ALL - 1, 2) {}
        Dim iFSVer As Integer

        FindFSVersions = False

        sRegKeys(FSVER_FS9, 0) = "Flight Simulator\9.0" : sRegKeys(FSVER_FS9, 1) = "EXE Path" : sRegKeys(FSVER_FS9, 2) = "FS9.exe"
        sRegKeys(FSVER_FSX, 0) = "Flight Simulator\10.0" : sRegKeys(FSVER_FSX, 1) = "SetupPath" : sRegKeys(FSVER_FSX, 2) = "FSX.exe"
        sRegKeys(FSVER_SE, 0) = "Flight Simulator - Steam Edition\10.0" : sRegKeys(FSVER_SE, 1) = "AppPath" : sRegKeys(FSVER_SE, 2) = "FSX.exe"
        sRegKeys(FSVER_PV1, 0) = "Prepar3D" : sRegKeys(FSVER_PV1, 1) = "SetupPath" : sRegKeys(FSVER_PV1, 2) = "Prepar3D.exe"
        sRegKeys(FSVER_PV2, 0) = "Prepar3D v2" : sRegKeys(FSVER_PV2, 1) = "SetupPath" : sRegKeys(FSVER_PV2, 2) = "Prepar3D.exe"
        sRegKeys(FSVER_PV3, 0) = "Prepar3D v3" : sRegKeys(FSVER_PV3, 1) = "SetupPath" : sRegKeys(FSVER_PV3, 2) = "Prepar3D.exe"
        sRegKeys(FSVER_PV4, 0) = "Prepar3D v4" : sRegKeys(FSVER_PV4, 1) = "SetupPath" : sRegKeys(FSVER_PV4, 2) = "Prepar3D.exe"
        sRegKeys(FSVER_PV5, 0) = "Prepar3D v5" : sRegKeys(FSVER_PV5, 1) = "SetupPath" : sRegKeys(FSVER_PV5, 2) = "Prepar3D.exe"
        sRegKeys(FSVER_PV6, 0) = "Prepar3D v6" : sRegKeys(FSVER_PV6, 1) = "SetupPath" : sRegKeys(FSVER_PV6, 2) = "Prepar3D.exe"
        sRegKeys(FSVER_PV7, 0) = "Prepar3D v7" : sRegKeys(FSVER_PV7, 1) = "SetupPath" : sRegKeys(FSVER_PV7, 2) = "Prepar3D.exe"
        sRegKeys(FSVER_PV8, 0) = "Prepar3D v8" : sRegKeys(FSVER_PV8, 1) = "SetupPath" : sRegKeys(FSVER_PV8, 2) = "Prepar3D.exe"
        sRegKeys(FSVER_PV9, 0) = "Prepar3D v9" : sRegKeys(FSVER_PV9, 1) = "SetupPath" : sRegKeys(FSVER_PV9, 2) = "Prepar3D.exe"

        ' Fallback for FSVER_SE: the FSVER_FSX key, read through its AppPath value instead of
        ' SetupPath.
        sReg = New String() {"Flight Simulator\10.0", "AppPath", "FSX.exe"}

        ' Editions are visited in index order, so FSVER_FS9 and FSVER_FSX are settled before the
        ' FSVER_SE fallback and the duplicate-folder test below read them.
        For iFSVer = FSVER_FS9 To FSVER_PV9
            ' The registry is consulted when no folder is cached or when the cached folder no
            ' longer contains the edition's executable.
            If sBaseFolderFS(iFSVer) = "" Or Not FileExists(sBaseFolderFS(iFSVer) & "\" & sRegKeys(iFSVer, 2), False) Then
                sBaseFolderFS(iFSVer) = GetRegItem(sRegKeys(iFSVer, 0), sRegKeys(iFSVer, 1), True, False, sRegKeys(iFSVer, 2))
                ' FSVER_SE falls back to the FSVER_FSX key's AppPath only when neither FSVER_SE
                ' nor FSVER_FSX has a folder yet, so that key is not read again once FSVER_FSX
                ' found a folder through it.
                If iFSVer = FSVER_SE And sBaseFolderFS(iFSVer) = "" And sBaseFolderFS(FSVER_FSX) = "" Then
                    sBaseFolderFS(iFSVer) = GetRegItem(sReg(0), sReg(1), True, False, sReg(2))
                ElseIf iFSVer >= FSVER_PV4 And sBaseFolderFS(iFSVer) = "" Then
                    sBaseFolderFS(iFSVer) = GetRegItem(sRegKeys(iFSVer, 0), "AppPath", True, False, sRegKeys(iFSVer, 2))
                End If
            End If

            ' sPathFS starts as a copy of the base folder. It is the entry later cleared for FS9
            ' duplicates and tested elsewhere for installation.
            sPathFS(iFSVer) = sBaseFolderFS(iFSVer)
            If sPathFS(iFSVer) <> "" Then
                ' Each cached path is recomputed only when it no longer exists. The SDK line must
                ' run before the compiler and shp2vec lines, because GetCompilerPath_Version and
                ' GetShp2Vec build their results from sPath_SDK. GetFSCfgFilePath may prompt the
                ' user when no cfg is found.
                If Not FileExists(sPath_CfgFS(iFSVer)) Then sPath_CfgFS(iFSVer) = GetFSCfgFilePath(iFSVer)
                If Not FolderExists(sPath_SDK(iFSVer)) Then sPath_SDK(iFSVer) = GetPathToSDK(iFSVer)
                If Not FileExists(sPath_BGLComp(iFSVer)) Then sPath_BGLComp(iFSVer) = GetCompilerPath_Version(iFSVer)
                If Not FileExists(sPath_Shp2Vec(iFSVer)) Then sPath_Shp2Vec(iFSVer) = GetShp2Vec(iFSVer)
                FindFSVersions = True
            Else
                ' Clearing the caches of an edition with no folder keeps stale INI values away
                ' from the tool and cfg lookups.
                sPath_CfgFS(iFSVer) = ""
                sPath_SDK(iFSVer) = ""
                sPath_BGLComp(iFSVer) = ""
                sPath_Shp2Vec(iFSVer) = ""
            End If

            ' iFSVer < FSVER_P3D covers FSX, SE and PV1. When one of these resolved to the same
            ' folder as FS9, FS9 is cleared so that folder is offered only as the later edition.
            If iFSVer >= FSVER_FSX And iFSVer < FSVER_P3D AndAlso sPathFS(FSVER_FS9).Equals(sPathFS(iFSVer), StringComparison.OrdinalIgnoreCase) Then
                ' sBaseFolderFS is cleared too, so the shared folder is neither written back by
                ' Version_SaveIniFile nor reused as the FS9 folder on the next run.
                sPathFS(FSVER_FS9) = ""
                sBaseFolderFS(FSVER_FS9) = ""
            End If
        Next
    End Function

    ''' <summary>
    ''' Signature of the callback EnumWindows invokes once per top-level window. Returning False
    ''' stops the enumeration.
    ''' </summary>
    Delegate Function EnumWindowsCallBack(ByVal hwnd As Integer, ByVal lParam As Integer) As Boolean
    Declare Function EnumWindows Lib "User32" (ByVal lpEnumFunc As EnumWindowsCallBack, ByVal lParam As Integer) As Integer
    ''' <summary>
    ''' Both calls fill the StringBuilder with at most nMaxCount characters.
    ''' </summary>
    Declare Auto Function GetClassName Lib "User32" (ByVal hWnd As Int32, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Int32) As Int32
    Declare Auto Function GetWindowText Lib "User32" (ByVal hWnd As Int32, ByVal lpString As StringBuilder, ByVal nMaxCount As Int32) As Int32
    ''' <summary>
    ''' Classifies one window by its title and records the edition in fFSVer. It returns True (keep
    ''' enumerating) while fFSVer is still FSVER_NONE, so the enumeration ends at the first matching
    ''' window. Any exception shows its message and returns False, which also ends it.
    ''' </summary>
    Public Function EnumWindowProc(ByVal hWnd As Integer, ByVal lParam As Integer) As Boolean
        Dim sbClassName As New StringBuilder(255)
        Dim sbWindowTitle As New StringBuilder(255)
        ' Title prefix for the later editions. A title of exactly this length means FSVER_PV1, and
        ' a longer one carries a version number.
        Dim sFilter As String = "Lockheed Martin" & Chr(174).ToString & " Prepar3D" & Chr(174).ToString

        Try
            GetClassName(hWnd, sbClassName, 255)
            GetWindowText(hWnd, sbWindowTitle, 255)

            If sbWindowTitle.ToString.StartsWith("Microsoft Flight Simulator X", StringComparison.OrdinalIgnoreCase) Then
                fFSVer = FSVER_FSX ' Does not register FSVER_SE or PVx
            ElseIf sbWindowTitle.ToString.StartsWith(sFilter, StringComparison.OrdinalIgnoreCase) Then
                If sbWindowTitle.Length = sFilter.Length Then
                    fFSVer = FSVER_PV1
                Else
                    ' The number starts two characters after the prefix, and Val reads its leading
                    ' digits. For a version number of 4 the result is FSVER_P3D + 4 - 2 = 6, which
                    ' is FSVER_PV4; for 2 it is 4, which is FSVER_PV2.
                    fFSVer = FSVER_P3D + CInt(Val(sbWindowTitle.ToString.Substring(sFilter.Length + 2))) - 2
                End If
            End If

            Return fFSVer = FSVER_NONE
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Resets the field first, so a call with no matching window returns FSVER_NONE rather than an
    ''' earlier call's result. EnumWindows runs the callback synchronously, so fFSVer is final when
    ''' it returns.
    ''' </summary>
    Friend Function GetRunningVersion() As Integer
        fFSVer = FSVER_NONE
        EnumWindows(AddressOf EnumWindowProc, 0)
        Return fFSVer
    End Function

    ''' <summary>
    ''' Reads the SDK folder for an edition from the registry. FSVER_FS9 has no key and gives an
    ''' empty string. The fFSVer parameter hides the module field of the same name.
    ''' </summary>
    Friend Function GetPathToSDK(ByVal fFSVer As Integer) As String
        ' Sized with FSVER_ALL + 1 rows to hold the extra row at index FSVER_ALL. Callers passing
        ' 0 to FSVER_PV9 never reach that row.
        Dim sRegKeys(,) As String = New String(FSVER_ALL, 1) {}, sPath As String

        sRegKeys(FSVER_FS9, 0) = "" : sRegKeys(FSVER_FS9, 1) = ""
        sRegKeys(FSVER_FSX, 0) = "Flight Simulator X SDK" : sRegKeys(FSVER_FSX, 1) = "SdkRootDir"
        sRegKeys(FSVER_SE, 0) = "Flight Simulator X SDK" : sRegKeys(FSVER_SE, 1) = "SdkRootDir"
        sRegKeys(FSVER_PV1, 0) = "Prepar3D_SDK" : sRegKeys(FSVER_PV1, 1) = "SetupPath"
        sRegKeys(FSVER_PV2, 0) = "Prepar3D v2 SDK" : sRegKeys(FSVER_PV2, 1) = "SetupPath"
        sRegKeys(FSVER_PV3, 0) = "Prepar3D v3 SDK" : sRegKeys(FSVER_PV3, 1) = "SetupPath"
        sRegKeys(FSVER_PV4, 0) = "Prepar3D v4 SDK" : sRegKeys(FSVER_PV4, 1) = "SetupPath"
        sRegKeys(FSVER_PV5, 0) = "Prepar3D v5 SDK" : sRegKeys(FSVER_PV5, 1) = "SetupPath"
        sRegKeys(FSVER_PV6, 0) = "Prepar3D v6 SDK" : sRegKeys(FSVER_PV6, 1) = "SetupPath"
        sRegKeys(FSVER_PV7, 0) = "Prepar3D v7 SDK" : sRegKeys(FSVER_PV7, 1) = "SetupPath"
        sRegKeys(FSVER_PV8, 0) = "Prepar3D v8 SDK" : sRegKeys(FSVER_PV8, 1) = "SetupPath"
        sRegKeys(FSVER_PV9, 0) = "Prepar3D v9 SDK" : sRegKeys(FSVER_PV9, 1) = "SetupPath"
        sRegKeys(FSVER_ALL, 0) = "Prepar3D v10 SDK" : sRegKeys(FSVER_ALL, 1) = "SetupPath"

        If sRegKeys(fFSVer, 0) <> "" Then
            ' fStrip is True, so GetRegItem already drops one trailing backslash. An empty string
            ' comes back when the key or value is absent.
            sPath = GetRegItem(sRegKeys(fFSVer, 0), sRegKeys(fFSVer, 1), True, False, "")
            If sPath.EndsWith("\") Then sPath = sPath.Substring(0, sPath_SDK(fFSVer).Length - 1)
            Return sPath
        End If
        Return ""
    End Function


    ''' <summary>
    ''' Three-way result: -1 for FSVER_NONE, 0 for FSVER_FS9, and 1 for every other value,
    ''' out-of-range ones included.
    ''' </summary>
    Friend Function FSVerIsFSXBased(ByVal fFSVer As Integer) As Integer
        Select Case fFSVer
            Case FSVER_NONE : Return -1
            Case FSVER_FS9 : Return 0
            Case Else : Return 1
        End Select
    End Function
    ''' <summary>
    ''' Finds BglComp.exe for an edition and returns its full path, or an empty string when the file
    ''' is not there. FSVER_FS9 looks beside the application, while the other editions look under
    ''' their cached SDK folder, so sPath_SDK must be filled first.
    ''' </summary>
    Friend Function GetCompilerPath_Version(ByVal fFSVer As Integer) As String
        Dim sPath_RelToSDK() As String = New String(FSVER_ALL - 1) {}
        Dim sPath_Test As String

        sPath_RelToSDK(FSVER_FS9) = ""
        sPath_RelToSDK(FSVER_FSX) = "\Environment Kit\BGL Compiler SDK"
        sPath_RelToSDK(FSVER_SE) = "\Environment Kit\BGL Compiler SDK"
        sPath_RelToSDK(FSVER_PV1) = "\Environment SDK\BGL Compiler SDK"
        sPath_RelToSDK(FSVER_PV2) = "\Environment SDK\BGL Compiler SDK"
        sPath_RelToSDK(FSVER_PV3) = "\Environment SDK\BGL Compiler SDK"
        sPath_RelToSDK(FSVER_PV4) = "\World\Scenery"
        sPath_RelToSDK(FSVER_PV5) = "\World\Scenery"
        sPath_RelToSDK(FSVER_PV6) = "\World\Scenery"
        sPath_RelToSDK(FSVER_PV7) = "\World\Scenery"
        sPath_RelToSDK(FSVER_PV8) = "\World\Scenery"
        sPath_RelToSDK(FSVER_PV9) = "\World\Scenery"

        ' Worked case: with no SDK folder the result stays empty, gets "\BglComp.exe" appended,
        ' fails the existence test and is cleared, so every miss ends as an empty string.
        GetCompilerPath_Version = ""
        If sPath_RelToSDK(fFSVer) = "" Then
            sPath_Test = Application.StartupPath & "\bglcomp.exe"
            If FileExists(sPath_Test, False) Then GetCompilerPath_Version = Application.StartupPath
        ElseIf sPath_SDK(fFSVer) <> "" Then
            GetCompilerPath_Version = sPath_SDK(fFSVer) & sPath_RelToSDK(fFSVer)
        End If
        GetCompilerPath_Version &= "\BglComp.exe"
        If Not FileExists(GetCompilerPath_Version, False) Then GetCompilerPath_Version = ""
    End Function
    ''' <summary>
    ''' Asks the user to browse to the compiler and rejects any file not named bglcomp.exe (case
    ''' ignored) until the user cancels. An accepted path is also stored in sPath_BGLComp for a
    ''' valid edition, so CompileBGL finds it next time without asking.
    ''' </summary>
    Friend Function GetCompilerPath_User(ByVal fFSVer As Integer) As String
        Dim fd As New OpenFileDialog, sTitle As String

        GetCompilerPath_User = ""
        sTitle = FSControls_MakeFSVerString(fFSVer)
        MsgBox("Please locate BGLComp.exe for " & sTitle & " with the next dialog. (It is usually found in the BGL_Compiler section of the Environment SDK")
        Do
            ' A name rejected on the last pass is not kept, so Cancel ends the loop.
            GetCompilerPath_User = ""
            fd.CheckFileExists = False
            fd.Filter = "EXE Files (*.exe)|*.exe|All files (*.*)|*.*"
            If fd.ShowDialog = System.Windows.Forms.DialogResult.OK Then GetCompilerPath_User = fd.FileName
            fd.Dispose()
            If GetCompilerPath_User = "" Then
                Exit Do
            ElseIf GetCompilerPath_User.EndsWith("\bglcomp.exe", StringComparison.OrdinalIgnoreCase) Then
                Exit Do
            Else
                MsgBox("That is not the " & sTitle & " compiler.", MsgBoxStyle.Exclamation)
            End If
        Loop
        ' An empty result leaves the cached path as it was.
        If GetCompilerPath_User <> "" And fFSVer >= 0 And fFSVer <= (FSVER_ALL - 1) Then sPath_BGLComp(fFSVer) = GetCompilerPath_User
    End Function
    ''' <summary>
    ''' Range-checked read of the cached compiler path. Out-of-range editions, FSVER_NONE included,
    ''' give an empty string.
    ''' </summary>
    Friend Function CurrentCompilerPath(ByVal fFSVer As Integer) As String
        If fFSVer >= 0 And fFSVer <= (FSVER_ALL - 1) Then Return sPath_BGLComp(fFSVer)
        Return ""
    End Function
    ''' <summary>
    ''' Runs the edition's BGL compiler on one XML file and returns True only when nothing was
    ''' reported. The compiler comes from the cache, or from the user when the cached file is
    ''' missing. Every error text, including a cancelled compiler choice, ends in one critical
    ''' message box.
    ''' </summary>
    Friend Function CompileBGL(ByVal sPath_XML As String, ByVal fFSVer As Integer) As Boolean
        Dim Comp As New Process
        Dim sError As String = "", sOutput As String = ""

        If fFSVer <> FSVER_NONE Then
            Comp.StartInfo.FileName = CurrentCompilerPath(fFSVer)
            If Not (FileExists(Comp.StartInfo.FileName, False)) Then Comp.StartInfo.FileName = GetCompilerPath_User(fFSVer)
            If Comp.StartInfo.FileName <> "" Then
                ' The path is wrapped in double quotes so that a folder with spaces reaches the
                ' compiler as one argument.
                Comp.StartInfo.Arguments = Chr(34) & sPath_XML & Chr(34)
                ' UseShellExecute must be False for RedirectStandardOutput to take effect.
                Comp.StartInfo.UseShellExecute = False
                Comp.StartInfo.RedirectStandardOutput = True
                Try
                    Comp.Start()
                    ' All output is read before WaitForExit. Waiting first could block if the
                    ' compiler filled the pipe buffer while nothing read it.
                    sOutput = Comp.StandardOutput.ReadToEnd
                    Comp.WaitForExit()
                    ' Success is judged only from the text: output containing "ERROR"
                    ' (case-sensitive) counts as failure, whatever the exit code.
                    If sOutput.IndexOf("ERROR") < 0 Then
                        sError = ""
                    Else
                        sError = sOutput
                    End If
                Catch ex As Exception
                    sError = ExMessage("Unable to compile", sPath_XML, ex.Message, False) & vbCrLf & vbCrLf
                Finally
                    Comp.Dispose()
                End Try
            Else
                ' Marks the cancelled-chooser case, so the function still returns False and shows
                ' the message box.
                sError = "*"
            End If
        Else
            sError = "You must first select a target FS version"
        End If
        If sError <> "" Then MsgBox("Compiler Error Output" & vbCrLf & vbCrLf & sError, MsgBoxStyle.Critical)
        Return sError = ""
    End Function

    ''' <summary>
    ''' Locates the main cfg for an edition. The FSVER_PV editions share one file name and differ
    ''' only by folder in GetCfgFilePath. When the search fails, the user may pick the file or
    ''' cancel; cancelling returns an empty string.
    ''' </summary>
    Friend Function GetFSCfgFilePath(ByVal fFSVer As Integer) As String
        Dim sCfgName As String

        Select Case fFSVer
            Case FSVER_FS9 : sCfgName = "FS9"
            Case FSVER_FSX : sCfgName = "FSX"
            Case FSVER_SE : sCfgName = "FSX_SE"
            Case Else : sCfgName = "Prepar3D"
        End Select
        GetFSCfgFilePath = GetCfgFilePath(sCfgName, fFSVer, "")
        If GetFSCfgFilePath = "" Then
            If MsgBox("Unable to locate " & Chr(34) & sCfgName & ".cfg" & Chr(34) & " (which may identify the AI aircraft top folders). Please select it from the next dialog.", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                GetFSCfgFilePath = GetFileToOpen("", False, "", "cfg", "Select " & Chr(34) & sCfgName & ".cfg" & Chr(34) & " file")
                If GetFSCfgFilePath = "" Then MsgBox("AIFP will now continue, but all available aircraft may not be detected")
            End If
        End If
    End Function
    ''' <summary>
    ''' Builds the folder, the edition subfolder and sCfgName plus ".cfg" into one path, and returns
    ''' it if the file exists, else an empty string. With sSearchFolder set, only that folder is
    ''' tried. Otherwise the roaming, common and local application-data folders are tried in turn,
    ''' with iLoc choosing which. Out-of-range editions return an empty string.
    ''' </summary>
    Friend Function GetCfgFilePath(ByVal sCfgName As String, ByVal fFSver As Integer, ByVal sSearchFolder As String) As String
        Dim iLoc As Integer
        Dim bNoSE_Alt As Boolean = False
        Dim sPath_CfgRelToSpecFolder() As String = New String(FSVER_ALL - 1) {}

        sPath_CfgRelToSpecFolder(FSVER_FS9) = "Microsoft\FS9\"
        sPath_CfgRelToSpecFolder(FSVER_FSX) = "Microsoft\FSX\"
        sPath_CfgRelToSpecFolder(FSVER_SE) = "Microsoft\FSX-SE\"
        sPath_CfgRelToSpecFolder(FSVER_PV1) = "Lockheed Martin\Prepar3D v1\"
        sPath_CfgRelToSpecFolder(FSVER_PV2) = "Lockheed Martin\Prepar3D v2\"
        sPath_CfgRelToSpecFolder(FSVER_PV3) = "Lockheed Martin\Prepar3D v3\"
        sPath_CfgRelToSpecFolder(FSVER_PV4) = "Lockheed Martin\Prepar3D v4\"
        sPath_CfgRelToSpecFolder(FSVER_PV5) = "Lockheed Martin\Prepar3D v5\"
        sPath_CfgRelToSpecFolder(FSVER_PV6) = "Lockheed Martin\Prepar3D v6\"
        sPath_CfgRelToSpecFolder(FSVER_PV7) = "Lockheed Martin\Prepar3D v7\"
        sPath_CfgRelToSpecFolder(FSVER_PV8) = "Lockheed Martin\Prepar3D v8\"
        sPath_CfgRelToSpecFolder(FSVER_PV9) = "Lockheed Martin\Prepar3D v9\"

        GetCfgFilePath = ""
        If fFSver >= 0 And fFSver <= (FSVER_ALL - 1) Then
            ' Only an FSVER_SE request gets a second attempt with the FSVER_FSX subfolder.
            bNoSE_Alt = (fFSver = FSVER_SE)
NextAttempt:
            Do
                If sSearchFolder <> "" Then
                    GetCfgFilePath = sSearchFolder
                Else
                    Select Case iLoc
                        Case 0 : GetCfgFilePath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                        Case 1 : GetCfgFilePath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
                        Case Else : GetCfgFilePath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                    End Select
                End If
                ' Each relative part in the table already ends with a backslash, so only the file
                ' name follows it.
                GetCfgFilePath &= "\" & sPath_CfgRelToSpecFolder(fFSver) & sCfgName & ".cfg"

                If FileExists(GetCfgFilePath, False) Then Exit Do
                ' The loop ends once iLoc has passed 2, or after the single try when a search
                ' folder was given.
                If iLoc > 2 Or sSearchFolder <> "" Then
                    GetCfgFilePath = ""
                    Exit Do
                End If
                iLoc += 1
            Loop
            ' After this switch fFSver is FSVER_FSX, so the condition is False on the next pass
            ' and the retry happens at most once.
            If GetCfgFilePath = "" And bNoSE_Alt And fFSver = FSVER_SE Then
                fFSver = FSVER_FSX
                GoTo NextAttempt
            End If
        End If
    End Function
    ''' <summary>
    ''' Reads an INI-style cfg and returns the values of the listed keys from every section whose
    ''' header matches sBlock. A block or item ending in "." matches by prefix ("Area." matches
    ''' [Area.001], "SimObjectPaths." matches SimObjectPaths.0, .1 and so on); otherwise the name
    ''' must match exactly. With several items, each matching section contributes one record of
    ''' items.Count entries in item order, blank for absent keys. With one item, each matching line
    ''' appends one value.
    ''' </summary>
    Friend Function GetCfgData(ByVal sPath_Cfg As String, ByVal sBlock As String, ByVal items() As String, ByVal fFSVer As Integer) As List(Of String)
        Dim list As New List(Of String), line As String
        Dim listData As New List(Of String)
        Dim iL, iI, iKV, iV As Integer
        Dim iLineElement As Integer

        If ReadTextFile_List(sPath_Cfg, list) > 0 Then
            For iL = 0 To list.Count - 1
                line = list(iL)
                If line.StartsWith("[" & sBlock, StringComparison.OrdinalIgnoreCase) AndAlso line.EndsWith("]") Then
                    ' For an exact block, the header length must equal the name plus the two
                    ' brackets, so "Main" accepts only [Main].
                    If sBlock.EndsWith(".") OrElse line.Length = sBlock.Length + 2 Then
                        ' iLineElement marks where this section's record starts, so values land at
                        ' iLineElement plus the item index, whatever order the keys appear in.
                        iLineElement = listData.Count
                        If items.Count > 1 Then
                            For iI = 0 To items.Count - 1
                                listData.Add("")
                            Next
                        End If
                        ' Reads up to the next header. iL is advanced with each line, so the outer
                        ' loop resumes after this section instead of rescanning its lines.
                        For iI = iL + 1 To list.Count - 1
                            line = list(iI)
                            If line.StartsWith("[") Then Exit For
                            iL = iL + 1
                            iV = line.IndexOf("=")
                            If iV > 0 Then
                                ' Items are tried from last to first. iKV ends at -1 when no item
                                ' matched, which the next test relies on.
                                For iKV = items.Count - 1 To 0 Step -1
                                    ' For an exact item, iV is the position of "=" in the
                                    ' untrimmed line, so the "=" must follow the name directly:
                                    ' "Path=" matches "Path", but "Path =" and " Path=" do not.
                                    If line.Substring(0, iV).Trim.StartsWith(items(iKV), StringComparison.OrdinalIgnoreCase) AndAlso (items(iKV).EndsWith(".") OrElse iV = items(iKV).Length) Then Exit For
                                Next
                                If iKV >= 0 Then
                                    line = line.Substring(iV + 1)
                                    ' Cuts the value at a CR LF pair, then at a "//" comment, then
                                    ' trims it.
                                    line = line.Substring(0, (line & vbCrLf).IndexOf(vbCrLf))
                                    line = line.Substring(0, (line & "//").IndexOf("//")).Trim
                                    ' Appending a quote before Substring drops the opening quote
                                    ' and the last character: a quoted abc (5 characters) becomes
                                    ' abc.
                                    If line.StartsWith(Chr(34)) Then line = (line & Chr(34)).Substring(1, line.Length - 2)
                                    If items.Count > 1 Then
                                        ' A repeated key in the same section overwrites the
                                        ' earlier value in the record.
                                        listData(iLineElement + iKV) = line
                                    Else
                                        listData.Add(line)
                                    End If
                                End If
                            End If
                        Next iI
                    End If
                End If
            Next iL
        End If
        ' The list is empty when the file cannot be read, has no lines, or has no matching
        ' section.
        Return listData
    End Function

    ''' <summary>
    ''' Fills listACTopFolders with the folders that hold aircraft for an edition and returns True
    ''' when any remain. FSVER_FS9 uses one folder under the install path without further checks.
    ''' Other editions read the SimObjectPaths entries of the main cfg, and FSVER_PV2 upward also
    ''' read add-on cfgs and add-on.xml files. Relative entries are made absolute against the
    ''' install path, then the list is sorted, de-duplicated and cleared of missing folders.
    ''' </summary>
    Friend Function GetAircraftTopFolders(ByVal fFSVer As Integer, ByRef listACTopFolders As List(Of String)) As Boolean
        Dim listVC, listAO As New List(Of String)

        ' The list is passed ByRef, so a caller may hand in Nothing and get a new list back. An
        ' existing list is emptied first.
        If listACTopFolders Is Nothing Then
            listACTopFolders = New List(Of String)
        Else
            listACTopFolders.Clear()
        End If
        If fFSVer = FSVER_FS9 Then
            listACTopFolders.Add(sPathFS(FSVER_FS9) & "\Aircraft")
        Else ' FSX & Prepar3D should read from cfg
            listACTopFolders.AddRange(GetCfgData(sPath_CfgFS(fFSVer), "Main", New String() {"SimObjectPaths."}, fFSVer))
            If fFSVer >= FSVER_PV2 Then
                ' SimObjects.cfg [Entry.n] sections give their Path values directly. Add-ons.cfg
                ' [Package.n] Path values are each handed to GetAddonSimobjectFolder.
                listACTopFolders.AddRange(GetCfgData(GetCfgFilePath("SimObjects", fFSVer, ""), "Entry.", New String() {"Path"}, fFSVer))
                For Each sPackage As String In GetCfgData(GetCfgFilePath("Add-Ons", fFSVer, ""), "Package.", New String() {"Path"}, fFSVer)
                    GetAddonSimobjectFolder(sPackage, listACTopFolders)
                Next
                ' The documents folder name embeds fFSVer - FSVER_P3D + 2 as the version number:
                ' FSVER_PV4 (6) gives 6 - 4 + 2 = 4.
                Dim sPath As String = My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\Prepar3d v" & (fFSVer - FSVER_P3D + 2).ToString & " Files\add-ons"
                If FolderExists(sPath) Then
                    ' Only direct subfolders are checked here, each for an add-on.xml file inside
                    ' it.
                    For Each sSubFolder As String In My.Computer.FileSystem.GetDirectories(sPath, FileIO.SearchOption.SearchTopLevelOnly)
                        sPath = sSubFolder & "\add-on.xml"
                        If FileExists(sPath, False) Then
                            GetAddonSimobjectFolder(sPath, listACTopFolders)
                        End If
                    Next
                End If
                sPath = My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\Prepar3d v" & (fFSVer - FSVER_P3D + 2).ToString & " Add-ons"
                If FolderExists(sPath) Then
                    ' This second folder is searched through all its subfolders for any file whose
                    ' name ends in add-on.xml.
                    For Each sFile As String In My.Computer.FileSystem.GetFiles(sPath, FileIO.SearchOption.SearchAllSubDirectories, New String() {"*add-on.xml"})
                        GetAddonSimobjectFolder(sFile, listACTopFolders)
                    Next
                End If
            End If
            Dim iA As Integer
            For iA = 0 To listACTopFolders.Count - 1
                ' Cfg entries may be relative to the install folder. Entries from add-on XML files
                ' are made absolute by GetAddonSimobjectFolder.
                If Not Path.IsPathRooted(listACTopFolders(iA)) Then
                    listACTopFolders(iA) = FSControls_GetFSPath(fFSVer) & "\" & listACTopFolders(iA)
                End If
            Next
            ' Sorting places case-equal duplicates next to each other, so the backward pass can
            ' drop them by comparing neighbours.
            listACTopFolders.Sort()
            ' Walking backwards lets RemoveAt run without shifting entries still to be visited.
            ' From index 1 upward, an entry is kept only when it differs from the one before it
            ' and its folder exists.
            For iA = listACTopFolders.Count - 1 To 1 Step -1
                If Not (listACTopFolders(iA).Equals(listACTopFolders(iA - 1), StringComparison.OrdinalIgnoreCase)) Then If FolderExists(listACTopFolders(iA)) Then Continue For
                listACTopFolders.RemoveAt(iA)
            Next
        End If
        Return listACTopFolders.Count > 0
    End Function
    ''' <summary>
    ''' Reads one add-on XML file and adds to listAddTo the Path of each Addon.Component whose
    ''' Category is SimObjects. Relative paths are resolved against the XML file's folder. A missing
    ''' file adds nothing, while a malformed one makes XmlDocument.Load throw to the caller.
    ''' </summary>
    Private Sub GetAddonSimobjectFolder(ByVal sPath_AddonXML As String, ByRef listAddTo As List(Of String))
        Dim xml As New XmlDocument
        Dim bSimObjects As Boolean
        Dim list As New List(Of String), s As String = ""

        If FileExists(sPath_AddonXML, False) Then
            xml.Load(sPath_AddonXML)
            For Each node As XmlNode In xml.ChildNodes
                ' The root element name is compared case-sensitively here, unlike the child names
                ' below.
                If node.Name.Equals("SimBase.Document") Then
                    For Each Node2 As XmlNode In node.ChildNodes
                        If Node2.Name.Equals("Addon.Component", StringComparison.OrdinalIgnoreCase) Then
                            ' The category flag is reset for each component, so one component's
                            ' category does not carry into the next.
                            bSimObjects = False
                            For Each Node3 As XmlNode In Node2.ChildNodes
                                If Node3.Name.Equals("Category", StringComparison.OrdinalIgnoreCase) AndAlso Node3.InnerText.Equals("SimObjects", StringComparison.OrdinalIgnoreCase) Then
                                    bSimObjects = True
                                ElseIf Node3.Name.Equals("Path", StringComparison.OrdinalIgnoreCase) Then
                                    s = Node3.InnerText
                                End If
                            Next
                            If bSimObjects And s <> "" Then
                                If Not Path.IsPathRooted(s) Then s = Path.GetDirectoryName(sPath_AddonXML) & "\" & s
                                listAddTo.Add(s)
                            End If
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds the shp2vec.exe path under the edition's SDK folder without checking that the file
    ''' exists. Returns an empty string when no SDK folder is cached.
    ''' </summary>
    Friend Function GetShp2Vec(ByVal fFSVer As Integer) As String
        Dim sPath_RelToSDK() As String = New String(FSVER_ALL - 1) {}

        GetShp2Vec = ""
        sPath_RelToSDK(FSVER_FS9) = ""
        sPath_RelToSDK(FSVER_FSX) = "\Environment Kit\Terrain SDK"
        sPath_RelToSDK(FSVER_SE) = "\Environment Kit\Terrain SDK"
        sPath_RelToSDK(FSVER_PV1) = "\Environment SDK"
        sPath_RelToSDK(FSVER_PV2) = "\Environment SDK"
        sPath_RelToSDK(FSVER_PV3) = "\Environment SDK"
        sPath_RelToSDK(FSVER_PV4) = "\World\Terrain"
        sPath_RelToSDK(FSVER_PV5) = "\World\Terrain"
        sPath_RelToSDK(FSVER_PV6) = "\World\Terrain"
        sPath_RelToSDK(FSVER_PV7) = "\World\Terrain"
        sPath_RelToSDK(FSVER_PV8) = "\World\Terrain"
        sPath_RelToSDK(FSVER_PV9) = "\World\Terrain"
        If sPath_SDK(fFSVer) <> "" Then GetShp2Vec = sPath_SDK(fFSVer) & sPath_RelToSDK(fFSVer) & "\shp2vec.exe"
    End Function
    ''' <summary>
    ''' Returns a registry value as a trimmed string, or an empty string when nothing suitable is
    ''' found. The key is tried under HKEY_LOCAL_MACHINE, then HKEY_CURRENT_USER, then HKEY_USERS,
    ''' and the whole lookup is repeated once under Wow6432Node, the 32-bit view on 64-bit Windows.
    ''' With sItem empty, the result is "FOUND" when the key exists. With sFile set, the value is
    ''' kept only if that file exists in the folder it names.
    ''' </summary>
    Friend Function GetRegItem(ByVal sKey As String, ByVal sItem As String, ByVal fStrip As Boolean, ByVal fUninstall As Boolean, ByVal sFile As String) As String
        Dim sPrefix As String = "", reg As Microsoft.Win32.RegistryKey, sValue As Object, sPath_Reg As String = ""

        GetRegItem = ""
        Try
NextAttempt:
            ' The leading text of sKey picks the vendor subfolder placed after SOFTWARE\. The
            ' longer, versioned prefix is tested first because the shorter prefix would also match
            ' it. Comparisons ignore case.
            If sKey.StartsWith("Prepar3D v", StringComparison.OrdinalIgnoreCase) Then
                sPath_Reg = "Lockheed Martin\" & sKey
            ElseIf sKey.StartsWith("Prepar3D", StringComparison.OrdinalIgnoreCase) Then
                sPath_Reg = "LockheedMartin\" & sKey
            ElseIf sKey.StartsWith("Flight SImulator", StringComparison.OrdinalIgnoreCase) Then
                sPath_Reg = "Microsoft\Microsoft Games\" & sKey
            Else
                ' Other keys are used as given, or under the Windows Uninstall key when fUninstall
                ' is set.
                If fUninstall Then
                    sPath_Reg = "Microsoft\Windows\CurrentVersion\Uninstall\" & sKey
                Else
                    sPath_Reg = sKey
                End If
            End If
            ' sPrefix is empty on the first pass and Wow6432Node\ on the second.
            sPath_Reg = "SOFTWARE\" & sPrefix & sPath_Reg
            reg = My.Computer.Registry.LocalMachine.OpenSubKey(sPath_Reg)
            If reg Is Nothing Then reg = My.Computer.Registry.CurrentUser.OpenSubKey(sPath_Reg)
            If reg Is Nothing Then reg = My.Computer.Registry.Users.OpenSubKey(sPath_Reg)
            If Not (reg Is Nothing) Then
                If sItem <> "" Then
                    sValue = reg.GetValue(sItem)
                    If Not (sValue Is Nothing) Then
                        GetRegItem = GetStringFromBytes(GetBytesFromString_ASCII(sValue.ToString), 0, -1).Trim
                        If GetRegItem Is Nothing Then
                            GetRegItem = ""
                        Else
                            ' fStrip removes only one trailing backslash.
                            If fStrip AndAlso GetRegItem.EndsWith("\") Then GetRegItem = GetRegItem.Substring(0, GetRegItem.Length - 1)
                            If sFile <> "" And Not FileExists(GetRegItem & "\" & sFile, False) Then GetRegItem = ""
                        End If
                    End If
                Else
                    GetRegItem = "FOUND"
                End If
                reg.Close()
            End If

            ' Any empty outcome on the first pass (missing key, missing value or failed file
            ' check) triggers the second pass. The non-empty prefix then prevents a third.
            If GetRegItem = "" And sPrefix = "" Then
                sPrefix = "Wow6432Node\"
                GoTo NextAttempt
            End If
        Catch ex As Exception
            ' Any exception, such as a security exception from OpenSubKey, ends the lookup with
            ' this message and an empty result.
            MsgBox("This program accesses data your current Windows access privileges do not permit. If you are not the Administrator, try running as Administrator.")
        End Try
    End Function

    ''' <summary>
    ''' Loads the per-edition paths from INI lines. The arrays are cleared first, so editions absent
    ''' from the INI end up empty rather than keeping earlier values. sPathFS is cleared but not
    ''' loaded; FindFSVersions copies it from sBaseFolderFS after checking each folder.
    ''' </summary>
    Friend Sub Version_GetIniFile(ByRef listIni As List(Of String))
        Dim iI As Integer

        For iI = 0 To FSVER_ALL - 1
            sPathFS(iI) = ""
            sBaseFolderFS(iI) = ""
            sPath_CfgFS(iI) = ""
            sPath_BGLComp(iI) = ""
            sPath_SDK(iI) = ""
        Next
        ' Keys are "Path to " plus FSVER_STR(edition) plus the suffix. The empty suffix gives the
        ' install-folder key.
        GetIni_FSVerItem(listIni, "Path to ", "", sBaseFolderFS)
        GetIni_FSVerItem(listIni, "Path to ", ".cfg", sPath_CfgFS)
        GetIni_FSVerItem(listIni, "Path to ", " SDK", sPath_SDK)
        GetIni_FSVerItem(listIni, "Path to ", " Compiler", sPath_BGLComp)
    End Sub
    ''' <summary>
    ''' Appends the same four groups of keys that Version_GetIniFile reads. Editions with empty
    ''' values write no line.
    ''' </summary>
    Friend Sub Version_SaveIniFile(ByRef listIni As List(Of String))
        SaveIni_FSVerItem(listIni, "Path to ", "", sBaseFolderFS)
        SaveIni_FSVerItem(listIni, "Path to ", ".cfg", sPath_CfgFS)
        SaveIni_FSVerItem(listIni, "Path to ", " SDK", sPath_SDK)
        SaveIni_FSVerItem(listIni, "Path to ", " Compiler", sPath_BGLComp)
    End Sub
    ''' <summary>
    ''' Loads the value array of each control row that has one. Edition rows read the key label +
    ''' edition name + suffix through GetIniVar into value(fsver). Extra rows (FSVER_NONE) use their
    ''' radio button or check box caption in place of the edition name, read through GetFSIniVar,
    ''' and store into value(0).
    ''' </summary>
    Friend Sub GetIni_FSVerItem(ByRef controls As List(Of FSControl), ByRef list As List(Of String), ByVal label As String, ByVal suffix As String)
        Dim iI As Integer, sLine As String = ""

        For iI = 0 To controls.Count - 1
            If Not (controls(iI).value Is Nothing) Then
                If controls(iI).fsver <> FSVER_NONE Then
                    controls(iI).value(controls(iI).fsver) = GetIniVar(label & FSControls_MakeFSVerString(controls(iI).fsver) & suffix, list)
                Else
                    If Not (controls(iI).rb Is Nothing) Then
                        sLine = controls(iI).rb.Text
                    ElseIf Not (controls(iI).chk Is Nothing) Then
                        sLine = controls(iI).chk.Text
                    End If
                    If sLine <> "" Then controls(iI).value(0) = GetFSIniVar(label & sLine & suffix, list)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the lines that the controls overload of GetIni_FSVerItem reads back, using the same
    ''' key rules. Unlike the array overloads, it writes a line even for an empty value.
    ''' </summary>
    Friend Sub SaveIni_FSVerItem(ByRef controls As List(Of FSControl), ByRef list As List(Of String), ByVal label As String, ByVal suffix As String)
        Dim iI As Integer, sLine As String = ""

        For iI = 0 To controls.Count - 1
            If Not (controls(iI).value Is Nothing) Then
                If controls(iI).fsver <> FSVER_NONE Then
                    list.Add(label & FSControls_MakeFSVerString(controls(iI).fsver) & suffix & "=" & controls(iI).value(controls(iI).fsver))
                Else
                    If Not (controls(iI).rb Is Nothing) Then
                        sLine = controls(iI).rb.Text
                    ElseIf Not (controls(iI).chk Is Nothing) Then
                        sLine = controls(iI).chk.Text
                    End If
                    If sLine <> "" Then list.Add(label & sLine & suffix & "=" & controls(iI).value(0))
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Fills all FSVER_ALL slots. An absent key gives an empty string.
    ''' </summary>
    Friend Sub GetIni_FSVerItem(ByRef list As List(Of String), ByVal label As String, ByVal suffix As String, ByRef value() As String)
        Dim iI As Integer

        For iI = 0 To FSVER_ALL - 1
            value(iI) = GetFSIniVar(label & FSControls_MakeFSVerString(iI) & suffix, list)
        Next
    End Sub
    ''' <summary>
    ''' A slot is True only when the stored text is "True", case ignored. Anything else, including
    ''' an absent key, gives False.
    ''' </summary>
    Friend Sub GetIni_FSVerItem(ByRef list As List(Of String), ByVal label As String, ByVal suffix As String, ByRef value() As Boolean)
        Dim iI As Integer

        For iI = 0 To FSVER_ALL - 1
            value(iI) = GetFSIniVar(label & FSControls_MakeFSVerString(iI) & suffix, list).Equals("True", StringComparison.OrdinalIgnoreCase)
        Next
    End Sub
    ''' <summary>
    ''' Only non-empty values are written, so a later load leaves the other editions empty.
    ''' </summary>
    Friend Sub SaveIni_FSVerItem(ByRef list As List(Of String), ByVal label As String, ByVal suffix As String, ByRef value() As String)
        Dim iI As Integer

        For iI = 0 To FSVER_ALL - 1
            If value(iI) <> "" Then list.Add(label & FSControls_MakeFSVerString(iI) & suffix & "=" & value(iI))
        Next
    End Sub
    ''' <summary>
    ''' Only True values are written, since an absent key loads back as False.
    ''' </summary>
    Friend Sub SaveIni_FSVerItem(ByRef list As List(Of String), ByVal label As String, ByVal suffix As String, ByRef value() As Boolean)
        Dim iI As Integer

        For iI = 0 To FSVER_ALL - 1
            If value(iI) Then list.Add(label & FSControls_MakeFSVerString(iI) & suffix & "=" & value(iI).ToString)
        Next
    End Sub

    ''' <summary>
    ''' Returns the trimmed text after the first "=" of the first line whose key starts with sField
    ''' and is followed, after spaces, by "=". The "=" test rejects a longer key that shares the
    ''' prefix: for sField "Path to X", the line "Path to X SDK=..." is skipped because its
    ''' remainder starts with "S". Returns an empty string when no line matches.
    ''' </summary>
    Friend Function GetFSIniVar(ByVal sField As String, ByRef listVar As List(Of String)) As String
        Dim iL As Integer, line As String

        For iL = 0 To listVar.Count - 1
            line = listVar(iL)
            If line.StartsWith(sField, StringComparison.OrdinalIgnoreCase) AndAlso line.Substring(sField.Length).Trim()(0) = "=" Then Return line.Substring(line.IndexOf("=") + 1).Trim
        Next iL
        Return ""
    End Function

    ''' <summary>
    ''' Returns the scenery.cfg to use for an edition, or an empty string after telling the user.
    ''' For FSVER_FS9 it is the file in the install folder, not checked for existence. Other
    ''' editions try the common application-data folder first and take that file at once if present.
    ''' Otherwise the roaming and local copies are compared, and the one written last wins.
    ''' </summary>
    Friend Function FindSceneryLibrary(ByVal fFSVer As Integer) As String
        Const SCENERY_2ND As Integer = 2
        Dim sPath_SL As String
        Dim listLocal As New List(Of String)
        Dim iTest As Integer, ioLast As Date

        sPath_SL = ""
        If fFSVer = FSVER_FS9 Then
            sPath_SL = sPathFS(FSVER_FS9) & "\scenery.cfg"
        Else
            Dim sPath_Test As String = ""
            ' Starting from the minimum date lets the first file found win the comparison.
            ioLast = New Date(0)
            For iTest = 0 To SCENERY_2ND
                ' Each candidate is tried on its own. An exception, for example from GetFileInfo,
                ' skips that candidate through the empty Catch.
                Try
                    Select Case iTest
                        Case 0 : sPath_Test = GetCfgFilePath("scenery", fFSVer, System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData))
                        Case 1 : sPath_Test = GetCfgFilePath("scenery", fFSVer, System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData))
                        Case Else : sPath_Test = GetCfgFilePath("scenery", fFSVer, System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData))
                    End Select
                    If sPath_Test <> "" Then
                        Dim ioModified As Date = My.Computer.FileSystem.GetFileInfo(sPath_Test).LastWriteTime
                        If ioModified > ioLast Then
                            ioLast = ioModified
                            sPath_SL = sPath_Test
                        End If
                        ' A file in the common folder ends the search without comparing dates.
                        If iTest = 0 Then Exit For
                    End If
                Catch
                End Try
            Next
        End If
        If sPath_SL = "" Then MsgBox("Unable to locate " & FSControls_MakeFSVerString(fFSVer) & " Scenery Library")
        Return sPath_SL
    End Function


    ''' <summary>
    ''' Orders ItemSL by Title with String.CompareTo, which is culture-sensitive.
    ''' </summary>
    Friend Class Compare_ItemSL_Title ' used to sort items alphabetically
        Implements IComparer(Of ItemSL)
        Public Function Compare(ByVal x As ItemSL, ByVal y As ItemSL) As Integer _
                Implements IComparer(Of ItemSL).Compare
            Return x.Title.CompareTo(y.Title)
        End Function
    End Class
    ''' <summary>
    ''' Orders ItemSL by Layer, ascending.
    ''' </summary>
    Friend Class Compare_ItemSL_Layer ' used to sort items by layer
        Implements IComparer(Of ItemSL)
        Public Function Compare(ByVal x As ItemSL, ByVal y As ItemSL) As Integer _
                Implements IComparer(Of ItemSL).Compare
            Return x.Layer.CompareTo(y.Layer)
        End Function
    End Class

    ''' <summary>
    ''' One scenery-library entry. Layer -1 with an empty Title and Path marks an unfilled item.
    ''' Qualify records whether the folder held a file accepted by the caller's test, and Active
    ''' mirrors the cfg's Active flag.
    ''' </summary>
    Friend Class ItemSL ' used to sort items alphabetically, and also by layer
        Public Title As String
        Public Path As String
        Public Layer As Integer
        Public Qualify As Boolean
        Public Active As Boolean
        Public Sub New()
            Title = ""
            Path = ""
            Layer = -1
            Qualify = False
            Active = False
        End Sub
    End Class

    ''' <summary>
    ''' Reads the edition's scenery library into listItemsSL, highest layer first, and returns the
    ''' sorted paths that could not be reached or do not exist. Each [Area.n] section gives one
    ''' record of Title, Layer, Local, Remote and Active. The local path wins over the remote one,
    ''' and relative paths are resolved against the install folder. Setting bAbort during the loop
    ''' empties both results.
    ''' </summary>
    Friend Function GetSceneryLibrary(ByVal fFSVer As Integer, ByRef listItemsSL As List(Of ItemSL), ByVal pQualify_File As ProcessQualify_File, ByVal bSWS As Boolean) As List(Of String)
        Dim asFind() As String = {"Title", "Layer", "Local", "Remote", "Active"}
        Dim iTitle As Integer = 0, iLayer As Integer = 1, iLocal As Integer = 2, iRemote As Integer = 3, iActive As Integer = 4
        Dim list As New List(Of String), listFail As New List(Of String), item As ItemSL, iT As Integer, iI, iFiles As Integer
        Dim sPath, sLocal As String, sRemote As String, sRoot As String
        Dim sPath_CfgSL As String = ""

        sRoot = sPathFS(fFSVer)
        ' bAbort is cleared here and polled after each item. Application.DoEvents lets UI events
        ' that set it run while the loop is busy.
        bAbort = False

        listItemsSL.Clear()
        sPath_CfgSL = FindSceneryLibrary(fFSVer)
        If sPath_CfgSL <> "" Then
            ' Records come back as five consecutive entries in asFind order, which the iTitle to
            ' iActive offsets index.
            list = GetCfgData(sPath_CfgSL, "Area.", asFind, fFSVer)
            If list.Count > 0 Then
                ' bSWS adds a fixed, active, qualifying entry for the install's world scenery
                ' folder at layer 0.
                If bSWS Then
                    item = New ItemSL
                    item.Title = FSControls_MakeFSVerString(fFSVer) & "\Scenery\World\scenery"
                    item.Path = sRoot & "\Scenery\World\scenery"
                    item.Layer = 0
                    item.Active = True
                    item.Qualify = True
                    listItemsSL.Add(item)
                End If
                ' The loop steps by the record size, so iI is the start of a record on every pass.
                For iI = 0 To list.Count - 1 Step asFind.Count
                    item = New ItemSL
                    item.Title = list(iI + iTitle)
                    ' CInt throws on a Layer value that is not numeric, and this function does not
                    ' catch it.
                    item.Layer = CInt(list(iI + iLayer).Trim)
                    item.Active = list(iI + iActive).Trim.Equals("true", StringComparison.OrdinalIgnoreCase)
                    sLocal = list(iI + iLocal).Trim
                    sRemote = list(iI + iRemote).Trim
                    ' Areas without a title, or without any path, are dropped and go to neither
                    ' result.
                    If item.Title <> "" And (sLocal <> "" Or sRemote <> "") Then
                        If sLocal <> "" Then
                            sPath = sLocal
                        Else
                            sPath = sRemote
                        End If
                        If sPath.Equals("Addon Scenery\scenery", StringComparison.OrdinalIgnoreCase) Then
                            ' The 21-character "Addon Scenery\scenery" loses its last 8 characters
                            ' and becomes "Addon Scenery".
                            sPath = sPath.Substring(0, sPath.Length - 8)
                        End If
                        If Not Path.IsPathRooted(sPath) Then sPath = sRoot & "\" & sPath
                        ' A UNC path fails when no network is available, and a drive path fails
                        ' when its drive is not ready. Both go to the failure list without the
                        ' folder being touched.
                        If (sPath.StartsWith("\\") AndAlso Not NetworkInterface.GetIsNetworkAvailable()) OrElse (Not sPath.StartsWith("\\") AndAlso Not My.Computer.FileSystem.GetDriveInfo(Path.GetPathRoot(sPath)).IsReady) Then
                            listFail.Add(sPath)
                        Else
                            ' Areas inside the install's Scenery tree, but not its Addon Scenery
                            ' tree, jump to NextItem unless iI equals iT. They then appear in
                            ' neither result.
                            If sPath.StartsWith(sRoot, StringComparison.OrdinalIgnoreCase) Then
                                If Not sPath.StartsWith(sRoot & "\Addon Scenery", StringComparison.OrdinalIgnoreCase) AndAlso sPath.StartsWith(sRoot & "\Scenery", StringComparison.OrdinalIgnoreCase) Then
                                    If iI <> iT Then GoTo NextItem
                                End If
                            End If
                            ' Under the same iI and iT test, the listed path becomes the area's
                            ' scenery subfolder, so the existence check below applies to that
                            ' subfolder.
                            If iI <> iT Then sPath &= "\scenery"
                            If FolderExists(sPath, False) Then
                                item.Path = sPath
                                If Not pQualify_File Is Nothing Then
                                    iFiles = 0
                                    ' pQualify_File, when given, is called on each visible,
                                    ' non-system file in the tree until one scores above zero.
                                    ' Without the delegate every existing folder qualifies.
                                    For Each sFile As String In My.Computer.FileSystem.GetFiles(sPath, FileIO.SearchOption.SearchAllSubDirectories)
                                        If (My.Computer.FileSystem.GetFileInfo(sFile).Attributes And (FileAttributes.Hidden Or FileAttributes.System)) = 0 Then
                                            iFiles = pQualify_File(sFile)
                                            If iFiles > 0 Then Exit For
                                        End If
                                    Next
                                Else
                                    iFiles = 1
                                End If
                                item.Qualify = iFiles > 0
                                listItemsSL.Add(item)
                            Else
                                listFail.Add(sPath)
                            End If
                        End If
                    End If
NextItem:
                    If bAbort Then Exit For
                    Application.DoEvents()
                Next
            End If
        End If

        If bAbort Then
            listItemsSL.Clear()
            listFail = New List(Of String)
        Else
            listFail.Sort()
            ' List.Sort is not stable, so items sharing a layer may come out in any order. The
            ' reverse puts the highest layer first and the layer-0 world entry last.
            listItemsSL.Sort(New Compare_ItemSL_Layer())
            listItemsSL.Reverse()
        End If
        Return listFail
    End Function

    ''' <summary>
    ''' Finds, deletes or appends a [Area.n] section of the edition's scenery.cfg for the folder
    ''' sLocal. Returns 1 after a successful write, 0 when nothing was written (sTitle then receives
    ''' the title of the last matching area), and -1 when the cfg is missing or empty, sLocal is
    ''' empty, or a write fails. bCreate appends a new section, and bDelete removes each matching
    ''' section the user confirms.
    ''' </summary>
    Friend Function UpdateSceneryLibrary(ByVal fFSVer As Integer, ByVal sLocal As String, _
                                        ByVal bCreate As Boolean, ByRef sTitle As String, _
                                        ByVal bDelete As Boolean, ByVal bEnable As Boolean) As Integer

        Dim listAltered() As String = Nothing
        Dim fSuccess As Boolean = False, sDetail As String = ""
        Dim iMaxArea As Integer, iMaxLayer As Integer, iArea As Integer, iDel As Integer, iLine As Integer
        Dim sLine As String, sText As String
        Dim sRemote As String, iI As Integer, sPath_CfgSL As String, sRoot As String

        UpdateSceneryLibrary = -1
        fSuccess = False
        sPath_CfgSL = FindSceneryLibrary(fFSVer)
        ' The file is read only when both the cfg path and sLocal are non-empty.
        If sPath_CfgSL <> "" And sLocal <> "" AndAlso ReadTextFile_Line(sPath_CfgSL, listAltered) > 0 Then
            sRoot = sPathFS(fFSVer)
            iMaxArea = 0
            iMaxLayer = 0
            iArea = -1
            iI = 0
            iDel = -1
            ' One pass collects the highest area number and, when creating, the highest layer, and
            ' handles each Local line as it meets it. iArea holds the index of the latest section
            ' header seen, or -1 before the first.
            While (iI < listAltered.Count)
                sLine = listAltered(iI).Trim
                If sLine.TrimStart(New Char() {}).StartsWith("[Area.", StringComparison.OrdinalIgnoreCase) Then
                    iArea = iI
                    iMaxArea = Math.Max(iMaxArea, MakeInt(sLine.Substring(6), ""))
                ElseIf sLine.TrimStart(New Char() {}).StartsWith("Local", StringComparison.OrdinalIgnoreCase) Then
                    sText = GetStringValue(sLine, False)
                    ' A Local value matches when it, or the install path joined to it, starts with
                    ' sLocal, so a parent folder matches every area inside it.
                    If sText.StartsWith(sLocal, StringComparison.OrdinalIgnoreCase) OrElse (sRoot & "\" & sText).StartsWith(sLocal, StringComparison.OrdinalIgnoreCase) Then
                        ' Scans forward from the header, within this section, for its Title line,
                        ' whose value is shown to the user and reported back.
                        iLine = iArea + 1
                        Do While iLine < listAltered.Count AndAlso Not listAltered(iLine).TrimStart(New Char() {}).StartsWith("[Area.", StringComparison.OrdinalIgnoreCase)
                            If listAltered(iLine).TrimStart(New Char() {}).StartsWith("Title", StringComparison.OrdinalIgnoreCase) Then Exit Do
                            iLine += 1
                        Loop
                        If listAltered(iLine).TrimStart(New Char() {}).StartsWith("Title", StringComparison.OrdinalIgnoreCase) Then sDetail = GetStringValue(listAltered(iLine).Trim, False)
                        If bDelete And iArea >= 0 Then
                            If MsgBox("Scenery Library item for " & Chr(34) & sDetail & Chr(34) & " to be deleted. OK?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                ' iDel keeps the position of the first confirmed deletion.
                                ' Compaction below starts there because nothing before it changed.
                                If iDel = -1 Then iDel = iLine
                                ' The section is blanked from its header up to the next header
                                ' rather than removed, so indices stay valid for the rest of the
                                ' pass.
                                iLine = iArea
                                Do
                                    listAltered(iLine) = ""
                                    iLine += 1
                                Loop While iLine < listAltered.Count AndAlso Not listAltered(iLine).TrimStart(New Char() {}).StartsWith("[Area.", StringComparison.OrdinalIgnoreCase)
                            End If
                        ElseIf sLocal.Equals(sText, StringComparison.OrdinalIgnoreCase) OrElse sLocal.Equals(sRoot & "\" & sText, StringComparison.OrdinalIgnoreCase) Then
                            ' Without delete, an exact match, relative or absolute, ends the
                            ' search early.
                            Exit While
                        End If
                    End If
                ElseIf bCreate AndAlso sLine.TrimStart(New Char() {}).StartsWith("Layer", StringComparison.OrdinalIgnoreCase) Then
                    iMaxLayer = Math.Max(iMaxLayer, CInt(GetNumericValue(sLine, False)))
                End If
                iI += 1
            End While
            If bCreate Then
                ' A folder inside the install path is stored in Local, relative to that path, with
                ' Remote empty. Any other folder goes into Remote with Local empty. Example:
                ' install path D:\Sim and sLocal D:\Sim\Addon Scenery\X give Local=Addon
                ' Scenery\X.
                If sLocal.StartsWith(sRoot) Then
                    sLocal = sLocal.Substring(sRoot.Length + 1).TrimEnd(New Char() {})
                    sRemote = ""
                Else
                    sRemote = sLocal
                    sLocal = ""
                End If
                ' The new section is numbered and layered one above the highest seen: with
                ' [Area.012] and Layer=12 as the highest, it becomes [Area.013] with Layer=13.
                sText = vbCrLf & "[Area." & Format(iMaxArea + 1, "#000") & "]" _
                        & vbCrLf & "Title=" & sTitle _
                        & vbCrLf & "Local=" & sLocal _
                        & vbCrLf & "Remote=" & sRemote _
                        & vbCrLf & "Active=" & IIf(bEnable, "TRUE", "FALSE").ToString & vbCrLf _
                        & "Required=FALSE" & vbCrLf _
                        & "Layer=" & (iMaxLayer + 1).ToString & vbCrLf

                If WriteTextFile(sPath_CfgSL, sText, True) Then
                    UpdateSceneryLibrary = 1
                Else
                    UpdateSceneryLibrary = -1
                End If
            ElseIf bDelete And iDel >= 0 Then
                iLine = iDel

                ' From iDel on, a blank line is kept only if it is the first line or the line
                ' before it is not blank, so the runs of blanks left by deleted sections shrink to
                ' one. Writes go to iLine, which never passes iI, so each test reads lines not yet
                ' overwritten.
                For iI = iDel To listAltered.Count - 1
                    If iI = 0 Or listAltered(iI).Trim <> "" Or listAltered(iI - 1).Trim <> "" Then
                        listAltered(iLine) = listAltered(iI)
                        iLine += 1
                    End If
                Next
                ' Drops the tail that compaction left behind.
                ReDim Preserve listAltered(iLine - 1)
                DeleteFile(sPath_CfgSL, False)
                If WriteTextFile(sPath_CfgSL, Join(listAltered, vbCrLf)) Then
                    UpdateSceneryLibrary = 1
                Else
                    UpdateSceneryLibrary = -1
                End If
            Else
                ' sTitle is ByRef, and it is set only when the caller passed a non-Nothing string.
                If sTitle IsNot Nothing Then sTitle = sDetail
                UpdateSceneryLibrary = 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Checks whether scenery.cfg already has an area whose Local value equals sPath_Local, either
    ''' absolute or relative to the install folder. If found, it returns 1 when only checking and 0
    ''' when creating, adding nothing. If not found with bCreate set, it appends a new active
    ''' section one area number and one layer above the highest and returns 1, or -1 when the write
    ''' fails. It returns 0 when not found without bCreate, and -1 when the cfg is missing or empty.
    ''' </summary>
    Friend Function SceneryLibraryItem(ByVal fFSVer As Integer, ByVal sPath_Local As String, ByVal bCreate As Boolean, ByVal sName As String) As Integer
        Dim fSuccess As Boolean = False, sDetail As String = ""
        Dim asLines() As String = Nothing
        Dim iArea As Integer, iLayer As Integer
        Dim sRoot As String
        Dim sPath_CfgSL As String

        SceneryLibraryItem = 0
        fSuccess = False
        sPath_CfgSL = FindSceneryLibrary(fFSVer)
        If sPath_CfgSL <> "" Then
            sRoot = FSControls_GetFSPath(fFSVer)
            If ReadTextFile_Line(sPath_CfgSL, asLines) > 0 Then

                iArea = 0
                iLayer = 0
                For Each sLine As String In asLines
                    sLine = sLine.Trim
                    If sLine.TrimStart(New Char() {}).StartsWith("Local") Then
                        sDetail = GetStringValue(sLine, False)
                        If sPath_Local.Equals(sDetail, StringComparison.OrdinalIgnoreCase) OrElse sPath_Local.Equals(sRoot & "\" & sDetail, StringComparison.OrdinalIgnoreCase) Then
                            Return CInt(IIf(bCreate, 0, 1))
                        End If
                    ElseIf bCreate Then
                        If sLine.TrimStart(New Char() {}).StartsWith("[Area", StringComparison.OrdinalIgnoreCase) Then
                            ' Val reads the digits after "[Area.": for "[Area.012]", Substring(6)
                            ' is "012]" and Val gives 12.
                            iArea = Math.Max(iArea, CInt(Val(sLine.Substring(6))))
                        ElseIf bCreate AndAlso sLine.TrimStart(New Char() {}).StartsWith("Layer") Then
                            iLayer = Math.Max(iLayer, CInt(GetNumericValue(sLine, False)))
                        End If
                    End If
                Next
                If bCreate Then
                    ' A path inside the install folder is stored relative to it; any other path is
                    ' stored in full as Local.
                    If sPath_Local.StartsWith(sRoot) Then sPath_Local = sPath_Local.Substring(sRoot.Length + 1).TrimEnd(New Char() {})
                    ' Unlike the section written by UpdateSceneryLibrary, this one has no Remote
                    ' line and is written as active.
                    sDetail = vbCrLf & "[Area." & Format(iArea + 1, "000") & "]" _
                        & vbCrLf & "Title=" & sName _
                        & vbCrLf & "Local=" & sPath_Local _
                        & vbCrLf & "Active=TRUE" & vbCrLf _
                        & "Required=FALSE" & vbCrLf & "Layer" & "=" & (iLayer + 1) & vbCrLf

                    If WriteTextFile(sPath_CfgSL, sDetail, True, 1) Then
                        Return 1
                    Else
                        Return -1
                    End If
                End If
                Return 0
            Else
                Return -1
            End If
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Builds the XToMdl.exe path under the edition's SDK folder without checking that the file
    ''' exists. FSVER_FS9 gives an empty string.
    ''' </summary>
    Friend Function GetXToMdl(ByVal fFSver As Integer) As String
        Dim sPath_RelToSDK() As String = New String(FSVER_ALL - 1) {}

        sPath_RelToSDK(FSVER_FS9) = ""
        sPath_RelToSDK(FSVER_FSX) = "\Environment Kit\Modeling SDK\FSX_GmaxGamePack"
        sPath_RelToSDK(FSVER_SE) = "\Environment Kit\Modeling SDK\FSX_GmaxGamePack"
        sPath_RelToSDK(FSVER_PV1) = "\Environment Kit\Modeling SDK\3DSM2012"
        sPath_RelToSDK(FSVER_PV2) = "\Modeling SDK\3DSM2012"
        sPath_RelToSDK(FSVER_PV3) = "\Modeling SDK\3DSM2012"
        sPath_RelToSDK(FSVER_PV4) = "\Modeling\3ds Max\3DSM2012"
        sPath_RelToSDK(FSVER_PV5) = "\Modeling\3ds Max\3DSM2012"
        sPath_RelToSDK(FSVER_PV6) = "\Modeling\3ds Max\3DSM2012"
        sPath_RelToSDK(FSVER_PV7) = "\Modeling\3ds Max\3DSM2012"
        sPath_RelToSDK(FSVER_PV8) = "\Modeling\3ds Max\3DSM2012"
        sPath_RelToSDK(FSVER_PV9) = "\Modeling\3ds Max\3DSM2012"
        If sPath_RelToSDK(fFSver) <> "" Then
            Return sPath_SDK(fFSver) & sPath_RelToSDK(fFSver) & "\Plugins\XToMdl.exe"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' One row of edition controls. fsver is the row's edition, or FSVER_NONE for an extra row
    ''' added by FSControls_Register_Extra. value, when set, is an array indexed by edition (index 0
    ''' for extra rows) holding the path shown in tb. Any of the four controls may be Nothing.
    ''' </summary>
    Friend Class FSControl
        Friend rb As RadioButton = Nothing, chk As CheckBox = Nothing, tb As TextBox = Nothing, btn As Button = Nothing
        Friend value() As String = Nothing
        Friend fsver As Integer = FSVER_NONE

        Friend Sub New()
        End Sub
    End Class
    ''' <summary>
    ''' Lays out radio-button rows. The group box goes at (x, y), sized by ConfigureGroupBox. Each
    ''' row then gets a text box from column iC and a button ending at the right edge, width, with
    ''' rows two font heights apart. Returns the y below the last row. Every row with a button needs
    ''' a text box, whose height sets the button's.
    ''' </summary>
    Friend Function FSControls_Configure(ByVal lbl As Label, ByVal gb As GroupBox, ByRef controls As List(Of FSControl), ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByRef frm As Form) As Integer
        Dim rbs(controls.Count - 1) As RadioButton
        Dim iI As Integer, iC, iL_TB, iB_TB, iText As Integer
        Dim sSample As String = ""

        FSControls_Configure = y
        If controls.Count > 0 Then
            For iI = 0 To controls.Count - 1
                If Not (controls(iI).btn Is Nothing) Then
                    sSample = controls(iI).btn.Text
                    Exit For
                End If
            Next
            iText = 0
            If sSample <> "" Then
                Using g As Drawing.Graphics = frm.CreateGraphics
                    ' Button width is the caption width plus two font heights: a 40-pixel caption
                    ' with a 16-pixel font gives 72, so with width 500 the buttons start at 428.
                    iText = CInt(g.MeasureString(sSample, frm.Font).Width) + (frm.Font.Height * 2)
                End Using
            End If
            iL_TB = width
            If iText > 0 Then iL_TB -= iText
            For iI = 0 To controls.Count - 1
                rbs(iI) = controls(iI).rb
            Next

            gb.Size = ConfigureGroupBox(rbs, -1, False, False, frm)
            gb.Location = New Point(x, y)
            iC = gb.Location.X + gb.Width + frm.Font.Height \ 2
            ' \ ranks below * in VB, so this is (Height * 3) \ 2. Together with the half-height
            ' offset of iC, the text box ends one font height left of the buttons.
            iB_TB = iL_TB - frm.Font.Height * 3 \ 2 - (x + gb.Width)
            If Not (lbl Is Nothing) Then
                ' Centres the label between iC and one font height left of the buttons, half a
                ' font height above y.
                lbl.Location = New Point(iC + (iL_TB - CInt(frm.Font.Height) - iC - lbl.Width) \ 2, y - frm.Font.Height \ 2)
                y += frm.Font.Height
            End If
            y += frm.Font.Height
            For iI = 0 To controls.Count - 1
                If Not (controls(iI).tb Is Nothing) Then
                    controls(iI).tb.Location = New Point(iC, y)
                    controls(iI).tb.Width = iB_TB
                End If
                If Not (controls(iI).btn Is Nothing) Then
                    controls(iI).btn.Location = New Point(iL_TB, y - 2)
                    controls(iI).btn.Size = New Size(iText, controls(iI).tb.Height + 4)
                End If
                y += frm.Font.Height * 2
            Next iI
        End If
        FSControls_Configure = y
    End Function
    ''' <summary>
    ''' Lays out check-box rows. With x or width negative, the check boxes go side by side in one
    ''' row (bEven). Otherwise each row stacks a check box, right-aligned against the text-box
    ''' column, with its text box and its button. Returns the y below the layout. Every row needs a
    ''' check box here.
    ''' </summary>
    Friend Function FSControls_Configure_Chks(ByVal lbl As Label, ByRef controls As List(Of FSControl), ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByRef frm As Form) As Integer
        Dim bEven As Boolean = (width < 0) Or (x < 0)
        Dim iI As Integer, iC, iL_TB, iB_TB, iText, iWidthCheck As Integer
        Dim sSample As String = ""

        FSControls_Configure_Chks = y
        If controls.Count > 0 Then
            For iI = 0 To controls.Count - 1
                If Not (controls(iI).btn Is Nothing) Then
                    sSample = controls(iI).btn.Text
                    Exit For
                End If
            Next
            iText = 0
            ' The check boxes' width is taken whether or not a row has a button.
            iWidthCheck = 0
            For iI = 0 To controls.Count - 1
                If Not (controls(iI).chk Is Nothing) Then iWidthCheck = Math.Max(iWidthCheck, controls(iI).chk.Width)
            Next
            If sSample <> "" Then
                Using g As Drawing.Graphics = frm.CreateGraphics
                    iText = CInt(g.MeasureString(sSample, frm.Font).Width) + (frm.Font.Height * 2)
                End Using
            End If
            iL_TB = width
            If iText > 0 Then iL_TB -= iText
            ' The text-box column starts one font height right of the widest check box.
            iC = x + iWidthCheck + frm.Font.Height
            iB_TB = iL_TB - frm.Font.Height * 2 - (x + iWidthCheck)
            If Not (lbl Is Nothing) Then
                lbl.Location = New Point(iC + (iL_TB - CInt(frm.Font.Height) - iC - lbl.Width) \ 2, y)
                y += frm.Font.Height * 3 \ 2
            End If
            For iI = 0 To controls.Count - 1
                ' Right-aligns each check box so that its right edge sits one font height left of
                ' iC.
                If Not (bEven) Then x = iC - frm.Font.Height - controls(iI).chk.Width
                If Not (controls(iI).chk Is Nothing) Then controls(iI).chk.Location = New Point(x, y)
                If Not (controls(iI).tb Is Nothing) Then
                    controls(iI).tb.Location = New Point(iC, y)
                    controls(iI).tb.Width = iB_TB
                End If
                If Not (controls(iI).btn Is Nothing) Then
                    controls(iI).btn.Location = New Point(iL_TB, y - 2)
                    controls(iI).btn.Size = New Size(iText, controls(iI).tb.Height + 4)
                End If
                If bEven Then
                    x = x + controls(iI).chk.Width + frm.Font.Height
                Else
                    y += frm.Font.Height * 2
                End If
            Next iI
            If bEven And width > 0 Then
                ' Centres the row. With width 400 and a 300-pixel span from the first box's left
                ' to the last box's right, every box shifts by 50.
                x = (width - (controls(controls.Count - 1).chk.Location.X + controls(controls.Count - 1).chk.Width - controls(0).chk.Location.X)) \ 2
                For iI = 0 To controls.Count - 1
                    controls(iI).chk.Location = New Point(controls(iI).chk.Location.X + x, controls(iI).chk.Location.Y)
                Next
            End If
        End If
        FSControls_Configure_Chks = y
    End Function
    ''' <summary>
    ''' Collects the rows' non-null radio buttons into an array and lets ConfigureGroupBox arrange
    ''' them with the label. A positive nLines is passed on as a flag along with the count. Returns
    ''' an empty Size when there are no rows.
    ''' </summary>
    Friend Function FSControls_Configure_RBs(ByRef lbl As Label, ByVal lblPosn As String, ByRef gb As GroupBox, ByRef controls As List(Of FSControl), ByVal nLines As Integer, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByRef frm As Form) As Size
        Dim rbs As RadioButton() = New RadioButton() {}
        Dim iI As Integer

        FSControls_Configure_RBs = New Size()
        If controls.Count > 0 Then
            For iI = 0 To controls.Count - 1
                If Not (controls(iI).rb Is Nothing) Then
                    ' The array starts empty (upper bound -1), so each ReDim grows it by one.
                    ReDim Preserve rbs(rbs.GetUpperBound(0) + 1)
                    rbs(rbs.GetUpperBound(0)) = controls(iI).rb
                End If
            Next

            FSControls_Configure_RBs = ConfigureGroupBox(lbl, lblPosn, gb, rbs, nLines, False, nLines > 0, x, y, width, height, frm)
        End If
    End Function
    ''' <summary>
    ''' Rebuilds controls with one radio button per installed edition not listed in exclude. Rows
    ''' are added only when gb is given, so with gb Nothing the list stays empty and the result is
    ''' False. The caption comes from FSVER_STR, and the width is the caption's width plus 1.75 font
    ''' heights.
    ''' </summary>
    Friend Function FSControls_Register_RB(ByRef controls As List(Of FSControl), ByRef gb As GroupBox, ByVal exclude() As Integer, ByRef handler As EventHandler, ByRef frm As Form) As Boolean
        Dim control As FSControl
        Dim iI, iC As Integer

        controls.Clear()
        For iI = FSVER_FS9 To FSVER_PV9
            If sPathFS(iI) <> "" Then
                control = New FSControl
                If Not (exclude Is Nothing) Then
                    For iC = exclude.Count - 1 To 0 Step -1
                        If iI = exclude(iC) Then
                            ' Setting control to Nothing marks an excluded edition, and the test
                            ' after the loop skips it.
                            control = Nothing
                            Exit For
                        End If
                    Next
                End If
                If Not (control Is Nothing) Then
                    control.fsver = iI
                    control.rb = New RadioButton
                    If Not (handler Is Nothing) Then AddHandler control.rb.CheckedChanged, handler
                    control.rb.Text = FSVER_STR(iI)
                    control.rb.Width = frm.CreateGraphics.MeasureString(control.rb.Text, frm.Font).Width + (frm.Font.Height * 1.75)
                    control.rb.Height = frm.Font.Height + (frm.Font.Height \ 3)
                    control.rb.Font = New Font(frm.Font.Name, frm.Font.SizeInPoints, FontStyle.Regular)
                    If Not (gb Is Nothing) Then
                        controls.Add(control)
                        gb.Controls.Add(control.rb)
                    End If
                End If
            End If
        Next
        Return controls.Count > 0
    End Function
    ''' <summary>
    ''' Appends an extra row (fsver FSVER_NONE) holding the given radio button. When rb is Nothing,
    ''' the handler and the group box use chk instead, so chk must then be set. The row is added to
    ''' the list even without a group box, but the result is then False.
    ''' </summary>
    Friend Function FSControls_Register_Extra(ByRef controls As List(Of FSControl), ByRef gb As GroupBox, ByRef rb As RadioButton, ByRef chk As CheckBox, ByRef handler As EventHandler) As Boolean
        Dim control As New FSControl

        control.fsver = FSVER_NONE
        control.rb = rb
        control.chk = chk
        If Not (handler Is Nothing) Then
            If Not (rb Is Nothing) Then
                AddHandler control.rb.CheckedChanged, handler
            Else
                AddHandler control.chk.CheckedChanged, handler
            End If
        End If
        controls.Add(control)
        If Not (gb Is Nothing) Then
            If Not (rb Is Nothing) Then
                gb.Controls.Add(control.rb)
            Else
                gb.Controls.Add(control.chk)
            End If
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Rebuilds controls with one check box per installed edition not in exclude, placed directly
    ''' on the form with the box on the left of its caption. Returns True when any row was added.
    ''' </summary>
    Friend Function FSControls_Register_Chk(ByRef controls As List(Of FSControl), ByVal exclude() As Integer, ByRef handler As EventHandler, ByRef frm As Form) As Boolean
        Dim control As FSControl
        Dim iI, iC As Integer

        controls.Clear()
        For iI = FSVER_FS9 To FSVER_PV9
            If sPathFS(iI) <> "" Then
                control = New FSControl
                If Not (exclude Is Nothing) Then
                    For iC = exclude.Count - 1 To 0 Step -1
                        If iI = exclude(iC) Then
                            control = Nothing
                            Exit For
                        End If
                    Next
                End If
                If Not (control Is Nothing) Then
                    control.fsver = iI
                    control.chk = New CheckBox
                    If Not (handler Is Nothing) Then AddHandler control.chk.CheckedChanged, handler
                    control.chk.Text = FSVER_STR(iI)
                    control.chk.Width = frm.CreateGraphics.MeasureString(control.chk.Text, frm.Font).Width + (frm.Font.Height * 1.75)
                    control.chk.Height = frm.Font.Height + (frm.Font.Height \ 3)
                    control.chk.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
                    controls.Add(control)
                    frm.Controls.Add(control.chk)
                End If
            End If
        Next
        Return controls.Count > 0
    End Function

    ''' <summary>
    ''' Rebuilds controls with one full row per installed edition not in exclude. The row's selector
    ''' is a radio button when handler_rb is given, else a check box when handler_chk is given; with
    ''' neither, the edition gets no row. A text box and a button are added when their handlers are
    ''' given. Radio buttons go into gb, and the other controls go onto the form.
    ''' </summary>
    Friend Function FSControls_Register(ByRef controls As List(Of FSControl), ByRef gb As GroupBox, ByVal exclude() As Integer, ByVal handler_rb As EventHandler, ByVal handler_chk As EventHandler, ByVal [value]() As String, ByVal handler_tb As EventHandler, ByVal handler_btn As EventHandler, ByVal text_btn As String, ByRef frm As Form) As Boolean
        Dim control As FSControl
        Dim iI, iC As Integer

        controls.Clear()
        For iI = FSVER_FS9 To FSVER_PV9
            If sPathFS(iI) <> "" Then
                control = New FSControl
                If Not (exclude Is Nothing) Then
                    For iC = exclude.Count - 1 To 0 Step -1
                        If iI = exclude(iC) Then
                            control = Nothing
                            Exit For
                        End If
                    Next
                End If
                If Not (control Is Nothing) Then
                    If Not (handler_rb Is Nothing) Then
                        control.rb = New RadioButton
                        control.rb.Text = FSVER_STR(iI)
                        control.rb.Width = CInt(frm.CreateGraphics.MeasureString(control.rb.Text, frm.Font).Width + (frm.Font.Height * 1.5)) + 1
                        control.rb.Height = frm.Font.Height + (frm.Font.Height \ 3)
                        control.rb.Font = New Font(frm.Font.Name, frm.Font.SizeInPoints, FontStyle.Regular)
                        If Not (handler_rb Is Nothing) Then AddHandler control.rb.CheckedChanged, handler_rb
                    ElseIf Not (handler_chk Is Nothing) Then
                        control.chk = New CheckBox
                        control.chk.Text = FSVER_STR(iI)
                        control.chk.Width = frm.CreateGraphics.MeasureString(control.chk.Text, frm.Font).Width + (frm.Font.Height * 1.75)
                        control.chk.Height = frm.Font.Height + (frm.Font.Height \ 3)
                        control.chk.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
                        If Not (handler_chk Is Nothing) Then AddHandler control.chk.CheckedChanged, handler_chk
                    End If
                    If Not (control.rb Is Nothing) Or Not (control.chk Is Nothing) Then
                        control.fsver = iI
                        If Not (handler_tb Is Nothing) Then
                            control.tb = New TextBox
                            ' Arrays are reference types, so every text-box row points at the same
                            ' array the caller passed, and typed or browsed values appear in it
                            ' directly.
                            control.value = [value]
                            If Not (handler_tb Is Nothing) Then AddHandler control.tb.LostFocus, handler_tb
                            AddHandler control.tb.KeyDown, AddressOf Handler_tb_KeyDown
                        End If
                        If Not handler_btn Is Nothing Then
                            control.btn = New Button
                            control.btn.Text = text_btn
                            If Not (handler_btn Is Nothing) Then AddHandler control.btn.Click, handler_btn
                        End If

                        controls.Add(control)
                        If Not (control.rb Is Nothing) And Not (gb Is Nothing) Then gb.Controls.Add(control.rb)
                        If Not (control.chk Is Nothing) Then frm.Controls.Add(control.chk)
                        If Not (control.tb Is Nothing) Then frm.Controls.Add(control.tb)
                        If Not (control.btn Is Nothing) Then frm.Controls.Add(control.btn)
                    End If
                End If
            End If
        Next
        Return controls.Count > 0
    End Function
    Private Sub Handler_tb_KeyDown(sender As Object, e As KeyEventArgs)
    End Sub
    ''' <summary>
    ''' Applies the rules in EnableControls to every row, or disables every selector when bAnd is
    ''' False.
    ''' </summary>
    Friend Sub FSControls_Enable(ByRef controls As List(Of FSControl), ByVal bAnd As Boolean)
        EnableControls(controls, FSVER_NONE, bAnd)
    End Sub
    ''' <summary>
    ''' Enables only the row for fFSver. The selectors of all other rows are disabled, because
    ''' EnableControls sets Enabled on every row.
    ''' </summary>
    Friend Sub FSControls_Enable_One(ByRef controls As List(Of FSControl), ByVal fFSver As Integer, ByVal bAnd As Boolean)
        If fFSver > FSVER_NONE And fFSver <= (FSVER_ALL - 1) Then EnableControls(controls, fFSver, bAnd)
    End Sub
    ''' <summary>
    ''' A selector is enabled only when bAnd is True, the row matches fFSver (or fFSver is
    ''' FSVER_NONE), its edition is installed, and, for rows with a value array, its own value slot
    ''' is non-empty. Text boxes and buttons ignore bAnd and stay enabled unless their edition is
    ''' not installed, so a user can enter the path that later enables the selector.
    ''' </summary>
    Private Sub EnableControls(ByRef controls As List(Of FSControl), ByVal fFSver As Integer, ByVal bAnd As Boolean)
        Dim bEnable As Boolean, iI As Integer

        For iI = 0 To controls.Count - 1
            bEnable = bAnd AndAlso (fFSver = FSVER_NONE Or controls(iI).fsver = fFSver)
            If bEnable Then
                If controls(iI).fsver <> FSVER_NONE AndAlso sPathFS(controls(iI).fsver) = "" Then bEnable = False
                If bEnable AndAlso Not (controls(iI).value Is Nothing) Then
                    If controls(iI).fsver <> FSVER_NONE AndAlso controls(iI).value(controls(iI).fsver) = "" Then bEnable = False
                    If bEnable AndAlso controls(iI).fsver = FSVER_NONE AndAlso controls(iI).value(0) = "" Then bEnable = False
                End If
            End If
            If Not controls(iI).rb Is Nothing Then controls(iI).rb.Enabled = bEnable
            If Not controls(iI).chk Is Nothing Then controls(iI).chk.Enabled = bEnable
            If Not (controls(iI).tb Is Nothing) Then controls(iI).tb.Enabled = Not (controls(iI).fsver <> FSVER_NONE AndAlso sPathFS(controls(iI).fsver) = "")
            If Not (controls(iI).btn Is Nothing) Then controls(iI).btn.Enabled = Not (controls(iI).fsver <> FSVER_NONE AndAlso sPathFS(controls(iI).fsver) = "")
        Next iI
    End Sub
    ''' <summary>
    ''' Sets the checked state of the last row for fFSver. Rows without values take bCheck, and rows
    ''' with values are checked exactly when their slot is non-empty. Disabled controls are left as
    ''' they are.
    ''' </summary>
    Friend Sub FSControls_Select(ByRef controls As List(Of FSControl), ByVal fFSver As Integer, ByVal bCheck As Boolean)
        Dim bSelect As Boolean, iI As Integer
        If fFSver > FSVER_NONE And fFSver <= (FSVER_ALL - 1) Then
            For iI = controls.Count - 1 To 0 Step -1
                If controls(iI).fsver = fFSver Then
                    bSelect = ((controls(iI).value Is Nothing) And bCheck) OrElse (Not (controls(iI).value Is Nothing) AndAlso controls(iI).value(fFSver) <> "")
                    If Not (controls(iI).rb Is Nothing) AndAlso controls(iI).rb.Enabled Then controls(iI).rb.Checked = bSelect
                    If Not (controls(iI).chk Is Nothing) AndAlso controls(iI).chk.Enabled Then controls(iI).chk.Checked = bSelect
                    Exit For
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Copies the sender's checked state onto the row it belongs to and returns that row's edition.
    ''' Returns FSVER_NONE when the sender belongs to no row, because the loop counter then ends at
    ''' -1.
    ''' </summary>
    Friend Function FSControls_Select(ByRef controls As List(Of FSControl), ByVal sender As Object) As Integer
        Dim iI As Integer

        For iI = controls.Count - 1 To 0 Step -1
            If sender Is controls(iI).rb Or sender Is controls(iI).chk Then
                If Not (controls(iI).rb Is Nothing) Then controls(iI).rb.Checked = CType(sender, RadioButton).Checked
                If Not (controls(iI).chk Is Nothing) Then controls(iI).chk.Checked = CType(sender, CheckBox).Checked
                Exit For
            End If
        Next
        If iI >= 0 Then
            Return controls(iI).fsver
        Else
            Return FSVER_NONE
        End If
    End Function
    ''' <summary>
    ''' Sets rows from the last backwards by whether they hold a value, and returns the edition of
    ''' the one left checked, or FSVER_NONE when no row has a value.
    ''' </summary>
    Friend Function FSControls_Select(ByRef controls As List(Of FSControl)) As Integer
        Dim bSelect As Boolean, iI As Integer

        iI = controls.Count - 1
        While iI >= 0
            bSelect = Not (controls(iI).value Is Nothing) AndAlso controls(iI).value(If(controls(iI).fsver <> FSVER_NONE, controls(iI).fsver, 0)) <> ""
            If Not (controls(iI).rb Is Nothing) Then controls(iI).rb.Checked = bSelect
            If Not (controls(iI).chk Is Nothing) Then
                controls(iI).chk.Checked = bSelect
            End If
            ' The last row with a value is the one selected; rows after it are cleared.
            If bSelect Then Exit While
            iI -= 1
        End While
        If iI >= 0 Then
            Return controls(iI).fsver
        Else
            Return FSVER_NONE
        End If
    End Function
    ''' <summary>
    ''' Returns the category of the last checked row. With no row checked, iI ends at -1, which the
    ''' next overload returns unchanged as FSVER_NONE.
    ''' </summary>
    Friend Function FSControls_GetFSCategory(ByRef controls As List(Of FSControl)) As Integer
        Dim iI As Integer

        For iI = controls.Count - 1 To 0 Step -1
            If Not (controls(iI).rb Is Nothing) AndAlso controls(iI).rb.Checked Then Exit For
            If Not (controls(iI).chk Is Nothing) AndAlso controls(iI).chk.Checked Then Exit For
        Next
        If iI >= 0 Then iI = controls(iI).fsver
        Return FSControls_GetFSCategory(iI)
    End Function
    ''' <summary>
    ''' Collapses an edition to its category: 1 to 3 become FSVER_FSX, and 4 and above become
    ''' FSVER_P3D. FSVER_FS9 and FSVER_NONE pass through unchanged. Example: FSVER_PV5 (7) gives 4.
    ''' </summary>
    Friend Function FSControls_GetFSCategory(ByVal fFSVer As Integer) As Integer
        If fFSVer >= FSVER_FSX Then
            If fFSVer < FSVER_P3D Then
                fFSVer = FSVER_FSX
            Else
                fFSVer = FSVER_P3D
            End If
        End If
        Return fFSVer
    End Function
    ''' <summary>
    ''' Category name for FSVER_FS9 and for 1 to 3. Every other value, FSVER_NONE included, gives
    ''' the third string.
    ''' </summary>
    Friend Function FSControls_GetFSCatString(ByVal fFSVer As Integer) As String
        If fFSVer = FSVER_FS9 Then
            Return "FS9"
        ElseIf fFSVer >= FSVER_FSX And fFSVer < FSVER_P3D Then
            Return "FSX"
        Else
            Return "P3D"
        End If
    End Function
    ''' <summary>
    ''' Same mapping as FSControls_GetFSCatString, as one character.
    ''' </summary>
    Friend Function FSControls_GetFSCatString_Abv(ByVal fFSVer As Integer) As String
        If fFSVer = FSVER_FS9 Then
            Return "9"
        ElseIf fFSVer >= FSVER_FSX And fFSVer < FSVER_P3D Then
            Return "X"
        Else
            Return "P"
        End If
    End Function
    ''' <summary>
    ''' Edition of the last row whose selector is both enabled and checked, or FSVER_NONE.
    ''' </summary>
    Friend Function FSControls_MakeFSVerFlag(ByRef controls As List(Of FSControl)) As Integer
        Dim iI As Integer

        For iI = controls.Count - 1 To 0 Step -1
            If Not (controls(iI).rb Is Nothing) AndAlso controls(iI).rb.Enabled AndAlso controls(iI).rb.Checked Then Exit For
            If Not (controls(iI).chk Is Nothing) AndAlso controls(iI).chk.Enabled AndAlso controls(iI).chk.Checked Then Exit For
        Next
        If iI >= 0 Then
            Return controls(iI).fsver
        Else
            Return FSVER_NONE
        End If
    End Function
    ''' <summary>
    ''' Edition of the row that owns the sender, whichever of its four controls it is. The sender
    ''' must belong to a row; otherwise iI ends at -1 and controls(-1) throws.
    ''' </summary>
    Friend Function FSControls_MakeFSVerFlag(ByRef controls As List(Of FSControl), ByVal sender As Object) As Integer
        Dim iI As Integer

        For iI = controls.Count - 1 To 0 Step -1
            If sender Is controls(iI).rb Or sender Is controls(iI).chk Or sender Is controls(iI).tb Or sender Is controls(iI).btn Then Exit For
        Next
        Return controls(iI).fsver
    End Function
    ''' <summary>
    ''' Short name of the last enabled, checked edition row. Returns an empty string for an extra
    ''' row or when no row is checked.
    ''' </summary>
    Friend Function FSControls_MakeFSVerString_Abv(ByRef controls As List(Of FSControl)) As String
        Dim iI As Integer

        For iI = controls.Count - 1 To 0 Step -1
            If Not (controls(iI).rb Is Nothing) AndAlso controls(iI).rb.Enabled AndAlso controls(iI).rb.Checked Then Exit For
            If Not (controls(iI).chk Is Nothing) AndAlso controls(iI).chk.Enabled AndAlso controls(iI).chk.Checked Then Exit For
        Next
        If iI >= 0 AndAlso controls(iI).fsver <> FSVER_NONE Then
            Return FSVER_STR_ABV(controls(iI).fsver)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Range-checked lookup of FSVER_STR_ABV. Returns an empty string for FSVER_NONE and anything
    ''' out of range.
    ''' </summary>
    Friend Function FSControls_MakeFSVerString_Abv(ByVal fFSVer As Integer) As String
        If fFSVer > FSVER_NONE And fFSVer <= (FSVER_ALL - 1) Then
            Return FSVER_STR_ABV(fFSVer)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Full name of the last enabled, checked edition row. Returns an empty string for an extra row
    ''' or when no row is checked.
    ''' </summary>
    Friend Function FSControls_MakeFSVerString(ByRef controls As List(Of FSControl)) As String
        Dim iI As Integer

        For iI = controls.Count - 1 To 0 Step -1
            If Not (controls(iI).rb Is Nothing) AndAlso controls(iI).rb.Enabled AndAlso controls(iI).rb.Checked Then Exit For
            If Not (controls(iI).chk Is Nothing) AndAlso controls(iI).chk.Enabled AndAlso controls(iI).chk.Checked Then Exit For
        Next
        If iI >= 0 AndAlso controls(iI).fsver <> FSVER_NONE Then
            Return FSVER_STR(controls(iI).fsver)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Range-checked lookup of FSVER_STR, used to build INI keys and messages. Returns an empty
    ''' string outside 0 to FSVER_ALL - 1.
    ''' </summary>
    Friend Function FSControls_MakeFSVerString(ByVal fFSVer As Integer) As String
        If fFSVer > FSVER_NONE And fFSVer <= (FSVER_ALL - 1) Then
            Return FSVER_STR(fFSVer)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Shows each edition row's stored value in its text box. Extra rows are left untouched.
    ''' </summary>
    Friend Sub FSControls_FillTB(ByRef controls As List(Of FSControl))
        Dim iI As Integer

        For iI = 0 To controls.Count - 1
            If controls(iI).fsver <> FSVER_NONE AndAlso Not (controls(iI).value Is Nothing) AndAlso Not (controls(iI).tb Is Nothing) Then controls(iI).tb.Text = controls(iI).value(controls(iI).fsver)
        Next
    End Sub
    ''' <summary>
    ''' Text of the text box for fFSver. If several rows share the edition, the last one wins, since
    ''' the loop does not stop early.
    ''' </summary>
    Friend Function FSControls_GetTB(ByRef controls As List(Of FSControl), ByVal fFSVer As Integer) As String
        Dim iI As Integer

        FSControls_GetTB = ""
        If fFSVer > FSVER_NONE And fFSVer <= (FSVER_ALL - 1) Then
            For iI = 0 To controls.Count - 1
                If controls(iI).fsver = fFSVer AndAlso Not (controls(iI).tb Is Nothing) Then FSControls_GetTB = controls(iI).tb.Text
            Next
        End If
    End Function
    ''' <summary>
    ''' Handles an event from a row with a value array and returns the path involved. A button opens
    ''' a folder browser at the row's value, or at a default folder when the value is empty, and
    ''' stores the choice. A text box stores its trimmed text and unchecks the row when that text is
    ''' empty. A radio button or check box syncs its checked state and returns the stored path.
    ''' Returns an empty string on cancel or when the sender is not found.
    ''' </summary>
    Friend Function FSControls_GetPathInFS(ByVal controls As List(Of FSControl), ByVal sender As Object, ByVal sDescription As String) As String
        Dim fd As New FolderBrowserDialog, iI As Integer

        FSControls_GetPathInFS = ""
        For iI = 0 To controls.Count - 1
            If Not (controls(iI).value Is Nothing) Then
                If sender Is controls(iI).btn Then
                    If controls(iI).fsver <> FSVER_NONE Then
                        If controls(iI).value(controls(iI).fsver) = "" Then
                            fd.SelectedPath = sPathFS(iI) & "\Addon Scenery"
                        Else
                            fd.SelectedPath = controls(iI).value(controls(iI).fsver)
                        End If
                    Else
                        fd.SelectedPath = controls(iI).value(0)
                    End If
                    fd.ShowNewFolderButton = True
                    If sDescription <> "" Then sDescription &= " "
                    fd.Description = "Please select " & sDescription & "folder"
                    ' Cancel leaves the stored value and the text box unchanged.
                    If fd.ShowDialog <> System.Windows.Forms.DialogResult.OK Then Exit For
                    FSControls_GetPathInFS = fd.SelectedPath
                    If FSControls_GetPathInFS <> "" Then
                        If controls(iI).fsver <> FSVER_NONE Then
                            controls(iI).value(controls(iI).fsver) = fd.SelectedPath
                        Else
                            controls(iI).value(0) = fd.SelectedPath
                        End If
                        controls(iI).tb.Text = controls(iI).value(controls(iI).fsver)
                    End If

                    fd.Dispose()
                    Exit For
                ElseIf sender Is controls(iI).tb Then
                    FSControls_GetPathInFS = controls(iI).tb.Text.Trim
                    If controls(iI).fsver <> FSVER_NONE Then
                        controls(iI).value(controls(iI).fsver) = FSControls_GetPathInFS
                    Else
                        controls(iI).value(0) = FSControls_GetPathInFS
                    End If
                    If FSControls_GetPathInFS = "" Then
                        If Not (controls(iI).rb Is Nothing) Then
                            controls(iI).rb.Checked = False
                        ElseIf Not (controls(iI).chk Is Nothing) Then
                            controls(iI).chk.Checked = False
                        End If
                    End If
                    Exit For
                ElseIf sender Is controls(iI).rb Then
                    controls(iI).rb.Checked = CType(sender, RadioButton).Checked
                    FSControls_GetPathInFS = controls(iI).value(If(controls(iI).fsver <> FSVER_NONE, controls(iI).fsver, 0))
                    Exit For
                ElseIf sender Is controls(iI).chk Then
                    controls(iI).chk.Checked = CType(sender, CheckBox).Checked
                    FSControls_GetPathInFS = controls(iI).value(If(controls(iI).fsver <> FSVER_NONE, controls(iI).fsver, 0))
                    Exit For
                End If
            End If
        Next
    End Function
    ''' <summary>
    ''' True when some row for fFSver has its selector checked, whether enabled or not. False for an
    ''' out-of-range edition.
    ''' </summary>
    Friend Function FSControls_IsChecked(ByVal controls As List(Of FSControl), ByVal fFSver As Integer) As Boolean
        Dim iI As Integer

        FSControls_IsChecked = False
        If fFSver > FSVER_NONE And fFSver <= (FSVER_ALL - 1) Then
            For iI = controls.Count - 1 To 0 Step -1
                With controls(iI)
                    If .fsver = fFSver Then
                        If Not (.rb Is Nothing) AndAlso .rb.Checked Then Exit For
                        If Not (.chk Is Nothing) AndAlso .chk.Checked Then Exit For
                    End If
                End With
            Next
            Return iI >= 0
        End If
    End Function
    ''' <summary>
    ''' Edition of the last checked row, or FSVER_NONE. Unlike FSControls_MakeFSVerFlag, it ignores
    ''' Enabled.
    ''' </summary>
    Friend Function FSControls_IsChecked(ByVal controls As List(Of FSControl)) As Integer
        Dim iI As Integer

        For iI = controls.Count - 1 To 0 Step -1
            With controls(iI)
                If Not (.rb Is Nothing) AndAlso .rb.Checked Then Exit For
                If Not (.chk Is Nothing) AndAlso .chk.Checked Then Exit For
            End With
        Next
        If iI >= 0 Then
            Return controls(iI).fsver
        Else
            Return FSVER_NONE
        End If
    End Function
    ''' <summary>
    ''' Unchecks the selector of every row when fFSver is FSVER_NONE, or of every row for fFSver. A
    ''' row with both selectors clears only its radio button.
    ''' </summary>
    Friend Sub FSControls_UnCheck(ByVal controls As List(Of FSControl), ByVal fFSver As Integer)
        Dim iI As Integer

        For iI = controls.Count - 1 To 0 Step -1
            If fFSver = FSVER_NONE Or controls(iI).fsver = fFSver Then
                If Not (controls(iI).rb Is Nothing) Then
                    controls(iI).rb.Checked = False
                ElseIf Not (controls(iI).chk Is Nothing) Then
                    controls(iI).chk.Checked = False
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Install path of the enabled, checked edition, or an empty string when no row is checked.
    ''' </summary>
    Friend Function FSControls_GetCurrentFSPath(ByRef controls As List(Of FSControl)) As String
        Return FSControls_GetFSPath(FSControls_MakeFSVerFlag(controls))
    End Function

    Friend Function FSControls_GetFSPath(ByVal fFSver As Integer) As String
        If fFSver > FSVER_NONE And fFSver <= (FSVER_ALL - 1) Then
            Return sPathFS(fFSver)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Install path of the edition whose radio button or check box is the sender. And evaluates
    ''' every operand, so the sender must belong to a row; with none found, iI is -1 and
    ''' controls(-1) throws.
    ''' </summary>
    Friend Function FSControls_GetFSPath(ByRef controls As List(Of FSControl), ByVal sender As Object) As String
        Dim iI As Integer

        For iI = controls.Count - 1 To 0 Step -1
            If sender Is controls(iI).rb Or sender Is controls(iI).chk Then Exit For
        Next

        If iI >= 0 And controls(iI).fsver > FSVER_NONE And controls(iI).fsver <= (FSVER_ALL - 1) Then
            Return sPathFS(controls(iI).fsver)
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' Strips .bgl or .txt, then tests the name's end for "_" plus an edition string or suffix,
    ''' from PV9 down. For example, "apt_P3Dv4.bgl" gives "apt_P3Dv4", which ends with "_P3Dv4", so
    ''' the result is PV4 (6). Returns -1 when nothing matches.
    ''' </summary>
    Friend Function GetFSVerFromFileNameSuffix(ByVal sFileName As String) As Integer
        Dim asFSVer_Suffix() As String = New String(FSVER_ALL - 1) {}
        Dim fsV As Integer

        ' FSVER_SE has an empty suffix, so a name ending in "_" alone gives 2. Because the loop
        ' runs from FSVER_TOP down, the higher edition wins when two names or suffixes both match.
        asFSVer_Suffix(FSVER_FS9) = "9" : asFSVer_Suffix(FSVER_FSX) = "X" : asFSVer_Suffix(FSVER_SE) = "" : asFSVer_Suffix(FSVER_PV1) = "PV1" : asFSVer_Suffix(FSVER_PV2) = "PV2" : asFSVer_Suffix(FSVER_PV3) = "PV3" : asFSVer_Suffix(FSVER_PV4) = "PV4" : asFSVer_Suffix(FSVER_PV5) = "PV5" : asFSVer_Suffix(FSVER_PV6) = "PV6" : asFSVer_Suffix(FSVER_PV7) = "PV7" : asFSVer_Suffix(FSVER_PV8) = "PV8" : asFSVer_Suffix(FSVER_PV9) = "PV9"
        If sFileName.EndsWith(".bgl", StringComparison.OrdinalIgnoreCase) Or sFileName.EndsWith(".txt", StringComparison.OrdinalIgnoreCase) Then sFileName = sFileName.Substring(0, sFileName.Length - 4)
        For fsV = FSVER_TOP To FSVER_FS9 Step -1
            If sFileName.EndsWith("_" & FSVER_STR(fsV), System.StringComparison.OrdinalIgnoreCase) Then
                Exit For
            ElseIf sFileName.EndsWith("_" & asFSVer_Suffix(fsV), System.StringComparison.OrdinalIgnoreCase) Then
                Exit For
            End If
        Next
        Return fsV
    End Function
    ''' <summary>
    ''' Returns the highest edition whose install path begins the given path (case ignored). Returns
    ''' -1 (FSVER_NONE) when none does, which is the value the downward loop ends on.
    ''' </summary>
    Friend Function GetFSVerFromPath(ByVal sPath As String) As Integer
        Dim iFSv As Integer

        For iFSv = FSVER_PV9 To FSVER_FS9 Step -1
            If sPathFS(iFSv) <> "" AndAlso sPath.StartsWith(sPathFS(iFSv), StringComparison.OrdinalIgnoreCase) Then Exit For
        Next
        Return iFSv
    End Function

    ''' <summary>
    ''' Like FSControls_MakeFSVerString, but bounded by FSVER_FS9 and FSVER_PV9.
    ''' </summary>
    Friend Function MakeFSVerString(ByVal fFSVer As Integer) As String
        If fFSVer >= FSVER_FS9 And fFSVer <= FSVER_PV9 Then
            Return FSVER_STR(fFSVer)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Reverse lookup of a full name, case ignored. Returns -1 when no name matches.
    ''' </summary>
    Friend Function MakeFSVerFlag(ByVal sFSVer As String) As Integer
        Dim iFSVer As Integer

        For iFSVer = FSVER_PV9 To FSVER_FS9 Step -1
            If sFSVer.Equals(FSVER_STR(iFSVer), StringComparison.OrdinalIgnoreCase) Then Exit For
        Next
        Return iFSVer
    End Function
    ''' <summary>
    ''' Reverse lookup of a short name, case ignored. Returns -1 when no name matches.
    ''' </summary>
    Friend Function MakeFSVerFlag_Abv(ByVal sFSVer_Abv As String) As Integer
        Dim iFSVer As Integer

        For iFSVer = FSVER_PV9 To FSVER_FS9 Step -1
            If sFSVer_Abv.Equals(FSVER_STR_ABV(iFSVer), StringComparison.OrdinalIgnoreCase) Then Exit For
        Next
        Return iFSVer
    End Function
    Friend Function FSControls_FS9_Installed() As Boolean
        Return sPathFS(FSVER_FS9) <> ""
    End Function
    ''' <summary>
    ''' Loops over FSVER_FSX to FSVER_PV1. With none installed, the counter ends at 4 (FSVER_P3D),
    ''' so the test is False.
    ''' </summary>
    Friend Function FSControls_FSX_Installed() As Boolean
        Dim iI As Integer

        For iI = FSVER_FSX To FSVER_PV1
            If sPathFS(iI) <> "" Then Exit For
        Next
        Return iI < FSVER_P3D
    End Function

    ''' <summary>
    ''' Loops over FSVER_PV2 to FSVER_PV9. With none installed, the counter ends at 12, past
    ''' FSVER_PV9.
    ''' </summary>
    Friend Function FSControls_P3D_Installed() As Boolean
        Dim iI As Integer

        For iI = FSVER_PV2 To FSVER_PV9
            If sPathFS(iI) <> "" Then Exit For
        Next
        Return iI <= FSVER_PV9
    End Function

End Module
