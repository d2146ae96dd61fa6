Imports EllaNix.BSecurity

''' <summary>
''' Checks that license classes refuse a wrong password, and that signed invoice files are read in
''' both plain and signed modes.
''' </summary>
Public Class SecurityTests

    ''' <summary>
    ''' With a wrong password, every generating or reading call throws the same message,
    ''' CreaFileLicenza returns False, and no file is added.
    ''' </summary>
    <Fact>
    Sub LicencesRefuseAWrongPassword()
        Const Rifiuto As String = "Violazione dei diritti di copyright"
        Dim cartella As String = TempFile("")
        IO.Directory.CreateDirectory(cartella)
        Dim file As String = IO.Path.Combine(cartella, "lic.xml")
        ' A minimal XML file gives the read calls an existing file, and they still refuse.
        IO.File.WriteAllText(file, "<x/>")
        Try
            Dim lic As New BLicense("password sbagliata")
            ' xUnit's Assert.Throws requires the exact type, so the thrown object must be a plain
            ' System.Exception.
            Assert.Equal(Rifiuto, Assert.Throws(Of Exception)(Function() lic.GeneraCodice("Ditta", "Prog", 1, 1, 1)).Message)
            Assert.False(lic.CreaFileLicenza(cartella, 1, "Ditta", "K", "M"))
            Assert.Equal(Rifiuto, Assert.Throws(Of Exception)(Function() lic.CheckLic(file, "1", "Prog", 1)).Message)
            Assert.Equal(Rifiuto, Assert.Throws(Of Exception)(Function() lic.GetRagSoc(file)).Message)
            Assert.Equal(Rifiuto, Assert.Throws(Of Exception)(Function() lic.GetModuli(file)).Message)

            ' BLicenseWeb behaves the same way as BLicense.
            Dim web As New BLicenseWeb("password sbagliata")
            Assert.Equal(Rifiuto, Assert.Throws(Of Exception)(Function() web.GeneraCodice("Ditta", "Prog", 1, 1, 1)).Message)
            Assert.False(web.CreaFileLicenza(cartella, 1, "Ditta", "K", "M"))
            Assert.Equal(Rifiuto, Assert.Throws(Of Exception)(Function() web.CheckLic(file, "1", "Prog", 1)).Message)
            Assert.Equal(Rifiuto, Assert.Throws(Of Exception)(Function() web.GetRagSoc(file)).Message)
            Assert.Equal(Rifiuto, Assert.Throws(Of Exception)(Function() web.GetModuli(file)).Message)
            ' Only lic.xml remains, so neither CreaFileLicenza call wrote anything.
            Assert.Equal({"lic.xml"}, IO.Directory.GetFiles(cartella).Select(AddressOf IO.Path.GetFileName))
        Finally
            IO.Directory.Delete(cartella, True)
        End Try
    End Sub

    <Fact>
    Sub SignedInvoiceFiles()
        Dim cartella As String = TempFile("")
        IO.Directory.CreateDirectory(cartella)
        Try
            ' corpo is what SIGNED mode extracts: the header and body elements, without the XML
            ' declaration or the root element.
            Dim corpo As String = "<FatturaElettronicaHeader><DatiTrasmissione><ProgressivoInvio>00001</ProgressivoInvio></DatiTrasmissione></FatturaElettronicaHeader>" &
                                  "<FatturaElettronicaBody><DatiGenerali><Numero>42</Numero></DatiGenerali></FatturaElettronicaBody>"
            Dim fattura As String = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf &
                "<p:FatturaElettronica versione=""FPR12"" xmlns:p=""http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2"">" & corpo & "</p:FatturaElettronica>"
            IO.File.WriteAllText(IO.Path.Combine(cartella, "f.xml"), fattura)
            ' Makes a self-signed certificate and key in the temp folder. Esegui fails the test if
            ' openssl exits with a non-zero code.
            Esegui("openssl", "req -x509 -newkey rsa:2048 -nodes -keyout k.pem -out c.pem -subj /CN=Prova -days 1", cartella)
            ' -nodetach embeds the invoice in the CMS structure, and -binary keeps its bytes
            ' unchanged. The DER output is the .p7m file.
            Esegui("openssl", "cms -sign -nodetach -binary -in f.xml -signer c.pem -inkey k.pem -outform DER -out f.xml.p7m", cartella)
            Dim p7m As String = IO.Path.Combine(cartella, "f.xml.p7m")
            Dim p7m64 As String = IO.Path.Combine(cartella, "f64.xml.p7m")
            ' The same signature is written as Base64, with InsertLineBreaks adding a break every
            ' 76 characters.
            IO.File.WriteAllText(p7m64, Convert.ToBase64String(IO.File.ReadAllBytes(p7m), Base64FormattingOptions.InsertLineBreaks))

            ' The binary and Base64 forms must read identically.
            For Each firmato As String In {p7m, p7m64}
                Dim s As New BSignedFile(firmato, BSignedFile.eReadMode.SIGNED)
                Assert.True(s.ReadFile())
                Assert.Equal(corpo, s.FileContent)
                ' The default mode returns the whole invoice in FileContent and leaves
                ' SignedContent empty.
                Dim st As New BSignedFile(firmato)
                Assert.True(st.ReadFile())
                Assert.Equal(fattura, st.FileContent)
                Assert.Equal("", st.SignedContent)
            Next
            ' A plain, unsigned XML file read in the default mode comes back unchanged.
            Dim semplice As New BSignedFile(IO.Path.Combine(cartella, "f.xml"))
            Assert.True(semplice.ReadFile())
            Assert.Equal(fattura, semplice.FileContent)

            ' A missing file makes ReadFile return False, with its message as the last entry.
            Dim manca As New BSignedFile(IO.Path.Combine(cartella, "manca.p7m"), BSignedFile.eReadMode.SIGNED)
            Assert.False(manca.ReadFile())
            Assert.Equal("File non trovato.", manca.ExceptionList.Last().Message)
        Finally
            IO.Directory.Delete(cartella, True)
        End Try
    End Sub
End Class
