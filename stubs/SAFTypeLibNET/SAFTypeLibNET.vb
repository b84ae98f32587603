' Stand-in for the host program's type library, which can't be had here: only the interfaces and
' enums that the TSD export plug-in uses, with the members it calls.

Namespace SAFPluginNET
    Public Interface ISAFImportExportNET
        WriteOnly Property Callback As Mellaria.SAF.SAFTypeLibNET.ISAFCallback
        Property Properties As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
        Function SetOptions(SAFObject As Mellaria.SAF.SAFTypeLibNET.ISAFObject, Selection As Object) As Boolean
        Function ExportData(SAFObject As Mellaria.SAF.SAFTypeLibNET.ISAFObject, Selection As Object, FileName As String) As Object
        Function ImportData(SAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect, FileName As String) As Object
        ReadOnly Property ImportFileMask As String
        Property IsNETPlugin As Boolean
        Property Mode As String
    End Interface
End Namespace

Namespace Mellaria.SAF.SAFTypeLibNET
    Public Enum enuSAFNotifies
        IN_INITIALIZE
        IN_BEGIN
        IN_FINISH
    End Enum

    <Flags> Public Enum SAFMsgBoxStyle
        ok = 0
        YesNo = 4
        Question = 32
        Exclamation = 48
    End Enum

    Public Enum SAFMsgBoxResult
        Yes = 6
        No = 7
    End Enum

    Public Enum SQLExecuteEnum
        SQL_UPDATE
    End Enum

    Public Enum SAFRecordSetType
        rstSnapshot
        rstStatic
    End Enum

    Public Enum SAFLanguageEnum
        langUser
        langDefault
    End Enum

    Public Enum SAFDataType
        dtLong = 3
        dtCurrency = 6
        dtDate = 7
        dtString = 8
    End Enum

    Public Interface ISAFCallback
        Sub Notify(ID As Integer, Notify As enuSAFNotifies, Text As String, Value As Object)
        Function MsgBox(ID As Integer, Prompt As String, Buttons As SAFMsgBoxStyle, Title As String, HelpFile As String, Context As Integer) As SAFMsgBoxResult
    End Interface

    ''' <summary>The host application, the Parent of a connection.</summary>
    Public Interface ISAFApplication
        Function InitObject(SQL As String, Param1 As String, Param2 As String, Param3 As String, RecordSetType As SAFRecordSetType) As ISAFObject
        Function Translate(Key As String, FromLanguage As SAFLanguageEnum, ToLanguage As SAFLanguageEnum) As String
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property Parent As ISAFApplication
        ReadOnly Property UserID As Integer
        Function GetUserOption(UserID As Integer, Section As String, Name As String, DefaultValue As Object, Flag As Boolean) As Object
        Function GetOption(ID As Integer, Section As String, Name As String, DefaultValue As Object, Flag As Boolean) As Object
        Sub ExecuteSQL(SQL As String, Mode As SQLExecuteEnum)
    End Interface

    ''' <summary>A record set: the rows of a query, walked with EOF and NextRec.</summary>
    Public Interface ISAFObject
        ReadOnly Property SAFConnect As ISAFConnect
        ReadOnly Property EOF As Boolean
        Function Field(Name As String) As Object
        ReadOnly Property Fields As ISAFFields
        Sub NextRec()
        Property Filter As String
    End Interface

    Public Interface ISAFFields
        Inherits IEnumerable
        Default ReadOnly Property Item(Name As String) As ISAFField
    End Interface

    Public Interface ISAFField
        ReadOnly Property Name As String
        ReadOnly Property FType As SAFDataType
    End Interface
End Namespace
