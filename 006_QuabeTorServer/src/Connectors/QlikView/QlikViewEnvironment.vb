' Prepares the system-profile workspace by copying two per-user files from the current user's
' roaming application data into four fixed system-profile locations, then rewriting settings in
' each settings file. Both stages run inside one WindowsDirectFileSystemAccess scope. The lef.txt
' copy happens first, then the Settings.ini copy, then InitializeSettingsIni patches all five
' Settings.ini paths, including the source. Nearly every step sits in its own Try with an empty
' Catch, so a missing file or an unwritable target is skipped and Initialize itself does not pass
' those exceptions on.
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Io.IniFile
Imports QuabeTor.Server.Platform.Windows

Namespace Connectors.QlikView
    Friend Class QlikViewEnvironment
        ''' <summary>
        ''' Shared entry point that needs no instance state; calling it again just copies and
        ''' patches the same files again.
        ''' </summary>
        Friend Shared Sub Initialize()
            '17: INITALIZE QLIKVIEW SERVER WORKSPACE
            '----------------------------------------------------------------------------------------

            Dim windowsUserProfileFilePath As String = String.Empty
            Dim copyTargets As New Generic.List(Of String)
            Dim settingsTargets As New Generic.List(Of String)

            ' Both copy stages run inside this scope, and it is disposed once the Settings.ini
            ' patching has finished.
            Using New WindowsDirectFileSystemAccess()
                '17.1: COPY WINDOWS "LOCAL EXCEL PATH" FOR SYSTEM USER
                '----------------------------------------------------------------------------------------

                Try
                    ' The source is the current user's roaming copy; the four targets cover the
                    ' Local and Roaming folders under both System32 and SysWOW64 system profiles.
                    windowsUserProfileFilePath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\QlikTech\QlikView\lef.txt"
                    copyTargets.Add("C:\Windows\System32\config\systemprofile\AppData\Local\QlikTech\QlikView\lef.txt")
                    copyTargets.Add("C:\Windows\System32\config\systemprofile\AppData\Roaming\QlikTech\QlikView\lef.txt")
                    copyTargets.Add("C:\Windows\SysWOW64\config\systemprofile\AppData\Local\QlikTech\QlikView\lef.txt")
                    copyTargets.Add("C:\Windows\SysWOW64\config\systemprofile\AppData\Roaming\QlikTech\QlikView\lef.txt")
                    ' If there is no source lef.txt, no target is touched and any existing target
                    ' copies stay as they are.
                    If (System.IO.File.Exists(windowsUserProfileFilePath) = True) Then
                        For Each destinationFilePath As String In copyTargets
                            Try
                                ' Overwrite is True, so an existing target is replaced; a missing
                                ' target directory or denied access throws and is caught here, and
                                ' the loop continues with the next target.
                                System.IO.File.Copy(windowsUserProfileFilePath, destinationFilePath, True)
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                Catch ex As Exception
                End Try

                '17.2: COPY CONFIGURATION FILES TO SYSTEM PROFILE
                '----------------------------------------------------------------------------------------

                'QlikView Settings
                Try
                    ' Index 0 must stay the current user's Settings.ini, because the loop below
                    ' copies settingsTargets.First over every later entry.
                    settingsTargets.Add(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\QlikTech\QlikView\Settings.ini")
                    settingsTargets.Add("C:\Windows\System32\config\systemprofile\AppData\Local\QlikTech\QlikView\Settings.ini")
                    settingsTargets.Add("C:\Windows\System32\config\systemprofile\AppData\Roaming\QlikTech\QlikView\Settings.ini")
                    settingsTargets.Add("C:\Windows\SysWOW64\config\systemprofile\AppData\Local\QlikTech\QlikView\Settings.ini")
                    settingsTargets.Add("C:\Windows\SysWOW64\config\systemprofile\AppData\Roaming\QlikTech\QlikView\Settings.ini")
                    ' Starting at 1 skips copying the source onto itself; with five entries i runs
                    ' 1 to 4.
                    For i As Integer = 1 To (settingsTargets.Count - 1)
                        Try
                            System.IO.File.Copy(settingsTargets.First, settingsTargets(i), True)
                        Catch ex As Exception
                        End Try
                    Next

                    ' Patching runs after copying, so each copy starts as the unmodified source
                    ' and is then patched on its own; the source at index 0 is patched too, and a
                    ' failure on one file does not stop the others.
                    For Each settingsFile In settingsTargets
                        Try
                            InitializeSettingsIni(settingsFile)
                        Catch ex As Exception
                        End Try
                    Next
                Catch ex As Exception
                End Try
            End Using
        End Sub

        ''' <summary>
        ''' Finds the first section of the INI file at pFilePath whose name starts with "settings ",
        ''' ensures six entries have fixed values, and writes the file back only if something
        ''' changed.
        ''' </summary>
        Private Shared Sub InitializeSettingsIni(pFilePath As String)
            Dim SettingsIniFile As IniFile = Nothing
            Dim iniEntry As Entry = Nothing
            Dim settingsSection As Section = Nothing
            Dim iniFileChanged As Boolean = False

            SettingsIniFile = New IniFile(pFilePath)
            settingsSection = Nothing

            ' The match ignores case and needs the trailing space, so "Settings 7" matches but a
            ' section named just "Settings" does not; only the first match is patched.
            For Each iniSection In SettingsIniFile.Sections
                If (iniSection.Name.ToLower.StartsWith("settings ")) Then
                    settingsSection = iniSection
                    Exit For
                End If
            Next

            ' With no matching section, nothing is changed and the file is not saved.
            If (settingsSection IsNot Nothing) Then
                '482: OVERRIDE FILE AND LAUNCH SECURITY SETTINGS TO ALLOW EVERYTHING IN SYSYTEM USER CONTEXT FOR MD RUNNER
                '---------------------------------------------------------------------------------------------------------------

                'Introduce or change KeepCustomFormatInXLSX setting
                iniEntry = settingsSection.GetEntry("KeepCustomFormatInXLSX", True)
                ' Each of the six blocks below follows the same pattern: append the entry if it is
                ' absent, or overwrite it when its text is not exactly the target, so " 1" would
                ' also be rewritten to "1".
                If (iniEntry Is Nothing) Then
                    iniEntry = New Entry("KeepCustomFormatInXLSX", "1")
                    settingsSection.Entries.Add(iniEntry)
                    iniFileChanged = True
                Else
                    If (Not iniEntry.Value = "1") Then
                        iniEntry.Value = "1"
                        iniFileChanged = True
                    End If
                End If

                'Introduce or change ExcelExportMixedAsText setting
                iniEntry = settingsSection.GetEntry("ExcelExportMixedAsText", True)
                If (iniEntry Is Nothing) Then
                    iniEntry = New Entry("ExcelExportMixedAsText", "0")
                    settingsSection.Entries.Add(iniEntry)
                    iniFileChanged = True
                Else
                    If (Not iniEntry.Value = "0") Then
                        iniEntry.Value = "0"
                        iniFileChanged = True
                    End If
                End If

                'Introduce or change OverrideModuleSecurity setting
                iniEntry = settingsSection.GetEntry("OverrideModuleSecurity", True)
                If (iniEntry Is Nothing) Then
                    iniEntry = New Entry("OverrideModuleSecurity", "1")
                    settingsSection.Entries.Add(iniEntry)
                    iniFileChanged = True
                Else
                    If (Not iniEntry.Value = "1") Then
                        iniEntry.Value = "1"
                        iniFileChanged = True
                    End If
                End If

                'Introduce or change OverrideLaunchSecurity setting
                iniEntry = settingsSection.GetEntry("OverrideLaunchSecurity", True)
                If (iniEntry Is Nothing) Then
                    iniEntry = New Entry("OverrideLaunchSecurity", "1")
                    settingsSection.Entries.Add(iniEntry)
                    iniFileChanged = True
                Else
                    If (Not iniEntry.Value = "1") Then
                        iniEntry.Value = "1"
                        iniFileChanged = True
                    End If
                End If

                'Introduce or change OverrideScriptSecurity setting
                iniEntry = settingsSection.GetEntry("OverrideScriptSecurity", True)
                If (iniEntry Is Nothing) Then
                    iniEntry = New Entry("OverrideScriptSecurity", "1")
                    settingsSection.Entries.Add(iniEntry)
                    iniFileChanged = True
                Else
                    If (Not iniEntry.Value = "1") Then
                        iniEntry.Value = "1"
                        iniFileChanged = True
                    End If
                End If

                'Introduce or change OverrideFileSecurity setting
                iniEntry = settingsSection.GetEntry("OverrideFileSecurity", True)
                If (iniEntry Is Nothing) Then
                    iniEntry = New Entry("OverrideFileSecurity", "1")
                    settingsSection.Entries.Add(iniEntry)
                    iniFileChanged = True
                Else
                    If (Not iniEntry.Value = "1") Then
                        iniEntry.Value = "1"
                        iniFileChanged = True
                    End If
                End If

                ' Saving only on change leaves a file that already holds all six values unwritten;
                ' SaveAs goes back to the same path it was read from.
                If (iniFileChanged = True) Then
                    SettingsIniFile.SaveAs(pFilePath)
                End If
            End If
        End Sub
    End Class
End Namespace
