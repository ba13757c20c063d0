' Maps the "CloudProvisioningConfig" section of the application configuration onto typed classes.
' The section holds a LicenseCheck element, which holds a Poll element, whose five child elements
' each carry one Enabled flag. The shared class loads the section once, and GetPoll walks from the
' section to LicenseCheck to Poll, so callers read flags such as
' GetPoll().ForceDemo_PhoneBanned.Enabled.
Imports System.Configuration

Public Class CloudProvisioningConfig
    Public Shared _Config As CloudProvisioningConfigSection
    ''' <summary>
    ''' Runs once, before the first use of any shared member, so every later call reads the same
    ''' section object.
    ''' </summary>
    Shared Sub New()
        ' TryCast leaves _Config as Nothing when the section is absent or is declared with another
        ' type.
        _Config = TryCast(ConfigurationManager.GetSection("CloudProvisioningConfig"), CloudProvisioningConfigSection)
    End Sub


#Region "License Check Config"
    Public Shared Function GetPoll() As Config_Poll
        Dim va As Config_Poll = _Config.LicenseCheck.Poll
        Return va
    End Function
#End Region


End Class


Public Class CloudProvisioningConfigSection
    Inherits ConfigurationSection

    <ConfigurationProperty("LicenseCheck")>
    Public ReadOnly Property LicenseCheck As Config_LicenseCheck
        Get
            ' The base indexer looks the value up by the name given in the ConfigurationProperty
            ' attribute, so both strings must stay the same.
            Return Me("LicenseCheck")
        End Get
    End Property

End Class

#Region "LicenseCheck Element Definitions"
Public Class Config_LicenseCheck
    Inherits ConfigurationElement

    <ConfigurationProperty("Poll")>
    Public ReadOnly Property Poll As Config_Poll
        Get
            Return Me("Poll")
        End Get
    End Property
End Class

Public Class Config_Poll
    Inherits ConfigurationElement

    <ConfigurationProperty("EnableForceDemo")>
    Public ReadOnly Property EnableForceDemo As Config_Enabled
        Get
            Return Me("EnableForceDemo")
        End Get
    End Property
    <ConfigurationProperty("ForceDemo_LicenseDeactivated")>
    Public ReadOnly Property ForceDemo_LicenseDeactivated As Config_Enabled
        Get
            Return Me("ForceDemo_LicenseDeactivated")
        End Get
    End Property
    <ConfigurationProperty("ForceDemo_LicenseExpired")>
    Public ReadOnly Property ForceDemo_LicenseExpired As Config_Enabled
        Get
            Return Me("ForceDemo_LicenseExpired")
        End Get
    End Property
    <ConfigurationProperty("ForceDemo_PhoneUnregistered")>
    Public ReadOnly Property ForceDemo_PhoneUnregistered As Config_Enabled
        Get
            Return Me("ForceDemo_PhoneUnregistered")
        End Get
    End Property
    <ConfigurationProperty("ForceDemo_PhoneBanned")>
    Public ReadOnly Property ForceDemo_PhoneBanned As Config_Enabled
        Get
            Return Me("ForceDemo_PhoneBanned")
        End Get
    End Property
End Class


Public Class Config_Enabled
    Inherits ConfigurationElement
    <ConfigurationProperty("Enabled")>
    Public ReadOnly Property Enabled As Boolean
        Get
            ' The indexer returns Object, which is converted to Boolean on return.
            Return Me("Enabled")
        End Get
    End Property

End Class
#End Region
