' Checks whether a certificate is present in one of the local machine's certificate stores,
' answering only True or False. ReadCertificate maps a store name to a StoreName and hands it to
' EnumCertificates, which walks the store's certificates. A match is found by the issuer's common
' name, by the subject's common name, or by a substring of the friendly name. The choice depends
' on IdentificationMethod. Errors are reported as False, so a caller cannot tell a failure from a
' certificate that is not there.
Imports System.Security.Cryptography.X509Certificates
Public Class ManageCertificates
    Public Shared Function ReadCertificate(ByVal CertificateStore As String, CertificateData As String, IdentificationMethod As String) As Boolean
        ' Both sides are lowered, so the store name matches in any letter case. Every case uses
        ' StoreLocation.LocalMachine. An unknown name returns False without opening a store.
        Select Case CertificateStore.ToLower
            Case "My".ToLower
                Return (EnumCertificates(StoreName.My, StoreLocation.LocalMachine, CertificateData, IdentificationMethod))

            Case "CertificateAuthority".ToLower
                Return (EnumCertificates(StoreName.CertificateAuthority, StoreLocation.LocalMachine, CertificateData, IdentificationMethod))

            Case "AddressBook".ToLower
                Return (EnumCertificates(StoreName.AddressBook, StoreLocation.LocalMachine, CertificateData, IdentificationMethod))

            Case "AuthRoot".ToLower
                Return (EnumCertificates(StoreName.AuthRoot, StoreLocation.LocalMachine, CertificateData, IdentificationMethod))

            Case "Disallowed".ToLower
                Return (EnumCertificates(StoreName.Disallowed, StoreLocation.LocalMachine, CertificateData, IdentificationMethod))

            Case "Root".ToLower
                Return (EnumCertificates(StoreName.Root, StoreLocation.LocalMachine, CertificateData, IdentificationMethod))

            Case "TrustedPeople".ToLower
                Return EnumCertificates(StoreName.TrustedPeople, StoreLocation.LocalMachine, CertificateData, IdentificationMethod)

            Case "TrustedPublisher".ToLower
                Return EnumCertificates(StoreName.TrustedPublisher, StoreLocation.LocalMachine, CertificateData, IdentificationMethod)

            Case Else
                Return False
        End Select
    End Function

    Public Shared Function EnumCertificates(ByVal name As StoreName, ByVal location As StoreLocation, CertificateData As String, IdentificationMethod As String) As Boolean
        Dim store As New X509Store(name, location)
        Try
            store.Open(OpenFlags.ReadOnly)

            Dim CertEnum As X509Certificate2Enumerator = store.Certificates.GetEnumerator
            Do While CertEnum.MoveNext()
                ' The method strings are compared exactly, so they must be upper case. Any other
                ' value, including a lower-case spelling, falls through to the friendly-name
                ' match.
                Select Case IdentificationMethod
                    Case "ONEISSUEDBY"
                        ' Splitting on commas yields the distinguished name's parts. The appended
                        ' comma only adds an empty last element, which never matches.
                        Dim TblCNDN As String() = Split(CertEnum.Current.Issuer & ",", ",")
                        Dim CN As String = ""
                        For i = 0 To UBound(TblCNDN)
                            If TblCNDN(i).Trim.ToLower.StartsWith("CN=".ToLower) Then
                                ' Mid from position 4 skips the three characters of "CN=". For
                                ' example, " CN=Example Root " is trimmed to "CN=Example Root",
                                ' giving "Example Root". Only the first CN part is used.
                                CN = Mid(TblCNDN(i).Trim, 4).Trim
                                Exit For
                            End If
                        Next
                        ' A name without a CN part leaves CN empty and is never compared, so it
                        ' cannot match.
                        If CN <> "" Then
                            If CN.ToLower.Trim = CertificateData.ToLower.Trim Then
                                Return True
                            End If
                        End If
                    Case "ONEISSUEDTO"
                        Dim TblCNDN As String() = Split(CertEnum.Current.Subject & ",", ",")
                        Dim CN As String = ""
                        For i = 0 To UBound(TblCNDN)
                            If TblCNDN(i).Trim.ToLower.StartsWith("CN=".ToLower) Then
                                CN = Mid(TblCNDN(i).Trim, 4).Trim
                                Exit For
                            End If
                        Next
                        If CN <> "" Then
                            If CN.ToLower.Trim = CertificateData.ToLower.Trim Then
                                Return True
                            End If
                        End If
                    Case Else
                        ' This is a case-insensitive substring test, so "root" matches a friendly
                        ' name of "Example Root CA".
                        If CertEnum.Current.FriendlyName.ToLower.Contains(CertificateData.ToLower) Then
                            Return True
                        End If

                End Select
            Loop
            Return False

        Catch ex As Exception
            Console.WriteLine(ex.Message)
        Finally
            ' Finally closes the store on every path, including the early Return True inside the
            ' loop.
            store.Close()
        End Try
        ' This line is reached only after an exception, whose message goes to the console.
        Return False
    End Function
End Class
