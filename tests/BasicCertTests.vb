Imports System.IO
Imports FBCA_Cross_cert_Remover
Imports Xunit

Public Class BasicCertTests
    <Fact>
    Sub LoadFileThenDisplayPrintsTheCertificate()
        ' The DER is read from the certificates embedded in the program's source, so the subject,
        ' issuer, thumbprint and serial asserted below all belong to this one certificate.
        Dim der = Sandbox.Embedded("CB44A097857C45FA187ED952086CB9841F2D51B5")
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllBytes(file, der)
        Dim cert As New basicCert
        cert.LoadFile(file)

        Dim output As New StringWriter
        Dim original = Console.Out
        ' Console output is redirected so that the text of both display methods can be checked.
        ' The Finally block restores the original writer even if a display call throws, so later
        ' tests still write to the real console.
        Console.SetOut(output)
        Try
            cert.DisplayCertDetails()
            cert.DisplayAll()
        Finally
            Console.SetOut(original)
        End Try

        Dim text = output.ToString()
        Assert.Contains("Subject: CN=Common Policy, OU=FBCA, O=U.S. Government, C=us", text)
        Assert.Contains("Issuer: CN=Common Policy, OU=FBCA, O=U.S. Government, C=us", text)
        Assert.Contains("Thumbprint: CB44A097857C45FA187ED952086CB9841F2D51B5", text)
        Assert.Contains("Serial Number: 293647AAE38AAC864A2356F2CAB761AF", text)
        Assert.Contains(" - Extension: ", text)
        ' The generated code sets Serial but never Thumbprint, and it embeds the base64 of the raw
        ' DER bytes, exactly as written to the temporary file.
        Assert.Contains("tCert.Serial = ""293647AAE38AAC864A2356F2CAB761AF""", text)
        Assert.DoesNotContain("tCert.Thumbprint", text)
        Assert.Contains("tCert.LoadFromPEM(""" & Convert.ToBase64String(der) & """)", text)
    End Sub
End Class
