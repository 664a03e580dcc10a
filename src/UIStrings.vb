' Holds the program's user-interface text in English, Estonian and Russian, keyed by the
' safStrings ids, and returns it in the current language with arguments filled in. LoadSAFStrings
' must run before any SStr call, because the shared strArray is only allocated there.
' LoadSAFStrings fills strArray through Map_Str. SStr then reads the column for gSAFLanguage,
' falls back to English, and substitutes "%s" placeholders in order.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Microsoft.VisualBasic
Module UIStrings
	
	''' <summary>
	''' Each value is a row index into strArray. SStr only returns text for ids strictly between
	''' str_First and str_Last. Ids 4, 5, 13 and 31 get no Map_Str call, so their rows stay unset
	''' and SStr yields no text for them.
	''' </summary>
	Public Enum safStrings
		str_First = 0
		strFileMask = 1 ' Masks for export dialog
		strFileMaskF = 2
		strFileMaskM = 3
		
		str_ImpMessages = 4 ' 4 - 10 messages for Import Summary
		str_ImportOK = 5
		str_ExportOK = 6
		str_Swed = 7
		str_LHV = 8
		str_Krediidi = 9
		str_Luminor = 10
		str_SEB = 11
		str_Other = 12
		str_NotImported = 13 'Left from some old version
		
		msg_RegNo = 14 ' Validation messages.
		msg_Name = 15
		msg_DocNo = 16
		msg_Date = 17
		msg_RefNoExpl = 18
		msg_PartnerName = 19
		msg_SReferenceNo = 20
		msg_AmountLen = 21
		msg_AmountNeg = 22
		msg_OverwriteFile = 23
		msg_DontExist = 24
		msg_Export = 25
		msg_Explanation = 26
		msg_PartnerBankName = 27
		msg_PartnerRegNo = 28
		msg_Country = 29
		
		msg_OutGousOnly = 30
		
		str_ErrDataError = 31
		str_ErrExportCodesNotFound = 32
		str_ErrInvalidTableFormat = 33
		str_ErrInsertRecord = 34
		str_ErrManyInvoices = 35
		str_ErrNoInvoice = 36
		str_ErrNotLocalVoucher = 37
		str_ErrAmountIsEmpty = 38
		str_ErrVoucherDate = 39
		str_ErrRefNoEmpty = 40
		str_ErrNoCorrectRows = 41
		str_ErrBankDocExists = 42
		str_ErrOwnerBAccMissing = 43
		str_ErrPartnerBAccMissing = 44
		str_ErrCurrencyMissing = 45
		str_ErrPBalanceMissing = 46
		str_ErrPartnerSWIFTMissing = 47
		str_NotFilled = 48
		str_ErrOpenFile = 49
		
		str_Last = 50
	End Enum
	
	''' <summary>
	''' Selects the strArray column SStr reads. A value outside the English..Russian range makes
	''' SStr use the English text.
	''' </summary>
	Public gSAFLanguage As SAFLanguageEnum
	''' <summary>
	''' The first index is a safStrings id and the second is a SAFLanguageEnum value. The array
	''' stays unallocated until LoadSAFStrings runs.
	''' </summary>
	Private strArray(,) As String
	
	Public Sub LoadSAFStrings()
		
		' Sizes rows 0..str_Last and columns up to SAFLanguage_Russian. There is no Preserve, so
		' calling LoadSAFStrings again rebuilds the whole table from scratch.
		ReDim strArray(safStrings.str_Last, SAFLanguageEnum.SAFLanguage_Russian)
		
		' A Russian text is never passed here, so Map_Str copies the English text into the Russian
		' column. This mask has two "%s", and SStr fills them from separate arguments. With ("_F",
		' "_F") the result is "E-Riigikassa file (*_F.xml)|*_F.xml". With only "_F", the second
		' slot is dropped and the result ends "|*.xml".
		Map_Str(safStrings.strFileMask, "E-Riigikassa file (*%s.xml)|*%s.xml", "E-Riigikassa andmevahetusfail (*%s.xml)|*%s.xml")
		Map_Str(safStrings.strFileMaskF, "E-Riigikassa file (*%s.xml)|*%s.xml", "E-Riigikassa andmevahetusfail (*%s.xml)|*%s.xml")
		Map_Str(safStrings.strFileMaskM, "E-Riigikassa file (*%s.xml)|*%s.xml", "E-Riigikassa andmevahetusfail (*%s.xml)|*%s.xml") 'Don't use message: "Form M-3"
		Map_Str(safStrings.str_Swed, "Data for Swedbank export file", "Andmed Swedbank eksportfaili jaoks")
		Map_Str(safStrings.str_Other, "Data for export file", "Andmed eksportfaili jaoks")
		Map_Str(safStrings.str_SEB, "Data for SEB bank export file", "Andmed SEB panga eksportfaili jaoks")
		Map_Str(safStrings.str_Krediidi, "Data for Krediidi bank export file", "Andmed Krediidipanga eksportfaili jaoks")
		Map_Str(safStrings.str_LHV, "Data for LHV bank export file", "Andmed LHV panga eksportfaili jaoks")
		Map_Str(safStrings.str_Luminor, "Data for Luminor bank export file", "Andmed Luminor panga eksportfaili jaoks")
		
		Map_Str(safStrings.str_ExportOK, "Data exported successfully", "Andmete eksport õnnestus")
		
		Map_Str(safStrings.str_ErrExportCodesNotFound, "Export codes for %s not found", "Puuduvad %s koodid")
		Map_Str(safStrings.str_ErrInvalidTableFormat, "Import table in wrong format", "Imporditavad andmed on vale struktuuriga")
		Map_Str(safStrings.str_ErrInsertRecord, "Error on inserting record!", "Viga kirje lisamisel!")
		Map_Str(safStrings.str_ErrNoCorrectRows, "Import file does not contain correct records!", "Imporditav fail ei sisalda õigeid kirjeid!")
		
		Map_Str(safStrings.str_ErrRefNoEmpty, "Reference number is empty!", "Viitenumber on tühi!")
		Map_Str(safStrings.str_ErrVoucherDate, "Voucher date in closed period!", "Makse kuupäev on suletud perioodis!")
		Map_Str(safStrings.str_ErrAmountIsEmpty, "Amount is empty!", "Summa on täitmata!")
		Map_Str(safStrings.str_ErrNotLocalVoucher, "Record is not local voucher!", "Kirje ei ole kodumaine makse!")
		' This text has no "%s", so any arguments passed to SStr are appended after the trailing
		' ": ". For example, "12.50; 123" gives "...(amount; reference no): 12.50; 123".
		Map_Str(safStrings.str_ErrNoInvoice, "Invoice does not exists in SAF (amount; reference no): ", "SAFis ei leidu vastavat arvet (summa; viitenumber) : ")
		Map_Str(safStrings.str_ErrManyInvoices, "There are more than one invoice in SAF (amount; reference no): ", "SAFis ei leidub mitu vastavat arvet (summa; viitenumber) : ")
		Map_Str(safStrings.str_ErrBankDocExists, "There are already bank document in SAF (amount; reference no): ", "SAFis leidub juba vastav tasumine (summa; viitenumber) : ")
		
		Map_Str(safStrings.str_ErrOwnerBAccMissing, "Owner bank account is missing!", "Omafirma pangakonto puudub!")
		Map_Str(safStrings.str_ErrPartnerBAccMissing, "Partner bank account is missing!", "Partneri pangakonto puudub!")
		Map_Str(safStrings.str_ErrCurrencyMissing, "Document currency is missing!", "Dokumendi valuuta puudub!")
		Map_Str(safStrings.str_ErrPBalanceMissing, "Payment balance code is missing!", "EP maksebilansi kood puudub!")
		Map_Str(safStrings.str_ErrPartnerSWIFTMissing, "Partner's SWIFT code is missing!", "Partneri SWIFT kood puudub!")
		Map_Str(safStrings.str_ErrOpenFile, "Error on opening import file!", "Viga importfaili avamisel!")
		
		Map_Str(safStrings.msg_RegNo, "Register code is missing.", "Asutuse registrikood puudub.")
		Map_Str(safStrings.msg_Name, "Firm name is missing.", "Maksja asutuse nimi puudub.")
		Map_Str(safStrings.msg_DocNo, "Document number is missing.", "Maksedokumendi number puudub.")
		Map_Str(safStrings.msg_Date, "Document date is missing.", "Makse tähtaeg puudub.")
		Map_Str(safStrings.msg_RefNoExpl, "Reference number and Explanation are empty. At least one of them must be.", "Selgitus ja viitenumber puuduvad. Vähemalt üks neist peab olema täidetud.")
		Map_Str(safStrings.msg_PartnerName, "Partner name is missing.", "Makse saaja asutuse nimi puudub.")
		Map_Str(safStrings.msg_PartnerRegNo, "Partner register number is missing.", "Makse saaja registrinumber puudub.")
		Map_Str(safStrings.msg_SReferenceNo, "Warning! State reference number is missing.", "Hoiatus! Riigikassa viitenumber puudub. Riigikassa viitenumber on kohustuslik mitte sihtasutuste jaoks.")
		Map_Str(safStrings.msg_AmountLen, "Amount is bigger than 15 symbols.", "Summa pikkus on suurem kui 15 sümbolit.")
		Map_Str(safStrings.msg_AmountNeg, "Amount is negative or null.", "Summa on negatiivne või null.")
		Map_Str(safStrings.msg_OverwriteFile, "File %s already exists. Overwrite?", "Fail %s on juba olemas, kas kirjutada üle?")
		Map_Str(safStrings.msg_DontExist, "Report has no data. Maybe all persons bank accounts are empty.", "Andmed puuduvad. Võib olla ükski arveldusarve ei ole täidetud.")
		Map_Str(safStrings.msg_Export, "Exporting data... ", "Andmete eksport...")
		Map_Str(safStrings.msg_Explanation, "Explanation is missing.", "Selgitus puudub.")
		Map_Str(safStrings.msg_PartnerBankName, "Partner bank name is missing.", "Saaja panga nimi puudub.")
		Map_Str(safStrings.msg_Country, "Country code is missing.", "Saaja riigi kood puudub.")
		Map_Str(safStrings.str_NotFilled, "DocNo and Dealdate must be filled.", "Väljad Dok nr ja Väärtuspäev peavad kõik olema täidetud.")
		Map_Str(safStrings.msg_OutGousOnly, "Only outgo documents can be exported", "Saab eksportida ainult väljamineku dokumente")
		
	End Sub
	
	Public Function SStr(sID As UIStrings.safStrings, ParamArray Params() As Object) As String
		Dim ind As Integer
		Dim iUbound As Integer
		Dim sTmp As String
		
		sTmp = ""

		' Rejects str_First, str_Last and any out-of-range id, which keeps the strArray index
		' inside the bounds set by the ReDim.
		If sID > 0 And sID < UIStrings.safStrings.str_Last Then
			If gSAFLanguage >= SAFLanguageEnum.SAFLanguage_English And gSAFLanguage <= SAFLanguageEnum.SAFLanguage_Russian Then
				sTmp = strArray(sID, gSAFLanguage)
			End If
			' Covers both an out-of-range language and a language column left empty.
			If Len(sTmp) = 0 Then sTmp = strArray(sID, SAFLanguageEnum.SAFLanguage_English)
			
			' With no arguments, UBound(Params) is -1, so the text is returned as stored, with any
			' "%s" left literal.
			If UBound(Params) >= 0 Then
				Dim ws() As String
				' Splitting on "%s" gives one more piece than there are placeholders. For example,
				' "Puuduvad %s koodid" splits into "Puuduvad " and " koodid".
				ws = Split(sTmp, "%s")
				sTmp = ""
				iUbound = UBound(Params)
				' The loop runs to the longer of the pieces and the arguments. Extra arguments are
				' appended after the last piece, and placeholders without an argument simply
				' disappear. For example, ("Puuduvad ", " koodid") with one argument "X" gives
				' "Puuduvad X koodid".
				If UBound(ws) > iUbound Then
					iUbound = UBound(ws)
				End If
				
				For ind = 0 To iUbound
					If ind <= UBound(ws) Then sTmp = sTmp & ws(ind)
					If ind <= UBound(Params) Then sTmp = sTmp & CStr(Params(ind))
				Next ind
			End If
		Else
			sTmp = ""
		End If
		
		SStr = sTmp
	End Function
	
	''' <summary>
	''' A row is stored for every language at load time. An empty Estonian or Russian text is
	''' replaced with the English one, so SStr's own fallback only matters for rows Map_Str never
	''' wrote. The ByRef parameters are only read.
	''' </summary>
	Private Sub Map_Str(ByRef sID As UIStrings.safStrings, ByRef s_Eng As String, ByRef s_Est As String, Optional ByRef s_Rus As String = "")
		strArray(sID, SAFLanguageEnum.SAFLanguage_English) = s_Eng
		strArray(sID, SAFLanguageEnum.SAFLanguage_Estonian) = If(Len(s_Est) > 0, s_Est, s_Eng)
		strArray(sID, SAFLanguageEnum.SAFLanguage_Russian) = If(Len(s_Rus) > 0, s_Rus, s_Eng)
	End Sub
	
End Module
