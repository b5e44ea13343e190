' Enumerations of status values for git repositories, BLT updates, mods and mod update
' information, where each member carries a Description attribute from System.ComponentModel
' holding its display text.
Imports System.ComponentModel

Public Enum GitRepoState
    <Description("Unknown")>
    Unknown = 0
    <Description("Up to date")>
    UpToDate = 1
    <Description("Update available")>
    UpdateAvailable = 2
    <Description("Update check failed")>
    UpdateCheckFailed = 3
    <Description("Checking ...")>
    Checking = 4
    ''' <summary>
    ''' The display text "Local only" differs from the member name NoRemotes.
    ''' </summary>
    <Description("Local only")>
    NoRemotes = 5
    <Description("Dirty")>
    IsDirty = 6
End Enum

Public Enum BLTUpdateState
    ''' <summary>
    ''' Unknown is shown as "Unchecked" here, not "Unknown" as in GitRepoState.
    ''' </summary>
    <Description("Unchecked")>
    Unknown = 0
    <Description("Up to date")>
    UpToDate = 1
    <Description("Update available")>
    UpdateAvailable = 2
    <Description("Update check failed")>
    UpdateCheckFailed = 3
    <Description("Checking ...")>
    Checking = 4
    <Description("Ready to install")>
    ReadyToInstall = 5
    <Description("Need to install")>
    Required = 6
End Enum

Public Enum ModState
    ''' <summary>
    ''' Broken has value 0, so a ModState variable that is never assigned defaults to Broken.
    ''' </summary>
    <Description("Invalid mod.txt")>
    Broken = 0
    <Description("Unmanaged")>
    Unmanaged = 1
    <Description("Partially managed")>
    PartiallyManaged = 2
    <Description("Managed")>
    Managed = 3
    <Description("Update available")>
    UpdateAvailable = 4
    ''' <summary>
    ''' This ReadyToInstall is shown as "Addon available", unlike the same-named member of the other
    ''' enums.
    ''' </summary>
    <Description("Addon available")>
    ReadyToInstall = 5
    <Description("Missing dependencies")>
    MissingDependencies = 6
End Enum

Public Enum ModUpdateInfoState
    <Description("Unmanaged")>
    Unmanaged = 0
    <Description("Git managed")>
    GitManaged = 1
    <Description("BLT managed")>
    BLTManaged = 2
    <Description("Update available")>
    UpdateAvailable = 3
    <Description("Ready to install")>
    ReadyToInstall = 4
End Enum
