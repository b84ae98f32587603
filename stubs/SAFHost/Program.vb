' Stand-in for the host program: it runs SQL scripts into its SQLite database, creates the TSD
' export plug-in and hands it the record set of the chosen declaration headers.
' Usage: SAFHost <output file> <header ID>[,<header ID>...] <script.sql>...

Public Module Program
    Public Sub Main(ByVal Args() As String)
        If Args.Length < 3 Then
            Console.WriteLine("Usage: SAFHost <output file> <header ID>[,<header ID>...] <script.sql>...")
            Environment.Exit(2)
        End If
        Dim Connect As New SAFConnect()
        For i As Integer = 2 To Args.Length - 1
            Connect.RunScript(IO.File.ReadAllText(Args(i)))
        Next
        Dim IDs() As Integer = Array.ConvertAll(Args(1).Split(","c), AddressOf Integer.Parse)
        Export(Connect, New ConsoleCallback(), Args(0), If(IDs.Length = 1, CObj(IDs(0)), IDs))
    End Sub

    ''' <summary>
    ''' Creates the plug-in, sets its callback and calls ExportData with the record set of the
    ''' headers; gives the plug-in back so that its properties can be read.
    ''' </summary>
    Public Function Export(ByVal Connect As SAFConnect, ByVal Callback As ISAFCallback, ByVal FileName As String, ByVal Selection As Object) As SAFPluginNET.ISAFImportExportNET
        Dim Plugin As SAFPluginNET.ISAFImportExportNET = New TSDExp()
        If Callback IsNot Nothing Then Plugin.Callback = Callback
        Plugin.ExportData(Connect.InitObject("select * from WPTSD_15", "", "", "", SAFRecordSetType.rstStatic), Selection, FileName)
        Return Plugin
    End Function
End Module

''' <summary>Prints each message; a Yes/No question reads its answer from standard input.</summary>
Public Class ConsoleCallback
    Implements ISAFCallback

    Public Sub Notify(ByVal ID As Integer, ByVal Notify As enuSAFNotifies, ByVal Text As String, ByVal Value As Object) Implements ISAFCallback.Notify
    End Sub

    Public Function MsgBox(ByVal ID As Integer, ByVal Prompt As String, ByVal Buttons As SAFMsgBoxStyle, ByVal Title As String, ByVal HelpFile As String, ByVal Context As Integer) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
        Console.WriteLine(Prompt)
        If (Buttons And SAFMsgBoxStyle.YesNo) = 0 Then Return SAFMsgBoxResult.Yes
        Console.Write("(y/n) ")
        Dim Answer As String = Console.ReadLine()
        Return If(Answer IsNot Nothing AndAlso Answer.Trim().StartsWith("y", StringComparison.OrdinalIgnoreCase), SAFMsgBoxResult.Yes, SAFMsgBoxResult.No)
    End Function
End Class
