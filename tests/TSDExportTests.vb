''' <summary>Records each message and gives the set answer to questions.</summary>
Public Class RecordingCallback
    Implements ISAFCallback

    ''' <summary>
    ''' Every MsgBox prompt is kept in call order. The tests compare whole sequences, so one extra
    ''' or missing message fails them.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' The default of No refuses any Yes/No question. The overwrite test relies on this to keep the
    ''' old person list.
    ''' </summary>
    Public Answer As SAFMsgBoxResult = SAFMsgBoxResult.No

    ''' <summary>
    ''' Notify calls are ignored, so the tests can check only what goes through MsgBox.
    ''' </summary>
    Public Sub Notify(ID As Integer, Notify As enuSAFNotifies, Text As String, Value As Object) Implements ISAFCallback.Notify
    End Sub

    Public Function MsgBox(ID As Integer, Prompt As String, Buttons As SAFMsgBoxStyle, Title As String, HelpFile As String, Context As Integer) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
        Messages.Add(Prompt)
        Return Answer
    End Function
End Class

''' <summary>
''' Exports through the host stand-in as its Main does: saf.sql and sample.sql in its database,
''' then each test's own rows.
''' </summary>
Public Class TSDExportTests
    ''' <summary>
    ''' xUnit creates a new instance of the test class for each test. Each test therefore gets its
    ''' own random temp folder, in-memory database and callback.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly FileName As String = Path.Combine(Folder, "tsd.xml")
    Private ReadOnly Connect As New SAFConnect()
    Private ReadOnly Callback As New RecordingCallback()
    ''' <summary>
    ''' The expected outcome texts come from SStr itself, so a change to a message text does not
    ''' break the comparisons.
    ''' </summary>
    Private ReadOnly Success As String = UIStrings.SStr(UIStrings.safStrings.msg_ExSuccess)
    ''' <summary>
    ''' The failure prompt is the export error text followed by a line break. The tests compare it
    ''' with exact equality, so the vbCrLf must stay.
    ''' </summary>
    Private ReadOnly Failure As String = UIStrings.SStr(UIStrings.safStrings.str_ExpDataError) & vbCrLf

    ''' <summary>
    ''' The scripts are read from the test assembly's base folder, so saf.sql and sample.sql must be
    ''' copied there. saf.sql runs first, then sample.sql.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Folder)
        For Each Script As String In {"saf.sql", "sample.sql"}
            Connect.RunScript(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Script)))
        Next
    End Sub

    ''' <summary>
    ''' A single header is passed as a plain Integer, as Main does for one ID, and the default
    ''' selects header 1. When no file exists, an empty document comes back, so later XPath queries
    ''' find nothing instead of throwing. A file left by an earlier export in the same test would be
    ''' loaded again.
    ''' </summary>
    Private Function Export(Optional Selection As Object = 1) As XmlDocument
        Program.Export(Connect, Callback, FileName, Selection)
        Dim Doc As New XmlDocument()
        If File.Exists(FileName) Then Doc.Load(FileName)
        Return Doc
    End Function

    ''' <summary>
    ''' XPath 1.0 returns node-sets in document order, even for a "|" union. The expected arrays
    ''' therefore follow the element order of the written file, not the order of the query terms.
    ''' </summary>
    Private Function Texts(Doc As XmlDocument, XPath As String) As String()
        Return Doc.SelectNodes(XPath).Cast(Of XmlNode)().Select(Function(N) N.InnerText).ToArray()
    End Function

    ''' <summary>
    ''' The delete removes every option with that name for any user or section. A second call
    ''' therefore replaces the value. The insert uses user 1 and section 'Wages', which is what
    ''' GetUserOption is asked for with the default UserID of 1.
    ''' </summary>
    Private Sub SetOption(Name As String, Value As String)
        Using Command As New SqliteCommand("delete from Options where Name=@Name; insert into Options (UserID, Section, Name, Value) values (1, 'Wages', @Name, @Value)", Connect.Connection)
            Command.Parameters.AddWithValue("@Name", Name)
            Command.Parameters.AddWithValue("@Value", Value)
            Command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>A second header, for October, with the rows of the test.</summary>
    Private Sub AddOctoberHeader(Rows As String)
        ' The rows are appended after the semicolon, so the header and its rows run as one script.
        ' An empty Rows string adds only the header.
        Connect.RunScript("insert into WPTSD_15 (ID, DocDate, c110_Tm) values (2, '2026-10-31', 10);" & Rows)
    End Sub

    <Fact>
    Public Sub StandardExportWritesEverySectionAndValidates()
        Dim Doc As XmlDocument = Export()

        ' Exactly one message, the success prompt, means no question or error was shown on the
        ' way.
        Assert.Equal({Success}, Callback.Messages)
        ' The filter takes regKood, c108_Aasta, c109_Kuu and every top-level element whose name
        ' starts with c11, in file order.
        Assert.Equal({"10000001", "2026", "11", "500.00", "12.50", "990.00", "48.00", "20.00", "1570.50"},
                     Texts(Doc, "/tsd_vorm/*[self::regKood or self::c108_Aasta or self::c109_Kuu or starts-with(name(), 'c11')]"))
        Assert.Equal({"0.1666667"}, Texts(Doc, "//tsd_Inf1_0/c13080_Osatahtsus"))
        Assert.Equal({"Partner Oy", "Mari Tamm"}, Texts(Doc, "//tsd_Inf1_1/c13020_Nimi"))
        Assert.Equal({"38001010001", "39002020002"}, Texts(Doc, "//tsd_L1_A_Isik/c1000_Kood"))
        Assert.Equal({"100.00"}, Texts(Doc, "//tsd_L1_B_Mvt/c1470_Summa"))
        Assert.Equal({"176.00"}, Texts(Doc, "//tsd_L2_A_Vm/c2170_Tm"))
        Assert.Equal({"16.50"}, Texts(Doc, "//tsd_L2_B_Vm/c2410_Sm"))
        Assert.Equal({"300.00", "200.00", "100.00"}, Texts(Doc, "//tsd_L3_4_A/c3404_YV | //tsd_L3_4_B/c3504_YM | //tsd_L3_4_C/c3604_YVm"))
        Assert.Equal({"100.00"}, Texts(Doc, "//tsd_L3_6/c3900_Kasum"))
        Assert.Equal({"50.00", "12.50"}, Texts(Doc, "//tsd_L4_0/*"))
        Assert.Equal({"30.00"}, Texts(Doc, "//tsd_L6_1/c6143_Summa"))
        Assert.Equal({"400.00"}, Texts(Doc, "//tsd_L7_0/c7012_VmKeSum"))
        Assert.Equal({"150.00"}, Texts(Doc, "//tsd_L7_2B/c7212_Summa"))
        Assert.Equal({"60.00", "80.00", "50.00"}, Texts(Doc, "//tsd_L7_3/c7410_AyhSmYleVm | //tsd_L7_4/c7510_AyhSm | //tsd_L7_5/c7600_Kasum"))
    End Sub

    <Fact>
    Public Sub DeclarationThatBreaksTheSchemaIsSavedAndReported()
        ' This adds a type 'D' L3 row to header 1. The export must still write its tsd_L3_4_D
        ' element and then report the schema error.
        Connect.RunScript("insert into WPTSDL3_3_15 (IDWPTSDL3_15, Type, IDGRCompany, c3x03_Kpv, c3x04) values (1, 'D', 2, '2026-11-10', 5)")

        Dim Doc As XmlDocument = Export()

        Assert.Single(Doc.SelectNodes("//tsd_L3_4_DList/tsd_L3_4_D"))
        Dim Message As String = Assert.Single(Callback.Messages)
        ' The single message is the schema error text plus "!", followed by validator output that
        ' contains "ERROR:" and the offending list element's name.
        Assert.StartsWith(UIStrings.SStr(UIStrings.safStrings.str_ErrXML) & "!", Message)
        Assert.Contains("ERROR:", Message)
        Assert.Contains("tsd_L3_4_DList", Message)
    End Sub

    <Fact>
    Public Sub GroupExportAddsTheRowsOfTheFolderFiles()
        Dim GroupFolder As String = Path.Combine(Folder, "group")
        Directory.CreateDirectory(GroupFolder)
        ' The group file is tab-separated, with one CRLF-ended row per line. An #L1 row has 21
        ' fields and an #L2 row has 19, the same layout the person-list export writes.
        File.WriteAllText(Path.Combine(GroupFolder, "branch.tsd"),
            "#L1" & vbTab & "49001010003" & vbTab & "Imported Person" & vbTab & "10" & vbTab & "1000" & vbTab & "1" & vbTab & "EE" & vbTab & "1000" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "330" & vbTab & "20" & vbTab & "0" & vbTab & "16" & vbTab & "8" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "130.4" & vbCrLf &
            "#L2" & vbTab & "49001010003" & vbTab & "Imported Person" & vbTab & "FI" & vbTab & "120" & vbTab & "500" & vbTab & "1" & vbTab & "FI" & vbTab & "500" & vbTab & "" & vbTab & "0" & vbTab & "0" & vbTab & "165" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "22" & vbTab & "110" & vbCrLf)
        SetOption("TSDExportType", "TSDGroup")
        SetOption("TSDFolder", GroupFolder)

        Dim Doc As XmlDocument = Export()
        ' Totals: 500 + 130.4 + 110, 990 + 330 + 165, 48 + 16 + 8, 20 + 20.
        Dim Totals() As String = {"740.40", "12.50", "1485.00", "72.00", "40.00", "2349.90"}

        Assert.Equal({Success}, Callback.Messages)
        ' Only the six c11 fields are checked here, because regKood, year and month do not change
        ' when rows are imported.
        Assert.Equal(Totals, Texts(Doc, "/tsd_vorm/*[starts-with(name(), 'c11')]"))
        Assert.Equal({"130.40"}, Texts(Doc, "//tsd_L1_A_Isik[c1000_Kood='49001010003']//c1170_Tm"))
        Assert.Equal({"110.00"}, Texts(Doc, "//tsd_L2_A_Isik[c2000_Kood='49001010003']//c2170_Tm"))
        ' A branch.tsd.old file must exist in the group folder after the import.
        Assert.True(File.Exists(Path.Combine(GroupFolder, "branch.tsd.old")))

        ' A second run, over two headers, imports the file again under each and removes every imported row.
        AddOctoberHeader("")
        Callback.Messages.Clear()
        Doc = Export(New Integer() {1, 2})
        Assert.Equal({Success}, Callback.Messages)
        Assert.Equal(Totals, Texts(Doc, "/tsd_vorm/*[starts-with(name(), 'c11')]"))
        ' SQLite returns count(*) as a 64-bit integer, and Field hands back the reader's value
        ' unchanged, so the expected value is 0L rather than 0. Zero rows with a null IDWRPerson
        ' means no imported row was left behind.
        Assert.Equal(0L, Connect.InitObject("select (select count(*) from WPTSDL1_15 where IDWRPerson is null) + (select count(*) from WPTSDL2_15 where IDWRPerson is null) as N", "", "", "", SAFRecordSetType.rstStatic).Field("N"))

        ' The folder was never created. The export must show folder-not-found and then the general
        ' failure text, in that order.
        SetOption("TSDFolder", Path.Combine(Folder, "missing"))
        Callback.Messages.Clear()
        Export()
        Assert.Equal({UIStrings.SStr(UIStrings.safStrings.msg_FolderNotFound), Failure}, Callback.Messages)
    End Sub

    <Fact>
    Public Sub SelectionChoosesTheHeadersAndTheRefresh()
        AddOctoberHeader("")
        Dim Plugin As SAFPluginNET.ISAFImportExportNET

        Plugin = Program.Export(Connect, Callback, FileName, New Integer() {1, 2})
        ' For a two-header array, no Refresh property is set at all, so ParamsValue gives Nothing.
        Assert.Null(SAFServFunctions.ParamsValue(Plugin.Properties, "Refresh"))
        Plugin = Program.Export(Connect, Callback, FileName, New Integer() {2})
        ' A one-element array and a plain Integer (next) both give "RefreshCurrent".
        Assert.Equal("RefreshCurrent", SAFServFunctions.ParamsValue(Plugin.Properties, "Refresh"))
        Plugin = Program.Export(Connect, Callback, FileName, 1)
        Assert.Equal("RefreshCurrent", SAFServFunctions.ParamsValue(Plugin.Properties, "Refresh"))
        Assert.Equal({Success, Success, Success}, Callback.Messages)

        ' The file is deleted first so that the File.Exists check shows only the outcome of the
        ' Nothing selection. That export must fail and write no file.
        File.Delete(FileName)
        Program.Export(Connect, Callback, FileName, Nothing)
        Assert.Equal(Failure, Callback.Messages.Last())
        Assert.False(File.Exists(FileName))
    End Sub

    <Fact>
    Public Sub L1RowsAreGroupedByPersonAndWrittenByTheirPaymentCode()
        ' Person 1 gets two October rows (incomes 3 and 1) and person 2 gets one. Only header 2 is
        ' exported, so the sample rows of header 1 take no part.
        AddOctoberHeader("insert into WPTSDL1_15 (IDWPTSD_15, IDWRPerson, IDWRIncome, c1030_Summa, c1040, c1060_Smvm, c1160_620) values " &
            "(2, 1, 3, 0, 0.5, 0, 0), (2, 1, 1, 100, 0, 0, 40), (2, 2, 2, 200, 1, 200, 0);")

        Dim Doc As XmlDocument = Export(2)

        Assert.Equal({"38001010001", "39002020002"}, Texts(Doc, "//tsd_L1_A_Isik/c1000_Kood"))
        ' Code 10: rate forced to "0", no country, the zero sum kept; code 21: neither rate nor country.
        Assert.Equal({"10", "100.00", "0", "620", "40.00"}, Texts(Doc, "//tsd_L1_A_Isik[1]/vmList/tsd_L1_A_Vm[1]//*[not(*)]"))
        ' The second payment of person 1 has only two child elements, a code of 21 and "0".
        Assert.Equal({"21", "0"}, Texts(Doc, "//tsd_L1_A_Isik[1]/vmList/tsd_L1_A_Vm[2]/*"))
        Assert.Equal({"11", "200.00", "1.00", "FI", "200.00"}, Texts(Doc, "//tsd_L1_A_Isik[2]//tsd_L1_A_Vm/*"))
        ' All the October L1 rows together give exactly one mvtList element.
        Assert.Equal(1, Doc.SelectNodes("//mvtList").Count)
    End Sub

    <Fact>
    Public Sub RowWithoutPersonalCodeEndsTheExportNamingThePerson()
        ' The personal code is a single space. The test expects this to count as missing.
        Connect.RunScript("insert into WPTSDL1_15 (IDWPTSD_15, c1000, c1010, c1020, c1030_Summa) values (1, ' ', 'Nameless Person', '10', 5)")

        Export()

        ' Translate returns its key unchanged, so the message shows the raw key
        ' "IdentityCodeErr_MustHaveaValue" followed by the person's name and a line break. No file
        ' is written.
        Assert.Equal({"IdentityCodeErr_MustHaveaValue: Nameless Person" & vbCrLf}, Callback.Messages)
        Assert.False(File.Exists(FileName))
    End Sub

    <Fact>
    Public Sub MonthWithoutTaxableInfo1OrL7Header()
        ' October gets an INF1 header with one row and an L5 row, but no L7 rows.
        AddOctoberHeader("insert into WPTaxRetINF1_09 (ID, YearNum, MonthNum) values (2, 2026, 10);" &
            "insert into WPTaxRetINF1Row_09 (IDWPTaxRetINF1_09, IDGRCompany, V3, V7, V8, V9) values (2, 2, 'FI', '120', 0, 0);" &
            "insert into WPTSDL5_15 (IDWPTSD_15, c5000_Ki) values (2, 15);")

        Dim Doc As XmlDocument = Export(2)

        Assert.Equal({Success}, Callback.Messages)
        ' The share is parsed as an invariant-culture decimal rather than compared as text, so any
        ' written form of zero passes.
        Assert.Equal(0D, Decimal.Parse(Doc.SelectSingleNode("//c13080_Osatahtsus").InnerText, Globalization.CultureInfo.InvariantCulture))
        Assert.Equal({"15.00", "0", "0"}, Texts(Doc, "//tsd_L5_0/*"))
        ' A month without L7 rows must produce no tsd_L7_0 element.
        Assert.Null(Doc.SelectSingleNode("//tsd_L7_0"))
    End Sub

    <Fact>
    Public Sub WithoutCallbackTheOutcomeIsTheErrorProperty()
        ' Without a callback, Program.Export never sets Callback. The outcome is then read from
        ' the Error property: "OK" on success, or the failure text for a Nothing selection.
        Assert.Equal("OK", SAFServFunctions.ParamsValue(Program.Export(Connect, Nothing, FileName, 1).Properties, "Error"))
        Assert.Equal(Failure, SAFServFunctions.ParamsValue(Program.Export(Connect, Nothing, FileName, Nothing).Properties, "Error"))
    End Sub

    <Fact>
    Public Sub PersonListIsWrittenForTheGroupImport()
        SetOption("TSDExportType", "TSDPersons")
        ' The person list takes the export file's path with a .tsd extension, and no XML file is
        ' written.
        Dim ListName As String = Path.ChangeExtension(FileName, ".tsd")

        Export()

        Assert.Equal({Success}, Callback.Messages)
        Assert.False(File.Exists(FileName))
        ' The list is split on CRLF. A CRLF after the last row would leave an empty final element,
        ' which the count of "#" rows ignores.
        Dim Rows() As String = File.ReadAllText(ListName).Split({vbCrLf}, StringSplitOptions.None)
        ' Numbers in the list use no fixed decimals (1500, 169.2), unlike the two-decimal amounts
        ' in the XML.
        Assert.Equal({"#L1", "38001010001", "Mari Tamm", "10", "1500", "1", "EE", "1500", "0", "0", "0", "495", "0", "0", "24", "12", "654", "0", "0", "0", "169.2"}, Rows(0).Split(CChar(vbTab)))
        Assert.StartsWith("#L1" & vbTab & "39002020002" & vbTab & "Jaan Kask" & vbTab & "11" & vbTab & "600" & vbTab & "0.5" & vbTab, Rows(1))
        Assert.Equal({"#L2", "39002020002", "Jaan Kask", "FI", "120", "800", "0.5", "FI", "800", "0", "0", "0", "264", "0", "0", "0", "0", "22", "176"}, Rows(2).Split(CChar(vbTab)))
        Assert.Equal(3, Rows.Count(Function(Row) Row.StartsWith("#")))

        File.WriteAllText(ListName, "old")
        Export()
        ' Index 1 is the overwrite question. Index 0 is the success message of the first export,
        ' since Messages is not cleared in between.
        Assert.Equal(UIStrings.SStr(UIStrings.safStrings.msg_OverwriteFile), Callback.Messages(1))
        ' The callback answers No, so the existing list keeps its content.
        Assert.Equal("old", File.ReadAllText(ListName))
    End Sub
End Class
