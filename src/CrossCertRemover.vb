' Searches the LocalMachine and CurrentUser certificate stores for a fixed list of certificates,
' removes each match, then adds embedded certificates to the Root and Disallowed stores. Main
' parses switches, builds the target list of basicCert entries, then compares every certificate of
' every searched store with every entry. Matches are removed through the store opened for the
' search, some after being copied into both Disallowed stores by addCertToStore. addB64toStore and
' addCertToStore share one open, duplicate-check, add, close pattern and rethrow failures so Main
' can set two flags: errors decides the exit code, _removingError the closing privilege warning.
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Module CrossCertRemover

    ''' <summary>
    ''' Only printed in the banner line; nothing else in the program reads it.
    ''' </summary>
    Const constToolVersion As String = "1.06"

    ''' <summary>
    ''' Runs as one fixed sequence: switch parsing, the banner and prompt, building the target list,
    ''' the search-and-remove pass, the add pass, then exit code and warnings. The result is
    ''' reported only through Environment.ExitCode. The End statements used for help, unknown
    ''' switches and the fatal store error stop the process at once, so no later step runs in those
    ''' cases.
    ''' </summary>
    Sub Main(ByVal args As String())
        ' Set by /S or /SILENT. It only removes the four ENTER prompts (banner, debug listing,
        ' fatal error, final); the banner and every status line are still printed.
        Dim silent As Boolean = False
        ' Set by /KEEPCP. When True, the self-signed entry whose issuer and subject are both the
        ' Common Policy name is left out of certs, so the debug count drops by one and no store
        ' certificate is matched through that entry.
        Dim keepCP As Boolean = False

        '_noDoDRoot2: set to true if the ability to add the DoD root 2 CA cert was disabled
        Dim _noDoDRoot2 As Boolean = False

        ' Set by /LIST or /L. It hides the banner and its prompt, and in the search loop it keeps
        ' the FOUND report but skips the Disallowed copy and the removal. The whole add pass after
        ' the search is skipped as well, so a list run only reads the stores.
        Dim _listCerts As Boolean = False
        ' Set by /DEBUG. Adds the target list dump with an extra prompt, stack traces for the
        ' fatal and store-open errors, per-match detail lines, the count of certificates examined
        ' and the final exit code.
        Dim _debug As Boolean = False

        ' Set by /DISALLOW. When True, every matched store certificate is first added to the
        ' CurrentUser and LocalMachine Disallowed stores before it is removed, except certificates
        ' carrying one of the two serial numbers excluded in the test inside the search loop.
        Dim _untrusteMSRoot As Boolean = False

        Dim _noCPDisallow As Boolean = False
        ' Set by /FORCE and passed to every addB64toStore call, where it skips the thumbprint
        ' check so Add runs even when the certificate is already present. The addCertToStore calls
        ' in the search loop do not receive it and always check first.
        Dim _forceAdd As Boolean = False

        ' With no arguments every flag keeps its default: the banner and prompt appear, matches
        ' are removed and the add pass runs.
        If args.Length > 0 Then

            For Each arg In args

                ' Switches are compared after trimming and upper-casing, so /list, /List and /LIST
                ' are the same; each argument must be exactly one switch with no value. Arguments
                ' are handled left to right, so with "/S /BAD" silent is set first and the run
                ' then ends at /BAD, while a repeated switch simply sets its flag again.
                Select Case arg.Trim.ToUpper

                    ' /S and /SILENT are aliases, as are /LIST and /L further down; Usage prints
                    ' only the long forms.
                    Case "/S"
                        silent = True

                    Case "/SILENT"
                        silent = True

                    Case "/KEEPCP"
                        keepCP = True

                    Case "/LIST"
                        _listCerts = True

                    Case "/DEBUG"
                        _debug = True

                    Case "/L"
                        _listCerts = True

                    Case "/NODODROOT"
                        _noDoDRoot2 = True

                    ' The switch name and the flag name differ: /DISALLOW sets _untrusteMSRoot,
                    ' which widens the Disallowed copy in the search loop to every match.
                    Case "/DISALLOW"
                        _untrusteMSRoot = True

                    ' /NOCPDISALLOW only keeps the two Common Policy certificates out of
                    ' Disallowed; it does not affect their removal from the searched stores.
                    Case "/NOCPDISALLOW"
                        _noCPDisallow = True

                    Case "/FORCE"
                        _forceAdd = True

                    ' Help prints only the dependencies and switch list, not the banner, and End
                    ' stops the process before any certificate store is opened.
                    Case "/?", "/H", "/HELP", "--HELP"
                        Usage()
                        End

                    ' The unknown switch is echoed in upper case, followed by the usage text; End
                    ' then stops the process before any store is touched. ExitCode has not been
                    ' assigned at this point, so it still holds its default of 0.
                    Case Else
                        System.Console.WriteLine("ERROR: Unknown option: " & arg.Trim.ToUpper)
                        Usage()
                        End

                End Select

            Next

        End If


        ' The banner, the usage text and the privilege note are shown in every run except /LIST;
        ' /S does not hide them, it only skips the prompt at the end of this block.
        If Not _listCerts Then


            System.Console.WriteLine("#####     FBCA cross-certificate removal tool " & constToolVersion & "    #####")
            System.Console.WriteLine("              Created by Northwind Certificate Team")
            System.Console.WriteLine("                        Dec 2010")
            System.Console.WriteLine()
            System.Console.WriteLine("BACKGROUND: The DOD PKI PMO has discovered problems building certificate")
            System.Console.WriteLine("chains when the DoD Root and Intermediate certificates have not been properly")
            System.Console.WriteLine("installed.")
            System.Console.WriteLine()
            System.Console.WriteLine("PROBLEM: Administrators must install the DoD Root and latest intermediate CA")
            System.Console.WriteLine("certificates on all workstations and servers.")
            System.Console.WriteLine()
            System.Console.WriteLine("SYMPTOMS: Users can experience delays when performing operations with DoD PKI")
            System.Console.WriteLine("issued certificates.  Inconsistent path building can occur where DoD PKI")
            System.Console.WriteLine("certificates chain up to the Common Policy root or cross-certificates")
            System.Console.WriteLine("mentioned below.")
            System.Console.WriteLine()
            System.Console.WriteLine("CERTIFICATES:")
            System.Console.WriteLine("1) Issuer:  CN=Common Policy, OU=FBCA, O=U.S. Government, C=us")
            System.Console.WriteLine("   Subject: CN=Common Policy, OU=FBCA, O=U.S. Government, C=us")
            System.Console.WriteLine("2) Issuer:  CN=Common Policy, OU=FBCA, O=U.S. Government, C=us")
            System.Console.WriteLine("   Subject: OU=Entrust, OU=FBCA, O=U.S. Government, C=US")
            System.Console.WriteLine("3) Issuer:  OU=Entrust, OU=FBCA, O=U.S. Government, C=US")
            System.Console.WriteLine("   Subject: OU=Entrust, OU=FBCA, O=U.S. Government, C=US")
            System.Console.WriteLine("4) Issuer:  OU=Entrust, OU=FBCA, O=U.S. Government, C=US")
            System.Console.WriteLine("   Subject: CN=DoD Interoperability Root CA 1, OU=PKI, OU=DoD, O=U.S. Government, C=US")
            System.Console.WriteLine("5) Issuer:  CN=DoD Interoperability Root CA 1, OU=PKI, OU=DoD, O=U.S. Government, C=US")
            System.Console.WriteLine("   Subject: CN=DoD Root CA 2, OU=PKI, OU=DoD, O=U.S. Government, C=US")
            System.Console.WriteLine()
            System.Console.WriteLine("RESOLUTION:")
            System.Console.WriteLine(" * Disable the Microsoft Root Update Service (DISA STIG requirement)")
            System.Console.WriteLine(" * Install the DoD Root and Intermediate CA certificates which can be done by")
            System.Console.WriteLine("   running the latest version of InstallRoot (as an administrator).")
            System.Console.WriteLine("   InstallRoot can be obtained from https://www.downloads.example/installroot/")
            System.Console.WriteLine(" * Run this tool with administrative privileges and then as the user")
            System.Console.WriteLine("   experiencing the issues.")
            System.Console.WriteLine()
            Usage()
            System.Console.WriteLine()
            System.Console.WriteLine("NOTE: Administrative privileges are required to remove certificates from")
            System.Console.WriteLine("the LocalMachine store.")
            System.Console.WriteLine()
            System.Console.WriteLine()

            ' Blocks on ReadLine before any store is opened. If standard input is redirected and
            ' already at its end, ReadLine returns Nothing at once and the run continues without
            ' waiting.
            If Not silent Then
                System.Console.WriteLine("Specify a ""/S"" on the command-line will prevent this prompt.")
                System.Console.WriteLine("Press <ENTER> to continue...")
                System.Console.In.ReadLine()
            End If

        End If


        ' certs holds basicCert entries describing what to remove; appliesToStore and
        ' applyToLocations hold StoreName and StoreLocation values. The ArrayLists are untyped,
        ' and the typed For Each loops below convert each item back as they read it.
        Dim certs As New ArrayList
        Dim appliesToStore As New ArrayList
        Dim applyToLocations As New ArrayList

        ' tCert is reused as a builder: each entry gets a fresh New basicCert before its fields
        ' are set, because certs stores references and setting fields on the same object again
        ' would change the entry already added.
        Dim tCert As New basicCert

        ' Eight entries are built from embedded base64 certificates. The search loop later reads
        ' Thumbprint, Issuer and Subject from them, plus Serial when hasSerial is set, so these
        ' entries rely on LoadFromPEM having filled those members.
        tCert.LoadFromPEM("MIIFhjCCBG6gAwIBAgIBLjANBgkqhkiG9w0BAQUFADBbMQswCQYDVQQGEwJVUzEYMBYGA1UEChMPVS5TLiBHb3Zlcm5tZW50MQwwCgYDVQQLEwNEb0QxDDAKBgNVBAsTA1BLSTEWMBQGA1UEAxMNRG9EIFJvb3QgQ0EgMjAeFw0wOTAxMjYxNjM1MDJaFw0xNTAxMjUxNjM1MDJaMFcxCzAJBgNVBAYTAlVTMRgwFgYDVQQKEw9VLlMuIEdvdmVybm1lbnQxDDAKBgNVBAsTA0RvRDEMMAoGA1UECxMDUEtJMRIwEAYDVQQDEwlET0QgQ0EtMjEwggEiMA0GCSqGSIb3DQEBAQUAA4IBDwAwggEKAoIBAQDdlElknbLr9TVZ5hTjI5zGC1inX0nBxgikNyl7IxR5CP4aLtpxFGKAL2NSlnuEl/bASHmxo0kIh9Ovt49pTRAi4v5wXTyTCpxYXm8qXYH+HWI5LruZDgNan8bldy2IDWDMtIp3TF+b5qU/pq8E6cxSnqyAZIOlaRXzVE30qAI6c5wWxEKFK0E3CUDEWCNPp0snxwdD5TgsDH/YA5WCCX+2mWhWhogD4dJUKnUXS2XK8xJFy5YQ7BPMG76bBFT7PFGbNH53jn35Mb00n3zoHjfLUk6IPecJvVgjAJbyvKcDtDXmDHZvaCMicq2Lt/f/Ju0tHrVZQA2o/a0nH1Hkue1BAgMBAAGjggJXMIICUzAOBgNVHQ8BAf8EBAMCAYYwHwYDVR0jBBgwFoAUSXS7DF66ev4CVO97oMaVxgmAcJYwHQYDVR0OBBYEFAmZE+Kj1ed02PY/tdz71LUW7UzTMAwGA1UdJAQFMAOAAQAwDwYDVR0TAQH/BAUwAwEB/zCBnwYDVR0gBIGXMIGUMAsGCWCGSAFlAgELBTALBglghkgBZQIBCwkwCwYJYIZIAWUCAQsKMAsGCWCGSAFlAgELEjALBglghkgBZQIBCxMwCwYJYIZIAWUCAQsUMAwGCmCGSAFlAwIBAwYwDAYKYIZIAWUDAgEDBzAMBgpghkgBZQMCAQMIMAwGCmCGSAFlAwIBAw0wDAYKYIZIAWUDAgEDETA/BgNVHR8EODA2MDSgMqAwhi5odHRwOi8vY3JsLmRpc2EubWlsL2dldGNybD9Eb0QlMjBSb290JTIwQ0ElMjAyMIH+BggrBgEFBQcBAQSB8TCB7jA/BggrBgEFBQcwAoYzaHR0cDovL2NybC5kaXNhLm1pbC9nZXRJc3N1ZWRUbz9Eb0QlMjBSb290JTIwQ0ElMjAyMCAGCCsGAQUFBzABhhRodHRwOi8vb2NzcC5kaXNhLm1pbDCBiAYIKwYBBQUHMAKGfGxkYXA6Ly9jcmwuZ2RzLmRpc2EubWlsL2NuJTNkRG9EJTIwUm9vdCUyMENBJTIwMiUyY291JTNkUEtJJTJjb3UlM2REb0QlMmNvJTNkVS5TLiUyMEdvdmVybm1lbnQlMmNjJTNkVVM/Y0FDZXJ0aWZpY2F0ZTtiaW5hcnkwDQYJKoZIhvcNAQEFBQADggEBAJF3vN0ecQzmMer6qnPVuZ7a4yZRbl09Xx0TX7konUe5n6IhQW4iylc8xQLPfWpchkXlmw/i+eqY9CDK8pBgAWd6PFGlane53F1sYSolUOx2MPJhUzj52e6ELjUQadSdfOvCPi3euKd3YbdeXekp46G+YI6GGKXWFX9KIxnGGwFOycdMlG4/FTaHtSDrYHmv8Da5IxtLZgvKSV2ACbEliDyvy5NDQi0mvU+OesQIROXzwQMjWZtP2jeXQZDHdYFZxYdV/aTxBucMOgRiIAUPBy1YHZmfMh4LAHMBUEysvcsGPTfMm5BsnzN/w3GXNp0i5D1Yi28F8ZybZsmldjK2w1E=", True)
        certs.Add(tCert)

        tCert = New basicCert
        tCert.LoadFromPEM("MIIFhjCCBG6gAwIBAgIBMjANBgkqhkiG9w0BAQUFADBbMQswCQYDVQQGEwJVUzEYMBYGA1UEChMPVS5TLiBHb3Zlcm5tZW50MQwwCgYDVQQLEwNEb0QxDDAKBgNVBAsTA1BLSTEWMBQGA1UEAxMNRG9EIFJvb3QgQ0EgMjAeFw0wOTAxMjYyMDE4NThaFw0xNTAxMjUyMDE4NThaMFcxCzAJBgNVBAYTAlVTMRgwFgYDVQQKEw9VLlMuIEdvdmVybm1lbnQxDDAKBgNVBAsTA0RvRDEMMAoGA1UECxMDUEtJMRIwEAYDVQQDEwlET0QgQ0EtMjIwggEiMA0GCSqGSIb3DQEBAQUAA4IBDwAwggEKAoIBAQCb/OGrH/FwNEUFXwn8HNfVJpPSkGmzHs7YElNwlEIM/KUuzn++aISDhCyPHeLfp9sF1SPzoYd41Cq+MXVIwvcwa0sVJTyYC8cQLVXPKHazu0MgcqLDAWES3uquvdLklg567ZRhJPutmdriZhXN1bt374FPYS3PqatVGOhav4mNKc4gW0ATMVaSYEEGywqhM/5uS49bHV4pl+OB9L3pBD3RMsagbcCThwEXQYcBwiMtsf6waQfIwp8TyoRt0f1yv76avWpgc1aIOsatG8QXvQ0b41Jj/K/B+8wvbjXS3TrYENHEKLe2bP+T4PZy8CkTZws4PBkojWwZk0k9Wz2XhNcdAgMBAAGjggJXMIICUzAOBgNVHQ8BAf8EBAMCAYYwHwYDVR0jBBgwFoAUSXS7DF66ev4CVO97oMaVxgmAcJYwHQYDVR0OBBYEFCgwH1FRjtXdraHLIMJYFUYwpkRPMAwGA1UdJAQFMAOAAQAwDwYDVR0TAQH/BAUwAwEB/zCBnwYDVR0gBIGXMIGUMAsGCWCGSAFlAgELBTALBglghkgBZQIBCwkwCwYJYIZIAWUCAQsKMAsGCWCGSAFlAgELEjALBglghkgBZQIBCxMwCwYJYIZIAWUCAQsUMAwGCmCGSAFlAwIBAwYwDAYKYIZIAWUDAgEDBzAMBgpghkgBZQMCAQMIMAwGCmCGSAFlAwIBAw0wDAYKYIZIAWUDAgEDETA/BgNVHR8EODA2MDSgMqAwhi5odHRwOi8vY3JsLmRpc2EubWlsL2dldGNybD9Eb0QlMjBSb290JTIwQ0ElMjAyMIH+BggrBgEFBQcBAQSB8TCB7jA/BggrBgEFBQcwAoYzaHR0cDovL2NybC5kaXNhLm1pbC9nZXRJc3N1ZWRUbz9Eb0QlMjBSb290JTIwQ0ElMjAyMCAGCCsGAQUFBzABhhRodHRwOi8vb2NzcC5kaXNhLm1pbDCBiAYIKwYBBQUHMAKGfGxkYXA6Ly9jcmwuZ2RzLmRpc2EubWlsL2NuJTNkRG9EJTIwUm9vdCUyMENBJTIwMiUyY291JTNkUEtJJTJjb3UlM2REb0QlMmNvJTNkVS5TLiUyMEdvdmVybm1lbnQlMmNjJTNkVVM/Y0FDZXJ0aWZpY2F0ZTtiaW5hcnkwDQYJKoZIhvcNAQEFBQADggEBAIS2zPHA1DYM04Y4Puwxt8P52ZOwBNO2h/a/KTDuxZIz2V70GRdaA9320RnYHutNy7ItfhCeA7khTzS9bb2GW4C5xrbFBuiKWjP28VRiqhgPi11rwpP4qvdcFL/P07neyzn/6IfFhdlh5LE6EKJu6q0iGqi+G4LBrs4YYTvl3KndbiYHNeBb2fkNIHtuRGNMOjtGoULWMb0RHvtMm4Ru8cOivgtY4JfSNgj4xOH/IjcgIdNuGn9Jj2q8qeciVatjZQIP0wlQJJVvwHp2S3KBsVT7XtpqkYyPr89z9FTntmhViAZA9KaUC8ORWurMgyq3OdW3i5fRNGKxFn48hEmAcRE=", True)
        certs.Add(tCert)

        tCert = New basicCert
        tCert.LoadFromPEM("MIIFhjCCBG6gAwIBAgIBLzANBgkqhkiG9w0BAQUFADBbMQswCQYDVQQGEwJVUzEYMBYGA1UEChMPVS5TLiBHb3Zlcm5tZW50MQwwCgYDVQQLEwNEb0QxDDAKBgNVBAsTA1BLSTEWMBQGA1UEAxMNRG9EIFJvb3QgQ0EgMjAeFw0wOTAxMjYxNjM4NDRaFw0xNTAxMjUxNjM4NDRaMFcxCzAJBgNVBAYTAlVTMRgwFgYDVQQKEw9VLlMuIEdvdmVybm1lbnQxDDAKBgNVBAsTA0RvRDEMMAoGA1UECxMDUEtJMRIwEAYDVQQDEwlET0QgQ0EtMjMwggEiMA0GCSqGSIb3DQEBAQUAA4IBDwAwggEKAoIBAQDWp4YjHG0C2JiaJH+l/1ujmJrrtdR/Hat6SUrtYZ/5yBZhuI/x/mlxLsVOYqUolgv6O1VmxkcB2Pcjdzprs9+wNjLzXhRZ0eYf09wb0S8QJsWmFcGa9Bh7MYuXZOswxbACaTvaX4ex74r4jv5fhur+hFquf6EXJrQCkVObfahVQk3+T+yOzZL14/0ONJRSoMsUV3dloBX8SNEKBpKJyu3rsnHHtyjgIJf9B1P7Ov88mrkcXKVPPllZo4tw151q8L371dL8n72Pp8jMxKGlgSrKLpKQUMSIQ/OqlO5U7aayiFntw5EQlG0PZDTE2g7Nc1FgDYfGmRlLUZStZQLvDY3FAgMBAAGjggJXMIICUzAOBgNVHQ8BAf8EBAMCAYYwHwYDVR0jBBgwFoAUSXS7DF66ev4CVO97oMaVxgmAcJYwHQYDVR0OBBYEFKpB9xKjHIMNK9eKPD3F/GxST81YMAwGA1UdJAQFMAOAAQAwDwYDVR0TAQH/BAUwAwEB/zCBnwYDVR0gBIGXMIGUMAsGCWCGSAFlAgELBTALBglghkgBZQIBCwkwCwYJYIZIAWUCAQsKMAsGCWCGSAFlAgELEjALBglghkgBZQIBCxMwCwYJYIZIAWUCAQsUMAwGCmCGSAFlAwIBAwYwDAYKYIZIAWUDAgEDBzAMBgpghkgBZQMCAQMIMAwGCmCGSAFlAwIBAw0wDAYKYIZIAWUDAgEDETA/BgNVHR8EODA2MDSgMqAwhi5odHRwOi8vY3JsLmRpc2EubWlsL2dldGNybD9Eb0QlMjBSb290JTIwQ0ElMjAyMIH+BggrBgEFBQcBAQSB8TCB7jA/BggrBgEFBQcwAoYzaHR0cDovL2NybC5kaXNhLm1pbC9nZXRJc3N1ZWRUbz9Eb0QlMjBSb290JTIwQ0ElMjAyMCAGCCsGAQUFBzABhhRodHRwOi8vb2NzcC5kaXNhLm1pbDCBiAYIKwYBBQUHMAKGfGxkYXA6Ly9jcmwuZ2RzLmRpc2EubWlsL2NuJTNkRG9EJTIwUm9vdCUyMENBJTIwMiUyY291JTNkUEtJJTJjb3UlM2REb0QlMmNvJTNkVS5TLiUyMEdvdmVybm1lbnQlMmNjJTNkVVM/Y0FDZXJ0aWZpY2F0ZTtiaW5hcnkwDQYJKoZIhvcNAQEFBQADggEBAIphewSnFgnWDiYy0RihU0MxgbaV+Yb/QM65LJRGLSjnmOfOPn3fc2mWGd8T4odjjErKLzb6tL0lKD2b8Tyo2bBlviJBWXEgiUYoHpTE8bMyxz55x+ud2im26aKr9Ni3poPi3XUjguFsSCXswP52+nXpP3JMkpi6OLT710XgNmKhPebT2cecWFzSQENrgHyS/BExzatK7IL0FQR7yJVynCZiAhUlhJMNr5lFv84m1AVX7I0z5A84lHLcFQK/77scu3yFWBA1U3gsy1ABwNGczDEcFE+QrxOAwODMz06pD4rGHhZu9gYFQ+rigfw1BjbLu8sfbNzAQtCQFR9GOIWwwkg=", True)
        certs.Add(tCert)

        tCert = New basicCert
        tCert.LoadFromPEM("MIIFhjCCBG6gAwIBAgIBMzANBgkqhkiG9w0BAQUFADBbMQswCQYDVQQGEwJVUzEYMBYGA1UEChMPVS5TLiBHb3Zlcm5tZW50MQwwCgYDVQQLEwNEb0QxDDAKBgNVBAsTA1BLSTEWMBQGA1UEAxMNRG9EIFJvb3QgQ0EgMjAeFw0wOTAxMjYyMDIzMTBaFw0xNTAxMjUyMDIzMTBaMFcxCzAJBgNVBAYTAlVTMRgwFgYDVQQKEw9VLlMuIEdvdmVybm1lbnQxDDAKBgNVBAsTA0RvRDEMMAoGA1UECxMDUEtJMRIwEAYDVQQDEwlET0QgQ0EtMjQwggEiMA0GCSqGSIb3DQEBAQUAA4IBDwAwggEKAoIBAQDCIK5JJXz7fDvSJt6L4UiWGj9ou3JeYNk27nSEPRY8/AfZ1w/lMLjtTBn4nBUKNWel+thm0yJR1G7B5GBYAvH3e4dn6UENdAddCFcfWz1iqwQzNQxGOPqcuvo6v/lBwWfXsnpQ62e+5TYa81E+fPz8//n/7dhKoG82PN8n7PL6FmFz7hxVVJdEbfbmVAdFS0ZrA+fMy0Yrch8TJLVNv6bkZtX7Os0aMe9lLJIyyTM1bIxBBEHvNoO97zdN0YCd8tHizjlqPfpcScY0a17h3eo9LmWpCTG68hJK2LbEMu4nBMpUso+TGLsmmQnsPHegCLjvlNGoxdraHBeAdxWlBq4BAgMBAAGjggJXMIICUzAOBgNVHQ8BAf8EBAMCAYYwHwYDVR0jBBgwFoAUSXS7DF66ev4CVO97oMaVxgmAcJYwHQYDVR0OBBYEFBZQF3XOO4qutQhFpKVw4PY3tr5PMAwGA1UdJAQFMAOAAQAwDwYDVR0TAQH/BAUwAwEB/zCBnwYDVR0gBIGXMIGUMAsGCWCGSAFlAgELBTALBglghkgBZQIBCwkwCwYJYIZIAWUCAQsKMAsGCWCGSAFlAgELEjALBglghkgBZQIBCxMwCwYJYIZIAWUCAQsUMAwGCmCGSAFlAwIBAwYwDAYKYIZIAWUDAgEDBzAMBgpghkgBZQMCAQMIMAwGCmCGSAFlAwIBAw0wDAYKYIZIAWUDAgEDETA/BgNVHR8EODA2MDSgMqAwhi5odHRwOi8vY3JsLmRpc2EubWlsL2dldGNybD9Eb0QlMjBSb290JTIwQ0ElMjAyMIH+BggrBgEFBQcBAQSB8TCB7jA/BggrBgEFBQcwAoYzaHR0cDovL2NybC5kaXNhLm1pbC9nZXRJc3N1ZWRUbz9Eb0QlMjBSb290JTIwQ0ElMjAyMCAGCCsGAQUFBzABhhRodHRwOi8vb2NzcC5kaXNhLm1pbDCBiAYIKwYBBQUHMAKGfGxkYXA6Ly9jcmwuZ2RzLmRpc2EubWlsL2NuJTNkRG9EJTIwUm9vdCUyMENBJTIwMiUyY291JTNkUEtJJTJjb3UlM2REb0QlMmNvJTNkVS5TLiUyMEdvdmVybm1lbnQlMmNjJTNkVVM/Y0FDZXJ0aWZpY2F0ZTtiaW5hcnkwDQYJKoZIhvcNAQEFBQADggEBAI6rXFZQ4ld45h9ElYjIECCkHYCkQdIJZ/0vlUP8aV6HPxOX24KNtZXhrn09cHo+LHMf0x+uOteAtv/LLhon3lpEmHqaHJ+TMuh4XBWcgqPjDxn0t8oBOApi8MNIblYAQ5XWDfOQIYUaf+lKaUpwwBsslvYIJlIOf4DcWsUQ1ZtOdL8y4IGiWX2whOIzyynmxrfzEh5CrLO0rGFaAm0uxP/Mhcg6SDKR5JTogCFEiiSAY8tHIeQa5TLHB+MsDaIeAd1rb1uaQcWNlHSUK/HEGTAl5yHIBG68+JU2Wx3Ee8LRPozGGo6Dn8V/2266cQjfNq9j3ktZ3CyEQUElF2m+MbI=", True)
        certs.Add(tCert)

        tCert = New basicCert
        tCert.LoadFromPEM("MIIFjDCCBHSgAwIBAgIBMDANBgkqhkiG9w0BAQUFADBbMQswCQYDVQQGEwJVUzEYMBYGA1UEChMPVS5TLiBHb3Zlcm5tZW50MQwwCgYDVQQLEwNEb0QxDDAKBgNVBAsTA1BLSTEWMBQGA1UEAxMNRG9EIFJvb3QgQ0EgMjAeFw0wOTAxMjYxNjQxMTJaFw0xNTAxMjUxNjQxMTJaMF0xCzAJBgNVBAYTAlVTMRgwFgYDVQQKEw9VLlMuIEdvdmVybm1lbnQxDDAKBgNVBAsTA0RvRDEMMAoGA1UECxMDUEtJMRgwFgYDVQQDEw9ET0QgRU1BSUwgQ0EtMjEwggEiMA0GCSqGSIb3DQEBAQUAA4IBDwAwggEKAoIBAQCa7QjcI6BER5v1w57JO9huz+v5xoNiegyD+Y84foLAjZzRQizLiA5iUSKpgBdYQXoMRps+JahqKKm7Ev38hSvvs1sxT8oVxdO3mEVmBXL2CZpy6Sb/vZAmNQolvbusv9DWOId5YSx70Q7TKvUSP0DkmHNowkmsj9SMChevPkpEqT85DWm7Fg2Gjg7pvlN2eYMfXW6K53HWRcGkzzJySODnEPmxC7XzdPBkGhNAlNITbbIJIVfh3akHV6a9wKSEV765HVFJH3xbxubSI/02VVeIyHlF22PPS2o7Mey1PV1nvLJXpS3V7fxM2DuH0UdzGHRvcFNChm4vwHgWwbm2MoclAgMBAAGjggJXMIICUzAOBgNVHQ8BAf8EBAMCAYYwHwYDVR0jBBgwFoAUSXS7DF66ev4CVO97oMaVxgmAcJYwHQYDVR0OBBYEFFFnhBz/q6exnR2EZISZXdAL171bMAwGA1UdJAQFMAOAAQAwDwYDVR0TAQH/BAUwAwEB/zCBnwYDVR0gBIGXMIGUMAsGCWCGSAFlAgELBTALBglghkgBZQIBCwkwCwYJYIZIAWUCAQsKMAsGCWCGSAFlAgELEjALBglghkgBZQIBCxMwCwYJYIZIAWUCAQsUMAwGCmCGSAFlAwIBAwYwDAYKYIZIAWUDAgEDBzAMBgpghkgBZQMCAQMIMAwGCmCGSAFlAwIBAw0wDAYKYIZIAWUDAgEDETA/BgNVHR8EODA2MDSgMqAwhi5odHRwOi8vY3JsLmRpc2EubWlsL2dldGNybD9Eb0QlMjBSb290JTIwQ0ElMjAyMIH+BggrBgEFBQcBAQSB8TCB7jA/BggrBgEFBQcwAoYzaHR0cDovL2NybC5kaXNhLm1pbC9nZXRJc3N1ZWRUbz9Eb0QlMjBSb290JTIwQ0ElMjAyMCAGCCsGAQUFBzABhhRodHRwOi8vb2NzcC5kaXNhLm1pbDCBiAYIKwYBBQUHMAKGfGxkYXA6Ly9jcmwuZ2RzLmRpc2EubWlsL2NuJTNkRG9EJTIwUm9vdCUyMENBJTIwMiUyY291JTNkUEtJJTJjb3UlM2REb0QlMmNvJTNkVS5TLiUyMEdvdmVybm1lbnQlMmNjJTNkVVM/Y0FDZXJ0aWZpY2F0ZTtiaW5hcnkwDQYJKoZIhvcNAQEFBQADggEBAFhTOpQzdYeeUFzUp6Cvbp95JF1EOJ1iK1L5MLkClj9BHITK6ZyPwMYSSKPbUh+vGPcF3yzkTwcIjJT0QhFl4A4c7EW4btikDk1x4aT3Ovop0RT7w1vzH43GdCPE2sDhlYu7W1mIpub0SEleWnGDpj09i7QAigypEGza0VJn/yRXzHvez+jhINVDrToHAjQ2H03hv6vJz9DepWq2KgWZ/N6yS4gEAZSx3FWkjTIqqD1oSSY4aLsBDco7fxIrj+RxFCRBupH6JoUswHfbmgIwHJUNM+ILX6LaMOH3pJ+WShWDYtHUv9BH7DCo4XK7W17miTetzGoF0on15gCACt/xalM=", True)
        certs.Add(tCert)

        tCert = New basicCert
        tCert.LoadFromPEM("MIIFjDCCBHSgAwIBAgIBNDANBgkqhkiG9w0BAQUFADBbMQswCQYDVQQGEwJVUzEYMBYGA1UEChMPVS5TLiBHb3Zlcm5tZW50MQwwCgYDVQQLEwNEb0QxDDAKBgNVBAsTA1BLSTEWMBQGA1UEAxMNRG9EIFJvb3QgQ0EgMjAeFw0wOTAxMjYyMDI1MDZaFw0xNTAxMjUyMDI1MDZaMF0xCzAJBgNVBAYTAlVTMRgwFgYDVQQKEw9VLlMuIEdvdmVybm1lbnQxDDAKBgNVBAsTA0RvRDEMMAoGA1UECxMDUEtJMRgwFgYDVQQDEw9ET0QgRU1BSUwgQ0EtMjIwggEiMA0GCSqGSIb3DQEBAQUAA4IBDwAwggEKAoIBAQCmAAYlI4D59WDEBgYoBUcuG2cfvrRF5Rw0xvTFutJMaJ1TJNeXv9joB894zproZMUQedNvxx0zm4jDAPHwKfhT/eClMShoyS6MOAeSRbQ/CALL9+4BgS1fSxWx3YDyucD/qe2g9Sebeex7JSslESmr/V8RPGKTl0J5SMCdBtG3IyWZV94GVcoeh5MU9xJDMdEmDm3SRUw44tKa5xKvyUxd48h/H8fKCTnxCU/GoudhgXmZC9KMC2V6uTwYFc4Quy/AZBoyCNGwoBKMEMuzbKRwQKy9VgtUpdTxRjPc7PZRUq8nJy6dVaQd911a+GRoQYlYvS93nSjeDXhfiGf8HLyxAgMBAAGjggJXMIICUzAOBgNVHQ8BAf8EBAMCAYYwHwYDVR0jBBgwFoAUSXS7DF66ev4CVO97oMaVxgmAcJYwHQYDVR0OBBYEFIUvDQqvNQhQCY2bHHCsqP6Jd5RaMAwGA1UdJAQFMAOAAQAwDwYDVR0TAQH/BAUwAwEB/zCBnwYDVR0gBIGXMIGUMAsGCWCGSAFlAgELBTALBglghkgBZQIBCwkwCwYJYIZIAWUCAQsKMAsGCWCGSAFlAgELEjALBglghkgBZQIBCxMwCwYJYIZIAWUCAQsUMAwGCmCGSAFlAwIBAwYwDAYKYIZIAWUDAgEDBzAMBgpghkgBZQMCAQMIMAwGCmCGSAFlAwIBAw0wDAYKYIZIAWUDAgEDETA/BgNVHR8EODA2MDSgMqAwhi5odHRwOi8vY3JsLmRpc2EubWlsL2dldGNybD9Eb0QlMjBSb290JTIwQ0ElMjAyMIH+BggrBgEFBQcBAQSB8TCB7jA/BggrBgEFBQcwAoYzaHR0cDovL2NybC5kaXNhLm1pbC9nZXRJc3N1ZWRUbz9Eb0QlMjBSb290JTIwQ0ElMjAyMCAGCCsGAQUFBzABhhRodHRwOi8vb2NzcC5kaXNhLm1pbDCBiAYIKwYBBQUHMAKGfGxkYXA6Ly9jcmwuZ2RzLmRpc2EubWlsL2NuJTNkRG9EJTIwUm9vdCUyMENBJTIwMiUyY291JTNkUEtJJTJjb3UlM2REb0QlMmNvJTNkVS5TLiUyMEdvdmVybm1lbnQlMmNjJTNkVVM/Y0FDZXJ0aWZpY2F0ZTtiaW5hcnkwDQYJKoZIhvcNAQEFBQADggEBAGdCS8QeqnNmsJRamlD69coAzDIoqUDQOumkXkoD+GDkaLjZc6UlXPJcJm4pHv/xbXUHu7NY8N20Y/MEo4JyifcnAb0SWWAkeAv1A8BBg3p8PUgvfK0NhpUScG5gZLMwS2C3OKsFz0GzjBuVC5lub4mTN3brFRYoEfqREu6/2ukhNF8F459sgvuYHHd8vq4fplxGb/ylbya1oZUyrEwIuaYWQudSKTFQb754XG3/s3j/V8bSKYyljXGWPOTFJmhQb6xFdp6qJcydFQsew5Ec4pCJq8WDhYPyXsERJ651SU6JdAcJMOjzZufWp4QWr556D3rN72BrpnlI1zBG2YxgJ3A=", True)
        certs.Add(tCert)

        tCert = New basicCert
        tCert.LoadFromPEM("MIIFjDCCBHSgAwIBAgIBMTANBgkqhkiG9w0BAQUFADBbMQswCQYDVQQGEwJVUzEYMBYGA1UEChMPVS5TLiBHb3Zlcm5tZW50MQwwCgYDVQQLEwNEb0QxDDAKBgNVBAsTA1BLSTEWMBQGA1UEAxMNRG9EIFJvb3QgQ0EgMjAeFw0wOTAxMjYxNjQzMjRaFw0xNTAxMjUxNjQzMjRaMF0xCzAJBgNVBAYTAlVTMRgwFgYDVQQKEw9VLlMuIEdvdmVybm1lbnQxDDAKBgNVBAsTA0RvRDEMMAoGA1UECxMDUEtJMRgwFgYDVQQDEw9ET0QgRU1BSUwgQ0EtMjMwggEiMA0GCSqGSIb3DQEBAQUAA4IBDwAwggEKAoIBAQC99ClNV5NEAweNBh+u+jw0VjRA57EYf2wlbheFBQUj6fbFUCVPgeQjMEJxaer3uJ73b6zeXar81uCNvGvufZmVIjuzWMaxUhyyqL8xQCIG/o0o0qlQVWoeB3D4pkjJbf2u7L6AbD3PkNQHok6RFAO/V1kS9XTeQ5ZaWrnPuUfof9COsPjY6Us0XsxLF44C8BK/8gRsHRO/qxzeDQnsy5tW7dmQ55alfyZlYcHEm2gkpc3SeSNvwzzBhR5I+T5QcWKgQbpyRKVD46Vybs3Oq9rLhNIavx9uchE/LZkfbbD7BTDO5uwjKmVHH3icDZ9MJHVsdtLVOxdEFrKKKEjXuQ2vAgMBAAGjggJXMIICUzAOBgNVHQ8BAf8EBAMCAYYwHwYDVR0jBBgwFoAUSXS7DF66ev4CVO97oMaVxgmAcJYwHQYDVR0OBBYEFFuWLTGl4faaalxegVE2YR6WJBnRMAwGA1UdJAQFMAOAAQAwDwYDVR0TAQH/BAUwAwEB/zCBnwYDVR0gBIGXMIGUMAsGCWCGSAFlAgELBTALBglghkgBZQIBCwkwCwYJYIZIAWUCAQsKMAsGCWCGSAFlAgELEjALBglghkgBZQIBCxMwCwYJYIZIAWUCAQsUMAwGCmCGSAFlAwIBAwYwDAYKYIZIAWUDAgEDBzAMBgpghkgBZQMCAQMIMAwGCmCGSAFlAwIBAw0wDAYKYIZIAWUDAgEDETA/BgNVHR8EODA2MDSgMqAwhi5odHRwOi8vY3JsLmRpc2EubWlsL2dldGNybD9Eb0QlMjBSb290JTIwQ0ElMjAyMIH+BggrBgEFBQcBAQSB8TCB7jA/BggrBgEFBQcwAoYzaHR0cDovL2NybC5kaXNhLm1pbC9nZXRJc3N1ZWRUbz9Eb0QlMjBSb290JTIwQ0ElMjAyMCAGCCsGAQUFBzABhhRodHRwOi8vb2NzcC5kaXNhLm1pbDCBiAYIKwYBBQUHMAKGfGxkYXA6Ly9jcmwuZ2RzLmRpc2EubWlsL2NuJTNkRG9EJTIwUm9vdCUyMENBJTIwMiUyY291JTNkUEtJJTJjb3UlM2REb0QlMmNvJTNkVS5TLiUyMEdvdmVybm1lbnQlMmNjJTNkVVM/Y0FDZXJ0aWZpY2F0ZTtiaW5hcnkwDQYJKoZIhvcNAQEFBQADggEBAJu3zaC90uq2sNVoUWvocO0ga7GMDdYBQPvIUijyR2JSae1TAZDXORkYOTdD+XOWnO3BfEE6seT1zDd1yizJsq2thiwsmbyH6Gy4gVqqxusCggq4HfrlpswCCjFBZUhKQD2OkUr/Vt6m0I6iGdciLyXM7di5GkyAJLEU3tKda7bWt+JQgW5XeReMAwH9YrK/OGmWUT7loZaMMpENGhOLOPo9I+p63cDEsaPtxV7jhG2W/JKC2tuI4PdnOsgpbBgyoeRD6mNaPp4hEUFVU8snM633R6uvSJq+b1C1I6A83n5oErBoDx9275dLC3YFrAcMyP1twaIl8S5KfooKVLkHk+8=", True)
        certs.Add(tCert)

        tCert = New basicCert
        tCert.LoadFromPEM("MIIFjDCCBHSgAwIBAgIBNTANBgkqhkiG9w0BAQUFADBbMQswCQYDVQQGEwJVUzEYMBYGA1UEChMPVS5TLiBHb3Zlcm5tZW50MQwwCgYDVQQLEwNEb0QxDDAKBgNVBAsTA1BLSTEWMBQGA1UEAxMNRG9EIFJvb3QgQ0EgMjAeFw0wOTAxMjYyMDI2MTRaFw0xNTAxMjUyMDI2MTRaMF0xCzAJBgNVBAYTAlVTMRgwFgYDVQQKEw9VLlMuIEdvdmVybm1lbnQxDDAKBgNVBAsTA0RvRDEMMAoGA1UECxMDUEtJMRgwFgYDVQQDEw9ET0QgRU1BSUwgQ0EtMjQwggEiMA0GCSqGSIb3DQEBAQUAA4IBDwAwggEKAoIBAQClLlh6od7mmlv2AvHV1Nw1I5p7bihkdBpwPJYdzMKfdAQ8DDmSIQgNEk6g1zeo0snGJ50o+lXXshcEGc4yvPB5nvVoqy7MzzcEsvgKZZpJIBQlwbwSaqBCbRsItIehQiKrE5naAgE5H14IV2tg3hN+aGp+QfWJgDh6/Zey0uKWSzaAYrbsJbvQD6ejzVGo99J5VZA0JqPkXM27aCZ0CTeh5q/N5D6ZR/9/wke8ZYS6MimjDvDColt66rJKfQvGw26svRB/T6l2Oj0CASwqMLT3yKDSmDp8CNBaiQ+1ioL6DTAeftbRx7ZDJ7EoqQzjswd432JkmkWMTs2vDq6cWDbfAgMBAAGjggJXMIICUzAOBgNVHQ8BAf8EBAMCAYYwHwYDVR0jBBgwFoAUSXS7DF66ev4CVO97oMaVxgmAcJYwHQYDVR0OBBYEFFSqcyrHs3fqzSJAeUh7EfunmSKCMAwGA1UdJAQFMAOAAQAwDwYDVR0TAQH/BAUwAwEB/zCBnwYDVR0gBIGXMIGUMAsGCWCGSAFlAgELBTALBglghkgBZQIBCwkwCwYJYIZIAWUCAQsKMAsGCWCGSAFlAgELEjALBglghkgBZQIBCxMwCwYJYIZIAWUCAQsUMAwGCmCGSAFlAwIBAwYwDAYKYIZIAWUDAgEDBzAMBgpghkgBZQMCAQMIMAwGCmCGSAFlAwIBAw0wDAYKYIZIAWUDAgEDETA/BgNVHR8EODA2MDSgMqAwhi5odHRwOi8vY3JsLmRpc2EubWlsL2dldGNybD9Eb0QlMjBSb290JTIwQ0ElMjAyMIH+BggrBgEFBQcBAQSB8TCB7jA/BggrBgEFBQcwAoYzaHR0cDovL2NybC5kaXNhLm1pbC9nZXRJc3N1ZWRUbz9Eb0QlMjBSb290JTIwQ0ElMjAyMCAGCCsGAQUFBzABhhRodHRwOi8vb2NzcC5kaXNhLm1pbDCBiAYIKwYBBQUHMAKGfGxkYXA6Ly9jcmwuZ2RzLmRpc2EubWlsL2NuJTNkRG9EJTIwUm9vdCUyMENBJTIwMiUyY291JTNkUEtJJTJjb3UlM2REb0QlMmNvJTNkVS5TLiUyMEdvdmVybm1lbnQlMmNjJTNkVVM/Y0FDZXJ0aWZpY2F0ZTtiaW5hcnkwDQYJKoZIhvcNAQEFBQADggEBACz4q33WH1H14dhSBE4yGV1/DYK28wj/u/Hi9Qw2ryUhEwu0Hoo70Y9mXltJdSsDjarlFqFXsOKnAO0teebieGK0PstbLYOJ3ImKL/rcZ/POU1Eb1LfO4IheHGj7QF4S87B9lSAnoJ44KDnFR2uAAxO+byzz6v4JzbIt65ciXQ/ZnVDOhuBunxSSvrE1V5NTs53sUJdQufY+cmB1SIZSpBQMnzxirh/goDmlJTHn6QGRfJsDDj6NbCkiqMOOEPJDxq9dKVaXSpbmeYbeVJiNZiNxoOrIKJu5XNR9QFz37ldKNJCJmZTRbsko0MW46qwvGHDMrJF+kH2f9goMXgvKR1g=", True)
        certs.Add(tCert)

        ' The next entries are given only Subject, Issuer and Thumbprint. A store certificate
        ' matches them by thumbprint, compared without regard to letter case, or by issuer and
        ' subject, which is enough on its own whenever hasSerial is False for the entry.
        tCert = New basicCert
        tCert.Subject = "OU=Entrust, OU=FBCA, O=U.S. Government, C=US"
        tCert.Issuer = "CN=Common Policy, OU=FBCA, O=U.S. Government, C=us"
        tCert.Thumbprint = "0A0E46657F4148DF2D1C6778EA9308A8CA41989F"
        certs.Add(tCert)

        tCert = New basicCert
        tCert.Subject = "CN=DoD CLASS 3 Root CA, OU=PKI, OU=DoD, O=U.S. Government, C=US"
        tCert.Issuer = "CN=DoD Interoperability Root CA 1, OU=PKI, OU=DoD, O=U.S. Government, C=US"
        tCert.Thumbprint = "1D6BFB23D607AD08684384436CB175B50A88B69E"
        certs.Add(tCert)

        tCert = New basicCert
        tCert.Subject = "CN=DoD Root CA 2, OU=PKI, OU=DoD, O=U.S. Government, C=US"
        tCert.Issuer = "CN=DoD Interoperability Root CA 1, OU=PKI, OU=DoD, O=U.S. Government, C=US"
        tCert.Thumbprint = "EEA68FC8701E41E6429A341AE4162BBDA634F7F4"
        certs.Add(tCert)


        tCert = New basicCert
        tCert.Subject = "OU=Entrust, OU=FBCA, O=U.S. Government, C=US"
        tCert.Issuer = "OU=Entrust, OU=FBCA, O=U.S. Government, C=US"
        tCert.Thumbprint = "9879AFEFC400D5BA0A00E51B04E5844B67AECC35"
        certs.Add(tCert)

        tCert = New basicCert
        tCert.Subject = "CN=DoD Interoperability Root CA 1, OU=PKI, OU=DoD, O=U.S. Government, C=US"
        tCert.Issuer = "OU=Entrust, OU=FBCA, O=U.S. Government, C=US"
        tCert.Thumbprint = "DC92F91BAB283472023B32178504E19BF7D9A94C"
        certs.Add(tCert)

        ' This is the entry that /KEEPCP leaves out; when present it matches by its thumbprint or
        ' by the self-signed issuer and subject pair.
        If Not keepCP Then
            tCert = New basicCert
            tCert.Subject = "CN=Common Policy, OU=FBCA, O=U.S. Government, C=us"
            tCert.Issuer = "CN=Common Policy, OU=FBCA, O=U.S. Government, C=us"
            tCert.Thumbprint = "CB44A097857C45FA187ED952086CB9841F2D51B5"
            certs.Add(tCert)
        End If


        ' currCert serves as the loop variable of both the debug listing and the inner match loop;
        ' the object created here is replaced by the first iteration of either loop.
        Dim currCert As New basicCert

        ' Prints each entry through Display, then waits for ENTER unless /S was given, all before
        ' any store is opened.
        If _debug Then
            ' The count includes the optional Common Policy entry. For example, it prints 14
            ' without /KEEPCP and 13 with it.
            System.Console.WriteLine("DEBUG: The following " & certs.Count.ToString & " certificates will be removed:")
            For Each currCert In certs
                currCert.Display()
            Next

            If Not silent Then
                System.Console.WriteLine("Press <ENTER> to continue...")
                System.Console.In.ReadLine()
            End If

        End If

        ' The two lists fix the search order: LocalMachine first, then CurrentUser, and within
        ' each the seven stores in the order added here, giving fourteen store visits. Disallowed
        ' is not among them, so certificates this run adds to Disallowed are never picked up and
        ' removed again by the search.
        Try
            appliesToStore.Add(StoreName.Root)
            appliesToStore.Add(StoreName.CertificateAuthority)
            appliesToStore.Add(StoreName.My)
            appliesToStore.Add(StoreName.AddressBook)
            appliesToStore.Add(StoreName.AuthRoot)
            appliesToStore.Add(StoreName.TrustedPeople)
            appliesToStore.Add(StoreName.TrustedPublisher)

            applyToLocations.Add(StoreLocation.LocalMachine)
            applyToLocations.Add(StoreLocation.CurrentUser)

        Catch ex As Exception
            ' On failure here the run stops before any search: the message and optional stack
            ' trace are shown, the prompt waits unless /S, and ExitCode is set to 1 before End.
            System.Console.WriteLine("FATAL ERROR: Accessing certificate stores: " & ex.Message)
            If _debug Then
                System.Console.WriteLine("DEBUG: " & ex.StackTrace)
            End If
            If Not silent Then
                System.Console.WriteLine()
                System.Console.WriteLine("Press <ENTER> to continue...")
                System.Console.In.ReadLine()
            End If
            System.Environment.ExitCode = 1
            End
        End Try

        System.Console.WriteLine()
        System.Console.WriteLine()
        System.Console.WriteLine("Starting to search for certificates...")

        System.Console.WriteLine()

        ' Two failure flags with different effects. errors is set by any failed add and by a
        ' removal that fails with anything other than a CryptographicException, and alone decides
        ' the exit code. _removingError is set by every failure, including access-denied removals
        ' and store open or close errors, and only triggers the closing privilege warning. For
        ' example, a removal refused with a CryptographicException sets _removingError only, so
        ' the run prints the warning and can still exit with 0.
        Dim errors As Boolean = False
        Dim _removingError As Boolean = False
        Dim removeCert As Boolean = False
        ' Counts store certificates examined over all visited stores and is printed only in debug
        ' mode. A certificate present in several stores is counted once per store; for example two
        ' stores of 40 and 60 certificates give 100.
        Dim certCTR As Integer = 0

        ' Decides whether a line break is written before the first FOUND line, so the match starts
        ' below the Searching... text, and whether the store is closed off with "certificates not
        ' found.".
        Dim _firstFound As Boolean = False

        ' Outer loop over the two locations, inner loop over the seven stores; each pair gets its
        ' own store object, opened once, searched, changed and closed before the next pair.
        For Each location As StoreLocation In applyToLocations

            For Each sStore As StoreName In appliesToStore
                ' Reset for each store, so the empty-store message is decided per store rather
                ' than per run.
                _firstFound = False

                Dim findCerts = New X509Certificate2Collection()
                ' The parameterless store object keeps storeWorker from being Nothing, so the
                ' catch message and the Close call after the match loop always have an object to
                ' work on.
                Dim storeWorker = New X509Store()

                Try

                    storeWorker = New X509Store(sStore, location)
                    ' ReadWrite Or MaxAllowed opens the store with the highest access the process
                    ' has; Mono opens it read-only without ReadWrite. Without administrative rights
                    ' the LocalMachine stores still open and can be searched and listed, but Remove
                    ' on them then fails.
                    storeWorker.Open(OpenFlags.ReadWrite Or OpenFlags.MaxAllowed)
                    ' findCerts takes a copy, so the removals below do not change the list walked.
                    ' If opening fails, findCerts stays the empty collection created above. The
                    ' match loop below is then skipped for this store, and the store is reported
                    ' as "certificates not found".
                    findCerts.AddRange(storeWorker.Certificates)

                    ' Written without a line end: the line is finished either by the blank
                    ' WriteLine before the first match or by "certificates not found." after the
                    ' loop.
                    Console.Write("Searching the " & storeWorker.Location.ToString & " " & storeWorker.Name & " certificate store...")

                Catch ex As Exception
                    ' An open failure sets _removingError but not errors, so it affects only the
                    ' closing warning, not the exit code.
                    Console.Write("Opening the " & storeWorker.Location.ToString & " " & storeWorker.Name & " certificate store...")
                    System.Console.WriteLine("ERROR: " & ex.Message)
                    If _debug Then
                        System.Console.WriteLine("DEBUG: " & ex.StackTrace)
                    End If
                    _removingError = True
                End Try

                Dim currX509Cert As X509Certificate2

                ' Every store certificate is compared with every entry, so a store of 150
                ' certificates with the fourteen default entries means 2,100 comparisons.
                For Each currX509Cert In findCerts

                    certCTR = certCTR + 1

                    For Each currCert In certs

                        ' removeCert is reset for each entry, so the decision below is made for
                        ' this one store certificate and this one entry alone.
                        removeCert = False

                        ' The thumbprint test comes first and wins over the issuer and subject
                        ' test; both sides are upper-cased, so the letter case of the hex strings
                        ' in the entries does not matter.
                        If currCert.Thumbprint.ToUpper = currX509Cert.Thumbprint.ToUpper Then

                            ' Ends the Searching... line before the first match of this store;
                            ' later matches follow on their own lines.
                            If Not _firstFound Then
                                System.Console.WriteLine()
                            End If

                            If _debug Then
                                System.Console.WriteLine("----------------------------" & vbCrLf & "DEBUG: Found matching thumbprint: " & _
                                                         currCert.Thumbprint.ToUpper)
                            End If

                            removeCert = True
                        ElseIf currCert.Issuer.ToUpper = currX509Cert.Issuer.ToUpper And _
                        currCert.Subject.ToUpper = currX509Cert.Subject.ToUpper Then

                            ' Issuer and subject are compared as whole strings, upper-cased, so
                            ' C=us and C=US are equal but the order and spacing of the name parts
                            ' must match exactly. An entry with hasSerial then also needs the same
                            ' serial, compared upper-cased too; an entry without it matches on
                            ' issuer and subject alone.
                            If currCert.hasSerial Then
                                If currCert.Serial.ToUpper = currX509Cert.SerialNumber.ToUpper Then

                                    If Not _firstFound Then
                                        System.Console.WriteLine()
                                    End If

                                    If _debug Then
                                        System.Console.WriteLine("----------------------------")
                                        System.Console.WriteLine("DEBUG: Found matching Issuer/Subject/Serial: ")
                                        currCert.Display()
                                    End If

                                    removeCert = True
                                End If
                            Else

                                If Not _firstFound Then
                                    System.Console.WriteLine()
                                End If

                                If _debug Then
                                    System.Console.WriteLine("----------------------------")
                                    System.Console.WriteLine("DEBUG: Found matching Issuer/Subject: ")
                                    System.Console.WriteLine("       Issuer: " & currCert.Issuer)
                                    System.Console.WriteLine("      Subject: " & currCert.Subject)
                                End If

                                removeCert = True
                            End If
                        End If

                        ' Reported in every mode, including /LIST, and _firstFound is set so the
                        ' store is not later reported as empty.
                        If removeCert Then
                            System.Console.WriteLine("* FOUND Certificate: " & currX509Cert.Subject)
                            System.Console.WriteLine("             Issuer: " & currX509Cert.Issuer)
                            System.Console.WriteLine("         Thumbprint: " & currX509Cert.Thumbprint.ToUpper & " Serial: " & currX509Cert.SerialNumber)
                            _firstFound = True
                            ' In list mode nothing below runs, so the store is only read.
                            If Not _listCerts Then

                                ' A match goes to Disallowed first when /DISALLOW was given or
                                ' when the store certificate's issuer and subject both equal the
                                ' self-signed Common Policy name, and in neither case when its
                                ' serial is one of the two listed. For example, without /DISALLOW
                                ' a self-signed Common Policy certificate with another serial is
                                ' copied to Disallowed and then removed, while one with a listed
                                ' serial is only removed. These comparisons use the raw strings
                                ' with no ToUpper, unlike the match above.
                                If (_untrusteMSRoot Or _
                                    ("CN=Common Policy, OU=FBCA, O=U.S. Government, C=us" = currX509Cert.Issuer And _
                                    "CN=Common Policy, OU=FBCA, O=U.S. Government, C=us" = currX509Cert.Subject)) AndAlso Not _
                                    (currX509Cert.SerialNumber = "293647AAE38AAC864A2356F2CAB761AF" Or currX509Cert.SerialNumber = "610A087B000100000026") Then
                                    ' We don't allow jam rejection of any of the common policy certs who chain in CAC certs.
                                    System.Console.WriteLine("Disallowing Certificate:")
                                    ' Each Disallowed add is in its own Try, so a failure in
                                    ' CurrentUser does not prevent the LocalMachine attempt, and
                                    ' neither stops the removal that follows. addCertToStore has
                                    ' already printed the outcome, so these handlers only record
                                    ' it in both flags.
                                    Try
                                        addCertToStore(currX509Cert, StoreName.Disallowed, StoreLocation.CurrentUser)

                                    Catch ex As Exception
                                        _removingError = True
                                        errors = True
                                    End Try

                                    Try
                                        addCertToStore(currX509Cert, StoreName.Disallowed, StoreLocation.LocalMachine)

                                    Catch ex As Exception
                                        _removingError = True
                                        errors = True
                                    End Try
                                End If

                                ' Removal goes through storeWorker, the store opened for this
                                ' search, so the certificate is removed from the store and
                                ' location it was found in.
                                Console.Write("Removing Certificate...")

                                Try
                                    storeWorker.Remove(currX509Cert)

                                    System.Console.WriteLine("SUCCESSFUL")

                                Catch ex As System.Security.Cryptography.CryptographicException
                                    ' A CryptographicException is treated as missing rights and
                                    ' sets only _removingError, leaving the exit code unchanged;
                                    ' any other exception also sets errors and makes the run exit
                                    ' with 1.
                                    System.Console.WriteLine("ACCESS DENIED")
                                    System.Console.WriteLine("NOTE: This utility needs to be run with administrative privileges to perform this action.")
                                    _removingError = True
                                Catch ex As Exception
                                    System.Console.WriteLine("FAILED!  ERROR: " & ex.Message)
                                    _removingError = True
                                    errors = True
                                End Try
                            End If
                        End If
                    Next
                Next

                ' Close runs for every visited store, including one whose Open failed; a failure
                ' here only adds to the privilege warning.
                Try
                    storeWorker.Close()
                Catch ex As Exception
                    Console.Write("ERROR: Closing the certificate store.")
                    System.Console.WriteLine("ERROR: " & ex.Message)
                    _removingError = True
                End Try

                ' Completes the Searching... or Opening... line when this store produced no match,
                ' including after an open failure.
                If Not _firstFound Then
                    System.Console.WriteLine("certificates not found.")
                End If

            Next
        Next

        If _debug Then
            System.Console.WriteLine()
            ' Printed once, after all fourteen store visits, with the total from certCTR.
            System.Console.WriteLine("DEBUG: Done looking through " & certCTR.ToString & " certificates.")
            System.Console.WriteLine()
        End If

        ' The add pass runs only after every store has been searched, and not at all in list mode.
        ' Its steps run in a fixed order: the root into both Root stores unless /NODODROOT, the
        ' two Common Policy certificates into both Disallowed stores unless /NOCPDISALLOW, then
        ' the cross-certificate into both Disallowed stores. Every call has its own Try, so one
        ' failed add never stops the next.
        If Not _listCerts Then

            If Not _noDoDRoot2 Then
                'Adding DoDRoot2 CA to trust stores.
                System.Console.WriteLine()
                System.Console.WriteLine("Adding DoD Root to Certitificate Stores...")
                System.Console.WriteLine()
                Try
                    ' No label is passed, so addB64toStore names the certificate by its
                    ' ShortSubject in the progress line; the same base64 is then added to the
                    ' LocalMachine Root store.
                    addB64toStore("MIIDcDCCAligAwIBAgIBBTANBgkqhkiG9w0BAQUFADBbMQswCQYDVQQGEwJVUzEYMBYGA1UEChMPVS5TLiBHb3Zlcm5tZW50MQwwCgYDVQQLEwNEb0QxDDAKBgNVBAsTA1BLSTEWMBQGA1UEAxMNRG9EIFJvb3QgQ0EgMjAeFw0wNDEyMTMxNTAwMTBaFw0yOTEyMDUxNTAwMTBaMFsxCzAJBgNVBAYTAlVTMRgwFgYDVQQKEw9VLlMuIEdvdmVybm1lbnQxDDAKBgNVBAsTA0RvRDEMMAoGA1UECxMDUEtJMRYwFAYDVQQDEw1Eb0QgUm9vdCBDQSAyMIIBIjANBgkqhkiG9w0BAQEFAAOCAQ8AMIIBCgKCAQEAwCzB9o07rP8/PNZxvrh0IgfscEEV/KtA4weqwcPYn/7aTDq/P8jYKHtLNgHArEUlw9IOCo+FGGQQPRoTcCpvjtfcjZOzQQ84Ic2tq8I9KgXTVxE3Dc2MUfmT48xGSSGOFLTNyxQ+OM1yMe6rEvJl6jQuVl3/7mN1y226kTT8nvP0LRy+UMRC31mI/2qz+qhsPctWcXEFlrufgOWARVlnQbDrw61gpIB1BhecDvRD4JkOG/t/9bPMsoGCsf0ywbi+QaRktWA6WlEwjM7eQSwZR1xJEGS5dKmHQa99brrBuKG/ZTE6BGf5tbuOkooAY7ix5ow4X4P/UNU7ol1rshDMYwIDAQABoz8wPTAdBgNVHQ4EFgQUSXS7DF66ev4CVO97oMaVxgmAcJYwCwYDVR0PBAQDAgGGMA8GA1UdEwEB/wQFMAMBAf8wDQYJKoZIhvcNAQEFBQADggEBAJiRjT+JyLv1wGlzKTs1rLqzCHY9cAmS6YREIQF9FHYb7lFsHY0VNy17MWn0mkS4r0bMNPojywMnGdKDIXUr5+AbmSbchECV6KjSzPZYXGbvP0qXEIIdugqi3VsGK52nZE7rLgE1pLQ/E61V5NVzqGmbEfGY8jEeb0DU+HifjpGgb3AEkGaqBivO4XqStX3h4NGW56E6LcyxnR8FRO2HmdNNGnA5wQQM5X7Z8a/XIA7xInolpHOZzD+kByeWqKKV7YK5FtOeC4fCwfKI9WLfaN/HvGlR7bFc3FRUKQ8JOZqsA8HbDE2ubwp6Fknxv5HSOJTT9pUst2zJQraNypCNhdk=", _
                           StoreName.Root, StoreLocation.CurrentUser, , _forceAdd)
                Catch ex As Exception
                    ' addB64toStore has already printed the outcome and closed its store before
                    ' rethrowing; catching here records the failure in both flags and lets the run
                    ' continue.
                    _removingError = True
                    errors = True
                End Try

                Try
                    addB64toStore("MIIDcDCCAligAwIBAgIBBTANBgkqhkiG9w0BAQUFADBbMQswCQYDVQQGEwJVUzEYMBYGA1UEChMPVS5TLiBHb3Zlcm5tZW50MQwwCgYDVQQLEwNEb0QxDDAKBgNVBAsTA1BLSTEWMBQGA1UEAxMNRG9EIFJvb3QgQ0EgMjAeFw0wNDEyMTMxNTAwMTBaFw0yOTEyMDUxNTAwMTBaMFsxCzAJBgNVBAYTAlVTMRgwFgYDVQQKEw9VLlMuIEdvdmVybm1lbnQxDDAKBgNVBAsTA0RvRDEMMAoGA1UECxMDUEtJMRYwFAYDVQQDEw1Eb0QgUm9vdCBDQSAyMIIBIjANBgkqhkiG9w0BAQEFAAOCAQ8AMIIBCgKCAQEAwCzB9o07rP8/PNZxvrh0IgfscEEV/KtA4weqwcPYn/7aTDq/P8jYKHtLNgHArEUlw9IOCo+FGGQQPRoTcCpvjtfcjZOzQQ84Ic2tq8I9KgXTVxE3Dc2MUfmT48xGSSGOFLTNyxQ+OM1yMe6rEvJl6jQuVl3/7mN1y226kTT8nvP0LRy+UMRC31mI/2qz+qhsPctWcXEFlrufgOWARVlnQbDrw61gpIB1BhecDvRD4JkOG/t/9bPMsoGCsf0ywbi+QaRktWA6WlEwjM7eQSwZR1xJEGS5dKmHQa99brrBuKG/ZTE6BGf5tbuOkooAY7ix5ow4X4P/UNU7ol1rshDMYwIDAQABoz8wPTAdBgNVHQ4EFgQUSXS7DF66ev4CVO97oMaVxgmAcJYwCwYDVR0PBAQDAgGGMA8GA1UdEwEB/wQFMAMBAf8wDQYJKoZIhvcNAQEFBQADggEBAJiRjT+JyLv1wGlzKTs1rLqzCHY9cAmS6YREIQF9FHYb7lFsHY0VNy17MWn0mkS4r0bMNPojywMnGdKDIXUr5+AbmSbchECV6KjSzPZYXGbvP0qXEIIdugqi3VsGK52nZE7rLgE1pLQ/E61V5NVzqGmbEfGY8jEeb0DU+HifjpGgb3AEkGaqBivO4XqStX3h4NGW56E6LcyxnR8FRO2HmdNNGnA5wQQM5X7Z8a/XIA7xInolpHOZzD+kByeWqKKV7YK5FtOeC4fCwfKI9WLfaN/HvGlR7bFc3FRUKQ8JOZqsA8HbDE2ubwp6Fknxv5HSOJTT9pUst2zJQraNypCNhdk=", _
                           StoreName.Root, StoreLocation.LocalMachine, , _forceAdd)
                Catch ex As Exception
                    _removingError = True
                    errors = True
                End Try
                System.Console.WriteLine()
            End If

            If Not _noCPDisallow Then
                System.Console.WriteLine()
                System.Console.WriteLine("Untrusting the Common Policy Root Certitificates...")
                System.Console.WriteLine()
                'Untrust CP 1st cert

                Try
                    ' The label replaces ShortSubject in the progress message. CurrentUser is
                    ' written first, then LocalMachine, as separate stores, so a LocalMachine
                    ' refusal does not undo the CurrentUser add made just before.
                    addB64toStore("MIIDoTCCAomgAwIBAgIQKTZHquOKrIZKI1byyrdhrzANBgkqhkiG9w0BAQUFADBOMQswCQYDVQQGEwJ1czEYMBYGA1UEChMPVS5TLiBHb3Zlcm5tZW50MQ0wCwYDVQQLEwRGQkNBMRYwFAYDVQQDEw1Db21tb24gUG9saWN5MB4XDTA3MTAxNTE1NTgwMFoXDTI3MTAxNTE2MDgwMFowTjELMAkGA1UEBhMCdXMxGDAWBgNVBAoTD1UuUy4gR292ZXJubWVudDENMAsGA1UECxMERkJDQTEWMBQGA1UEAxMNQ29tbW9uIFBvbGljeTCCASIwDQYJKoZIhvcNAQEBBQADggEPADCCAQoCggEBAJeNvTMn5K1b+3i9L0dHbsd46ZOcpN7JHP0vGzk4rEcXwH53KQA7Ax9oD81Npe53uCxiazH2+nIJfTApBnznfKM9hBiKHa4skqgf6F5PjY7rPxr4nApnnbBnTfAu0DDew5SwoM8uCjR/VAnTNr2kSVdSc+md/uRIeUYbW40y5KVIZPMiDZKdCBW/YDyD90ciJSKtKXG3d+8XyaK2lF7IMJCkFEhcVlcLQUwF1CpMP64Sm1kRdXAHImktLNMxzJJ+zM2kfpRHqpwJCPZLr1LoakCRxVW9QLHIbVeGlRfmH3O+Ry4+i0wXubklHKVSFzYIWcBCvgortFZRPBtVyYyQd+sCAwEAAaN7MHkwDgYDVR0PAQH/BAQDAgEGMA8GA1UdEwEB/wQFMAMBAf8wHQYDVR0OBBYEFC9Yl9ipBZilVh/72at17wI8NjTHMBIGCSsGAQQBgjcVAQQFAgMBAAEwIwYJKwYBBAGCNxUCBBYEFHa3YJbdFFYprHWF03BjwbxHhhyLMA0GCSqGSIb3DQEBBQUAA4IBAQBgrvNIFkBypgiIybxHLCRLXaCRc+1leJDwZ5B6pb8KrbYq+Zln34PFdx80CTj5fp5B4Ehg/uKqXYeI6oj9XEWyyWrafaStsU+/HA2fHprA1RRzOCuKeEBuMPdi4c2Z/FFpZ2wR3bgQo2jeJqVW/TZsN5hs++58PGxrcD/3SDcJjwtCga1GRrgLgwb0Gzigf0/NC++DiYeXHIowZ9z9VKEDfgHLhUyxCynDvux84T8PCVI8L6eaSP436REGWOE2QYrEtr+O3c5Ks7wawM36GpnScZv6z7zyxFSjiDV2zBssRm8MtNHDYXaSdBHqS4CNHIkRi+xb/xfJSPzn4AYR4oRe", _
                               StoreName.Disallowed, StoreLocation.CurrentUser, "Common Policy (1st)", _forceAdd)
                Catch ex As Exception
                    _removingError = True
                    errors = True
                End Try

                Try
                    addB64toStore("MIIDoTCCAomgAwIBAgIQKTZHquOKrIZKI1byyrdhrzANBgkqhkiG9w0BAQUFADBOMQswCQYDVQQGEwJ1czEYMBYGA1UEChMPVS5TLiBHb3Zlcm5tZW50MQ0wCwYDVQQLEwRGQkNBMRYwFAYDVQQDEw1Db21tb24gUG9saWN5MB4XDTA3MTAxNTE1NTgwMFoXDTI3MTAxNTE2MDgwMFowTjELMAkGA1UEBhMCdXMxGDAWBgNVBAoTD1UuUy4gR292ZXJubWVudDENMAsGA1UECxMERkJDQTEWMBQGA1UEAxMNQ29tbW9uIFBvbGljeTCCASIwDQYJKoZIhvcNAQEBBQADggEPADCCAQoCggEBAJeNvTMn5K1b+3i9L0dHbsd46ZOcpN7JHP0vGzk4rEcXwH53KQA7Ax9oD81Npe53uCxiazH2+nIJfTApBnznfKM9hBiKHa4skqgf6F5PjY7rPxr4nApnnbBnTfAu0DDew5SwoM8uCjR/VAnTNr2kSVdSc+md/uRIeUYbW40y5KVIZPMiDZKdCBW/YDyD90ciJSKtKXG3d+8XyaK2lF7IMJCkFEhcVlcLQUwF1CpMP64Sm1kRdXAHImktLNMxzJJ+zM2kfpRHqpwJCPZLr1LoakCRxVW9QLHIbVeGlRfmH3O+Ry4+i0wXubklHKVSFzYIWcBCvgortFZRPBtVyYyQd+sCAwEAAaN7MHkwDgYDVR0PAQH/BAQDAgEGMA8GA1UdEwEB/wQFMAMBAf8wHQYDVR0OBBYEFC9Yl9ipBZilVh/72at17wI8NjTHMBIGCSsGAQQBgjcVAQQFAgMBAAEwIwYJKwYBBAGCNxUCBBYEFHa3YJbdFFYprHWF03BjwbxHhhyLMA0GCSqGSIb3DQEBBQUAA4IBAQBgrvNIFkBypgiIybxHLCRLXaCRc+1leJDwZ5B6pb8KrbYq+Zln34PFdx80CTj5fp5B4Ehg/uKqXYeI6oj9XEWyyWrafaStsU+/HA2fHprA1RRzOCuKeEBuMPdi4c2Z/FFpZ2wR3bgQo2jeJqVW/TZsN5hs++58PGxrcD/3SDcJjwtCga1GRrgLgwb0Gzigf0/NC++DiYeXHIowZ9z9VKEDfgHLhUyxCynDvux84T8PCVI8L6eaSP436REGWOE2QYrEtr+O3c5Ks7wawM36GpnScZv6z7zyxFSjiDV2zBssRm8MtNHDYXaSdBHqS4CNHIkRi+xb/xfJSPzn4AYR4oRe", _
                               StoreName.Disallowed, StoreLocation.LocalMachine, "Common Policy (1st)", _forceAdd)
                Catch ex As Exception
                    _removingError = True
                    errors = True
                End Try

                'Untrust CP 2nd cert
                'Going into LocalMachine and CurrentUser\Disallowed

                Try
                    ' The pieces are joined with & before the call, so addB64toStore receives one
                    ' base64 string, the same as for the single-line certificates.
                    addB64toStore("MIIGnjCCBYagAwIBAgIKYQoIewABAAAAJjANBgkqhkiG9w0BAQUFADBOMQswCQYDVQQG" & _
                                  "EwJ1czEYMBYGA1UEChMPVS5TLiBHb3Zlcm5tZW50MQ0wCwYDVQQLEwRGQkNBMRYwFAYD" & _
                                  "VQQDEw1Db21tb24gUG9saWN5MB4XDTA3MTAxNTE1NTgwMFoXDTEwMTAwNjE4NTM1Nlow" & _
                                  "TjELMAkGA1UEBhMCdXMxGDAWBgNVBAoTD1UuUy4gR292ZXJubWVudDENMAsGA1UECxME" & _
                                  "RkJDQTEWMBQGA1UEAxMNQ29tbW9uIFBvbGljeTCCASIwDQYJKoZIhvcNAQEBBQADggEP" & _
                                  "ADCCAQoCggEBAM8mfLBpTHcAyvTjdBmU+1phr2LkvcMA5SSjASag1Nbj0fmmeO/r9AGS" & _
                                  "qDCQL8ozo2iCICXUN7LtGSC3KRazC1k4B0RBYQiRX3FCxWQqKS5GugwypRMl49nevfjJ" & _
                                  "E5CKVxG1V0h4OLUn0ayFyir4QPglf51CIOFz20X901qav91H7j4+SRgA5Pa+XIgteCgH" & _
                                  "rl7S1pvmvfwsuifzlr4w/iD499moD3hxx1MjzbCsf0eMz3EmwRrDMCSeCNNYdCXyFt+w" & _
                                  "0II3NWiZieG9BKBOlmKewWO0GlFS/MneL/he9X2MbxtBgU27KFOum2E/Kerc0LepUx2u" & _
                                  "9aqW1lx3k1YqSVMCAwEAAaOCA3wwggN4MF0GA1UdIARWMFQwDAYKYIZIAWUDAgEDBjAM" & _
                                  "BgpghkgBZQMCAQMHMAwGCmCGSAFlAwIBAwgwDAYKYIZIAWUDAgEDDTAMBgpghkgBZQMC" & _
                                  "AQMQMAwGCmCGSAFlAwIBAxEwgecGCCsGAQUFBwELBIHaMIHXME0GCCsGAQUFBzAFhkFo" & _
                                  "dHRwOi8vZnBraWEuZ3NhLmdvdi9Db21tb25Qb2xpY3kvQ0FjZXJ0c0lzc3VlZEJ5Q29t" & _
                                  "bW9uUG9saWN5LnA3YzCBhQYIKwYBBQUHMAWGeWxkYXA6Ly9mcGtpYS5nc2EuZ292L291" & _
                                  "PUNvbW1vbiUyMFBvbGljeSxvdT1GQkNBLG89VS5TLiUyMEdvdmVybm1lbnQsYz1VUz9j" & _
                                  "QUNlcnRpZmljYXRlO2JpbmFyeSxjcm9zc0NlcnRpZmljYXRlUGFpcjtiaW5hcnkwDgYD" & _
                                  "VR0PAQH/BAQDAgEGMB0GA1UdDgQWBBQeLEv57GamHpJfh3kD7dXClbeVgzASBgkrBgEE" & _
                                  "AYI3FRYEBQIDAQAAMB8GA1UdIwQYMBaAFC9Yl9ipBZilVh/72at17wI8NjTHMIG5BgNV" & _
                                  "HR8EgbEwga4wgauggaiggaWGNWh0dHA6Ly9mcGtpYS5nc2EuZ292L0NvbW1vblBvbGlj" & _
                                  "eS9Db21tb25Qb2xpY3koMSkuY3JshmxsZGFwOi8vZnBraWEuZ3NhLmdvdi9jbj1Db21t" & _
                                  "b24lMjBQb2xpY3koMSksb3U9RkJDQSxvPVUuUy4lMjBHb3Zlcm5tZW50LGM9VVM/Y2Vy" & _
                                  "dGlmaWNhdGVSZXZvY2F0aW9uTGlzdDtiaW5hcnkwgdwGCCsGAQUFBwEBBIHPMIHMMEIG" & _
                                  "CCsGAQUFBzAChjZodHRwOi8vZnBraWEuZ3NhLmdvdi9Db21tb25Qb2xpY3kvQ29tbW9u" & _
                                  "UG9saWN5Um9vdC5wN2MwgYUGCCsGAQUFBzAChnlsZGFwOi8vZnBraWEuZ3NhLmdvdi9j" & _
                                  "bj1Db21tb24lMjBQb2xpY3ksb3U9RkJDQSxvPVUuUy4lMjBHb3Zlcm5tZW50LGM9VVM/" & _
                                  "Y0FDZXJ0aWZpY2F0ZTtiaW5hcnksY3Jvc3NDZXJ0aWZpY2F0ZVBhaXI7YmluYXJ5MB0G" & _
                                  "CSsGAQQBgjcUAgQQHg4AQwByAG8AcwBzAEMAQTAPBgNVHRMBAf8EBTADAQH/MA0GCSqG" & _
                                  "SIb3DQEBBQUAA4IBAQBRINTj83bxesqX/d6dUsNkslMDMS5L2bsJA08rGkDLol7Wk+yo" & _
                                  "2iJHTGFwGx7d7rRq8+CxK/8ZdQUhpoXCDTvOdgZHzn+YXHwZAiYKmpU+0H7wThydyIUs" & _
                                  "7Y7uc2DiA/VzheEzTNNzSZaotORbnsPkvQjlUsH0hdX8XoDOy95ByzT64AEXspih6NtL" & _
                                  "AqblLpYjvt2zCZYY48nHBtlT3W/omQ3D7jnZ75dvdycypEydXSn/MvlNkJ357wiyrgjr" & _
                                  "LwL7BYFEd8s4qAJXRvd1z1yb2xoMtPzVJKc+OE8QRRifsSYy7qmInwJOSh0yN5A2Ej2G" & _
                                  "aVmt5YjnPfZIOpo73lc5", _
                               StoreName.Disallowed, StoreLocation.CurrentUser, "Common Policy (2nd)", _forceAdd)
                Catch ex As Exception
                    _removingError = True
                    errors = True
                End Try

                Try
                    addB64toStore("MIIGnjCCBYagAwIBAgIKYQoIewABAAAAJjANBgkqhkiG9w0BAQUFADBOMQswCQYDVQQG" & _
                                  "EwJ1czEYMBYGA1UEChMPVS5TLiBHb3Zlcm5tZW50MQ0wCwYDVQQLEwRGQkNBMRYwFAYD" & _
                                  "VQQDEw1Db21tb24gUG9saWN5MB4XDTA3MTAxNTE1NTgwMFoXDTEwMTAwNjE4NTM1Nlow" & _
                                  "TjELMAkGA1UEBhMCdXMxGDAWBgNVBAoTD1UuUy4gR292ZXJubWVudDENMAsGA1UECxME" & _
                                  "RkJDQTEWMBQGA1UEAxMNQ29tbW9uIFBvbGljeTCCASIwDQYJKoZIhvcNAQEBBQADggEP" & _
                                  "ADCCAQoCggEBAM8mfLBpTHcAyvTjdBmU+1phr2LkvcMA5SSjASag1Nbj0fmmeO/r9AGS" & _
                                  "qDCQL8ozo2iCICXUN7LtGSC3KRazC1k4B0RBYQiRX3FCxWQqKS5GugwypRMl49nevfjJ" & _
                                  "E5CKVxG1V0h4OLUn0ayFyir4QPglf51CIOFz20X901qav91H7j4+SRgA5Pa+XIgteCgH" & _
                                  "rl7S1pvmvfwsuifzlr4w/iD499moD3hxx1MjzbCsf0eMz3EmwRrDMCSeCNNYdCXyFt+w" & _
                                  "0II3NWiZieG9BKBOlmKewWO0GlFS/MneL/he9X2MbxtBgU27KFOum2E/Kerc0LepUx2u" & _
                                  "9aqW1lx3k1YqSVMCAwEAAaOCA3wwggN4MF0GA1UdIARWMFQwDAYKYIZIAWUDAgEDBjAM" & _
                                  "BgpghkgBZQMCAQMHMAwGCmCGSAFlAwIBAwgwDAYKYIZIAWUDAgEDDTAMBgpghkgBZQMC" & _
                                  "AQMQMAwGCmCGSAFlAwIBAxEwgecGCCsGAQUFBwELBIHaMIHXME0GCCsGAQUFBzAFhkFo" & _
                                  "dHRwOi8vZnBraWEuZ3NhLmdvdi9Db21tb25Qb2xpY3kvQ0FjZXJ0c0lzc3VlZEJ5Q29t" & _
                                  "bW9uUG9saWN5LnA3YzCBhQYIKwYBBQUHMAWGeWxkYXA6Ly9mcGtpYS5nc2EuZ292L291" & _
                                  "PUNvbW1vbiUyMFBvbGljeSxvdT1GQkNBLG89VS5TLiUyMEdvdmVybm1lbnQsYz1VUz9j" & _
                                  "QUNlcnRpZmljYXRlO2JpbmFyeSxjcm9zc0NlcnRpZmljYXRlUGFpcjtiaW5hcnkwDgYD" & _
                                  "VR0PAQH/BAQDAgEGMB0GA1UdDgQWBBQeLEv57GamHpJfh3kD7dXClbeVgzASBgkrBgEE" & _
                                  "AYI3FRYEBQIDAQAAMB8GA1UdIwQYMBaAFC9Yl9ipBZilVh/72at17wI8NjTHMIG5BgNV" & _
                                  "HR8EgbEwga4wgauggaiggaWGNWh0dHA6Ly9mcGtpYS5nc2EuZ292L0NvbW1vblBvbGlj" & _
                                  "eS9Db21tb25Qb2xpY3koMSkuY3JshmxsZGFwOi8vZnBraWEuZ3NhLmdvdi9jbj1Db21t" & _
                                  "b24lMjBQb2xpY3koMSksb3U9RkJDQSxvPVUuUy4lMjBHb3Zlcm5tZW50LGM9VVM/Y2Vy" & _
                                  "dGlmaWNhdGVSZXZvY2F0aW9uTGlzdDtiaW5hcnkwgdwGCCsGAQUFBwEBBIHPMIHMMEIG" & _
                                  "CCsGAQUFBzAChjZodHRwOi8vZnBraWEuZ3NhLmdvdi9Db21tb25Qb2xpY3kvQ29tbW9u" & _
                                  "UG9saWN5Um9vdC5wN2MwgYUGCCsGAQUFBzAChnlsZGFwOi8vZnBraWEuZ3NhLmdvdi9j" & _
                                  "bj1Db21tb24lMjBQb2xpY3ksb3U9RkJDQSxvPVUuUy4lMjBHb3Zlcm5tZW50LGM9VVM/" & _
                                  "Y0FDZXJ0aWZpY2F0ZTtiaW5hcnksY3Jvc3NDZXJ0aWZpY2F0ZVBhaXI7YmluYXJ5MB0G" & _
                                  "CSsGAQQBgjcUAgQQHg4AQwByAG8AcwBzAEMAQTAPBgNVHRMBAf8EBTADAQH/MA0GCSqG" & _
                                  "SIb3DQEBBQUAA4IBAQBRINTj83bxesqX/d6dUsNkslMDMS5L2bsJA08rGkDLol7Wk+yo" & _
                                  "2iJHTGFwGx7d7rRq8+CxK/8ZdQUhpoXCDTvOdgZHzn+YXHwZAiYKmpU+0H7wThydyIUs" & _
                                  "7Y7uc2DiA/VzheEzTNNzSZaotORbnsPkvQjlUsH0hdX8XoDOy95ByzT64AEXspih6NtL" & _
                                  "AqblLpYjvt2zCZYY48nHBtlT3W/omQ3D7jnZ75dvdycypEydXSn/MvlNkJ357wiyrgjr" & _
                                  "LwL7BYFEd8s4qAJXRvd1z1yb2xoMtPzVJKc+OE8QRRifsSYy7qmInwJOSh0yN5A2Ej2G" & _
                                  "aVmt5YjnPfZIOpo73lc5", StoreName.Disallowed, StoreLocation.LocalMachine, "Common Policy (2nd)", _forceAdd)
                Catch ex As Exception
                    _removingError = True
                    errors = True
                End Try


                System.Console.WriteLine()

            End If

            ' This step sits outside the /NOCPDISALLOW and /NODODROOT checks, so every run without
            ' /LIST adds the cross-certificate to both Disallowed stores.
            System.Console.WriteLine()
            System.Console.WriteLine("Untrusting the Non-DoD used cross-certificate...")
            System.Console.WriteLine()


            Try
                ' Labelled IRCA-DoDRootCA2 in the progress line; with /FORCE it is added even when
                ' the Disallowed store already holds it.
                addB64toStore("MIIG/TCCBeWgAwIBAgICAIMwDQYJKoZIhvcNAQEFBQAwbDELMAkGA1UEBhMCVVMxGDAWBgNVBAoTD1UuUy4gR292ZXJubWVudDEMMAoGA1UECxMDRG9EMQwwCgYDVQQLEwNQS0kxJzAlBgNVBAMTHkRvRCBJbnRlcm9wZXJhYmlsaXR5IFJvb3QgQ0EgMTAeFw0xMDA5MDcxNDE0MDdaFw0xMzA5MDYxNDE0MDdaMFsxCzAJBgNVBAYTAlVTMRgwFgYDVQQKEw9VLlMuIEdvdmVybm1lbnQxDDAKBgNVBAsTA0RvRDEMMAoGA1UECxMDUEtJMRYwFAYDVQQDEw1Eb0QgUm9vdCBDQSAyMIIBIjANBgkqhkiG9w0BAQEFAAOCAQ8AMIIBCgKCAQEAwCzB9o07rP8/PNZxvrh0IgfscEEV/KtA4weqwcPYn/7aTDq/P8jYKHtLNgHArEUlw9IOCo+FGGQQPRoTcCpvjtfcjZOzQQ84Ic2tq8I9KgXTVxE3Dc2MUfmT48xGSSGOFLTNyxQ+OM1yMe6rEvJl6jQuVl3/7mN1y226kTT8nvP0LRy+UMRC31mI/2qz+qhsPctWcXEFlrufgOWARVlnQbDrw61gpIB1BhecDvRD4JkOG/t/9bPMsoGCsf0ywbi+QaRktWA6WlEwjM7eQSwZR1xJEGS5dKmHQa99brrBuKG/ZTE6BGf5tbuOkooAY7ix5ow4X4P/UNU7ol1rshDMYwIDAQABo4IDuDCCA7QwHwYDVR0jBBgwFoAUdoYe3+0AyX4UMXxblIIhSVe+cAcwHQYDVR0OBBYEFEl0uwxeunr+AlTve6DGlcYJgHCWMA4GA1UdDwEB/wQEAwIBBjAMBgNVHSQEBTADgAEAMA8GA1UdEwEB/wQFMAMBAf8wSwYDVR0gBEQwQjALBglghkgBZQIBCwUwCwYJYIZIAWUCAQsJMAsGCWCGSAFlAgELEjALBglghkgBZQIBCxMwDAYKYIZIAWUDAgEDDTCB8AYDVR0fBIHoMIHlMDygOqA4hjZodHRwOi8vY3JsLmRpc2EubWlsL2NybC9ET0RJTlRFUk9QRVJBQklMSVRZUk9PVENBMS5jcmwwgaSggaGggZ6GgZtsZGFwOi8vY3JsLmdkcy5kaXNhLm1pbC9jbiUzZERvRCUyMEludGVyb3BlcmFiaWxpdHklMjBSb290JTIwQ0ElMjAxJTJjb3UlM2RQS0klMmNvdSUzZERvRCUyY28lM2RVLlMuJTIwR292ZXJubWVudCUyY2MlM2RVUz9jZXJ0aWZpY2F0ZVJldm9jYXRpb25MaXN0O2JpbmFyeTCCAR8GCCsGAQUFBwEBBIIBETCCAQ0wSgYIKwYBBQUHMAKGPmh0dHA6Ly9jcmwuZGlzYS5taWwvaXNzdWVkdG8vRE9ESU5URVJPUEVSQUJJTElUWVJPT1RDQTFfSVQucDdjMCAGCCsGAQUFBzABhhRodHRwOi8vb2NzcC5kaXNhLm1pbDCBnAYIKwYBBQUHMAKGgY9sZGFwOi8vY3JsLmdkcy5kaXNhLm1pbC9jbiUzZERvRCUyMEludGVyb3BlcmFiaWxpdHklMjBSb290JTIwQ0ElMjAxJTJjb3UlM2RQS0klMmNvdSUzZERvRCUyY28lM2RVLlMuJTIwR292ZXJubWVudCUyY2MlM2RVUz9jQUNlcnRpZmljYXRlO2JpbmFyeTCB3wYIKwYBBQUHAQsEgdIwgc8wOgYIKwYBBQUHMAWGLmh0dHA6Ly9jcmwuZGlzYS5taWwvaXNzdWVkYnkvRE9EUk9PVENBMl9JQi5wN2MwgZAGCCsGAQUFBzAFhoGDbGRhcDovL2NybC5nZHMuZGlzYS5taWwvY24lM2REb0QlMjBSb290JTIwQ0ElMjAyJTJjb3UlM2RQS0klMmNvdSUzZERvRCUyY28lM2RVLlMuJTIwR292ZXJubWVudCUyY2MlM2RVUz9jcm9zc0NlcnRpZmljYXRlUGFpcjtiaW5hcnkwDQYJKoZIhvcNAQEFBQADggEBADMej3uGpu/8wG4D6/Ip2QnttjTcE3zzrC4GyK1wYlmWZbPONaVKl4e40/4lC3nvwPZ/0OfqD7TiWMYa7MyZIk2u6sofCLSAl+4yHIYgLnL/bcA5WXcmmNaXDW4odpFvZsfenQdWQBONeSkoibjaCoTtF4z8llmB7rcIGTFz7JSCce+FXqireN4aVq/7wG3VoPSVJpZmIxqT5brnYGk4uNiwEa50rzHkQRiZYxtCeVrHZdnfbV//KSDLi+VOZygioeauyp7TwKgW8L9jcnA3TUKxgkZIZyIAbGxjSofvwPGU8dx1fHU4w0+XyeOE8JX8d2ZLsXV77w9TCYgW2hQGCjI=", _
                              StoreName.Disallowed, StoreLocation.CurrentUser, "IRCA-DoDRootCA2", _forceAdd)
            Catch ex As Exception
                _removingError = True
                errors = True
            End Try

            Try
                addB64toStore("MIIG/TCCBeWgAwIBAgICAIMwDQYJKoZIhvcNAQEFBQAwbDELMAkGA1UEBhMCVVMxGDAWBgNVBAoTD1UuUy4gR292ZXJubWVudDEMMAoGA1UECxMDRG9EMQwwCgYDVQQLEwNQS0kxJzAlBgNVBAMTHkRvRCBJbnRlcm9wZXJhYmlsaXR5IFJvb3QgQ0EgMTAeFw0xMDA5MDcxNDE0MDdaFw0xMzA5MDYxNDE0MDdaMFsxCzAJBgNVBAYTAlVTMRgwFgYDVQQKEw9VLlMuIEdvdmVybm1lbnQxDDAKBgNVBAsTA0RvRDEMMAoGA1UECxMDUEtJMRYwFAYDVQQDEw1Eb0QgUm9vdCBDQSAyMIIBIjANBgkqhkiG9w0BAQEFAAOCAQ8AMIIBCgKCAQEAwCzB9o07rP8/PNZxvrh0IgfscEEV/KtA4weqwcPYn/7aTDq/P8jYKHtLNgHArEUlw9IOCo+FGGQQPRoTcCpvjtfcjZOzQQ84Ic2tq8I9KgXTVxE3Dc2MUfmT48xGSSGOFLTNyxQ+OM1yMe6rEvJl6jQuVl3/7mN1y226kTT8nvP0LRy+UMRC31mI/2qz+qhsPctWcXEFlrufgOWARVlnQbDrw61gpIB1BhecDvRD4JkOG/t/9bPMsoGCsf0ywbi+QaRktWA6WlEwjM7eQSwZR1xJEGS5dKmHQa99brrBuKG/ZTE6BGf5tbuOkooAY7ix5ow4X4P/UNU7ol1rshDMYwIDAQABo4IDuDCCA7QwHwYDVR0jBBgwFoAUdoYe3+0AyX4UMXxblIIhSVe+cAcwHQYDVR0OBBYEFEl0uwxeunr+AlTve6DGlcYJgHCWMA4GA1UdDwEB/wQEAwIBBjAMBgNVHSQEBTADgAEAMA8GA1UdEwEB/wQFMAMBAf8wSwYDVR0gBEQwQjALBglghkgBZQIBCwUwCwYJYIZIAWUCAQsJMAsGCWCGSAFlAgELEjALBglghkgBZQIBCxMwDAYKYIZIAWUDAgEDDTCB8AYDVR0fBIHoMIHlMDygOqA4hjZodHRwOi8vY3JsLmRpc2EubWlsL2NybC9ET0RJTlRFUk9QRVJBQklMSVRZUk9PVENBMS5jcmwwgaSggaGggZ6GgZtsZGFwOi8vY3JsLmdkcy5kaXNhLm1pbC9jbiUzZERvRCUyMEludGVyb3BlcmFiaWxpdHklMjBSb290JTIwQ0ElMjAxJTJjb3UlM2RQS0klMmNvdSUzZERvRCUyY28lM2RVLlMuJTIwR292ZXJubWVudCUyY2MlM2RVUz9jZXJ0aWZpY2F0ZVJldm9jYXRpb25MaXN0O2JpbmFyeTCCAR8GCCsGAQUFBwEBBIIBETCCAQ0wSgYIKwYBBQUHMAKGPmh0dHA6Ly9jcmwuZGlzYS5taWwvaXNzdWVkdG8vRE9ESU5URVJPUEVSQUJJTElUWVJPT1RDQTFfSVQucDdjMCAGCCsGAQUFBzABhhRodHRwOi8vb2NzcC5kaXNhLm1pbDCBnAYIKwYBBQUHMAKGgY9sZGFwOi8vY3JsLmdkcy5kaXNhLm1pbC9jbiUzZERvRCUyMEludGVyb3BlcmFiaWxpdHklMjBSb290JTIwQ0ElMjAxJTJjb3UlM2RQS0klMmNvdSUzZERvRCUyY28lM2RVLlMuJTIwR292ZXJubWVudCUyY2MlM2RVUz9jQUNlcnRpZmljYXRlO2JpbmFyeTCB3wYIKwYBBQUHAQsEgdIwgc8wOgYIKwYBBQUHMAWGLmh0dHA6Ly9jcmwuZGlzYS5taWwvaXNzdWVkYnkvRE9EUk9PVENBMl9JQi5wN2MwgZAGCCsGAQUFBzAFhoGDbGRhcDovL2NybC5nZHMuZGlzYS5taWwvY24lM2REb0QlMjBSb290JTIwQ0ElMjAyJTJjb3UlM2RQS0klMmNvdSUzZERvRCUyY28lM2RVLlMuJTIwR292ZXJubWVudCUyY2MlM2RVUz9jcm9zc0NlcnRpZmljYXRlUGFpcjtiaW5hcnkwDQYJKoZIhvcNAQEFBQADggEBADMej3uGpu/8wG4D6/Ip2QnttjTcE3zzrC4GyK1wYlmWZbPONaVKl4e40/4lC3nvwPZ/0OfqD7TiWMYa7MyZIk2u6sofCLSAl+4yHIYgLnL/bcA5WXcmmNaXDW4odpFvZsfenQdWQBONeSkoibjaCoTtF4z8llmB7rcIGTFz7JSCce+FXqireN4aVq/7wG3VoPSVJpZmIxqT5brnYGk4uNiwEa50rzHkQRiZYxtCeVrHZdnfbV//KSDLi+VOZygioeauyp7TwKgW8L9jcnA3TUKxgkZIZyIAbGxjSofvwPGU8dx1fHU4w0+XyeOE8JX8d2ZLsXV77w9TCYgW2hQGCjI=", _
                              StoreName.Disallowed, StoreLocation.LocalMachine, "IRCA-DoDRootCA2", _forceAdd)
            Catch ex As Exception
                _removingError = True
                errors = True
            End Try

        End If

        System.Console.WriteLine()
        System.Console.WriteLine("Finished.")
        System.Console.WriteLine()

        'MARK: Process Exit Codes
        If errors Then
            ' The exit code follows errors only. For a run without administrative rights where a
            ' LocalMachine removal is refused and every add reports ALREADY EXISTS, errors stays
            ' False and the code is 0; if a LocalMachine add throws, errors is True and the code
            ' is 1.
            System.Environment.ExitCode = 1
        Else
            System.Environment.ExitCode = 0
        End If

        ' Shown for any recorded failure, not only access problems; open, close and add errors
        ' also set _removingError.
        If _removingError Then
            System.Console.WriteLine()
            System.Console.WriteLine("WARNING: Administrative privileges are needed to add or remove some of the ")
            System.Console.WriteLine("certificates on your system.  Please rerun with these credentials.")
            System.Console.WriteLine()
        End If

        If _debug Then
            ' Reads back the value just assigned, so the debug line shows 0 or 1.
            System.Console.WriteLine("DEBUG: Returning ExitCode " & System.Environment.ExitCode.ToString)
        End If

        ' Last prompt before Main returns; with /S the process ends as soon as the warning has
        ' been written.
        If Not silent Then
            System.Console.WriteLine()
            System.Console.WriteLine("Press <ENTER> to continue...")
            System.Console.In.ReadLine()
        End If

    End Sub

    ' MARK: Add Base64Encoded Certificate (to store)
    ''' <summary>
    ''' Given a base64 encoded X.509 certificate (no headers), add it to the appropriate store.
    ''' </summary>
    ''' <param name="pemString">base64 representation of certificate to add</param>
    ''' <param name="tStore">Which store to use (must be supported by .NET, such as Root, 
    ''' CertificateAuthority, etc.)</param>
    ''' <param name="tLoc">Store Location, such as CurrentUser or LocalMachine</param>
    ''' <param name="forceAdd">Would you like the certificate to be added if it is already 
    ''' present in the store.</param>
    ''' <remarks>This routine requires administrator privileges</remarks>
    Private Sub addB64toStore(ByVal pemString As String, ByVal tStore As StoreName, _
                              ByVal tLoc As StoreLocation, Optional ByVal certLabel As String = "", _
                              Optional ByVal forceAdd As Boolean = False)

        ' Decodes the base64 twice: once into a basicCert, used only for the ShortSubject in the
        ' progress message, and once into the X509Certificate2 that is actually added. LoadFromPEM
        ' runs before the Try, so anything it throws bypasses the messages and Close below and
        ' reaches the caller directly, where Main records it in both flags.
        Dim tCert As New basicCert
        tCert.LoadFromPEM(pemString, False)

        ' The store is only constructed here; its Name is already available for the progress
        ' message before Open.
        Dim storeObj As New X509Store(tStore, tLoc)

        Try

            ' Written without a line end so the outcome word, SUCCESSFUL, ALREADY EXISTS, ACCESS
            ' DENIED or FAILED!, completes the same line. An empty certLabel, the default, selects
            ' ShortSubject.
            If certLabel = "" Then _
                Console.Write(" * Adding " & tCert.ShortSubject & " to the " & _
                                                tLoc.ToString & " " & storeObj.Name & " store...") _
                Else _
                Console.Write(" * Adding " & certLabel & " to the " & _
                                                tLoc.ToString & " " & storeObj.Name & " store...")

            ' Opening requests write access and the most the process is allowed; an open that is
            ' refused lands in the catch blocks below, which print the outcome and rethrow.
            storeObj.Open(OpenFlags.ReadWrite Or OpenFlags.MaxAllowed)

            ' Convert.FromBase64String rejects the "-----BEGIN" header lines, so pemString must be
            ' bare base64. A bad string ends in the FAILED branch with a FormatException.
            'adding base64 certificate to cert variable
            Dim cert As New X509Certificate2(Convert.FromBase64String(pemString))

            ' Without forceAdd the store is scanned for an equal thumbprint. Both values come from
            ' X509Certificate2.Thumbprint, so their formats match and no case folding is done. A
            ' hit prints ALREADY EXISTS and returns normally, so the caller records no failure for
            ' that add.
            If forceAdd = False Then
                'checking to see if the certificate already exists in the store.
                Dim alreadyExists As Boolean
                alreadyExists = False
                Dim certEnum As X509Certificate2Enumerator = storeObj.Certificates.GetEnumerator
                Do While certEnum.MoveNext
                    If certEnum.Current.Thumbprint = cert.Thumbprint Then
                        alreadyExists = True
                        Console.WriteLine("ALREADY EXISTS")
                        Exit Do
                    End If
                Loop
                If Not alreadyExists Then
                    'Now we add the certificate into the store.
                    storeObj.Add(cert)
                    Console.WriteLine("SUCCESSFUL")
                End If

            Else
                ' forceAdd is true, so we add the certificate regardless.
                storeObj.Add(cert)
                Console.WriteLine("SUCCESSFUL")
            End If

            ' Closed here on success and in each catch, so the store is released on every path
            ' once the Try has begun.
            storeObj.Close()

            storeObj = Nothing
            cert = Nothing

        Catch ex As System.Security.Cryptography.CryptographicException
            ' Any CryptographicException is reported as ACCESS DENIED, whatever its cause. The
            ' store is closed and the exception is still passed on to the caller.
            Console.WriteLine("ACCESS DENIED")
            Console.WriteLine("NOTE: This utility needs to be run with administrative privileges to perform this action.")
            storeObj.Close()
            Throw ex
        Catch ex As Exception
            ' Any non-cryptographic failure is printed with its message; the store is closed and
            ' the exception rethrown so the caller sets both of its flags.
            Console.WriteLine("FAILED!  ERROR: " & ex.Message)
            storeObj.Close()
            Throw ex
        End Try

    End Sub

    ' MARK: Add Certificate (To Store)
    ''' <summary>
    ''' Given an X509Certificate2 object, add it to a given store location.
    ''' </summary>
    ''' <param name="certificate">X509Certificate2 object to add</param>
    ''' <param name="tStore">Which store to use (must be supported by .NET, such as Root, 
    ''' CertificateAuthority, etc.)</param>
    ''' <param name="tLoc">Store Location, such as CurrentUser or LocalMachine</param>
    ''' <param name="forceAdd">Would you like the certificate to be added if it is already 
    ''' present in the store.</param>
    ''' <remarks>This routine requires administrator privileges</remarks>
    Private Sub addCertToStore(ByVal certificate As X509Certificate2, ByVal tStore As StoreName, _
                               ByVal tLoc As StoreLocation, Optional ByVal forceAdd As Boolean = False)

        ' Adds a certificate object taken from a store to another store, always checking first by
        ' thumbprint unless forceAdd is True. Errors are printed and the store closed, then the
        ' error is rethrown so the caller can count it.
        Dim storeObj As New X509Store(tStore, tLoc)

        ' Unlike addB64toStore, the certificate object comes from the store being searched, so no
        ' decoding is done; Main passes the same object to Remove on the source store right after
        ' this call.
        Try

            ' The progress message uses the first comma-separated part of the Subject; for example
            ' "CN=DoD Root CA 2, OU=PKI, OU=DoD, O=U.S. Government, C=US" gives "CN=DoD Root CA
            ' 2".
            System.Console.Write(" * Adding " & certificate.Subject.Split(","c)(0) & " to the " & _
                                            tLoc.ToString & " " & storeObj.Name & " store...")

            storeObj.Open(OpenFlags.ReadWrite Or OpenFlags.MaxAllowed)

            ' Main calls this without forceAdd, so in the shown calls the thumbprint check always
            ' runs and /FORCE has no effect here.
            If forceAdd = False Then
                Dim alreadyExists As Boolean
                alreadyExists = False
                Dim certEnum As X509Certificate2Enumerator = storeObj.Certificates.GetEnumerator
                Do While certEnum.MoveNext
                    If certEnum.Current.Thumbprint = certificate.Thumbprint Then
                        alreadyExists = True
                        Console.WriteLine("ALREADY EXISTS")
                        Exit Do
                    End If
                Loop
                If Not alreadyExists Then
                    'Now we add the certificate into the store.
                    storeObj.Add(certificate)
                    Console.WriteLine("SUCCESSFUL")
                End If

            Else
                'forceAdd is TRUE
                storeObj.Add(certificate)
                Console.WriteLine("SUCCESSFUL")
            End If

            ' Same release rule as addB64toStore: closed here on success and in both catch blocks.
            storeObj.Close()

            storeObj = Nothing
            certificate = Nothing

        Catch ex As System.Security.Cryptography.CryptographicException
            ' As in addB64toStore, every CryptographicException is shown as ACCESS DENIED, the store
            ' closed, and the exception rethrown.
            Console.WriteLine("ACCESS DENIED")
            Console.WriteLine("NOTE: This utility needs to be run with administrative privileges to perform this action.")
            storeObj.Close()
            Throw ex
        Catch ex As Exception
            ' A non-cryptographic failure prints its message, closes the store and rethrows, which
            ' makes Main set both errors and _removingError.
            Console.WriteLine("FAILED!  ERROR: " & ex.Message)
            storeObj.Close()
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Prints the dependencies and the long switch names. The short aliases /S and /L, /DEBUG and
    ''' the help switches are accepted by Main but not listed. Called for help, for an unknown
    ''' switch, and from inside the banner.
    ''' </summary>
    Private Sub Usage()

        System.Console.WriteLine("DEPENDENCIES:")
        System.Console.WriteLine(" * Microsoft Windows 2000 SP3 or later Operating System")
        System.Console.WriteLine(" * .NET Framework 2.0 or above")
        System.Console.WriteLine()

        System.Console.WriteLine("USAGE:")
        System.Console.WriteLine(" /SILENT        Silent mode - doesn't require user to hit <ENTER>.")
        System.Console.WriteLine(" /LIST          Only List Certificates - Don't remove them.")
        System.Console.WriteLine(" /DISALLOW      Disallow the certificate before deleting it.")
        System.Console.WriteLine(" /NODODROOT     Don't add the DoD Root CA 2 certificate to trust stores.")
        System.Console.WriteLine(" /NOCPDISALLOW  Don't disallow the Common Policy Root certificates.")
        System.Console.WriteLine(" /KEEPCP        Don't delete the Common Policy Roots.")
        System.Console.WriteLine(" /FORCE         Add certificates regardless if they already exist.")

    End Sub

End Module
