' Describes the shape of a request as plain nested property classes with no behaviour: SIP account
' settings, license state and licensing URL lists. Every value in the account and license parts is
' a string, including ones that look like ports, flags, counts or day values, so any parsing or
' range checks belong to the code that reads them.
Imports HelpersAutoprov

Public Class HandlerRequest
    ''' <summary>
    ''' The three sections are not created by the class itself, so each stays Nothing until
    ''' assigned.
    ''' </summary>
    Public Property SipAccount As c_SipAccount
    Public Property License As c_License
    Public Property Licensing As c_Licensing

    Public Class c_SipAccount
        Public Property UniqueIDOfAccount As String
        Public Property Registrar As String
        Public Property Realm As String
        Public Property UserName As String
        Public Property Password As String
        Public Property AuthUSer As String
        Public Property INTEGERUsername As String
        Public Property INTEGERPassword As String
        Public Property INTEGERArchivURL As String
        Public Property DisableVideo As String
        Public Property SocketType As String
        Public Property SIPPort As String
        Public Property RegisterExpires As String
        Public Property DNSServer As String
        Public Property Anonymous As String
        Public Property DTMFInbandOutband As String
        Public Property UseExternalIP As String
    End Class

    Public Class c_License
        Public Property SchemeGUID As String
        Public Property LanguageID As String
        Public Property SymmetricEncryptionCapabilities As String
        Public Property AsymmetricEncryptionCapabilities As String
        Public Property LastSuccessfulLicCheck As String
        Public Property LastTryToCheckLic As String
        Public Property NumOfDaysSinceLastSuccessfulLicCheck As String
        Public Property PartnerID As String
        Public Property BrandID As String
        Public Property SDKLicensedFunctionality As String

        Public Property CustomerNumber As String
        Public Property LicenseKey As String

        Public Property IsCurrentlyInTrialMode As String
        Public Property IsLicenseKeyActive As String
        Public Property HasThisInstallationBeenActivated As String
        Public Property CachedValueTotalNumOfLicensesAllowed As String
        Public Property CachedValueAvailableNumOfLicenses As String
        Public Property TrialExpiryDays As String
        Public Property WaitingPeriodDaysSinceLastSuccessfulLicCheck As String

    End Class

    Public Class c_Licensing
        ''' <summary>
        ''' Both URL lists are created inline, so a new c_Licensing never has Nothing lists and
        ''' callers can add items straight away.
        ''' </summary>
        Public Property WebLicURLs As List(Of URL) = New List(Of URL)
        Public Property LicURLs As List(Of URL) = New List(Of URL)

        ''' <summary>
        ''' Pairs a URL string with a Boolean flag; SetValue is the only non-string value among
        ''' these classes.
        ''' </summary>
        Public Class URL
            Public Property URL As String
            Public Property SetValue As Boolean
        End Class

    End Class

End Class
