''' <summary>
''' The shapes of the provisioning XML: the plain root with its SIP accounts, and the data that is
''' encrypted into it.
''' </summary>
Public Class ProvisioningXMLBuilder

    ''' <summary>
    ''' One named entry in a Params list; SetValue is text, and the configuration test reads it as
    ''' "1" or "0" for licensing URLs.
    ''' </summary>
    Public Class Param
        Public Property Name As String
        Public Property Value As String
        Public Property SetValue As String
    End Class

    ''' <summary>
    ''' Built, serialized under a root element named root, then AES-encrypted into the
    ''' EncryptedProvisioningData string. The configuration test opens it with the SDK intern key
    ''' and finds License, Licensing, Autoconfig and Polling there.
    ''' </summary>
    Public Class EncryptedProvisioningData
        Public Property License As c_License
        Public Property Licensing As c_Licensing
        Public Property Autoconfig As c_Autoconfig
        Public Property Polling As c_Polling

        Public Class c_License
            Public Property Params As List(Of Param)
        End Class

        Public Class c_Licensing
            Public Property WebLicURLs As c_WebLicURLs
            Public Property LicURLs As c_LicURLs

            Public Class c_WebLicURLs
                Public Property Params As List(Of Param)
            End Class

            Public Class c_LicURLs
                Public Property Params As List(Of Param)
            End Class
        End Class

        Public Class c_Autoconfig
            Public Property Params As List(Of Param)
        End Class

        Public Class c_Polling
            Public Property Params As List(Of Param)
        End Class
    End Class

    ''' <summary>
    ''' The plain part of the answer, serialized under root. Element names follow the property and
    ''' nested class names, so each account sits at /root/Provisioning/SipSccounts/c_SipAccount.
    ''' </summary>
    Public Class RootProvisioning
        Public Property Provisioning As c_Provisioning

        Public Class c_Provisioning
            Public Property SipSccounts As List(Of c_SipAccount)
            Public Property EncryptedProvisioningData As String

            ''' <summary>
            ''' UniqueIDOfAccount is its own element. The account's other fields, such as UserName
            ''' and Registrar, go into Params as name/value entries.
            ''' </summary>
            Public Class c_SipAccount
                Public Property Table As String
                Public Property prefix As String
                Public Property UniqueIDOfAccount As String
                Public Property Params As List(Of Param)
            End Class
        End Class
    End Class

End Class
