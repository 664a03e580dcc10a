' Stand-in for the host program's library Mellaria.SAF.SAFTypeLibNET: the types that the host
' hands to a plug-in. Values of the message-box enums are those of VB's MsgBoxStyle/MsgBoxResult.
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace SAFTypeLibNET

    ''' <summary>Languages; the safLit names are the same three values.</summary>
    Public Enum SAFLanguageEnum
        SAFLanguage_English = 0
        SAFLanguage_Estonian = 1
        SAFLanguage_Russian = 2
        safLitEnglish = SAFLanguage_English
        safLitVernac = SAFLanguage_Estonian
        safLitRussian = SAFLanguage_Russian
    End Enum

    Public Enum SAFMsgBoxStyle
        vbOKOnly = MsgBoxStyle.OkOnly
        safOKOnly = MsgBoxStyle.OkOnly
        safApplModal = MsgBoxStyle.ApplicationModal
        safOKCancel = MsgBoxStyle.OkCancel
        vbYesNo = MsgBoxStyle.YesNo
        safYesNo = MsgBoxStyle.YesNo
        safError = MsgBoxStyle.Critical
        vbQuestion = MsgBoxStyle.Question
        safQuestion = MsgBoxStyle.Question
        vbExclamation = MsgBoxStyle.Exclamation
        vbInformation = MsgBoxStyle.Information
        safInformation = MsgBoxStyle.Information
    End Enum

    Public Enum SAFMsgBoxResult
        safOK = MsgBoxResult.Ok
        safCancel = MsgBoxResult.Cancel
        safYes = MsgBoxResult.Yes
        vbNo = MsgBoxResult.No
        safNo = MsgBoxResult.No
    End Enum

    ''' <summary>What a Notify call asks of the host; each meaning has three names.</summary>
    Public Enum enuSAFNotifies
        snfNone = 0 ' reset progress and message before a dialog
        SAFField = snfNone
        safProgressShow = snfNone
        snfSet = 1 ' set the progress position, with an optional text
        SAFProgress = snfSet
        safProgressStep = snfSet
        snfMaximum = 2 ' set the progress maximum
        SAFProgressRange = snfMaximum
        safProgressMax = snfMaximum
        snfAppend = 3 ' show a message
        SAFMessage = snfAppend
    End Enum

    Public Enum SAFRecordSetType
        saSnapShot
        saForwardOnly
        SAFDynamicRS
        SAFReadOnlyRS
        safUnbound
        safReadOnly
    End Enum

    Public Enum SQLExecuteEnum
        saOther
        SAFAffectsContDocsQuery
    End Enum

    ''' <summary>The host's user interface, handed to a plug-in through its Callback.</summary>
    Public Interface ISAFCallback
        Function MsgBox(ID As Integer, Text As String, Style As SAFMsgBoxStyle, Title As String, HelpFile As String, HelpContext As Integer) As SAFMsgBoxResult
        ''' <summary>Progress and messages; False asks the plug-in to stop.</summary>
        Function Notify(ID As Integer, Kind As enuSAFNotifies, Text As String, Value As Object) As Boolean
        ''' <summary>Lets the user edit the parameters; True for OK.</summary>
        Function InputBox(ID As Integer, Params As ISAFParams, Style As SAFMsgBoxStyle, Title As String) As Boolean
    End Interface

    ''' <summary>The application that owns a connection: it makes the host's objects.</summary>
    Public Interface ISAFApplication
        ''' <summary>A SELECT statement, or a SAF type name with an optional filter.</summary>
        Function InitObject(SAFTypeOrSQL As String, Fields As String, Filter As String, Order As String, RecordSetType As SAFRecordSetType) As ISAFObject
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property UserID As Integer
        ReadOnly Property Parent As ISAFApplication
        Function GetUserOption(UserID As Integer, Section As String, Key As String, DefaultValue As Object, Reserved As Boolean) As Object
        Function GetOption(UserID As Integer, Section As String, Key As String, DefaultValue As Object, Reserved As Boolean) As Object
        Sub ExecuteSQL(SQL As String, Kind As SQLExecuteEnum)
    End Interface

    ''' <summary>A record set of the host's objects.</summary>
    Public Interface ISAFObject
        ReadOnly Property SAFConnect As ISAFConnect
        ReadOnly Property SAFType As String
        ReadOnly Property Filter As String
        ReadOnly Property Count As Integer
        ReadOnly Property EOF As Boolean
        ReadOnly Property Field(Name As String) As Object
        Sub NextRec()
        Sub FirstRec()
    End Interface

End Namespace
