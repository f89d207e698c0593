Imports System.ComponentModel
Imports System.Net
Imports System.Net.Cache
Public Module Download
    ''' <summary>
    ''' Number of extra attempts after the first. DownloadComplete counts down from this value, so
    ''' an archive that keeps failing the zip check is fetched three times in all.
    ''' </summary>
    Private Const MAX_RETRYS As Integer = 2
    ''' <summary>
    ''' Milliseconds that one attempt may run before TimedOut cancels it. DownloadFileAsync restarts
    ''' the timer for each attempt.
    ''' </summary>
    Private Const TIMEOUT As Integer = 15000
    ''' <summary>
    ''' sConfirm has two uses. When it is non-empty, the user asked for feedback. It is also passed
    ''' to DownloadFile as the progress-bar label.
    ''' </summary>
    Private sZipName, sZipSave, sConfirm As String

    Private bGeneral, bDevelopment As Boolean
    Private bNoUpdateOnStartup_Chk, bNoUpdateOnStartup_Var As Boolean

    ''' <summary>
    ''' These fields hold state shared by DownloadFile, DownloadComplete and TimedOut, so only one
    ''' download can be in progress at a time.
    ''' </summary>
    Private pFinish As AfterDownload
    Private sURL, sPath_Save, sMsg_Problem, sMsg_Link, sServer, sPB As String
    Private bIsZip As Boolean

    Private sInstructions As String = "To install the update, unzip the archive (.zip) file into your Terrain Sculptor folder.  "
    Private sProblem As String = "There was a problem running the Auto " &
        "Update. Please try again " &
        "later.  If the problem persists, please report it in the Terrain Sculptor " &
        "support forum."
    Private sCorrupt As String = "The update control file on the Terrain Sculptor server appears to be corrupt.  If this situation persists, please post a notice in the fsDeveloper support forum."

    Private sRemotePath As String = "http://updates.example/Applications/TS"
    ''' <summary>
    ''' The control file is saved beside the executable and is deleted at the end of
    ''' Downloaded_Control.
    ''' </summary>
    Private sPath_Control As String = Application.StartupPath & "\UpdateControl.txt"

    Public Delegate Sub AfterDownload(ByVal sPath As String)
    Friend tmrDownload As Timer = Nothing
    Private wc As WebClient = Nothing
    ''' <summary>
    ''' This value is built while sServer is still unset. DownloadFile rebuilds it on every call.
    ''' </summary>
    Private sMsg_NoConnection As String = "Unable to establish communication with " &
            sServer
    Private bNoConnect As Boolean = False
    Private nReTrys As Integer = -1

    ''' <summary>
    ''' Returns True only while tmrDownload is Nothing. Callers can check it so that a second
    ''' download does not overwrite the shared state.
    ''' </summary>
    Friend Function IsDownloadReady() As Boolean
        Return tmrDownload Is Nothing
    End Function

    ''' <summary>
    ''' Stores the flags that Downloaded_Control reads, then starts fetching the control file. The
    ''' outcome arrives later through the callback, not from this call.
    ''' </summary>
    Friend Sub CheckForUpdate(ByVal bNoUpdateOnStartup_Chk_ As Boolean, ByRef bNoupdateOnStartup_Var_ As Boolean, ByVal bConfirm As Boolean, ByVal bGeneral_ As Boolean, ByVal bDevelopment_ As Boolean)
        bGeneral = bGeneral_
        bDevelopment = bDevelopment_
        bNoUpdateOnStartup_Chk = bNoUpdateOnStartup_Chk_
        bNoUpdateOnStartup_Var = bNoupdateOnStartup_Var_
        If bConfirm Then
            sConfirm = "TSUpdate"
        Else
            sConfirm = ""
        End If
        pFinish = AddressOf Downloaded_Control
        DownloadFile(sRemotePath & "/Control.txt", sPath_Control, pFinish, sConfirm, "TS", sProblem)
    End Sub

    Private Sub Downloaded_Control(ByVal sPath As String)
        Dim sDownload, sConfirm_ As String
        Dim sRelease As String = ""
        Dim lsUpdateControl As New List(Of String)
        Dim n, nFound As Integer
        Dim nEquals As Integer

        sConfirm_ = ""
        If sPath <> "" Then
            ' The file is read from sPath_Control rather than sPath. An empty list counts as a
            ' failed download.
            If ReadTextFile_List(sPath_Control, lsUpdateControl) > 0 Then
                n = 0
                If bGeneral Then
                    ' The scan runs from the end, so the last matching line wins. If nothing
                    ' matches, the loop leaves nFound at -1, which is reported as corrupt (-2).
                    For nFound = lsUpdateControl.Count - 1 To 0 Step -1
                        If lsUpdateControl(nFound).StartsWith("Archive", StringComparison.OrdinalIgnoreCase) Then
                            nEquals = lsUpdateControl(nFound).IndexOf("=")
                            If nEquals > 0 Then
                                ' The appended space keeps Substring in range when "=" is the last
                                ' character. A line with no "=", or with "=" first, leaves
                                ' sRelease unchanged.
                                sRelease = (lsUpdateControl(nFound) & " ").Substring(nEquals + 1).Trim
                            End If
                            Exit For
                        End If
                    Next
                    If nFound >= 0 Then
                        n = Download_Update(sRelease, "General")
                    Else
                        n = -2
                    End If
                End If
                ' The development release is checked only when the general check found nothing
                ' newer (n = 0), so a pending general update takes precedence.
                If n = 0 And bDevelopment Then
                    For nFound = lsUpdateControl.Count - 1 To 0 Step -1
                        If lsUpdateControl(nFound).StartsWith("Development Release", StringComparison.OrdinalIgnoreCase) Then
                            nEquals = lsUpdateControl(nFound).IndexOf("=")
                            If nEquals > 0 Then
                                sRelease = (lsUpdateControl(nFound) & " ").Substring(nEquals + 1).Trim
                            End If
                            Exit For
                        End If
                    Next
                    If nFound >= 0 Then
                        n = Download_Update(sRelease, "Development")
                    Else
                        n = -2
                    End If
                End If
                ' -1 means a newer release was offered but not fetched. Only in that case is the
                ' user asked about start-up checks, and only if that option is shown and not
                ' already turned off.
                If n = -1 Then
                    If bNoUpdateOnStartup_Chk Then
                        If Not bNoUpdateOnStartup_Var Then
                            If MsgBox("Do you wish to continue checking for updates at start-up?", vbYesNo) = vbNo Then
                                bNoUpdateOnStartup = True   'the setting the caller passed
                            End If
                        End If
                    End If
                End If
                ' Codes from Download_Update: 0 is up to date, 1 is a download started or an
                ' archive already present, -1 is offered but not fetched, and -2 is corrupt.
                If n = 0 Then
                    If sConfirm <> "" Then
                        sConfirm_ = "Terrain Sculptor is up to date"
                    End If
                ElseIf n = -2 Then
                    sConfirm_ = sCorrupt
                End If
            Else
                If sConfirm <> "" Then
                    sConfirm_ = "Terrain Sculptor is having difficulty downloading the update control file.  Please try again later."
                End If
            End If

            ' Messages appear only for a check the user asked for.
            If sConfirm <> "" And sConfirm_ <> "" Then
                MsgBox(sConfirm_)
            End If
            DeleteFile(sPath_Control, False)
        End If
    End Sub

    ''' <summary>
    ''' Callback for the archive download. An empty sPath means the download failed, and nothing is
    ''' shown.
    ''' </summary>
    Private Sub Downloaded_Update(ByVal sPath As String)
        If sPath <> "" Then
            If MsgBox("The archive file """ & sZipName & """ has been placed in your Terrain Sculptor folder.  Do you wish to close Terrain Sculptor and install the new version now?", vbYesNo) = vbYes Then
                ' The End statement after this message stops the process at once.
                MsgBox(sInstructions & vbCrLf & vbCrLf &
                        "Terrain Sculptor will now close.")
                End
            End If
        End If
    End Sub

    ''' <summary>
    ''' Parses a "Downloads/..." release path into an archive name and version, then offers a newer
    ''' version for download. Returns the codes listed above.
    ''' </summary>
    Private Function Download_Update(ByVal sRelease As String, ByVal sType As String) As Integer
        Dim nFound As Integer
        Dim sMsg, sVersion As String

        sVersion = ""
        If sRelease.StartsWith("Downloads/", StringComparison.OrdinalIgnoreCase) Or sRelease.StartsWith("Downloads\", StringComparison.OrdinalIgnoreCase) Then
            ' Strips the 10-character "Downloads/" prefix and the last four characters. For
            ' example, "Downloads/TS123.zip" gives "TS123".
            sZipName = sRelease.Substring(10, sRelease.Length - 14)
            ' The appended "(" makes IndexOf succeed when the name has no "(". For "TS123" this
            ' gives 5 - 1 = 4, the last character.
            nFound = (sZipName & "(").IndexOf("(") - 1
            ' Walks left over digits and dots. For "TS123" the index moves from 4 to 1 and stops
            ' at "S".
            Do While nFound > 0 AndAlso (IsNumeric(sZipName(nFound)) Or sZipName(nFound) = ".")
                nFound -= 1
            Loop
            ' If the last character is not a digit, nFound stays at Length - 1, and the whole
            ' release string is used as the version.
            If nFound <= sZipName.Length - 2 Then
                sVersion = sZipName.Substring(nFound + 1)
            Else
                sVersion = sRelease
            End If
            ' Inserts dots by length. For example, "123" becomes "1.23" and "1234" becomes
            ' "1.2.34".
            If sVersion.Length = 3 Then
                sVersion = sVersion.Substring(0, 1) & "." & sVersion.Substring(1, 2)
            ElseIf sVersion.Length > 3 Then
                sVersion = sVersion.Substring(0, 1) & "." & sVersion.Substring(1, 1) & "." & sVersion.Substring(2)
            End If
            ' An ordinal comparison works character by character, so "1.23" ranks below "1.3".
            If String.Compare(sVersion, APP_VERSION, StringComparison.OrdinalIgnoreCase) > 0 Then
                ' sZipName comes from server text, so the target path is checked to stay inside
                ' the application folder before anything is written.
                If Not IsInsideFolder(Application.StartupPath & "\" & sZipName & ".zip", Application.StartupPath) Then
                    MsgBox(sCorrupt)
                    Download_Update = -2
                    Exit Function
                End If
                sZipSave = Application.StartupPath & "\" & sZipName & ".zip"
                Download_Update = -1
                sMsg = sType & " Release " & sVersion
                ' A missing archive is offered for download. Declining keeps the code at -1.
                If Not FileExists(sZipSave) Then
                    If MsgBox(sMsg & " is available." & vbCrLf & vbCrLf & "Do you wish to download it?", vbYesNo) = vbYes Then
                        pFinish = AddressOf Downloaded_Update
                        If DownloadFile(sRemotePath & "/" & Replace(sRelease, "\", "/"), sZipSave, pFinish, sConfirm, "TS", sProblem) Then
                            Download_Update = 1
                        Else
                            Download_Update = -1
                        End If
                    End If
                ElseIf sConfirm <> "" Then
                    If MsgBox("You have previously downloaded " & sMsg & " which is the latest release, but have not yet installed it. Do you wish to close Terrain Sculptor and install it now?", vbYesNo) = vbYes Then
                        MsgBox(sInstructions & vbCrLf & vbCrLf &
                                            "Terrain Sculptor will now close.")
                        End
                    Else
                        Download_Update = -1
                    End If
                Else
                    ' On an automatic check with the archive already present, the function returns
                    ' 1 without prompting.
                    Download_Update = 1
                End If
            Else
                Download_Update = 0
            End If
        Else
            ' A non-empty value not under Downloads is treated as corrupt. An empty value means
            ' there is nothing to offer.
            If sRelease <> "" Then
                MsgBox(sCorrupt)
                Download_Update = -2
            Else
                Download_Update = 0
            End If
        End If
    End Function

    Private Function IsInsideFolder(ByVal sFile As String, ByVal sFolder As String) As Boolean
        Try
            ' The trailing separator stops a sibling folder that shares the prefix, such as "App2"
            ' for "App", from matching. Any path error counts as outside.
            Dim sBase As String = System.IO.Path.GetFullPath(sFolder).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
            Return System.IO.Path.GetFullPath(sFile).StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns whether the first attempt started, not whether the file arrived. The real outcome
    ''' goes to pFinish: the saved path on success, or "" on failure.
    ''' </summary>
    Friend Function DownloadFile(ByVal sURL_ As String, ByVal sPath_Save_ As String, ByRef pFinish_ As AfterDownload, ByVal sPB_ As String, ByVal sServer_ As String, ByVal sMsg_Problem_ As String) As Boolean
        Dim sMsg As String

        sURL = sURL_
        sPath_Save = sPath_Save_
        pFinish = pFinish_
        sServer = sServer_
        sMsg_NoConnection = "Unable to establish communication with " & sServer
        sMsg_Problem = sMsg_Problem_
        sPB = sPB_
        ' Only .zip targets are checked with IsZip and retried.
        bIsZip = sPath_Save.EndsWith(".zip", StringComparison.OrdinalIgnoreCase)

        Try
            bNoConnect = False
            nReTrys = MAX_RETRYS
            ' "*" marks a failure that has no message to show. An empty string marks success.
            sMsg = "*"
            DownloadFileAsync()
            ' A non-empty sPB both shows the progress bar and enables error boxes.
            If sPB <> "" Then
                ProgressBar.NewProgressBar_2(1, "Downloading " & sPB, "DownloadFile", ProgressBarStyle.Marquee, False)
            End If
            sMsg = ""
        Catch ex As WebException
            sMsg = "*"
            If ex.Status = WebExceptionStatus.ConnectFailure Then
                If sPB <> "" Then
                    sMsg = sMsg_NoConnection
                End If
            Else
                If sPB <> "" Then
                    sMsg = sMsg_NoConnection & vbCrLf & vbCrLf & ex.Message
                End If
            End If
            If sMsg <> "*" Then
                MsgBox(sMsg, MsgBoxStyle.Critical)
            End If
        End Try

        Return sMsg = ""
    End Function

    ''' <summary>
    ''' The timer fired before the download finished. Stops the timer, cancels the client and
    ''' reports failure to pFinish with "".
    ''' </summary>
    Private Sub TimedOut(ByVal sender As Object, ByVal e As EventArgs)
        ClearTimer(tmrDownload)
        wc.CancelAsync()
        If sPB <> "" Then
            ProgressBar.CloseProgressBar_2()
        End If
        MsgBox("The " & sServer & " server did not respond. " & sMsg_Link)
        pFinish.Invoke("")
    End Sub

    Private Sub DownloadComplete(ByVal sender As System.Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim sMsg As String

        ' Stopping the timer first keeps TimedOut from firing while this completion is handled.
        If tmrDownload IsNot Nothing Then
            tmrDownload.Stop()
        End If
        ' A cancellation ends the retries at once.
        If e.Cancelled Then
            sMsg = "Download cancelled"
            nReTrys = -1
        Else
            ' Starting from 2, the count goes to 1, then 0, then -1. A third bad archive therefore
            ' gives up with the message "3 unsuccessful attempts".
            nReTrys = nReTrys - 1
            sMsg = "*"
            If e.Error IsNot Nothing Then
                sMsg = sMsg_Problem & vbCrLf & vbCrLf & "Description of problem: " & vbCrLf & vbCrLf & e.Error.ToString
                nReTrys = -1
            Else
                If bIsZip AndAlso Not IsZip(sPath_Save, True, False) Then
                    If nReTrys < 0 Then
                        sMsg = "Difficulties have been encountered downloading the file.  " & (MAX_RETRYS + 1).ToString & " unsuccessful " &
                                    "attempts have been made.  Please try again " &
                                    "later"
                        ' Abort the process
                    End If
                Else
                    nReTrys = -1
                    sMsg = ""
                End If
            End If
        End If
        ' Any failure, including a bad zip that will be retried, deletes the partial file.
        If sMsg <> "" Then
            DeleteFile(sPath_Save, False)
        End If

        ' Work continues only while the timer exists. A cancellation raised by TimedOut after it
        ' clears the timer is ignored, so pFinish is not called twice.
        If tmrDownload IsNot Nothing Then
            If nReTrys >= 0 Then
                DownloadFileAsync()
            Else
                If sPB <> "" Then
                    ProgressBar.CloseProgressBar_2()
                End If
                If sMsg <> "" Then
                    ' Clearing the path passes "" to the callback, which both Downloaded_
                    ' callbacks treat as failure.
                    sPath_Save = ""
                    If sMsg <> "*" Then
                        MsgBox(sMsg & ".")
                    End If
                End If
                ClearTimer(tmrDownload)
                pFinish.Invoke(sPath_Save)
            End If
        End If
    End Sub

    Private Sub DownloadFileAsync()
        ' These ServicePointManager settings apply process-wide, not just to this client.
        ServicePointManager.Expect100Continue = True
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Ssl3 Or SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

        ' The timer is created once and reused for each retry. Starting it again gives each
        ' attempt the full TIMEOUT.
        If tmrDownload Is Nothing Then
            MakeTimer(tmrDownload, TIMEOUT, AddressOf TimedOut)
        End If
        tmrDownload.Start()

        ' A new WebClient is created for each attempt, and each one has its own completion
        ' handler.
        wc = New WebClient
        AddHandler wc.DownloadFileCompleted, AddressOf DownloadComplete
        ' NoCacheNoStore makes every attempt fetch fresh content rather than a cached copy.
        wc.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
        wc.DownloadFileAsync(New Uri(sURL), sPath_Save)
    End Sub

End Module
