' Exports payment documents to an XML payment-order file (`maksekorraldused`), one
' `maksekorraldus` element per outgoing document that passes its field checks. The host sets the
' callback and property set, then calls ExportData. ExportData turns the selection into a filter,
' opens the matching records and checks each one. It writes each passing record through WriteTag
' and, unless the user keeps state, sets the document to state 'P' and clears its bookings.
' Per-document problems collect in one message text that ends up in a ".err" file beside the
' output and in a dialog. The "Refresh" entry in the shared property set tells the host how much
' to reload.
Option Compare Text
Option Explicit On
Option Strict On

Imports Mellaria.SAF
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.VB6Helper.VB6Helper
Imports Mellaria.SAF.SAFCompNET
''' <summary>
''' Under Option Compare Text, every = and &lt;&gt; string test in this class ignores case, so a
''' code such as "shr" maps the same as "SHR".
''' </summary>
Public Class M4Export
  Implements SAFPluginNET.ISAFImportExportNET

  ''' <summary>
  ''' Host-supplied callback for message boxes, progress notifications and the cancel check during
  ''' export. It is set only through the Callback property.
  ''' </summary>
  Dim mCallback As ISAFCallback
  ''' <summary>
  ''' Property set shared with the host. It holds FileMask from construction, and ExportData writes
  ''' "Refresh" into whichever set is current.
  ''' </summary>
  Dim mProperties As SAFParamsTypeLib.ISAFParams
  ''' <summary>
  ''' Connection taken from the exported object on each ExportData call. It is used for the partner
  ''' bank account lookups.
  ''' </summary>
  Dim mSAFConnect As SAFTypeLibNET.ISAFConnect

  ''' <summary>
  ''' Builds a fresh property set and stores the file mask in it. The constructor calls this, so
  ''' Properties is never empty until the host replaces it.
  ''' </summary>
  Private Sub Class_Initialize()
    mProperties = VB6Helper.VB6Helper.CreateParams()
    SAFServFunctions.ParamsValue(mProperties, "FileMask") = SStr(safStrings.strFileMaskF, "", "")
  End Sub

  Public Sub New()
    MyBase.New()
    Class_Initialize()
  End Sub

  Private Sub Class_Terminate()
    mProperties = Nothing
  End Sub

  Private WriteOnly Property ISAFImportExportNET_Callback As SAFTypeLibNET.ISAFCallback Implements SAFPluginNET.ISAFImportExportNET.Callback
    Set(ByVal Value As SAFTypeLibNET.ISAFCallback)
      mCallback = Value
    End Set
  End Property

  ''' <summary>
  ''' The host may swap the whole property set. Later exports then write "Refresh" into the new set,
  ''' not the one created at construction.
  ''' </summary>
  Private Property ISAFImportExportNET_Properties As SAFParamsTypeLib.ISAFParams Implements SAFPluginNET.ISAFImportExportNET.Properties
    Get
      ISAFImportExportNET_Properties = mProperties
    End Get
    Set(ByVal Value As SAFParamsTypeLib.ISAFParams)
      mProperties = Value
    End Set
  End Property

  ''' <summary>
  ''' The return value is never assigned, so every path returns Nothing. Results reach the user only
  ''' through the callback, the XML file and the ".err" file.
  ''' </summary>
  Private Function ISAFImportExportNET_ExportData(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ExportData
    Dim IDGRCompany As Integer
    Dim rsDocs As SAFTypeLibNET.ISAFObject

    Dim sSQL As String
    Dim i As Integer
    Dim IsAll As Boolean

    Dim StepPercent As Double
    Dim progress As Integer
    Dim TextLine As String

    Dim errmsg As String

    Dim dlgRes As SAFTypeLibNET.SAFMsgBoxResult
    Dim fOpen As Boolean
    Dim IsFileOpen As Boolean
    Dim KeepState As Boolean

    Dim tOut As IO.StreamWriter

    Dim sRegNo As String
    Dim sCompName As String
    Dim NoOutGo As Boolean

    Dim wrstr As String
    Dim sFileDate As String
    Dim dtmEndDate As String

    Dim rsCompName As SAFTypeLibNET.ISAFObject
    Dim DocListNo As String
    Dim dblTot As String
    Dim CurCurrency As String
    Dim ExplanationStr As String
    Dim PartnerName As String
    Dim Country As String

    Dim frmMess As frmImpMessagesBase

    Dim sPartnerRegNo As String
    Dim vrRef As String
    Dim sAddress As String

    Dim sCurBankName As String
    Dim sCurBankCode As String
    Dim sBankAccNo As String
    Dim sPartnerBankCode As String
    Dim sPartnerBankAccNo As String

    Dim sCurPbalanceCode As String

    Dim sCurStateRefNo As String
    Dim sPaymentType As String
    Dim sCurPaymentCost As String

    Dim sSelection As String = ""

    Dim SAFExceptionText As String

    Dim rsPartnerBAcc As SAFTypeLibNET.ISAFObject

    Dim tmp() As String

    tOut = Nothing

    errmsg = ""

    '** Main Error Handler **
    On Error GoTo GlobalError


    ' Set before any work so that an error jumping to GlobalError has a message to report. The
    ' normal finish clears it.
    SAFExceptionText = SStr(safStrings.str_ErrInsertRecord)

    ' With no object, the function leaves before any message, file or Refresh change.
    If SAFObject Is Nothing Then
      Exit Function
    End If

    mSAFConnect = SAFObject.SAFConnect

    'read user option
    KeepState = CBool(mSAFConnect.GetUserOption(SAFObject.SAFConnect.UserID, "VDBankOut", "KeepState", False, False))

    ' ".xml" is added only when the path has a backslash and its last segment has no dot. For
    ' example, "C:\out\pay" becomes "C:\out\pay.xml", "C:\out\pay.txt" stays as it is, and a bare
    ' "pay" stays as it is.
    If Trim(FileName) <> "" AndAlso InStr(FileName, "\") > 0 Then
      tmp = Split(FileName, "\")

      If (InStr(1, tmp(UBound(tmp)), ".", CompareMethod.Text) = 0) Then
        FileName = FileName + ".xml"
      End If
    End If

    ' Default is a full reload. It narrows to RefreshCurrent only for a single-record selection.
    SAFServFunctions.ParamsValue(mProperties, "Refresh") = "RefreshAll"

    If IsNothing(Selection) = False Then
      If IsArray(Selection) Then
        ' Builds a comma-led list of the array's values. For {5, 7} this gives ",5,7".
        For i = LBound(CType(Selection, Array)) To UBound(CType(Selection, Array))
          sSelection = sSelection & "," & CStr(CType(Selection, Array).GetValue(i))
        Next

        ' After the loop, i is one past UBound. Only a one-element zero-based array ends with i =
        ' 1 and gets RefreshCurrent.
        If i = 1 Then
          SAFServFunctions.ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
        End If

        ' Mid from position 2 drops the leading comma, so ",5,7" becomes "ID IN (5,7)".
        sSQL = "ID IN (" + Mid(sSelection, 2) + ")"
      ElseIf IsNumeric(Selection) Then
        sSQL = "ID=" + CStr(Selection)
        SAFServFunctions.ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
      Else
        ' Any other non-array, non-numeric selection is used directly as the filter text.
        sSQL = CStr(Selection)
      End If
    Else
      ' No selection exports everything under the object's current filter. IsAll then also limits
      ' export to documents in state "H".
      IsAll = True
      sSQL = SAFObject.Filter
    End If

    ' Reopens the records of the same object type with the filter built above. The loop then walks
    ' this set.
    rsDocs = mSAFConnect.Parent.InitObject(SAFObject.SAFType, "", sSQL, "", SAFTypeLibNET.SAFRecordSetType.SAFDynamicRS)

    If rsDocs.Count <> 0 Then
      ' Splits 100 % over Count + 1 steps. With 4 documents the step is 20, and since progress
      ' starts at 2, the loop reports 40, 60, 80 and 100 % after documents 1 to 4.
      StepPercent = 100 / (rsDocs.Count + 1)
      progress = 2
    Else
      ' No matching records means a warning and the cleanup path. errmsg is empty then, so no
      ' ".err" file is written.
      mCallback.MsgBox(1, SStr(safStrings.msg_DontExist), SAFTypeLibNET.SAFMsgBoxStyle.vbExclamation, "", "", 0)
      GoTo ExitSub
    End If


    ' From here on, a failing statement is skipped and the next one runs. Errors in the export
    ' loop therefore reach GlobalError only from creating or writing the file.
    On Error Resume Next

    ' Declining the overwrite leaves the existing file untouched and ends at ExitSub.
    If IO.File.Exists(FileName) Then
      dlgRes = mCallback.MsgBox(1, SStr(safStrings.msg_OverwriteFile, FileName), SAFTypeLibNET.SAFMsgBoxStyle.vbYesNo Or SAFTypeLibNET.SAFMsgBoxStyle.vbQuestion, "", "", 0)
      If dlgRes = SAFTypeLibNET.SAFMsgBoxResult.vbNo Then GoTo ExitSub
    End If

    If mCallback IsNot Nothing Then
      'Show progress bar
      mCallback.Notify(123, enuSAFNotifies.SAFProgress, "", 1)
      ' The range of Count + 1 matches the denominator used for StepPercent.
      mCallback.Notify(123, enuSAFNotifies.SAFProgressRange, "", rsDocs.Count + 1)
      mCallback.Notify(123, enuSAFNotifies.SAFProgress, "", 1) 'this is to avoid blinking
    End If

    'Repeat for all selected positions
    With rsDocs
      i = 0

      ' The file header is only built in memory here. It stays in wrstr until the first document
      ' passes all checks.
      TextLine = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf
      TextLine = TextLine & "<maksekorraldused>" & vbCrLf

      ' The payer is the company named in the user's Owner/GRCompany option. Its registry number
      ' and name are both required before any document is read.
      IDGRCompany = CType(.SAFConnect.GetOption(.SAFConnect.UserID, "Owner", "GRCompany", "", False), Integer)
      rsCompName = .SAFConnect.Parent.InitObject("SELECT REGNO,NAME from GRCOMPANY WHERE ID=" & CStr(IDGRCompany), "", "", "", SAFTypeLibNET.SAFRecordSetType.SAFDynamicRS)

      sRegNo = Check(rsCompName.Field("REGNO"))
      If sRegNo = "" Then
        mCallback.MsgBox(1, SStr(safStrings.msg_RegNo), SAFTypeLibNET.SAFMsgBoxStyle.vbExclamation, "", "", 0)
        GoTo ExitSub
      End If

      sCompName = Check(rsCompName.Field("NAME"))
      If sCompName = "" Then
        mCallback.MsgBox(1, SStr(safStrings.msg_Name), SAFTypeLibNET.SAFMsgBoxStyle.vbExclamation, "", "", 0)
        GoTo ExitSub
      End If

      ' Payer name and registry number are written once per file, ahead of all document elements.
      TextLine = TextLine & WriteTag("maksja", sCompName, 0, 80, True) & WriteTag("maksja_reg_nr", sRegNo, 0, 15, True)

      wrstr = TextLine

      ' NoOutGo stays True only if no document in the set is outgoing. That case triggers the
      ' "outgoing only" message.
      NoOutGo = True

      While Not .EOF

        ' Non-outgoing documents are skipped without any error text. Outgoing ones in a state
        ' other than "H" are skipped silently only for a whole-filter export, while an explicit
        ' selection exports them whatever their state.
        If CInt(.Field("IsOutGo")) = 0 Then
          GoTo SkipDoc
        ElseIf CStr(.Field("DocState")) <> "H" AndAlso IsAll Then
          NoOutGo = False
          GoTo SkipDoc
        Else
          NoOutGo = False
        End If


        ' Every per-document value is reset, so none carries over from the previous record.
        TextLine = ""

        sBankAccNo = ""
        sPartnerBankCode = ""
        sPartnerBankAccNo = ""
        sCurBankName = ""

        DocListNo = ""
        sFileDate = ""
        dblTot = ""
        CurCurrency = ""
        ExplanationStr = ""
        vrRef = ""
        PartnerName = ""
        sPartnerRegNo = ""
        sAddress = ""
        dtmEndDate = ""
        sCurPaymentCost = ""
        sCurStateRefNo = ""
        sCurBankCode = ""
        sCurPbalanceCode = ""
        sPaymentType = ""
        Country = ""

        '1.section
        TextLine = TextLine & "<maksekorraldus>" & vbCrLf
        TextLine = TextLine & WriteTag("kirje_tunnus", "**M4", 0, 0, True)

        'Document number
        DocListNo = Check(.Field("SourceDocNo"))
        ' Each failed check from here on appends a line to errmsg, usually "DocNo date - message",
        ' and skips the document without writing anything for it.
        If DocListNo = "" Then
          errmsg = errmsg + vbCrLf + SStr(safStrings.msg_DocNo)
          GoTo SkipDoc
        End If

        'Document date
        dtmEndDate = Check(Vb6Format(.Field("DocDate"), "DD.MM.YYYY"))
        ' This DD.MM.YYYY form is used only in error lines. The value is reformatted before it is
        ' written.
        If dtmEndDate = "" Then
          errmsg = errmsg + vbCrLf + DocListNo + " - " + SStr(safStrings.msg_Date)
          GoTo SkipDoc
        End If

        'file generation date
        sFileDate = Check(Vb6Format(Now, "YYYYMMDD"))

        'Amount
        dblTot = Check(CDbl(SAFServFunctions.Round(.Field("TotalAmount"), 2)) * 100)
        ' Converts the amount to minor units. For example, 123.456 rounds to 123.46 and times 100
        ' gives "12346", which must then be at most 15 characters and above zero.
        If dblTot = "" Then
          errmsg = errmsg + vbCrLf + DocListNo + " " + dtmEndDate + " - " + SStr(safStrings.str_ErrAmountIsEmpty)
          GoTo SkipDoc
        End If

        'Only 15 length allowed
        If Len(dblTot) > 15 Then
          errmsg = errmsg + vbCrLf + DocListNo + " " + dtmEndDate + " - " + SStr(safStrings.msg_AmountLen)
          GoTo SkipDoc
        End If

        'Amount <=0
        If CDbl(dblTot) <= 0 Then
          errmsg = errmsg + vbCrLf + DocListNo + " " + dtmEndDate + " - " + SStr(safStrings.msg_AmountNeg)
          GoTo SkipDoc
        End If


        'Currency
        CurCurrency = Check(.Field("GRCurrency.Code"))
        If CurCurrency = "" Then
          errmsg = errmsg + vbCrLf + DocListNo + " " + dtmEndDate + " - " + SStr(safStrings.str_ErrCurrencyMissing)
          GoTo SkipDoc
        End If

        'Explanation
        ExplanationStr = Check(.Field("Explanation"))
        If ExplanationStr = "" Then
          errmsg = errmsg + vbCrLf + DocListNo + " " + dtmEndDate + " - " + SStr(safStrings.msg_Explanation)
          GoTo SkipDoc
        End If


        'Reference number
        vrRef = Check(.Field("ReferenceNo"))

        'Partner name (MANDATORY!)
        PartnerName = Check(.Field("PartnerName"))

        If PartnerName = "" Then
          errmsg = errmsg + vbCrLf + DocListNo + " " + dtmEndDate + " - " + SStr(safStrings.msg_PartnerName)
          GoTo SkipDoc
        End If

        'Reg no
        sPartnerRegNo = Check(.Field("Partner.REGNO"))

        'Address
        sAddress = Check(.Field("PartnerAddr"))

        'Partner bank name
        sCurBankName = Check(.Field("PartnerBAcc.GRBank.Name"))
        If sCurBankName = "" Then
          errmsg = errmsg + vbCrLf + DocListNo + " " + dtmEndDate + " - " + SStr(safStrings.msg_PartnerBankName)
          GoTo SkipDoc
        End If

        'Partner bank code
        sCurBankCode = Check(.Field("PartnerBAcc.GRBank.CorrespAccount"))

        'Payment Type
        sPaymentType = Check(.Field("PaymentType"))
        ' PaymentType "U" or "E" becomes "K", and anything else, including empty, becomes "T".
        If sPaymentType = "U" Then
          sPaymentType = "K"
        ElseIf sPaymentType = "E" Then
          sPaymentType = "K"
        Else
          sPaymentType = "T"
        End If

        'Payment cost
        sCurPaymentCost = Check(.Field("PaymentCost"))
        ' PaymentCost SHR becomes K, OUR becomes M and BEN becomes S. Any other value yields an
        ' empty tag value rather than an error.
        If sCurPaymentCost = "SHR" Then
          sCurPaymentCost = "K"
        ElseIf sCurPaymentCost = "OUR" Then
          sCurPaymentCost = "M"
        ElseIf sCurPaymentCost = "BEN" Then
          sCurPaymentCost = "S"
        Else
          sCurPaymentCost = ""
        End If


        'State reference number
        sCurStateRefNo = Check(.Field("StateReferenceNo"))


        ' The owner account is not checked. An empty value is written as it is.
        sBankAccNo = Check(.Field("OwnerBAcc.BankAccNo"))
        sPartnerBankAccNo = Check(.Field("PartnerBAcc.BankAccNo"))
        ' sPartnerBankCode was just reset and is not read before this test, so the lookup runs for
        ' every document. Its account number is used only when the document has none.
        If Trim(sPartnerBankCode) = "" OrElse Trim(sPartnerBankAccNo) = "" Then
          ' Picks one account of the partner: default accounts first, then those shown in reports,
          ' then the lowest ID.
          rsPartnerBAcc = mSAFConnect.Parent.InitObject("SELECT TOP 1 B.Code AS BankCode, A.BankAccNo AS BAccNo FROM GRBank B inner join GRBankAccount A on B.ID=A.IDGRBank WHERE " & _
                                                            " A.IDGRCompany=" & CStr(.Field("IDPartner")) & " " & _
                                                            "ORDER BY ABS(A.IsDefault) DESC, ABS(A.ShowInReport) DESC, A.ID", "", "", "", SAFTypeLibNET.SAFRecordSetType.SAFReadOnlyRS)

          If Not rsPartnerBAcc.EOF Then
            sPartnerBankCode = Check(rsPartnerBAcc.Field("BankCode"))
            If Trim(sPartnerBankAccNo) = "" Then
              sPartnerBankAccNo = Check(rsPartnerBAcc.Field("BAccNo"))
            End If
          End If

          rsPartnerBAcc = Nothing
        End If
        ' Fails only when neither the document nor the partner's stored accounts supply an account
        ' number.
        If Trim(sPartnerBankAccNo) = "" Then
          errmsg = errmsg + vbCrLf + DocListNo + " " + dtmEndDate + " - " + SStr(safStrings.str_ErrPartnerBAccMissing)
          GoTo SkipDoc
        End If

        'Payment balance code
        sCurPbalanceCode = Check(.Field("PaymentBalanceCode"))
        ' A code of "0" counts as missing, the same as empty.
        If sCurPbalanceCode = "" Or sCurPbalanceCode = "0" Then
          errmsg = errmsg + vbCrLf + DocListNo + " " + dtmEndDate + " - " + SStr(safStrings.str_ErrPBalanceMissing)
          GoTo SkipDoc
        End If


        Country = Check(.Field("Country"))
        If Country = "" Then
          errmsg = errmsg + vbCrLf + DocListNo + " " + dtmEndDate + " - " + SStr(safStrings.msg_Country)
          GoTo SkipDoc
        End If

        ' From here dtmEndDate holds the document date as YYYYMMDD for the `vaartuspaev` tag.
        dtmEndDate = Vb6Format(.Field("DocDate"), "YYYYMMDD")


        TextLine = TextLine & WriteTag("dok_number", DocListNo, 0, 8, False)
        ' `dokumendi_kp` carries today's date (sFileDate), not the document date.
        TextLine = TextLine & WriteTag("dokumendi_kp", sFileDate, 0, 0, True)
        TextLine = TextLine & WriteTag("summa", dblTot, 0, 0, True)
        TextLine = TextLine & WriteTag("valuuta_kood", CurCurrency, 0, 3, True)
        TextLine = TextLine & WriteTag("makse_selgitus", ExplanationStr, 0, 140, True)
        TextLine = TextLine & WriteTag("viitenumber", vrRef, 0, 20, True)
        TextLine = TextLine & WriteTag("maksja_pangakonto", sBankAccNo, 0, 34, True)
        TextLine = TextLine & WriteTag("saaja_pangakonto", sPartnerBankAccNo, 0, 34, True)
        TextLine = TextLine & WriteTag("saaja_nimi", PartnerName, 0, 35, True)
        TextLine = TextLine & WriteTag("saaja_reg_nr", sPartnerRegNo, 0, 11, True)
        TextLine = TextLine & WriteTag("saaja_aadress", sAddress, 0, 105, True)
        TextLine = TextLine & WriteTag("saaja_pank_nimi", sCurBankName, 0, 140, True)
        TextLine = TextLine & WriteTag("saaja_pank_kood", sCurBankCode, 0, 11, True)
        TextLine = TextLine & WriteTag("vaartuspaev", dtmEndDate, 0, 0, True)
        TextLine = TextLine & WriteTag("makse_tyyp", sPaymentType, 0, 1, True)
        TextLine = TextLine & WriteTag("saaja_riik", Country, 0, 2, True)
        TextLine = TextLine & WriteTag("maksebilansi_kood", sCurPbalanceCode, 0, 3, True)
        ' The payer reference is the document's record ID.
        TextLine = TextLine & WriteTag("maksja_viitenumber", CStr(.Field("id")), 0, 20, True)
        ' The `rk_viitenumber` tag appears only when a state reference number exists.
        If sCurStateRefNo <> "" Then
          TextLine = TextLine & WriteTag("rk_viitenumber", sCurStateRefNo, 0, 40, True)
        End If
        TextLine = TextLine & "</maksekorraldus>" & vbCrLf


        ' The file is created, and any existing file replaced, only when the first document passes
        ' all checks. If none pass, no XML is written. A file that cannot be created or written
        ' ends the export at GlobalError, before the document's state is changed.
        On Error GoTo GlobalError
        If Not fOpen Then
          ' The second argument False overwrites any existing file. Encoding.UTF8 writes a
          ' byte-order mark, matching the UTF-8 the header declares.
          tOut = New IO.StreamWriter(FileName, False, System.Text.Encoding.UTF8)
          IsFileOpen = True
          fOpen = True
          ' The header is put in front of the first document only. Clearing wrstr keeps it from
          ' being written twice.
          TextLine = wrstr & TextLine
          wrstr = ""
        End If

        'write tag string
        tOut.WriteLine(TextLine)
        ' State updates run under Resume Next, so a failed statement neither stops the export nor
        ' reaches the error report.
        On Error Resume Next

        'update documents state if not keep state
        If Not KeepState Then
          ' Certified documents keep their state and bookings. For the rest, the state is set to
          ' 'P', their bookings are deleted and the booking state is cleared, each statement
          ' running even if an earlier one failed.
          If CInt(.Field("IsCertified")) = 0 Then
            'update document
            .SAFConnect.ExecuteSQL("update gdocument set docstate='P' where id=" & CStr(.Field("ID")), SAFTypeLibNET.SQLExecuteEnum.SAFAffectsContDocsQuery)

            'Delete bookings
            .SAFConnect.ExecuteSQL("delete from bbooking where iddoc=" & CStr(.Field("ID")), SAFTypeLibNET.SQLExecuteEnum.SAFAffectsContDocsQuery)

            .SAFConnect.ExecuteSQL("update gdocument set bookstate='' where id=" & CStr(.Field("ID")), SAFTypeLibNET.SQLExecuteEnum.SAFAffectsContDocsQuery)

          End If
        End If

' Skipped and exported documents both pass through here, so progress and the record pointer
' advance for every record.
SkipDoc:
        i = i + 1

        .NextRec()

        progress = progress + 1

        ' A False result from the host stops the loop at ExitSub. Documents already handled keep
        ' their written XML and updated state.
        If Not mCallback.Notify(123, enuSAFNotifies.SAFProgress, SStr(safStrings.msg_Export) & Vb6Format(StepPercent * (progress - 1), "###") & " %", Nothing) Then
          GoTo ExitSub
        End If

      End While

      ' The footer is written only if a header was written, which keeps the element pair balanced.
      If fOpen Then
        'write file footer
        tOut.WriteLine("</maksekorraldused>")
      End If

    End With

    ' The success message shows only when no error text was collected. Otherwise the error dialog
    ' at ExitSub replaces it.
    If NoOutGo Then
      mCallback.MsgBox(1, SStr(safStrings.msg_OutGousOnly), SAFTypeLibNET.SAFMsgBoxStyle.vbExclamation, "", "", 0)
    Else
      'Print documents state
      If Trim(errmsg) = "" Then
        mCallback.MsgBox(1, SStr(safStrings.str_ExportOK), SAFTypeLibNET.SAFMsgBoxStyle.vbInformation, "", "", 0)
      End If
    End If

' Reached by the normal finish and by every early exit. The GlobalError block below also runs
' after it.
ExitSub:

    On Error Resume Next
    If tOut IsNot Nothing Then
      tOut.Close()
    End If
    IsFileOpen = False

    If Trim(errmsg) <> "" Then
      ' True appends, so each run adds a timestamped block after earlier runs' errors.
      tOut = New IO.StreamWriter(FileName & ".err", True)
      tOut.WriteLine("****** Errors " & CStr(Today) & " " & CStr(TimeOfDay) & " ******" & vbCrLf & errmsg)
      tOut.Close()

      If mCallback IsNot Nothing Then
        mCallback.Notify(124, enuSAFNotifies.SAFMessage, " ", Nothing)
        mCallback.Notify(124, enuSAFNotifies.SAFField, "", Nothing)
        ' The collected per-document errors are also shown in a modal dialog, which is disposed
        ' once closed.
        frmMess = New frmImpMessagesBase
        frmMess.Messages = errmsg
        frmMess.ShowDialog()

        frmMess.Dispose()
        frmMess = Nothing
      End If

    End If

    ' Clearing the text marks a handled finish. The exception report below then runs only when
    ' GlobalError is reached by an error raised before the loop or in writing the file.
    SAFExceptionText = ""

GlobalError:
    ' GoTo -1 ends the handling of an error that jumped here, so that Resume Next also
    ' skips a failure below, such as an error log that cannot be written.
    On Error GoTo -1
    On Error Resume Next
    ' IsFileOpen is reset after the first close, so this close happens only on the direct error path.
    If IsFileOpen Then
      If tOut IsNot Nothing Then
        tOut.Close()
      End If
      IsFileOpen = False
    End If

    ' Releases the record set on every path, normal or error.
    rsDocs = Nothing


    If SAFExceptionText <> "" Then
      ' On an unhandled error the Refresh request is blanked, and the error text with the runtime
      ' description is appended to the ".err" file and shown.
      SAFServFunctions.ParamsValue(mProperties, "Refresh") = ""

      tOut = New IO.StreamWriter(FileName & ".err", True)
      tOut.WriteLine("****** Errors " & CStr(Today) & " " & CStr(TimeOfDay) & " ******" & vbCrLf & SAFExceptionText & vbCrLf & Err.Description)
      tOut.Close()

      If mCallback IsNot Nothing Then
        mCallback.Notify(124, enuSAFNotifies.SAFMessage, " ", Nothing)
        mCallback.MsgBox(124, SAFExceptionText + vbCrLf + Err.Description, SAFTypeLibNET.SAFMsgBoxStyle.vbExclamation, "", "", 0)
      End If

    End If

    ' Clears the error object so no error state is left behind after the function returns.
    Err.Clear()

  End Function

  ''' <summary>
  ''' Always returns True without asking for any options.
  ''' </summary>
  Private Function ISAFImportExportNET_SetOptions(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object) As Boolean Implements SAFPluginNET.ISAFImportExportNET.SetOptions
    ISAFImportExportNET_SetOptions = True
  End Function

  ''' <summary>
  ''' No import is done. The result is always Nothing, and ImportFileMask below is empty.
  ''' </summary>
  Public Function ImportData(ByVal SAFConnect As SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ImportData
    ImportData = Nothing
  End Function

  Public ReadOnly Property ImportFileMask() As String Implements SAFPluginNET.ISAFImportExportNET.ImportFileMask
    Get
      ImportFileMask = ""
    End Get
  End Property

  ''' <summary>
  ''' Plain stored values for the host. No code in this class reads them.
  ''' </summary>
  Public Property IsNETPlugin As Boolean Implements SAFPluginNET.ISAFImportExportNET.IsNETPlugin

  Public Property Mode() As String Implements SAFPluginNET.ISAFImportExportNET.Mode

End Class
