Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>
''' Runs the M5 exporter on payroll report 1 and checks the per-bank files it writes under one base
''' name: their rows and totals, the per-bank input dialogs answered from Inputs, the overwrite
''' questions, and the errors for rows that cannot be paid.
''' </summary>
Public Class M5ExportTests

    ''' <summary>
    ''' Each test appends its WRPERSON tuples here. Report 2 exists only to show that its rows stay
    ''' out, and employee 6 has empty names, which triggers the missing name error.
    ''' </summary>
    Private Const Payroll As String = "INSERT INTO SAFOPTIONS VALUES (1, 'Owner', 'GRCompany', 1);
        INSERT INTO GRCOMPANY VALUES (1, '70000001', 'Own Agency');
        INSERT INTO WPREPORT VALUES (1, 'March'), (2, 'April');
        INSERT INTO EREMPLOYEE VALUES (1, 'Mari', 'Tamm'), (2, 'Jaan', 'Kask'), (3, 'Liis', 'Mets'), (4, 'Peeter', 'Saar'),
            (5, 'Anna', 'Lepp'), (6, '', ''), (7, 'Toomas', 'Org');
        INSERT INTO WRPERSON (ID, CODE, IDEREMPLOYEE, BANKACCNO, BANKACCNO2, BANKACCNO3, IDWRPAYHOLDBACK2, IDWRPAYHOLDBACK3, ACCOUNTOWNER2) VALUES "

    ''' <summary>
    ''' Turns alternating keys and values into the dictionary that InputBox copies into the dialog,
    ''' so Entry("A", "1", "B", "2") gives A=1 and B=2. With no arguments it is empty and the dialog
    ''' keeps its offered values. An odd count makes Pairs(i + 1) run past the end.
    ''' </summary>
    Private Shared Function Entry(ParamArray Pairs As String()) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For i As Integer = 0 To Pairs.Length - 1 Step 2
            result(Pairs(i)) = Pairs(i + 1)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns one "account name amount" string per payment row, in file order. Because . does not
    ''' match a newline, each group stays on its own line, while \s* lets the tags sit on separate
    ''' lines.
    ''' </summary>
    Private Shared Function Rows(File As String) As String()
        Return Regex.Matches(IO.File.ReadAllText(File), "<saaja_pangakonto>(.*)</saaja_pangakonto>\s*<saaja_nimi>(.*)</saaja_nimi>\s*<saaja_summa>(.*)</saaja_summa>").
            Cast(Of Match)().Select(Function(m) m.Groups(1).Value & " " & m.Groups(2).Value & " " & m.Groups(3).Value).ToArray()
    End Function

    <Fact>
    Public Sub ExportsOneMassPaymentFilePerBank()
        Using host As New TestHost(Payroll & "
                (1, '48001010001', 1, 'EE382200221020145685', '', '', 0, 0, ''), (2, '38002020002', 2, 'EE471000001020145685', '', '', 0, 0, ''),
                (3, '48003030003', 3, 'EE339600001234567890', '', '', 0, 0, ''), (4, '38004040004', 4, 'EE937700771001234567', '', '', 0, 0, ''),
                (5, '48005050005', 5, 'EE124200001234567890', 'EE124200008888888888', '', 0, 0, ''),
                (6, '38006060006', 6, 'EE382200221020145686', '', '', 0, 0, ''),
                (7, '38007070007', 7, 'EE382200221020145687', 'EE471000001020145699', '', 5, 0, 'Ema Org');
            INSERT INTO WPREPORTROW (IDWPREPORT, IDWRPERSON, IDWRPAYHOLDBACK, AMOUNTBASE) VALUES
                (1, 1, 0, 1000), (1, 1, 0, 250.55), (1, 2, 0, 1200), (1, 3, 0, 900.1), (1, 4, 0, 1500), (1, 5, 0, 800),
                (1, 6, 0, 700), (1, 7, 5, 150), (2, 5, 0, 999);")
            ' The first entry fills the first bank's dialog, and the empty ones accept the later
            ' dialogs unchanged, which is how PK-1 reaches every file.
            host.Inputs.Enqueue(Entry("SourceDocNo", "PK-1", "VDate", "05.03.26", "Explanation", "Salary", "StateReferenceNo", "RK-7"))
            For i As Integer = 2 To 5
                host.Inputs.Enqueue(Entry())
            Next
            Dim base As String = host.OutFile("pay")

            ' Selection 1 is the WPREPORT ID.
            host.Export("M5Export", 1, base)

            ' Person 1's two rows are merged: 1000 + 250.55 = 1250.55, written as 125055 cents,
            ' which is both the row amount and the total.
            Assert.Equal("<?xml version=""1.0"" encoding=""UTF-8""?>
<massmakse>
<maksja>Own Agency</maksja>
<maksja_reg_nr>70000001</maksja_reg_nr>
<kirje_tunnus>**M5</kirje_tunnus>
<dok_number>PK-1</dok_number>
<dokumendi_kp>" & Date.Today.ToString("yyyyMMdd") & "</dokumendi_kp>
<valuuta_kood>EUR</valuuta_kood>
<summa>125055</summa>
<makse_selgitus>Salary</makse_selgitus>
<maksja_viitenumber>1</maksja_viitenumber>
<vaartuspaev>20260305</vaartuspaev>
<rk_viitenumber>RK-7</rk_viitenumber>
<massmakse_read>
<massmakse_rida>
<saaja_pangakonto>EE382200221020145685</saaja_pangakonto>
<saaja_nimi>Mari Tamm</saaja_nimi>
<saaja_summa>125055</saaja_summa>
</massmakse_rida>
</massmakse_read>
</massmakse>
".Replace(vbCrLf, vbLf), IO.File.ReadAllText(base & "_Swedbank.xml").Replace(vbCrLf, vbLf))
            ' Person 7's holdback 5 matches IDWRPAYHOLDBACK2, so the row is paid to BANKACCNO2
            ' under ACCOUNTOWNER2. Rows come in descending person ID, here 7 before 2.
            Assert.Equal({"EE471000001020145699 Ema Org 15000", "EE471000001020145685 Jaan Kask 120000"}, Rows(base & "_SEB.xml"))
            Assert.Equal({"EE339600001234567890 Liis Mets 90010"}, Rows(base & "_Luminor.xml"))
            Assert.Equal({"EE937700771001234567 Peeter Saar 150000"}, Rows(base & "_LHV.xml"))
            ' The April report's row of the same person stays out.
            Assert.Equal({"EE124200001234567890 Anna Lepp 80000"}, Rows(base & "_muu.xml"))
            For Each bank As String In {"_SEB", "_Luminor", "_LHV", "_muu"}
                Dim text As String = IO.File.ReadAllText(base & bank & ".xml")
                ' Each file's summa must equal the sum of its own rows.
                Assert.Contains("<summa>" & Rows(base & bank & ".xml").Sum(Function(r) CLng(r.Split(" "c).Last())) & "</summa>", text)
                Assert.Contains("<dok_number>PK-1</dok_number>", text)
            Next
            ' The person with empty names is reported by CODE and gets no row.
            Assert.Contains("38006060006 - Partner name is missing.", IO.File.ReadAllText(base & ".err"))
            Assert.Equal(vbCrLf & "38006060006 - Partner name is missing.", host.DialogText)
        End Using
    End Sub

    <Fact>
    Public Sub ChoosesTheAccountByHoldbackAndRejectsRowsThatCannotBePaid()
        ' Person 10's holdback 6 row uses account 3, and person 11's main account is empty. Person
        ' 12's holdback 7 selects BANKACCNO2, which is '0', and person 13's amount is 0.
        Using host As New TestHost(Payroll & "
                (10, '48010100010', 1, 'EE382200221020145685', '', 'EE381700000001234567', 0, 6, ''),
                (11, '38011110011', 2, '', 'EE124200008888888888', '', 0, 0, ''),
                (12, '48012120012', 3, 'EE124200001234567890', '0', '', 7, 0, 'Liis Mets'),
                (13, '38013130013', 4, 'EE382200221020145699', '', '', 0, 0, ''),
                (14, '48014140014', 5, 'EE124200005555555555', '', '', 0, 0, '');
            INSERT INTO WPREPORTROW (IDWPREPORT, IDWRPERSON, IDWRPAYHOLDBACK, AMOUNTBASE) VALUES
                (1, 10, 0, 100), (1, 10, 6, 300), (1, 11, 0, 200), (1, 12, 7, 400), (1, 13, 0, 0), (1, 14, 0, 50);")
            For i As Integer = 1 To 5
                host.Inputs.Enqueue(Entry("SourceDocNo", "PK-2", "VDate", "05.03.26"))
            Next
            Dim base As String = host.OutFile("pay")

            host.Export("M5Export", 1, base)

            ' Holdback 6 is the person's third kind: account 3, at Luminor's second code.
            Assert.Equal({"EE382200221020145685 Mari Tamm 10000"}, Rows(base & "_Swedbank.xml"))
            Assert.Equal({"EE381700000001234567 Mari Tamm 30000"}, Rows(base & "_Luminor.xml"))
            Assert.Equal({"EE124200005555555555 Anna Lepp 5000"}, Rows(base & "_muu.xml"))
            ' Person 11's only account is the second one, which a row without a holdback does not
            ' use, so no file is made for that bank.
            Assert.False(IO.File.Exists(base & "_SEB.xml"))
            ' An account of '0' counts as missing, and an amount of 0 is rejected like a negative
            ' one. Errors come in descending person ID.
            Assert.Equal(vbCrLf & "38013130013 - Peeter Saar - Amount is negative or null." &
                         vbCrLf & "48012120012 - Liis Mets - Partner bank account is missing!" &
                         vbCrLf & "38011110011 - Jaan Kask - Partner bank account is missing!", host.DialogText)
        End Using
    End Sub

    <Fact>
    Public Sub TheTotalIsTheSumOfTheRowsAsWritten()
        ' Amounts in fractions of a cent, and a row without a holdback kind after one paid to account 2.
        Using host As New TestHost(Payroll & "
                (21, '48001010001', 1, 'EE382200221020145685', '', '', 0, 0, ''), (22, '38002020002', 2, 'EE382200221020145686', '', '', 0, 0, ''),
                (23, '48003030003', 3, 'EE382200221020145687', 'EE471000001020145685', '', 5, 0, ''),
                (24, '38004040004', 4, '', 'EE382200221020145688', '', 5, 0, '');
            INSERT INTO WPREPORTROW (IDWPREPORT, IDWRPERSON, IDWRPAYHOLDBACK, AMOUNTBASE) VALUES
                (1, 21, 0, 10.004), (1, 22, 0, 20.004), (1, 23, NULL, 200), (1, 24, 5, 100);")
            host.Inputs.Enqueue(Entry("SourceDocNo", "PK-5", "VDate", "05.03.26"))
            Dim base As String = host.OutFile("pay")

            host.Export("M5Export", 1, base)

            ' Person 23's NULL holdback does not match its IDWRPAYHOLDBACK2, so it is paid from
            ' BANKACCNO. Person 24's holdback 5 selects BANKACCNO2 although its main account is
            ' empty. 10.004 is written as 1000.
            Assert.Equal({"EE382200221020145688 Peeter Saar 10000", "EE382200221020145687 Liis Mets 20000",
                          "EE382200221020145686 Jaan Kask 2000", "EE382200221020145685 Mari Tamm 1000"}, Rows(base & "_Swedbank.xml"))
            ' The rounded rows add to 10000 + 20000 + 2000 + 1000 = 33000, whereas rounding the
            ' raw sum 330.008 would give 33001.
            Assert.Contains("<summa>33000</summa>", IO.File.ReadAllText(base & "_Swedbank.xml"))
        End Using
    End Sub

    <Fact>
    Public Sub ABankFileThatCannotBeOpenedEndsTheExportWithAnError()
        Using host As New TestHost(Payroll & "(1, '48001010001', 1, 'EE382200221020145685', '', '', 0, 0, '');
            INSERT INTO WPREPORTROW (IDWPREPORT, IDWRPERSON, IDWRPAYHOLDBACK, AMOUNTBASE) VALUES (1, 1, 0, 10);")
            host.Inputs.Enqueue(Entry("SourceDocNo", "PK-6", "VDate", "05.03.26"))
            Dim base As String = host.OutFile("pay")
            ' A directory at the bank file's path makes opening it fail.
            IO.Directory.CreateDirectory(base & "_Swedbank.xml")

            host.Export("M5Export", 1, base)

            Assert.StartsWith("Error on inserting record!", host.Messages.Single())
            Assert.Contains("Error on inserting record!", IO.File.ReadAllText(base & ".err"))
        End Using
    End Sub

    <Fact>
    Public Sub RemembersTextsPerBankAndAsksBeforeOverwritingABankFile()
        Const Data As String = Payroll & "
                (1, '48001010001', 1, 'EE382200221020145685', '', '', 0, 0, ''), (2, '38002020002', 2, 'EE471000001020145685', '', '', 0, 0, '');
            INSERT INTO WPREPORTROW (IDWPREPORT, IDWRPERSON, IDWRPAYHOLDBACK, AMOUNTBASE) VALUES (1, 1, 0, 10), (1, 2, 0, 20);"
        Using host As New TestHost(Data)
            Dim base As String = host.OutFile("pay")
            ' The first run gives each bank its own explanation and state reference number.
            host.Inputs.Enqueue(Entry("SourceDocNo", "PK-3", "VDate", "05.03.26", "Explanation", "Swedbank pay", "StateReferenceNo", "RK-1"))
            host.Inputs.Enqueue(Entry("Explanation", "SEB pay", "StateReferenceNo", "RK-2"))
            host.Export("M5Export", 1, base)
            ' Replaces the first bank's file so the test can see whether it is overwritten.
            IO.File.WriteAllText(base & "_Swedbank.xml", "earlier export")
            ' Clears the dialogs recorded by the first run, so that only the second run's dialogs
            ' are counted.
            host.Offered.Clear()
            host.Answers.Enqueue(SAFMsgBoxResult.safNo)
            host.Answers.Enqueue(SAFMsgBoxResult.safYes)
            ' Only one entry is needed because the declined bank opens no dialog, so this entry
            ' goes to the second bank.
            host.Inputs.Enqueue(Entry("SourceDocNo", "PK-4"))

            host.Export("M5Export", 1, base)

            ' Messages is not cleared between runs, so Skip(1) passes one earlier message. The
            ' questions come in the same bank order as the files.
            Assert.Equal({"File """ & base & "_Swedbank.xml"" already exists. Overwrite?", "File """ & base & "_SEB.xml"" already exists. Overwrite?"}, host.Messages.Skip(1).Take(2))
            Assert.Equal("earlier export", IO.File.ReadAllText(base & "_Swedbank.xml"))
            Assert.Contains("<dok_number>PK-4</dok_number>", IO.File.ReadAllText(base & "_SEB.xml"))
            ' The second bank's dialog offers the texts it got in the first run, while the
            ' document number comes back empty and the value date is reset to today.
            Assert.Equal("Data for SEB bank export file: SourceDocNo=; Explanation=SEB pay; ReferenceNo=; VDate=" & Date.Today.ToString("dd.MM.yy") & "; StateReferenceNo=RK-2", host.Offered.Single())
        End Using
    End Sub

    <Fact>
    Public Sub AnEmptyDocumentNumberAsksAndCancelEndsTheExport()
        Using host As New TestHost(Payroll & "(1, '48001010001', 1, 'EE382200221020145685', '', '', 0, 0, '');
            INSERT INTO WPREPORTROW (IDWPREPORT, IDWRPERSON, IDWRPAYHOLDBACK, AMOUNTBASE) VALUES (1, 1, 0, 10);")
            ' The empty SourceDocNo fails the check, and answering Cancel to the message ends the
            ' export before any file is written.
            host.Inputs.Enqueue(Entry("SourceDocNo", "", "Explanation", "Salary"))
            host.Answers.Enqueue(SAFMsgBoxResult.safCancel)
            Dim base As String = host.OutFile("pay")

            host.Export("M5Export", 1, base)

            Assert.Equal("DocNo and Dealdate must be filled.", host.Messages.Single())
            Assert.False(IO.File.Exists(base & "_Swedbank.xml"))
        End Using
    End Sub

End Class
