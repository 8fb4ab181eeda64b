Imports System.Net
Imports System.Xml
Imports Xunit

''' <summary>The jobs through the served back end: "bash backend.sh test" starts it and sets BACKEND_URL.</summary>
Public Class ServedTests
    ''' <summary>
    ''' Paths are appended straight to this value, e.g. Base &amp; "handler.aspx", so it must end in
    ''' a slash.
    ''' </summary>
    Private ReadOnly Base As String = Environment.GetEnvironmentVariable("BACKEND_URL")
    Private ReadOnly Client As New WebClient With {.Encoding = Text.Encoding.UTF8}

    ''' <summary>
    ''' The served profile file must hold this GUID; the partner test expects its profile to be
    ''' named "Sandbox sample".
    ''' </summary>
    Private Function SampleLink() As String
        Return Client.DownloadString(Base & "sandbox/tests/partner_link.aspx?schemeguid=5b0e7c2a-3f41-4d8e-9a6b-1c2d3e4f5a6b")
    End Function

    <Fact>
    Public Sub LinkPageAnswersTheEncryptedLink()
        Assert.Matches("^http://localhost/Autoprov2016/Webservice/sandbox/tests/partner_welbevio_provioning\.aspx\?str=[A-Za-z0-9+/=]+&schemeguid=5b0e7c2a-3f41-4d8e-9a6b-1c2d3e4f5a6b$", SampleLink())
    End Sub

    <Fact>
    Public Sub PartnerPageOpensTheLinkWithNoCodes()
        ' The link names the localhost base, so it is rewritten to the served base before it is
        ' opened.
        Dim answer As String = Client.DownloadString(SampleLink().Replace("http://localhost/Autoprov2016/Webservice/", Base))
        Assert.StartsWith("{""Exceptions"":[],""Params"":{""lang"":""1031""", answer)
        Assert.EndsWith("""ProfileName"":""Sandbox sample""}", answer)
    End Sub

    <Fact>
    Public Sub HandlerRequestIsAnsweredWithProvisioningXML()
        Dim answer As New XmlDocument
        ' Licensing is sent as an empty object, so the served handler must create its URL lists
        ' itself. Only the plain user name and a non-empty cipher are checked.
        answer.LoadXml(Client.UploadString(Base & "handler.aspx", "{""SipAccount"":{""UniqueIDOfAccount"":""u1"",""UserName"":""alice""},""License"":{""LicenseKey"":""K-1""},""Licensing"":{}}"))
        Assert.Equal("alice", answer.SelectSingleNode("/root/Provisioning/SipSccounts/c_SipAccount/Params/Param[Name='UserName']/Value").InnerText)
        Assert.NotEmpty(answer.SelectSingleNode("/root/Provisioning/EncryptedProvisioningData").InnerText)
    End Sub
End Class
