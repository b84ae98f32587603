' Stand-in for the host program's connection and application objects over its SQL Server
' database: an in-memory SQLite database that runs the SQL the plug-in hands it.

Public Class SAFConnect
    Implements ISAFConnect, ISAFApplication

    Public ReadOnly Connection As New SqliteConnection("Data Source=:memory:")
    Private ReadOnly mUserID As Integer

    Public Sub New(Optional ByVal UserID As Integer = 1)
        mUserID = UserID
        Connection.Open()
    End Sub

    ''' <summary>Runs a script of SQLite statements, such as saf.sql.</summary>
    Public Sub RunScript(ByVal Script As String)
        Using Command As New SqliteCommand(Script, Connection)
            Command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Turns the SQL Server dialect that SQLite lacks into SQLite's: no table hints, limit for
    ''' top, plain string literals, ifnull, substr for left and || for joining strings.
    ''' </summary>
    Public Shared Function ToSQLite(ByVal SQL As String) As String
        SQL = Regex.Replace(SQL, "\s*with \(nolock\)", "", RegexOptions.IgnoreCase)
        Dim Top As Match = Regex.Match(SQL, "^\s*select\s+top\s+(\d+)\s", RegexOptions.IgnoreCase)
        If Top.Success Then SQL = "select " & SQL.Substring(Top.Length) & " limit " & Top.Groups(1).Value
        SQL = Regex.Replace(SQL, "\bN'", "'")
        SQL = Regex.Replace(SQL, "\bisnull\(", "ifnull(", RegexOptions.IgnoreCase)
        SQL = Regex.Replace(SQL, "\bleft\(([^,()]+),", "substr($1,1,", RegexOptions.IgnoreCase)
        Return SQL.Replace("+' '+", "||' '||")
    End Function

    Public ReadOnly Property Parent As ISAFApplication Implements ISAFConnect.Parent
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID
        Get
            Return mUserID
        End Get
    End Property

    Public Function GetUserOption(ByVal UserID As Integer, ByVal Section As String, ByVal Name As String, ByVal DefaultValue As Object, ByVal Flag As Boolean) As Object Implements ISAFConnect.GetUserOption
        Using Command As New SqliteCommand("select Value from Options where UserID=@UserID and Section=@Section and Name=@Name", Connection)
            Command.Parameters.AddWithValue("@UserID", UserID)
            Command.Parameters.AddWithValue("@Section", Section)
            Command.Parameters.AddWithValue("@Name", Name)
            Dim Value As Object = Command.ExecuteScalar()
            Return If(Value Is Nothing OrElse IsDBNull(Value), DefaultValue, Value)
        End Using
    End Function

    Public Function GetOption(ByVal ID As Integer, ByVal Section As String, ByVal Name As String, ByVal DefaultValue As Object, ByVal Flag As Boolean) As Object Implements ISAFConnect.GetOption
        Return GetUserOption(ID, Section, Name, DefaultValue, Flag)
    End Function

    Public Sub ExecuteSQL(ByVal SQL As String, ByVal Mode As SQLExecuteEnum) Implements ISAFConnect.ExecuteSQL
        RunScript(ToSQLite(SQL))
    End Sub

    Public Function InitObject(ByVal SQL As String, ByVal Param1 As String, ByVal Param2 As String, ByVal Param3 As String, ByVal RecordSetType As SAFRecordSetType) As ISAFObject Implements ISAFApplication.InitObject
        Using Command As New SqliteCommand(ToSQLite(SQL), Connection), Reader As SqliteDataReader = Command.ExecuteReader()
            Return New SAFRecordSet(Me, Reader)
        End Using
    End Function

    ''' <summary>The host's language tables are not rebuilt: the key is the text.</summary>
    Public Function Translate(ByVal Key As String, ByVal FromLanguage As SAFLanguageEnum, ByVal ToLanguage As SAFLanguageEnum) As String Implements ISAFApplication.Translate
        Return Key
    End Function
End Class
