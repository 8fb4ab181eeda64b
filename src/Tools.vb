' Builds two provisioning artefacts for the autoprovisioning service from profile and request
' data. BuildPartnerProvisioningURL looks up a scheme's profile, packs fixed identity values and
' the profile's brand ID into a key=value list, encrypts it with the profile's parameter salt and
' appends it as the str query value of a sandbox page URL. BuildConfigurationXML copies request
' fields into parameter lists by reflection and adds fixed autoconfig and polling settings. It
' then serializes and encrypts the license, licensing, autoconfig and polling sections, and wraps
' that ciphertext with the readable SIP account section in a second XML document. The two methods
' share no state and can be called in any order.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Web
Imports System.Collections.Generic
Imports System.Text
Imports System.Xml

Public Class Tools

    ''' <summary>
    ''' Returns a URL that ends with the encrypted str value followed by the plain schemeguid,
    ''' unless no profile exists for the scheme, in which case it carries only a marker query naming
    ''' the GUID.
    ''' </summary>
    Public Shared Function BuildPartnerProvisioningURL(schemeGUID As String) As String
        'Generate partner params

        Dim arr As ArrayList
        Dim brand As Integer
        Dim url As StringBuilder
        Dim salt As String
        Dim phoneid As String
        Dim prevphoneid As String
        Dim username As String
        Dim profile As AutoprovLibs.v2.Structures.AutoprovProfile

        'v1.0.0.4
        url = New StringBuilder()
        url.Append("http://localhost/Autoprov2016/Webservice/sandbox/tests/partner_welbevio_provioning.aspx")
        profile = HelpersAutoprov.Profiles.GetProfile(schemeGUID)

        'v1.0.0.5
        If profile Is Nothing OrElse String.IsNullOrEmpty(profile.Scheme.GUID) Then
            ' A missing profile and one whose scheme GUID is empty both add the marker, but only a
            ' missing profile stops here; with an empty GUID the method goes on and the str and
            ' schemeguid parts are appended after the marker.
            url.Append("?no_profile_found_for_scheme_guid__" & schemeGUID)
            If profile Is Nothing Then
                Return url.ToString()
            End If
        End If


        ' Identity values are fixed rather than taken from the profile; prevphoneid stays empty,
        ' so its entry becomes "prevphoneid=" with no value.
        phoneid = "121ca157-2924-40Dc-a8b5-935b1f23ccd8-a6551cf59dd28e62c31991329f831dc700000000000000000000000000000000"
        prevphoneid = ""
        username = "ALPHA"
        ' Brand and salt come from profile parameters matched by exact name; CInt needs the brand
        ' value to be numeric text, and the salt is the key for the encryption below.
        brand = CInt(profile.AprParams.Find(Function(x) x.Name = "\Brand\BrandID").Value)
        salt = profile.AprParams.Find(Function(x) x.Name = "\WebApp\ParamSalt").Value
        arr = New ArrayList

        ' Entries are key=value text; licensekey is always sent empty and brandid is concatenated
        ' from the integer, e.g. brand 12 gives "brandid=12".
        With arr
            .Add("lang=1031") 'Deutch, Germany
            .Add("licensekey=")
            .Add("phoneid=" & phoneid)
            .Add("prevphoneid=" & prevphoneid)
            .Add("username=" & username)
            .Add("brandid=" & brand)
            .Add("schemeguid=" & schemeGUID)
        End With


        ' The entries are joined into one string with ";" as separator and encrypted with the
        ' salt, so the scheme GUID travels both inside the ciphertext and, from the next step, in
        ' clear text.
        url.AppendFormat("?str={0}", AutoprovLibs.v2017.Cloud.AESCrypto.Encryption.String2String(HelpersObnorelPublic.Common.ArrayToString(arr, ";"), salt))

        'Add scheme guid and return the URL
        url.AppendFormat("&schemeguid={0}", schemeGUID)
        Return url.ToString()

    End Function

    ''' <summary>
    ''' Builds the provisioning XML for one request: the SIP account section stays readable, while
    ''' the license, licensing, autoconfig and polling settings are present only as one encrypted
    ''' string inside it.
    ''' </summary>
    Public Shared Function BuildConfigurationXML(ByVal incomingData As HandlerRequest) As XmlDocument

        ' Holds the decrypted copy of the encrypted section; it is not part of the returned
        ' document.
        Dim _strXMLDecoded As String

        Dim _encryptedProvisioningData As ProvisioningXMLBuilder.EncryptedProvisioningData
        Dim __c_Autoconfig As ProvisioningXMLBuilder.EncryptedProvisioningData.c_Autoconfig
        Dim __c_License As ProvisioningXMLBuilder.EncryptedProvisioningData.c_License
        Dim __c_Licensing As ProvisioningXMLBuilder.EncryptedProvisioningData.c_Licensing
        Dim __c_Polling As ProvisioningXMLBuilder.EncryptedProvisioningData.c_Polling
        Dim oLicenseParamsList As List(Of ProvisioningXMLBuilder.Param)
        Dim oLicensingWebLicParamsList As List(Of ProvisioningXMLBuilder.Param)
        Dim oLicensingLicParamsList As List(Of ProvisioningXMLBuilder.Param)
        Dim oAutoConfigList As List(Of ProvisioningXMLBuilder.Param)
        Dim oPollParamsList As List(Of ProvisioningXMLBuilder.Param)
        Dim xmlRoot As ProvisioningXMLBuilder.RootProvisioning
        Dim sipAccountsList As New List(Of ProvisioningXMLBuilder.RootProvisioning.c_Provisioning.c_SipAccount)
        Dim sipAccountParams As New List(Of ProvisioningXMLBuilder.Param)

        Dim _strEncryptedProvisioningData As String
        Dim _byteEncryptedProvisioningData As Byte()
        Dim _xmlEncryptedProvisioningData As XmlDocument
        Dim xmlDoc As XmlDocument

        'The ORDER is important here, because this fields will be checked for changes
        'I think this paramters are important for the service!
        For Each [property] As Reflection.PropertyInfo In GetType(HandlerRequest.c_SipAccount).GetProperties
            ' Every public property of the SIP account type except UniqueIDOfAccount becomes a
            ' Param named after the property, holding its value from incomingData.SipAccount; the
            ' excluded ID is set on the account element itself instead.
            If [property].Name <> "UniqueIDOfAccount" Then
                sipAccountParams.Add(New ProvisioningXMLBuilder.Param With {.Name = [property].Name, .Value = [property].GetValue(incomingData.SipAccount)})
            End If
        Next

        'And this the following class...
        sipAccountsList.Add( _
            New ProvisioningXMLBuilder.RootProvisioning.c_Provisioning.c_SipAccount With {.Table = "tblSettingsSIPAccountsValues", .prefix = "attr_SIPAcc", .UniqueIDOfAccount = incomingData.SipAccount.UniqueIDOfAccount, .Params = sipAccountParams} _
        )

        'License
        oLicenseParamsList = New List(Of ProvisioningXMLBuilder.Param)
        ' Unlike the SIP loop, no property is skipped here, so every license property appears as a
        ' Param, none of them with a SetValue.
        For Each prop As Reflection.PropertyInfo In GetType(HandlerRequest.c_License).GetProperties
            oLicenseParamsList.Add(New ProvisioningXMLBuilder.Param With {.Name = prop.Name, .Value = prop.GetValue(incomingData.License)})
        Next

        __c_License = New ProvisioningXMLBuilder.EncryptedProvisioningData.c_License With {
            .Params = oLicenseParamsList
        }

        'Licensing
        oLicensingWebLicParamsList = New List(Of ProvisioningXMLBuilder.Param)
        ' Each licensing URL gives one Param, keeping list order; SetValue is 1 when the incoming
        ' URL's SetValue is true and 0 otherwise, and an empty URL list just gives an empty
        ' section.
        For Each o As HandlerRequest.c_Licensing.URL In incomingData.Licensing.WebLicURLs
            oLicensingWebLicParamsList.Add(New ProvisioningXMLBuilder.Param With {.Name = "WebLicURL", .SetValue = IIf(o.SetValue, 1, 0), .Value = o.URL})
        Next

        oLicensingLicParamsList = New List(Of ProvisioningXMLBuilder.Param)
        For Each o As HandlerRequest.c_Licensing.URL In incomingData.Licensing.LicURLs
            oLicensingLicParamsList.Add(New ProvisioningXMLBuilder.Param With {.Name = "LicURL", .SetValue = IIf(o.SetValue, 1, 0), .Value = o.URL})
        Next

        __c_Licensing = New ProvisioningXMLBuilder.EncryptedProvisioningData.c_Licensing With {
          .WebLicURLs = New ProvisioningXMLBuilder.EncryptedProvisioningData.c_Licensing.c_WebLicURLs With {
              .Params = oLicensingWebLicParamsList
          },
          .LicURLs = New ProvisioningXMLBuilder.EncryptedProvisioningData.c_Licensing.c_LicURLs With {
              .Params = oLicensingLicParamsList
          }
        }

        'Autoconfig
        oAutoConfigList = New List(Of ProvisioningXMLBuilder.Param)

        ' Autoconfig values are fixed and ignore the request; every entry has SetValue "1", and
        ' AutoConfigURL is added twice with different hosts, so both entries reach the XML in this
        ' order.
        oAutoConfigList.Add(New ProvisioningXMLBuilder.Param With {.SetValue = "1", .Name = "AutoConfigEnabled", .Value = "1"})
        oAutoConfigList.Add(New ProvisioningXMLBuilder.Param With {.SetValue = "1", .Name = "AutoConfigResyncTimerSeconds", .Value = "600"})
        oAutoConfigList.Add(New ProvisioningXMLBuilder.Param With {.SetValue = "1", .Name = "AutoConfigResyncCommandAllowed", .Value = "1"})
        oAutoConfigList.Add(New ProvisioningXMLBuilder.Param With {.SetValue = "1", .Name = "AutoConfigURL", .Value = "https://val.cfg-alpha.example/NinjaAutoprov/xwcg.aspx"})
        oAutoConfigList.Add(New ProvisioningXMLBuilder.Param With {.SetValue = "1", .Name = "AutoConfigURL", .Value = "https://val.cfg-bravo.example/NinjaAutoprov/xwcg.aspx"})
        'c_Autoconfig
        __c_Autoconfig = New ProvisioningXMLBuilder.EncryptedProvisioningData.c_Autoconfig With {
            .Params = oAutoConfigList
        }

        'Polling
        oPollParamsList = New List(Of ProvisioningXMLBuilder.Param)

        ' Polling values are also fixed, with PollKeepAliveTimerSeconds at 300, empty last action
        ' and message IDs, and three AutoConfigPollURL entries kept in order.
        oPollParamsList.Add(New ProvisioningXMLBuilder.Param With {.SetValue = "1", .Name = "PollKeepAliveActivated", .Value = "1"})
        oPollParamsList.Add(New ProvisioningXMLBuilder.Param With {.SetValue = "1", .Name = "PollKeepAliveTimerSeconds", .Value = "300"})
        oPollParamsList.Add(New ProvisioningXMLBuilder.Param With {.SetValue = "1", .Name = "PollIgnoreOfflineResponse", .Value = "1"})
        oPollParamsList.Add(New ProvisioningXMLBuilder.Param With {.SetValue = "1", .Name = "PollLastActionID", .Value = ""})
        oPollParamsList.Add(New ProvisioningXMLBuilder.Param With {.SetValue = "1", .Name = "PollLastMessageID", .Value = ""})
        oPollParamsList.Add(New ProvisioningXMLBuilder.Param With {.SetValue = "1", .Name = "PollMaxErrorCount", .Value = "99999"})
        oPollParamsList.Add(New ProvisioningXMLBuilder.Param With {.SetValue = "1", .Name = "AutoConfigPollURL", .Value = "https://val.cfg-alpha.example/NinjaAutoprov/poll.aspx"})
        oPollParamsList.Add(New ProvisioningXMLBuilder.Param With {.SetValue = "1", .Name = "AutoConfigPollURL", .Value = "https://val.cfg-charlie.example/NinjaAutoprov/poll.aspx"})
        oPollParamsList.Add(New ProvisioningXMLBuilder.Param With {.SetValue = "1", .Name = "AutoConfigPollURL", .Value = "https://val.cfg-delta.example/NinjaAutoprov/poll.aspx"})
        'c_Polling
        __c_Polling = New ProvisioningXMLBuilder.EncryptedProvisioningData.c_Polling With {
            .Params = oPollParamsList
        }

        'Klasse EncryptedProvisioningData
        _encryptedProvisioningData = New ProvisioningXMLBuilder.EncryptedProvisioningData With {
           .License = __c_License,
           .Licensing = __c_Licensing,
           .Autoconfig = __c_Autoconfig,
           .Polling = __c_Polling
        }

        'Konvertierung, um anschliessend die Verschluesselung des XML-Strings bewerkstelligen zu koennen
        _xmlEncryptedProvisioningData = HelpersObnorelPublic.Data.GenericToXML(Of ProvisioningXMLBuilder.EncryptedProvisioningData)(_encryptedProvisioningData, "root")
        ' The assembled sections are serialized under a "root" element, turned into bytes and
        ' encrypted with the internal SDK key; the resulting string is the only form in which
        ' these four sections leave this method.
        _byteEncryptedProvisioningData = HelpersObnorelPublic.XML.Converts.XmlDocToBytes(_xmlEncryptedProvisioningData)
        _strEncryptedProvisioningData = AutoprovLibs.v2017.Cloud.AESCrypto.Encryption.Bytes2String(_byteEncryptedProvisioningData, AutoprovLibs.v2017.Cloud.AES_Encryption_SDK_INTERN_KEY)

        'Kontrolle
        _strXMLDecoded = AutoprovLibs.v2017.Cloud.AESCrypto.Decryption.String2String(_strEncryptedProvisioningData, AutoprovLibs.v2017.Cloud.AES_Encryption_SDK_INTERN_KEY)


        'Schreibe in 'SipAccounts'
        xmlRoot = New ProvisioningXMLBuilder.RootProvisioning With {
            .Provisioning = New ProvisioningXMLBuilder.RootProvisioning.c_Provisioning With {
                 .SipSccounts = sipAccountsList,
                 .EncryptedProvisioningData = _strEncryptedProvisioningData
            }
        }

        ' The outer document, also rooted at "root", holds the SIP account list in clear text and
        ' the ciphertext as EncryptedProvisioningData.
        xmlDoc = HelpersObnorelPublic.Data.GenericToXML(Of ProvisioningXMLBuilder.RootProvisioning)(xmlRoot, "root")
        Return xmlDoc

    End Function

End Class
