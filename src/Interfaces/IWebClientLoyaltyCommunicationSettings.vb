Namespace Interfaces
    ''' <summary>
    ''' Whether the web client talks to the loyalty system at all.
    ''' </summary>
    Public Interface IWebClientLoyaltyCommunicationSettings
        ReadOnly Property IsLoyaltyIntegrationEnabled As Boolean
    End Interface

    ''' <summary>
    ''' Reads LoyaltyIntegrationEnabled ("Y"/"N") from the GENERAL section of the settings file.
    ''' </summary>
    Public Class WebClientLoyaltyCommunicationSettings
        Implements IWebClientLoyaltyCommunicationSettings

        Public ReadOnly Property IsLoyaltyIntegrationEnabled As Boolean Implements IWebClientLoyaltyCommunicationSettings.IsLoyaltyIntegrationEnabled
            Get
                Return Utility.GetSetting("LoyaltyIntegrationEnabled", Utility.IniSections.GENERAL, "N") = "Y"
            End Get
        End Property
    End Class
End Namespace
