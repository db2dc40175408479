' Brings the repository file at RuntimeContext.RepositoryPath up to version 3006009100, one
' version step at a time. Upgrade first copies the file into a Backups folder. It then loops: it
' reads the stored version through the passed repository, picks the first step whose target number
' is above it, and lets that step's Upgrade open its own AbstractRepository, set the new number
' and commit. When no step applies, the loop ends and the repository is optimized. The two step
' classes in this file work under an exclusive write context and one transaction, rolling back and
' rethrowing on failure, and Upgrade then logs and rethrows in turn.
Imports System.IO
Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Logging
Imports QuabeTor.Server.Runtime

Namespace Persistency.Upgrading

    ''' <summary>
    ''' Drives the step-by-step upgrade. Its only state is its logger, so Upgrade is called on the
    ''' class without an instance.
    ''' </summary>
    Class RepositoryUpgrader

        ''' <summary>
        ''' Logger shared by every call of Upgrade, created once with the source name passed to
        ''' RawLogWriter.
        ''' </summary>
        Private Shared ReadOnly Property LogWriter As RawLogWriter = New RawLogWriter("RepositoryUpgrader")

        ''' <summary>
        ''' Upgrades the file in place and returns nothing. pRepository must read the same store
        ''' that RuntimeContext.RepositoryPath names, because the steps write through their own
        ''' AbstractRepository on that path while the loop reads the version back through
        ''' pRepository. If the two differ, the version read never rises and the loop never ends.
        ''' </summary>
        Friend Shared Sub Upgrade(pRepository As Repository)

            ' Placeholder only; the loop overwrites it before any comparison.
            Dim version As Int64 = Int64.MinValue

            'Backup
            Directory.CreateDirectory(RuntimeContext.DataDirectoryPath & "\Backups")
            ' The backup is taken before any step runs and outside the Try, so a failing copy
            ' stops the upgrade without being logged here. CreateDirectory does nothing if the
            ' folder already exists. The file name carries the starting version in invariant
            ' culture, e.g. Backups\Repository_3005003100.db. Overwrite is allowed, so a rerun
            ' from the same version replaces the earlier copy, and a backup is made even when the
            ' version is already current.
            File.Copy(RuntimeContext.RepositoryPath, RuntimeContext.DataDirectoryPath & "\Backups\Repository_" & pRepository.GetVersionNumber().ToString(Globalization.CultureInfo.InvariantCulture) & ".db", True)

            ' Only the loop and the optimize step are covered by this handler.
            Try
                'Version 3
                Do
                    ' Re-read on every pass so that each branch test sees the number the previous
                    ' step committed.
                    version = pRepository.GetVersionNumber()

                    ' Branches are ordered by rising target and each tests "below target", so the
                    ' first true branch is the next step. Example: a stored 3005003100 fails
                    ' "below 3005003100" and passes "below 3005004100", so
                    ' Version3005004100Upgrader runs. The next pass reads 3005004100 and picks
                    ' Version3005005100Upgrader, and so on up to 3006009100. Every step must leave
                    ' the stored number at or above its own target, or the same branch is chosen
                    ' again on every pass.
                    If version < 3000001100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3000001100'.")
                        ' Any number below 3000001100, negative ones included, starts the chain
                        ' here.
                        Version3000001100Upgrader.Upgrade()
                    ElseIf version < 3000002100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3000002100'.")
                        ' Version3000002100Upgrader, defined below, only stamps the new number, so
                        ' the next pass moves on to the 3000003100 branch.
                        Version3000002100Upgrader.Upgrade()
                    ElseIf version < 3000003100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3000003100'.")
                        Version3000003100Upgrader.Upgrade()
                    ElseIf version < 3000004100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3000004100'.")
                        Version3000004100Upgrader.Upgrade()
                    ElseIf version < 3000005100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3000005100'.")
                        Version3000005100Upgrader.Upgrade()
                    ElseIf version < 3001000100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3001000100'.")
                        Version3001000100Upgrader.Upgrade()
                    ElseIf version < 3001001100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3001001100'.")
                        Version3001001100Upgrader.Upgrade()
                    ElseIf version < 3002000100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3002000100'.")
                        Version3002000100Upgrader.Upgrade()
                    ElseIf version < 3002001100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3002001100'.")
                        Version3002001100Upgrader.Upgrade()
                    ElseIf version < 3003000100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3003000100'.")
                        Version3003000100Upgrader.Upgrade()
                    ElseIf version < 3003001100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3003001100'.")
                        Version3003001100Upgrader.Upgrade()
                    ElseIf version < 3004000100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3004000100'.")
                        Version3004000100Upgrader.Upgrade()
                    ElseIf version < 3004001100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3004001100'.")
                        Version3004001100Upgrader.Upgrade()
                    ElseIf version < 3004002100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3004002100'.")
                        Version3004002100Upgrader.Upgrade()
                    ElseIf version < 3004003100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3004003100'.")
                        Version3004003100Upgrader.Upgrade()
                    ElseIf version < 3004004100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3004004100'.")
                        Version3004004100Upgrader.Upgrade()
                    ElseIf version < 3004005100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3004005100'.")
                        Version3004005100Upgrader.Upgrade()
                    ElseIf version < 3004006100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3004006100'.")
                        Version3004006100Upgrader.Upgrade()
                    ElseIf version < 3004007100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3004007100'.")
                        Version3004007100Upgrader.Upgrade()
                    ElseIf version < 3005000100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3005000100'.")
                        Version3005000100Upgrader.Upgrade()
                    ElseIf version < 3005001100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3005001100'.")
                        Version3005001100Upgrader.Upgrade()
                    ElseIf version < 3005002100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3005002100'.")
                        Version3005002100Upgrader.Upgrade()
                    ElseIf version < 3005003100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3005003100'.")
                        Version3005003100Upgrader.Upgrade()
                    ElseIf version < 3005004100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3005004100'.")
                        Version3005004100Upgrader.Upgrade()
                    ElseIf version < 3005005100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3005005100'.")
                        Version3005005100Upgrader.Upgrade()
                    ElseIf version < 3005006100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3005006100'.")
                        Version3005006100Upgrader.Upgrade()
                    ElseIf version < 3005007100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3005007100'.")
                        Version3005007100Upgrader.Upgrade()
                    ElseIf version < 3005008100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3005008100'.")
                        Version3005008100Upgrader.Upgrade()
                    ElseIf version < 3005009100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3005009100'.")
                        Version3005009100Upgrader.Upgrade()
                    ElseIf version < 3005010100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3005010100'.")
                        Version3005010100Upgrader.Upgrade()
                    ElseIf version < 3005011100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3005011100'.")
                        Version3005011100Upgrader.Upgrade()
                    ElseIf version < 3005012100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3005012100'.")
                        Version3005012100Upgrader.Upgrade()
                    ElseIf version < 3005013100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3005013100'.")
                        Version3005013100Upgrader.Upgrade()
                    ElseIf version < 3005014100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3005014100'.")
                        Version3005014100Upgrader.Upgrade()
                    ElseIf version < 3005015100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3005015100'.")
                        Version3005015100Upgrader.Upgrade()
                    ElseIf version < 3005016100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3005016100'.")
                        Version3005016100Upgrader.Upgrade()
                    ElseIf version < 3005017100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3005017100'.")
                        Version3005017100Upgrader.Upgrade()
                    ElseIf version < 3005018100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3005018100'.")
                        Version3005018100Upgrader.Upgrade()
                    ElseIf version < 3005019100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3005019100'.")
                        Version3005019100Upgrader.Upgrade()
                    ElseIf version < 3005020100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3005020100'.")
                        Version3005020100Upgrader.Upgrade()
                    ElseIf version < 3005021100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3005021100'.")
                        Version3005021100Upgrader.Upgrade()
                    ElseIf version < 3006000100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3006000100'.")
                        Version3006000100Upgrader.Upgrade()
                    ElseIf version < 3006001100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3006001100'.")
                        Version3006001100Upgrader.Upgrade()
                    ElseIf version < 3006002100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3006002100'.")
                        Version3006002100Upgrader.Upgrade()
                    ElseIf version < 3006003100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3006003100'.")
                        Version3006003100Upgrader.Upgrade()
                    ElseIf version < 3006004100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3006004100'.")
                        Version3006004100Upgrader.Upgrade()
                    ElseIf version < 3006005100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3006005100'.")
                        Version3006005100Upgrader.Upgrade()
                    ElseIf version < 3006007100 Then
                        ' Reached by any stored number from 3006005100 up to 3006007099, because
                        ' the branch before it stops at 3006005100. This step also runs an SQL
                        ' script.
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3006007100'.")
                        Version3006007100Upgrader.Upgrade()
                    ElseIf version < 3006008100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3006008100'.")
                        Version3006008100Upgrader.Upgrade()
                    ElseIf version < 3006009100 Then
                        LogWriter.WriteInformation("Upgrading from version '" & version.ToString() & "' to version '3006009100'.")
                        ' Last step; after it commits, the next pass reads 3006009100 and leaves
                        ' the loop.
                        Version3006009100Upgrader.Upgrade()
                    Else
                        ' Leaves the loop for 3006009100 or any higher number, so a store numbered
                        ' beyond these steps is left unchanged apart from the optimize call.
                        Exit Do
                    End If

                Loop

                LogWriter.WriteInformation("Optimizing repository")
                ' Runs on every call once the loop ends, even when no step was needed.
                pRepository.Optimize()
                LogWriter.WriteInformation("Optimizing repository completed")

            Catch ex As Exception
                ' Logs with an empty message, and Throw then rethrows so the caller gets the
                ' original exception and stack. A failure inside a step's transaction body was
                ' already logged as a warning by that step, so it appears twice in the log.
                LogWriter.WriteException(ex, "")
                Throw
            End Try

        End Sub

    End Class

    ''' <summary>
    ''' Step to 3000001100. It makes no change besides the version number, which is enough to move
    ''' the loop to its next branch.
    ''' </summary>
    Class Version3000001100Upgrader
        Inherits VersionSpecificRepositoryUpgrader

        ''' <summary>
        ''' Each call opens a fresh AbstractRepository on RuntimeContext.RepositoryPath rather than
        ''' using the caller's repository.
        ''' </summary>
        Friend Shared Sub Upgrade()

            Dim repository As AbstractRepository = Nothing

            repository = New AbstractRepository(RuntimeContext.RepositoryPath)

            ' End Using is reached both on success and on rethrow, so commit or rollback always
            ' runs while the exclusive write context is still held.
            Using repository.CreateExclusiveWriteContext()
                repository.BeginTransaction()
                Try
                    ' The version write sits inside the transaction, so a failed commit leaves the
                    ' old number and this step is picked again on the next run.
                    repository.SetVersionNumber(3000001100)
                    repository.CommitTransaction()
                Catch ex As Exception
                    ' Rolls back before rethrowing so the stored version keeps its old value. The
                    ' exception then reaches RepositoryUpgrader.Upgrade, which logs it again and
                    ' rethrows.
                    LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
                    repository.RollbackTransaction()
                    Throw
                End Try
            End Using

        End Sub

    End Class

    ''' <summary>
    ''' Step to 3000002100, reached once the stored number is at least 3000001100 and below
    ''' 3000002100. It follows the same pattern as the step above.
    ''' </summary>
    Class Version3000002100Upgrader
        Inherits VersionSpecificRepositoryUpgrader

        Friend Shared Sub Upgrade()

            Dim repository As AbstractRepository = Nothing

            repository = New AbstractRepository(RuntimeContext.RepositoryPath)

            Using repository.CreateExclusiveWriteContext()
                repository.BeginTransaction()
                Try
                    ' Sets exactly the threshold the next branch tests against, which is what lets
                    ' the loop advance.
                    repository.SetVersionNumber(3000002100)
                    repository.CommitTransaction()
                Catch ex As Exception
                    LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
                    repository.RollbackTransaction()
                    Throw
                End Try
            End Using

        End Sub

    End Class

End Namespace
