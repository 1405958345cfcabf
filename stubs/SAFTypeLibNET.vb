' Stand-in for the host's type library Mellaria.SAF.SAFTypeLibNET: the interfaces and enumerations
' that the importers call. Where the importers use several names for one value, they share it.
Namespace Mellaria.SAF.SAFTypeLibNET

    Public Enum SAFLanguageEnum
        SAFUnknownLanguage = -1
        safSAFLanguage_English = 0
        SAFEnglish = 0
        safSAFLanguage_Estonian = 1
        SAFEstonian = 1
        safSAFLanguage_Russian = 2
        SAFRussian = 2
        safDefault = 10
        safLanguageDefault = 10
        AS_LANG_NATIONAL = 10
        safLanguageUser = 11
        AS_LANG_USER = 11
        safLicense = 12
        eSAFLanguage5 = 5
        eSAFLanguage8 = 8
    End Enum

    Public Enum SAFRecordSetType
        safSnapshot = 1
        eSAFShortRecordset = 1
        astDataReportSource = 1
        safForwardOnly = 2
        eSAFEditRecordSet = 2
        SAFUpdatableRecordset = 2
        AS_REC_FORWARD_INSERT = 2
        astConfig = 3
    End Enum

    Public Enum SAFMsgBoxStyle
        safOKOnly = 0
        saOKCancel = 1
        safYesNo = 4
        eSAFMsgBoxYesNo = 4
        safExclamation = 48
        saExclamation = 48
        safDefaultButton2 = 256
    End Enum

    Public Enum SAFMsgBoxResult
        safOK = 1
        safYES = 6
        safNo = 7
    End Enum

    Public Enum enuSAFNotifies
        safGAUGETERMINATED = 0
        safGAUGESETMAXVALUE = 1
        notifyMax = 1
        safGAUGEINCREMENTVALUE = 2
        notifyValue = 2
        safGAUGEADDMESSAGE = 3
        notifyText = 3
    End Enum

    <Flags>
    Public Enum SAFServerAttributeEnum
        safLongServerRef = 1
        GetOtherUsers = 2
        saAllowNonProtectedAccess = 4
        saAllowProtectedAccess = 8
        saAllowPrinting = 16
        AS_ATTR_REQUIRED = 32
        AS_ATTR_AUTOUPDATE = 64
        AS_ATTR_VISIBLE = 128
        AS_ATTR_DONOTADD = 256
    End Enum

    <Flags>
    Public Enum ISAFObjectAttributeEnum
        eSAFObjectInvalidReason = 1
        saDefaultMsg = 1
        AS_ATTR_ERRORSTR = 1
        eSAFObjectColumnNames = 2
    End Enum

    Public Enum SQLExecuteEnum
        eSAFSQLExecute = 1
        eSAFSQLExecYes = 1
    End Enum

    Public Enum LogActionEnum
        saAdd = 1
        eSAFLogAdd = 1
        eSAFAuditAdd = 8
    End Enum

    Public Enum SAFDataType
        eSAFString = 1
        eSAFText
        eSAFMemo
        eSAFInteger
        eSAFLong
        eSAFShort
        eSAFBlob
        eSAFBoolean
        eSAFCurrency
        eSAFDouble
        eSAFFloat
        eSAFCurrencyDiff
        eSAFCurrencyMC
        eSAFUnit
        eSAFDate
        eSAFDateTime
        eSAFTime
    End Enum

    ''' <summary>The older importers' names for the same values.</summary>
    Public Module SAFConstants
        Public Const AS_NOTIFY_INIT_BAR As enuSAFNotifies = enuSAFNotifies.safGAUGESETMAXVALUE
        Public Const AS_NOTIFY_UPDATE_BAR As enuSAFNotifies = enuSAFNotifies.safGAUGEINCREMENTVALUE
        Public Const AS_NOTIFY_STATUS_TEXT As enuSAFNotifies = enuSAFNotifies.safGAUGEADDMESSAGE
        Public Const AS_LOG_CREATE As LogActionEnum = LogActionEnum.saAdd
        Public Const AS_SQL_NOLOG As Integer = 5
    End Module

    Public Interface ISAFCallback
        Function MsgBox(Owner As Integer, Prompt As String, Style As SAFMsgBoxStyle, Title As String, HelpFile As String, Context As Integer) As SAFMsgBoxResult
        Function Notify(Owner As Integer, Notification As enuSAFNotifies, Text As String, Value As Object) As Boolean
        Function InputBox(Owner As Integer, Params As SAFParamsTypeLib.ISAFParams, Style As SAFMsgBoxStyle, Title As String) As Boolean
    End Interface

    Public Interface ISAFServer
        Function InitObject(Source As String, Optional Columns As String = "", Optional Filter As String = "", Optional Order As String = "", Optional RecordSetType As SAFRecordSetType = SAFRecordSetType.safSnapshot) As ISAFObject
        Function Translate(Name As String, FromLanguage As SAFLanguageEnum, ToLanguage As SAFLanguageEnum) As String
        Function newISAFParams() As SAFParamsTypeLib.ISAFParams
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property Parent As ISAFServer
        ReadOnly Property UserID As Integer
        Function GetUserOption(IDUser As Integer, Section As String, Name As String, DefaultValue As Object, ForAllUsers As Boolean) As Object
        Function ExecuteSQL(SQL As String, Mode As SQLExecuteEnum) As Boolean
        Function GetAudit(IDUser As Integer, ObjectType As String, ObjectName As String, ID As Integer, Actions As LogActionEnum) As LogActionEnum
        Sub WriteLog(Action As LogActionEnum, ObjectName As String, ID As Integer, Text As String, Details As String, Flags As Integer)
    End Interface

    Public Interface ISAFField
        ReadOnly Property FType As SAFDataType
        ReadOnly Property LinkObject As String
    End Interface

    Public Interface ISAFFields
        Default ReadOnly Property Item(Name As String) As ISAFField
        Function Exists(Name As String) As Boolean
    End Interface

    Public Interface ISAFObject
        ReadOnly Property EOF As Boolean
        ReadOnly Property BOF As Boolean
        Default Property Field(Name As String) As Object
        ReadOnly Property Fields As ISAFFields
        ReadOnly Property IsValid As Boolean
        ReadOnly Property Attributes(Attribute As ISAFObjectAttributeEnum) As Object
        Sub NextRec()
        Sub AddNew()
        Sub Update()
        Sub Delete()
        Function Execute(Action As String, Params As SAFParamsTypeLib.ISAFParams, Flags As Integer) As Object
    End Interface

End Namespace
