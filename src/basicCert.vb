' Wraps an X509Certificate2, loaded from a file or from a base64 string, and copies its issuer,
' subject, serial and optionally thumbprint into string fields that callers can also set directly.
' LoadFile and LoadFromPEM replace the certificate and then refresh those fields through
' dumpCertContents, so the fields reflect the last load until a setter overwrites them. Display
' and DisplayAll print the fields, while DisplayCertDetails reads straight from the certificate.
' Absent values are marked by an empty string for comment and thumbprint and by "-99" for serial.
Imports System.Security.Cryptography.X509Certificates
Imports System.Convert

Public Class basicCert
    Private mCert As New X509Certificate2
    Private mComment As String = ""
    Private mIssuer As String = ""
    ''' <summary>
    ''' hasSerial treats exactly this text as "no serial", so setting Serial to "-99" also makes it
    ''' absent.
    ''' </summary>
    Private mSerial As String = "-99"
    Private mSubject As String = ""
    Private mThumbprint As String = ""

    Sub Display()
        Console.WriteLine("*   Subject: " & Subject)
        Console.WriteLine("     Issuer: " & Issuer)
        ' Write keeps the line open so a serial, when present, lands on the same line as the
        ' thumbprint; the Else branch below ends the line when there is no serial.
        If hasThumbprint Then
            Console.Write(" Thumbprint: " & Thumbprint)
        End If

        If hasSerial Then
            Console.WriteLine(" Serial: " & Serial)
        Else
            Console.WriteLine()
        End If

        If hasComment Then
            Console.WriteLine("    Comment: " & Comment)
        End If
    End Sub

    Sub DisplayAll()
        Console.WriteLine()
        Console.WriteLine("' Certificate: Issuer: " & Issuer & "  Subject: " & Subject)
        ' Each line is a VB assignment to a variable named tCert, with quotes doubled to form
        ' string literals, so the block can be pasted into code to rebuild this object.
        Console.WriteLine("tCert.Subject = """ & Subject & """")
        Console.WriteLine("tCert.Issuer = """ & Issuer & """")
        If hasThumbprint Then
            Console.WriteLine("tCert.Thumbprint = """ & Thumbprint & """")
        End If
        If hasSerial Then
            Console.WriteLine("tCert.Serial = """ & Serial & """")
        End If
        If hasComment Then
            Console.WriteLine("tCert.Comment = """ & Comment & """")
        End If
        ' RawData is the certificate's DER encoding, so this base64 text is what LoadFromPEM
        ' decodes back into the same certificate.
        Console.WriteLine("tCert.LoadFromPEM(""" & ToBase64String(mCert.RawData, 0, mCert.RawData.Length) & """)")
    End Sub

    Sub DisplayCertDetails()
        Console.WriteLine("Subject: " & mCert.Subject)
        Console.WriteLine("Issuer: " & mCert.Issuer)
        Console.WriteLine("Version: " & mCert.Version.ToString())
        Console.WriteLine("Valid Date: " & mCert.NotBefore.ToString())
        Console.WriteLine("Expiry Date: " & mCert.NotAfter.ToString())
        Console.WriteLine("Thumbprint: " & mCert.Thumbprint)
        Console.WriteLine("Serial Number: " & mCert.SerialNumber)
        Dim enumerator As X509ExtensionEnumerator = mCert.Extensions.GetEnumerator()
        Dim extension As X509Extension
        ' Each extension prints its friendly name followed by its multi-line formatted data.
        While enumerator.MoveNext()
            extension = enumerator.Current
            Console.WriteLine(" - Extension: " & extension.Oid.FriendlyName)
            Console.Write("      Data: " & extension.Format(True))
        End While
        Console.WriteLine("Raw B64:" & ToBase64String(mCert.RawData, 0, mCert.RawData.Length))

        Console.WriteLine("-----------------------------------------------------------------------------------")
    End Sub

    Private Sub dumpCertContents(ByVal recordThumbprint As Boolean)
        '  those things I care about ...
        mIssuer = mCert.Issuer
        mSubject = mCert.Subject
        ' After any load mSerial no longer holds "-99", so hasSerial becomes True.
        mSerial = mCert.GetSerialNumberString
        ' With recordThumbprint False, an earlier thumbprint is cleared, so hasThumbprint turns
        ' False after this load.
        If recordThumbprint = True Then
            mThumbprint = mCert.Thumbprint
        Else
            mThumbprint = ""
        End If
    End Sub


    Sub LoadFile(ByVal filename As String, Optional ByVal recordThumbprint As Boolean = False)
        ' Loading again replaces mCert and overwrites the issuer, subject, serial and thumbprint
        ' fields.
        mCert = New X509Certificate2(filename)
        ' If the constructor throws, mCert is not reassigned and dumpCertContents never runs, so
        ' the previous certificate and fields remain.
        dumpCertContents(recordThumbprint)
    End Sub

    Sub LoadFromPEM(ByVal PEMstring As String, Optional ByVal recordThumbprint As Boolean = False)
        ' FromBase64String accepts only the base64 body; text still carrying BEGIN/END header
        ' lines throws FormatException before mCert changes.
        mCert = New X509Certificate2(System.Convert.FromBase64String(PEMstring))
        dumpCertContents(recordThumbprint)
    End Sub

    Public Property Comment() As String
        Get
            Return mComment
        End Get
        Set(ByVal Value As String)
            mComment = Value
        End Set
    End Property

    Public ReadOnly Property hasComment As Boolean
        Get
            ' VB's = treats Nothing as equal to "", so a Nothing comment also counts as absent.
            If mComment = "" Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property hasSerial As Boolean
        Get
            If mSerial = "-99" Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property hasThumbprint As Boolean
        Get
            If mThumbprint = "" Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public Property Issuer() As String
        Get
            Return mIssuer
        End Get
        Set(ByVal Value As String)
            mIssuer = Value
        End Set
    End Property

    Public Property Serial() As String
        Get
            Return mSerial
        End Get
        Set(ByVal Value As String)
            ' Calling ToUpper on Nothing throws NullReferenceException, so this setter needs a
            ' non-null value.
            mSerial = Value.ToUpper
        End Set
    End Property

    Public ReadOnly Property ShortSubject() As String
        Get
            ' Returns the text before the first comma, e.g. "CN=Example, O=Org" gives
            ' "CN=Example"; a subject with no comma is returned whole.
            Return mSubject.Split(","c)(0)
        End Get
    End Property

    Public Property Subject() As String
        Get
            Return mSubject
        End Get
        Set(ByVal Value As String)
            mSubject = Value
        End Set
    End Property

    Public Property Thumbprint() As String
        Get
            Return mThumbprint
        End Get
        Set(ByVal Value As String)
            mThumbprint = Value.ToUpper
        End Set
    End Property

End Class
