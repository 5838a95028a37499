' Refreshes the OEM help customization by backing up the subfolders of %windir%\Help\OEM, turning
' the help customization feature off and on again with DISM, and then copying the non-content
' files back. main drives a numbered state machine (0 to 5) and saves the current step to the
' registry after each stage. A RunOnce entry relaunches the program so that an interrupted run
' resumes where it stopped, and closeSession removes both markers along with the backup tree.
' Before DISM runs, HelpPane processes are killed and TrustedInstaller is stopped; any failure
' exits with a negative code, after copying files back where needed. Systems whose OS name lacks
' "7" only get per-locale Titles registry values, and every helper shares the module fields for
' paths, state and the debug flag.
Imports Microsoft.Win32

Module mainModule
    ''' <summary>
    ''' Opened and closed again inside each debugMessage call, so it is Nothing between messages and
    ''' no log handle stays open.
    ''' </summary>
    Public logFile As System.IO.StreamWriter
    Public isDebug As Boolean = False
    Public windir As String = Environment.ExpandEnvironmentVariables("%windir%")
    ''' <summary>
    ''' Root for both the logs folder and the backup tree: the common application data folder, then
    ''' the company name, then the product name.
    ''' </summary>
    Public appDataFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\" + Application.CompanyName + "\" + Application.ProductName
    Public tempFolder As String = appDataFolder + "\eHelpInstall\"
    Public OEMFolder As String = ""
    ''' <summary>
    ''' Selects the registry namespace, the folder under %windir%\Help, the exported .reg file name
    ''' and, through Dism, the feature prefix; the value "Corporate" switches the feature to
    ''' CorporationHelpCustomization.
    ''' </summary>
    Public oemCorporateStr As String = "OEM"
    ''' <summary>
    ''' Current step of main: 0 fresh, 1 backup pending, 2 folder cleanup, 3 DISM disable, 4 DISM
    ''' enable, 5 restore; saveSessionState persists it so a relaunch can resume.
    ''' </summary>
    Public sessionState As Integer = 0
    Public sessionStateStr As String = "sessionStateStr"
    Public signature As String = ""
    ''' <summary>
    ''' When True, long file loops call Application.DoEvents so a visible window keeps repainting.
    ''' </summary>
    Public isProgressPopup As Boolean = False
    ''' <summary>
    ''' Index into My.Application.CommandLineArgs, which excludes the executable path, where main
    ''' looks for the wait switch.
    ''' </summary>
    Public waitArgument As Integer = 1

    Public Sub main()
        Dim skipBackupCheck As Boolean
        ' Total seconds stopTrustedInstaller may spend across all attempts; 0 means no limit.
        Dim waitTimeout As Integer = 10
        ' Built here as %windir%\Help\OEM\ with a trailing backslash, which every later path
        ' concatenation relies on.
        OEMFolder = windir + "\Help\" + oemCorporateStr + "\"

        ' The argument is lowered first, so matching ignores case: "/wait:30" or "-wait:30" gives
        ' 30, a bare "/wait" or "-wait" gives 0 (no limit), and "/wait:" alone or a non-numeric
        ' suffix keeps the default of 10.
        If My.Application.CommandLineArgs.Count > waitArgument Then
            Dim arg As String = My.Application.CommandLineArgs(waitArgument).ToLower
            If arg.Length > 6 Then
                If arg.Substring(0, 6) = "/wait:" Or arg.Substring(0, 6) = "-wait:" Then
                    arg = arg.Substring(6)
                    If IsNumeric(arg) Then
                        waitTimeout = CInt(arg)
                    End If
                End If
            Else
                If arg = "/wait" Or arg = "-wait" Then
                    waitTimeout = 0
                End If
            End If
        End If

        Try
            Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Assistance\Client\1.0\Namespaces\OEM", False)
            If Not key Is Nothing Then
                ' A registry string such as "True" converts to the Boolean through late binding; a
                ' missing key keeps logging off, and a value that cannot convert throws into the
                ' empty Catch.
                isDebug = key.GetValue("debug", "False")
            End If
        Catch ex As Exception
            ' don't care
        End Try

        If isDebug Then debugMessage("============Begin updating Help and Support content============")

        'Close Help and Support if open
        If isDebug Then debugMessage("Closing Help and Support")
        ' closeAP returns False only when enumerating or killing throws; if no HelpPane process is
        ' running, it succeeds immediately.
        If Not closeAP() Then
            ' Help and Support is open and we can't shut it. 
            Environment.ExitCode = -2
            If isDebug Then debugMessage("Could not close AP, returning -2")
            Exit Sub
        End If

        ' Handle Vista

        If Not My.Computer.Info.OSFullName.Contains("7") Then
            ' Special case Vista. Just update titles in registry
            If Not updateVistaContent() Then
                Environment.ExitCode = -3
                If isDebug Then debugMessage("updateVistaContent failed, returning -3")
            Else
                If isDebug Then debugMessage("============End updating Help and Support content============")
            End If
            ' Any OS whose full name lacks "7" ends here after writing Titles values, before any
            ' RunOnce entry, session value or DISM call is made.
            Exit Sub
        End If

        '############# Begin handling Win7 ##############################################################################################################################


        ' Get (or determine) sessionState
        sessionState = startSession()
        ' startSession returns -1 when the namespace key exists but holds no saved state value
        ' yet.
        If sessionState < 0 Then
            ' Archaic machine that doesn't have even a Run key?? Let's force fresh start. Nothing else can be done
            sessionState = 0
        End If

        If isDebug Then debugMessage("sessionState detected is " + sessionState.ToString)
        ' State 4 is saved right after the disable step succeeds, so resuming from it repeats the
        ' cleanup and the disable before enabling again.
        If sessionState = 4 Then
            ' DISM probably crashed, treat this as disabled state (if DISM succeeded last enabled state would be set)
            sessionState = 2
        End If

        ' Stop TrustedInstaller
        If isDebug Then debugMessage("Stopping TrustedInstaller")
        ' A failure here still calls closeSession, which clears the saved state and deletes the
        ' backup, so the next launch starts from state 0.
        If Not stopTrustedInstaller(waitTimeout) Then
            Environment.ExitCode = -2
            If isDebug Then debugMessage("Could not close TrustedInstaller, returning -2")
            closeSession()
            Exit Sub
        End If

        ' Backup content and remove Scripts folder if we need to restore something
        skipBackupCheck = False
        ' Only a fresh run (0) or one cut off before its backup finished (1) discards the old
        ' backup tree; later states still need it for restoring.
        If sessionState = 0 Or sessionState = 1 Then
            'Delete any backups
            If System.IO.Directory.Exists(tempFolder) Then
                If isDebug Then debugMessage("tempFolder " + tempFolder + " exits. Deleting it...")
                removeFolder(tempFolder)
            End If
            sessionState = 1
            saveSessionState()
        End If

        If sessionState = 1 Then
            ' With no subfolders there is nothing to back up, so skipBackupCheck later skips the
            ' enable and restore stages and the run ends with the feature disabled.
            If System.IO.Directory.GetDirectories(OEMFolder).Length > 0 Then
                If isDebug Then debugMessage("Backing up " + oemCorporateStr + " content")
                If Not backupOEMContent() Then
                    ' We can't back up corp content?? Game over.
                    Environment.ExitCode = -3
                    If isDebug Then debugMessage("Could not backup " + oemCorporateStr + " folders, returning -3")
                    closeSession()
                    Exit Sub
                End If
            Else
                skipBackupCheck = True
            End If
            ' State 2 is saved only after the whole backup, including the exported .reg file, is
            ' complete, so a relaunch from here can depend on the backup tree.
            sessionState = 2
            saveSessionState()
        End If

        ' Cleanup sub folders (to be safe) before calling DISM disable. DISM disable should succeed even with sub folders but who knows.
        If sessionState = 2 Then
            If isDebug Then debugMessage("Cleaning up " + oemCorporateStr + " sub folders before uninstalling " + oemCorporateStr + " help")
            ' True keeps the OEM folder itself but deletes every subfolder and loose file in it;
            ' rollback copies the Misc, Content and Scripts backups back if this stops partway.
            If Not removeFolder(OEMFolder, True) Then
                ' We can't cleanup OEM content?? Game over.
                Environment.ExitCode = -3
                If isDebug Then debugMessage("Could not cleanup " + oemCorporateStr + " folders, returning -3")
                If isDebug Then debugMessage("Restoring backed up folders")
                rollback()
                closeSession()
                Exit Sub
            End If
            sessionState = 3
            saveSessionState()
        End If

        ' Run DISM disable
        If sessionState = 3 Then
            If isDebug Then debugMessage("Running DISM to disable help")
            If isProgressPopup Then Application.DoEvents()
            ' On failure the backed-up files are copied back so that the OEM folder matches its
            ' state before cleanup.
            If Not Dism("disable") Then
                Environment.ExitCode = -4
                If isDebug Then debugMessage("DISM disable help failed, returning -4")
                ' We can't disable Help and Support. This usually happens because some prior content wasn't cleaned up properly by DISM.
                ' We have to restore backed up content so that HelpConfig.xml is not screwed up.
                If isDebug Then debugMessage("Restoring backed up folders")
                rollback()
                closeSession()
                Exit Sub
            End If
            sessionState = 4
            saveSessionState()
        End If

        ' Resumed runs always enter here, because skipBackupCheck is set to True only in the same
        ' run that found no subfolders.
        If Not skipBackupCheck Then
            ' Stop TrustedInstaller again as DISM disable may have restarted it.
            If sessionState = 4 Then
                If isDebug Then debugMessage("Stopping TrustedInstaller")
                If Not stopTrustedInstaller(waitTimeout) Then
                    Environment.ExitCode = -2
                    If isDebug Then debugMessage("Could not stop TrustedInstaller, returning -2")
                    closeSession()
                    Exit Sub
                End If
                If isDebug Then debugMessage("Running DISM to enable help")
                If isProgressPopup Then Application.DoEvents()
                ' If enable fails, the Content and Misc backups are copied back and the exported
                ' namespace key is imported with reg.exe; failures in these recovery steps are
                ' only logged, and the exit code stays -4.
                If Not Dism("enable") Then
                    Environment.ExitCode = -4
                    If isDebug Then debugMessage("DISM enable help failed, returning -4")
                    If isDebug Then debugMessage("Restoring backed up folders")
                    If Not rollback() Then
                        If isDebug Then debugMessage("Rollback failed!")
                    End If
                    If isDebug Then debugMessage("Restoring " + oemCorporateStr + " keys")
                    If Not runReg("import", tempFolder + oemCorporateStr + "Key.reg") Then
                        If isDebug Then debugMessage("Error importing " + oemCorporateStr + " key, returning -4")
                    End If
                    closeSession()
                    Exit Sub
                End If
                sessionState = 5
                saveSessionState()

            End If

            ' Restore Scripts/Misc folders back
            If sessionState = 5 Then
                If isDebug Then debugMessage("Restoring misc and scripts files")
                ' A normal restore copies back only the Misc and Scripts backups; Content files
                ' are not part of it.
                If Not restoreBackedupFiles() Then
                    ' Restores failed. Leave them there. 
                    Environment.ExitCode = -3
                    If isDebug Then debugMessage("Could not restore misc/scripts folders, returning -3")
                    closeSession()
                    Exit Sub
                End If
            End If

        End If
        ' Reached after a full pass and also when no subfolders existed; it clears the state
        ' value, the RunOnce entry, HelpConfig.xml and the backup tree.
        closeSession()

        If isDebug Then debugMessage("Graceful exit :-)")
        If isDebug Then debugMessage("============End updating Help and Support content============")
        Environment.ExitCode = 0
    End Sub

    ''' <summary>
    ''' Undoes what startSession and backupOEMContent set up, with separate error handling for each
    ''' step so that one failure does not stop the rest; DeleteValue throws when a value is absent,
    ''' and that is only logged.
    ''' </summary>
    Private Sub closeSession()
        ' Clean up session state and cleanup backed up folders
        Dim regKey As RegistryKey

        regKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Assistance\Client\1.0\Namespaces\" + oemCorporateStr, True)
        If Not regKey Is Nothing Then
            Try
                regKey.DeleteValue(sessionStateStr)
            Catch ex As Exception
                If isDebug Then debugMessage("closeSession: Error deleting sessionState : " + ex.Message)
            End Try
        End If

        Try
            regKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\RunOnce", True)
            If Not regKey Is Nothing Then
                regKey.DeleteValue("AlleDex")
            End If
        Catch ex As Exception
            If isDebug Then debugMessage("closeSession: Error deleting Run : " + ex.Message)
        End Try

        If isDebug Then debugMessage("Removing backed up folders")
        cleanupBackupFolders()
    End Sub

    ''' <summary>
    ''' Writes a RunOnce entry so Windows runs this executable again at its next start if the run is
    ''' cut short, then reads the saved state. Returns the stored number, -1 if the key has no state
    ''' value, and 0 if the key is missing or a non-numeric value makes CInt throw.
    ''' </summary>
    Private Function startSession() As Integer
        Dim regKey As RegistryKey
        If isDebug Then debugMessage("startSession: setting Run and returning previous sessionState, if any")
        Try
            regKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\RunOnce", True)
            If Not regKey Is Nothing Then
                ' The relaunch command line is the executable path, the word RUNONCE and the
                ' signature; closeSession removes this entry after a normal finish.
                regKey.SetValue("AlleDex", Application.ExecutablePath + " RUNONCE " + signature)
            End If
        Catch ex As Exception
            If isDebug Then debugMessage("startSession: Error setting Run : " + ex.Message)
        End Try

        Try
            regKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Assistance\Client\1.0\Namespaces\" + oemCorporateStr, False)
            If Not regKey Is Nothing Then
                Return CInt(regKey.GetValue(sessionStateStr, "-1"))
            End If
        Catch ex As Exception
            If isDebug Then debugMessage("startSession: Error setting sessionState : " + ex.Message)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' An Integer is stored as a DWORD value; if the namespace key is absent, nothing is written
    ''' and no error is raised, so a relaunch falls back to startSession's defaults.
    ''' </summary>
    Private Sub saveSessionState()
        Dim regKey As RegistryKey
        If isDebug Then debugMessage("saveSessionState: setting sessionState " + sessionState.ToString)
        Try
            regKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Assistance\Client\1.0\Namespaces\" + oemCorporateStr, True)
            If Not regKey Is Nothing Then
                regKey.SetValue(sessionStateStr, sessionState)
            End If
        Catch ex As Exception
            If isDebug Then debugMessage("saveSessionState: Error setting sessionState : " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the backup tree under tempFolder: HelpConfig.xml with the Content backup as its
    ''' content path, copies of the OEM subfolders sorted into Content, Misc and Scripts, and an
    ''' export of the namespace key. Returns False at the first failed folder creation, export or
    ''' copy, and also when no subfolder held an .h1s file.
    ''' </summary>
    Private Function backupOEMContent() As Boolean
        Dim contentFolder As String = tempFolder + "Content\"
        Dim scriptsFolder As String = tempFolder + "Scripts\"
        Dim miscFolder As String = tempFolder + "Misc\"

        ' Create HelpConfig from registry entries
        If Not createHelpConfig(contentFolder) Then Return False

        ' Create backup folders
        If Not createFolder(tempFolder) Then Return False
        If Not createFolder(contentFolder) Then Return False
        If Not createFolder(scriptsFolder) Then Return False
        If Not createFolder(miscFolder) Then Return False

        ' Backup corporate/oem key
        If isDebug Then debugMessage("Backing up " + oemCorporateStr + " keys")
        ' reg.exe receives: export HKLM\...\<namespace> "<tempFolder><namespace>Key.reg" /y; main
        ' imports this same file if DISM enable fails.
        If Not runReg("export HKLM\Software\Microsoft\Assistance\Client\1.0\Namespaces\" + oemCorporateStr, tempFolder + oemCorporateStr + "Key.reg") Then
            If isDebug Then debugMessage("backupOEMContent: Error exporting " + oemCorporateStr + " key returning")

            Return False
        End If

        ' Copy all folders to temp
        Dim dir As String
        Dim file As String
        Dim subFolder As String
        Dim hasContent As Boolean = False
        Dim hasScripts As Boolean = False

        ' Only files lying directly inside each OEM subfolder are copied; deeper nested folders
        ' are not part of the backup.
        For Each dir In System.IO.Directory.GetDirectories(OEMFolder)
            If isProgressPopup Then Application.DoEvents()
            dir = System.IO.Path.GetFileName(dir)
            ' Any subfolder whose name ends in "scripts", in any case, is flattened into Scripts\;
            ' restoreBackedupFiles later copies these files to OEM\Scripts\ only.
            If dir.ToLower.EndsWith("scripts") Then
                For Each file In System.IO.Directory.GetFiles(OEMFolder + dir)
                    hasScripts = True
                    file = System.IO.Path.GetFileName(file)
                    Try
                        System.IO.File.Copy(OEMFolder + dir + "\" + file, scriptsFolder + file, True)
                    Catch ex As Exception
                        If isDebug Then debugMessage("backupOEMContent: Error copying " + OEMFolder + dir + "\" + file + ": " + ex.Message)
                        Return False
                    End Try
                Next
            Else
                Dim canHandle As Boolean = True

                ' Example: en-US holding guide.h1s, guide.h1t and logo.png sends the two help
                ' files to Content\en-US and logo.png to Misc\en-US; a folder with no .h1s file
                ' sends every file to Misc.
                If System.IO.Directory.GetFiles(OEMFolder + dir, "*.h1s").Length = 0 Then
                    ' This is a non-h1 folder. Don't allow its content to be saved
                    ' in content folder, as DISM.exe will uninstall ALL content
                    ' subfolders under \Help in addition to our content.
                    canHandle = False
                Else
                    hasContent = True
                End If
                For Each file In System.IO.Directory.GetFiles(OEMFolder + dir)
                    file = System.IO.Path.GetFileName(file)
                    Dim ext As String = System.IO.Path.GetExtension(file).ToLower
                    ' If canHandle copied to content folder, otherwise copy to misc
                    subFolder = contentFolder + dir
                    If Not canHandle Then
                        subFolder = miscFolder + dir
                    Else
                        If ext = ".h1s" Or ext = ".h1k" Or ext = ".h1t" Or ext = ".h1c" Then
                            ' OK
                        Else
                            subFolder = miscFolder + dir
                        End If
                    End If
                    If Not createFolder(subFolder) Then Return False
                    Try
                        System.IO.File.Copy(OEMFolder + dir + "\" + file, subFolder + "\" + file, True)
                    Catch ex As Exception
                        If isDebug Then debugMessage("backupOEMContent: Error copying " + OEMFolder + dir + "\" + file + ": " + ex.Message)
                        Return False
                    End Try
                Next
                ' Check if we have a toc. If not create one.
                If Not System.IO.File.Exists(contentFolder + dir + "\" + oemCorporateStr + ".H1T") Then
                    ' The table of contents is extracted from embedded resources when no OEM.H1T
                    ' copy exists; a failure is only logged and the backup continues.
                    If Not createTOCFiles(contentFolder + dir) Then
                        If isDebug Then debugMessage("backupOEMContent: createTOCFiles failed, returning false")
                    End If
                End If
            End If
        Next

        ' Delete empty scripts folder
        If Not hasScripts Then
            If Not removeFolder(scriptsFolder) Then
                If isDebug Then debugMessage("backupOEMContent: Error deleting empty scripts folder")
            End If
        End If

        ' Content is required: without any .h1s folder, main stops with -3 and never disables the
        ' feature.
        If Not hasContent Then
            ' No content to reinstall. Case 379472.
            If isDebug Then debugMessage("backupOEMContent: No h1s file found under " + oemCorporateStr + " folder, returning false")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns True if the folder already exists or was created (CreateDirectory also creates
    ''' missing parents); returns False only when creation throws.
    ''' </summary>
    Private Function createFolder(ByVal folder As String) As Boolean
        If Not System.IO.Directory.Exists(folder) Then
            If isDebug Then debugMessage("creating folder " + folder)
            Try
                System.IO.Directory.CreateDirectory(folder)
            Catch ex As Exception
                If isDebug Then debugMessage("createFolder: Error creating " + folder + ": " + ex.Message)
                Return False
            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' Rollback mode restores Content as well as Misc, recreates missing destination folders, and
    ''' skips files that fail to copy instead of stopping.
    ''' </summary>
    Private Function rollback() As Boolean
        Return restoreBackedupFiles(True)
    End Function

    ''' <summary>
    ''' Copies each subfolder of backupFolder back to the OEM subfolder of the same name,
    ''' overwriting files. A missing backupFolder counts as success. Outside rollback, a file whose
    ''' destination subfolder no longer exists is skipped, and the first failed copy returns False.
    ''' </summary>
    Private Function restoreFolder(ByVal backupFolder As String, ByVal rollback As Boolean) As Boolean
        Dim dir As String
        Dim file As String
        If Not System.IO.Directory.Exists(backupFolder) Then Return True
        For Each dir In System.IO.Directory.GetDirectories(backupFolder)
            If isProgressPopup Then Application.DoEvents()
            dir = System.IO.Path.GetFileName(dir)
            For Each file In System.IO.Directory.GetFiles(backupFolder + dir)
                file = System.IO.Path.GetFileName(file)
                If Not System.IO.Directory.Exists(OEMFolder + dir) Then
                    If rollback Then
                        Try
                            System.IO.Directory.CreateDirectory(OEMFolder + dir)
                        Catch ex As Exception
                            If isDebug Then debugMessage("restoreFolder: Error creating " + OEMFolder + dir + ": " + ex.Message)
                        End Try
                    End If
                End If
                If System.IO.Directory.Exists(OEMFolder + dir) Then
                    Try
                        System.IO.File.Copy(backupFolder + dir + "\" + file, OEMFolder + dir + "\" + file, True)
                    Catch ex As Exception
                        If isDebug Then debugMessage("restoreFolder: Error copying " + backupFolder + dir + "\" + file + ": " + ex.Message)
                        ' In rollback the failed file is logged and the remaining files are still
                        ' copied, so the result stays True.
                        If rollback Then
                            Continue For
                        End If
                        Return False
                    End Try
                End If
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Normal mode restores Misc and then Scripts, returning False at the first failure. Rollback
    ''' restores Misc, then Content, then Scripts, and returns False only when the Scripts
    ''' destination cannot be created.
    ''' </summary>
    Private Function restoreBackedupFiles(Optional ByVal rollback As Boolean = False) As Boolean
        Dim contentFolder As String = tempFolder + "Content\"
        Dim scriptsFolder As String = tempFolder + "Scripts\"
        Dim miscFolder As String = tempFolder + "Misc\"
        Dim scriptsDestination As String = OEMFolder + "Scripts\"
        Dim file As String
        Dim restoreResult As Boolean

        ' Restore misc folder first as well. If we have a rollback of uninstall failure, restore contents folder as well
        If isDebug Then debugMessage("restoreBackedupFiles: restoring misc folder from " + miscFolder)
        restoreResult = restoreFolder(miscFolder, rollback)
        If rollback Then
            If isDebug Then debugMessage("restoreBackedupFiles: restoring content folder from " + contentFolder)
            restoreResult = restoreFolder(contentFolder, rollback)
        Else
            If Not restoreResult Then
                Return False
            End If
        End If

        If isProgressPopup Then Application.DoEvents()

        ' Restore scripts
        If System.IO.Directory.Exists(scriptsFolder) Then
            ' Files go to OEM\Scripts\ regardless of the original folder name that ended in
            ' "scripts".
            If Not createFolder(scriptsDestination) Then Return False
            If isDebug Then debugMessage("restoreBackedupFiles: restoring scripts folder from " + scriptsFolder)
            For Each file In System.IO.Directory.GetFiles(scriptsFolder)
                file = System.IO.Path.GetFileName(file)
                Try
                    System.IO.File.Copy(scriptsFolder + file, scriptsDestination + file, True)
                Catch ex As Exception
                    If isDebug Then debugMessage("restoreBackedupFiles: Error copying " + scriptsFolder + file + ": " + ex.Message)
                    If rollback Then
                        Continue For
                    End If
                    Return False
                End Try
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Default mode deletes the whole tree, and on failure clears attributes throughout and tries
    ''' once more. With onlyDeleteSubFolders it deletes each subfolder in default mode, then each
    ''' loose file with one attribute-clearing retry, and keeps folderToRemove itself. Returns False
    ''' at the first item that still cannot be removed.
    ''' </summary>
    Private Function removeFolder(ByVal folderToRemove As String, Optional ByVal onlyDeleteSubFolders As Boolean = False) As Boolean
        Dim dir As String
        Dim file As String
        If onlyDeleteSubFolders Then
            For Each dir In System.IO.Directory.GetDirectories(folderToRemove)
                If isProgressPopup Then Application.DoEvents()
                If Not removeFolder(dir) Then
                    Return False
                End If
            Next
            ' Remove any files (non subfolders) below this
            For Each file In System.IO.Directory.GetFiles(folderToRemove)
                Try
                    System.IO.File.Delete(file)
                Catch ex As Exception
                    If isDebug Then debugMessage("removeFolder: Error deleting " + file + " : " + ex.Message)

                    ' probably file is marked read only, try once
                    If isDebug Then debugMessage("removeFolder: attempting to set attributes on " + file)
                    Try
                        ' vbNormal clears the read-only, hidden and system flags before the second
                        ' delete attempt.
                        SetAttr(file, vbNormal)
                    Catch ex1 As Exception
                        If isDebug Then debugMessage("removeFolder: Error setting attributes of " + file + ": " + ex1.Message)
                        Return False
                    End Try
                    Try
                        System.IO.File.Delete(file)
                    Catch ex2 As Exception
                        If isDebug Then debugMessage("removeFolder: Error deleting even after setting attributes of " + file + ": " + ex.Message)
                        Return False
                    End Try
                End Try
            Next

        Else
            Try
                System.IO.Directory.Delete(folderToRemove, True)
            Catch ex As Exception
                If isDebug Then debugMessage("removeFolder: Error deleting " + folderToRemove + " : " + ex.Message)

                ' probably file is marked read only, try once
                If isDebug Then debugMessage("removeFolder: attempting to set attributes to archive for all files")
                Try
                    ' Errors from setAttrRecurse are only logged; the outcome of the second Delete
                    ' alone decides the result.
                    setAttrRecurse(folderToRemove)
                Catch ex1 As Exception
                    If isDebug Then debugMessage("removeFolder: Error setting attributes of " + folderToRemove + ": " + ex1.Message)
                End Try

                Try
                    System.IO.Directory.Delete(folderToRemove, True)
                Catch ex2 As Exception
                    If isDebug Then debugMessage("removeFolder: Error deleting even after setting attributes of " + folderToRemove + ": " + ex.Message)
                    Return False
                End Try
            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' Deletes the generated HelpConfig.xml first (File.Delete does not throw when the file is
    ''' absent), then the backup tree; if that first step throws, the backup tree is kept.
    ''' </summary>
    Private Function cleanupBackupFolders() As Boolean
        Try
            System.IO.File.Delete(windir + "\Help\HelpConfig.xml")
        Catch ex As Exception
            If isDebug Then debugMessage("cleanupBackupFolders: Error deleting HelpConfig.xml: " + ex.Message)
            Return False
        End Try

        If Not removeFolder(tempFolder) Then
            If isDebug Then debugMessage("cleanupBackupFolders: Error deleting " + tempFolder)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Example: installParam "disable" with oemCorporateStr "OEM" runs DISM.exe /online
    ''' /disable-feature /featureName:OEMHelpCustomization. The process is polled every 100 ms while
    ''' messages are pumped; only exit code 0 counts as success, and any exception, such as a failed
    ''' start, returns False.
    ''' </summary>
    Private Function Dism(ByVal installParam As String) As Boolean
        Try
            Dim info As New ProcessStartInfo("DISM.exe")
            info.WindowStyle = ProcessWindowStyle.Hidden
            Dim featurePrefix As String = "OEM"
            If oemCorporateStr = "Corporate" Then featurePrefix = "Corporation"
            info.Arguments = "/online /" + installParam + "-feature /featureName:" + featurePrefix + "HelpCustomization"
            If isDebug Then debugMessage("Running DISM.exe " + info.Arguments)
            Dim proc As Process = Process.Start(info)
            Do While Not proc.HasExited
                Threading.Thread.Sleep(100)
                Application.DoEvents()
            Loop
            If proc.ExitCode = 0 Then Return True
            Return False
        Catch ex As Exception
            If isDebug Then debugMessage("DISM " + installParam + " : " + ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counts processes that share this executable's process name; True means at least one other
    ''' copy is running.
    ''' </summary>
    Public Function preInstanceCheck() As Boolean
        Dim name As String = Diagnostics.Process.GetCurrentProcess.ProcessName
        Dim num As Integer = Diagnostics.Process.GetProcessesByName(name).Length
        If num > 1 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Kills every HelpPane process, pausing 2 seconds after each kill; any exception ends the loop
    ''' at that point and returns False.
    ''' </summary>
    Public Function closeAP() As Boolean
        Dim procs() As Process
        Dim p As Process
        Try
            procs = Diagnostics.Process.GetProcessesByName("HelpPane")
            For Each p In procs
                p.Kill()
                Threading.Thread.Sleep(2000)
            Next
        Catch ex As Exception
            If isDebug Then debugMessage("closeAP : Error!! :" + ex.Message)
            Return False
        End Try
        Return True
    End Function

    ' not used currently.
    Public Function closeTrustedInstaller() As Boolean
        Dim procs() As Process
        Dim p As Process
        Try
            ' Same kill-then-pause pattern as closeAP, applied to TrustedInstaller processes.
            procs = Diagnostics.Process.GetProcessesByName("TrustedInstaller")
            For Each p In procs
                p.Kill()
                Threading.Thread.Sleep(2000)
            Next
        Catch ex As Exception
            If isDebug Then debugMessage("closeTrustedInstaller : Error!! :" + ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Repeats net stop TrustedInstaller until no TrustedInstaller process is listed. wait is one
    ''' total budget in seconds, measured by a single Stopwatch across all attempts; 0 or less means
    ''' no limit. Returns True only when the last check found no process, and an exception returns
    ''' False.
    ''' </summary>
    Public Function stopTrustedInstaller(Optional ByVal wait As Integer = 0) As Boolean
        Dim sw As New Stopwatch
        sw.Start()

        Dim processRunning As Boolean = False
        While True
            Dim currentProcess As Process() = Process.GetProcessesByName("TrustedInstaller")

            ' Success is judged from the process list, not from net.exe alone: exit code 0 just
            ' loops back to this check.
            processRunning = (currentProcess.Length > 0)
            If Not processRunning Then Exit While

            Try
                Dim info As New ProcessStartInfo("net.exe")
                info.WindowStyle = ProcessWindowStyle.Hidden
                info.Arguments = "stop TrustedInstaller"
                Dim stopProc As Process = Process.Start(info)

                ' If wait is passed, we're gonna leave even if UnInstaller hasn't exited
                Do While Not stopProc.HasExited
                    Threading.Thread.Sleep(10)
                    Application.DoEvents()
                    ' With a budget, net.exe is abandoned once the total time reaches wait;
                    ' processRunning is still True, so the function returns False.
                    If wait > 0 Then
                        If sw.Elapsed.TotalSeconds >= wait Then
                            Exit Do
                        End If
                    End If
                Loop

                If stopProc.HasExited Then
                    ' Exit code for success (TrustedInstaller stopped or already stopped
                    If stopProc.ExitCode = 0 Then Continue While

                    ' Example with wait 10: net.exe fails after 3 s, the loop sleeps 1000 ms and
                    ' retries, and the first failure after 10 s in total ends the loop. Without a
                    ' budget each failure waits 10 s and retries until the process is gone or an
                    ' exception occurs.
                    If wait > 0 Then
                        If sw.Elapsed.TotalSeconds >= wait Then
                            ' net.exe couldn't stop TrustedInstaller. Leave AP restart.
                            If isDebug Then debugMessage("stopTrustedInstaller: TrustedInstaller could not be stopped. Returning false after waiting for " + wait.ToString + " seconds")
                            Exit While
                        End If
                        ' net.exe failed but we can still wait. (Let's sleep for 1/10th of the configured wait by multiplying by 1000 and dividing by 10.
                        System.Threading.Thread.Sleep(wait * 1000 \ 10)
                    Else
                        ' net.exe failed but wait was not passed. Let's sleep for 10 seconds and attempt a shutdown again.
                        Threading.Thread.Sleep(10000)
                    End If
                    If isDebug Then debugMessage("stopTrustedInstaller: net.exe returned " + stopProc.ExitCode.ToString + ". Reattempting to stop...")
                Else
                    ' Timed out. net.exe probably hung!
                    If isDebug Then debugMessage("stopTrustedInstaller: TrustedInstaller could not be stopped. Returning false after waiting for " + wait.ToString + " seconds")
                    Exit While
                End If
            Catch ex As Exception
                If isDebug Then debugMessage("stopTrustedInstaller: exception: " + ex.Message)
                Return False
            End Try
        End While

        sw.Stop()
        sw = Nothing

        Return Not processRunning
    End Function

    ''' <summary>
    ''' Appends one line stamped with Now to the log file in the logs folder under appDataFolder,
    ''' creating the folder if needed, then closes the file so each message is written at once.
    ''' popup also shows the text in a message box. If the log cannot be opened, a message box
    ''' reports it and the message is dropped.
    ''' </summary>
    Public Sub debugMessage(ByVal msg As String, Optional ByVal popup As Boolean = False)
        If popup Then
            MsgBox(msg, MsgBoxStyle.Exclamation)
        End If
        If logFile Is Nothing Then
            Try
                Dim logFolder As String = appDataFolder + "\logs"
                If Not System.IO.Directory.Exists(logFolder) Then
                    System.IO.Directory.CreateDirectory(logFolder)
                End If
                logFile = New System.IO.StreamWriter(logFolder + "\AlleDex.log", True)
            Catch ex As Exception
                MsgBox("Unable to create log file : " + ex.Message, MsgBoxStyle.Exclamation)
                Return
            End Try
        End If
        logFile.WriteLine(CStr(Now()) + ": " + msg)
        logFile.Close()
        logFile = Nothing
    End Sub

    ''' <summary>
    ''' Reads RedirectUrl and CSS from the home and escalation TopicProperties subkeys of the
    ''' namespace, where a missing key leaves empty strings. Writes them, with contentSourceDir as
    ''' the content path, into %windir%\Help\HelpConfig.xml, replacing any existing file. Returns
    ''' False if the registry read or the file write throws.
    ''' </summary>
    Private Function createHelpConfig(ByVal contentSourceDir As String) As Boolean
        If isDebug Then debugMessage("Creating HelpConfig.xml")

        Dim homePageUrl As String = ""
        Dim escPageUrl As String = ""
        Dim homeCss As String = ""
        Dim escCss As String = ""
        Dim regKey As RegistryKey

        Try

            regKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Assistance\Client\1.0\Namespaces\" + oemCorporateStr + "\TopicProperties\mshelp://help/?id=home", False)
            If regKey Is Nothing Then
                If isDebug Then debugMessage("createHelpConfig: mshelp://help/?id=home key is not found in registry")
            Else
                homePageUrl = regKey.GetValue("RedirectUrl", "")
                homeCss = regKey.GetValue("CSS", "")
            End If

            regKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Assistance\Client\1.0\Namespaces\" + oemCorporateStr + "\TopicProperties\mshelp://help/?id=escalation", False)
            If regKey Is Nothing Then
                If isDebug Then debugMessage("createHelpConfig: mshelp://help/?id=esclation key is not found in registry")
            Else
                escPageUrl = regKey.GetValue("RedirectUrl", "")
                escCss = regKey.GetValue("CSS", "")
            End If

        Catch ex As Exception
            If isDebug Then debugMessage("createHelpConfig: Error reading registry keys: " + ex.Message)
            Return False
        End Try

        Dim sw As System.IO.StreamWriter
        Try
            sw = New System.IO.StreamWriter(windir + "\Help\HelpConfig.xml", False)
            sw.WriteLine("<oemHelpIns xmlns=""urn:schemas.microsoft.com:oemhelpins"">")
            sw.WriteLine("   <credentials domain="""" userName="""" password=""""/>")
            sw.WriteLine("   <content path=""" + contentSourceDir + "\\""/>")
            ' SecurityElement.Escape turns &, <, >, quotes and apostrophes into XML entities, so
            ' URLs with query strings stay valid attribute values; for example a?x=1&y=2 becomes
            ' a?x=1&amp;y=2.
            sw.WriteLine("   <customization type=""home"" pageUrl=""" + System.Security.SecurityElement.Escape(homePageUrl) + """ cssUrl=""" + System.Security.SecurityElement.Escape(homeCss) + """/>")
            sw.WriteLine("   <customization type=""escalation"" pageUrl=""" + System.Security.SecurityElement.Escape(escPageUrl) + """ cssUrl=""" + System.Security.SecurityElement.Escape(escCss) + """/>")
            sw.WriteLine("</oemHelpIns>")
            sw.Close()
        Catch ex As Exception
            If isDebug Then debugMessage("createHelpConfig: Error creating HelpConfig.xml: " + ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Extracts each manifest resource whose name contains oemCorporateStr into localeFolder
    ''' without overwriting existing files. The file name drops the first ProcessName.Length + 1
    ''' characters; for example "AlleDex.OEM.H1T" in process "AlleDex" becomes "OEM.H1T".
    ''' </summary>
    Private Function createTOCFiles(ByVal localeFolder As String)
        Try
            Dim AppName As String = Process.GetCurrentProcess().ProcessName
            Dim thisAsm As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly
            Dim resname As String
            For Each resname In thisAsm.GetManifestResourceNames
                ' String.Contains is an ordinal, case-sensitive match against the full resource
                ' name.
                If resname.Contains(oemCorporateStr) Then
                    Dim fi = New System.IO.FileInfo(localeFolder + "\" + resname.Substring(AppName.Length + 1))
                    If Not fi.Exists() Then
                        Dim fs = fi.OpenWrite()
                        Dim s = thisAsm.GetManifestResourceStream(resname)
                        Dim bytesRead As Integer
                        ' A VB upper bound of 4096 gives a 4097-byte buffer; each read asks for at
                        ' most that many bytes or the remaining length, whichever is smaller.
                        Dim toRead(4096) As Byte
                        Dim bytesToRead As Integer = CInt(s.Length)
                        Do While bytesToRead > 0
                            bytesRead = s.Read(toRead, 0, Math.Min(toRead.Length, bytesToRead))
                            fs.Write(toRead, 0, bytesRead)
                            ' A zero-byte read ends the copy even if the stream's reported length
                            ' is not yet used up.
                            If bytesRead = 0 Then Exit Do
                            bytesToRead -= bytesRead
                        Loop
                        fs.Close()
                        s.Close()
                    End If
                End If
            Next
        Catch ex As Exception
            If isDebug Then debugMessage("createTOCFiles: Error creating TOC files: " + ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Example: mode "import" runs reg.exe import "&lt;tempFolder&gt;&lt;namespace&gt;Key.reg" /y,
    ''' polling every 10 ms. Returns True only on exit code 0, and a start failure is caught and
    ''' returns False.
    ''' </summary>
    Private Function runReg(ByVal mode As String, ByVal regFile As String) As Boolean
        Try
            Dim info As New ProcessStartInfo("reg.exe")
            info.WindowStyle = ProcessWindowStyle.Hidden
            info.Arguments = mode + " """ + regFile + """ /y"
            Dim proc As Process
            proc = Process.Start(info)
            Do While Not proc.HasExited
                Threading.Thread.Sleep(10)
                Application.DoEvents()
            Loop
            If proc.ExitCode <> 0 Then
                If isDebug Then debugMessage("runReg: reg.exe exit code: " + proc.ExitCode.ToString)
                Return False
            End If
        Catch ex As Exception
            If isDebug Then debugMessage("runReg: exception: " + ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' For each OEM subfolder whose name has five characters with a hyphen third, such as en-US,
    ''' opens or creates that folder's Titles subkey in the namespace. It then writes one empty
    ''' string value per .h1s file, named after the file: en-US\Guide.h1s yields value Guide. A
    ''' failing folder sets the result to False, but the remaining folders are still processed.
    ''' </summary>
    Private Function updateVistaContent() As Boolean
        If isDebug Then debugMessage("updateVistaContent: enter")
        Dim toReturn As Boolean = True
        For Each folder As String In System.IO.Directory.GetDirectories(OEMFolder)
            folder = System.IO.Path.GetFileName(folder)
            If folder.Length = 5 AndAlso folder.Substring(2, 1) = "-" Then
                Dim regKey As RegistryKey = Nothing
                Try
                    regKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Assistance\Client\1.0\Namespaces\" + oemCorporateStr + "\" + folder + "\Titles", True)
                    If regKey Is Nothing Then
                        regKey = Registry.LocalMachine.CreateSubKey("Software\Microsoft\Assistance\Client\1.0\Namespaces\" + oemCorporateStr + "\" + folder + "\Titles")
                    End If
                Catch ex As Exception
                    If isDebug Then debugMessage("updateVistaContent: error creating registry key " + folder + " : " + ex.Message)
                    toReturn = False
                    Continue For
                End Try
                Try
                    For Each f As String In System.IO.Directory.GetFiles(OEMFolder + folder)
                        Dim title As String
                        Dim ext As String
                        f = System.IO.Path.GetFileName(f)
                        title = System.IO.Path.GetFileNameWithoutExtension(f)
                        ext = System.IO.Path.GetExtension(f).ToLower
                        If ext = ".h1s" Then
                            regKey.SetValue(title, "")
                        End If

                    Next

                Catch ex As Exception
                    If isDebug Then debugMessage("updateVistaContent: could not set Titles registry key for " + folder + " : " + ex.Message)
                    toReturn = False
                End Try
            End If
        Next
        If isDebug Then debugMessage("updateVistaContent: exit")
        Return toReturn
    End Function

    ''' <summary>
    ''' Works depth-first: resets each subfolder's attributes before descending into it, then the
    ''' files at this level. Exceptions are not caught here and reach removeFolder, which logs them;
    ''' when it completes, it returns True.
    ''' </summary>
    Private Function setAttrRecurse(ByVal folderToSet As String) As Boolean
        Dim folder As String
        Dim file As String

        For Each folder In System.IO.Directory.GetDirectories(folderToSet)
            SetAttr(folder, vbNormal)
            setAttrRecurse(folder)
        Next

        For Each file In System.IO.Directory.GetFiles(folderToSet)
            SetAttr(file, vbNormal)
        Next
        Return True
    End Function

End Module
