Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports Xunit

Public Class CrossCertRemoverTests
    ' Certificates embedded in the program, by thumbprint.
    Const CommonPolicy1 = "CB44A097857C45FA187ED952086CB9841F2D51B5"  ' listed by thumbprint
    Const CommonPolicy2 = "1AB042CE8F2C36B190EE8B880F56A6E55B48A503"  ' found by issuer and subject
    Const DodCA21 = "398D5B869A121EBD8BC13403426118378A7CCB6C"        ' listed by thumbprint and serial
    Const DodCA22 = "E01157EB1BEF905800C2A8AC2ABFDE0F53D98468"
    Const DodRoot2 = "8C941B34EA1EA6ED9AE2BC54CF687252B4C9B561"
    Const IrcaDodRoot2 = "B1105CD10FC370F56B89DD1D49F6D830DF35F2DE"

    ''' <summary>
    ''' Works out thumbprints for certificates made at test time, which can't be written as
    ''' constants because openssl generates a fresh key on each call.
    ''' </summary>
    Private Shared Function Thumbprint(der As Byte()) As String
        Return New X509Certificate2(der).Thumbprint
    End Function

    ''' <summary>A certificate with DOD CA-21's issuer and subject, but another thumbprint.</summary>
    Private Shared Function DodCA21Lookalike(box As Sandbox, serial As Integer) As Byte()
        ' The lookalike is signed by a made-up issuer key, so its thumbprint differs from the
        ' embedded certificate's even when it has the same serial.
        Return box.MakeCert("/C=US/O=U.S. Government/OU=DoD/OU=PKI/CN=DOD CA-21", serial,
                            "/C=US/O=U.S. Government/OU=DoD/OU=PKI/CN=DoD Root CA 2")
    End Function

    ''' <summary>How many entries /DEBUG lists before the search starts.</summary>
    Private Shared Function EntriesShown(output As String) As Integer
        ' Only the text before the search starts is counted, so subject lines printed later for
        ' FOUND certificates don't add to the total.
        Dim listing = output.Substring(0, output.IndexOf("Starting to search"))
        ' Multiline lets ^ match at the start of every line, so each listed entry's subject line
        ' counts once.
        Return Regex.Matches(listing, "^\*   Subject: ", RegexOptions.Multiline).Count
    End Function

    Private Shared Sub AssertFound(output As String, store As String, thumbprint As String)
        ' The FOUND line must come directly after that store's search line, then exactly one other
        ' line, then the thumbprint. A certificate reported under a different store's heading
        ' therefore doesn't satisfy the check.
        Assert.Matches("Searching the " & store & " certificate store\.\.\.\r?\n\* FOUND Certificate: .*\r?\n.*\r?\n\s+Thumbprint: " & thumbprint, output)
    End Sub

    Private Shared Sub AssertStore(box As Sandbox, store As String, ParamArray expected As String())
        ' Both CurrentUser (False) and LocalMachine (True) must hold exactly the expected
        ' thumbprints. Sorting both sides makes the comparison ignore order.
        For Each machine In {False, True}
            Assert.Equal(expected.OrderBy(Function(t) t), box.Thumbprints(store, machine).OrderBy(Function(t) t))
        Next
    End Sub

    <Fact>
    Sub HelpPrintsDependenciesAndUsage()
        Dim box As New Sandbox
        ' Every help spelling is followed by an unknown option. Help still wins: no error line is
        ' printed, the exit code is 0, and output starts with the dependencies.
        For Each opt In {"/?", "/h", "/HELP", "--help"}
            Dim output = box.Run(opt, "/BOGUS")
            Assert.Equal(0, box.ExitCode)
            Assert.StartsWith("DEPENDENCIES:", output)
            Assert.Contains("USAGE:" & vbLf & " /SILENT ", output)
            Assert.EndsWith(" /FORCE         Add certificates regardless if they already exist." & vbLf, output)
        Next
    End Sub

    <Fact>
    Sub UnknownOptionPrintsErrorAndUsage()
        Dim box As New Sandbox
        ' The option is given with a leading space and in lower case, yet the error reports "/X".
        ' The run stops with exit code 0 before any search, even though /S was valid.
        Dim output = box.Run("/S", " /x")
        Assert.Equal(0, box.ExitCode)
        Assert.StartsWith("ERROR: Unknown option: /X" & vbLf & "DEPENDENCIES:", output)
        Assert.Contains("USAGE:", output)
        Assert.DoesNotContain("Starting to search", output)
    End Sub

    <Fact>
    Sub BannerPromptsUnlessSilent()
        Dim box As New Sandbox
        Dim output = box.Run()
        Assert.StartsWith("#####     FBCA cross-certificate removal tool 1.06    #####", output)
        ' The prompt must appear, and no later than the start of the search. Stdin is closed in
        ' the sandbox, so the run still reaches the final prompt.
        Dim prompt = output.IndexOf("Specify a ""/S"" on the command-line will prevent this prompt." & vbLf & "Press <ENTER> to continue...")
        Assert.InRange(prompt, 0, output.IndexOf("Starting to search for certificates..."))
        Assert.EndsWith("Finished." & vbLf & vbLf & vbLf & "Press <ENTER> to continue..." & vbLf, output)

        output = box.Run("/SILENT")
        Assert.StartsWith("#####     FBCA cross-certificate removal tool 1.06    #####", output)
        Assert.DoesNotContain("Press <ENTER>", output)
        Assert.Contains("Finished.", output)
    End Sub

    <Fact>
    Sub ListReportsListedCertificatesAndChangesNoStore()
        Dim box As New Sandbox
        ' sameSerial is reported FOUND below while the serial-99 copy never appears. A matching
        ' issuer and subject alone therefore don't select this certificate; its serial must match
        ' too.
        Dim sameSerial = DodCA21Lookalike(box, &H2E)
        Dim lookalike = DodCA21Lookalike(box, 99)
        box.Place(Sandbox.Embedded(CommonPolicy1), "Trust", False)
        box.Place(Sandbox.Embedded(CommonPolicy2), "CA", True)
        box.Place(sameSerial, "My", True)
        box.Place(lookalike, "CA", False)
        ' The lambda re-lists every file under the sandbox root in sorted order. Comparing the
        ' lists from before and after the run catches any store file that /list adds, removes or
        ' renames.
        Dim files = Function() Directory.GetFiles(box.Root, "*", SearchOption.AllDirectories).OrderBy(Function(f) f).ToList()
        Dim before = files()

        Dim output = box.Run("/list")

        Assert.Equal(0, box.ExitCode)
        ' /list prints no banner and no prompt; its output begins with two blank lines.
        Assert.StartsWith(vbLf & vbLf & "Starting to search for certificates...", output)
        AssertFound(output, "CurrentUser Root", CommonPolicy1)
        AssertFound(output, "LocalMachine CA", CommonPolicy2)
        AssertFound(output, "LocalMachine My", Thumbprint(sameSerial))
        ' The CurrentUser CA store holds only the serial-99 lookalike, so it reports nothing
        ' found.
        Assert.Contains("Searching the CurrentUser CA certificate store...certificates not found.", output)
        Assert.DoesNotContain(Thumbprint(lookalike), output)
        Assert.DoesNotContain("Removing", output)
        Assert.Equal(before, files())
    End Sub

    <Fact>
    Sub DebugPrintsEntriesMatchReasonsAndExitCode()
        Dim box As New Sandbox
        box.Place(Sandbox.Embedded(CommonPolicy1), "Trust", False)
        box.Place(Sandbox.Embedded(CommonPolicy2), "Trust", False)
        box.Place(DodCA21Lookalike(box, &H2E), "Trust", False)

        Dim output = box.Run("/DEBUG", "/LIST", "/S")
        ' /KEEPCP drops exactly one entry, from 14 to 13. The thumbprint-match message disappears
        ' with it, so the dropped entry is the Common Policy certificate that is listed by
        ' thumbprint.
        Assert.Contains("DEBUG: The following 14 certificates will be removed:", output)
        Assert.Equal(14, EntriesShown(output))
        Assert.Contains("DEBUG: Found matching thumbprint: " & CommonPolicy1, output)
        Assert.Contains("DEBUG: Found matching Issuer/Subject: ", output)
        Assert.Contains("DEBUG: Found matching Issuer/Subject/Serial: ", output)
        ' The three placed certificates each match by a different rule: thumbprint,
        ' issuer/subject, and issuer/subject/serial. That is why all three DEBUG reasons appear.
        Assert.Contains("DEBUG: Done looking through 3 certificates.", output)
        Assert.EndsWith("DEBUG: Returning ExitCode 0" & vbLf, output)

        output = box.Run("/DEBUG", "/LIST", "/S", "/KEEPCP")
        Assert.Contains("DEBUG: The following 13 certificates will be removed:", output)
        Assert.Equal(13, EntriesShown(output))
        Assert.DoesNotContain("DEBUG: Found matching thumbprint", output)
    End Sub

    <Fact>
    Sub RemovesFoundCertificatesWhereTheyWereFound()
        Dim box As New Sandbox
        Dim unlisted = box.MakeCert("/CN=Unlisted", 5)
        box.Place(Sandbox.Embedded(CommonPolicy1), "Trust", False)
        box.Place(Sandbox.Embedded(DodCA21), "CA", True)
        box.Place(unlisted, "CA", True)
        box.Place(Sandbox.Embedded(DodCA22), "My", False)

        ' A plain silent run removes the three listed certificates from the store and location
        ' where each was found. The unlisted certificate in the same LocalMachine CA store stays.
        Dim output = box.Run("/S")

        Assert.Equal(0, box.ExitCode)
        Assert.Equal(3, Regex.Matches(output, "Removing Certificate\.\.\.SUCCESSFUL").Count)
        Assert.DoesNotContain("WARNING", output)
        ' Afterwards CurrentUser Root holds only the root the program adds itself, so the removed
        ' Common Policy certificate isn't put back.
        Assert.Equal({DodRoot2}, box.Thumbprints("Trust", False))
        Assert.Equal({Thumbprint(unlisted)}, box.Thumbprints("CA", True))
        Assert.Empty(box.Thumbprints("My", False))

        box = New Sandbox
        box.Place(Sandbox.Embedded(CommonPolicy1), "Trust", False)
        ' With /KEEPCP the Common Policy certificate is left out of the removal set and survives
        ' in CurrentUser Root.
        box.Run("/S", "/KEEPCP")
        Assert.Contains(CommonPolicy1, box.Thumbprints("Trust", False))
    End Sub

    <Fact>
    Sub AddsDodRootToBothRootStoresOnce()
        Dim box As New Sandbox
        box.Run("/S")
        Assert.Contains(" * Adding CN=DoD Root CA 2 to the CurrentUser Root store...SUCCESSFUL", box.Output)
        Assert.Contains(" * Adding CN=DoD Root CA 2 to the LocalMachine Root store...SUCCESSFUL", box.Output)
        AssertStore(box, "Trust", DodRoot2)

        ' The second run finds the root already present in both locations and reports ALREADY
        ' EXISTS. /FORCE then adds it again, yet AssertStore still finds exactly one copy in each
        ' location.
        box.Run("/S")
        Assert.Contains(" * Adding CN=DoD Root CA 2 to the CurrentUser Root store...ALREADY EXISTS", box.Output)
        Assert.Contains(" * Adding CN=DoD Root CA 2 to the LocalMachine Root store...ALREADY EXISTS", box.Output)

        box.Run("/S", "/FORCE")
        Assert.Contains(" * Adding CN=DoD Root CA 2 to the CurrentUser Root store...SUCCESSFUL", box.Output)
        Assert.Contains(" * Adding CN=DoD Root CA 2 to the LocalMachine Root store...SUCCESSFUL", box.Output)
        AssertStore(box, "Trust", DodRoot2)

        box.Run("/S", "/NODODROOT")
        ' With /NODODROOT neither Root store is mentioned at all.
        Assert.DoesNotContain("Adding DoD Root", box.Output)
        Assert.DoesNotContain("Root store", box.Output)
    End Sub

    <Fact>
    Sub DisallowsCommonPolicyAndCrossCertificateInBothLocations()
        Dim box As New Sandbox
        box.Run("/S")
        ' Even in an empty sandbox, a silent run writes both Common Policy certificates and the
        ' cross-certificate to Disallowed in both locations.
        AssertStore(box, "Disallowed", CommonPolicy1, CommonPolicy2, IrcaDodRoot2)

        ' /NOCPDISALLOW skips the Common Policy block; nothing turns the cross-certificate off.
        box = New Sandbox
        box.Run("/S", "/NOCPDISALLOW")
        Assert.DoesNotContain("Untrusting the Common Policy Root", box.Output)
        AssertStore(box, "Disallowed", IrcaDodRoot2)
    End Sub

    <Fact>
    Sub DisallowOptionDisallowsFoundCertificatesBeforeRemoving()
        Dim box As New Sandbox
        box.Place(Sandbox.Embedded(DodCA21), "CA", True)
        ' /NOCPDISALLOW keeps the Common Policy certificates out of Disallowed, so the only
        ' additions are the found certificate and the cross-certificate.
        Dim output = box.Run("/S", "/DISALLOW", "/NOCPDISALLOW")
        ' The pattern fixes the order: both Disallowed additions come before the removal message.
        Assert.Matches("Disallowing Certificate:\r?\n" &
                       " \* Adding CN=DOD CA-21 to the CurrentUser Disallowed store\.\.\.SUCCESSFUL\r?\n" &
                       " \* Adding CN=DOD CA-21 to the LocalMachine Disallowed store\.\.\.SUCCESSFUL\r?\n" &
                       "Removing Certificate\.\.\.SUCCESSFUL", output)
        AssertStore(box, "Disallowed", DodCA21, IrcaDodRoot2)
        Assert.Empty(box.Thumbprints("CA", True))

        ' Without /DISALLOW only a self-signed Common Policy certificate is disallowed, and not
        ' when its serial is one of the two exempted ones.
        box = New Sandbox
        Dim otherCommonPolicy = box.MakeCert("/C=us/O=U.S. Government/OU=FBCA/CN=Common Policy", 7)
        box.Place(otherCommonPolicy, "Trust", False)
        box.Place(Sandbox.Embedded(CommonPolicy1), "Trust", True)
        box.Place(Sandbox.Embedded(DodCA21), "CA", True)
        box.Run("/S", "/NOCPDISALLOW")
        ' The made-up certificate is matched by issuer and subject alone. That gives three
        ' removals: it, the embedded Common Policy certificate and DOD CA-21.
        Assert.Equal(3, Regex.Matches(box.Output, "Removing Certificate\.\.\.SUCCESSFUL").Count)
        AssertStore(box, "Disallowed", Thumbprint(otherCommonPolicy), IrcaDodRoot2)
    End Sub

    <Fact>
    Sub UnusableStoreFailsItsStepsAndExitsOne()
        Dim box As New Sandbox
        ' A plain file is written where the CurrentUser Disallowed folder belongs, so adding to
        ' that store fails while the LocalMachine store still works.
        Dim userDisallowed = box.StoreDir("Disallowed", False)
        Directory.CreateDirectory(Path.GetDirectoryName(userDisallowed))
        File.WriteAllText(userDisallowed, "")

        Dim output = box.Run("/S")

        Assert.Contains(" * Adding IRCA-DoDRootCA2 to the CurrentUser Disallowed store...FAILED!  ERROR: ", output)
        Assert.Contains(" * Adding IRCA-DoDRootCA2 to the LocalMachine Disallowed store...SUCCESSFUL", output)
        Assert.Contains(IrcaDodRoot2, box.Thumbprints("Disallowed", True))
        Assert.Contains("WARNING: Administrative privileges are needed to add or remove some of the ", output)
        ' This single failed step is enough to print the privileges warning and return exit code
        ' 1, even though the same addition succeeded in the other location.
        Assert.Equal(1, box.ExitCode)
    End Sub
End Class
