''' <summary>
''' Holds backup settings as interop properties that are not scoped to a workspace. A new instance
''' starts inactive, with a daily frequency, an empty destination path and five backups kept.
''' </summary>
Public Class BackupConfigurationStructure
    Inherits RootEntityStructure

    <InteropStructureProperty(isWorkspaceScoped:=False)> Property IsActive As Boolean
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property Frequency As BackupConfigurationFrequency
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property DestinationDirectoryPath As String
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property NumberOfBackupsToKeep As Int16

    Public Sub New()

        Me.IsActive = False
        Me.Frequency = BackupConfigurationFrequency.Daily
        Me.DestinationDirectoryPath = String.Empty
        Me.NumberOfBackupsToKeep = 5

    End Sub

#Region "Subs, Classes"

    ''' <summary>
    ''' Backed by Byte, so each frequency is stored as its listed value, 0 through 2.
    ''' </summary>
    Public Enum BackupConfigurationFrequency As Byte
        Daily = 0
        Weekly = 1
        Monthly = 2
    End Enum

#End Region

End Class
