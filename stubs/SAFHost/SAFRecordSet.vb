' Stand-in for the host program's record set: the rows of one query, read into memory from
' SQLite, with their columns as fields.

Public Class SAFRecordSet
    Implements ISAFObject, ISAFFields

    Private ReadOnly mConnect As ISAFConnect
    Private ReadOnly mFields As New List(Of SAFField)
    Private ReadOnly mRows As New List(Of Object())
    Private mRow As Integer

    Public Sub New(ByVal Connect As ISAFConnect, ByVal Reader As SqliteDataReader)
        mConnect = Connect
        While Reader.Read()
            Dim Values(Reader.FieldCount - 1) As Object
            For i As Integer = 0 To Reader.FieldCount - 1
                ' The first row gives the types of columns that have no declared type.
                If mRows.Count = 0 Then mFields.Add(New SAFField(Reader.GetName(i), FieldType(Reader.GetDataTypeName(i))))
                If Reader.IsDBNull(i) Then
                    Values(i) = Nothing
                ElseIf mFields(i).FType = SAFDataType.dtDate Then
                    Values(i) = Date.Parse(Reader.GetString(i), Globalization.CultureInfo.InvariantCulture)
                Else
                    Values(i) = Reader.GetValue(i)
                End If
            Next
            mRows.Add(Values)
        End While
    End Sub

    Private Shared Function FieldType(ByVal TypeName As String) As SAFDataType
        TypeName = TypeName.ToUpperInvariant()
        If TypeName.Contains("DATE") Then Return SAFDataType.dtDate
        If TypeName.Contains("INT") Then Return SAFDataType.dtLong
        If TypeName.Contains("REAL") OrElse TypeName.Contains("NUM") OrElse TypeName.Contains("DEC") Then Return SAFDataType.dtCurrency
        Return SAFDataType.dtString
    End Function

    Public ReadOnly Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mConnect
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
        Get
            Return mRow >= mRows.Count
        End Get
    End Property

    ''' <summary>The value of the first column of that name, ignoring case; Nothing for NULL.</summary>
    Public Function Field(ByVal Name As String) As Object Implements ISAFObject.Field
        Return mRows(mRow)(mFields.IndexOf(Item(Name)))
    End Function

    Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
        Get
            Return Me
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Name As String) As ISAFField Implements ISAFFields.Item
        Get
            Dim Found As SAFField = mFields.Find(Function(F) String.Equals(F.Name, Name, StringComparison.OrdinalIgnoreCase))
            If Found Is Nothing Then Throw New ArgumentException("No field " & Name)
            Return Found
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return mFields.GetEnumerator()
    End Function

    Public Sub NextRec() Implements ISAFObject.NextRec
        mRow += 1
    End Sub

    Public Property Filter As String Implements ISAFObject.Filter
End Class

Public Class SAFField
    Implements ISAFField

    Public Sub New(ByVal Name As String, ByVal FType As SAFDataType)
        Me.Name = Name
        Me.FType = FType
    End Sub

    Public ReadOnly Property Name As String Implements ISAFField.Name
    Public ReadOnly Property FType As SAFDataType Implements ISAFField.FType
End Class
