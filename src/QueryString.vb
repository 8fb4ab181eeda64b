' Validates an incoming web request for a scheme: it reads the schemeguid and str request
' parameters, looks up the matching profile, decrypts str with that profile's parameter salt and
' parses the result into a qsParams object. The constructor does all the work against
' HttpContext.Current, so an instance can only be built while a request is in progress. Problems
' are not thrown; each is recorded as a qsException in Exceptions, and an empty list after
' construction means every check passed. Profile-level checks stop at the first failure, while the
' checks on the decrypted data all run and can add several entries.
Imports AutoprovLibs.v2.Structures
Imports AutoprovLibs.v2017.Cloud
Imports HelpersAutoprov
Imports HelpersObnorelPublic
Imports System.Web

Public Class QueryString

    ''' <summary>
    ''' Initialised inline so it is never Nothing after construction, even when the first check
    ''' fails.
    ''' </summary>
    Public Property Exceptions As List(Of qsException) = New List(Of qsException)
    ''' <summary>
    ''' Stays Nothing when validation stops before decryption, for example on a missing scheme guid,
    ''' profile, brand ID or salt.
    ''' </summary>
    Public Property Params As qsParams

    ''' <summary>
    ''' Set from the profile's scheme description only once a profile with a non-empty scheme GUID
    ''' has been found.
    ''' </summary>
    Public Property ProfileName As String

    ''' <summary>
    ''' Callers see these numeric values, because they are stored in qsException.exCode rather than
    ''' in the ex property.
    ''' </summary>
    Public Enum ExceptionCode
        empty_scheme_guid = 2013
        profile_not_found = 2021

        profile_has_no_brand_id_defined = 2211
        profile_defined_brand_id_is_0 = 2213

        profile_has_no_param_salt_defined = 2231

        scheme_guid_not_defined_in_encrypted_data = 3465
        brand_id_not_defined_in_encrypted_data = 3471
        phone_id_not_defined_in_encrypted_data = 3482

        scheme_guid_in_qs_does_not_match_with_encrypted_data = 3581
        brand_id_in_qs_does_not_match_with_encrypted_data = 3582
    End Enum

    Public Class qsException
        Public Property ex As ExceptionCode
        Public Property exCode As Integer
        Public Property exMessage As String
    End Class

    Public Sub New()
        With HttpContext.Current.Request
            Dim SchemeGuid As String = .Params("schemeguid")
            Dim str As String = .Params("str")

            If String.IsNullOrEmpty(SchemeGuid) Then
                Exceptions.Add(New qsException With {.exCode = ExceptionCode.empty_scheme_guid})

            Else
                Dim prof As AutoprovProfile = GetProfile(SchemeGuid)

                ' A profile whose scheme GUID is empty counts as not found, the same as no profile
                ' at all.
                If prof Is Nothing OrElse String.IsNullOrEmpty(prof.Scheme.GUID) Then
                    Exceptions.Add(New qsException With {.exCode = ExceptionCode.profile_not_found})

                Else
                    ProfileName = prof.Scheme.Description

                    Dim BrandID As PhoneParams.AprParam = prof.AprParams.Find(Function(x) x.Name = "\Brand\BrandID")
                    ' The brand ID must be numeric: a value such as "abc" adds 2211 and ends
                    ' validation, so no decryption happens.
                    If BrandID Is Nothing OrElse Not IsNumeric(BrandID.Value) Then
                        Exceptions.Add(New qsException With {.exCode = ExceptionCode.profile_has_no_brand_id_defined})

                    Else

                        Dim ParamSalt As PhoneParams.AprParam = prof.AprParams.Find(Function(x) x.Name = "\WebApp\ParamSalt")
                        If ParamSalt Is Nothing OrElse String.IsNullOrEmpty(ParamSalt.Value) Then
                            Exceptions.Add(New qsException With {.exCode = ExceptionCode.profile_has_no_param_salt_defined})

                        Else
                            Dim PartnerID As PhoneParams.AprParam = prof.AprParams.Find(Function(x) x.Name = "\Brand\PartnerID")

                            Try
                                ' URL decoding turns a plus sign in the encrypted text into a
                                ' space, so spaces are changed back to plus signs before
                                ' decrypting with the profile's salt.
                                str = AESCrypto.Decryption.String2String(Replace(str, " ", "+"), ParamSalt.Value)
                            Catch ex As Exception
                                ' A decryption failure is swallowed and leaves an empty string for
                                ' parsing, so it shows up only through the checks on the parsed
                                ' values below.
                                str = String.Empty
                            End Try
                            ' The decrypted text is split on semicolons into the fields of
                            ' qsParams.
                            Params = QueryStringToObject(Of qsParams)(str, ";")
                            ' The partner ID comes from the profile, not from the encrypted data,
                            ' and overwrites any value the parsed text held for it.
                            If PartnerID IsNot Nothing AndAlso Params IsNot Nothing Then Params.xxx_partnerID = PartnerID.Value

                            If String.IsNullOrEmpty(Params.schemeguid) Then
                                Exceptions.Add(New qsException With {.exCode = ExceptionCode.scheme_guid_not_defined_in_encrypted_data})
                            End If

                            If String.IsNullOrEmpty(Params.brandid) Then
                                Exceptions.Add(New qsException With {.exCode = ExceptionCode.brand_id_not_defined_in_encrypted_data})
                            End If

                            If String.IsNullOrEmpty(Params.phoneid) Then
                                Exceptions.Add(New qsException With {.exCode = ExceptionCode.phone_id_not_defined_in_encrypted_data})
                            End If

                            ' These comparisons are exact and case-sensitive; a missing schemeguid
                            ' in the decrypted data adds both 3465 and 3581, because comparing
                            ' Nothing with a non-empty value gives False.
                            If Not String.Equals(Params.schemeguid, SchemeGuid) Then
                                Exceptions.Add(New qsException With {.exCode = ExceptionCode.scheme_guid_in_qs_does_not_match_with_encrypted_data})
                            End If

                            ' The brand ID must match the profile's text exactly, so "07" against
                            ' "7" fails even though both pass the numeric check.
                            If Not String.Equals(Params.brandid, BrandID.Value) Then
                                Exceptions.Add(New qsException With {.exCode = ExceptionCode.brand_id_in_qs_does_not_match_with_encrypted_data})
                            End If
                        End If
                    End If
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' All fields are strings filled from the decrypted text; only xxx_partnerID is set from the
    ''' profile afterwards.
    ''' </summary>
    Public Class qsParams
        Public Property lang As String
        Public Property licensekey As String
        Public Property phoneid As String
        Public Property prevphoneid As String
        Public Property username As String
        Public Property brandid As String
        Public Property schemeguid As String

        Public Property xxx_partnerID As String
    End Class
End Class
