' Stand-in for J2BasePI, the host program's plug-in contract, which no registry serves.

Namespace J2BasePI

    Public Interface iJ2BasePI
        ReadOnly Property SortOrder As Byte
        ReadOnly Property Enabled As Boolean
        ReadOnly Property AboutAuthor As String
        ReadOnly Property AboutCopyright As String
        ReadOnly Property AboutDescription As String
        ReadOnly Property AboutFullName As String
        ReadOnly Property AboutDate As Date
        ReadOnly Property AboutVersion As Version
        ReadOnly Property DLLFile As String
        ReadOnly Property ContextMenuStrip As Windows.Forms.ContextMenuStrip
        ReadOnly Property ToolTipText As String
        ReadOnly Property UID As Guid
        ReadOnly Property Logo As Drawing.Image
        ReadOnly Property Name As String
        Sub EditSettings()
        Sub PluginInitialized()
        ''' <summary>Raised with the settings object; the host shows it and clears Cancel to keep the edits.</summary>
        Event PropertyGridSettings As ComponentModel.CancelEventHandler
        ''' <summary>Raised to read (GetSetting) or store (SetSetting) a setting through the host.</summary>
        Event SettingsAction As PluginSettingsEventHandler
    End Interface

    Public Interface iJ2BaseSettingsPI
        Inherits iJ2BasePI
        Property enuSettingsType As App_Library.enumPluginSettingsType
        Property GetSuffixName As String
    End Interface

    Public Delegate Sub PluginSettingsEventHandler(sender As iJ2BasePI, e As PluginSettingsEventArgs)

    Public Class PluginSettingsEventArgs
        Inherits EventArgs

        Public Enum enumSettingAction
            GetSetting
            SetSetting
        End Enum

        Public Property SettingAction As enumSettingAction
        Public Property Plugin As iJ2BasePI
        Public Property SettingName As String
        ''' <summary>The host answers a GetSetting here; a SetSetting carries the value to store.</summary>
        Public Property SettingValue As String
    End Class

    Namespace App_Library
        Public Enum enumPluginSettingsType
            standalone
        End Enum
    End Namespace

End Namespace
