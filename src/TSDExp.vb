' Builds an XML file from one selected WPTSD_15 header row and its related annex tables, saves it
' to the given path and checks it against TSD_schema.xsd from the application folder. ExportData
' drives the whole run: it turns the host's selection into a SQL filter, and in group mode first
' imports tab-separated .tsd files from a folder as extra unlinked annex rows. It then runs one
' query per section and writes the rows through StartDOMElement, AddDOMElement and EndDOMElement,
' which share the class-level XmlDocument and insert indentation text nodes. Column names pass
' through the case-insensitive mXMLFields map to become element names. In persons mode no XML is
' saved; the L1 and L2 rows go instead to a tab-separated .tsd list in the same layout the group
' import reads back.
Option Compare Text
Option Explicit On
Imports System.Xml
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.VB6Helper.VB6Helper

''' <summary>
''' Plugs into the host through its import/export interface. Only the export path does work;
''' ImportData returns Nothing and ImportFileMask is empty.
''' </summary>
Public Class TSDExp
    Implements SAFPluginNET.ISAFImportExportNET

	''' <summary>
	''' Host callback for progress notifications and message boxes. It may be Nothing, and the final
	''' report then goes into the "Error" entry of mProperties instead.
	''' </summary>
	Dim mCallback As ISAFCallback
	''' <summary>
	''' Parameter bag shared with the host. This class writes "FileMask" at construction, "Refresh"
	''' for single-record exports and "Error" when no callback is set.
	''' </summary>
	Dim mProperties As ISAFParams
	''' <summary>
	''' Taken from the exported object at the start of each ExportData call. Every query, insert,
	''' delete, option lookup and translation in the export goes through it.
	''' </summary>
	Dim mSAFConnect As ISAFConnect
	''' <summary>
	''' Together with Err.Description in the cleanup block, decides whether the run is reported as a
	''' success or a failure. Success needs both to be empty.
	''' </summary>
	Dim mErrText As String
    ''' <summary>
    ''' The document being built. The DOM helpers create every node through it, so it must be set
    ''' before any helper runs. The cleanup block sets it to Nothing after each export.
    ''' </summary>
    Dim domOB As XmlDocument
    ''' <summary>
    ''' The cleanup block clears this object's filter and releases it when it holds an object.
    ''' </summary>
    Dim mSAFObj As ISAFObject
    Dim mRowCount As Integer
    ''' <summary>
    ''' Maps query column names to XML element names. It is filled once per instance by
    ''' InitializeXMLFieldCollection, and lookups ignore case.
    ''' </summary>
    Dim mXMLFields As Dictionary(Of String, String)
    ''' <summary>
    ''' Collects schema messages written by ValidationEventHandler. ExportData resets it right
    ''' before each validation pass, so messages from an earlier export never carry over.
    ''' </summary>
    Dim xmlValidationErrors As String

    ''' <summary>
    ''' Receives the host callback. There is no getter, so the object is only read inside this
    ''' class.
    ''' </summary>
    Private WriteOnly Property Callback As ISAFCallback Implements SAFPluginNET.ISAFImportExportNET.Callback
		Set(ByVal valCallback As ISAFCallback)
			mCallback = valCallback
		End Set
	End Property

	Private Property Properties() As ISAFParams Implements SAFPluginNET.ISAFImportExportNET.Properties
		Get
			Properties = mProperties
		End Get
		Set(ByVal Value As ISAFParams)
			mProperties = Value
		End Set
	End Property

    ''' <summary>
    ''' Sets the default file mask and builds the field-name map. New calls it, so each instance
    ''' gets its own parameter bag and dictionary before any export can run.
    ''' </summary>
    Private Sub Class_Initialize()
        mProperties = VB6Helper.VB6Helper.CreateParams()
        SAFServFunctions.ParamsValue(mProperties, "FileMask") = UIStrings.SStr(UIStrings.safStrings.fileFileMask, "", "")
        InitializeXMLFieldCollection()
    End Sub
	Public Sub New()
		MyBase.New()
		Class_Initialize()
	End Sub

	Private Sub Class_Terminate()
		mProperties = Nothing
	End Sub

    ''' <summary>
    ''' Shows no option dialog and accepts any object and selection. It returns True
    ''' unconditionally, so the host always goes on to ExportData.
    ''' </summary>
    Private Function SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean Implements SAFPluginNET.ISAFImportExportNET.SetOptions
        SetOptions = True
    End Function

    ''' <summary>
    ''' Runs a full export and reports the outcome through the callback or the "Error" property. It
    ''' assigns no return value, so it returns Nothing. Control passes through the setup, the
    ''' optional group import, the XML sections, saving and validation, or the persons-list branch.
    ''' Every path, including a raised error, ends at LoadErr/Cont. There the temporary group rows
    ''' are deleted and the result is decided from mErrText and the captured error text. Sections
    ''' are written in a fixed order, and each one reuses the shared element variables.
    ''' </summary>
    Private Function ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ExportData
        Dim sFileFields() As String
        Dim rowNodes, rowLine, mvtLines, isikNode, aIsikList, domElemList, nlRow, domElem As XmlElement
        Dim fileWriter As System.IO.StreamWriter
        ' IDWPTSD_15 holds the exported header's ID. IDWPTSDL3_15 is reused as the parent ID of
        ' the L3 sub-tables, then of the L6 sub-tables, then of the L7 sub-tables.
        Dim IDWPTSD_15, IDWPTSDL3_15, i As Integer
        Dim bSkipExport As Boolean
        ' TSDMode selects the branch: "TSDStandard" is the default, while "TSDGroup" and
        ' "TSDPersons" switch on the folder import and the person-list output. Option Compare Text
        ' makes its comparisons case-insensitive.
        Dim sPersonList, TSDMode, sPersonCode, sL3Type, sFieldName As String
        Dim iField As ISAFField
        Dim dtDocDate As Date, Fields As ISAFFields
        Dim nlRows As ISAFObject
        Dim fileReader As IO.StreamReader
        ' Both strings start empty, so an empty filter after the selection checks below means
        ' nothing usable was selected.
        Dim sIDList As String = ""
        Dim sAdditionalFilter As String = ""

        On Error GoTo LoadErr
        ' mErrText holds a generic failure text until the XML or the person list has been saved. Any
        ' earlier jump to LoadErr is therefore reported as a failure.
        mErrText = UIStrings.SStr(UIStrings.safStrings.str_ExpDataError)

        ' A Nothing SAFObject raises an error here, which jumps to LoadErr and reports the generic
        ' failure text.
        mSAFConnect = SAFObject.SAFConnect

        ' The mode is a per-user option, so two users exporting the same header can get different
        ' outputs.
        TSDMode = CStr(mSAFConnect.GetUserOption(mSAFConnect.UserID, "Wages", "TSDExportType", "TSDStandard", False))

        Dim sFolderName, sFileName As String
        Dim nRowCount As Integer

        ' A Nothing selection, or one that is neither an array nor numeric, leaves
        ' sAdditionalFilter empty. The export then fails right after this block.
        If Not IsNothing(Selection) Then
            If IsArray(Selection) Then
                ' Builds a list like ",5,7". Mid(sIDList, 2) then drops the leading comma,
                ' giving "T.ID in (5,7)".
                For nRowCount = LBound(Selection) To UBound(Selection)
                    ' Each element passes through SqlNumber, so an element that does not parse as
                    ' a number becomes NULL in the list. For example, elements 5 and "x" give
                    ' "T.ID in (5,NULL)", which still matches ID 5.
                    sIDList &= "," & SqlNumber(CStr(CType(Selection, Array).GetValue(nRowCount)))
                Next
                ' When a For loop ends, its counter is one past UBound. A one-element array with
                ' lower bound 0, such as {42}, leaves nRowCount at 1 and asks the host to refresh
                ' only the current record. Two elements leave it at 2, and no refresh flag is set.
                If nRowCount = 1 Then
                    SAFServFunctions.ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
                End If

                sAdditionalFilter = "T.ID in (" & Mid(sIDList, 2) & ")"
            ElseIf IsNumeric(Selection) Then
                ' A numeric selection goes into the filter as its plain string form, not through
                ' SqlNumber. For example, 42 gives "T.ID=42".
                sAdditionalFilter = "T.ID=" & CStr(Selection)
                SAFServFunctions.ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
            End If
        End If

        ' With no filter there is nothing to export. The jump reports the generic failure text set
        ' above.
        If sAdditionalFilter = "" Then GoTo LoadErr

        If Not mCallback Is Nothing Then
            ' The begin notifications use id 123, and the finish notifications in the cleanup
            ' block use 124.
            mCallback.Notify(123, enuSAFNotifies.IN_INITIALIZE, "", 1)
            mCallback.Notify(123, enuSAFNotifies.IN_BEGIN, "", 10)
        End If

        ' In group mode, rows from every .tsd file in the configured folder are inserted as annex
        ' lines before the XML is built. The header query and the L1/L2 queries below then pick
        ' them up.
        If TSDMode = "TSDGroup" Then
            sFolderName = CStr(mSAFConnect.GetUserOption(mSAFConnect.UserID, "Wages", "TSDFolder", "", False))
            ' A missing folder shows a message and then fails the export with the generic text.
            ' The cleanup deletes still run because TSDMode is already "TSDGroup".
            If Not System.IO.Directory.Exists(sFolderName) Then
                mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_FolderNotFound), SAFMsgBoxStyle.Exclamation, "", "", 0)
                GoTo LoadErr
            Else
                For Each sFileName In System.IO.Directory.GetFiles(sFolderName)
                    ' Option Compare Text makes this match case-insensitive, so "A.TSD" is
                    ' imported. The "x.tsd.old" copies made below end in ".old" and are never
                    ' picked up as input.
                    If Right(sFileName, 4) = ".tsd" Then
                        ' The True argument lets the reader detect the encoding from a byte-order
                        ' mark.
                        fileReader = New System.IO.StreamReader(sFileName, True)

                        Dim sFileContents As String = fileReader.ReadToEnd()
                        ' Lines are split on CR LF only. A file with bare line feeds becomes a
                        ' single row, and only its first record could be recognised.
                        Dim sFileRows() As String = Split(sFileContents, vbCrLf)
                        Dim sFileLine As String, xRowCount As Integer

                        xRowCount = UBound(sFileRows)
                        For nRowCount = 0 To xRowCount
                            sFileLine = Trim(sFileRows(nRowCount))
                            ' Only lines whose first non-space character is "#" are records. Blank
                            ' lines and any other text are ignored.
                            If Left(sFileLine, 1) = "#" Then
                                sFileFields = Split(sFileLine, vbTab)
                                ' Field 0 is the record tag, compared case-insensitively. Tags
                                ' other than "#L1" and "#L2" are skipped without error.
                                If sFileFields(0) = "#L1" Then

                                    ' Inserts the line once under every header that matches the
                                    ' selection filter, because the insert selects from WPTSD_15.
                                    ' The line needs 21 tab-separated fields; fewer raise an index
                                    ' error and fail the export. Text columns are quoted with N''
                                    ' after SqlText doubles any apostrophes. Numeric columns go
                                    ' through SqlNumber, so an empty field becomes 0. IDWRPerson
                                    ' is not in the column list, and unlinked rows are what the
                                    ' header query sums and the cleanup deletes.
                                    mSAFConnect.ExecuteSQL("insert into WPTSDL1_15 (IDWPTSD_15, c1000, c1010, c1020, c1030_Summa, c1040" & vbCrLf &
                               "   , c1050, c1060_Smvm, c1070_TvpVah, c1080_KuumVah, c1090_KuumSuur" & vbCrLf &
                               "   , c1100_Sm, c1110_Kp, c1120_Tkvm, c1130_Tk, c1140_Ttk" & vbCrLf &
                               "   , c1160_610, c1160_620, c1160_630, c1160_640, c1170_Tm)" & vbCrLf &
                               "select T.ID, N'" & SqlText(sFileFields(1)) & "', N'" & SqlText(sFileFields(2)) & "', N'" & SqlText(sFileFields(3)) & "', " & SqlNumber(sFileFields(4)) & ", " & SqlNumber(sFileFields(5)) & vbCrLf &
                               "   , N'" & SqlText(sFileFields(6)) & "', " & SqlNumber(sFileFields(7)) & ", " & SqlNumber(sFileFields(8)) & ", " & SqlNumber(sFileFields(9)) & ", " & SqlNumber(sFileFields(10)) & vbCrLf &
                               "   , " & SqlNumber(sFileFields(11)) & ", " & SqlNumber(sFileFields(12)) & ", " & SqlNumber(sFileFields(13)) & ", " & SqlNumber(sFileFields(14)) & ", " & SqlNumber(sFileFields(15)) & vbCrLf &
                               "   , " & SqlNumber(sFileFields(16)) & ", " & SqlNumber(sFileFields(17)) & ", " & SqlNumber(sFileFields(18)) & ", " & SqlNumber(sFileFields(19)) & ", " & SqlNumber(sFileFields(20)) & vbCrLf &
                               "from WPTSD_15 T with (nolock)" & vbCrLf &
                               "where " & sAdditionalFilter, SQLExecuteEnum.SQL_UPDATE)

                                ElseIf sFileFields(0) = "#L2" Then
                                    ' An L2 line needs 19 fields. Fields 1 to 4 and 7 are inserted
                                    ' as text, and all the others go through SqlNumber. As with
                                    ' L1, each line is inserted under every selected header.
                                    mSAFConnect.ExecuteSQL("insert into WPTSDL2_15 (IDWPTSD_15, c2000, c2010, c2020, c2030, c2040_Summa" & vbCrLf &
                               "   , c2050, c2060, c2070_Smvm, c2080_TvpVah, c2090_KuumVah" & vbCrLf &
                               "   , c2100_KuumSuur, c2110_Sm, c2120_Tkvm, c2130_Tk, c2140_Ttk" & vbCrLf &
                               "   , c2150_Tmvm, c2160_TmMaar, c2170_Tm)" & vbCrLf &
                               "select T.ID, N'" & SqlText(sFileFields(1)) & "', N'" & SqlText(sFileFields(2)) & "', N'" & SqlText(sFileFields(3)) & "', N'" & SqlText(sFileFields(4)) & "', " & SqlNumber(sFileFields(5)) & vbCrLf &
                               "   , " & SqlNumber(sFileFields(6)) & ", N'" & SqlText(sFileFields(7)) & "', " & SqlNumber(sFileFields(8)) & ", " & SqlNumber(sFileFields(9)) & ", " & SqlNumber(sFileFields(10)) & vbCrLf &
                               "   , " & SqlNumber(sFileFields(11)) & ", " & SqlNumber(sFileFields(12)) & ", " & SqlNumber(sFileFields(13)) & ", " & SqlNumber(sFileFields(14)) & ", " & SqlNumber(sFileFields(15)) & vbCrLf &
                               "   , " & SqlNumber(sFileFields(16)) & ", " & SqlNumber(sFileFields(17)) & ", " & SqlNumber(sFileFields(18)) & vbCrLf &
                               "from WPTSD_15 T with (nolock)" & vbCrLf &
                                "where " & sAdditionalFilter, SQLExecuteEnum.SQL_UPDATE)
                                End If
                            End If
                        Next

                        fileReader.Close()
                        ' The ".old" copy of an earlier run is overwritten. The original .tsd file
                        ' stays in place, so a later run imports it again.
                        System.IO.File.Copy(sFileName, sFileName & ".old", True)
                    End If
                Next
            End If
        End If


        domOB = New XmlDocument()
        ' PreserveWhitespace keeps the CR LF and tab text nodes added by the DOM helpers, so the
        ' saved file shows the indentation exactly as built.
        domOB.PreserveWhitespace = True
        ' This processing instruction becomes the XML declaration when the document is saved.
        domOB.AppendChild(domOB.CreateProcessingInstruction("xml", "version='1.0' encoding='UTF-8'"))

        '
        ' TSD/VORM
        '
        domElemList = Nothing : rowNodes = Nothing

        ' Reads the header together with the sums of the unlinked L1 and L2 rows that have a
        ' non-empty code, and adds those sums into the five totals. For example, c115_Sm 100 plus
        ' L1 c1100_Sm sums of 20 and L2 c2110_Sm sums of 5 gives 125. The isnull calls keep the
        ' stored totals when a header has no such rows. RegNo comes from the owner company set in
        ' the "Owner" option.
        nlRows = mSAFConnect.Parent.InitObject("select T.ID, T.DocDate" & vbCrLf &
           "   , (select RegNo from GRCompany with (nolock) where ID=" & CInt(mSAFConnect.GetOption(0, "Owner", "GRCompany", 0, False)) & ") as RegNo" & vbCrLf &
           "   , T.c110_Tm+isnull(L1.c1250,0)+isnull(L2.c2250,0) as c110_Tm" & vbCrLf &
           "   , T.c114_TmEj" & vbCrLf &
           "   , T.c115_Sm+isnull(L1.c1210,0)+isnull(L2.c2210,0) as c115_Sm" & vbCrLf &
           "   , T.c116_Tk+isnull(L1.c1230,0)+isnull(L1.c1240,0)+isnull(L2.c2220,0)+isnull(L2.c2230,0) as c116_Tk" & vbCrLf &
           "   , T.c117_Kp+isnull(L1.c1220,0) as c117_Kp" & vbCrLf &
           "from WPTSD_15 T with (nolock)" & vbCrLf &
           "   left join (select IDWPTSD_15, sum(c1100_Sm) as c1210, sum(c1110_Kp) as c1220, sum(c1130_Tk) as c1230, sum(c1140_Ttk) as c1240, sum(c1170_Tm) as c1250" & vbCrLf &
           "           from WPTSDL1_15 with (nolock)" & vbCrLf &
           "           where IDWRPerson is null and isnull(c1000,N'')<>N''" & vbCrLf &
           "           group by IDWPTSD_15) L1 on T.ID=L1.IDWPTSD_15" & vbCrLf &
           "   left join (select IDWPTSD_15, sum(c2110_Sm) as c2210, sum(c2130_Tk) as c2220, sum(c2140_Ttk) as c2230, sum(c2170_Tm) as c2250" & vbCrLf &
           "           from WPTSDL2_15 with (nolock)" & vbCrLf &
           "           where IDWRPerson is null and isnull(c2000,N'')<>N''" & vbCrLf &
           "           group by IDWPTSD_15) L2 on T.ID=L2.IDWPTSD_15" & vbCrLf &
           "where " & sAdditionalFilter, "", "", "", SAFRecordSetType.rstSnapshot)

        domElem = domOB.CreateElement("tsd_vorm")
        ' The root element is appended after the declaration, and every section element below
        ' becomes its child.
        domOB.AppendChild(domElem)
        With nlRows
            If .EOF Then
                ' With no matching header row there is nothing to export, and the run fails with
                ' the generic text.
                GoTo LoadErr
            End If

            ' Only the current first record is read. If several IDs were selected, the group
            ' import inserted lines under each of them, but only this header and its annexes are
            ' exported.
            IDWPTSD_15 = CInt(.Field("ID"))

            ' The document date also drives the Info1, L7_3 and L7_4 queries, which select by year
            ' and month rather than by header ID.
            dtDocDate = CDate(.Field("DocDate"))

            AddDOMElement(domElem, "regKood", .Field("RegNo"), 2)
            AddDOMElement(domElem, "c108_Aasta", CStr(Year(dtDocDate)), 2)
            AddDOMElement(domElem, "c109_Kuu", CStr(Month(dtDocDate)), 2)
            AddDOMElement(domElem, "laadimisViis", "P", 2)
            AddDOMElement(domElem, "vorm", "TSD", 2)

            ' The final True forces numeric output, so a zero total is written as "0" instead of
            ' an empty element.
            AddDOMElement(domElem, "c110_Tm", .Field("c110_Tm"), 2, True)
            AddDOMElement(domElem, "c114_TmEj", .Field("c114_TmEj"), 2, True)
            AddDOMElement(domElem, "c115_Sm", .Field("c115_Sm"), 2, True)
            AddDOMElement(domElem, "c116_Tk", .Field("c116_Tk"), 2, True)
            AddDOMElement(domElem, "c117_Kp", .Field("c117_Kp"), 2, True)
            ' The five totals are converted with CDec, so AddDOMElement treats the sum as Decimal
            ' and formats it with two decimals. For example, 10 + 0 + 125 + 30 + 5 is written as
            ' "170.00".
            AddDOMElement(domElem, "c118_KohustKokku", CDec(.Field("c110_Tm")) + CDec(.Field("c114_TmEj")) + CDec(.Field("c115_Sm")) + CDec(.Field("c116_Tk")) + CDec(.Field("c117_Kp")), 2, True)
        End With

        nlRows = Nothing

        '
        ' TSD/Info1
        '
        nlRow = Nothing

        ' The Info1 section element is always written, even when the month has no Info1 rows.
        StartDOMElement(domElemList, domElem, "tsd_Inf1_0", 1)

        ' Selects Info1 data by the document's year and month, not by header ID. Rows are grouped
        ' per payer, and V8 and V9 are summed. The share is sum(V9)/sum(V8) over the whole parent
        ' record, rounded to 7 places; nullif turns a zero divisor into NULL, which isnull then
        ' turns into 0. The payer code is the company's registry number, or else the employee's
        ' identity code.
        nlRows = mSAFConnect.Parent.InitObject("select A.ID" & vbCrLf &
           "   , isnull(C.RegNo,E.IdentityCode) as c13000_EstRegkood" & vbCrLf &
           "   , B.c13010_ValisRegkood" & vbCrLf &
           "   , isnull(C.Name,ltrim(E.FirstName+N' '+E.SurName)) as c13020_Nimi" & vbCrLf &
           "   , left(B.V3,2) as c13030_RiikKood" & vbCrLf &
           "   , B.c13040_ValisAadress" & vbCrLf &
           "   , left(B.V7,25) as c13050_VmValiKood" & vbCrLf &
           "   , sum(B.V8) as c13060_VmSumma" & vbCrLf &
           "   , sum(B.V9) as c13070_VmMaksustSumma" & vbCrLf &
           "   , isnull((select round(sum(X.V9)/nullif(sum(X.V8),0),7) from WPTaxRetINF1Row_09 X with (nolock) where A.ID=X.IDWPTaxRetINF1_09),0) as c13080_Osatahtsus" & vbCrLf &
           "from WPTaxRetINF1_09 A with (nolock)" & vbCrLf &
           "   inner join WPTaxRetINF1Row_09 B with (nolock) on A.ID=B.IDWPTaxRetINF1_09" & vbCrLf &
           "   left join GRCompany C with (nolock) on C.ID=B.IDGRCompany" & vbCrLf &
           "   left join WRPerson P with (nolock) on P.ID=B.IDWRPerson" & vbCrLf &
           "   left join EREmployee E with (nolock) on E.ID=P.IDEREmployee" & vbCrLf &
           "where A.YearNum=" & Year(dtDocDate) & " and A.MonthNum=" & Month(dtDocDate) & vbCrLf &
           "group by A.ID, isnull(C.RegNo,E.IdentityCode), B.c13010_ValisRegkood, isnull(C.Name,ltrim(E.FirstName+N' '+E.SurName)), left(B.V3,2), B.c13040_ValisAadress, left(B.V7,25)", "", "", "", SAFRecordSetType.rstStatic)


        With nlRows
            If Not .EOF Then
                ' The share comes from the first row only and is formatted with seven decimals,
                ' with a decimal comma replaced by a dot. For example, V9 sum 30 and V8 sum 40
                ' give "0.7500000".
                AddDOMElement(domElemList, "c13080_Osatahtsus", Replace(Vb6Format(.Field("c13080_Osatahtsus"), "0.0000000"), ",", "."), 2)

                ' The list element is created only when at least one row exists.
                StartDOMElement(nlRow, domElemList, "tsd_Inf1_1List", 2)
            End If

            While Not .EOF
                StartDOMElement(rowNodes, nlRow, "tsd_Inf1_1", 3)

                Fields = .Fields

                For Each iField In Fields
                    sFieldName = iField.Name

                    Select Case sFieldName
                        ' ID is internal, and the share was already written once above, so neither
                        ' is repeated in each row.
                        Case "ID", "c13080_Osatahtsus"
                        Case Else
                            ' IsEmptyValue drops empty, "0" and zero-valued fields. Currency
                            ' columns are forced numeric, so a non-zero amount always keeps two
                            ' decimals.
                            If Not IsEmptyValue(.Field(sFieldName)) Then
                                Call AddDOMElement(rowNodes, sFieldName, .Field(sFieldName), 4, iField.FType = SAFDataType.dtCurrency)
                            End If
                    End Select
                Next

                EndDOMElement(rowNodes, 5)

                .NextRec()
            End While
        End With

        nlRows = Nothing

        ' Closes the Info1 section by adding its closing indentation and releasing domElemList for
        ' the next section.
        EndDOMElement(domElemList, 1)

        ' Resets the shared node variables and the person list, so the list written in persons
        ' mode holds only L1 and L2 lines.
        aIsikList = Nothing : isikNode = Nothing : sPersonList = "" : mvtLines = Nothing : rowLine = Nothing

        '
        ' TSD/L1
        '
        StartDOMElement(domElemList, domElem, "tsd_L1_0", 1)

        ' sPersonCode holds the code of the person whose group is currently open. An empty value
        ' means no group has been opened yet.
        sPersonCode = ""
        ' Reads the L1 lines with the person's identity code, name and country taken from the
        ' linked employee when one exists. An empty income code falls back to '10'. Sorting by
        ' code keeps one person's rows adjacent, which the grouping below depends on. The select
        ' order also fixes the column order of the person-list lines.
        nlRows = mSAFConnect.Parent.InitObject("select isnull(E.IdentityCode,L.c1000) as c1000_Kood, isnull(ltrim(E.FirstName+N' '+E.SurName),c1010) as c1010_Nimi" & vbCrLf &
           "   , case when isnull(I.Code,L.c1020)=N'' then N'10' else isnull(I.Code,L.c1020) end as c1020_ValiKood, L.c1030_Summa" & vbCrLf &
           "   , L.c1040 as c1040_OtMaar" & vbCrLf &
           "   , isnull(P.CountryCode,L.c1050) as c1050_RiikKood" & vbCrLf &
           "   , L.c1060_Smvm, L.c1070_TvpVah, L.c1080_KuumVah, L.c1090_KuumSuur, L.c1100_Sm, L.c1110_Kp, L.c1120_Tkvm, L.c1130_Tk, L.c1140_Ttk" & vbCrLf &
           "   , L.c1160_610, L.c1160_620, L.c1160_630, L.c1160_640, L.c1170_Tm" & vbCrLf &
           "from WPTSDL1_15 L with (nolock)" & vbCrLf &
           "   left join WRPerson P with (nolock) on P.ID=L.IDWRPerson" & vbCrLf &
           "   left join EREmployee E with (nolock) on E.ID=P.IDEREmployee" & vbCrLf &
           "   left join WRIncome I with (nolock) on I.ID=L.IDWRIncome" & vbCrLf &
           "where L.IDWPTSD_15=" & IDWPTSD_15 & vbCrLf &
           "order by isnull(E.IdentityCode,L.c1000), isnull(I.Code,L.c1020)", "", "", "", SAFRecordSetType.rstStatic)

        With nlRows
            If Not .EOF Then
                ' aIsikList is opened only when there are rows, and it is closed after the loop
                ' only if a person was opened.
                StartDOMElement(aIsikList, domElemList, "aIsikList", 2)

                While Not .EOF
                    ' A line without a code fails the whole export. The message combines the
                    ' translated field name, the "must have a value" text and the person's name.
                    If Trim(CStr(.Field("c1000_Kood"))) = "" Then
                        mErrText = mSAFConnect.Parent.Translate("IdentityCode", SAFLanguageEnum.langUser, SAFLanguageEnum.langDefault) & mSAFConnect.Parent.Translate("Err_MustHaveaValue", SAFLanguageEnum.langUser, SAFLanguageEnum.langDefault) & ": " & Trim(CStr(.Field("c1010_Nimi")))
                        GoTo LoadErr
                    End If


                    ' Each L1 row starts one person-list line tagged "#L1", the tag the group
                    ' import recognises.
                    sPersonList &= "#L1"


                    ' A change of code opens a new person element. The comparison is
                    ' case-insensitive, so codes that differ only in case stay in one group.
                    If sPersonCode <> CStr(.Field("c1000_Kood")) Then
                        ' In a single-line If, both calls after Then are conditional. The guard
                        ' keeps the first person from closing whatever nlRow still held from the
                        ' Info1 section.
                        If sPersonCode <> "" Then EndDOMElement(nlRow, 4) : EndDOMElement(isikNode, 3)
                        StartDOMElement(isikNode, aIsikList, "tsd_L1_A_Isik", 3)
                        AddDOMElement(isikNode, "c1000_Kood", .Field("c1000_Kood"), 4)
                        AddDOMElement(isikNode, "c1010_Nimi", .Field("c1010_Nimi"), 4)

                        ' vmList collects this person's income rows until the code changes.
                        StartDOMElement(nlRow, isikNode, "vmList", 4)

                        sPersonCode = CStr(.Field("c1000_Kood"))
                    End If

                    StartDOMElement(rowNodes, nlRow, "tsd_L1_A_Vm", 5)

                    Fields = .Fields

                    For Each iField In Fields
                        sFieldName = iField.Name
                        ' Option Compare Text makes these string comparisons case-insensitive.
                        ' That is why Left(sFieldName, 5) <> "C1160" also excludes the lowercase
                        ' c1160_ columns, which are written as mvtList below instead.
                        If iField.FType <> 1000 AndAlso Left(sFieldName, 2) <> "ID" AndAlso Len(sFieldName) > 6 AndAlso sFieldName <> "SYS_FLAGS" Then
                            If sFieldName <> "c1000_Kood" AndAlso sFieldName <> "c1010_Nimi" AndAlso Left(sFieldName, 5) <> "C1160" Then
                                ' The rate is exported only for income codes 10 to 13. Other codes
                                ' jump to SkipColumn, which still adds the value to the person
                                ' list.
                                If sFieldName = "c1040_OtMaar" Then
                                    Select Case CStr(.Field("c1020_ValiKood"))
                                        Case "10", "11", "12", "13"
                                        Case Else
                                            GoTo SkipColumn
                                    End Select
                                End If

                                ' The country is exported only for listed income codes; every
                                ' other field passes this test. The surrounding commas prevent
                                ' partial matches: code "12" finds ",12,", while code "1" finds no
                                ' ",1,", although "1" is part of "11".
                                If sFieldName <> "c1050_RiikKood" OrElse (InStr(1, ",11,12,19,20,22,23,26,27,30,31,34,35,", "," & CStr(.Field("c1020_ValiKood")) & ",") <> 0) Then
                                    If IsNumeric(.Field(sFieldName)) Then
                                        ' Zero amounts are omitted, except the rate and
                                        ' c1030_Summa. These two, like currency columns, are
                                        ' forced numeric, so a zero is written as "0".
                                        If CDbl(.Field(sFieldName)) <> 0 Or sFieldName = "c1040_OtMaar" Or sFieldName = "c1030_Summa" Then
                                            Call AddDOMElement(rowNodes, mXMLFields(sFieldName), .Field(sFieldName), 6, iField.FType = SAFDataType.dtCurrency Or sFieldName = "c1040_OtMaar")
                                        End If
                                    Else
                                        ' Empty text fields are omitted.
                                        If CStr(.Field(sFieldName)) <> "" Then
                                            Call AddDOMElement(rowNodes, mXMLFields(sFieldName), .Field(sFieldName), 6, iField.FType = SAFDataType.dtCurrency Or sFieldName = "c1040_OtMaar")
                                        End If
                                    End If
                                End If
                            End If
                        End If
' Reached for every field, including skipped rates, so each person-list line keeps all twenty
' values in query order.
SkipColumn:
                        ' TSD Persons expects all fields to be exported in one file
                        If TSDMode = "TSDPersons" Then
                            If iField.FType <> 1000 And Left(sFieldName, 2) <> "ID" And Len(sFieldName) > 6 And sFieldName <> "SYS_FLAGS" Then
                                ' Non-string values have a decimal comma replaced by a dot so that
                                ' SqlNumber's invariant parse accepts them on re-import. For
                                ' example, "1234,56" becomes "1234.56"; strings are written
                                ' unchanged.
                                sPersonList &= vbTab & If(iField.FType = SAFDataType.dtString, CStr(.Field(sFieldName)), Replace(CStr(.Field(sFieldName)), ",", "."))
                            End If
                        End If
                    Next

                    ' The mvtList element is written only when at least one of the four amounts is
                    ' non-zero.
                    If CDbl(.Field("C1160_610")) <> 0 OrElse CDbl(.Field("C1160_620")) <> 0 OrElse CDbl(.Field("C1160_630")) <> 0 OrElse CDbl(.Field("C1160_640")) <> 0 Then
                        StartDOMElement(mvtLines, rowNodes, "mvtList", 6)

                        ' For i = 3, the code reads column C1160_630 and writes TuliKood "630"
                        ' with that amount. Zero amounts are skipped.
                        For i = 1 To 4
                            If CDbl(.Field("C1160_6" & i & "0")) <> 0 Then
                                StartDOMElement(rowLine, mvtLines, "tsd_L1_A_Mvt", 7)
                                AddDOMElement(rowLine, "c1150_TuliKood", "6" & i & "0", 8)
                                AddDOMElement(rowLine, "c1160_Summa", .Field("C1160_6" & i & "0"), 8, True)
                                EndDOMElement(rowLine, 7)
                            End If
                        Next

                        EndDOMElement(mvtLines, 6)
                    End If

                    EndDOMElement(rowNodes, 5)

                    ' Ends the person-list line. Re-import splits the list on CR LF.
                    sPersonList &= vbCrLf
                    .NextRec()
                End While
            End If
        End With

        nlRows = Nothing

        ' Closes the last person, its vmList and the aIsikList, but only if the loop opened any of
        ' them.
        If sPersonCode <> "" Then
            EndDOMElement(nlRow, 4) : EndDOMElement(isikNode, 3) : EndDOMElement(aIsikList, 2)
        End If

        '
        ' TSD/L1B
        '
        sPersonCode = ""
        ' Same pattern for the L1B lines, with the same income-code default of '10'. No
        ' person-list lines are produced for L1B.
        nlRows = mSAFConnect.Parent.InitObject("select isnull(E.IdentityCode,L.c1300_Kood) as c1300_Kood, isnull(ltrim(E.FirstName+N' '+E.SurName),c1310_Nimi) as c1310_Nimi" & vbCrLf &
           "   , case when isnull(I.Code,L.c1320_ValiKood)=N'' then N'10' else isnull(I.Code,L.c1320_ValiKood) end as c1320_ValiKood" & vbCrLf &
           "   , L.c1330_Summa, L.c1340_Aasta, L.c1350_Kuu, L.c1360_Pohjus" & vbCrLf &
           "   , L.c1370_Smvm, L.c1380_SmvmVah, L.c1390_SmvmSuur, L.c1400_SmvmSk, L.c1410_Sm, L.c1420_Kp, L.c1430_Tkvm, L.c1440_Tk, L.c1450_Ttk" & vbCrLf &
           "   , L.c1470_610, L.c1470_620, L.c1470_630, L.c1470_640, L.c1480_Tm" & vbCrLf &
           "from WPTSDL1B_15 L with (nolock)" & vbCrLf &
           "   left join WRPerson P with (nolock) on P.ID=L.IDWRPerson" & vbCrLf &
           "   left join EREmployee E with (nolock) on E.ID=P.IDEREmployee" & vbCrLf &
           "   left join WRIncome I with (nolock) on I.ID=L.IDWRIncome" & vbCrLf &
           "where L.IDWPTSD_15=" & IDWPTSD_15 & vbCrLf &
           "order by isnull(E.IdentityCode,L.c1300_Kood), isnull(I.Code,L.c1320_ValiKood)", "", "", "", SAFRecordSetType.rstStatic)

        With nlRows
            If Not .EOF Then
                ' bIsikList goes into the same tsd_L1_0 section, next to aIsikList.
                StartDOMElement(aIsikList, domElemList, "bIsikList", 2)

                While Not .EOF
                    If Trim(CStr(.Field("c1300_Kood"))) = "" Then
                        mErrText = mSAFConnect.Parent.Translate("IdentityCode", SAFLanguageEnum.langUser, SAFLanguageEnum.langDefault) & mSAFConnect.Parent.Translate("Err_MustHaveaValue", SAFLanguageEnum.langUser, SAFLanguageEnum.langDefault) & ": " & Trim(CStr(.Field("c1310_Nimi")))
                        GoTo LoadErr
                    End If

                    If sPersonCode <> CStr(.Field("c1300_Kood")) Then
                        If sPersonCode <> "" Then EndDOMElement(nlRow, 4) : EndDOMElement(isikNode, 3)
                        StartDOMElement(isikNode, aIsikList, "tsd_L1_B_Isik", 3)
                        AddDOMElement(isikNode, "c1300_Kood", .Field("c1300_Kood"), 4)
                        AddDOMElement(isikNode, "c1310_Nimi", .Field("c1310_Nimi"), 4)

                        StartDOMElement(nlRow, isikNode, "vmList", 4)

                        sPersonCode = CStr(.Field("c1300_Kood"))
                    End If

                    StartDOMElement(rowNodes, nlRow, "tsd_L1_B_Vm", 5)

                    Fields = .Fields

                    For Each iField In Fields
                        sFieldName = iField.Name
                        ' The c1470 columns are written as mvtList entries below instead. Column
                        ' names are used directly as element names here, without the map.
                        If iField.FType <> 1000 And Left(sFieldName, 2) <> "ID" And Len(sFieldName) > 6 And sFieldName <> "SYS_FLAGS" And sFieldName <> "c1300_Kood" And sFieldName <> "c1310_Nimi" And Left(sFieldName, 5) <> "c1470" Then
                            If IsNumeric(.Field(sFieldName)) Then
                                ' c1330_Summa is passed even when zero. AddDOMElement then writes
                                ' "0" only if the column is currency, and an empty element
                                ' otherwise.
                                If CDbl(.Field(sFieldName)) <> 0 Or sFieldName = "c1330_Summa" Then
                                    Call AddDOMElement(rowNodes, sFieldName, .Field(sFieldName), 6, iField.FType = SAFDataType.dtCurrency)
                                End If
                            Else
                                If CStr(.Field(sFieldName)) <> "" Then
                                    Call AddDOMElement(rowNodes, sFieldName, .Field(sFieldName), 6, iField.FType = SAFDataType.dtCurrency)
                                End If
                            End If
                        End If
                    Next

                    ' Same four-amount rule as for L1, applied to the c1470 columns.
                    If CDbl(.Field("c1470_610")) <> 0 Or CDbl(.Field("c1470_620")) <> 0 Or CDbl(.Field("c1470_630")) <> 0 Or CDbl(.Field("c1470_640")) <> 0 Then
                        StartDOMElement(mvtLines, rowNodes, "mvtList", 6)

                        For i = 1 To 4
                            If CDbl(.Field("c1470_6" & i & "0")) <> 0 Then
                                StartDOMElement(rowLine, mvtLines, "tsd_L1_B_Mvt", 7)
                                AddDOMElement(rowLine, "c1460_TuliKood", "6" & i & "0", 8)
                                AddDOMElement(rowLine, "c1470_Summa", .Field("c1470_6" & i & "0"), 8, True)
                                EndDOMElement(rowLine, 7)
                            End If
                        Next

                        EndDOMElement(mvtLines, 6)
                    End If


                    EndDOMElement(rowNodes, 5)

                    .NextRec()
                End While
            End If
        End With

        nlRows = Nothing

        If sPersonCode <> "" Then
            EndDOMElement(nlRow, 4) : EndDOMElement(isikNode, 3) : EndDOMElement(aIsikList, 2)
        End If

        ' Closes the L1 section, which holds both the A and B person lists.
        EndDOMElement(domElemList, 1)

        '
        ' TSD/L2A
        '
        StartDOMElement(domElemList, domElem, "tsd_L2_0", 1)

        sPersonCode = ""
        ' Reads the L2 lines. An empty code falls back to '120', and the workload, country and
        ' permit country come from the linked person when one exists. Rows are sorted by code for
        ' grouping.
        nlRows = mSAFConnect.Parent.InitObject("select isnull(E.IdentityCode,L.c2000) as c2000_Kood, isnull(ltrim(E.FirstName+N' '+E.SurName),L.c2010) as c2010_Nimi" & vbCrLf &
           "   , isnull(P.CountryCode,L.c2020) as c2020_RiikKood, case when isnull(O.Code,L.c2030)=N'' then N'120' else isnull(O.Code,L.c2030) end as c2030_ValiKood" & vbCrLf &
           "   , L.c2040_Summa, isnull(P.WorkLoad,L.c2050) as c2050_OtMaar, isnull(P.ResidencePermitCntr,L.c2060) as c2060_RiikKood, L.c2070_Smvm" & vbCrLf &
           "   , L.c2080_TvpVah, L.c2090_KuumVah, L.c2100_KuumSuur, L.c2110_Sm, L.c2120_Tkvm, L.c2130_Tk, L.c2140_Ttk, L.c2150_Tmvm, L.c2160_TmMaar, L.c2170_Tm" & vbCrLf &
           "from WPTSDL2_15 L with (nolock)" & vbCrLf &
           "   left join WRPerson P with (nolock) on P.ID=L.IDWRPerson" & vbCrLf &
           "   left join EREmployee E with (nolock) on E.ID=P.IDEREmployee" & vbCrLf &
           "   left join WROECD O with (nolock) on O.ID=L.IDWROECD" & vbCrLf &
           "where L.IDWPTSD_15=" & IDWPTSD_15 & vbCrLf &
           "order by isnull(E.IdentityCode,L.c2000), isnull(O.Code,L.c2030)", "", "", "", SAFRecordSetType.rstStatic)

        With nlRows
            If Not .EOF Then
                StartDOMElement(aIsikList, domElemList, "aIsikList", 2)

                While Not .EOF

                    ' The tag is added before the code check. A missing code fails the export, so
                    ' the list is never written in that case.
                    sPersonList &= "#L2"

                    If Trim(CStr(.Field("c2000_Kood"))) = "" Then
                        mErrText = mSAFConnect.Parent.Translate("IdentityCode", SAFLanguageEnum.langUser, SAFLanguageEnum.langDefault) & mSAFConnect.Parent.Translate("Err_MustHaveaValue", SAFLanguageEnum.langUser, SAFLanguageEnum.langDefault) & ": " & Trim(CStr(.Field("c2010_Nimi")))
                        GoTo LoadErr
                    End If

                    If sPersonCode <> CStr(.Field("c2000_Kood")) Then
                        If sPersonCode <> "" Then EndDOMElement(nlRow, 4) : EndDOMElement(isikNode, 3)
                        StartDOMElement(isikNode, aIsikList, "tsd_L2_A_Isik", 3)
                        AddDOMElement(isikNode, "c2000_Kood", .Field("c2000_Kood"), 4)
                        AddDOMElement(isikNode, "c2010_Nimi", .Field("c2010_Nimi"), 4)

                        StartDOMElement(nlRow, isikNode, "vmList", 4)

                        sPersonCode = CStr(.Field("c2000_Kood"))
                    End If

                    StartDOMElement(rowNodes, nlRow, "tsd_L2_A_Vm", 5)

                    Fields = .Fields

                    For Each iField In Fields
                        sFieldName = iField.Name
                        If iField.FType <> 1000 And Left(sFieldName, 2) <> "ID" And Len(sFieldName) > 6 And sFieldName <> "SYS_FLAGS" And sFieldName <> "c2000_Kood" And sFieldName <> "c2010_Nimi" Then
                            ' Names are looked up in mXMLFields. The lookup runs before
                            ' AddDOMElement, so a missing key raises in ExportData and fails the
                            ' export rather than being dropped silently.
                            If Not IsEmptyValue(.Field(sFieldName)) Then
                                Call AddDOMElement(rowNodes, mXMLFields(sFieldName), .Field(sFieldName), 6, iField.FType = SAFDataType.dtCurrency)
                            End If
                        End If

                        ' TSD Persons expects all fields to be exported in one file
                        If TSDMode = "TSDPersons" Then
                            If iField.FType <> 1000 And Left(sFieldName, 2) <> "ID" And Len(sFieldName) > 6 And sFieldName <> "SYS_FLAGS" Then
                                sPersonList &= vbTab & If(iField.FType = SAFDataType.dtString, CStr(.Field(sFieldName)), Replace(CStr(.Field(sFieldName)), ",", "."))
                            End If
                        End If
                    Next

                    EndDOMElement(rowNodes, 5)
                    sPersonList &= vbCrLf
                    .NextRec()
                End While
            End If
        End With

        nlRows = Nothing

        If sPersonCode <> "" Then
            EndDOMElement(nlRow, 4) : EndDOMElement(isikNode, 3) : EndDOMElement(aIsikList, 2)
        End If

        '
        ' TSD/L2B
        '
        sPersonCode = ""
        ' L2B lines, with the same '120' fallback for an empty income code and the same grouping
        ' by code.
        nlRows = mSAFConnect.Parent.InitObject("select isnull(E.IdentityCode,L.c2300_Kood) as c2300_Kood, isnull(ltrim(E.FirstName+N' '+E.SurName),L.c2310_Nimi) as c2310_Nimi" & vbCrLf &
           "   , case when isnull(O.Code,L.c2320_ValiKood)=N'' then N'120' else isnull(O.Code,L.c2320_ValiKood) end as c2320_ValiKood" & vbCrLf &
           "   , L.c2330_Summa, L.c2340_Aasta, L.c2350_Kuu, L.c2360_Pohjus" & vbCrLf &
           "   , L.c2370_Smvm, L.c2380_SmvmVah, L.c2390_SmvmSuur, L.c2400_SmvmSk, L.c2410_Sm, L.c2420_Tkvm, L.c2430_Tk, L.c2440_Ttk, L.c2450_Tmvm, L.c2460_TmMaar, L.c2470_Tm" & vbCrLf &
           "from WPTSDL2B_15 L with (nolock)" & vbCrLf &
           "   left join WRPerson P with (nolock) on P.ID=L.IDWRPerson" & vbCrLf &
           "   left join EREmployee E with (nolock) on E.ID=P.IDEREmployee" & vbCrLf &
           "   left join WROECD O with (nolock) on O.ID=L.IDWROECD" & vbCrLf &
           "where L.IDWPTSD_15=" & IDWPTSD_15 & vbCrLf &
           "order by isnull(E.IdentityCode,L.c2300_Kood), isnull(O.Code,L.c2320_ValiKood)", "", "", "", SAFRecordSetType.rstStatic)

        With nlRows
            If Not .EOF Then
                StartDOMElement(aIsikList, domElemList, "bIsikList", 2)

                While Not .EOF

                    If Trim(CStr(.Field("c2300_Kood"))) = "" Then
                        mErrText = mSAFConnect.Parent.Translate("IdentityCode", SAFLanguageEnum.langUser, SAFLanguageEnum.langDefault) & mSAFConnect.Parent.Translate("Err_MustHaveaValue", SAFLanguageEnum.langUser, SAFLanguageEnum.langDefault) & ": " & Trim(CStr(.Field("c2310_Nimi")))
                        GoTo LoadErr
                    End If

                    If sPersonCode <> CStr(.Field("c2300_Kood")) Then
                        If sPersonCode <> "" Then EndDOMElement(nlRow, 4) : EndDOMElement(isikNode, 3)
                        StartDOMElement(isikNode, aIsikList, "tsd_L2_B_Isik", 3)
                        AddDOMElement(isikNode, "c2300_Kood", .Field("c2300_Kood"), 4)
                        AddDOMElement(isikNode, "c2310_Nimi", .Field("c2310_Nimi"), 4)

                        StartDOMElement(nlRow, isikNode, "vmList", 4)

                        sPersonCode = CStr(.Field("c2300_Kood"))
                    End If

                    StartDOMElement(rowNodes, nlRow, "tsd_L2_B_Vm", 5)

                    Fields = .Fields

                    For Each iField In Fields
                        sFieldName = iField.Name
                        If iField.FType <> 1000 And Left(sFieldName, 2) <> "ID" And Len(sFieldName) > 6 And sFieldName <> "SYS_FLAGS" And sFieldName <> "c2300_Kood" And sFieldName <> "c2310_Nimi" Then
                            If IsNumeric(.Field(sFieldName)) Then
                                ' Zero numbers and, below, empty strings are omitted, with no
                                ' exceptions in this section.
                                If CDbl(.Field(sFieldName)) <> 0 Then
                                    Call AddDOMElement(rowNodes, mXMLFields(sFieldName), .Field(sFieldName), 6, iField.FType = SAFDataType.dtCurrency)
                                End If
                            Else
                                If CStr(.Field(sFieldName)) <> "" Then
                                    Call AddDOMElement(rowNodes, mXMLFields(sFieldName), .Field(sFieldName), 6, iField.FType = SAFDataType.dtCurrency)
                                End If
                            End If
                        End If
                    Next

                    EndDOMElement(rowNodes, 5)

                    .NextRec()
                End While
            End If
        End With

        nlRows = Nothing

        If sPersonCode <> "" Then
            EndDOMElement(nlRow, 4) : EndDOMElement(isikNode, 3) : EndDOMElement(aIsikList, 2)
        End If

        ' Closes the L2 section, which holds both the A and B person lists.
        EndDOMElement(domElemList, 1)

        ' Persons mode skips the L3 to L7 sections, saving and validation, so no XML file is
        ' written in that mode.
        If TSDMode = "TSDPersons" Then GoTo WritePersonList

        '
        ' TSD/L3
        '
        sL3Type = ""

        StartDOMElement(domElemList, domElem, "tsd_L3_0", 1)


        ' Without an L3 row, IDWPTSDL3_15 is still 0, and the sub-queries below look up parent ID
        ' 0.
        nlRows = mSAFConnect.Parent.InitObject("select top 1 L.* from WPTSDL3_15 L with (nolock) where L.IDWPTSD_15=" & IDWPTSD_15, "", "", "", SAFRecordSetType.rstStatic)
        With nlRows
            If Not .EOF Then
                IDWPTSDL3_15 = CInt(.Field("ID"))
                Fields = .Fields
                For Each iField In Fields
                    sFieldName = iField.Name
                    ' The five result fields are left out here because they are written later
                    ' inside tsd_L3_6, and only when one is non-zero.
                    If Left(sFieldName, 2) <> "ID" And sFieldName <> "SYS_FLAGS" And sFieldName <> "c3900_Kasum" And sFieldName <> "c3910_MvKasum" And sFieldName <> "c3920_Kahjum" And sFieldName <> "c3930_AvansTmKasum" And sFieldName <> "c3940_AvansTm" Then
                        If Not IsEmptyValue(.Field(sFieldName)) Then
                            Call AddDOMElement(domElemList, mXMLFields(sFieldName), .Field(sFieldName), 2, iField.FType = SAFDataType.dtCurrency)
                        End If
                    End If
                Next
            End If
        End With

        nlRows = Nothing

        ' The inner joins leave out L3_2 rows that have no company or no income code.
        nlRows = mSAFConnect.Parent.InitObject("select L.ID, C.RegNo as c3030_KoodE, L.c3040_KoodR, C.Name as c3050_Nimi, left(C.Country,2) as c3060_RiikKood, L.c3070_Kpv" & vbCrLf &
           "   , I.Code as c3080_TuliKood, L.c3090_DSo, L.c3100_OvSo, L.c3110_VM, L.c3120_Tulu, L.c3130_KpTm, L.c3140_KinnitusTun, L.c3150_TmMm, L.c3160_Vs, L.c3170_Nt" & vbCrLf &
           "from WPTSDL3_2_15 L with (nolock)" & vbCrLf &
           "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
           "   inner join WRIncome I with (nolock) on I.ID=L.IDWRIncome" & vbCrLf &
           "where L.IDWPTSDL3_15=" & IDWPTSDL3_15 & vbCrLf &
           "order by L.ID", "", "", "", SAFRecordSetType.rstStatic)

        With nlRows
            If Not .EOF Then
                StartDOMElement(nlRow, domElemList, "tsd_L3_2_TomavaList", 2)

                While Not .EOF
                    StartDOMElement(rowNodes, nlRow, "tsd_L3_2_Tomava", 3)

                    Fields = .Fields
                    For Each iField In Fields
                        sFieldName = iField.Name
                        If Left(sFieldName, 2) <> "ID" And sFieldName <> "SYS_FLAGS" Then
                            If Not IsEmptyValue(.Field(sFieldName)) Then
                                Call AddDOMElement(rowNodes, mXMLFields(sFieldName), .Field(sFieldName), 4, iField.FType = SAFDataType.dtCurrency)
                            End If
                        End If
                    Next

                    EndDOMElement(rowNodes, 3)

                    .NextRec()
                End While

                EndDOMElement(nlRow, 2)
            End If
        End With

        nlRows = Nothing

        nlRows = mSAFConnect.Parent.InitObject("select L.Type, C.RegNo, C.Name, L.c3x03_Kpv, L.c3x04" & vbCrLf &
           "from WPTSDL3_3_15 L with (nolock)" & vbCrLf &
           "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
           "where L.IDWPTSDL3_15=" & IDWPTSDL3_15 & vbCrLf &
           "order by L.Type", "", "", "", SAFRecordSetType.rstStatic)

        With nlRows
            While Not .EOF
                ' Rows are ordered by Type, and each new Type opens its own list. For example,
                ' types A, A, B give tsd_L3_4_AList with two A rows, followed by tsd_L3_4_BList.
                If sL3Type <> CStr(.Field("Type")) Then
                    If sL3Type <> "" Then
                        EndDOMElement(nlRow, 2)
                    End If

                    sL3Type = CStr(.Field("Type"))

                    StartDOMElement(nlRow, domElemList, "tsd_L3_4_" & sL3Type & "List", 2)
                End If

                StartDOMElement(rowNodes, nlRow, "tsd_L3_4_" & sL3Type, 3)

                ' Only types A, B and C get child fields; a row of any other type becomes an empty
                ' element.
                If sL3Type = "A" Then
                    AddDOMElement(rowNodes, "c3401_Kood", .Field("RegNo"), 4)
                    AddDOMElement(rowNodes, "c3402_Nimi", .Field("Name"), 4)
                    AddDOMElement(rowNodes, "c3403_Kpv", .Field("c3x03_Kpv"), 4)
                    AddDOMElement(rowNodes, "c3404_YV", .Field("c3x04"), 4, .Fields("c3x04").FType = SAFDataType.dtCurrency)
                ElseIf sL3Type = "B" Then
                    AddDOMElement(rowNodes, "c3501_Kood", .Field("RegNo"), 4)
                    AddDOMElement(rowNodes, "c3502_Nimi", .Field("Name"), 4)
                    AddDOMElement(rowNodes, "c3503_Kpv", .Field("c3x03_Kpv"), 4)
                    AddDOMElement(rowNodes, "c3504_YM", .Field("c3x04"), 4, .Fields("c3x04").FType = SAFDataType.dtCurrency)
                ElseIf sL3Type = "C" Then
                    AddDOMElement(rowNodes, "c3601_Kood", .Field("RegNo"), 4)
                    AddDOMElement(rowNodes, "c3602_Nimi", .Field("Name"), 4)
                    AddDOMElement(rowNodes, "c3603_Kpv", .Field("c3x03_Kpv"), 4)
                    AddDOMElement(rowNodes, "c3604_YVm", .Field("c3x04"), 4, .Fields("c3x04").FType = SAFDataType.dtCurrency)
                End If

                EndDOMElement(rowNodes, 3)

                .NextRec()
            End While
        End With

        nlRows = Nothing

        ' Closes the last Type list, if any list was opened.
        If sL3Type <> "" Then
            EndDOMElement(nlRow, 2)
        End If

        ' The summary block is written only when at least one of its five values is non-zero.
        nlRows = mSAFConnect.Parent.InitObject("select top 1 L.c3900_Kasum, L.c3910_MvKasum, L.c3920_Kahjum, L.c3930_AvansTmKasum, L.c3940_AvansTm" & vbCrLf &
           "from WPTSDL3_15 L with (nolock)" & vbCrLf &
           "where L.IDWPTSD_15=" & IDWPTSD_15 & vbCrLf &
           vbTab & "and (L.c3900_Kasum<>0 or L.c3910_MvKasum<>0 or L.c3920_Kahjum<>0 or L.c3930_AvansTmKasum<>0 or L.c3940_AvansTm<>0)", "", "", "", SAFRecordSetType.rstStatic)

        With nlRows
            If Not .EOF Then
                StartDOMElement(nlRow, domElemList, "tsd_L3_6", 2)

                Fields = .Fields
                For Each iField In Fields
                    sFieldName = iField.Name
                    If Left(sFieldName, 2) <> "ID" And sFieldName <> "SYS_FLAGS" Then
                        If Not IsEmptyValue(.Field(sFieldName)) Then
                            Call AddDOMElement(nlRow, sFieldName, .Field(sFieldName), 4, iField.FType = SAFDataType.dtCurrency)
                        End If
                    End If
                Next

                EndDOMElement(nlRow, 2)
            End If
        End With

        nlRows = Nothing

        EndDOMElement(domElemList, 1)


        '
        ' TSD/L4
        '
        StartDOMElement(domElemList, domElem, "tsd_L4_0", 1)

        ' Every L4 row writes its fields directly under tsd_L4_0, so a second row would repeat the
        ' same element names.
        nlRows = mSAFConnect.Parent.InitObject("select L.* from WPTSDL4_15 L with (nolock) where L.IDWPTSD_15=" & IDWPTSD_15, "", "", "", SAFRecordSetType.rstStatic)
        With nlRows
            While Not .EOF
                Fields = .Fields
                For Each iField In Fields
                    sFieldName = iField.Name
                    If Left(sFieldName, 2) <> "ID" And sFieldName <> "SYS_FLAGS" Then
                        If Not IsEmptyValue(.Field(sFieldName)) Then
                            Call AddDOMElement(domElemList, mXMLFields(sFieldName), .Field(sFieldName), 2, iField.FType = SAFDataType.dtCurrency)
                        End If
                    End If
                Next

                .NextRec()
            End While
        End With

        nlRows = Nothing

        EndDOMElement(domElemList, 1)


        '
        ' TSD/L5
        '
        StartDOMElement(domElemList, domElem, "tsd_L5_0", 1)

        nlRows = mSAFConnect.Parent.InitObject("select L.* from WPTSDL5_15 L with (nolock) where L.IDWPTSD_15=" & IDWPTSD_15, "", "", "", SAFRecordSetType.rstStatic)
        With nlRows
            While Not .EOF
                Fields = .Fields
                For Each iField In Fields
                    sFieldName = iField.Name
                    If Left(sFieldName, 2) <> "ID" And sFieldName <> "SYS_FLAGS" Then
                        If IsEmptyValue(.Field(sFieldName)) Then
                            ' Empty values are skipped, except these two month fields, which are
                            ' always written. AddDOMElement then decides from the value's type
                            ' whether the text is blank or "0".
                            If sFieldName <> "c5100_KyKuluKuu" AndAlso sFieldName <> "c5010_IKiKuu" Then GoTo NextXMLField
                        End If

                        Call AddDOMElement(domElemList, mXMLFields(sFieldName), .Field(sFieldName), 2, iField.FType = SAFDataType.dtCurrency)
NextXMLField:
                    End If
                Next

                .NextRec()
            End While
        End With

        nlRows = Nothing

        EndDOMElement(domElemList, 1)

        '
        ' TSD/L6
        '
        StartDOMElement(domElemList, domElem, "tsd_L6_0", 1)

        ' IDWPTSDL3_15 is reset so that a missing L6 header makes the L6 sub-queries look up
        ' parent ID 0, not the L3 ID.
        IDWPTSDL3_15 = 0
        nlRows = mSAFConnect.Parent.InitObject("select top 1 L.* from WPTSDL6_15 L with (nolock) where L.IDWPTSD_15=" & IDWPTSD_15, "", "", "", SAFRecordSetType.rstStatic)
        With nlRows
            If Not .EOF Then
                IDWPTSDL3_15 = CInt(.Field("ID"))
                Fields = .Fields
                For Each iField In Fields
                    sFieldName = iField.Name
                    If Left(sFieldName, 2) <> "ID" And sFieldName <> "SYS_FLAGS" Then
                        If Not IsEmptyValue(.Field(sFieldName)) Then
                            Call AddDOMElement(domElemList, mXMLFields(sFieldName), .Field(sFieldName), 2, iField.FType = SAFDataType.dtCurrency)
                        End If
                    End If
                Next
            End If
        End With

        nlRows = Nothing

        ' The L6_140 rows belong to the L6 header found above.
        nlRows = mSAFConnect.Parent.InitObject("select L.* from WPTSDL6_140_15 L with (nolock) where L.IDWPTSDL6_15=" & IDWPTSDL3_15, "", "", "", SAFRecordSetType.rstStatic)
        With nlRows
            If Not .EOF Then
                StartDOMElement(nlRow, domElemList, "tsd_L6_1List", 2)

                While Not .EOF
                    StartDOMElement(rowNodes, nlRow, "tsd_L6_1", 3)

                    Fields = .Fields
                    For Each iField In Fields
                        sFieldName = iField.Name
                        If Left(sFieldName, 2) <> "ID" And sFieldName <> "SYS_FLAGS" Then
                            If Not IsEmptyValue(.Field(sFieldName)) Then
                                Call AddDOMElement(rowNodes, mXMLFields(sFieldName), .Field(sFieldName), 4, iField.FType = SAFDataType.dtCurrency)
                            End If
                        End If
                    Next

                    EndDOMElement(rowNodes, 3)

                    .NextRec()
                End While

                EndDOMElement(nlRow, 2)
            End If
        End With

        nlRows = Nothing


        ' The inner join leaves out rows without a company, and the company's country is cut to
        ' two characters.
        nlRows = mSAFConnect.Parent.InitObject("select L.ID, C.RegNo as c6200_Kood, C.Name as c6210_Nimi, left(C.Country,2) as c6220_RiikKood, L.c6230_MSumma" & vbCrLf &
           "from WPTSDL6_200_15 L with (nolock)" & vbCrLf &
           "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
           "where L.IDWPTSDL6_15=" & IDWPTSDL3_15 & vbCrLf &
           "order by L.ID", "", "", "", SAFRecordSetType.rstStatic)

        With nlRows
            If Not .EOF Then
                StartDOMElement(nlRow, domElemList, "tsd_L6_2List", 2)

                While Not .EOF
                    StartDOMElement(rowNodes, nlRow, "tsd_L6_2", 3)

                    Fields = .Fields
                    For Each iField In Fields
                        sFieldName = iField.Name
                        If Left(sFieldName, 2) <> "ID" And sFieldName <> "SYS_FLAGS" Then
                            If Not IsEmptyValue(.Field(sFieldName)) Then
                                Call AddDOMElement(rowNodes, mXMLFields(sFieldName), .Field(sFieldName), 4, iField.FType = SAFDataType.dtCurrency)
                            End If
                        End If
                    Next

                    EndDOMElement(rowNodes, 3)

                    .NextRec()
                End While

                EndDOMElement(nlRow, 2)
            End If
        End With

        nlRows = Nothing

        EndDOMElement(domElemList, 1)

        '
        ' TSD/L7
        '
        nlRows = mSAFConnect.Parent.InitObject("select top 1 L.* from WPTSDL7_15 L with (nolock) where L.IDWPTSD_15=" & IDWPTSD_15, "", "", "", SAFRecordSetType.rstStatic)

        ' Unlike L3 to L6, the L7 section is written only when an L7 header exists.
        If Not nlRows.EOF Then
            StartDOMElement(domElemList, domElem, "tsd_L7_0", 1)

            IDWPTSDL3_15 = 0

            With nlRows
                If Not .EOF Then
                    IDWPTSDL3_15 = CInt(.Field("ID"))
                    Fields = .Fields
                    For Each iField In Fields
                        sFieldName = iField.Name
                        ' The five result fields are left out here and written later in tsd_L7_5.
                        If Left(sFieldName, 2) <> "ID" And sFieldName <> "SYS_FLAGS" And sFieldName <> "c7600_Kasum" And sFieldName <> "c7610_Tulu" And sFieldName <> "c7620_Kahjum" And sFieldName <> "c7630_AvansTmKasum" And sFieldName <> "c7640_AvansTm" Then
                            If Not IsEmptyValue(.Field(sFieldName)) Then
                                Call AddDOMElement(domElemList, mXMLFields(sFieldName), .Field(sFieldName), 2, iField.FType = SAFDataType.dtCurrency)
                            End If
                        End If
                    Next
                End If
            End With

            nlRows = Nothing

            ' Selects the named columns plus L.*. ID columns are skipped by the prefix test, so
            ' every other column of the table needs an mXMLFields entry, or the export fails.
            nlRows = mSAFConnect.Parent.InitObject("select L.ID, C.RegNo as c7101_Regkood, C.Name as c7102_Nimi, left(C.Country,2) as c7103_RiikKood, O.Code as c7110_TuliKood, L.*" & vbCrLf &
               "from WPTSDL7_100_15 L with (nolock)" & vbCrLf &
               "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
               "   inner join WROECD O with (nolock) on O.ID=L.IDWROECD" & vbCrLf &
               "where L.IDWPTSDL7_15=" & IDWPTSDL3_15 & vbCrLf &
               "order by L.ID", "", "", "", SAFRecordSetType.rstStatic)

            With nlRows
                If Not .EOF Then
                    StartDOMElement(nlRow, domElemList, "tsd_L7_1bList", 2)

                    While Not .EOF
                        StartDOMElement(rowNodes, nlRow, "tsd_L7_1b", 3)

                        Fields = .Fields
                        For Each iField In Fields
                            sFieldName = iField.Name
                            If Left(sFieldName, 2) <> "ID" And sFieldName <> "SYS_FLAGS" Then
                                If Not IsEmptyValue(.Field(sFieldName)) Then
                                    Call AddDOMElement(rowNodes, mXMLFields(sFieldName), .Field(sFieldName), 4, iField.FType = SAFDataType.dtCurrency)
                                End If
                            End If
                        Next

                        EndDOMElement(rowNodes, 3)

                        .NextRec()
                    End While

                    EndDOMElement(nlRow, 2)
                End If
            End With

            nlRows = Nothing


            ' Reads the dividend rows of WPTSDL7_200_15, which are those with a non-zero
            ' c7250_Summa.
            nlRows = mSAFConnect.Parent.InitObject("select L.ID, C.RegNo as c7201_Regkood, C.Name as c7202_Nimi, left(C.Country,2) as c7203_RiikKood, O.Code as c7210_TuliKood" & vbCrLf &
               vbTab & ", L.c7220_Kpv, L.c7230_OsalusDiv, L.c7240_OsalusOmakap, L.c7250_Summa, L.c7260_VrTasutudTm, L.c7270_VrMaksustKasum, L.c7280_Mvt" & vbCrLf &
               "from WPTSDL7_200_15 L with (nolock)" & vbCrLf &
               "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
               "   inner join WROECD O with (nolock) on O.ID=L.IDWROECD" & vbCrLf &
               "where L.IDWPTSDL7_15=" & IDWPTSDL3_15 & vbCrLf &
               "   and L.c7250_Summa<>0" & vbCrLf &
               "order by L.ID", "", "", "", SAFRecordSetType.rstStatic)

            With nlRows
                If Not .EOF Then
                    StartDOMElement(nlRow, domElemList, "tsd_L7_2List", 2)

                    While Not .EOF
                        StartDOMElement(rowNodes, nlRow, "tsd_L7_2", 3)

                        Fields = .Fields
                        For Each iField In Fields
                            sFieldName = iField.Name
                            If Left(sFieldName, 2) <> "ID" And sFieldName <> "SYS_FLAGS" Then
                                If Not IsEmptyValue(.Field(sFieldName)) Then
                                    Call AddDOMElement(rowNodes, mXMLFields(sFieldName), .Field(sFieldName), 4, iField.FType = SAFDataType.dtCurrency)
                                End If
                            End If
                        Next

                        EndDOMElement(rowNodes, 3)

                        .NextRec()
                    End While

                    EndDOMElement(nlRow, 2)
                End If
            End With

            nlRows = Nothing


            ' Reads the same table again for loan rows with a non-zero loan sum, so a row with
            ' both sums set appears in both lists. Three of the aliases have no map entry.
            nlRows = mSAFConnect.Parent.InitObject("select L.ID, C.RegNo as c7201_Regkood, C.Name as c7202_Nimi, left(C.Country,2) as c7203_RiikKood, O.Code as c7210_TuliKood" & vbCrLf &
               vbTab & ", L.c7220_Kpv, L.c7211_TagastatudLaen as c7211_TagLaen, L.c7212_LaenuSumma as c7212_Summa, L.c7213_LaenuKuu as c7213_Kuu, L.c7214_LaenuAasta as c7214_Aasta, L.c7280_Mvt" & vbCrLf &
               "from WPTSDL7_200_15 L with (nolock)" & vbCrLf &
               "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
               "   inner join WROECD O with (nolock) on O.ID=L.IDWROECD" & vbCrLf &
               "where L.IDWPTSDL7_15=" & IDWPTSDL3_15 & vbCrLf &
               "   and L.c7212_LaenuSumma<>0" & vbCrLf &
               "order by L.ID", "", "", "", SAFRecordSetType.rstStatic)

            With nlRows
                If Not .EOF Then
                    StartDOMElement(nlRow, domElemList, "tsd_L7_2BList", 2)

                    While Not .EOF
                        StartDOMElement(rowNodes, nlRow, "tsd_L7_2B", 3)

                        Fields = .Fields
                        For Each iField In Fields
                            sFieldName = iField.Name
                            If Left(sFieldName, 2) <> "ID" And sFieldName <> "SYS_FLAGS" Then
                                If Not IsEmptyValue(.Field(sFieldName)) Then
                                    ' Uses the raw column name because several aliases here are
                                    ' missing from mXMLFields, and looking them up would raise.
                                    Call AddDOMElement(rowNodes, sFieldName, .Field(sFieldName), 4, iField.FType = SAFDataType.dtCurrency)
                                End If
                            End If
                        Next

                        EndDOMElement(rowNodes, 3)

                        .NextRec()
                    End While

                    EndDOMElement(nlRow, 2)
                End If
            End With

            nlRows = Nothing


            ' Like Info1, these rows are chosen by the document's year and month through WRTSD_15,
            ' not by header ID.
            nlRows = mSAFConnect.Parent.InitObject("select L.ID, C.RegNo as c7401_Regkood, C.Name as c7402_Nimi, left(C.Country,2) as c7403_RiikKood, L.*" & vbCrLf &
               "from WRTSD_15 R with (nolock)" & vbCrLf &
               "   inner join WRTSDL7_400_15 L with (nolock) on R.ID=L.IDWRTSD_15" & vbCrLf &
               "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
               "where R.YearNum=" & Year(dtDocDate) & " and R.MonthNum=" & Month(dtDocDate) & vbCrLf &
               "order by L.ID", "", "", "", SAFRecordSetType.rstStatic)

            With nlRows
                If Not .EOF Then
                    StartDOMElement(nlRow, domElemList, "tsd_L7_3List", 2)

                    While Not .EOF
                        StartDOMElement(rowNodes, nlRow, "tsd_L7_3", 3)

                        Fields = .Fields
                        For Each iField In Fields
                            sFieldName = iField.Name
                            If Left(sFieldName, 2) <> "ID" And sFieldName <> "SYS_FLAGS" Then
                                If Not IsEmptyValue(.Field(sFieldName)) Then
                                    Call AddDOMElement(rowNodes, mXMLFields(sFieldName), .Field(sFieldName), 4, iField.FType = SAFDataType.dtCurrency)
                                End If
                            End If
                        Next

                        EndDOMElement(rowNodes, 3)

                        .NextRec()
                    End While

                    EndDOMElement(nlRow, 2)
                End If
            End With

            nlRows = Nothing


            nlRows = mSAFConnect.Parent.InitObject("select L.ID, C.RegNo as c7501_Regkood, C.Name as c7502_Nimi, left(C.Country,2) as c7503_RiikKood, L.*" & vbCrLf &
               "from WRTSD_15 R with (nolock)" & vbCrLf &
               "   inner join WRTSDL7_500_15 L with (nolock) on R.ID=L.IDWRTSD_15" & vbCrLf &
               "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
               "where R.YearNum=" & Year(dtDocDate) & " and R.MonthNum=" & Month(dtDocDate) & vbCrLf &
               "order by L.ID", "", "", "", SAFRecordSetType.rstStatic)

            With nlRows
                If Not .EOF Then
                    StartDOMElement(nlRow, domElemList, "tsd_L7_4List", 2)

                    While Not .EOF
                        StartDOMElement(rowNodes, nlRow, "tsd_L7_4", 3)

                        Fields = .Fields
                        For Each iField In Fields
                            sFieldName = iField.Name
                            If Left(sFieldName, 2) <> "ID" And sFieldName <> "SYS_FLAGS" Then
                                If Not IsEmptyValue(.Field(sFieldName)) Then
                                    Call AddDOMElement(rowNodes, mXMLFields(sFieldName), .Field(sFieldName), 4, iField.FType = SAFDataType.dtCurrency)
                                End If
                            End If
                        Next

                        EndDOMElement(rowNodes, 3)

                        .NextRec()
                    End While

                    EndDOMElement(nlRow, 2)
                End If
            End With

            nlRows = Nothing


            nlRows = mSAFConnect.Parent.InitObject("select top 1 L.c7600_Kasum, L.c7610_Tulu, L.c7620_Kahjum, L.c7630_AvansTmKasum, L.c7640_AvansTm" & vbCrLf &
               "from WPTSDL7_15 L with (nolock)" & vbCrLf &
               "where L.IDWPTSD_15=" & IDWPTSD_15 & vbCrLf &
               vbTab & "and (L.c7600_Kasum<>0 or L.c7610_Tulu<>0 or L.c7620_Kahjum<>0 or L.c7630_AvansTmKasum<>0 or L.c7640_AvansTm<>0)", "", "", "", SAFRecordSetType.rstStatic)

            With nlRows
                If Not .EOF Then
                    ' The summary is written as one element holding the non-empty result fields.
                    StartDOMElement(rowNodes, domElemList, "tsd_L7_5", 2)

                    Fields = .Fields
                    For Each iField In Fields
                        sFieldName = iField.Name
                        If Left(sFieldName, 2) <> "ID" And sFieldName <> "SYS_FLAGS" Then
                            If Not IsEmptyValue(.Field(sFieldName)) Then
                                Call AddDOMElement(rowNodes, sFieldName, .Field(sFieldName), 4, iField.FType = SAFDataType.dtCurrency)
                            End If
                        End If
                    Next

                    EndDOMElement(rowNodes, 2)
                End If
            End With

            nlRows = Nothing

            EndDOMElement(domElemList, 1)

        End If

        ' Puts the root's closing tag on its own line after the last section.
        domElem.AppendChild(domOB.CreateTextNode(vbCrLf & vbTab))
        domElem.AppendChild(domOB.CreateTextNode(vbCrLf))

        ' Saves to the path the host supplied, replacing any existing file. The processing
        ' instruction becomes the XML declaration.
        domOB.Save(FileName)

        ' Clearing the text here means a later failure is reported only through Err.Description,
        ' or through the validation errors below.
        mErrText = ""

        Dim settings_init As XmlReaderSettings
        settings_init = New XmlReaderSettings()
        ' The schema is loaded from TSD_schema.xsd in the application folder. If that file is
        ' missing, the Add call raises and the export fails, although the XML has already been
        ' saved.
        settings_init.Schemas.Add("", My.Application.Info.DirectoryPath & "\TSD_schema.xsd")
        settings_init.ValidationType = ValidationType.Schema
        ' With a handler attached, schema problems are passed to ValidationEventHandler instead of
        ' being thrown, so the read loop runs to the end of the file.
        AddHandler settings_init.ValidationEventHandler, AddressOf ValidationEventHandler

        Dim reader_init As XmlReader
        reader_init = XmlReader.Create(FileName, settings_init)
        xmlValidationErrors = ""

        ' Parse the file to validate it against the schema.
        While (reader_init.Read())

        End While

        ' Perform required cleanup.
        reader_init.Close()

        ' Validation errors make the run report failure with the collected messages, even though
        ' the file stays on disk.
        If xmlValidationErrors <> "" Then
            mErrText = UIStrings.SStr(UIStrings.safStrings.str_ErrXML) & "!" & vbCrLf & vbCrLf & xmlValidationErrors
        End If

WritePersonList:
        '
        '  TSD listi teise faili lisamine
        '
        If TSDMode = "TSDPersons" Then
            ' The list file uses the export path with its last four characters replaced. For
            ' example, "C:\out\tsd.xml" becomes "C:\out\tsd.tsd".
            sFileName = Left(FileName, Len(FileName) - 4) & ".tsd"

            ' From here, errors do not jump. A failed write leaves its description in Err, which
            ' the cleanup block captures and reports.
            On Error Resume Next
            If System.IO.File.Exists(sFileName) Then
                ' Answering No keeps the generic failure text in mErrText, so the run is reported
                ' as failed.
                If mCallback.MsgBox(123, UIStrings.SStr(UIStrings.safStrings.msg_OverwriteFile), SAFMsgBoxStyle.YesNo Or SAFMsgBoxStyle.Question, "", "", 0) = SAFMsgBoxResult.No Then
                    GoTo LoadErr
                End If
            End If

            fileWriter = New IO.StreamWriter(sFileName)
            ' WriteLine adds one more CR LF after the last line's own, which re-import reads as an
            ' empty line and ignores.
            fileWriter.WriteLine(sPersonList)
            fileWriter.Close()
            mErrText = ""

        End If

' Reached by explicit jumps and by raised errors alike. Both continue at Cont.
LoadErr:
        GoTo Cont
        Resume
Cont:
        Dim sErr As String
        ' The description is read before On Error Resume Next, because that statement resets Err.
        sErr = Err.Description
        ' Failures during cleanup are ignored, so the deletes and the final report still run.
        On Error Resume Next
        domElem = Nothing : domOB = Nothing
        ' Closes a reader left open when the group import failed partway through a file. Closing
        ' an already closed reader again is harmless.
        If Not fileReader Is Nothing Then fileReader.Close()
        ' Both statements after Then are conditional, as in any single-line If.
        If Not mSAFObj Is Nothing Then mSAFObj.Filter = "" : mSAFObj = Nothing

        If TSDMode = "TSDGroup" Then
            ' Removes the L1 and L2 rows without a person link under every selected header, which
            ' includes those imported from the folder, so the imported rows stay in the database
            ' only for this export. The deletes run on success and on failure.
            mSAFConnect.ExecuteSQL("delete from WPTSDL1_15 where IDWPTSD_15 in (select T.ID from WPTSD_15 T where " & sAdditionalFilter & ") and IDWRPerson is null", SQLExecuteEnum.SQL_UPDATE)
            mSAFConnect.ExecuteSQL("delete from WPTSDL2_15 where IDWPTSD_15 in (select T.ID from WPTSD_15 T where " & sAdditionalFilter & ") and IDWRPerson is null", SQLExecuteEnum.SQL_UPDATE)
        End If

        ' Success requires no error text and no raised error.
        If mErrText = "" AndAlso sErr = "" Then
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, enuSAFNotifies.IN_FINISH, "", Nothing)
                If Not bSkipExport Then
                    mCallback.MsgBox(124, UIStrings.SStr(UIStrings.safStrings.msg_ExSuccess), SAFMsgBoxStyle.ok, "", "", 0)
                End If
            Else
                ' Without a callback, the host reads "OK" from the "Error" property.
                SAFServFunctions.ParamsValue(mProperties, "Error") = "OK"
            End If
        Else
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, enuSAFNotifies.IN_FINISH, " ", Nothing)
                mCallback.MsgBox(124, mErrText & vbCrLf & sErr, SAFMsgBoxStyle.Exclamation, "", "", 0)
            Else
                ' Without a callback, the host reads the failure text from the "Error" property.
                SAFServFunctions.ParamsValue(mProperties, "Error") = mErrText & vbCrLf & sErr
            End If
        End If

        ' Clears Err, so a handled error does not reach the caller's Err.
        Err.Clear()


    End Function

    ''' <summary>
    ''' Doubles apostrophes so the value stays inside its SQL quotes. For example, a'b becomes a''b.
    ''' </summary>
    Private Function SqlText(ByVal Value As String) As String
        SqlText = Replace(Value, "'", "''")
    End Function

    ''' <summary>
    ''' Returns the text unchanged when it parses as a number in the invariant culture, and 0 for
    ''' empty text. Anything else becomes NULL. Example: "12.50" stays, while "12,50" becomes NULL.
    ''' </summary>
    Private Function SqlNumber(ByVal Value As String) As String
        Dim dValue As Double
        If Value = "" Then Value = "0"
        If Double.TryParse(Value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, dValue) Then
            ' The original text is returned, not the parsed number, so a value such as "1e3"
            ' reaches SQL unchanged.
            SqlNumber = Value
        Else
            SqlNumber = "NULL"
        End If
    End Function

    ''' <summary>
    ''' Appends each schema message on its own line, prefixed with its severity.
    ''' </summary>
    Private Sub ValidationEventHandler(ByVal sender As Object, ByVal e As System.Xml.Schema.ValidationEventArgs)
        If e.Severity = System.Xml.Schema.XmlSeverityType.Error Then
            xmlValidationErrors &= vbCrLf & "ERROR:" & e.Message
        ElseIf e.Severity = System.Xml.Schema.XmlSeverityType.Warning Then
            xmlValidationErrors &= vbCrLf & "WARNING:" & e.Message
        End If
    End Sub
    ''' <summary>
    ''' Creates an attribute with the given value and sets it on the parent, replacing any attribute
    ''' of the same name.
    ''' </summary>
    Private Sub AddDOMAttribute(ByRef ParentNode As XmlElement, ByVal AttributeName As String, ByVal AttributeValue As String)
        Dim domAttr As XmlAttribute : domAttr = domOB.CreateAttribute(AttributeName)
        domAttr.Value = AttributeValue
        ParentNode.SetAttributeNode(domAttr)

        domAttr = Nothing
    End Sub
    ''' <summary>
    ''' Appends one indented child element holding a formatted value. Double, Decimal and Currency
    ''' values, and anything named FineRatePerDay, get two decimals with a dot. A zero becomes "0"
    ''' when forced and empty text otherwise. Dates become yyyy-mm-dd, and other values go through
    ''' CStr. Any error inside only drops the element.
    ''' </summary>
    Private Sub AddDOMElement(ByRef ParentNode As XmlElement, ByVal ElementName As String, ByVal ElementValue As Object, _
    Optional ByVal TabNum As Integer = 0, Optional ByVal ForceNumericValue As Boolean = False)

        Dim domElem As XmlElement
        ' Errors are handled locally and end the sub, so callers are never told that an element
        ' was lost.
        On Error GoTo SkipElement

        If TypeName(ElementValue) = "Currency" Or TypeName(ElementValue) = "Double" Or TypeName(ElementValue) = "Decimal" Or ElementName = "FineRatePerDay" Then

            ' A zero still produces an element; the only difference is empty text versus "0".
            If CDbl(ElementValue) = 0 Then
                If ForceNumericValue Then
                    ElementValue = "0"
                Else
                    ElementValue = ""
                End If
            Else
                If ElementName = "ItemAmount" Then
                    ' ItemAmount is rounded to four decimals, and trailing zeros are then dropped.
                    ' For example, 2.5 becomes "2.5000", then 2.5, then "2.5", with the locale's
                    ' decimal separator replaced by a dot.
                    ElementValue = Replace(CStr(CDbl(Vb6Format(ElementValue, "0.0000"))), Vb6Format(0, "."), ".")
                Else
                    ' Vb6Format(0, ".") supplies the locale's decimal separator to replace. For
                    ' example, 1234.5 in a comma locale becomes "1234,50" and then "1234.50".
                    ElementValue = Replace(Vb6Format(ElementValue, "0.00"), Vb6Format(0, "."), ".")
                End If
            End If
        ElseIf TypeName(ElementValue) = "Date" Then
            ' Pads the month and day to two digits. For example, 7 March 2015 becomes
            ' "2015-03-07".
            ElementValue = CStr(Year(CDate(ElementValue))) & "-" & _
                New String("0"c, 2 - Len(CStr(Month(CDate(ElementValue))))) & CStr(Month(CDate(ElementValue))) & "-" & _
                New String("0"c, 2 - Len(CStr(Day(CDate(ElementValue))))) & CStr(Day(CDate(ElementValue)))
        Else
            ElementValue = CStr(ElementValue)
        End If

        ' An empty E-mailAddress is left out entirely, with not even an indentation node.
        If ElementName = "E-mailAddress" AndAlso CStr(ElementValue) = "" Then
            Exit Sub
        End If

        ' The indentation node goes in before the element, so the element starts on a new line,
        ' indented TabNum tabs.
        ParentNode.AppendChild(domOB.CreateTextNode(vbCrLf & New String(vbTab, TabNum)))
        domElem = domOB.CreateElement(ElementName)
        ' Empty text leaves the element with no child node, so it is saved as an empty element.
        If CStr(ElementValue) <> "" Then
            domElem.InnerText = CStr(ElementValue)
        End If
        ParentNode.AppendChild(domElem)
        domElem = Nothing

' The indentation node may already have been appended when an error jumps here.
SkipElement:
        Exit Sub
        Resume
    End Sub
    ''' <summary>
    ''' Adds the indentation and a new empty element to the parent. ChildNode is ByRef, so the
    ''' caller's variable receives the new element for later AddDOMElement and EndDOMElement calls.
    ''' </summary>
    Private Sub StartDOMElement(ByRef ChildNode As XmlElement, ByRef ParentNode As XmlElement, ByVal ElementName As String, Optional ByVal TabNum As Integer = 0)
        ParentNode.AppendChild(domOB.CreateTextNode(vbCrLf & New String(vbTab, TabNum)))
        ChildNode = domOB.CreateElement(ElementName)
        ParentNode.AppendChild(ChildNode)
    End Sub
    ''' <summary>
    ''' A TabNum of 0 counts as False and adds no closing indentation. Because ChildNode is ByRef,
    ''' the caller's variable is set to Nothing, so it must be restarted before it is used again.
    ''' </summary>
    Private Sub EndDOMElement(ByRef ChildNode As XmlElement, Optional ByVal TabNum As Integer = 0)
        If TabNum Then ChildNode.AppendChild(domOB.CreateTextNode(vbCrLf & New String(vbTab, TabNum)))
        ChildNode = Nothing
    End Sub

    ''' <summary>
    ''' Reports whether reading the named field succeeds. An error jumps to NoField, and the
    ''' function keeps its default False.
    ''' </summary>
    Private Function FieldExists(ByRef SAFObj As ISAFObject, ByVal FieldName As String) As Boolean
        On Error GoTo NoField

        Dim v As Object

        v = SAFObj.Field(FieldName)

        FieldExists = True

        Exit Function

NoField:
    End Function
    Private Sub InitializeXMLFieldCollection()
        ' The map ignores case, so a lookup for "C1160_610" finds "c1160_610". Add raises on a
        ' duplicate key, which would stop the constructor.
        mXMLFields = New Dictionary(Of String, String)(System.StringComparer.OrdinalIgnoreCase)

        mXMLFields.Add("c1000_Kood", "c1000_Kood")
        mXMLFields.Add("c1010_Nimi", "c1010_Nimi")
        mXMLFields.Add("c1020_ValiKood", "c1020_ValiKood")
        mXMLFields.Add("c1030_Summa", "c1030_Summa")
        mXMLFields.Add("c1040_OtMaar", "c1040_OtMaar")
        mXMLFields.Add("c1050_RiikKood", "c1050_RiikKood")
        mXMLFields.Add("c1060_Smvm", "c1060_Smvm")
        mXMLFields.Add("c1070_TvpVah", "c1070_TvpVah")
        mXMLFields.Add("c1080_KuumVah", "c1080_KuumVah")
        mXMLFields.Add("c1090_KuumSuur", "c1090_KuumSuur")
        mXMLFields.Add("c1100_Sm", "c1100_Sm")
        mXMLFields.Add("c1110_Kp", "c1110_Kp")
        mXMLFields.Add("c1120_Tkvm", "c1120_Tkvm")
        mXMLFields.Add("c1130_Tk", "c1130_Tk")
        mXMLFields.Add("c1140_Ttk", "c1140_Ttk")
        mXMLFields.Add("c1160_610", "c1160_610")
        mXMLFields.Add("c1160_620", "c1160_620")
        mXMLFields.Add("c1160_630", "c1160_630")
        mXMLFields.Add("c1160_640", "c1160_640")
        mXMLFields.Add("c1170_Tm", "c1170_Tm")

        mXMLFields.Add("c1300_Kood", "c1300_Kood")
        mXMLFields.Add("c1310_Nimi", "c1310_Nimi")
        mXMLFields.Add("c1320_ValiKood", "c1320_ValiKood")
        mXMLFields.Add("c1330_Summa", "c1330_Summa")
        mXMLFields.Add("c1340_Aasta", "c1340_Aasta")
        mXMLFields.Add("c1350_Kuu", "c1350_Kuu")
        mXMLFields.Add("c1360_Pohjus", "c1360_Pohjus")
        mXMLFields.Add("c1370_Smvm", "c1370_Smvm")
        mXMLFields.Add("c1380_SmvmVah", "c1380_SmvmVah")
        mXMLFields.Add("c1390_SmvmSuur", "c1390_SmvmSuur")
        mXMLFields.Add("c1400_SmvmSk", "c1400_SmvmSk")
        mXMLFields.Add("c1410_Sm", "c1410_Sm")
        mXMLFields.Add("c1420_Kp", "c1420_Kp")
        mXMLFields.Add("c1430_Tkvm", "c1430_Tkvm")
        mXMLFields.Add("c1440_Tk", "c1440_Tk")
        mXMLFields.Add("c1450_Ttk", "c1450_Ttk")
        mXMLFields.Add("c1460_TuliKood", "c1460_TuliKood")
        mXMLFields.Add("c1470_Summa", "c1470_Summa")
        mXMLFields.Add("c1480_Tm", "c1480_Tm")

        mXMLFields.Add("c2000_Kood", "c2000_Kood")
        mXMLFields.Add("c2010_Nimi", "c2010_Nimi")
        mXMLFields.Add("c2020_RiikKood", "c2020_RiikKood")
        mXMLFields.Add("c2030_ValiKood", "c2030_ValiKood")
        mXMLFields.Add("c2040_Summa", "c2040_Summa")
        mXMLFields.Add("c2050_OtMaar", "c2050_OtMaar")
        mXMLFields.Add("c2060_RiikKood", "c2060_RiikKood")
        mXMLFields.Add("c2070_Smvm", "c2070_Smvm")
        mXMLFields.Add("c2080_TvpVah", "c2080_TvpVah")
        mXMLFields.Add("c2090_KuumVah", "c2090_KuumVah")
        mXMLFields.Add("c2100_KuumSuur", "c2100_KuumSuur")
        mXMLFields.Add("c2110_Sm", "c2110_Sm")
        mXMLFields.Add("c2120_Tkvm", "c2120_Tkvm")
        mXMLFields.Add("c2130_Tk", "c2130_Tk")
        mXMLFields.Add("c2140_Ttk", "c2140_Ttk")
        mXMLFields.Add("c2150_Tmvm", "c2150_Tmvm")
        mXMLFields.Add("c2160_TmMaar", "c2160_TmMaar")
        mXMLFields.Add("c2170_Tm", "c2170_Tm")

        mXMLFields.Add("c2300_Kood", "c2300_Kood")
        mXMLFields.Add("c2310_Nimi", "c2310_Nimi")
        mXMLFields.Add("c2320_ValiKood", "c2320_ValiKood")
        mXMLFields.Add("c2330_Summa", "c2330_Summa")
        mXMLFields.Add("c2340_Aasta", "c2340_Aasta")
        mXMLFields.Add("c2350_Kuu", "c2350_Kuu")
        mXMLFields.Add("c2360_Pohjus", "c2360_Pohjus")
        mXMLFields.Add("c2370_Smvm", "c2370_Smvm")
        mXMLFields.Add("c2380_SmvmVah", "c2380_SmvmVah")
        mXMLFields.Add("c2390_SmvmSuur", "c2390_SmvmSuur")
        mXMLFields.Add("c2400_SmvmSk", "c2400_SmvmSk")
        mXMLFields.Add("c2410_Sm", "c2410_Sm")
        mXMLFields.Add("c2420_Tkvm", "c2420_Tkvm")
        mXMLFields.Add("c2430_Tk", "c2430_Tk")
        mXMLFields.Add("c2440_Ttk", "c2440_Ttk")
        mXMLFields.Add("c2450_Tmvm", "c2450_Tmvm")
        mXMLFields.Add("c2460_TmMaar", "c2460_TmMaar")
        mXMLFields.Add("c2470_Tm", "c2470_Tm")

        ' TSD06 - L3
        mXMLFields.Add("c3000_VKasum", "c3000_VKasum")
        mXMLFields.Add("c3010_Mv", "c3010_Mv")
        mXMLFields.Add("c3020_RiikKood", "c3020_RiikKood")
        mXMLFields.Add("c3200_VKokku", "c3200_VKokku")
        mXMLFields.Add("c3210_MKokku", "c3210_MKokku")
        mXMLFields.Add("c3220_VAlgjaak", "c3220_VAlgjaak")
        mXMLFields.Add("c3230_VabaV", "c3230_VabaV")
        mXMLFields.Add("c3240_MAlgjaak", "c3240_MAlgjaak")
        mXMLFields.Add("c3250_VabaM", "c3250_VabaM")
        mXMLFields.Add("c3260_MvKasumV", "c3260_MvKasumV")
        mXMLFields.Add("c3270_MKasum", "c3270_MKasum")
        mXMLFields.Add("c3280_Tm", "c3280_Tm")
        mXMLFields.Add("c3290_MaTmM", "c3290_MaTmM")
        mXMLFields.Add("c3300_TmEj", "c3300_TmEj")
        mXMLFields.Add("c3310_VJaak", "c3310_VJaak")
        mXMLFields.Add("c3320_MJaak", "c3320_MJaak")
        mXMLFields.Add("c3350_Tm", "c3350_Tm")
        mXMLFields.Add("c3405_YVKokku", "c3405_YVKokku")
        mXMLFields.Add("c3505_YMKokku", "c3505_YMKokku")
        mXMLFields.Add("c3605_YVmKokku", "c3605_YVmKokku")

        mXMLFields.Add("c3030_KoodE", "c3030_KoodE")
        mXMLFields.Add("c3040_KoodR", "c3040_KoodR")
        mXMLFields.Add("c3050_Nimi", "c3050_Nimi")
        mXMLFields.Add("c3060_RiikKood", "c3060_RiikKood")
        mXMLFields.Add("c3070_Kpv", "c3070_Kpv")
        mXMLFields.Add("c3080_TuliKood", "c3080_TuliKood")
        mXMLFields.Add("c3090_DSo", "c3090_DSo")
        mXMLFields.Add("c3100_OvSo", "c3100_OvSo")
        mXMLFields.Add("c3110_VM", "c3110_VM")
        mXMLFields.Add("c3120_Tulu", "c3120_Tulu")
        mXMLFields.Add("c3130_KpTm", "c3130_KpTm")
        mXMLFields.Add("c3140_KinnitusTun", "c3140_KinnitusTun")
        mXMLFields.Add("c3150_TmMm", "c3150_TmMm")
        mXMLFields.Add("c3160_Vs", "c3160_Vs")
        mXMLFields.Add("c3170_Nt", "c3170_Nt")
        mXMLFields.Add("c3401_Kood", "c3401_Kood")
        mXMLFields.Add("c3402_Nimi", "c3402_Nimi")
        mXMLFields.Add("c3403_Kpv", "c3403_Kpv")
        mXMLFields.Add("c3404_YV", "c3404_YV")
        mXMLFields.Add("c3501_Kood", "c3501_Kood")
        mXMLFields.Add("c3502_Nimi", "c3502_Nimi")
        mXMLFields.Add("c3503_Kpv", "c3503_Kpv")
        mXMLFields.Add("c3504_YM", "c3504_YM")
        mXMLFields.Add("c3601_Kood", "c3601_Kood")
        mXMLFields.Add("c3602_Nimi", "c3602_Nimi")
        mXMLFields.Add("c3603_Kpv", "c3603_Kpv")
        mXMLFields.Add("c3604_YVm", "c3604_YVm")
        mXMLFields.Add("c3810_AntudLaen", "c3810_AntudLaen")
        mXMLFields.Add("c3820_TmKe", "c3820_TmKe")
        mXMLFields.Add("c3900_Kasum", "c3900_Kasum")
        mXMLFields.Add("c3910_MvKasum", "c3910_MvKasum")
        mXMLFields.Add("c3920_Kahjum", "c3920_Kahjum")
        mXMLFields.Add("c3930_AvansTmKasum", "c3930_AvansTmKasum")
        mXMLFields.Add("c3940_AvansTm", "c3940_AvansTm")

        ' TSD06 - L4
        mXMLFields.Add("c4000_ElKulu", "c4000_ElKulu")
        mXMLFields.Add("c4010_KiKulu", "c4010_KiKulu")
        mXMLFields.Add("c4020_LaKulu", "c4020_LaKulu")
        mXMLFields.Add("c4030_Is", "c4030_Is")
        mXMLFields.Add("c4040_Ts", "c4040_Ts")
        mXMLFields.Add("c4050_Mv", "c4050_Mv")
        mXMLFields.Add("c4060_SoLaen", "c4060_SoLaen")
        mXMLFields.Add("c4061_TuruIntr", "c4061_TuruIntr")
        mXMLFields.Add("c4062_LaenIntr", "c4062_LaenIntr")
        mXMLFields.Add("c4070_AllaTh", "c4070_AllaTh")
        mXMLFields.Add("c4071_Th", "c4071_Th")
        mXMLFields.Add("c4072_Rh", "c4072_Rh")
        mXMLFields.Add("c4080_OoTulu", "c4080_OoTulu")
        mXMLFields.Add("c4081_OoTh", "c4081_OoTh")
        mXMLFields.Add("c4082_ORh", "c4082_ORh")
        mXMLFields.Add("c4083_Op", "c4083_Op")
        mXMLFields.Add("c4090_YleTh", "c4090_YleTh")
        mXMLFields.Add("c4091_Rh", "c4091_Rh")
        mXMLFields.Add("c4092_Th", "c4092_Th")
        mXMLFields.Add("c4100_LoobuRn", "c4100_LoobuRn")
        mXMLFields.Add("c4110_KoKulu", "c4110_KoKulu")
        mXMLFields.Add("c4120_TeKulu", "c4120_TeKulu")
        mXMLFields.Add("c4130_MEs", "c4130_MEs")
        mXMLFields.Add("c4140_EsSumma", "c4140_EsSumma")
        mXMLFields.Add("c4150_EiTm", "c4150_EiTm")
        mXMLFields.Add("c4160_EiSm", "c4160_EiSm")
        mXMLFields.Add("c4170_TmEj", "c4170_TmEj")
        mXMLFields.Add("c4180_Sm", "c4180_Sm")
        mXMLFields.Add("c4181_SmEs", "c4181_SmEs")

        ' TSD06 - L5
        mXMLFields.Add("c5000_Ki", "c5000_Ki")
        mXMLFields.Add("c5010_IKiKuu", "c5010_IKiKuu")
        mXMLFields.Add("c5020_IKiAasta", "c5020_IKiAasta")
        mXMLFields.Add("c5030_IIsmv", "c5030_IIsmv")
        mXMLFields.Add("c5040_IKasSumma", "c5040_IKasSumma")
        mXMLFields.Add("c5050_10Prots", "c5050_10Prots")
        mXMLFields.Add("c5060_IMs", "c5060_IMs")
        mXMLFields.Add("c5070_ITm", "c5070_ITm")
        mXMLFields.Add("c5080_ITasTm", "c5080_ITasTm")
        mXMLFields.Add("c5090_ITagTm", "c5090_ITagTm")
        mXMLFields.Add("c5100_KyKuluKuu", "c5100_KyKuluKuu")
        mXMLFields.Add("c5110_KyKuluAasta", "c5110_KyKuluAasta")
        mXMLFields.Add("c5120_KyIsmv", "c5120_KyIsmv")
        mXMLFields.Add("c5130_KyTm", "c5130_KyTm")
        mXMLFields.Add("c5140_KyTasTm", "c5140_KyTasTm")
        mXMLFields.Add("c5150_KyTagTm", "c5150_KyTagTm")
        mXMLFields.Add("c5160_TasTmEj", "c5160_TasTmEj")
        mXMLFields.Add("c5170_TagTmEj", "c5170_TagTmEj")
        mXMLFields.Add("c5180_MaKi", "c5180_MaKi")
        mXMLFields.Add("c5190_TmEj", "c5190_TmEj")

        ' TSD06 - L6
        mXMLFields.Add("c6000_TVahe", "c6000_TVahe")
        mXMLFields.Add("c6010_Trsr", "c6010_Trsr")
        mXMLFields.Add("c6011_ETrsr", "c6011_ETrsr")
        mXMLFields.Add("c6020_Intr", "c6020_Intr")
        mXMLFields.Add("c6021_EIntr", "c6021_EIntr")
        mXMLFields.Add("c6030_Kvara", "c6030_Kvara")
        mXMLFields.Add("c6040_Kkt", "c6040_Kkt")
        mXMLFields.Add("c6041_EKkt", "c6041_EKkt")
        mXMLFields.Add("c6050_Pistis", "c6050_Pistis")
        mXMLFields.Add("c6060_Lm", "c6060_Lm")
        mXMLFields.Add("c6070_PdokVm", "c6070_PdokVm")
        mXMLFields.Add("c6080_KvmMuu", "c6080_KvmMuu")
        mXMLFields.Add("c6090_Vpk", "c6090_Vpk")
        mXMLFields.Add("c6100_Osk", "c6100_Osk")
        mXMLFields.Add("c6110_Kahj", "c6110_Kahj")
        mXMLFields.Add("c6120_Laen", "c6120_Laen")
        mXMLFields.Add("c6130_KrKah", "c6130_KrKah")
        mXMLFields.Add("c6140_MsVhnd", "c6140_MsVhnd")
        mXMLFields.Add("c6150_SumKokku", "c6150_SumKokku")
        mXMLFields.Add("c6160_Tasutav", "c6160_Tasutav")
        mXMLFields.Add("c6170_Tagast", "c6170_Tagast")
        mXMLFields.Add("c6141_Kuu", "c6141_Kuu")
        mXMLFields.Add("c6142_Aasta", "c6142_Aasta")
        mXMLFields.Add("c6143_Summa", "c6143_Summa")

        mXMLFields.Add("c6200_Kood", "c6200_Kood")
        mXMLFields.Add("c6210_Nimi", "c6210_Nimi")
        mXMLFields.Add("c6220_RiikKood", "c6220_RiikKood")
        mXMLFields.Add("c6230_MSumma", "c6230_MSumma")

        ' TSD06 - L7
        mXMLFields.Add("c7010_VmMaksust", "c7010_VmMaksust")
        ' The only entry whose element name differs from its column name: the c7012_VmKeSumma
        ' column is written as c7012_VmKeSum.
        mXMLFields.Add("c7012_VmKeSumma", "c7012_VmKeSum")
        mXMLFields.Add("c7020_OmakapSmEnne2015", "c7020_OmakapSmEnne2015")
        mXMLFields.Add("c7030_OmakapSm", "c7030_OmakapSm")
        mXMLFields.Add("c7040_OmakapSmKokku", "c7040_OmakapSmKokku")
        mXMLFields.Add("c7050_OmakapSmKorrig", "c7050_OmakapSmKorrig")
        mXMLFields.Add("c7060_OmakapVm", "c7060_OmakapVm")
        mXMLFields.Add("c7070_OmakapValjamaksmata", "c7070_OmakapValjamaksmata")
        mXMLFields.Add("c7080_VmYleSmMaksust", "c7080_VmYleSmMaksust")

        mXMLFields.Add("c7160_VrTasutudTm", "c7160_VrTasutudTm")
        mXMLFields.Add("c7170_VrTasutudTmKorrig", "c7170_VrTasutudTmKorrig")
        mXMLFields.Add("c7180_VrVahendus", "c7180_VrVahendus")
        mXMLFields.Add("c7190_VrVmTmKasutamata", "c7190_VrVmTmKasutamata")
        mXMLFields.Add("c7200_TasutavTm", "c7200_TasutavTm")

        mXMLFields.Add("c7290_MvVm", "c7290_MvVm")
        mXMLFields.Add("c7300_MvVmKorrig", "c7300_MvVmKorrig")
        mXMLFields.Add("c7310_MvVmDiv", "c7310_MvVmDiv")
        mXMLFields.Add("c7320_MvVmOmakap", "c7320_MvVmOmakap")
        mXMLFields.Add("c7330_MvVmKasutamata", "c7330_MvVmKasutamata")

        mXMLFields.Add("c7101_Regkood", "c7101_Regkood")
        mXMLFields.Add("c7102_Nimi", "c7102_Nimi")
        mXMLFields.Add("c7103_RiikKood", "c7103_RiikKood")
        mXMLFields.Add("c7110_TuliKood", "c7110_TuliKood")
        mXMLFields.Add("c7120_Kpv", "c7120_Kpv")
        mXMLFields.Add("c7130_VrSumma", "c7130_VrSumma")
        mXMLFields.Add("c7140_VrTasutudTm", "c7140_VrTasutudTm")
        mXMLFields.Add("c7150_KohustVahendSumma", "c7150_KohustVahendSumma")

        mXMLFields.Add("c7201_Regkood", "c7201_Regkood")
        mXMLFields.Add("c7202_Nimi", "c7202_Nimi")
        mXMLFields.Add("c7203_RiikKood", "c7203_RiikKood")
        mXMLFields.Add("c7210_TuliKood", "c7210_TuliKood")
        mXMLFields.Add("c7220_Kpv", "c7220_Kpv")
        mXMLFields.Add("c7230_OsalusDiv", "c7230_OsalusDiv")
        mXMLFields.Add("c7240_OsalusOmakap", "c7240_OsalusOmakap")
        mXMLFields.Add("c7250_Summa", "c7250_Summa")
        mXMLFields.Add("c7260_VrTasutudTm", "c7260_VrTasutudTm")
        mXMLFields.Add("c7270_VrMaksustKasum", "c7270_VrMaksustKasum")
        mXMLFields.Add("c7280_Mvt", "c7280_Mvt")

        mXMLFields.Add("c7401_Regkood", "c7401_Regkood")
        mXMLFields.Add("c7402_Nimi", "c7402_Nimi")
        mXMLFields.Add("c7403_RiikKood", "c7403_RiikKood")
        mXMLFields.Add("c7410_AyhSmYleVm", "c7410_AyhSmYleVm")
        mXMLFields.Add("c7420_PtkSmYleVm", "c7420_PtkSmYleVm")
        mXMLFields.Add("c7430_AyhVrTasutudTm", "c7430_AyhVrTasutudTm")
        mXMLFields.Add("c7440_PtkVrTasutudTm", "c7440_PtkVrTasutudTm")
        mXMLFields.Add("c7450_AyhVmt", "c7450_AyhVmt")
        mXMLFields.Add("c7460_PtkVmt", "c7460_PtkVmt")

        mXMLFields.Add("c7501_Regkood", "c7501_Regkood")
        mXMLFields.Add("c7502_Nimi", "c7502_Nimi")
        mXMLFields.Add("c7503_RiikKood", "c7503_RiikKood")
        mXMLFields.Add("c7510_AyhSm", "c7510_AyhSm")
        mXMLFields.Add("c7520_PtkSm", "c7520_PtkSm")
        mXMLFields.Add("c7530_AyhVrTasutudTm", "c7530_AyhVrTasutudTm")
        mXMLFields.Add("c7540_PtkVrTasutudTm", "c7540_PtkVrTasutudTm")
        mXMLFields.Add("c7550_AyhVmt", "c7550_AyhVmt")
        mXMLFields.Add("c7560_PtkVmt", "c7560_PtkVmt")
        mXMLFields.Add("c7600_Kasum", "c7600_Kasum")
        mXMLFields.Add("c7610_Tulu", "c7610_Tulu")
        mXMLFields.Add("c7620_Kahjum", "c7620_Kahjum")
        mXMLFields.Add("c7630_AvansTmKasum", "c7630_AvansTmKasum")
        mXMLFields.Add("c7640_AvansTm", "c7640_AvansTm")
        mXMLFields.Add("_Summa", "_Summa")
    End Sub

    ''' <summary>
    ''' Import is not supported; the call does nothing and returns Nothing.
    ''' </summary>
    Public Function ImportData(SAFConnect As ISAFConnect, FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ImportData
        Return Nothing
    End Function

    ''' <summary>
    ''' An empty mask offers no files to import.
    ''' </summary>
    Public ReadOnly Property ImportFileMask As String Implements SAFPluginNET.ISAFImportExportNET.ImportFileMask
        Get
            Return ""
        End Get
    End Property

    Public Property IsNETPlugin As Boolean Implements SAFPluginNET.ISAFImportExportNET.IsNETPlugin

    Public Property Mode As String Implements SAFPluginNET.ISAFImportExportNET.Mode

    ''' <summary>
    ''' Treats empty and zero values as empty. Strings count only when they are "" or "0", so "0.00"
    ''' as text is kept. Other values count when their text parses as a number equal to zero; for
    ''' example, Decimal 0.00 is empty. A date's text does not parse, so a date is never empty.
    ''' </summary>
    Private Function IsEmptyValue(val As Object) As Boolean
        Dim sval As String = Convert.ToString(val)
        IsEmptyValue = False
        If TypeName(val) = "String" Then
            If sval = "" Or sval = "0" Then
                Return True
            End If
        Else
            If Double.TryParse(sval, 0) Then
                If CDbl(val) = 0 Then
                    Return True
                End If
            End If
        End If
    End Function

End Class
