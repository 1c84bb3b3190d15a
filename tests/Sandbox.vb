Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions

''' <summary>
''' Runs the built program under Mono as its users do, with no input, against certificate stores
''' of its own: CurrentUser under a fresh XDG_CONFIG_HOME, LocalMachine in a fresh folder
''' bind-mounted over /usr/share/.mono/certs in a private mount namespace (this needs root).
''' </summary>
Public Class Sandbox
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "fbca-" & Guid.NewGuid().ToString("N"))
    Public Shared ReadOnly Exe As String = GetType(FBCA_Cross_cert_Remover.basicCert).Assembly.Location
    Public Output As String = ""
    Public ExitCode As Integer

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Root, "xdg"))
        Directory.CreateDirectory(Path.Combine(Root, "machine"))
        File.WriteAllText(Path.Combine(Root, "isolate.sh"),
            "mkdir -p /usr/share/.mono/certs && mount --bind ""$1"" /usr/share/.mono/certs && shift && exec ""$@""")
    End Sub

    ''' <summary>Mono's folder for a store: StoreName.Root is "Trust", CertificateAuthority "CA".</summary>
    Public Function StoreDir(store As String, machine As Boolean) As String
        If machine Then Return Path.Combine(Root, "machine", store)
        Return Path.Combine(Root, "xdg", ".mono", "certs", store)
    End Function

    Private Function Exec(ParamArray command As String()) As String
        Dim info As New ProcessStartInfo("unshare")
        info.Arguments = "--mount sh " & String.Join(" ",
            {Path.Combine(Root, "isolate.sh"), Path.Combine(Root, "machine")}.Concat(command).Select(Function(a) """" & a & """"))
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        info.EnvironmentVariables("XDG_CONFIG_HOME") = Path.Combine(Root, "xdg")
        Using p = Process.Start(info)
            p.StandardInput.Close()
            Dim errors = p.StandardError.ReadToEndAsync()
            Output = p.StandardOutput.ReadToEnd() & errors.Result
            p.WaitForExit()
            ExitCode = p.ExitCode
        End Using
        Return Output
    End Function

    ''' <summary>Runs FBCACrosscertRemover.exe with these options; Output and ExitCode tell the result.</summary>
    Public Function Run(ParamArray options As String()) As String
        Return Exec({"mono", Exe}.Concat(options).ToArray())
    End Function

    ''' <summary>Places a DER certificate in a store with Mono's certmgr.</summary>
    Public Sub Place(der As Byte(), store As String, machine As Boolean)
        Dim file = Path.Combine(Root, Guid.NewGuid().ToString("N") & ".cer")
        IO.File.WriteAllBytes(file, der)
        If machine Then
            Exec("certmgr", "-add", "-c", "-m", store, file)
        Else
            Exec("certmgr", "-add", "-c", store, file)
        End If
    End Sub

    Public Function Thumbprints(store As String, machine As Boolean) As List(Of String)
        Dim dir = StoreDir(store, machine)
        If Not Directory.Exists(dir) Then Return New List(Of String)
        Return Directory.GetFiles(dir).Select(Function(f) New X509Certificate2(f).Thumbprint).ToList()
    End Function

    Private Shared embeddedCerts As Dictionary(Of String, Byte())

    ''' <summary>The DER of a certificate embedded in the program's source, by thumbprint.</summary>
    Public Shared Function Embedded(thumbprint As String) As Byte()
        If embeddedCerts Is Nothing Then
            Dim dir = AppDomain.CurrentDomain.BaseDirectory
            Do Until File.Exists(Path.Combine(dir, "src", "CrossCertRemover.vb"))
                dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
            Loop
            Dim source = Regex.Replace(File.ReadAllText(Path.Combine(dir, "src", "CrossCertRemover.vb")), """ & _\s*""", "")
            Dim found As New Dictionary(Of String, Byte())
            For Each m As Match In Regex.Matches(source, """(MII[A-Za-z0-9+/=]+)""")
                Dim der = Convert.FromBase64String(m.Groups(1).Value)
                found(New X509Certificate2(der).Thumbprint) = der
            Next
            embeddedCerts = found
        End If
        Return embeddedCerts(thumbprint)
    End Function

    ''' <summary>
    ''' Makes a certificate with openssl: self-signed, or signed by a made-up issuer of that name.
    ''' Subjects are given in openssl's order, e.g. "/C=US/O=U.S. Government/CN=X".
    ''' </summary>
    Public Function MakeCert(subject As String, serial As Integer, Optional issuer As String = Nothing) As Byte()
        Dim name = Path.Combine(Root, Guid.NewGuid().ToString("N"))
        Dim file = Function(ending As String) """" & name & ending & """"
        If issuer Is Nothing Then
            Openssl("req -x509 -newkey rsa:2048 -nodes -days 30 -keyout " & file(".key") & " -set_serial " & serial &
                    " -subj """ & subject & """ -outform DER -out " & file(".cer"))
        Else
            Openssl("req -x509 -newkey rsa:2048 -nodes -days 30 -keyout " & file("-ca.key") & " -subj """ & issuer & """ -out " & file("-ca.pem"))
            Openssl("req -newkey rsa:2048 -nodes -keyout " & file(".key") & " -subj """ & subject & """ -out " & file(".csr"))
            Openssl("x509 -req -in " & file(".csr") & " -CA " & file("-ca.pem") & " -CAkey " & file("-ca.key") &
                    " -set_serial " & serial & " -days 30 -outform DER -out " & file(".cer"))
        End If
        Return IO.File.ReadAllBytes(name & ".cer")
    End Function

    Private Shared Sub Openssl(arguments As String)
        Dim info As New ProcessStartInfo("openssl", arguments)
        info.UseShellExecute = False
        info.RedirectStandardError = True
        Using p = Process.Start(info)
            p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception("openssl " & arguments & " failed")
        End Using
    End Sub
End Class
