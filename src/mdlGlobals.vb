' Provides string helpers for output: fixed-width padding and truncation, escaping of XML special
' characters, and single-line XML elements.
Option Compare Text

Module mdlGlobals

	''' <summary>
	''' Nothing or DBNull becomes empty; otherwise the trimmed value is cut to FLength or
	''' right-padded with the first character of FillCharacter. For example, "ab" with length 5
	''' gives "ab" followed by three spaces.
	''' </summary>
	Public Function FieldToFile(ByVal FValue As Object, ByVal FLength As Integer, Optional ByVal FillCharacter As String = " ") As String
		If IsNothing(FValue) OrElse IsDBNull(FValue) Then
			FValue = ""
		Else
			FValue = Trim(CStr(FValue))
		End If
		If Len((CStr(FValue))) > FLength Then
			FieldToFile = Microsoft.VisualBasic.Left(CStr(FValue), FLength)
		Else
			FieldToFile = CStr(FValue) & New String(CChar(FillCharacter), (FLength - Len(FValue)))
		End If

	End Function

	Public Function Check(ByVal val) As String
		Dim lVal As String
		lVal = val
		' "&" is replaced first so the entities added below are not escaped twice; "a<b" becomes
		' "a&lt;b", not "a&amp;lt;b".
		lVal = Replace(lVal, "&", "&amp;")
		lVal = Replace(lVal, "<", "&lt;")
		lVal = Replace(lVal, ">", "&gt;")
		lVal = Replace(lVal, """", "&quot;")
		Check = lVal
	End Function

	Public Function WriteTag(ByVal Tag As String, ByVal Value As String, Optional ByVal LSpaces As Integer = 0, Optional ByVal ValueLength As Integer = 0, Optional ByVal FromLeft As Boolean = True) As String

		On Error Resume Next
		' An empty value produces no element at all.
		If Value = "" Then
			WriteTag = ""
			Exit Function
		End If
		Dim lValue As String

		lValue = Value

		' A ValueLength of 0 means no limit. With FromLeft False the end is kept: "123456" at 4
		' gives "3456".
		If ValueLength > 0 Then
			If ValueLength < Len(lValue) Then
				If FromLeft Then
					lValue = Left(lValue, ValueLength)
				Else
					lValue = Right(lValue, ValueLength)
				End If
			End If
		End If
		WriteTag = Space(LSpaces) & "<" & Tag & ">" & lValue & "</" & Tag & ">" & vbCrLf
	End Function
End Module
