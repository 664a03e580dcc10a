''' <summary>
''' Runs the M4 exporter through TestHost on a small SQLite database of foreign outgoing payment
''' documents. It checks the XML it writes, the .err file and dialog text it produces, and the
''' document states and booking rows it leaves. Each test appends its own GDOCUMENT tuples to the
''' shared Foreign script, so that script must keep ending with the open VALUES clause. The cases
''' are a successful export, checks that fail and leave no file, a file that cannot be created, and
''' a cancel from the Notify callback.
''' </summary>
Public Class M4ExportTests

    ''' <summary>
    ''' The Owner option makes company 1 the payer, account 5 belongs to partner 4 at bank 3, and
    ''' account 6 has a NULL bank, which the second test uses for the missing bank name check.
    ''' </summary>
    Private Const Foreign As String = "INSERT INTO SAFOPTIONS VALUES (1, 'Owner', 'GRCompany', 1);
        INSERT INTO GRCURRENCY VALUES (1, 'EUR');
        INSERT INTO GRCOMPANY VALUES (1, '70000001', 'Own Agency'), (4, 'HRB 1234', 'Müller GmbH');
        INSERT INTO GRBANK VALUES (1, 'HABAEE2X', 'Swedbank', 'HABAEE2X'), (3, 'COBADEFF', 'Commerzbank', 'COBADEFFXXX');
        INSERT INTO GRBANKACCOUNT VALUES (1, 1, 1, 'EE382200221020145685', 1, 1), (5, 4, 3, 'DE89370400440532013000', 1, 1),
            (6, 4, NULL, 'DE02120300000000202051', 0, 0);
        INSERT INTO GDOCUMENT (ID, ISOUTGO, DOCSTATE, ISCERTIFIED, SOURCEDOCNO, DOCDATE, TOTALAMOUNT, IDGRCURRENCY,
            EXPLANATION, REFERENCENO, PARTNERNAME, IDPARTNER, PARTNERADDR, IDPARTNERBACC, IDOWNERBACC,
            PAYMENTTYPE, STATEREFERENCENO, PAYMENTBALANCECODE, COUNTRY) VALUES "

    <Fact>
    Public Sub ExportsForeignPaymentOrdersWithTheirOwnFields()
        ' Document 11 has every field filled, while document 12 has a NULL COUNTRY, so only 11
        ' reaches the file and 12 goes to the error list.
        Using host As New TestHost(Foreign & "
                (11, 1, 'H', 0, 'VM-201', '2026-03-10', 1500, 1, 'Invoice 5', '', 'Müller GmbH', 4, 'Hauptstr. 1, Berlin', 5, 1, 'E', 'RK-1', '221', 'DE'),
                (12, 1, 'H', 0, 'VM-202', '2026-03-11', 10, 1, 'Invoice 6', '', 'Müller GmbH', 4, '', 5, 1, '', '', '221', NULL);
            INSERT INTO BBOOKING VALUES (11, 11, 1500);")
            Dim file As String = host.OutFile("foreign.xml")

            host.Export("M4Export", Nothing, file)

            ' The amount is written in cents, so 1500 becomes 150000. dokumendi_kp is today while
            ' vaartuspaev comes from DOCDATE, maksja_viitenumber is the document ID, and the bank
            ' code comes from the bank's fourth column, not its second. Both sides are normalised
            ' to LF.
            Assert.Equal("<?xml version=""1.0"" encoding=""UTF-8""?>
<maksekorraldused>
<maksja>Own Agency</maksja>
<maksja_reg_nr>70000001</maksja_reg_nr>
<maksekorraldus>
<kirje_tunnus>**M4</kirje_tunnus>
<dok_number>VM-201</dok_number>
<dokumendi_kp>" & Date.Today.ToString("yyyyMMdd") & "</dokumendi_kp>
<summa>150000</summa>
<valuuta_kood>EUR</valuuta_kood>
<makse_selgitus>Invoice 5</makse_selgitus>
<maksja_pangakonto>EE382200221020145685</maksja_pangakonto>
<saaja_pangakonto>DE89370400440532013000</saaja_pangakonto>
<saaja_nimi>Müller GmbH</saaja_nimi>
<saaja_reg_nr>HRB 1234</saaja_reg_nr>
<saaja_aadress>Hauptstr. 1, Berlin</saaja_aadress>
<saaja_pank_nimi>Commerzbank</saaja_pank_nimi>
<saaja_pank_kood>COBADEFFXXX</saaja_pank_kood>
<vaartuspaev>20260310</vaartuspaev>
<makse_tyyp>K</makse_tyyp>
<saaja_riik>DE</saaja_riik>
<maksebilansi_kood>221</maksebilansi_kood>
<maksja_viitenumber>11</maksja_viitenumber>
<rk_viitenumber>RK-1</rk_viitenumber>
</maksekorraldus>

</maksekorraldused>
".Replace(vbCrLf, vbLf), IO.File.ReadAllText(file).Replace(vbCrLf, vbLf))
            ' The error list is written beside the output file, named with .err appended to its
            ' full name.
            Assert.Contains("VM-202 11.03.2026 - Country code is missing.", IO.File.ReadAllText(file & ".err"))
            ' Each dialog message starts with a CRLF, even when it is the only one.
            Assert.Equal(vbCrLf & "VM-202 11.03.2026 - Country code is missing.", host.DialogText)
            ' An exported document moves from state H to P and its BBOOKING row is removed.
            Assert.Equal("P", host.Value("SELECT DOCSTATE AS V FROM GDOCUMENT WHERE ID = 11"))
            Assert.Equal(0L, host.Value("SELECT COUNT(*) AS V FROM BBOOKING"))
        End Using
    End Sub

    <Fact>
    Public Sub ListsDocumentsThatFailTheForeignPaymentChecks()
        ' Each has a reference number, which is enough for M3 but not for M4's explanation check.
        Using host As New TestHost(Foreign & "
                (13, 1, 'H', 0, 'VM-203', '2026-03-11', 10, 1, '', 'RF18', 'Müller GmbH', 4, '', 5, 1, '', '', '221', 'DE'),
                (14, 1, 'H', 0, 'VM-204', '2026-03-11', 10, 1, 'x', 'RF18', 'Müller GmbH', 4, '', 6, 1, '', '', '221', 'DE'),
                (15, 1, 'H', 0, 'VM-205', '2026-03-11', 10, 1, 'x', 'RF18', 'Müller GmbH', 4, '', 5, 1, '', '', '', 'DE'),
                (16, 1, 'H', 0, 'VM-206', '2026-03-11', 10, 1, 'x', 'RF18', 'Müller GmbH', 4, '', 5, 1, '', '', '0', 'DE');")
            Dim file As String = host.OutFile("foreign.xml")

            host.Export("M4Export", Nothing, file)

            ' Errors come in document order, and an empty balance code and the value 0 give the
            ' same message.
            Assert.Equal(vbCrLf & "VM-203 11.03.2026 - Explanation is missing." &
                         vbCrLf & "VM-204 11.03.2026 - Partner bank name is missing." &
                         vbCrLf & "VM-205 11.03.2026 - Payment balance code is missing!" &
                         vbCrLf & "VM-206 11.03.2026 - Payment balance code is missing!", host.DialogText)
            ' When no document passes the checks, no output file is created.
            Assert.False(IO.File.Exists(file))
        End Using
    End Sub

    <Fact>
    Public Sub AFileThatCannotBeCreatedStopsBeforeTheDocumentIsSent()
        Using host As New TestHost(Foreign & "
                (11, 1, 'H', 0, 'VM-201', '2026-03-10', 1500, 1, 'Invoice 5', '', 'Müller GmbH', 4, '', 5, 1, '', '', '221', 'DE');
            INSERT INTO BBOOKING VALUES (11, 11, 1500);")
            Dim folder As String = host.OutFile("foreign.xml")
            ' A directory with the output file's name makes creating the file fail.
            IO.Directory.CreateDirectory(folder)

            host.Export("M4Export", Nothing, folder)

            Assert.StartsWith("Error on inserting record!", host.Messages.Single())
            Assert.Contains("Error on inserting record!", IO.File.ReadAllText(folder & ".err"))
            ' The failure comes before any document is marked, so the state stays H and the
            ' booking row remains.
            Assert.Equal("H", host.Value("SELECT DOCSTATE AS V FROM GDOCUMENT WHERE ID = 11"))
            Assert.Equal(1L, host.Value("SELECT COUNT(*) AS V FROM BBOOKING"))
        End Using
    End Sub

    <Fact>
    Public Sub CancelInProgressStopsWithoutTheClosingTag()
        Using host As New TestHost(Foreign & "
                (11, 1, 'H', 0, 'VM-201', '2026-03-10', 1500, 1, 'Invoice 5', '', 'Müller GmbH', 4, '', 5, 1, '', '', '221', 'DE'),
                (12, 1, 'H', 0, 'VM-202', '2026-03-11', 10, 1, 'Invoice 6', '', 'Müller GmbH', 4, '', 5, 1, '', '', '221', 'DE');
            INSERT INTO SAFOPTIONS VALUES (1, 'VDBankOut', 'KeepState', 1);")
            Dim file As String = host.OutFile("foreign.xml")
            ' Every Notify call now answers False, and the export stops after the first document,
            ' leaving the root unclosed and showing no message box.
            host.NotifyAnswer = False

            host.Export("M4Export", Nothing, file)

            Dim written As String = IO.File.ReadAllText(file)
            Assert.Equal({"VM-201"}, M3ExportTests.DocumentNumbers(file))
            Assert.DoesNotContain("</maksekorraldused>", written)
            Assert.Empty(host.Messages)
            ' KeepState leaves the written document as it was.
            Assert.Equal("H", host.Value("SELECT DOCSTATE AS V FROM GDOCUMENT WHERE ID = 11"))
        End Using
    End Sub

End Class
