''' <summary>
''' What a run of the setup does. Update is the splash page's name for Upgrade.
''' </summary>
Friend Enum InstallMode
    Install = 0
    Upgrade = 1
    Uninstall = 2
    Update = Upgrade
End Enum
