Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>
''' Each test seeds a TestHost with Company plus its own documents and runs M3Export. It then checks
''' the written XML, the dialog text or messages, and the database afterwards.
''' </summary>
Public Class M3ExportTests

    ''' <summary>
    ''' The final GDOCUMENT insert is left open after VALUES, so each test appends its own row
    ''' tuples. Company 3 has an empty register code and no bank accounts, and partner 2 has two
    ''' accounts.
    ''' </summary>
    Friend Const Company As String = "INSERT INTO SAFOPTIONS VALUES (1, 'Owner', 'GRCompany', 1);
        INSERT INTO GRCURRENCY VALUES (1, 'EUR');
        INSERT INTO GRCOMPANY VALUES (1, '70000001', 'Own Agency'), (2, '10000002', 'Partner & Co'), (3, '', 'No Accounts');
        INSERT INTO GRBANK VALUES (1, 'HABAEE2X', 'Swedbank', 'HABAEE2X');
        INSERT INTO GRBANKACCOUNT VALUES (1, 1, 1, 'EE382200221020145685', 1, 1), (2, 2, 1, 'EE932200001234567890', 0, 1),
            (3, 2, 1, 'EE112200001111111111', 1, 0);
        INSERT INTO GDOCUMENT (ID, ISOUTGO, DOCSTATE, ISCERTIFIED, SOURCEDOCNO, DOCDATE, TOTALAMOUNT, IDGRCURRENCY,
            EXPLANATION, REFERENCENO, PARTNERNAME, IDPARTNER, IDPARTNERBACC, IDOWNERBACC, PAYMENTTYPE, STATEREFERENCENO) VALUES "

    ''' <summary>
    ''' dokumendi_kp is expected to be the day of the export, while vaartuspaev carries DOCDATE.
    ''' </summary>
    Private Shared ReadOnly Today As String = Date.Today.ToString("yyyyMMdd")

    <Fact>
    Public Sub ExportsOnePaymentOrderPerValidOutgoingDocument()
        ' Document 3 is incoming (ISOUTGO 0) and document 4 has no SOURCEDOCNO. Neither reaches
        ' the file, and only document 4 is reported.
        Using host As New TestHost(Company & "
                (1, 1, 'H', 0, 'MK-1', '2026-03-05', 1250.5, 1, 'Invoice 17', '', 'Partner & Co', 2, 2, 1, 'U', 'RK-9'),
                (2, 1, 'H', 1, 'MK-2', '2026-03-06', 99.99, 1, '', '1234561', 'Partner & Co', 2, 2, 1, 'X', ''),
                (3, 0, 'H', 0, 'SL-3', '2026-03-06', 10, 1, 'Refund', '', 'Partner & Co', 2, 2, 1, '', ''),
                (4, 1, 'H', 0, '', '2026-03-07', 20, 1, 'Rent', '', 'Partner & Co', 2, 2, 1, '', '');
            UPDATE GDOCUMENT SET BOOKSTATE = 'B';
            INSERT INTO BBOOKING VALUES (1, 1, 1250.5), (2, 2, 99.99);")
            Dim file As String = host.OutFile("orders.xml")

            host.Export("M3Export", Nothing, file)

            ' Amounts are written in cents: 1250.5 gives 125050 and 99.99 gives 9999. Document 2
            ' has no explanation, so its reference number goes in viitenumber instead of
            ' makse_selgitus. PAYMENTTYPE U gives makse_tyyp K and X gives T. maksja_viitenumber
            ' is the document ID, rk_viitenumber appears only when STATEREFERENCENO is set, and
            ' the & is escaped. Line endings are normalised on both sides.
            Assert.Equal("<?xml version=""1.0"" encoding=""UTF-8""?>
<maksekorraldused>
<maksja>Own Agency</maksja>
<maksja_reg_nr>70000001</maksja_reg_nr>
<maksekorraldus>
<kirje_tunnus>**M3</kirje_tunnus>
<dok_number>MK-1</dok_number>
<dokumendi_kp>" & Today & "</dokumendi_kp>
<summa>125050</summa>
<valuuta_kood>EUR</valuuta_kood>
<makse_selgitus>Invoice 17</makse_selgitus>
<maksja_pangakonto>EE382200221020145685</maksja_pangakonto>
<saaja_pangakonto>EE932200001234567890</saaja_pangakonto>
<saaja_nimi>Partner &amp; Co</saaja_nimi>
<saaja_reg_nr>10000002</saaja_reg_nr>
<saaja_pank_nimi>Swedbank</saaja_pank_nimi>
<vaartuspaev>20260305</vaartuspaev>
<makse_tyyp>K</makse_tyyp>
<maksja_viitenumber>1</maksja_viitenumber>
<rk_viitenumber>RK-9</rk_viitenumber>
</maksekorraldus>

<maksekorraldus>
<kirje_tunnus>**M3</kirje_tunnus>
<dok_number>MK-2</dok_number>
<dokumendi_kp>" & Today & "</dokumendi_kp>
<summa>9999</summa>
<valuuta_kood>EUR</valuuta_kood>
<viitenumber>1234561</viitenumber>
<maksja_pangakonto>EE382200221020145685</maksja_pangakonto>
<saaja_pangakonto>EE932200001234567890</saaja_pangakonto>
<saaja_nimi>Partner &amp; Co</saaja_nimi>
<saaja_reg_nr>10000002</saaja_reg_nr>
<saaja_pank_nimi>Swedbank</saaja_pank_nimi>
<vaartuspaev>20260306</vaartuspaev>
<makse_tyyp>T</makse_tyyp>
<maksja_viitenumber>2</maksja_viitenumber>
</maksekorraldus>

</maksekorraldused>
".Replace(vbCrLf, vbLf), IO.File.ReadAllText(file).Replace(vbCrLf, vbLf))
            ' The same message is written to a file named after the output with ".err" added. In
            ' the dialog, each message is preceded by a CrLf.
            Assert.Contains("Document number is missing.", IO.File.ReadAllText(file & ".err"))
            Assert.Equal(vbCrLf & "Document number is missing.", host.DialogText)
            ' The uncertified exported document is sent and loses its bookings; the certified one stays.
            Assert.Equal("P", host.Value("SELECT DOCSTATE || BOOKSTATE AS V FROM GDOCUMENT WHERE ID = 1"))
            ' "HB" is DOCSTATE H joined to BOOKSTATE B, both unchanged.
            Assert.Equal("HB", host.Value("SELECT DOCSTATE || BOOKSTATE AS V FROM GDOCUMENT WHERE ID = 2"))
            Assert.Equal("2", host.Value("SELECT GROUP_CONCAT(IDDOC) AS V FROM BBOOKING"))
        End Using
    End Sub

    <Fact>
    Public Sub ListsEachFaultyDocumentAndTakesAMissingAccountFromThePartner()
        ' Documents 1 to 7 each break one rule. Document 8 lacks only its partner account, and
        ' partner 2 has accounts to take it from.
        Using host As New TestHost(Company & "
                (1, 1, 'H', 0, 'MK-1', '2026-03-05', NULL, 1, 'x', '', 'Partner & Co', 2, 2, 1, '', ''),
                (2, 1, 'H', 0, 'MK-2', '2026-03-05', 0, 1, 'x', '', 'Partner & Co', 2, 2, 1, '', ''),
                (3, 1, 'H', 0, 'MK-3', '2026-03-05', 5, NULL, 'x', '', 'Partner & Co', 2, 2, 1, '', ''),
                (4, 1, 'H', 0, 'MK-4', '2026-03-05', 5, 1, '', '', 'Partner & Co', 2, 2, 1, '', ''),
                (5, 1, 'H', 0, 'MK-5', '2026-03-05', 5, 1, 'x', '', '', 2, 2, 1, '', ''),
                (6, 1, 'H', 0, 'MK-6', NULL, 5, 1, 'x', '', 'Partner & Co', 2, 2, 1, '', ''),
                (7, 1, 'H', 0, 'MK-7', '2026-03-05', 5, 1, 'x', '', 'No Accounts', 3, NULL, 1, '', ''),
                (8, 1, 'H', 0, 'MK-8', '2026-03-05', 5, 1, 'x', '', 'Partner & Co', 2, NULL, 1, '', '');")
            Dim file As String = host.OutFile("orders.xml")

            host.Export("M3Export", Nothing, file)

            ' Messages follow document order as number, date dd.MM.yyyy, then the text. MK-6 has
            ' no date, so that part is missing. A NULL amount (MK-1) and a zero amount (MK-2) give
            ' different texts, and MK-8 is not listed.
            Assert.Equal(vbCrLf & "MK-1 05.03.2026 - Amount is empty!" &
                         vbCrLf & "MK-2 05.03.2026 - Amount is negative or null." &
                         vbCrLf & "MK-3 05.03.2026 - Document currency is missing!" &
                         vbCrLf & "MK-4 05.03.2026 - Reference number and Explanation are empty. At least one of them must be." &
                         vbCrLf & "MK-5 05.03.2026 - Partner name is missing." &
                         vbCrLf & "MK-6 - Document date is missing." &
                         vbCrLf & "MK-7 05.03.2026 - Partner bank account is missing!", host.DialogText)
            Dim written As String = IO.File.ReadAllText(file)
            ' Only MK-8 passes, so exactly one order is written.
            Assert.Single(Regex.Matches(written, "<dok_number>"))
            ' The partner's default account wins over the one with the lowest ID.
            Assert.Contains("<dok_number>MK-8</dok_number>", written)
            Assert.Contains("<saaja_pangakonto>EE112200001111111111</saaja_pangakonto>", written)
        End Using
    End Sub

    <Fact>
    Public Sub KeepStateLeavesExportedDocumentsAsTheyWere()
        ' KeepState is stored as 'True' for user 1 in section VDBankOut.
        Using host As New TestHost(Company & "(1, 1, 'H', 0, 'MK-1', '2026-03-05', 5, 1, 'x', '', 'Partner & Co', 2, 2, 1, '', '');
            INSERT INTO BBOOKING VALUES (1, 1, 5);
            INSERT INTO SAFOPTIONS VALUES (1, 'VDBankOut', 'KeepState', 'True');")
            Dim file As String = host.OutFile("orders.xml")

            host.Export("M3Export", Nothing, file)

            Assert.Contains("<dok_number>MK-1</dok_number>", IO.File.ReadAllText(file))
            Assert.Equal("H", host.Value("SELECT DOCSTATE AS V FROM GDOCUMENT"))
            Assert.Equal(1L, host.Value("SELECT COUNT(*) AS V FROM BBOOKING"))
        End Using
    End Sub

    <Fact>
    Public Sub AllTakesStateHWhileASelectionTakesAnyState()
        ' MK-2 is already in state P. KeepState keeps MK-1 at H after the first run.
        Using host As New TestHost(Company & "
                (1, 1, 'H', 0, 'MK-1', '2026-03-05', 5, 1, 'x', '', 'Partner & Co', 2, 2, 1, '', ''),
                (2, 1, 'P', 0, 'MK-2', '2026-03-05', 5, 1, 'x', '', 'Partner & Co', 2, 2, 1, '', '');
            INSERT INTO SAFOPTIONS VALUES (1, 'VDBankOut', 'KeepState', 'True');")
            Dim all As String = host.OutFile("all.xml")
            Dim selected As String = host.OutFile("selected.xml")

            ' Nothing takes only documents in state H, while an explicit ID array takes both
            ' states.
            host.Export("M3Export", Nothing, all)
            host.Export("M3Export", New Integer() {1, 2}, selected)

            Assert.Equal({"MK-1"}, DocumentNumbers(all))
            Assert.Equal({"MK-1", "MK-2"}, DocumentNumbers(selected))
        End Using
    End Sub

    <Fact>
    Public Sub StopsWithoutSendingOnOverwriteNoAFileThatCannotBeCreatedOrAMissingRegisterCode()
        Using host As New TestHost(Company & "(1, 1, 'H', 0, 'MK-1', '2026-03-05', 5, 1, 'x', '', 'Partner & Co', 2, 2, 1, '', '');")
            Dim file As String = host.OutFile("orders.xml")
            IO.File.WriteAllText(file, "earlier export")
            ' This queued answer replies No to the overwrite question.
            host.Answers.Enqueue(SAFMsgBoxResult.safNo)

            host.Export("M3Export", Nothing, file)

            ' Single also proves that no other message was shown.
            Assert.Equal("File " & file & " already exists. Overwrite?", host.Messages.Single())
            Assert.Equal("earlier export", IO.File.ReadAllText(file))
            Assert.Equal("H", host.Value("SELECT DOCSTATE AS V FROM GDOCUMENT"))

            ' Messages is cleared before each case because every case expects exactly one message.
            host.Messages.Clear()
            Dim folder As String = host.OutFile("folder.xml")
            ' A directory at the output path makes creating the file fail.
            IO.Directory.CreateDirectory(folder)
            host.Export("M3Export", Nothing, folder)

            Assert.StartsWith("Error on inserting record!", host.Messages.Single())
            Assert.Equal("H", host.Value("SELECT DOCSTATE AS V FROM GDOCUMENT"))

            ' Removing the own company's register code stops the export before any file is
            ' created.
            host.Connect.ExecuteSQL("UPDATE GRCOMPANY SET REGNO = NULL WHERE ID = 1", SQLExecuteEnum.saOther)
            host.Messages.Clear()
            Dim other As String = host.OutFile("other.xml")
            host.Export("M3Export", Nothing, other)

            Assert.Equal("Register code is missing.", host.Messages.Single())
            Assert.False(IO.File.Exists(other))
        End Using
    End Sub

    ''' <summary>
    ''' Returns the dok_number texts in file order. Each element sits on its own line, and "." does
    ''' not match a line break, so the greedy match stays within one element.
    ''' </summary>
    Friend Shared Function DocumentNumbers(File As String) As String()
        Return Regex.Matches(IO.File.ReadAllText(File), "<dok_number>(.*)</dok_number>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

End Class
