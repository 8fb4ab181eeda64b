Imports System.IO
Imports System.Web
Imports System.Xml
Imports Xunit

' The tests share one profile file, one environment variable and HttpContext.Current.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The profiles these tests use, and the request that QueryString reads.</summary>
Module Fixture
    ''' <summary>
    ''' The three scheme GUIDs of the profiles UseProfiles writes: one complete, one whose BrandID
    ''' is "x" rather than a number, and one with no ParamSalt.
    ''' </summary>
    Public Const Full As String = "aaaa-full", NoBrand As String = "bbbb-nobrand", NoSalt As String = "cccc-nosalt"

    Sub UseProfiles()
        Dim file As String = Path.Combine(Path.GetTempPath(), "rule-test-profiles.xml")
        Call <Profiles>
                 <AutoprovProfile><Scheme GUID=<%= Full %> Description="Full profile"/><AprParams>
                     <AprParam Name="\Brand\BrandID" Value="7"/><AprParam Name="\WebApp\ParamSalt" Value="salt-a"/><AprParam Name="\Brand\PartnerID" Value="partner-a"/>
                 </AprParams></AutoprovProfile>
                 <AutoprovProfile><Scheme GUID=<%= NoBrand %>/><AprParams>
                     <AprParam Name="\Brand\BrandID" Value="x"/><AprParam Name="\WebApp\ParamSalt" Value="salt-b"/>
                 </AprParams></AutoprovProfile>
                 <AutoprovProfile><Scheme GUID=<%= NoSalt %>/><AprParams><AprParam Name="\Brand\BrandID" Value="7"/></AprParams></AutoprovProfile>
             </Profiles>.Save(file)
        Environment.SetEnvironmentVariable("AUTOPROV_PROFILES", file)
    End Sub

    ''' <summary>
    ''' New QueryString() is built while this fake request is current. The context is then reset to
    ''' Nothing so that no later test sees this query.
    ''' </summary>
    Function Check(query As String) As QueryString
        ' Only the query text matters to the checks, e.g. "schemeguid=aaaa-full&str=garbage"; the
        ' URL just has to be well formed.
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/x.aspx", query), New HttpResponse(New StringWriter()))
        Check = New QueryString()
        HttpContext.Current = Nothing
    End Function
End Module

Public Class LinkTests
    Public Sub New()
        UseProfiles()
    End Sub

    <Fact>
    Public Sub KnownSchemeGivesEncryptedParamsAndSchemeGuid()
        ' Splitting on both "?" and "&" gives the page, then "str=<cipher>", then
        ' "schemeguid=<guid>", so these indexes fix the order of the two query parts.
        Dim parts As String() = Tools.BuildPartnerProvisioningURL(Full).Split("?"c, "&"c)
        Assert.Equal("http://localhost/Autoprov2016/Webservice/sandbox/tests/partner_welbevio_provioning.aspx", parts(0))
        Assert.Equal("schemeguid=" & Full, parts(2))
        ' Substring(4) drops "str=". The cipher opens with this profile's ParamSalt "salt-a", so
        ' the link data is keyed per profile. brandid 7 matches the profile's BrandID, and the
        ' fields are joined by ";".
        Assert.Equal("lang=1031;licensekey=;phoneid=121ca157-2924-40Dc-a8b5-935b1f23ccd8-a6551cf59dd28e62c31991329f831dc700000000000000000000000000000000;prevphoneid=;username=ALPHA;brandid=7;schemeguid=" & Full,
                     AutoprovLibs.v2017.Cloud.AESCrypto.Decryption.String2String(parts(1).Substring(4), "salt-a"))
    End Sub

    <Fact>
    Public Sub UnknownSchemeGivesMarkerOnly()
        ' An unknown GUID gives no str part: only a marker carrying the GUID, here "nope", follows
        ' the "?".
        Assert.Equal("http://localhost/Autoprov2016/Webservice/sandbox/tests/partner_welbevio_provioning.aspx?no_profile_found_for_scheme_guid__nope",
                     Tools.BuildPartnerProvisioningURL("nope"))
    End Sub
End Class

Public Class CheckTests
    Public Sub New()
        UseProfiles()
    End Sub

    <Fact>
    Public Sub LinkOfTheBackEndPassesWithItsParams()
        ' Round trip: the query part of a link the builder made must pass every check with no
        ' codes.
        Dim result As QueryString = Check(Tools.BuildPartnerProvisioningURL(Full).Split("?"c)(1))
        Assert.Empty(result.Exceptions)
        Assert.Equal("Full profile", result.ProfileName)
        Assert.Equal(Full, result.Params.schemeguid)
        Assert.Equal("7", result.Params.brandid)
        Assert.Equal("ALPHA", result.Params.username)
        ' The link text holds no partner ID, so the expected "partner-a" matches the profile's
        ' \Brand\PartnerID.
        Assert.Equal("partner-a", result.Params.xxx_partnerID)
    End Sub

    ''' <summary>
    ''' Each row pairs a query with the codes it should record, in order. No schemeguid expects
    ''' 2013, an unknown GUID 2021, a non-numeric BrandID 2211 and a missing ParamSalt 2231. A str
    ''' that does not decrypt expects five codes rather than stopping at the first.
    ''' </summary>
    <Theory>
    <InlineData("", "2013")>
    <InlineData("schemeguid=unknown", "2021")>
    <InlineData("schemeguid=" & NoBrand, "2211")>
    <InlineData("schemeguid=" & NoSalt, "2231")>
    <InlineData("schemeguid=" & Full & "&str=garbage", "3465,3471,3482,3581,3582")>
    Public Sub FailedChecksGiveTheirCodes(query As String, codes As String)
        ' The codes are compared as one comma-joined string, so the same codes in another order
        ' fail the row.
        Assert.Equal(codes, String.Join(",", Check(query).Exceptions.Select(Function(e) e.exCode)))
    End Sub
End Class

Public Class ConfigurationTests
    <Fact>
    Public Sub SipAccountIsPlainAndTheRestEncrypted()
        ' Licensing is created without lists; the Add calls below depend on c_Licensing creating
        ' WebLicURLs and LicURLs itself.
        Dim request As New HandlerRequest With {
            .SipAccount = New HandlerRequest.c_SipAccount With {.UniqueIDOfAccount = "u1", .UserName = "alice", .Registrar = "sip.example"},
            .License = New HandlerRequest.c_License With {.LicenseKey = "K-1"},
            .Licensing = New HandlerRequest.c_Licensing}
        request.Licensing.WebLicURLs.Add(New HandlerRequest.c_Licensing.URL With {.URL = "https://web.example", .SetValue = True})
        request.Licensing.LicURLs.Add(New HandlerRequest.c_Licensing.URL With {.URL = "https://lic.example", .SetValue = False})

        Dim provisioning As XmlNode = Tools.BuildConfigurationXML(request).SelectSingleNode("/root/Provisioning")
        Dim account As XmlNode = provisioning.SelectSingleNode("SipSccounts/c_SipAccount")
        Assert.Equal("u1", account.SelectSingleNode("UniqueIDOfAccount").InnerText)
        Assert.Equal("alice", account.SelectSingleNode("Params/Param[Name='UserName']/Value").InnerText)
        Assert.Equal("sip.example", account.SelectSingleNode("Params/Param[Name='Registrar']/Value").InnerText)
        ' UniqueIDOfAccount must not be repeated inside Params.
        Assert.Null(account.SelectSingleNode("Params/Param[Name='UniqueIDOfAccount']"))

        ' The encrypted part opens with the fixed SDK intern key, not a profile salt, and is
        ' itself XML under root.
        Dim data As New XmlDocument
        data.LoadXml(AutoprovLibs.v2017.Cloud.AESCrypto.Decryption.String2String(provisioning.SelectSingleNode("EncryptedProvisioningData").InnerText, AutoprovLibs.v2017.Cloud.AES_Encryption_SDK_INTERN_KEY))
        Dim text = Function(xpath As String) data.SelectSingleNode("/root/" & xpath).InnerText
        Assert.Equal("K-1", text("License/Params/Param[Name='LicenseKey']/Value"))
        ' A SetValue of True is written as "1" and False as "0", beside the URL.
        Assert.Equal("1 https://web.example", text("Licensing/WebLicURLs/Params/Param[Name='WebLicURL']/SetValue") & " " & text("Licensing/WebLicURLs/Params/Param[Name='WebLicURL']/Value"))
        Assert.Equal("0 https://lic.example", text("Licensing/LicURLs/Params/Param[Name='LicURL']/SetValue") & " " & text("Licensing/LicURLs/Params/Param[Name='LicURL']/Value"))
        ' The request gave no autoconfig or polling data, yet two AutoConfigURL entries and a
        ' 300-second keep-alive timer are expected.
        Assert.Equal(2, data.SelectNodes("/root/Autoconfig/Params/Param[Name='AutoConfigURL']").Count)
        Assert.Equal("300", text("Polling/Params/Param[Name='PollKeepAliveTimerSeconds']/Value"))
    End Sub
End Class
