' Stand-in for the maker's HelpersAutoprov library: the profile store, read from the XML file that the
' environment variable AUTOPROV_PROFILES names (stubs/profiles.xml holds a sample).
Imports AutoprovLibs.v2.Structures

Namespace HelpersAutoprov

    Public Module Profiles

        ''' <summary>The profile of that scheme GUID, or Nothing when the file holds none.</summary>
        Public Function GetProfile(schemeGUID As String) As AutoprovProfile
            Dim found As XElement = XDocument.Load(Environment.GetEnvironmentVariable("AUTOPROV_PROFILES")).Root.<AutoprovProfile>.FirstOrDefault(Function(p) p.<Scheme>.@GUID = schemeGUID)
            If found Is Nothing Then Return Nothing
            Return New AutoprovProfile With {
                .Scheme = New AutoprovScheme With {.GUID = found.<Scheme>.@GUID, .Description = found.<Scheme>.@Description},
                .AprParams = found.<AprParams>.<AprParam>.Select(Function(x) New PhoneParams.AprParam With {.Name = x.@Name, .Value = x.@Value}).ToList()}
        End Function

    End Module

End Namespace
