' Exports payment documents, chosen by selection or by the current filter, to an XML file through
' the host's import/export plug-in interface. ExportData turns the selection into a WHERE clause,
' loads the documents, reads the owner company, then checks each document and builds one
' maksekorraldus element for each one that passes. The file is opened only when the first document
' passes, and the header is written with it. Failures are gathered into one error text, which is
' appended to a .err file beside the export and shown in a dialog. Unless the user's KeepState
' option is set, each written uncertified document has its state and bookings reset. Option
' Compare Text makes every string comparison and InStr here ignore case, so "shr" matches "SHR".
Option Compare Text

Imports Mellaria.SAF
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFCompNET

''' <summary>
''' Export-only plug-in: ExportData does all the work, SetOptions needs no dialog, and ImportData
''' does nothing.
''' </summary>
Public Class M3Export
    Implements ISAFImportExportNET

    ''' <summary>
    ''' Set by the host through the Callback property and used for message boxes and for the
    ''' progress display with id 123. ExportData calls it without checking for Nothing in several
    ''' places, so it must be set before an export.
    ''' </summary>
    Private mCallback As ISAFCallback
    ''' <summary>
    ''' Holds the FileMask set at construction and the Refresh value that ExportData writes for the
    ''' host to read afterwards.
    ''' </summary>
    Private mProperties As ISAFParams
    ''' <summary>
    ''' Taken from the exported object at the start of each export and used for the user option and
    ''' the bank-account lookup.
    ''' </summary>
    Private mSAFConnect As ISAFConnect

    Private WriteOnly Property ISAFImportExportNET_Callback() As ISAFCallback Implements ISAFImportExportNET.Callback
        Set(ByVal Value As ISAFCallback)
            mCallback = Value
        End Set
    End Property

    Private Property ISAFImportExportNET_Properties() As ISAFParams Implements ISAFImportExportNET.Properties
        Get
            ISAFImportExportNET_Properties = mProperties
        End Get
        Set(ByVal Value As ISAFParams)
            mProperties = Value
        End Set
    End Property

    ''' <summary>
    ''' The name has no special meaning in .NET, so the constructor below must call it to create the
    ''' parameter set and its FileMask.
    ''' </summary>
    Private Sub Class_Initialize()
        mProperties = VB6Helper.VB6Helper.CreateParams()
        SAFServFunctions.ParamsValue(mProperties, "FileMask") = SStr(UIStrings.safStrings.strFileMaskM, "", "")
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub
    Private Sub Class_Terminate()
        mProperties = Nothing
    End Sub

    ''' <summary>
    ''' The result is never assigned, so every path returns Nothing. The outcome reaches the caller
    ''' only through the written file, the .err log, message boxes and the Refresh parameter.
    ''' </summary>
    Private Function ISAFImportExportNET_ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData
        Dim i, j As Integer
        Dim strSelection, strWhere As String
        Dim bExportAll, bVDBankKeepState As Boolean
        Dim MsgRes As SAFMsgBoxResult
        Dim CompRegNo, CompName As String
        Dim bOnlyOutGou As Boolean
        Dim oDocRs As ISAFObject
        Dim ProcPercent As Double
        Dim LineNo As Integer
        Dim MyFile As System.IO.StreamWriter
        Dim ExtraStr, PANGAKOOD, SAAJAPANGAKONTO, KUUPAEV, MAKSEKULU, DokNumber, DokKP, HEADER, ERRORS, SUMMA, VALUUTA, MAKSESELGITUS, VIITENUMBER, MAKSJAPANGAKONTO As String
        Dim SAAJAPANGANIMI, SAAJANIMI, SAAJAREGNR, SAAJAADRESS, MAKSETYYP, RKVIITENUMBER As String
        Dim bFirstWrite As Boolean
        Dim strErrMsg As String
        Dim bIsFileOpen As Boolean

        MyFile = Nothing
        ERRORS = ""

        On Error GoTo lblErr1

        strErrMsg = SStr(UIStrings.safStrings.str_ErrInsertRecord)
        bFirstWrite = False

        If SAFObject Is Nothing Then
            Return Nothing
        End If
        mSAFConnect = SAFObject.SAFConnect

        ' When this option is False, every uncertified document that is written to the file is
        ' afterwards reset in the database (see below).
        bVDBankKeepState = mSAFConnect.GetUserOption(SAFObject.SAFConnect.UserID, "VDBankOut", "KeepState", False, False)

        ' Adds ".xml" only when the name has a folder part and its last segment has no dot. For
        ' example "C:\out\pay" becomes "C:\out\pay.xml", while "C:\out\pay.v1" and a bare "pay"
        ' stay unchanged.
        If Trim(FileName) <> "" Then
            If InStr(FileName, "\") > 0 Then
                Dim strarr() As String
                strarr = Split(FileName, "\", , CompareMethod.Text)
                If InStr(1, strarr(UBound(strarr)), ".") = 0 Then
                    FileName = FileName & ".xml"
                End If
            End If
        End If

        ' Default for a filter or multi-row export. It is narrowed to RefreshCurrent below when
        ' only one row was chosen, and cleared at lblErr1 when the export fails.
        SAFServFunctions.ParamsValue(mProperties, "Refresh") = "RefreshAll"
        If Not IsNothing(Selection) Then
            If IsArray(Selection) Then
                ' After the loop i is UBound + 1. For a zero-based array {42}, i ends at 1, which
                ' gives RefreshCurrent and strWhere "ID IN (42)". Mid drops the leading comma.
                For i = LBound(Selection) To UBound(Selection)
                    strSelection = strSelection & "," & CStr(CType(Selection, Array).GetValue(i))
                Next i
                If i = 1 Then
                    SAFServFunctions.ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
                End If
                strWhere = "ID IN (" & Mid(strSelection, 2) & ")"
            ElseIf IsNumeric(Selection) Then
                strWhere = "ID=" & CStr(Selection)
                SAFServFunctions.ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
            Else
                ' Any other value is used as the WHERE text as it stands.
                strWhere = Selection
            End If
        Else
            ' With no selection, the object's own filter decides the rows, and bExportAll later
            ' restricts the export to documents whose DocState is "H".
            bExportAll = True
            strWhere = SAFObject.Filter
        End If

        oDocRs = mSAFConnect.Parent.InitObject(SAFObject.SAFType, "", strWhere, "", SAFRecordSetType.saSnapShot)
        ' An empty result only shows a message. ERRORS is still empty at this point, so no .err
        ' file is written.
        If oDocRs.Count = 0 Then
            mCallback.MsgBox(1, SStr(UIStrings.safStrings.msg_DontExist), SAFMsgBoxStyle.vbExclamation + SAFMsgBoxStyle.vbOKOnly, "", "", 0)
            GoTo lblExit
        Else
            ' Progress is shown as ProcPercent * (LineNo - 1). For 4 documents ProcPercent is 20,
            ' the first record shows 40 % (LineNo 3), and the fourth shows 100 % (LineNo 6).
            ProcPercent = 100 / (oDocRs.Count + 1)
            LineNo = 2
        End If

        ' From here on, runtime errors no longer reach lblErr1: a failing statement is skipped and
        ' the export continues. Only errors raised before this line, or in creating and writing
        ' the export file, are reported through strErrMsg.
        On Error Resume Next
        If System.IO.File.Exists(FileName) Then
            MsgRes = mCallback.MsgBox(1, SStr(UIStrings.safStrings.msg_OverwriteFile, FileName), SAFMsgBoxStyle.vbQuestion + SAFMsgBoxStyle.vbYesNo, "", "", 0)
            If MsgRes = SAFMsgBoxResult.vbNo Then
                GoTo lblExit
            End If
        End If

        If Not (mCallback Is Nothing) Then
            mCallback.Notify(123, enuSAFNotifies.snfSet, "", 1)
            mCallback.Notify(123, enuSAFNotifies.snfMaximum, "", oDocRs.Count + 1)
            mCallback.Notify(123, enuSAFNotifies.snfSet, "", 1)
        End If

        Dim oRs As ISAFObject = oDocRs
        j = 0
        ExtraStr = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf
        ExtraStr = ExtraStr & "<maksekorraldused>" & vbCrLf

        ' The owner company is read from the user's Owner/GRCompany option. Its registration
        ' number and name go into the header. A missing value ends the export before any file is
        ' created.
        Dim IDGRCompany As Integer = oRs.SAFConnect.GetOption(oRs.SAFConnect.UserID, "Owner", "GRCompany", "", False)
        Dim rsComp As ISAFObject = oRs.SAFConnect.Parent.InitObject("SELECT REGNO,NAME from GRCOMPANY WHERE ID=" & IDGRCompany, "", "", "", SAFRecordSetType.saSnapShot)
        ' Check if reg. code is entered for own organisation
        CompRegNo = Check(rsComp.Field("REGNO"))

        If CompRegNo = "" Then
            mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_RegNo), SAFMsgBoxStyle.vbExclamation + SAFMsgBoxStyle.vbOKOnly, "", "", 0)
            GoTo lblExit
        End If

        CompName = Check(rsComp.Field("NAME"))
        If CompName = "" Then
            mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_Name), SAFMsgBoxStyle.vbExclamation + SAFMsgBoxStyle.vbOKOnly, "", "", 0)
            GoTo lblExit
        End If

        ExtraStr = ExtraStr & WriteTag("maksja", CompName, 0, 80, True) & WriteTag("maksja_reg_nr", CompRegNo, 0, 15, True)

        ' The header is held back until the first document passes every check. If every document
        ' fails, it is never written.
        HEADER = ExtraStr
        ' Stays True only while no record with a nonzero IsOutGo has been seen. It then selects
        ' the msg_OutGousOnly message after the loop.
        bOnlyOutGou = True

        While Not oRs.EOF
            ' Records with IsOutGo = 0 are skipped without an error entry. When exporting by
            ' filter, records not in state "H" are skipped the same way. An explicit selection
            ' bypasses the state check.
            If CInt(oRs.Field("IsOutGo")) = 0 Then
                GoTo lblNexRecord
            ElseIf CStr(oRs.Field("DocState")) <> "H" AndAlso bExportAll Then
                bOnlyOutGou = False
                GoTo lblNexRecord
            Else
                bOnlyOutGou = False
            End If

            ' Every field is cleared for each record, so a value from the previous document cannot
            ' leak into this one when a lookup returns nothing.
            ExtraStr = ""
            MAKSJAPANGAKONTO = ""
            PANGAKOOD = ""
            SAAJAPANGAKONTO = ""
            SAAJAPANGANIMI = ""
            DokNumber = ""
            DokKP = ""
            SUMMA = ""
            VALUUTA = ""
            MAKSESELGITUS = ""
            VIITENUMBER = ""
            SAAJANIMI = ""
            SAAJAREGNR = ""
            SAAJAADRESS = ""
            KUUPAEV = ""
            MAKSEKULU = ""
            RKVIITENUMBER = ""
            MAKSETYYP = ""

            ' opening tag in XML
            ExtraStr = ExtraStr & "<maksekorraldus>" & vbCrLf

            ' marker of current line
            ExtraStr = ExtraStr & WriteTag("kirje_tunnus", "**M3", 0, 0, True)

            ' document number
            DokNumber = Check(oRs.Field("SourceDocNo"))
            ' Each failed check below follows the same rule: add a line to ERRORS and go to
            ' lblNexRecord. The document is then neither written nor reset.
            If DokNumber = "" Then
                ERRORS = ERRORS & vbCrLf & SStr(UIStrings.safStrings.msg_DocNo)
                GoTo lblNexRecord
            End If

            ' The document date in DD.MM.YYYY is used in error messages. The date itself is
            ' formatted to YYYYMMDD later for the value-date tag.
            KUUPAEV = Check(VB6Helper.VB6Helper.Vb6Format(oRs.Field("DocDate"), "DD.MM.YYYY"))

            If KUUPAEV = "" Then
                ERRORS = ERRORS & vbCrLf & DokNumber & " - " & SStr(UIStrings.safStrings.msg_Date)
                GoTo lblNexRecord
            End If

            ' document submission date - currently automatically
            DokKP = Check(VB6Helper.VB6Helper.Vb6Format(Now, "YYYYMMDD"))

            ' amount
            SUMMA = Check(CDbl(SAFServFunctions.Round(oRs.Field("TotalAmount"), 2)) * 100)
            ' The rounded amount is multiplied by 100, so 12.50 becomes "1250". It must fit in 15
            ' characters. The final test compares the text as a number, so zero and negative
            ' amounts are rejected.
            If SUMMA = "" Then
                ERRORS = ERRORS & vbCrLf & DokNumber & " " & KUUPAEV & " - " & SStr(UIStrings.safStrings.str_ErrAmountIsEmpty)
                GoTo lblNexRecord
            ElseIf Len(SUMMA) > 15 Then
                ERRORS = ERRORS & vbCrLf & DokNumber & " " & KUUPAEV & " - " & SStr(UIStrings.safStrings.msg_AmountLen)
                GoTo lblNexRecord
            ElseIf SUMMA <= 0 Then
                ERRORS = ERRORS & vbCrLf & DokNumber & " " & KUUPAEV & " - " & SStr(UIStrings.safStrings.msg_AmountNeg)
                GoTo lblNexRecord
            End If

            ' currency
            VALUUTA = Check(oRs.Field("GRCurrency.Code"))
            If VALUUTA = "" Then
                ERRORS = ERRORS & vbCrLf & DokNumber & " " & KUUPAEV & " - " & SStr(UIStrings.safStrings.str_ErrCurrencyMissing)
                GoTo lblNexRecord
            End If

            ' payment description
            MAKSESELGITUS = Check(oRs.Field("Explanation"))
            ' reference number
            VIITENUMBER = Check(oRs.Field("ReferenceNo"))
            ' At least one of reference number and explanation is required. Either one alone is
            ' enough.
            If VIITENUMBER = "" And MAKSESELGITUS = "" Then
                ERRORS = ERRORS & vbCrLf & DokNumber & " " & KUUPAEV & " - " & SStr(UIStrings.safStrings.msg_RefNoExpl)
                GoTo lblNexRecord
            End If

            ' receiver's name
            SAAJANIMI = Check(oRs.Field("PartnerName"))
            If SAAJANIMI = "" Then
                ERRORS = ERRORS & vbCrLf & DokNumber & " " & KUUPAEV & " - " & SStr(UIStrings.safStrings.msg_PartnerName)
                GoTo lblNexRecord
            End If
            ' receiver's reg.number or personal identity code
            SAAJAREGNR = Check(oRs.Field("Partner.REGNO"))
            ' receiver's address
            SAAJAADRESS = Check(oRs.Field("PartnerAddr"))

            ' receiver's bank name
            SAAJAPANGANIMI = Check(oRs.Field("PartnerBAcc.GRBank.Name"))
            ' payment type
            MAKSETYYP = Check(oRs.Field("PaymentType"))
            ' "U" and "E" become "K". Every other value, including empty, becomes "T".
            If MAKSETYYP = "U" Then
                MAKSETYYP = "K"
            ElseIf MAKSETYYP = "E" Then
                MAKSETYYP = "K"
            Else
                MAKSETYYP = "T"
            End If
            ' commission fee for payment
            MAKSEKULU = Check(oRs.Field("PaymentCost"))
            ' SHR, OUR and BEN map to K, M and S. Any other value, including empty, gives an empty
            ' string.
            If MAKSEKULU = "SHR" Then
                MAKSEKULU = "K"
            ElseIf MAKSEKULU = "OUR" Then
                MAKSEKULU = "M"
            ElseIf MAKSEKULU = "BEN" Then
                MAKSEKULU = "S"
            Else
                MAKSEKULU = ""
            End If

            ' Receiver's reference number
            RKVIITENUMBER = Check(oRs.Field("StateReferenceNo"))

            ' payer's account
            MAKSJAPANGAKONTO = Check(oRs.Field("OwnerBAcc.BankAccNo"))

            ' receiver's bank account
            SAAJAPANGAKONTO = Check(oRs.Field("PartnerBAcc.BankAccNo"))
            ' PANGAKOOD is cleared for every document, so this lookup always runs. A receiver account
            ' already on the document is kept, and the query only fills one that is missing. The
            ' partner's default account wins, then one shown in reports, then the lowest ID.
            If Trim(PANGAKOOD) = "" Or Trim(SAAJAPANGAKONTO) = "" Then
                With mSAFConnect.Parent
                    ' ABS makes a flag stored as -1 or 1 sort before 0. The partner ID goes into
                    ' the SQL through CLng, so only a number can be inserted there.
                    Dim strSQL As String = "SELECT TOP 1 B.Code AS BankCode, A.BankAccNo AS BAccNo FROM GRBank B  inner join GRBankAccount A on b.id=a.idgrbank where  A.IDGRCompany=" & CLng(oRs.Field("IDPartner")) & " ORDER BY ABS(A.IsDefault) DESC, ABS(A.ShowInReport) DESC, A.ID"
                    Dim rsTemp As ISAFObject = .InitObject(strSQL, "", "", "", SAFRecordSetType.saForwardOnly)
                    With rsTemp
                        If Not .EOF Then
                            PANGAKOOD = Check(.Field("BankCode"))
                            If SAAJAPANGAKONTO = "" Then
                                SAAJAPANGAKONTO = Check(.Field("BAccNo"))
                            End If
                        End If
                    End With
                    ' The bank code found here is not written into any tag. Only the receiver
                    ' account taken from the lookup is used.
                    rsTemp = Nothing
                End With
            End If

            ' A receiver account is still required after the lookup. Without one the document is
            ' logged and skipped.
            If Trim(SAAJAPANGAKONTO) = "" Then
                ERRORS = ERRORS & vbCrLf & DokNumber & " " & KUUPAEV & " - " & SStr(UIStrings.safStrings.str_ErrPartnerBAccMissing)
                GoTo lblNexRecord
            End If

            KUUPAEV = VB6Helper.VB6Helper.Vb6Format(oRs.Field("DocDate"), "YYYYMMDD")

            ' tag document number
            ExtraStr = ExtraStr & WriteTag("dok_number", DokNumber, 0, 8, False)

            ' tag document submission date
            ExtraStr = ExtraStr & WriteTag("dokumendi_kp", DokKP, 0, 0, True)

            ' tag amount
            ExtraStr = ExtraStr & WriteTag("summa", SUMMA, 0, 0, True)

            ' tag currency
            ExtraStr = ExtraStr & WriteTag("valuuta_kood", VALUUTA, 0, 3, True)

            ' tag payment description
            ExtraStr = ExtraStr & WriteTag("makse_selgitus", MAKSESELGITUS, 0, 140, True)

            ' tag reference number
            ExtraStr = ExtraStr & WriteTag("viitenumber", VIITENUMBER, 0, 20, True)

            ' tag payer's account
            ExtraStr = ExtraStr & WriteTag("maksja_pangakonto", MAKSJAPANGAKONTO, 0, 34, True)

            ' tag receiver's account
            ExtraStr = ExtraStr & WriteTag("saaja_pangakonto", SAAJAPANGAKONTO, 0, 34, True)

            ' tag receiver's name
            ExtraStr = ExtraStr & WriteTag("saaja_nimi", SAAJANIMI, 0, 70, True)

            ' tag receiver's reg.number or personal identity code
            ExtraStr = ExtraStr & WriteTag("saaja_reg_nr", SAAJAREGNR, 0, 11, True)

            ' tag receiver's bank name
            ExtraStr = ExtraStr & WriteTag("saaja_pank_nimi", SAAJAPANGANIMI, 0, 34, True)

            ' tag payment date
            ExtraStr = ExtraStr & WriteTag("vaartuspaev", KUUPAEV, 0, 0, True)

            ' tag payment type
            ExtraStr = ExtraStr & WriteTag("makse_tyyp", MAKSETYYP, 0, 1, True)

            ' tag payer's reference number
            ExtraStr = ExtraStr & WriteTag("maksja_viitenumber", CStr(oRs.Field("id")), 0, 20, True)

            ' The tag is left out entirely when the value is empty, unlike the other tags, which
            ' are always written.
            If RKVIITENUMBER <> "" Then
                ' Receiver's reference number
                ExtraStr = ExtraStr & WriteTag("rk_viitenumber", RKVIITENUMBER, 0, 40, True)
            End If

            ' closing tag in XML
            ExtraStr = ExtraStr & "</maksekorraldus>" & vbCrLf

            ' The file is created, overwriting any existing one, only when the first document
            ' passes every check. The header goes out once with it, so no file is written if all
            ' documents fail. A file that cannot be created or written ends the export at lblErr1,
            ' before the document is reset.
            On Error GoTo lblErr1
            If bFirstWrite = False Then
                MyFile = New System.IO.StreamWriter(FileName, False, System.Text.Encoding.UTF8)
                bIsFileOpen = True
                bFirstWrite = True
                ExtraStr = HEADER & ExtraStr
                HEADER = ""
            End If

            ' write into file
            MyFile.WriteLine(ExtraStr)
            On Error Resume Next

            ' Only documents that reached the file get here. Errors in these three statements are
            ' skipped under Resume Next, so one can fail while the others still run.
            If bVDBankKeepState = False Then
                If CInt(oRs.Field("IsCertified")) = 0 Then
                    oRs.SAFConnect.ExecuteSQL("update gdocument set docstate='P' where id=" & CLng(oRs.Field("ID")), SQLExecuteEnum.saOther)
                    oRs.SAFConnect.ExecuteSQL("delete from bbooking where iddoc=" & CLng(oRs.Field("ID")), SQLExecuteEnum.saOther)
                    oRs.SAFConnect.ExecuteSQL("update gdocument set bookstate='' where id=" & CLng(oRs.Field("ID")), SQLExecuteEnum.saOther)
                End If
            End If

' Every record, whether written or skipped, passes through here to advance the recordset and the
' progress display. A False result from Notify means the user cancelled. Control then jumps to
' lblExit, the closing root tag is never written, and no success message appears.
lblNexRecord:
            j = j + 1
            oRs.NextRec()
            LineNo = LineNo + 1
            If Not (mCallback.Notify(123, enuSAFNotifies.snfSet, SStr(UIStrings.safStrings.msg_Export) & VB6Helper.VB6Helper.Vb6Format(ProcPercent * (LineNo - 1), "###") & " %", Nothing)) Then
                GoTo lblExit
            End If
        End While

        ' The closing root tag is written only if a document opened the file.
        If bFirstWrite = True Then
            MyFile.WriteLine("</maksekorraldused>")
        End If

        oRs = Nothing

        ' A non-empty ERRORS gives no message here, because lblExit shows those errors in a dialog
        ' instead.
        If bOnlyOutGou = True Then
            mCallback.MsgBox(1, SStr(UIStrings.safStrings.msg_OutGousOnly), SAFMsgBoxStyle.vbExclamation + SAFMsgBoxStyle.vbOKOnly, "", "", 0)
        ElseIf Trim(ERRORS) = "" Then
            mCallback.MsgBox(1, SStr(UIStrings.safStrings.str_ExportOK), SAFMsgBoxStyle.vbInformation + SAFMsgBoxStyle.vbOKOnly, "", "", 0)
        End If

        '-----------------------------------------------------------------------
lblExit:
        ' Reached after a normal run and after every early exit. Closing the file here flushes
        ' what was written.
        On Error Resume Next
        If Not MyFile Is Nothing Then
            MyFile.Close()
        End If
        bIsFileOpen = False

        If Trim(ERRORS) <> "" Then
            ' The .err file is opened in append mode, so entries from earlier exports remain and
            ' each block starts with its own timestamp line.
            MyFile = New System.IO.StreamWriter(FileName & ".err", True)
            MyFile.WriteLine("****** Errors " & Today() & " " & TimeOfDay() & " ******" & vbCrLf & ERRORS)
            MyFile.Close()
            If Not (mCallback Is Nothing) Then
                mCallback.Notify(124, enuSAFNotifies.snfAppend, " ", Nothing)
                mCallback.Notify(124, enuSAFNotifies.snfNone, "", Nothing)
                Dim frm1 As SAFCompNET.frmImpMessagesBase = New SAFCompNET.frmImpMessagesBase
                frm1.Messages = ERRORS
                frm1.ShowDialog()
                frm1.Dispose()

                frm1 = Nothing
            End If
        End If
        '-----------------------------------------------------------------------
        strErrMsg = ""
' Normal paths clear strErrMsg before falling through, so only a jump from an error keeps the
' str_ErrInsertRecord text and reaches the reporting below.
lblErr1:
        '-----------------------------------------------------------------------
        ' GoTo -1 ends the handling of an error that jumped here, so that Resume Next also
        ' skips a failure below, such as an error log that cannot be written.
        On Error GoTo -1
        On Error Resume Next

        ' Closes an export file that was still open when a write or create error jumped here.
        If bIsFileOpen Then
            If Not MyFile Is Nothing Then
                MyFile.Close()
            End If
            bIsFileOpen = False
        End If

        oDocRs = Nothing

        ' This is reached with a message only by errors raised before error trapping was switched
        ' off, or by an export file that cannot be created or written. Refresh is cleared so the
        ' host does not reload the list.
        If strErrMsg <> "" Then
            SAFServFunctions.ParamsValue(mProperties, "Refresh") = ""
            MyFile = New System.IO.StreamWriter(FileName & ".err", True)
            ' Err.Description still holds the error that caused the jump, because GoTo -1 ended
            ' the error handling without clearing the Err object.
            MyFile.WriteLine("****** Errors " & Today() & " " & TimeOfDay() & " ******" & vbCrLf & strErrMsg & vbCrLf & Err.Description)
            MyFile.Close()
            If Not (mCallback Is Nothing) Then
                mCallback.Notify(124, enuSAFNotifies.snfAppend, " ", Nothing)
                mCallback.MsgBox(124, strErrMsg & vbCrLf & Err.Description, SAFMsgBoxStyle.vbExclamation + SAFMsgBoxStyle.vbOKOnly, "", "", 0)
            End If

        End If
        ' Clears the error so the host receives no error from this call.
        Err.Clear()
        '-----------------------------------------------------------------------
    End Function
    ''' <summary>
    ''' Always True: this export has no options to set before ExportData runs.
    ''' </summary>
    Private Function ISAFImportExportNET_SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions
        ISAFImportExportNET_SetOptions = True
    End Function

    ''' <summary>
    ''' Import is not supported. It returns Nothing and does nothing else, and ImportFileMask is
    ''' empty to match.
    ''' </summary>
    Public Function ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData
        Return Nothing
    End Function
    Public ReadOnly Property ImportFileMask() As String Implements ISAFImportExportNET.ImportFileMask
        Get
            ImportFileMask = ""
        End Get
    End Property
    Public Property IsNETPlugin() As Boolean Implements ISAFImportExportNET.IsNETPlugin

    Public Property Mode() As String Implements ISAFImportExportNET.Mode
End Class
