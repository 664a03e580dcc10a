' Stand-in for the host program's library Mellaria.SAF.VB6Helper: helpers kept from VB6.
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace VB6Helper

    Public Class VB6Helper

        Private Shared ReadOnly DateForms As String() = {"yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss",
            "d.M.yyyy", "d.M.yy", "d.M.yyyy HH:mm:ss", "yyyyMMdd"}

        Public Shared Function CreateParams() As ISAFParams
            Return New SAFParams()
        End Function

        ''' <summary>VB6's Format for the codes the plug-ins use: "###" on a number (rounded, zero
        ''' gives ""), and date codes such as "DD.MM.YYYY" or "YYYYMMDD" on a date or on a date
        ''' text, ISO or day first. Nothing, DBNull and "" give "", and text that is no date comes
        ''' back as it is.</summary>
        Public Shared Function Vb6Format(Value As Object, Format As String) As String
            If Value Is Nothing OrElse IsDBNull(Value) OrElse CStr(Value) = "" Then Return ""
            If Format = "###" Then
                Dim number As Double = Math.Round(CDbl(Value), MidpointRounding.AwayFromZero)
                Return If(number = 0, "", number.ToString("0", CultureInfo.InvariantCulture))
            End If
            Dim day As Date
            If TypeOf Value Is Date Then
                day = CDate(Value)
            ElseIf Not Date.TryParseExact(CStr(Value).Trim(), DateForms, CultureInfo.InvariantCulture, DateTimeStyles.None, day) Then
                Return CStr(Value)
            End If
            Return day.ToString(Format.Replace("D", "d").Replace("Y", "y"), CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
