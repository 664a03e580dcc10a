' Stand-in for the host program, doing its part and no more: loads the plug-in, creates an
' exporter and runs one export on the stand-in database.
'   SAFHostExample <database> <exporter> <output file> [selection ...] [--language=safLitEnglish]
' The selection is several IDs, one ID, a filter, or nothing for all.
Imports Mellaria.SAF.SAFM3M4M5XMLExpNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Module Program

    ''' <summary>
    ''' Passed to SAFSqliteConnect as the user ID, so the exporter's user options come from
    ''' SAFOPTIONS rows whose IDUSER is 1.
    ''' </summary>
    Private Const ExampleUser As Integer = 1

    Function Main(args As String()) As Integer
        ' The language stays safLitVernac, which has the same value as SAFLanguage_Estonian,
        ' unless a --language argument sets it.
        Dim language As SAFLanguageEnum = SAFLanguageEnum.safLitVernac
        Dim words As New List(Of String)
        For Each arg As String In args
            ' "--language=" is 11 characters, so Substring(11) leaves only the enum name. Parse
            ' ignores case, so "--language=saflitenglish" works, but an unknown name throws. The
            ' flag may come anywhere among the other arguments.
            If arg.StartsWith("--language=") Then
                language = [Enum].Parse(GetType(SAFLanguageEnum), arg.Substring(11), True)
            Else
                words.Add(arg)
            End If
        Next
        ' The database, the exporter and the output file are required. A usage error returns 2,
        ' which keeps it apart from the 1 returned for an unknown exporter.
        If words.Count < 3 Then
            Console.Error.WriteLine("usage: SAFHostExample <database> <exporter> <output file> [selection ...] [--language=safLitEnglish]")
            Return 2
        End If

        Dim connect As ISAFConnect = New SAFSqliteConnect(words(0), ExampleUser)
        Dim plugin As ISAFPluginNET = New DefaultPlugin()
        Dim safType As String = Nothing
        ' Every class is listed. The SAF type is taken from the class whose full name ends in "."
        ' plus the exporter name, so "M3Export" matches a name ending in ".M3Export". If no class
        ' matches, safType stays Nothing.
        For Each info As IPluginTypeInfoNET In plugin.PluginTypes()
            Console.WriteLine("{0} ({1}): {2}", info.ClassName, String.Join(", ", info.SupportedSAFTypes), info.Description(language))
            If info.ClassName.EndsWith("." & words(1), StringComparison.OrdinalIgnoreCase) Then safType = info.SupportedSAFTypes.First()
        Next

        Dim exporter As ISAFImportExportNET = plugin.CreatePlugin(words(1), language)
        If exporter Is Nothing Then
            Console.Error.WriteLine("No exporter " & words(1))
            Return 1
        End If
        Console.WriteLine("File mask: " & SAFServFunctions.ParamsValue(exporter.Properties, "FileMask"))
        exporter.Callback = New ConsoleCallback()

        ' With no selection words, the selection stays Nothing, meaning all. Two or more words
        ' become an Integer array, for example "5 7" gives {5, 7}, and any word that is not a
        ' number throws. A single word becomes one Integer if it is numeric, or otherwise stays a
        ' filter text.
        Dim selection As Object = Nothing
        Dim rest As List(Of String) = words.Skip(3).ToList()
        If rest.Count > 1 Then
            selection = rest.Select(Function(id) CInt(id)).ToArray()
        ElseIf rest.Count = 1 Then
            selection = If(IsNumeric(rest(0)), CObj(CInt(rest(0))), rest(0))
        End If

        Dim safObject As ISAFObject = connect.Parent.InitObject(safType, "", "", "", SAFRecordSetType.saSnapShot)
        ' ExportData runs only when SetOptions returns True. Its result is ignored, and Main
        ' returns 0 either way.
        If exporter.SetOptions(safObject, selection) Then exporter.ExportData(safObject, selection, words(2))
        Return 0
    End Function

    ''' <summary>The host's user interface on the console.</summary>
    Private Class ConsoleCallback
        Implements ISAFCallback

        Public Function MsgBox(ID As Integer, Text As String, Style As SAFMsgBoxStyle, Title As String, HelpFile As String, HelpContext As Integer) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
            Console.WriteLine(Text)
            ' Only the low three bits hold the button set, so the icon bits drop out. For example,
            ' YesNo (4) Or Question (32) is 36, and 36 And 7 gives 4.
            Dim buttons As Integer = Style And 7
            If buttons <> SAFMsgBoxStyle.safYesNo AndAlso buttons <> SAFMsgBoxStyle.safOKCancel Then Return SAFMsgBoxResult.safOK
            Console.Write("[y/n] ")
            ' End of input reads as Nothing, which becomes "" and so counts as no. Any answer
            ' starting with y or Y counts as yes.
            Dim yes As Boolean = If(Console.ReadLine(), "").Trim().StartsWith("y", StringComparison.OrdinalIgnoreCase)
            If buttons = SAFMsgBoxStyle.safYesNo Then Return If(yes, SAFMsgBoxResult.safYes, SAFMsgBoxResult.safNo)
            Return If(yes, SAFMsgBoxResult.safOK, SAFMsgBoxResult.safCancel)
        End Function

        Public Function Notify(ID As Integer, Kind As enuSAFNotifies, Text As String, Value As Object) As Boolean Implements ISAFCallback.Notify
            ' Kind and Value are ignored. Returning True means the plug-in is never asked to stop.
            If Trim(Text) <> "" Then Console.WriteLine(Text)
            Return True
        End Function

        ''' <summary>Shows each parameter and reads a new value; an empty line keeps it, and the
        ''' end of the input is Cancel.</summary>
        Public Function InputBox(ID As Integer, Params As ISAFParams, Style As SAFMsgBoxStyle, Title As String) As Boolean Implements ISAFCallback.InputBox
            Console.WriteLine(Title)
            For Each name As String In Params.Names
                Console.Write("{0} [{1}]: ", name, Params.Value(name))
                Dim line As String = Console.ReadLine()
                ' Values edited before the input ended stay changed even though the call returns
                ' False.
                If line Is Nothing Then Return False
                If line <> "" Then Params.Value(name) = line
            Next
            Return True
        End Function

    End Class

End Module
