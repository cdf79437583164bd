Imports System.IO
Imports dllFE
Imports Org.BouncyCastle.Cms
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509
Imports Org.BouncyCastle.X509.Store

''' <summary>Part 004: an electronic invoice built, written, loaded and read back as recordsets.</summary>
Public Class FETests
    ''' <summary>
    ''' xUnit creates a new FETests object for every test, so each test works on its own dllFE
    ''' instance.
    ''' </summary>
    Private ReadOnly fe As New dllFE.dllFE()

    ''' <summary>Two lines at 22%, paid in two instalments, linked to an order and a DDT, with an attachment.</summary>
    Private Function Invoice(attachment As String) As FatturaElettronica
        Dim body As New FatturaElettronicaBody With {.DatiGenerali = New DatiGenerali With {.DatiGeneraliDocumento = New DatiGeneraliDocumento With {
            .TipoDocumento = "TD01", .Divisa = "EUR", .Data = "2024-05-10", .Numero = "42", .ImportoTotaleDocumento = "183.00"}},
            .DatiBeniServizi = New DatiBeniServizi()}
        ' The description holds typographic double quotes and a typographic apostrophe, and the
        ' load test expects them back as plain ASCII quote marks and apostrophe.
        fe.AddDettaglioLinee2DatiBeniServizi(body.DatiBeniServizi, New DettaglioLinee With {.NumeroLinea = "1", .CodiceArticolo = New CodiceArticolo With {.CodiceTipo = "INT", .CodiceValore = "LAM-01"},
            .Descrizione = "Taglio laser " & ChrW(&H201C) & "fibra" & ChrW(&H201D) & " dell’acciaio", .Quantita = "2.50", .PrezzoUnitario = "40.00", .PrezzoTotale = "100.00", .AliquotaIVA = "22.00"})
        ' This line sets neither an article code nor a quantity, and the load test expects them
        ' back as an empty Codice and a Qta of 1.
        fe.AddDettaglioLinee2DatiBeniServizi(body.DatiBeniServizi, New DettaglioLinee With {.NumeroLinea = "2", .Descrizione = "Piegatura", .PrezzoUnitario = "50.00", .PrezzoTotale = "50.00", .AliquotaIVA = "22.00"})
        fe.AddDatiRiepilogo2DatiBeniServizi(body.DatiBeniServizi, New DatiRiepilogo With {.AliquotaIVA = "22.00", .ImponibileImporto = "150.00", .Imposta = "33.00", .EsigibilitaIVA = "I"})
        Dim payment As New DatiPagamento With {.CondizioniPagamento = "TP01"}
        ' Instalments are expected back in the order they were added, so the first row of
        ' GetDatiPagamento and GetScadenze shows this one.
        fe.AddDettaglioPagamento2DatiPagamento(payment, New DettaglioPagamento With {.ModalitaPagamento = "MP05", .DataScadenzaPagamento = "2024-06-30", .ImportoPagamento = "91.50"})
        ' The load test expects this second instalment's payment row to have Riba set to True.
        fe.AddDettaglioPagamento2DatiPagamento(payment, New DettaglioPagamento With {.ModalitaPagamento = "MP12", .DataScadenzaPagamento = "2024-07-31", .ImportoPagamento = "91.50"})
        fe.AddDatoPagamento2Body(body, payment)
        fe.AddCorrelati(body.DatiGenerali, 1, "ORD-7", "[""1"",""2""]", "2024-05-02", "", "", "", "")
        fe.AddDatiDDT(body.DatiGenerali, "DDT-1", "2024-05-03", "2")
        ' The attachment is read from the given path, and the written XML is expected to give its
        ' format as lower-case pdf.
        fe.AddAttachment(body, attachment, "offerta.pdf")
        Return New FatturaElettronica With {.FatturaElettronicaBody = body, .FatturaElettronicaHeader = New FatturaElettronicaHeader With {
            .DatiTrasmissione = New DatiTrasmissione With {.ProgressivoInvio = "00001", .FormatoTrasmissione = "FPR12", .CodiceDestinatario = "0000000"}}}
    End Function

    ''' <summary>
    ''' Each call writes into a fresh folder from TempFolder, so no test reads another test's
    ''' invoice or attachment.
    ''' </summary>
    Private Function WrittenInvoice() As String
        Dim folder As String = Ind40Tests.TempFolder()
        ' These four bytes are the whole attachment, and the attachment test compares the
        ' extracted file against the same four values.
        File.WriteAllBytes(Path.Combine(folder, "offerta.pdf"), {37, 80, 68, 70})
        Dim xml As String = Path.Combine(folder, "it01234567890_00001.xml")
        fe.WriteFatturaPE(xml, Invoice(Path.Combine(folder, "offerta.pdf")))
        Return xml
    End Function

    <Fact>
    Public Sub VersionIsReadBackInItsShortForm()
        ' The default version reads as "1.2.1" and "1.3.0" comes back shortened to "1.3". An
        ' unrecognised value such as "2.0" reads back as the default "1.2.1", not as the "1.3" set
        ' just before.
        Assert.Equal("1.2.1", fe.FEVersion)
        fe.FEVersion = "1.3.0"
        Assert.Equal("1.3", fe.FEVersion)
        fe.FEVersion = "2.0"
        Assert.Equal("1.2.1", fe.FEVersion)
    End Sub

    <Fact>
    Public Sub InvoiceIsWrittenLoadedAndReadAsRecordsets()
        Dim xml As String = WrittenInvoice()
        Dim text As String = File.ReadAllText(xml)
        ' The written file is checked as text: the root element carries the p: prefix and a
        ' versione attribute equal to FormatoTrasmissione.
        Assert.Contains("<p:FatturaElettronica", text)
        Assert.Contains("versione=""FPR12""", text)
        Assert.Contains("<FormatoAttachment>pdf</FormatoAttachment>", text)
        ' The regular expression fixes the element order inside DatiOrdineAcquisto: both line
        ' references come first, then IdDocumento, with any whitespace between.
        Assert.Matches("<DatiOrdineAcquisto>\s*<RiferimentoNumeroLinea>1</RiferimentoNumeroLinea>\s*<RiferimentoNumeroLinea>2</RiferimentoNumeroLinea>\s*<IdDocumento>ORD-7<", text)

        Dim loaded As FatturaElettronica = fe.LoadFE(xml)
        Assert.Equal({"1", "2"}, loaded.FatturaElettronicaBody.DatiGenerali.DatiOrdineAcquisto(0).RiferimentoNumeroLinea)

        Dim lines As ADODB.Recordset = fe.GetDettaglioFE(loaded, 9)
        Assert.Equal(2, lines.RecordCount)
        Assert.Equal("Taglio laser ""fibra"" dell'acciaio", lines.Fields("Descr").Value)
        ' Qta comes back as the number 2.5, not as the text 2.50 stored in the XML.
        Assert.Equal(2.5, lines.Fields("Qta").Value)
        lines.MoveNext()
        Assert.Equal("", lines.Fields("Codice").Value)
        Assert.Equal(1.0, lines.Fields("Qta").Value)

        Dim summary As ADODB.Recordset = fe.GetDatiRiepilogo(loaded, 9)
        Assert.Equal(33.0, summary.Fields("Imposta").Value)
        ' GetRiepilogoIVA takes the DatiBeniServizi block rather than the whole invoice, and its
        ' Importo is the summary's ImponibileImporto, 150.
        Dim vat As ADODB.Recordset = fe.GetRiepilogoIVA(loaded.FatturaElettronicaBody.DatiBeniServizi)
        Assert.Equal(150.0, vat.Fields("Importo").Value)
        Assert.Equal("I", vat.Fields("EsigibilitaIVA").Value)

        Dim payments As ADODB.Recordset = fe.GetDatiPagamento(loaded, 9)
        Assert.Equal(2, payments.RecordCount)
        ' The due date is compared as a Date, so the loader must convert the XML text rather than
        ' pass it through.
        Assert.Equal(#6/30/2024#, payments.Fields("DataScad").Value)
        payments.MoveNext()
        Assert.Equal(True, payments.Fields("Riba").Value)
        ' GetScadenze reads a single DatiPagamento block, and its first row is the first
        ' instalment added.
        Dim instalments As ADODB.Recordset = fe.GetScadenze(loaded.FatturaElettronicaBody.DatiPagamento(0))
        Assert.Equal(91.5, instalments.Fields("ImportoPagamento").Value)
        Assert.Equal(#6/30/2024#, instalments.Fields("DataScadenzaPagamento").Value)

        Dim ddt As ADODB.Recordset = fe.GetListaDDT(loaded, 9)
        ddt.MoveFirst()
        Assert.Equal(#5/3/2024#, ddt.Fields("DataDDT").Value)
        Dim ddtLines As ADODB.Recordset = fe.GetListaDDTDett(loaded, 9)
        Assert.Equal(1, ddtLines.RecordCount)
        ddtLines.MoveFirst()
        Assert.Equal("Piegatura", ddtLines.Fields("Descr").Value)
    End Sub

    <Fact>
    Public Sub RecordsetsReadTheSameOnAPointDecimalHost()
        Dim loaded As FatturaElettronica = fe.LoadFE(WrittenInvoice())
        ' Whatever culture the thread has now is saved so the Finally block can restore it for
        ' later tests on this thread.
        Dim italian As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Under en-US the decimal separator is a point and dates are written month first. The
        ' assertions below expect exactly the same numbers and dates as under the previous
        ' culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Try
            Dim instalments As ADODB.Recordset = fe.GetScadenze(loaded.FatturaElettronicaBody.DatiPagamento(0))
            Assert.Equal(91.5, instalments.Fields("ImportoPagamento").Value)
            Assert.Equal(#6/30/2024#, instalments.Fields("DataScadenzaPagamento").Value)
            Dim vat As ADODB.Recordset = fe.GetRiepilogoIVA(loaded.FatturaElettronicaBody.DatiBeniServizi)
            ' The three VAT fields are compared as one array: rate 22, taxable 150, tax 33.
            Assert.Equal({22.0, 150.0, 33.0}, {vat.Fields("AliquotaIVA").Value, vat.Fields("Importo").Value, vat.Fields("Imposta").Value})
            Dim ddt As ADODB.Recordset = fe.GetListaDDT(loaded, 9)
            ddt.MoveFirst()
            Assert.Equal(#5/3/2024#, ddt.Fields("DataDDT").Value)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = italian
        End Try
    End Sub

    <Fact>
    Public Sub LinkedDocumentsMergeByNumberAndCodesKeepTheirLength()
        Dim generali As New DatiGenerali()
        fe.AddDatiFattureCollegate(generali, "F-1", "2024-01-10", "0")
        fe.AddDatiFattureCollegate(generali, "F-1", "2024-01-10", "3")
        fe.AddDatiFattureCollegate(generali, "F-2", "2024-01-11", "")
        Assert.Equal({"F-1", "F-2"}, generali.DatiFattureCollegate.Select(Function(f) f.IdDocumento))
        Assert.Equal({"3"}, generali.DatiFattureCollegate(0).RiferimentoNumeroLinea)
        fe.AddDatiDDT(generali, "DDT-2", "2024-01-12", "0")
        fe.AddDatiDDT(generali, "DDT-2", "2024-01-12", "4")
        Assert.Equal({"4"}, generali.DatiDDT.Single().RiferimentoNumeroLinea)
        ' A company's tax code has 11 characters.
        Assert.Equal("01234567890", New DatiAnagraficiTerzoIntermediario With {.CodiceFiscale = "01234567890"}.CodiceFiscale)
    End Sub

    <Fact>
    Public Sub PaymentsFallBackToTheDocumentTotal()
        Dim loaded As FatturaElettronica = fe.LoadFE(WrittenInvoice())
        ' With every payment block removed, GetDatiPagamento is expected to fall back to one MP01
        ' row for the whole document total, 183.
        loaded.FatturaElettronicaBody.DatiPagamento = Nothing
        Dim payments As ADODB.Recordset = fe.GetDatiPagamento(loaded, 9)
        Assert.Equal("MP01", payments.Fields("ModalitaPagamento").Value)
        Assert.Equal(183.0, payments.Fields("Importo").Value)
    End Sub

    <Fact>
    Public Sub SignedInvoiceIsVerifiedAndLoaded()
        Dim xml As String = WrittenInvoice()
        ' The test makes a throwaway 2048-bit RSA key and a self-signed certificate valid from a
        ' day before to a day after the moment it runs.
        Dim keyGen As New RsaKeyPairGenerator()
        keyGen.Init(New KeyGenerationParameters(New SecureRandom(), 2048))
        Dim keys As AsymmetricCipherKeyPair = keyGen.GenerateKeyPair()
        Dim certGen As New X509V3CertificateGenerator()
        certGen.SetSerialNumber(BigInteger.One)
        certGen.SetIssuerDN(New Org.BouncyCastle.Asn1.X509.X509Name("CN=Test"))
        certGen.SetSubjectDN(New Org.BouncyCastle.Asn1.X509.X509Name("CN=Test"))
        certGen.SetNotBefore(Date.UtcNow.AddDays(-1))
        certGen.SetNotAfter(Date.UtcNow.AddDays(1))
        certGen.SetPublicKey(keys.Public)
        Dim cert As X509Certificate = certGen.Generate(New Asn1SignatureFactory("SHA256WithRSA", keys.Private))
        Dim gen As New CmsSignedDataGenerator()
        gen.AddSigner(keys.Private, cert, CmsSignedGenerator.DigestSha256)
        ' The certificate is stored inside the signed data, so the signer's certificate travels in
        ' the .p7m itself.
        gen.AddCertificates(X509StoreFactory.Create("Certificate/Collection", New X509CollectionStoreParameters({cert})))
        ' Passing True encapsulates the XML bytes in the CMS structure, so the .p7m holds the
        ' invoice as well as the signature.
        Dim signed As Byte() = gen.Generate(New CmsProcessableByteArray(File.ReadAllBytes(xml)), True).GetEncoded()

        ' The host passes Windows paths: the content is unpacked under the name after the last "\".
        Dim p7m As String = Path.GetDirectoryName(xml) & "\" & Path.GetFileName(xml) & ".p7m"
        File.WriteAllBytes(p7m, signed)
        ' LoadFE is expected to unpack and parse the signed content and give back invoice number
        ' 42.
        Dim loaded As FatturaElettronica = fe.LoadFE(p7m)
        Assert.Equal("42", loaded.FatturaElettronicaBody.DatiGenerali.DatiGeneraliDocumento.Numero)

        ' Inverting every bit of the middle byte damages the signed file, and LoadFE is expected
        ' to return Nothing for it rather than throw.
        signed(signed.Length \ 2) = CByte(signed(signed.Length \ 2) Xor &HFF)
        File.WriteAllBytes(p7m, signed)
        Assert.Null(fe.LoadFE(p7m))
    End Sub

    <Fact>
    Public Sub MalformedFileGivesNothing()
        Dim xml As String = Path.Combine(Ind40Tests.TempFolder(), "bad.xml")
        ' The root tag is cut off, and loading it must give Nothing instead of an exception.
        File.WriteAllText(xml, "<p:FatturaElettronica")
        Assert.Null(fe.LoadFE(xml))
    End Sub

    <Fact>
    Public Sub PdfAttachmentOfAReceivedInvoiceIsWritten()
        Dim received As FatturaElettronica = fe.LoadFE(WrittenInvoice())
        ' The format is switched to upper case on the loaded invoice, and GetAttachment is still
        ' expected to write the attachment's bytes.
        received.FatturaElettronicaBody.Allegati(0).FormatoAttachment = "PDF"
        Dim pdf As String = Path.Combine(Ind40Tests.TempFolder(), "allegato.pdf")
        fe.GetAttachment(received, pdf)
        ' The bytes are widened to Integer so the sequence compares element by element with the
        ' Integer array literal.
        Assert.Equal({37, 80, 68, 70}, File.ReadAllBytes(pdf).Select(Function(b) CInt(b)))
    End Sub

    <Fact>
    Public Sub CodeTablesStartOnTheirFirstRow()
        ' Each key is the code expected in the first row of its table. The last key has a trailing
        ' space only because "SC" is already the key for GetTipoCessionePrestazione and dictionary
        ' keys must differ; Trim removes the space before comparing.
        Dim tables As New Dictionary(Of String, ADODB.Recordset) From {
            {"RF01", fe.GetRegimeFiscale()}, {"TC01", fe.GetTipoCassaPrevidenziale()}, {"TD01", fe.GetTipoDocumento()},
            {"TP01", fe.GetTipoPagamento()}, {"N1", fe.GetNaturaOperazNonImponibili()}, {"RT01", fe.GetTipoRitenuta()},
            {"A", fe.GetCausalePagamentoRitenuta()}, {"SC", fe.GetTipoCessionePrestazione()}, {"MP01", fe.GetModalitaPagamento()},
            {"SU", fe.GetSocioUnico()}, {"LS", fe.GetStatoLiquidazione()}, {"SC ", fe.GetTipoScontoMaggiorazione()}}
        For Each table In tables
            ' The key is passed as the failure message, so a failure names the table it came from.
            Assert.True(table.Value.RecordCount > 0, table.Key)
            Assert.Equal(table.Key.Trim(), table.Value.Fields("Codice").Value)
        Next
        Dim nature As ADODB.Recordset = fe.GetNaturaOperazNonImponibili()
        ' Setting Filter limits the recordset to matching rows and moves to the first of them.
        ' N2.1 is expected with ID 21 and a start version of 1.3, while N2 carries an end version
        ' of 1.2.1.
        nature.Filter = "Codice='N2.1'"
        Assert.Equal(21, nature.Fields("ID").Value)
        Assert.Equal("1.3", nature.Fields("VersioneInizio").Value)
        nature.Filter = "Codice='N2'"
        Assert.Equal("1.2.1", nature.Fields("VersioneFine").Value)
    End Sub

End Class
