' Writes the payments of one report as XML mass-payment files, one per bank group, through the
' ISAFImportExportNET plug-in interface; import is not provided. ExportData runs five queries that
' sum the report's row amounts per person and holdback kind, split by characters 5-6 of the
' person's three account numbers. It then walks the groups in a fixed order: Swedbank, SEB,
' Luminor, LHV and all other accounts. For each non-empty group it first totals the rows it will
' accept, asks the user for document number, value date and texts, and then writes a header plus
' one row element per accepted person. Rejected rows collect in ErrStr and end up in an error file
' and a message form, while the callback set through Callback carries the message boxes, the input
' dialog and progress notices. Under Option Compare Text the string comparisons here ignore case.
Option Compare Text

Imports System.IO
Imports System.Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFCompNET
Imports Mellaria.SAF.SAFShared
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' The host sets Callback before calling ExportData, because the export calls mCallback directly
''' for its warnings, overwrite questions and input dialog. Properties holds the params created in
''' the constructor unless the host replaces them.
''' </summary>
Public Class M5Export
    Implements ISAFImportExportNET

    ''' <summary>
    ''' Set only through the write-only Callback property and read by ExportData for message boxes,
    ''' the input dialog and progress steps.
    ''' </summary>
    Private mCallback As ISAFCallback
    ''' <summary>
    ''' Built in the constructor with one FileMask entry; the host may swap it through Properties,
    ''' and Finalize drops the reference.
    ''' </summary>
    Private mProperties As ISAFParams
    ''' <summary>
    ''' Taken from the exported object at the start of every ExportData call; its Parent builds the
    ''' main object and the five bank queries.
    ''' </summary>
    Private mSAFConnect As ISAFConnect

    ''' <summary>
    ''' Write-only: the class calls into the callback but never hands it back to anyone.
    ''' </summary>
    Private WriteOnly Property Callback() As ISAFCallback Implements SAFPluginNET.ISAFImportExportNET.Callback
        Set(value As ISAFCallback)
            Me.mCallback = value
        End Set
    End Property
    ''' <summary>
    ''' Get returns the instance built in Class_Initialize until the host assigns another one.
    ''' </summary>
    Private Property Properties() As ISAFParams Implements SAFPluginNET.ISAFImportExportNET.Properties
        Get
            Properties = mProperties
        End Get
        Set(value As ISAFParams)
            mProperties = value
        End Set
    End Property

    ''' <summary>
    ''' Runs from New, so every instance starts with a params set whose FileMask entry holds the
    ''' localized file-mask text from UIStrings.
    ''' </summary>
    Private Sub Class_Initialize()
        mProperties = VB6Helper.VB6Helper.CreateParams
        SAFServFunctions.ParamsValue(mProperties, "FileMask") = UIStrings.SStr(UIStrings.safStrings.strFileMask, "", "")
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub
    ''' <summary>
    ''' Releases only the params reference; files and query objects are closed and released inside
    ''' ExportData before it returns.
    ''' </summary>
    Private Sub Class_Terminate()
        mProperties = Nothing
    End Sub
    ''' <summary>
    ''' The finalizer forwards to Class_Terminate before the base finalizer runs.
    ''' </summary>
    Protected Overrides Sub Finalize()
        Class_Terminate()
        MyBase.Finalize()
    End Sub

    ''' <summary>
    ''' No value is ever assigned to the function result, so every path returns Nothing; the outcome
    ''' reaches the user through the written files, message boxes and the error form. FileName gives
    ''' the base of every output name and the error log name, Selection narrows which records of
    ''' SAFObject's type are loaded, and SAFObject supplies the connection.
    ''' </summary>
    Private Function ISAFImportExportNET_ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData
        Dim I As Integer
        Dim BankStr As String = ""
        Dim Answer As SAFMsgBoxResult
        Dim CRRs As Integer
        Dim files As String
        Dim fileadded As Boolean
        Dim LHVRS, LuminorRS As ISAFObject
        Dim IDGRCompany As Integer
        Dim MuuRS As ISAFObject
        Dim RegNoStr, NameStr As String
        Dim ExportParams As ISAFParams
        Dim IsOK As Boolean
        Dim SEBRS, SwedbankRS As ISAFObject
        Dim BankFilter, FileBase As String
        Dim CompRS As ISAFObject
        Dim PackageSum As String
        Dim PercentF As Double
        Dim CRRStep, BankNo As Integer
        Dim SAFSettings As New SAFSettings
        Dim SExpFile As StreamWriter = Nothing
        Dim BankAccNo, ReportD, RRcode As String
        Dim ErrStr As String = ""
        Dim ValueDate As String = ""
        Dim NowDt As String
        Dim DocNo As String = ""
        Dim MsgHead As String
        Dim ExpStr As String = ""
        Dim IsExpFileOpen As Boolean
        Dim SelStr As String = ""
        Dim HeaderStr As String
        Dim MainRS As ISAFObject
        Dim HoldBackID As Integer
        Dim tempfilter As String
        Dim ExportRS As ISAFObject
        Dim RRfirstname As String
        Dim VDate As String = ""
        Dim RefNo As String = ""
        Dim StateRefStr As String = ""
        Dim SQLStr, MsgText As String

        ' Until the bank loop starts, any runtime error jumps to generr, where the still filled
        ' MsgHead makes it log to FileName.err and show a message box.
        On Error GoTo generr
        ' MsgHead stays filled for the whole run; only the normal path through Finished empties
        ' it, and generr uses that to tell an error jump from a normal end.
        MsgHead = UIStrings.SStr(UIStrings.safStrings.str_ErrInsertRecord)

        ' Without an object there is no connection to query, so nothing is written and no message
        ' is shown.
        If SAFObject Is Nothing Then
            Return Nothing
        End If

        ' Kept in the field so the bank queries below can reach Parent.InitObject without going
        ' through SAFObject again.
        mSAFConnect = SAFObject.SAFConnect

        'Data failid
        files = FileName
        ' The extension is dropped only when the path contains a backslash and its last segment
        ' contains a dot: "C:\out\pay.xml" gives the base "C:\out\pay" and later
        ' "C:\out\pay_Swedbank.xml". A bare "pay.xml" keeps its extension and yields
        ' "pay.xml_Swedbank.xml", and "C:\my.dir\pay" stays as it is because its last segment has
        ' no dot.
        If Trim(files) <> "" Then
            If InStr(files, "\") > 0 Then
                Dim tmpfile() As String
                tmpfile = Split(files, "\")
                If InStr(1, tmpfile(UBound(tmpfile)), ".") <> 0 Then
                    files = Left(files, InStrRev(files, ".") - 1)
                End If
            End If
        End If
        ' FileBase stays fixed for the whole export, while files is reused below to hold each
        ' bank's full file name.
        FileBase = files


        'nimeta filtr vasta tsk-filtrile, ja selektsioon tuleb ette. Kui selektsiooni pole, siis oletame, et filter juba õige
        If Not IsNothing(Selection) Then
            ' An array of IDs {4, 7} builds SelStr ",4,7", and Mid drops the leading comma to give
            ' "ID IN (4,7)"; a number 5 gives "ID=5", and any other value is used as the filter
            ' text itself.
            If IsArray(Selection) Then
                For I = LBound(Selection) To UBound(Selection)
                    SelStr = SelStr & "," & CStr(CType(Selection, Array).GetValue(I))
                Next
                tempfilter = "ID IN (" & Mid(SelStr, 2) & ")"
            ElseIf IsNumeric(Selection) Then
                tempfilter = "ID=" & CStr(Selection)
            Else
                tempfilter = Selection
            End If
        Else
            ' With no selection, the object's own current filter decides which records load.
            tempfilter = SAFObject.Filter
        End If

        ExportRS = SAFObject

        ' The queries below read MainRS.Field("ID") without moving through MainRS, so a single
        ' report ID drives all five result sets, and the same ID is later written as
        ' maksja_viitenumber in every file.
        MainRS = mSAFConnect.Parent.InitObject(SAFObject.SAFType, "", tempfilter, "", SAFRecordSetType.safUnbound)

        'SwedBank
        BankFilter = "(substring(P.BANKACCNO,5,2)='22' OR substring(P.BANKACCNO2,5,2)='22' OR substring(P.BANKACCNO3,5,2)='22')"
        ' Each person appears once per holdback kind R.IDWRPAYHOLDBACK, returned as liik, and
        ' Amount sums AMOUNTBase over those rows. A FirstName column holds the account owner text
        ' when that is not empty, or else the employee's first name, and the matching SurName is
        ' then empty, so the name written later is either the owner text alone or first name plus
        ' surname. All five queries share this text and differ only in BankFilter, so a column
        ' change must be made in all of them.
        SQLStr = "SELECT P.BANKACCNO, P.BANKACCNO2, P.BANKACCNO3," &
                                 "P.CODE, P.IDWRPAYHOLDBACK, P.IDWRPAYHOLDBACK2,P.IDWRPAYHOLDBACK3, " &
                                 "case when P.AccountOwner='' then E.FIRSTNAME else P.AccountOwner end as FirstName, " &
                                 "case when P.AccountOwner='' then E.SURNAME else '' end as SurName, " &
                                 "case when P.AccountOwner2='' then E.FIRSTNAME else P.AccountOwner2 end as FirstName2, " &
                                 "case when P.AccountOwner2='' then E.SURNAME else '' end as SurName2, " &
                                 "case when P.AccountOwner3='' then E.FIRSTNAME else P.AccountOwner3 end as FirstName3, " &
                                 "case when P.AccountOwner3='' then E.SURNAME else '' end as SurName3, " &
                                 "R.IDWRPerson, R.IDWRPAYHOLDBACK as liik, sum(R.AMOUNTBase) as Amount " &
                                 "FROM WPReportRow R LEFT JOIN WRPerson P ON R.IDWRPERSON=P.ID LEFT JOIN EREmployee E ON P.IDEREMPLOYEE=E.ID " &
                                 "WHERE R.IDWPREPORT=" & CStr(MainRS.Field("ID")) & " AND " & BankFilter &
                                 " group by R.idwrperson, P.CODE,P.BANKACCNO, P.BANKACCNO2, P.BANKACCNO3, " &
                                 "P.IDWRPAYHOLDBACK, P.IDWRPAYHOLDBACK2, P.IDWRPAYHOLDBACK3, R.IDWRPAYHOLDBACK, " &
                                 "case when P.AccountOwner='' then E.FIRSTNAME else P.AccountOwner end, " &
                                 "case when P.AccountOwner='' then E.SURNAME else '' end, " &
                                 "case when P.AccountOwner2='' then E.FIRSTNAME else P.AccountOwner2 end, " &
                                 "case when P.AccountOwner2='' then E.SURNAME else '' end, " &
                                 "case when P.AccountOwner3='' then E.FIRSTNAME else P.AccountOwner3 end, " &
                                 "case when P.AccountOwner3='' then E.SURNAME else '' end " &
                                 "Order by R.idwrperson desc"
        ' BankFilter accepts a person when any of the three accounts matches, so a row fetched
        ' here can belong to a holdback paid to another bank; the per-row checks below choose the
        ' account for the row's holdback and skip the row when that account is at another bank.
        SwedbankRS = mSAFConnect.Parent.InitObject(SQLStr, "", "", "", SAFRecordSetType.safUnbound)

        'SEB

        BankFilter = "(substring(P.BANKACCNO,5,2)='10' OR substring(P.BANKACCNO2,5,2)='10' OR substring(P.BANKACCNO3,5,2)='10')"

        ' Identical to the Swedbank query except that BankFilter matches '10' in characters 5-6 of
        ' any of the three accounts.
        SQLStr = "SELECT P.BANKACCNO, P.BANKACCNO2, P.BANKACCNO3," &
                                 "P.CODE, P.IDWRPAYHOLDBACK, P.IDWRPAYHOLDBACK2,P.IDWRPAYHOLDBACK3, " &
                                 "case when P.AccountOwner='' then E.FIRSTNAME else P.AccountOwner end as FirstName, " &
                                 "case when P.AccountOwner='' then E.SURNAME else '' end as SurName, " &
                                 "case when P.AccountOwner2='' then E.FIRSTNAME else P.AccountOwner2 end as FirstName2, " &
                                 "case when P.AccountOwner2='' then E.SURNAME else '' end as SurName2, " &
                                 "case when P.AccountOwner3='' then E.FIRSTNAME else P.AccountOwner3 end as FirstName3, " &
                                 "case when P.AccountOwner3='' then E.SURNAME else '' end as SurName3, " &
                                 "R.IDWRPerson, R.IDWRPAYHOLDBACK as liik, sum(R.AMOUNTBase) as Amount " &
                                 "FROM WPReportRow R LEFT JOIN WRPerson P ON R.IDWRPERSON=P.ID LEFT JOIN EREmployee E ON P.IDEREMPLOYEE=E.ID " &
                                 "WHERE R.IDWPREPORT=" & CStr(MainRS.Field("ID")) & " AND " & BankFilter &
                                 " group by R.idwrperson, P.CODE,P.BANKACCNO, P.BANKACCNO2, P.BANKACCNO3, " &
                                 "P.IDWRPAYHOLDBACK, P.IDWRPAYHOLDBACK2, P.IDWRPAYHOLDBACK3, R.IDWRPAYHOLDBACK, " &
                                 "case when P.AccountOwner='' then E.FIRSTNAME else P.AccountOwner end, " &
                                 "case when P.AccountOwner='' then E.SURNAME else '' end, " &
                                 "case when P.AccountOwner2='' then E.FIRSTNAME else P.AccountOwner2 end, " &
                                 "case when P.AccountOwner2='' then E.SURNAME else '' end, " &
                                 "case when P.AccountOwner3='' then E.FIRSTNAME else P.AccountOwner3 end, " &
                                 "case when P.AccountOwner3='' then E.SURNAME else '' end " &
                                 "Order by R.idwrperson desc"
        SEBRS = mSAFConnect.Parent.InitObject(SQLStr, "", "", "", SAFRecordSetType.safUnbound)

        'Luminor

        BankFilter = "(substring(P.BANKACCNO,5,2)='96' OR substring(P.BANKACCNO2,5,2)='96' OR " &
              "substring(P.BANKACCNO3,5,2)='96' OR substring(P.BANKACCNO,5,2)='17' OR " &
              "substring(P.BANKACCNO2,5,2)='17' OR substring(P.BANKACCNO3,5,2)='17')"
        ' Two codes, '96' and '17', both lead into the Luminor file; this FROM clause only adds
        ' parentheses and joins the same tables as the other queries.
        SQLStr = "SELECT P.BANKACCNO, P.BANKACCNO2, P.BANKACCNO3," &
                                 "P.CODE, P.IDWRPAYHOLDBACK, P.IDWRPAYHOLDBACK2,P.IDWRPAYHOLDBACK3, " &
                                 "case when P.AccountOwner='' then E.FIRSTNAME else P.AccountOwner end as FirstName, " &
                                 "case when P.AccountOwner='' then E.SURNAME else '' end as SurName, " &
                                 "case when P.AccountOwner2='' then E.FIRSTNAME else P.AccountOwner2 end as FirstName2, " &
                                 "case when P.AccountOwner2='' then E.SURNAME else '' end as SurName2, " &
                                 "case when P.AccountOwner3='' then E.FIRSTNAME else P.AccountOwner3 end as FirstName3, " &
                                 "case when P.AccountOwner3='' then E.SURNAME else '' end as SurName3, " &
                                 "R.IDWRPerson, R.IDWRPAYHOLDBACK as liik, sum(R.AMOUNTBase) as Amount " &
                                 "FROM ((WPReportRow R LEFT JOIN WRPerson P ON R.IDWRPERSON=P.ID) " &
                                 "LEFT JOIN EREmployee E ON P.IDEREMPLOYEE=E.ID) " &
                                 "WHERE R.IDWPREPORT=" & CStr(MainRS.Field("ID")) & " AND " & BankFilter &
                                 " group by R.idwrperson, P.CODE,P.BANKACCNO, P.BANKACCNO2, P.BANKACCNO3, " &
                                 "P.IDWRPAYHOLDBACK, P.IDWRPAYHOLDBACK2, P.IDWRPAYHOLDBACK3, R.IDWRPAYHOLDBACK, " &
                                 "case when P.AccountOwner='' then E.FIRSTNAME else P.AccountOwner end, " &
                                 "case when P.AccountOwner='' then E.SURNAME else '' end, " &
                                 "case when P.AccountOwner2='' then E.FIRSTNAME else P.AccountOwner2 end, " &
                                 "case when P.AccountOwner2='' then E.SURNAME else '' end, " &
                                 "case when P.AccountOwner3='' then E.FIRSTNAME else P.AccountOwner3 end, " &
                                 "case when P.AccountOwner3='' then E.SURNAME else '' end " &
                                 "Order by R.idwrperson desc"
        LuminorRS = mSAFConnect.Parent.InitObject(SQLStr, "", "", "", SAFRecordSetType.safUnbound)

        'LHV
        BankFilter = "(substring(P.BANKACCNO,5,2)='77' OR substring(P.BANKACCNO2,5,2)='77' OR substring(P.BANKACCNO3,5,2)='77')"

        ' Same query once more, with '77' as the only accepted code.
        SQLStr = "SELECT P.BANKACCNO, P.BANKACCNO2, P.BANKACCNO3," &
                                 "P.CODE, P.IDWRPAYHOLDBACK, P.IDWRPAYHOLDBACK2,P.IDWRPAYHOLDBACK3, " &
                                 "case when P.AccountOwner='' then E.FIRSTNAME else P.AccountOwner end as FirstName, " &
                                 "case when P.AccountOwner='' then E.SURNAME else '' end as SurName, " &
                                 "case when P.AccountOwner2='' then E.FIRSTNAME else P.AccountOwner2 end as FirstName2, " &
                                 "case when P.AccountOwner2='' then E.SURNAME else '' end as SurName2, " &
                                 "case when P.AccountOwner3='' then E.FIRSTNAME else P.AccountOwner3 end as FirstName3, " &
                                 "case when P.AccountOwner3='' then E.SURNAME else '' end as SurName3, " &
                                 "R.IDWRPerson, R.IDWRPAYHOLDBACK as liik, sum(R.AMOUNTBase) as Amount " &
                                 "FROM WPReportRow R LEFT JOIN WRPerson P ON R.IDWRPERSON=P.ID LEFT JOIN EREmployee E ON P.IDEREMPLOYEE=E.ID " &
                                 "WHERE R.IDWPREPORT=" & CStr(MainRS.Field("ID")) & " AND " & BankFilter &
                                 " group by R.idwrperson, P.CODE,P.BANKACCNO, P.BANKACCNO2, P.BANKACCNO3, " &
                                 "P.IDWRPAYHOLDBACK, P.IDWRPAYHOLDBACK2, P.IDWRPAYHOLDBACK3, R.IDWRPAYHOLDBACK, " &
                                 "case when P.AccountOwner='' then E.FIRSTNAME else P.AccountOwner end, " &
                                 "case when P.AccountOwner='' then E.SURNAME else '' end, " &
                                 "case when P.AccountOwner2='' then E.FIRSTNAME else P.AccountOwner2 end, " &
                                 "case when P.AccountOwner2='' then E.SURNAME else '' end, " &
                                 "case when P.AccountOwner3='' then E.FIRSTNAME else P.AccountOwner3 end, " &
                                 "case when P.AccountOwner3='' then E.SURNAME else '' end " &
                                 "Order by R.idwrperson desc"
        LHVRS = mSAFConnect.Parent.InitObject(SQLStr, "", "", "", SAFRecordSetType.safUnbound)

        'Muu

        BankFilter = "((substring(P.BANKACCNO,5,2)<>'22' and substring(P.BANKACCNO,5,2)<>'10' and " &
              "substring(P.BANKACCNO,5,2)<>'77' and substring(P.BANKACCNO,5,2)<>'96' and " &
              "substring(P.BANKACCNO,5,2)<>'17' and p.bankaccno<>'') " &
              "OR (substring(P.BANKACCNO2,5,2)<>'22' and substring(P.BANKACCNO2,5,2)<>'10' and " &
              "substring(P.BANKACCNO2,5,2)<>'77' and substring(P.BANKACCNO2,5,2)<>'96' and " &
              "substring(P.BANKACCNO2,5,2)<>'17' and p.bankaccno2<>'') " &
              "OR (substring(P.BANKACCNO3,5,2)<>'22' and substring(P.BANKACCNO3,5,2)<>'10' and " &
              "substring(P.BANKACCNO3,5,2)<>'77' and substring(P.BANKACCNO3,5,2)<>'96' and " &
              "substring(P.BANKACCNO3,5,2)<>'17' and p.bankaccno3<>''))"

        ' This filter accepts a person when any non-empty account carries a code outside the five
        ' listed ones, so someone with one listed and one unlisted account appears both here and
        ' in a bank result; the per-row tests decide which file each row goes to.
        SQLStr = "SELECT P.BANKACCNO, P.BANKACCNO2, P.BANKACCNO3," &
                                 "P.CODE, P.IDWRPAYHOLDBACK, P.IDWRPAYHOLDBACK2,P.IDWRPAYHOLDBACK3, " &
                                 "case when P.AccountOwner='' then E.FIRSTNAME else P.AccountOwner end as FirstName, " &
                                 "case when P.AccountOwner='' then E.SURNAME else '' end as SurName, " &
                                 "case when P.AccountOwner2='' then E.FIRSTNAME else P.AccountOwner2 end as FirstName2, " &
                                 "case when P.AccountOwner2='' then E.SURNAME else '' end as SurName2, " &
                                 "case when P.AccountOwner3='' then E.FIRSTNAME else P.AccountOwner3 end as FirstName3, " &
                                 "case when P.AccountOwner3='' then E.SURNAME else '' end as SurName3, " &
                                 "R.IDWRPerson, R.IDWRPAYHOLDBACK as liik, sum(R.AMOUNTBase) as Amount " &
                                 "FROM WPReportRow R LEFT JOIN WRPerson P ON R.IDWRPERSON=P.ID LEFT JOIN EREmployee E ON P.IDEREMPLOYEE=E.ID " &
                                 "WHERE R.IDWPREPORT=" & CStr(MainRS.Field("ID")) & " AND " & BankFilter &
                                 " group by R.idwrperson, P.CODE,P.BANKACCNO, P.BANKACCNO2, P.BANKACCNO3, " &
                                 "P.IDWRPAYHOLDBACK, P.IDWRPAYHOLDBACK2, P.IDWRPAYHOLDBACK3, R.IDWRPAYHOLDBACK, " &
                                 "case when P.AccountOwner='' then E.FIRSTNAME else P.AccountOwner end, " &
                                 "case when P.AccountOwner='' then E.SURNAME else '' end, " &
                                 "case when P.AccountOwner2='' then E.FIRSTNAME else P.AccountOwner2 end, " &
                                 "case when P.AccountOwner2='' then E.SURNAME else '' end, " &
                                 "case when P.AccountOwner3='' then E.FIRSTNAME else P.AccountOwner3 end, " &
                                 "case when P.AccountOwner3='' then E.SURNAME else '' end " &
                                 "Order by R.idwrperson desc"
        MuuRS = mSAFConnect.Parent.InitObject(SQLStr, "", "", "", SAFRecordSetType.safUnbound)

        ' CRRs counts rows, not people: a person with a main-account row and a second-account row
        ' counts twice, and so does a person found in two result sets. It sets the progress range
        ' and the percent step.
        CRRs = SwedbankRS.Count + MuuRS.Count + SEBRS.Count + LHVRS.Count + LuminorRS.Count

        If CRRs <> 0 Then
            ' Example: 9 rows give PercentF = 10. CRRStep starts at 2 and grows by one per row in
            ' the writing passes, so the first row reports 10 * (3 - 1) = 20 % and the ninth
            ' reports 100 %.
            PercentF = 100 / (CRRs + 1)
            CRRStep = 2
        Else
            ' With no rows in any group the export ends at Finished before any dialog or file, and
            ' the success message is not shown.
            mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_DontExist), SAFMsgBoxStyle.safError + SAFMsgBoxStyle.safOKOnly, "", "", 0)
            GoTo Finished
        End If

        ' The maximum CRRs + 1 matches the divisor used for PercentF, so the step count and the
        ' percent text count the same units.
        If mCallback IsNot Nothing Then
            mCallback.Notify(123, enuSAFNotifies.safProgressStep, "", 1)
            mCallback.Notify(123, enuSAFNotifies.safProgressMax, "", CRRs + 1)
            mCallback.Notify(123, enuSAFNotifies.safProgressStep, "", 1)
        End If

        ' BankNo fixes the order of the five files and selects, in every Select Case below, the
        ' recordset, the account test and the settings keys; the numbers must stay aligned across
        ' all of them.
        For BankNo = 1 To 5
            ' From here on On Error Resume Next replaces the generr handler for the rest of the
            ' procedure. A failing statement (a CInt on a bad field) is skipped and the next one
            ' runs. generr is entered by jump only for errors raised before this point, or in
            ' opening and writing a bank's file.
            On Error Resume Next
            ' Per-bank state is reset at the top of every pass, including when the previous bank
            ' was left through NextLoop.
            MsgText = ""

            fileadded = False
            ' IsOK stays False until this bank's dialog is confirmed, and NextLoop saves settings
            ' only when it is True.
            IsOK = False

            ' PackageSum is a String, so the 0 becomes "0"; each accepted row then adds its amount
            ' rounded to two decimals, in currency units rather than cents.
            PackageSum = 0

            Select Case BankNo

                Case 1
                    'SwedBank
                    If SwedbankRS.Count <> 0 Then
                        With SwedbankRS
                            files = FileBase & "_Swedbank.xml"
                            ' Answering No skips this bank completely: no summing, no dialog, no
                            ' saved settings, and its rows never advance the progress.
                            If System.IO.File.Exists(files) Then
                                ' Right with Len minus InStrRev strips the directory, so
                                ' "C:\out\pay_Swedbank.xml" is shown in quotes as
                                ' "pay_Swedbank.xml".
                                Answer = mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_OverwriteFile, """" & Right(files, Len(files) - InStrRev(files, "\")) & """"), SAFMsgBoxStyle.safApplModal + SAFMsgBoxStyle.safQuestion + SAFMsgBoxStyle.safYesNo, "", "", 0)
                                If Answer = SAFMsgBoxResult.safNo Then GoTo NextLoop
                            End If

                            ' BankStr becomes the caption of the input dialog for this bank.
                            BankStr = UIStrings.SStr(UIStrings.safStrings.str_Swed)

                            ' This first pass only totals PackageSum for the header's summa tag.
                            ' It must accept exactly the rows that the writing pass accepts, but
                            ' it logs nothing when it skips one.
                            .FirstRec()

                            While Not SwedbankRS.EOF
                                MsgText = ""
                                ReportD = ""
                                RRfirstname = ""
                                BankAccNo = ""
                                RRcode = ""
                                RRcode = Check(.Field("Code"))
                                ' Under On Error Resume Next a CInt that fails is skipped as a
                                ' whole statement, leaving HoldBackID at the 0 set here, which the
                                ' test below treats as a main-account row.
                                HoldBackID = 0
                                HoldBackID = CInt(.Field("liik"))
                                ' Read this condition with VB precedence: AndAlso binds tighter
                                ' than OrElse, so it means liik = 0, OR liik = IDWRPAYHOLDBACK, OR
                                ' (liik differs from both IDWRPAYHOLDBACK2 and IDWRPAYHOLDBACK3).
                                ' Any of these picks the main account. The Else branch is reached
                                ' only when liik matches holdback 2 or 3, and holdback 2 wins if
                                ' both match. The summing passes and the writing pass below must
                                ' keep the same grouping.
                                If HoldBackID = 0 OrElse HoldBackID = CInt(.Field("IDWRPAYHOLDBACK")) _
                                    OrElse HoldBackID <> CInt(.Field("IDWRPAYHOLDBACK2")) _
                                    AndAlso HoldBackID <> CInt(.Field("IDWRPAYHOLDBACK3")) Then

                                    ' The name is empty only when both the first-name column and
                                    ' the surname are empty; a surname alone still gives "
                                    ' Surname".
                                    RRfirstname = Check(.Field("FirstName")) & If(CStr(.Field("Surname")) <> "", " " & Check(.Field("Surname")), "")
                                    If RRfirstname = "" Then
                                        GoTo NextRow
                                    End If
                                    BankAccNo = Check(.Field("BANKACCNO"))
                                    ' Characters 5-6 decide the bank: "ABCD22XYZ" passes this
                                    ' test, while "ABCD10XYZ" is left out of the Swedbank total.
                                    If Mid(BankAccNo, 5, 2) <> "22" Then
                                        GoTo NextRow
                                    Else
                                        If Trim(BankAccNo) = "" Then
                                            GoTo NextRow
                                        End If
                                    End If
                                Else
                                    ' Holdback 2 is tested before holdback 3, so when both ids
                                    ' equal liik the second account is used.
                                    If HoldBackID = CInt(.Field("IDWRPAYHOLDBACK2")) Then
                                        RRfirstname = Check(.Field("FirstName2")) & If(CStr(.Field("Surname2")) <> "", " " & Check(.Field("Surname2")), "")
                                        If RRfirstname = "" Then
                                            GoTo NextRow
                                        End If
                                        ' Accounts 2 and 3 are also refused when they hold "0" or
                                        ' are longer than 34 characters; the main account gets
                                        ' neither of these tests in this pass.
                                        BankAccNo = Check(.Field("BankAccNo2"))
                                        If Mid(BankAccNo, 5, 2) <> "22" Then
                                            GoTo NextRow
                                        ElseIf Trim(BankAccNo) = "" Or Trim(BankAccNo) = "0" Then
                                            GoTo NextRow
                                        ElseIf Len(BankAccNo) > 34 Then
                                            GoTo NextRow
                                        End If
                                    ElseIf HoldBackID = CInt(.Field("IDWRPAYHOLDBACK3")) Then
                                        RRfirstname = Check(.Field("FirstName3")) & If(CStr(.Field("Surname3")) <> "", " " & Check(.Field("Surname3")), "")
                                        If RRfirstname = "" Then
                                            GoTo NextRow
                                        End If
                                        BankAccNo = Check(.Field("BankAccNo3"))
                                        If Mid(BankAccNo, 5, 2) <> "22" Then
                                            GoTo NextRow
                                        ElseIf Trim(BankAccNo) = "" Or Trim(BankAccNo) = "0" Then
                                            GoTo NextRow
                                        ElseIf Len(BankAccNo) > 34 Then
                                            GoTo NextRow
                                        End If
                                    End If
                                End If

                                ' ReportD is the cent amount as text: an Amount of 12.5 gives
                                ' "1250". An empty, overlong, zero or negative result leaves the
                                ' row out of the total.
                                ReportD = Check(CDbl(SAFServFunctions.Round(.Field("Amount"), 2)) * 100)
                                If ReportD = "" Then
                                    GoTo NextRow
                                ElseIf Len(ReportD) > 15 Then
                                    ' The 15-digit limit matches the length passed for saaja_summa
                                    ' in the writing pass.
                                    GoTo NextRow
                                ElseIf ReportD <= 0 Then
                                    GoTo NextRow
                                End If

                                ' The Amount is added rounded to cents, as each row is written,
                                ' so 10.004 + 20.004 gives a total of 3000 for rows of 1000 + 2000.
                                PackageSum = CStr(CDbl(PackageSum) + CDbl(SAFServFunctions.Round(SwedbankRS.Field("Amount"), 2)))
NextRow:
                                ' Every skip also jumps to NextRow, so the cursor always advances
                                ' and the loop ends at EOF.
                                SwedbankRS.NextRec()
                            End While
                            ' ExportRS now points at this bank's recordset, so the header and
                            ' writing pass after End Select need no further Select Case to find
                            ' their rows.
                            ExportRS = SwedbankRS
                        End With
                    Else
                        ' An empty group writes nothing and leaves IsOK False, so its stored texts
                        ' stay as they were.
                        GoTo NextLoop
                    End If

                Case 2
                    'SEB
                    If SEBRS.Count <> 0 Then
                        With SEBRS
                            files = FileBase & "_SEB.xml"
                            If System.IO.File.Exists(files) Then
                                Answer = mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_OverwriteFile, """" & Right(files, Len(files) - InStrRev(files, "\")) & """"), SAFMsgBoxStyle.safApplModal + SAFMsgBoxStyle.safQuestion + SAFMsgBoxStyle.safYesNo, "", "", 0)
                                If Answer = SAFMsgBoxResult.safNo Then GoTo NextLoop
                            End If

                            BankStr = UIStrings.SStr(UIStrings.safStrings.str_SEB)

                            ' Same summing pass as for Swedbank, with '10' as the accepted code
                            ' and NextRow2 as its skip label.
                            SEBRS.FirstRec()

                            While Not SEBRS.EOF
                                MsgText = ""
                                ReportD = ""
                                RRfirstname = ""
                                BankAccNo = ""
                                RRcode = ""

                                RRcode = Check(.Field("Code"))
                                HoldBackID = 0
                                HoldBackID = CInt(.Field("liik"))

                                ' Or and OrElse share one precedence level below AndAlso, so this
                                ' groups exactly as in the Swedbank pass; Or only makes both of
                                ' its operands run.
                                If HoldBackID = 0 Or HoldBackID = CInt(.Field("IDWRPAYHOLDBACK")) _
                                    OrElse HoldBackID <> CInt(.Field("IDWRPAYHOLDBACK2")) _
                                    AndAlso HoldBackID <> CInt(.Field("IDWRPAYHOLDBACK3")) Then

                                    RRfirstname = Check(.Field("FirstName")) & If(CStr(.Field("Surname")) <> "", " " & Check(.Field("Surname")), "")
                                    If RRfirstname = "" Then
                                        GoTo NextRow2
                                    End If

                                    BankAccNo = Check(.Field("BANKACCNO"))
                                    If Mid(BankAccNo, 5, 2) <> "10" Then
                                        GoTo NextRow2
                                    Else
                                        If Trim(BankAccNo) = "" Then
                                            GoTo NextRow2
                                        End If
                                    End If
                                Else
                                    If HoldBackID = CInt(.Field("IDWRPAYHOLDBACK2")) Then
                                        RRfirstname = Check(.Field("FirstName2")) & If(CStr(.Field("Surname2")) <> "", " " & Check(.Field("Surname2")), "")
                                        If RRfirstname = "" Then
                                            GoTo NextRow2
                                        End If
                                        BankAccNo = Check(.Field("BankAccNo2"))
                                        If Mid(BankAccNo, 5, 2) <> "10" Then
                                            GoTo NextRow2
                                        ElseIf Trim(BankAccNo) = "" Or Trim(BankAccNo) = "0" Then
                                            GoTo NextRow2
                                        ElseIf Len(BankAccNo) > 34 Then
                                            GoTo NextRow2
                                        End If
                                    ElseIf HoldBackID = CInt(.Field("IDWRPAYHOLDBACK3")) Then
                                        RRfirstname = Check(.Field("FirstName3")) & If(CStr(.Field("Surname3")) <> "", " " & Check(.Field("Surname3")), "")
                                        If RRfirstname = "" Then
                                            GoTo NextRow2
                                        End If
                                        BankAccNo = Check(.Field("BankAccNo3"))
                                        If Mid(BankAccNo, 5, 2) <> "10" Then
                                            GoTo NextRow2
                                        ElseIf Trim(BankAccNo) = "" Or Trim(BankAccNo) = "0" Then
                                            GoTo NextRow2
                                        ElseIf Len(BankAccNo) > 34 Then
                                            GoTo NextRow2
                                        End If
                                    End If
                                End If

                                ' Cent conversion and the three amount tests match the Swedbank
                                ' pass, keeping this total consistent with the rows written later.
                                ReportD = Check(CDbl(SAFServFunctions.Round(.Field("Amount"), 2)) * 100)
                                If ReportD = "" Then
                                    GoTo NextRow2
                                ElseIf Len(ReportD) > 15 Then
                                    GoTo NextRow2
                                ElseIf ReportD <= 0 Then
                                    GoTo NextRow2
                                End If

                                PackageSum = CStr(CDbl(PackageSum) + CDbl(SAFServFunctions.Round(SEBRS.Field("Amount"), 2)))
NextRow2:
                                SEBRS.NextRec()
                            End While
                            ExportRS = SEBRS
                        End With
                    Else
                        GoTo NextLoop
                    End If
                Case 3
                    'Luminor
                    If LuminorRS.Count <> 0 Then
                        With LuminorRS
                            files = FileBase & "_Luminor.xml"
                            If System.IO.File.Exists(files) Then
                                Answer = mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_OverwriteFile, """" & Right(files, Len(files) - InStrRev(files, "\")) & """"), SAFMsgBoxStyle.safApplModal + SAFMsgBoxStyle.safQuestion + SAFMsgBoxStyle.safYesNo, "", "", 0)
                                If Answer = SAFMsgBoxResult.safNo Then GoTo NextLoop
                            End If

                            BankStr = UIStrings.SStr(UIStrings.safStrings.str_Luminor)

                            ' Luminor summing pass; NextRow4 is its skip label, and rows with
                            ' either of its two codes count.
                            LuminorRS.FirstRec()

                            While Not LuminorRS.EOF
                                MsgText = ""
                                ReportD = ""
                                RRfirstname = ""
                                BankAccNo = ""
                                RRcode = ""

                                RRcode = Check(.Field("Code"))
                                HoldBackID = 0
                                HoldBackID = CInt(.Field("liik"))
                                If HoldBackID = 0 Or HoldBackID = CInt(.Field("IDWRPAYHOLDBACK")) _
                                    OrElse HoldBackID <> CInt(.Field("IDWRPAYHOLDBACK2")) _
                                    AndAlso HoldBackID <> CInt(.Field("IDWRPAYHOLDBACK3")) Then

                                    RRfirstname = Check(.Field("FirstName")) & If(CStr(.Field("Surname")) <> "", " " & Check(.Field("Surname")), "")
                                    If RRfirstname = "" Then
                                        GoTo NextRow4
                                    End If
                                    BankAccNo = Check(.Field("BANKACCNO"))
                                    ' And keeps the row only when characters 5-6 are '96' or '17':
                                    ' "ABCD17XYZ" passes, "ABCD22XYZ" is skipped.
                                    If Mid(BankAccNo, 5, 2) <> "96" And Mid(BankAccNo, 5, 2) <> "17" Then
                                        GoTo NextRow4
                                    Else
                                        If Trim(BankAccNo) = "" Then
                                            GoTo NextRow4
                                        End If
                                    End If
                                Else
                                    If HoldBackID = CInt(.Field("IDWRPAYHOLDBACK2")) Then
                                        RRfirstname = Check(.Field("FirstName2")) & If(CStr(.Field("Surname2")) <> "", " " & Check(.Field("Surname2")), "")
                                        If RRfirstname = "" Then
                                            GoTo NextRow4
                                        End If
                                        BankAccNo = Check(.Field("BankAccNo2"))
                                        If Mid(BankAccNo, 5, 2) <> "96" And Mid(BankAccNo, 5, 2) <> "17" Then
                                            GoTo NextRow4
                                        ElseIf Trim(BankAccNo) = "" Or Trim(BankAccNo) = "0" Then
                                            GoTo NextRow4
                                        ElseIf Len(BankAccNo) > 34 Then
                                            GoTo NextRow4
                                        End If
                                    ElseIf HoldBackID = CInt(.Field("IDWRPAYHOLDBACK3")) Then
                                        RRfirstname = Check(.Field("FirstName3")) & If(CStr(.Field("Surname3")) <> "", " " & Check(.Field("Surname3")), "")
                                        If RRfirstname = "" Then
                                            GoTo NextRow4
                                        End If
                                        BankAccNo = Check(.Field("BankAccNo3"))
                                        If Mid(BankAccNo, 5, 2) <> "96" And Mid(BankAccNo, 5, 2) <> "17" Then
                                            GoTo NextRow4
                                        ElseIf Trim(BankAccNo) = "" Or Trim(BankAccNo) = "0" Then
                                            GoTo NextRow4
                                        ElseIf Len(BankAccNo) > 34 Then
                                            GoTo NextRow4
                                        End If
                                    End If
                                End If

                                ReportD = Check(CDbl(SAFServFunctions.Round(.Field("Amount"), 2)) * 100)
                                If ReportD = "" Then
                                    GoTo NextRow4
                                ElseIf Len(ReportD) > 15 Then
                                    GoTo NextRow4
                                ElseIf ReportD <= 0 Then
                                    GoTo NextRow4
                                End If

                                PackageSum = CStr(CDbl(PackageSum) + CDbl(SAFServFunctions.Round(LuminorRS.Field("Amount"), 2)))
NextRow4:
                                .NextRec()
                            End While
                            ExportRS = LuminorRS
                        End With
                    Else
                        GoTo NextLoop
                    End If
                Case 4
                    'LHV
                    If LHVRS.Count <> 0 Then
                        With LHVRS
                            files = FileBase & "_LHV.xml"
                            If System.IO.File.Exists(files) Then
                                Answer = mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_OverwriteFile, """" & Right(files, Len(files) - InStrRev(files, "\")) & """"), SAFMsgBoxStyle.safApplModal + SAFMsgBoxStyle.safQuestion + SAFMsgBoxStyle.safYesNo, "", "", 0)
                                If Answer = SAFMsgBoxResult.safNo Then GoTo NextLoop
                            End If

                            BankStr = UIStrings.SStr(UIStrings.safStrings.str_LHV)

                            ' LHV summing pass with '77' as the only accepted code and NextRow5 as
                            ' its skip label.
                            LHVRS.FirstRec()

                            While Not LHVRS.EOF
                                MsgText = ""
                                ReportD = ""
                                RRfirstname = ""
                                BankAccNo = ""
                                RRcode = ""

                                RRcode = Check(.Field("Code"))
                                HoldBackID = 0
                                HoldBackID = CInt(.Field("liik"))
                                If HoldBackID = 0 OrElse HoldBackID = CInt(.Field("IDWRPAYHOLDBACK")) _
                                    OrElse HoldBackID <> CInt(.Field("IDWRPAYHOLDBACK2")) _
                                    AndAlso HoldBackID <> CInt(.Field("IDWRPAYHOLDBACK3")) Then

                                    RRfirstname = Check(.Field("FirstName")) & If(CStr(.Field("Surname")) <> "", " " & Check(.Field("Surname")), "")
                                    If RRfirstname = "" Then
                                        GoTo NextRow5
                                    End If
                                    BankAccNo = Check(.Field("BANKACCNO"))
                                    If Mid(BankAccNo, 5, 2) <> "77" Then
                                        GoTo NextRow5
                                    Else
                                        If Trim(BankAccNo) = "" Then
                                            GoTo NextRow5
                                        End If
                                    End If
                                Else
                                    If HoldBackID = CInt(.Field("IDWRPAYHOLDBACK2")) Then
                                        RRfirstname = Check(.Field("FirstName2")) & If(CStr(.Field("Surname2")) <> "", " " & Check(.Field("Surname2")), "")
                                        If RRfirstname = "" Then
                                            GoTo NextRow5
                                        End If
                                        BankAccNo = Check(.Field("BankAccNo2"))
                                        If Mid(BankAccNo, 5, 2) <> "77" Then
                                            GoTo NextRow5
                                        ElseIf Trim(BankAccNo) = "" Or Trim(BankAccNo) = "0" Then
                                            GoTo NextRow5
                                        ElseIf Len(BankAccNo) > 34 Then
                                            GoTo NextRow5
                                        End If
                                    ElseIf HoldBackID = CInt(.Field("IDWRPAYHOLDBACK3")) Then
                                        RRfirstname = Check(.Field("FirstName3")) & If(CStr(.Field("Surname3")) <> "", " " & Check(.Field("Surname3")), "")
                                        If RRfirstname = "" Then
                                            GoTo NextRow5
                                        End If
                                        BankAccNo = Check(.Field("BankAccNo3"))
                                        If Mid(BankAccNo, 5, 2) <> "77" Then
                                            GoTo NextRow5
                                        ElseIf Trim(BankAccNo) = "" Or Trim(BankAccNo) = "0" Then
                                            GoTo NextRow5
                                        ElseIf Len(BankAccNo) > 34 Then
                                            GoTo NextRow5
                                        End If
                                    End If
                                End If

                                ReportD = Check(CDbl(SAFServFunctions.Round(.Field("Amount"), 2)) * 100)
                                If ReportD = "" Then
                                    GoTo NextRow5
                                ElseIf Len(ReportD) > 15 Then
                                    GoTo NextRow5
                                ElseIf ReportD <= 0 Then
                                    GoTo NextRow5
                                End If

                                PackageSum = CStr(CDbl(PackageSum) + CDbl(SAFServFunctions.Round(LHVRS.Field("Amount"), 2)))
NextRow5:
                                .NextRec()
                            End While
                            ExportRS = LHVRS
                        End With
                    Else
                        GoTo NextLoop
                    End If
                Case 5
                    'Muu
                    If MuuRS.Count <> 0 Then
                        With MuuRS
                            files = FileBase & "_muu.xml"
                            If System.IO.File.Exists(files) Then
                                Answer = mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_OverwriteFile, """" & Right(files, Len(files) - InStrRev(files, "\")) & """"), SAFMsgBoxStyle.safApplModal + SAFMsgBoxStyle.safQuestion + SAFMsgBoxStyle.safYesNo, "", "", 0)
                                If Answer = SAFMsgBoxResult.safNo Then GoTo NextLoop
                            End If

                            BankStr = UIStrings.SStr(UIStrings.safStrings.str_Other)

                            ' Catch-all pass: it keeps rows whose chosen account carries none of
                            ' the five codes used for the named banks.
                            MuuRS.FirstRec()

                            While Not MuuRS.EOF
                                MsgText = ""
                                ReportD = ""
                                RRfirstname = ""
                                BankAccNo = ""
                                RRcode = ""

                                RRcode = Check(.Field("Code"))
                                HoldBackID = 0
                                HoldBackID = CInt(.Field("liik"))
                                If HoldBackID = 0 OrElse HoldBackID = CInt(.Field("IDWRPAYHOLDBACK")) _
                                    OrElse HoldBackID <> CInt(.Field("IDWRPAYHOLDBACK2")) _
                                    AndAlso HoldBackID <> CInt(.Field("IDWRPAYHOLDBACK3")) Then

                                    RRfirstname = Check(.Field("FirstName")) & If(CStr(.Field("Surname")) <> "", " " & Check(.Field("Surname")), "")
                                    If RRfirstname = "" Then
                                        GoTo NextRow3
                                    End If
                                    BankAccNo = Check(.Field("BANKACCNO"))
                                    ' Inverse test: the row stays when characters 5-6 are none of
                                    ' the listed codes. Unlike the named banks, an empty account
                                    ' passes this test and is then dropped by the check just
                                    ' below.
                                    If Mid(BankAccNo, 5, 2) = "10" OrElse Mid(BankAccNo, 5, 2) = "22" _
                                        OrElse Mid(BankAccNo, 5, 2) = "77" OrElse Mid(BankAccNo, 5, 2) = "96" _
                                        OrElse Mid(BankAccNo, 5, 2) = "17" Then
                                        GoTo NextRow3
                                    End If
                                    If Trim(BankAccNo) = "" Then
                                        GoTo NextRow3
                                    End If
                                Else
                                    If HoldBackID = CInt(.Field("IDWRPAYHOLDBACK2")) Then
                                        RRfirstname = Check(.Field("FirstName2")) & If(CStr(.Field("Surname2")) <> "", " " & Check(.Field("Surname2")), "")
                                        If RRfirstname = "" Then
                                            GoTo NextRow3
                                        End If
                                        BankAccNo = Check(.Field("BankAccNo2"))
                                        If Mid(BankAccNo, 5, 2) = "10" OrElse Mid(BankAccNo, 5, 2) = "22" _
                                            OrElse Mid(BankAccNo, 5, 2) = "77" OrElse Mid(BankAccNo, 5, 2) = "96" _
                                            OrElse Mid(BankAccNo, 5, 2) = "17" Then
                                            GoTo NextRow3
                                        End If
                                        If Trim(BankAccNo) = "" OrElse Trim(BankAccNo) = "0" Then
                                            GoTo NextRow3
                                        End If
                                        If Len(BankAccNo) > 34 Then
                                            GoTo NextRow3
                                        End If
                                    ElseIf HoldBackID = CInt(.Field("IDWRPAYHOLDBACK3")) Then
                                        RRfirstname = Check(.Field("FirstName3")) & If(CStr(.Field("Surname3")) <> "", " " & Check(.Field("Surname3")), "")
                                        If RRfirstname = "" Then
                                            GoTo NextRow3
                                        End If
                                        BankAccNo = Check(.Field("BankAccNo3"))
                                        ' Or and OrElse mixed here give the same result as the
                                        ' all-OrElse test for account 2; Or only makes every Mid
                                        ' call run.
                                        If Mid(BankAccNo, 5, 2) = "10" Or Mid(BankAccNo, 5, 2) = "22" _
                                            Or Mid(BankAccNo, 5, 2) = "77" OrElse Mid(BankAccNo, 5, 2) = "96" _
                                            OrElse Mid(BankAccNo, 5, 2) = "17" Then
                                            GoTo NextRow3
                                        End If
                                        If Trim(BankAccNo) = "" Or Trim(BankAccNo) = "0" Then
                                            GoTo NextRow3
                                        End If
                                        If Len(BankAccNo) > 34 Then
                                            GoTo NextRow3
                                        End If
                                    End If
                                End If

                                ReportD = Check(CDbl(SAFServFunctions.Round(.Field("Amount"), 2)) * 100)
                                If ReportD = "" Then
                                    GoTo NextRow3
                                ElseIf Len(ReportD) > 15 Then
                                    GoTo NextRow3
                                ElseIf ReportD <= 0 Then
                                    GoTo NextRow3
                                End If

                                PackageSum = CStr(CDbl(PackageSum) + CDbl(SAFServFunctions.Round(MuuRS.Field("Amount"), 2)))
NextRow3:
                                MuuRS.NextRec()
                            End While
                            ' The catch-all recordset becomes ExportRS just as in the other cases.
                            ExportRS = MuuRS
                        End With
                    Else
                        GoTo NextLoop
                    End If
            End Select
            With ExportRS
                I = 0
                ' The declaration names UTF-8, which matches the encoding of the StreamWriter
                ' opened for the first accepted row.
                MsgText = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf
                MsgText = MsgText & "<massmakse>" & vbCrLf

                ' The payer company comes from the user's Owner/GRCompany option and is read again
                ' for every bank file.
                IDGRCompany = .SAFConnect.GetOption(.SAFConnect.UserID, "Owner", "GRCompany", "", False)
                CompRS = .SAFConnect.Parent.InitObject("SELECT REGNO,NAME from GRCOMPANY WHERE ID=" & IDGRCompany, "", "", "", SAFRecordSetType.safReadOnly)

                RegNoStr = Check(CompRS.Field("REGNO"))
                ' An empty registration number or company name stops the whole export, not just
                ' this bank; files of earlier banks stay, and this bank saves no settings.
                If RegNoStr = "" Then
                    Call mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_RegNo), SAFMsgBoxStyle.safError + SAFMsgBoxStyle.safOKOnly, "", "", 0)
                    GoTo Finished
                End If

                NameStr = Check(CompRS.Field("NAME"))
                If NameStr = "" Then
                    mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_Name), SAFMsgBoxStyle.safError + SAFMsgBoxStyle.safOKOnly, "", "", 0)
                    GoTo Finished
                End If

                ' Payer name and registration number open every bank's header, followed by the
                ' fixed kirje_tunnus value.
                MsgText = MsgText & WriteTag("maksja", NameStr, 0, 80, True) & WriteTag("maksja_reg_nr", RegNoStr, 0, 15, True)
                MsgText = MsgText & WriteTag("kirje_tunnus", "**M5", 0, 0, True)

                ' A fresh params set for each bank; values pass from one bank's dialog to the next
                ' only through the DocNo, VDate and RefNo variables.
                ExportParams = VB6Helper.VB6Helper.CreateParams

                ' Each bank keeps its own explanation and state reference under its own settings
                ' keys. These keys must match the ones saved at NextLoop, case for case.
                Select Case BankNo
                    Case 1
                        ExpStr = SAFSettings.SettingsValue("M5ExportHExplanation", Nothing)
                        StateRefStr = SAFSettings.SettingsValue("M5ExportHStateRefNo", Nothing)
                    Case 2
                        ExpStr = SAFSettings.SettingsValue("M5ExportYExplanation", Nothing)
                        StateRefStr = SAFSettings.SettingsValue("M5ExportYStateRefNo", Nothing)
                    Case 3
                        ExpStr = SAFSettings.SettingsValue("M5ExportNExplanation", Nothing)
                        StateRefStr = SAFSettings.SettingsValue("M5ExportNStateRefNo", Nothing)
                    Case 4
                        ExpStr = SAFSettings.SettingsValue("M5ExportSExplanation", Nothing)
                        StateRefStr = SAFSettings.SettingsValue("M5ExportSStateRefNo", Nothing)
                    Case 5
                        ExpStr = SAFSettings.SettingsValue("M5ExportOExplanation", Nothing)
                        StateRefStr = SAFSettings.SettingsValue("M5ExportOStateRefNo", Nothing)
                End Select

                ' The dialog repeats until a document number, a value date and either a reference
                ' number or an explanation are filled. Cancel in the dialog or in either warning
                ' ends the whole export; files already written for earlier banks remain. DocNo,
                ' VDate and RefNo carry over as defaults from the previous bank, while the
                ' explanation and state reference are loaded per bank.
                Do

                    SAFServFunctions.ParamsValue(ExportParams, "SourceDocNo") = DocNo
                    SAFServFunctions.ParamsValue(ExportParams, "SourceDocNo", "mustexist") = True
                    ' An empty explanation is offered as "Massmakse", so the
                    ' reference-or-explanation rule below is met unless the user clears the field;
                    ' a cleared field is offered as "Massmakse" again when the dialog repeats.
                    SAFServFunctions.ParamsValue(ExportParams, "Explanation") = If(ExpStr = "", "Massmakse", ExpStr)
                    SAFServFunctions.ParamsValue(ExportParams, "ReferenceNo") = RefNo
                    ' VDate is empty only until the first confirmed dialog; later banks are
                    ' offered the date entered before, reformatted as DD.MM.YY.
                    SAFServFunctions.ParamsValue(ExportParams, "VDate") = If(VDate = "", VB6Helper.VB6Helper.Vb6Format(Now, "DD.MM.YY"), VB6Helper.VB6Helper.Vb6Format(VDate, "DD.MM.YY"))
                    SAFServFunctions.ParamsValue(ExportParams, "VDate", "DateFormat") = True
                    SAFServFunctions.ParamsValue(ExportParams, "VDate", "mustexist") = True
                    SAFServFunctions.ParamsValue(ExportParams, "StateReferenceNo") = StateRefStr

                    ' A True result means OK, and the entered values are read back from
                    ' ExportParams; Cancel jumps to Finished.
                    If mCallback.InputBox(123, ExportParams, SAFMsgBoxStyle.safApplModal + SAFMsgBoxStyle.safOKCancel, BankStr) Then

                        ExpStr = Check(SAFServFunctions.ParamsValue(ExportParams, "Explanation"))
                        DocNo = Check(SAFServFunctions.ParamsValue(ExportParams, "SourceDocNo"))
                        VDate = SAFServFunctions.ParamsValue(ExportParams, "VDate")
                        StateRefStr = SAFServFunctions.ParamsValue(ExportParams, "StateReferenceNo")
                        RefNo = SAFServFunctions.ParamsValue(ExportParams, "ReferenceNo")
                    Else
                        GoTo Finished
                    End If
                    ' An empty reference together with a blank explanation is checked first, and
                    ' only when that passes are the document number and value date checked.
                    If RefNo = "" And Trim(ExpStr) = "" Then
                        If mCallback.MsgBox(123, UIStrings.SStr(UIStrings.safStrings.msg_RefNoExpl), SAFMsgBoxStyle.safApplModal + SAFMsgBoxStyle.safOKCancel, "", "", 0) = SAFMsgBoxResult.safOK Then
                            ' OK on this warning shows the dialog again with the values just
                            ' entered.
                            IsOK = False
                        Else
                            GoTo Finished
                        End If
                    ElseIf Trim(DocNo) = "" Or Trim(VDate) = "" Then
                        If mCallback.MsgBox(123, UIStrings.SStr(UIStrings.safStrings.str_NotFilled), SAFMsgBoxStyle.safApplModal + SAFMsgBoxStyle.safOKCancel, "", "", 0) = SAFMsgBoxResult.safOK Then
                            ' OK here also shows the dialog again; Cancel ends the export without
                            ' writing this bank's file.
                            IsOK = False
                        Else
                            GoTo Finished
                        End If
                    Else
                        IsOK = True
                    End If
                Loop Until IsOK

                ' The loop ends only with a non-blank VDate, so ValueDate is always refreshed here
                ' in YYYYMMDD form.
                If Trim(VDate) <> "" Then ValueDate = VB6Helper.VB6Helper.Vb6Format(VDate, "YYYYMMDD")
                ' dokumendi_kp is the export day, not the value date chosen in the dialog.
                NowDt = Check(VB6Helper.VB6Helper.Vb6Format(Now, "YYYYMMDD"))
                MsgText = MsgText & WriteTag("dok_number", DocNo, 0, 8, True)
                MsgText = MsgText & WriteTag("dokumendi_kp", NowDt, 0, 0, True)
                ' Header total in cents: rows of 12.50 and 7.25 leave PackageSum "19.75", which
                ' gives ReportD "1975".
                ReportD = Check(CDbl(SAFServFunctions.Round(PackageSum, 2)) * 100)
                ' A failing total skips this bank's file with one ErrStr line keyed by DocNo. IsOK
                ' is already True at this point, so the explanation and state reference are still
                ' saved at NextLoop.
                If ReportD = "" Then
                    ErrStr = ErrStr & vbCrLf & DocNo & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrAmountIsEmpty)
                    GoTo NextLoop
                ElseIf Len(ReportD) > 15 Then
                    ErrStr = ErrStr & vbCrLf & DocNo & " - " & UIStrings.SStr(UIStrings.safStrings.msg_AmountLen)
                    GoTo NextLoop
                ElseIf ReportD <= 0 Then
                    ErrStr = ErrStr & vbCrLf & DocNo & " - " & UIStrings.SStr(UIStrings.safStrings.msg_AmountNeg)
                    GoTo NextLoop
                End If
                ' Currency is fixed to EUR for every file.
                MsgText = MsgText & WriteTag("valuuta_kood", "EUR", 0, 0, True)
                MsgText = MsgText & WriteTag("summa", ReportD, 0, 15, True)
                ' Optional tags are left out when empty; the explanation and reference are tested
                ' after Trim, the state reference without it.
                If Trim(ExpStr) <> "" Then
                    MsgText = MsgText & WriteTag("makse_selgitus", ExpStr, 0, 140, True)
                End If
                If Trim(RefNo) <> "" Then
                    MsgText = MsgText & WriteTag("viitenumber", RefNo, 0, 20, True)
                End If
                ' The report ID from MainRS, the same in every file of one export.
                MsgText = MsgText & WriteTag("maksja_viitenumber", CStr(MainRS.Field("ID")), 0, 20, True)
                MsgText = MsgText & WriteTag("vaartuspaev", ValueDate, 0, 0, True)
                If StateRefStr <> "" Then
                    MsgText = MsgText & WriteTag("rk_viitenumber", StateRefStr, 0, 40, True)
                End If
                MsgText = MsgText & "<massmakse_read>" & vbCrLf
                ' The header is held in HeaderStr rather than written, because the file is opened
                ' only with the first valid row.
                HeaderStr = MsgText

                ' Writing pass: it repeats the summing pass's choices, but logs each rejected row
                ' to ErrStr with code, name and reason.
                .FirstRec()
                While Not .EOF
                    MsgText = ""
                    ReportD = ""
                    RRfirstname = ""
                    BankAccNo = ""
                    RRcode = ""
                    HoldBackID = 0
                    RRcode = Check(.Field("Code"))
                    HoldBackID = CInt(.Field("liik"))

                    If HoldBackID = 0 OrElse HoldBackID = CInt(.Field("IDWRPAYHOLDBACK")) _
                        OrElse HoldBackID <> CInt(.Field("IDWRPAYHOLDBACK2")) _
                        AndAlso HoldBackID <> CInt(.Field("IDWRPAYHOLDBACK3")) Then

                        ' A row rejected for an empty name is logged with the code only, since
                        ' there is no name to show.
                        RRfirstname = Check(.Field("FirstName")) & If(CStr(.Field("Surname")) <> "", " " & Check(.Field("Surname")), "")
                        If RRfirstname = "" Then
                            ErrStr = ErrStr & vbCrLf & RRcode & " - " & UIStrings.SStr(UIStrings.safStrings.msg_PartnerName)
                            GoTo NextRow1
                        End If
                        BankAccNo = Check(.Field("BANKACCNO"))
                        Select Case BankNo
                            Case 1
                                ' For banks 1 to 4 an empty account never reaches the
                                ' empty-account test below. Mid of "" is "", which fails the
                                ' bank-code test first, so the row is skipped without a log entry.
                                ' The missing-account message is logged only in the pass for other
                                ' banks (case 5), where "" is not one of the listed codes.
                                If Mid(BankAccNo, 5, 2) <> "22" Then
                                    GoTo NextRow1
                                End If
                            Case 2
                                If Mid(BankAccNo, 5, 2) <> "10" Then
                                    GoTo NextRow1
                                End If
                            Case 3
                                If Mid(BankAccNo, 5, 2) <> "96" And Mid(BankAccNo, 5, 2) <> "17" Then
                                    GoTo NextRow1
                                End If
                            Case 4
                                If Mid(BankAccNo, 5, 2) <> "77" Then
                                    GoTo NextRow1
                                End If
                            Case 5
                                If _
                                    Mid(BankAccNo, 5, 2) = "22" Or Mid(BankAccNo, 5, 2) = "10" _
                                    Or Mid(BankAccNo, 5, 2) = "96" Or Mid(BankAccNo, 5, 2) = "17" _
                                    Or Mid(BankAccNo, 5, 2) = "77" Then
                                    GoTo NextRow1
                                End If
                        End Select
                        ' Reached for banks 1 to 4 only with a non-empty account; see Case 1 above.
                        If Trim(BankAccNo) = "" Then
                            ErrStr = ErrStr & vbCrLf & RRcode & " - " & RRfirstname & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrPartnerBAccMissing)
                            GoTo NextRow1
                        End If
                    Else
                        ' As in the summing pass, holdback 2 is tested before holdback 3.
                        If HoldBackID = CInt(.Field("IDWRPAYHOLDBACK2")) Then
                            RRfirstname = Check(.Field("FirstName2")) & If(CStr(.Field("Surname2")) <> "", " " & Check(.Field("Surname2")), "")
                            If RRfirstname = "" Then
                                ErrStr = ErrStr & vbCrLf & RRcode & " - " & UIStrings.SStr(UIStrings.safStrings.msg_PartnerName)
                                GoTo NextRow1
                            End If
                            BankAccNo = Check(.Field("BankAccNo2"))
                            Select Case BankNo
                                Case 1
                                    If Mid(BankAccNo, 5, 2) <> "22" Then
                                        GoTo NextRow1
                                    End If
                                Case 2
                                    If Mid(BankAccNo, 5, 2) <> "10" Then
                                        GoTo NextRow1
                                    End If
                                Case 3
                                    If Mid(BankAccNo, 5, 2) <> "96" And Mid(BankAccNo, 5, 2) <> "17" Then
                                        GoTo NextRow1
                                    End If
                                Case 4
                                    If Mid(BankAccNo, 5, 2) <> "77" Then
                                        GoTo NextRow1
                                    End If
                                Case 5
                                    If Mid(BankAccNo, 5, 2) = "22" Or Mid(BankAccNo, 5, 2) = "10" Or Mid(BankAccNo, 5, 2) = "96" Or Mid(BankAccNo, 5, 2) = "17" Or Mid(BankAccNo, 5, 2) = "77" Then
                                        GoTo NextRow1
                                    End If
                            End Select
                            ' Accounts 2 and 3 are also rejected when they hold just "0". The main
                            ' account has no such test above.
                            If Trim(BankAccNo) = "" Or Trim(BankAccNo) = "0" Then
                                ErrStr = ErrStr & vbCrLf & RRcode & " - " & RRfirstname & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrPartnerBAccMissing)
                                GoTo NextRow1
                            End If
                        ElseIf HoldBackID = CInt(.Field("IDWRPAYHOLDBACK3")) Then
                            RRfirstname = Check(.Field("FirstName3")) & If(CStr(.Field("Surname3")) <> "", " " & Check(.Field("Surname3")), "")
                            If RRfirstname = "" Then
                                ErrStr = ErrStr & vbCrLf & RRcode & " - " & UIStrings.SStr(UIStrings.safStrings.msg_PartnerName)
                                GoTo NextRow1
                            End If
                            BankAccNo = Check(.Field("BankAccNo3"))
                            Select Case BankNo
                                Case 1
                                    If Mid(BankAccNo, 5, 2) <> "22" Then
                                        GoTo NextRow1
                                    End If
                                Case 2
                                    If Mid(BankAccNo, 5, 2) <> "10" Then
                                        GoTo NextRow1
                                    End If
                                Case 3
                                    If Mid(BankAccNo, 5, 2) <> "96" And Mid(BankAccNo, 5, 2) <> "17" Then
                                        GoTo NextRow1
                                    End If
                                Case 4
                                    If Mid(BankAccNo, 5, 2) <> "77" Then
                                        GoTo NextRow1
                                    End If
                                Case 5
                                    If Mid(BankAccNo, 5, 2) = "22" Or Mid(BankAccNo, 5, 2) = "10" Or Mid(BankAccNo, 5, 2) = "96" Or Mid(BankAccNo, 5, 2) = "17" Or Mid(BankAccNo, 5, 2) = "77" Then
                                        GoTo NextRow1
                                    End If
                            End Select
                            If Trim(BankAccNo) = "" Or Trim(BankAccNo) = "0" Then
                                ErrStr = ErrStr & vbCrLf & RRcode & " - " & RRfirstname & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrPartnerBAccMissing)
                                GoTo NextRow1
                            End If
                        End If
                    End If

                    ' The same three amount tests as in the summing pass, now with a log line
                    ' naming the person.
                    ReportD = Check(CDbl(SAFServFunctions.Round(.Field("Amount"), 2)) * 100)
                    If ReportD = "" Then
                        ErrStr = ErrStr & vbCrLf & RRcode & " - " & RRfirstname & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrAmountIsEmpty)
                        GoTo NextRow1
                    ElseIf Len(ReportD) > 15 Then
                        ErrStr = ErrStr & vbCrLf & RRcode & " - " & RRfirstname & " - " & UIStrings.SStr(UIStrings.safStrings.msg_AmountLen)
                        GoTo NextRow1
                    ElseIf ReportD <= 0 Then
                        ErrStr = ErrStr & vbCrLf & RRcode & " - " & RRfirstname & " - " & UIStrings.SStr(UIStrings.safStrings.msg_AmountNeg)
                        GoTo NextRow1
                    End If

                    ' Each accepted row becomes one massmakse_rida element with account, name and
                    ' cent amount; its closing tag ends the text passed to WriteLine.
                    MsgText = MsgText & "<massmakse_rida>" & vbCrLf
                    MsgText = MsgText & WriteTag("saaja_pangakonto", BankAccNo, 0, 34, True)
                    MsgText = MsgText & WriteTag("saaja_nimi", RRfirstname, 0, 40, True)
                    MsgText = MsgText & WriteTag("saaja_summa", ReportD, 0, 15, True)
                    MsgText = MsgText & "</massmakse_rida>"
                    ' The file is opened only when the first valid row is ready. A bank whose rows
                    ' are all rejected leaves no file, and an existing file of that name stays
                    ' untouched even after the overwrite question. The header kept in HeaderStr is
                    ' written in front of that first row, and HeaderStr is then emptied.
                    ' A file that cannot be opened or written ends the export at generr.
                    On Error GoTo generr
                    If Not fileadded Then
                        ' With append set to False any earlier file of this name is replaced, and
                        ' Encoding.UTF8 makes the writer put a byte order mark before the
                        ' declaration. The writer stays in SExpFile until NextLoop closes it.
                        SExpFile = New StreamWriter(files, False, System.Text.Encoding.UTF8)  'open
                        ' IsExpFileOpen lets generr close the file when an error jumps there
                        ' straight from this point.
                        IsExpFileOpen = True
                        fileadded = True
                        ' HeaderStr is emptied after use, so the header cannot be written a second time
                        ' within this bank.
                        MsgText = HeaderStr & MsgText
                        HeaderStr = ""
                    End If
                    ' WriteLine ends every row element with a line break, and the header held in
                    ' HeaderStr rides along with the first row.
                    SExpFile.WriteLine(MsgText)
                    On Error Resume Next
NextRow1:
                    ' Rejected rows also reach NextRow1, so the progress advances for every row
                    ' read in this pass.
                    I = I + 1
                    .NextRec()
                    CRRStep = CRRStep + 1
                    ' When Notify returns False the export stops at Finished, where the current
                    ' file is closed without its closing tags and this bank's settings are not
                    ' saved.
                    If Not mCallback.Notify(123, enuSAFNotifies.safProgressStep, UIStrings.SStr(UIStrings.safStrings.msg_Export) & VB6Helper.VB6Helper.Vb6Format((PercentF * (CRRStep - 1)), "###") & " %", Nothing) Then
                        GoTo Finished
                    End If
                End While
                ' Closing tags are written only to a file that was opened; a bank with no accepted
                ' rows has neither file nor tags.
                If fileadded Then
                    SExpFile.WriteLine("</massmakse_read>")
                    SExpFile.WriteLine("</massmakse>")
                End If
            End With
NextLoop:
            ' SExpFile can still hold an earlier bank's writer when this bank opened none; closing
            ' an already closed StreamWriter has no effect.
            If SExpFile IsNot Nothing Then
                SExpFile.Close()
            End If
            ' Settings are saved only for a bank whose texts were loaded and confirmed in the
            ' dialog, so a bank skipped by NextLoop keeps its own.
            If IsOK Then
                Select Case BankNo
                    Case 1
                        SAFSettings.SettingsValue("M5ExportHExplanation", Nothing) = ExpStr
                        SAFSettings.SettingsValue("M5ExportHStateRefNo", Nothing) = StateRefStr
                    Case 2
                        SAFSettings.SettingsValue("M5ExportYExplanation", Nothing) = ExpStr
                        SAFSettings.SettingsValue("M5ExportYStateRefNo", Nothing) = StateRefStr
                    Case 3
                        SAFSettings.SettingsValue("M5ExportNExplanation", Nothing) = ExpStr
                        SAFSettings.SettingsValue("M5ExportNStateRefNo", Nothing) = StateRefStr
                    Case 4
                        SAFSettings.SettingsValue("M5ExportSExplanation", Nothing) = ExpStr
                        SAFSettings.SettingsValue("M5ExportSStateRefNo", Nothing) = StateRefStr
                    Case 5
                        SAFSettings.SettingsValue("M5ExportOExplanation", Nothing) = ExpStr
                        SAFSettings.SettingsValue("M5ExportOStateRefNo", Nothing) = StateRefStr
                End Select
            End If
        Next BankNo
        ' The success message appears only when no row was rejected, even if some banks were
        ' skipped by answering No to the overwrite question.
        If Trim(ErrStr) = "" Then
            mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ExportOK), SAFMsgBoxStyle.safInformation + SAFMsgBoxStyle.safOKOnly, "", "", 0)
        End If

' Cancelled or failed steps jump here, and the normal end falls through to here as well. Execution
' then continues into generr, where clearing MsgHead just above keeps the error branch from logging.
Finished:
        On Error Resume Next
        ' Closing here, and again at generr, has no effect on a writer that is already closed.
        If SExpFile IsNot Nothing Then
            SExpFile.Close()
        End If
        IsExpFileOpen = False
        ' Rejected rows are appended to FileName plus ".err", using the full name as given, so
        ' "C:\out\pay.xml" logs to "C:\out\pay.xml.err" and entries from earlier runs stay in the
        ' file.
        If Trim(ErrStr) <> "" Then
            SExpFile = New StreamWriter(FileName & ".err", True)  'open
            SExpFile.WriteLine("****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & ErrStr)
            SExpFile.Close()

            ' The .err file is written either way, but the progress notices and the message form
            ' come only with a callback.
            If mCallback IsNot Nothing Then
                mCallback.Notify(124, enuSAFNotifies.safMessage, " ", Nothing)
                mCallback.Notify(124, enuSAFNotifies.safProgressShow, "", Nothing)

                ' The form is shown modally and disposed as soon as it closes.
                Dim Frm As New frmImpMessagesBase
                Frm.Messages = ErrStr
                Frm.ShowDialog()
                Frm.Dispose()
                Frm = Nothing

            End If

        End If
        MsgHead = ""
generr:
        ' GoTo -1 ends the handling of an error that jumped here, so that Resume Next also
        ' skips a failure below, such as an error log that cannot be written.
        On Error GoTo -1
        On Error Resume Next
        ' A file left open by an error that jumped straight here, past Finished, is closed now; in
        ' that case the ErrStr rows gathered so far are neither logged nor shown.
        If IsExpFileOpen Then
            If SExpFile IsNot Nothing Then
                SExpFile.Close()
            End If
            IsExpFileOpen = False
        End If

        ' Releases this run's query objects; the next call builds them anew from its own
        ' selection.
        ExportRS = Nothing
        MainRS = Nothing
        SwedbankRS = Nothing
        SEBRS = Nothing
        MuuRS = Nothing
        LuminorRS = Nothing
        LHVRS = Nothing
        ' The error entry goes to the same FileName.err file that collects rejected rows, under
        ' its own timestamped heading.
        If MsgHead <> "" Then
            SExpFile = New StreamWriter(FileName & ".err", True)  'open
            SExpFile.WriteLine("****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & MsgHead & vbCrLf & Err.Description)
            SExpFile.Close()
            If mCallback IsNot Nothing Then
                mCallback.Notify(124, enuSAFNotifies.safMessage, " ", Nothing)
                mCallback.MsgBox(124, MsgHead & vbCrLf & Err.Description, SAFMsgBoxStyle.safError + SAFMsgBoxStyle.safOKOnly, "", "", 0)
            End If

        End If
        ' Leaves Err clear for the caller, including errors that Resume Next skipped during the
        ' bank passes.
        Err.Clear()

    End Function

    ''' <summary>
    ''' Returns True without reading either argument or showing any options.
    ''' </summary>
    Private Function ISAFImportExportNET_SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions
        ISAFImportExportNET_SetOptions = True
    End Function
    ''' <summary>
    ''' Import is not supported: Nothing is returned without the file being read, and ImportFileMask
    ''' below is empty to match.
    ''' </summary>
    Public Function ImportData(ByVal SAFConnect As SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData
        Return Nothing
    End Function

    Public ReadOnly Property ImportFileMask() As String Implements SAFPluginNET.ISAFImportExportNET.ImportFileMask
        Get
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' Auto-implemented; nothing in this class reads or sets IsNETPlugin or Mode.
    ''' </summary>
    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin
    Public Property Mode As String Implements ISAFImportExportNET.Mode
End Class
