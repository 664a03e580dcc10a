Imports Mellaria.SAF.SAFCompNET
Imports Mellaria.SAF.SAFM3M4M5XMLExpNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The host's part in the tests: a database made from the schema and the test's data, a
''' callback that records messages and gives scripted answers, and a timer that reads and closes
''' the messages dialog.</summary>
Public Class TestHost
    Implements ISAFCallback, IDisposable

    ''' <summary>
    ''' A new random folder is made under the temp path for each host and holds the database and all
    ''' output; Dispose deletes it with its contents.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly Connect As SAFSqliteConnect
    ''' <summary>
    ''' Holds the text of every MsgBox call and is kept across exports by the same host.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Answers As New Queue(Of SAFMsgBoxResult)
    Public ReadOnly Inputs As New Queue(Of Dictionary(Of String, String))
    Public ReadOnly Offered As New List(Of String)
    ''' <summary>
    ''' Returned from every Notify call; False makes the exporter stop.
    ''' </summary>
    Public NotifyAnswer As Boolean = True
    Public DialogText As String = ""

    Public Sub New(Data As String)
        Directory.CreateDirectory(Folder)
        Connect = New SAFSqliteConnect(Path.Combine(Folder, "test.db"), 1)
        ' The schema from the test output folder must run before the data, which inserts into its
        ' tables.
        Connect.ExecuteSQL(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")), SQLExecuteEnum.saOther)
        Connect.ExecuteSQL(Data, SQLExecuteEnum.saOther)
    End Sub

    Public Function OutFile(Name As String) As String
        Return Path.Combine(Folder, Name)
    End Function

    ''' <summary>Creates the exporter through DefaultPlugin, in English, and runs it on the
    ''' SAF type it supports.</summary>
    Public Sub Export(Name As String, Selection As Object, FileName As String)
        Dim plugin As ISAFPluginNET = New DefaultPlugin()
        Dim exporter As ISAFImportExportNET = plugin.CreatePlugin(Name, SAFLanguageEnum.safLitEnglish)
        exporter.Callback = Me
        ' M5Export runs on a WPReport object and any other name on VDBank, the types the plugin
        ' declares.
        Dim safObject As ISAFObject = Connect.Parent.InitObject(If(Name = "M5Export", "WPReport", "VDBank"), "", "", "", SAFRecordSetType.saSnapShot)
        ' This timer ticks every 100 ms on the UI thread while ExportData runs. Each tick appends
        ' the text of every open messages dialog to DialogText and closes the dialog, so the
        ' export continues without a user.
        Using closer As New Timer With {.Interval = 100}
            AddHandler closer.Tick, Sub()
                                        For Each form As frmImpMessagesBase In Application.OpenForms.OfType(Of frmImpMessagesBase)().ToList()
                                            DialogText &= form.Messages
                                            form.Close()
                                        Next
                                    End Sub
            closer.Start()
            exporter.ExportData(safObject, Selection, FileName)
        End Using
    End Sub

    ''' <summary>Column V of the first row.</summary>
    Public Function Value(SQL As String) As Object
        ' Reads field V of a snapshot, so queries must alias their result as V.
        Return Connect.Parent.InitObject(SQL, "", "", "", SAFRecordSetType.saSnapShot).Field("V")
    End Function

    Public Function MsgBox(ID As Integer, Text As String, Style As SAFMsgBoxStyle, Title As String, HelpFile As String, HelpContext As Integer) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
        Messages.Add(Text)
        ' Queued answers are used in order, and once the queue is empty every message box gets OK.
        Return If(Answers.Count > 0, Answers.Dequeue(), SAFMsgBoxResult.safOK)
    End Function

    Public Function Notify(ID As Integer, Kind As enuSAFNotifies, Text As String, Value As Object) As Boolean Implements ISAFCallback.Notify
        Return NotifyAnswer
    End Function

    Public Function InputBox(ID As Integer, Params As ISAFParams, Style As SAFMsgBoxStyle, Title As String) As Boolean Implements ISAFCallback.InputBox
        ' Records the title and the offered values before anything is changed, so tests can check
        ' the defaults the exporter suggests.
        Offered.Add(Title & ": " & String.Join("; ", Params.Names.Select(Function(n) n & "=" & CStr(Params.Value(n)))))
        ' With no entry queued, the dialog is reported as not accepted.
        If Inputs.Count = 0 Then Return False
        ' Only the keys in the entry are set, and the rest keep their offered values.
        For Each entry In Inputs.Dequeue()
            Params.Value(entry.Key) = entry.Value
        Next
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

End Class
