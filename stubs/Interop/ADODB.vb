' Stand-in for the ADODB COM library (ADO over the Jet .mdb database). It opens the file that the
' connection string's Data Source names with Mono's SQLite provider and runs the service's SQL as
' written, turning each Jet #date# literal into the text the schema stores. Fields answer to the
' names ADO gives over Jet. Only the members the service calls are here.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace ADODB

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Enum ConnectModeEnum
        adModeShareDenyNone = 16
    End Enum

    Public Class Connection
        Private db As SqliteConnection

        Public Property Mode As ConnectModeEnum

        Public ReadOnly Property State As ObjectStateEnum
            Get
                If db IsNot Nothing AndAlso db.State = Data.ConnectionState.Open Then Return ObjectStateEnum.adStateOpen
                Return ObjectStateEnum.adStateClosed
            End Get
        End Property

        Public Sub Open(ByVal ConnectionString As String)
            Dim source As String = Regex.Match(ConnectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
            db = New SqliteConnection("Data Source=" & source.Replace("\"c, "/"c) & ";FailIfMissing=True")
            db.Open()
        End Sub

        Public Sub Close()
            db.Close()
        End Sub

        Public Function Execute(ByVal CommandText As String) As Recordset
            Using command As New SqliteCommand(JetSql.ToSqlite(CommandText), db), reader As SqliteDataReader = command.ExecuteReader()
                Return New Recordset(reader, JetSql.FieldNames(CommandText, reader))
            End Using
        End Function
    End Class

    Public Class Recordset
        Private ReadOnly names() As String
        Private ReadOnly rows As New List(Of Object())
        Private position As Integer = 0

        Friend Sub New(ByVal reader As SqliteDataReader, ByVal fieldNames() As String)
            names = fieldNames
            While reader.Read()
                Dim row(reader.FieldCount - 1) As Object
                reader.GetValues(row)
                rows.Add(row)
            End While
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return position >= rows.Count
            End Get
        End Property

        Public Sub MoveFirst()
            position = 0
        End Sub

        Public Sub MoveNext()
            position += 1
        End Sub

        Public Sub Close()
            rows.Clear()
        End Sub

        ''' <summary>The field of the current row, by name (case is ignored) or by ordinal.</summary>
        Public ReadOnly Property Fields(ByVal Index As Object) As Field
            Get
                Dim ordinal As Integer
                If TypeOf Index Is String Then
                    ordinal = Array.FindIndex(names, Function(n) String.Equals(n, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If ordinal < 0 Then Throw New ArgumentException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & CStr(Index))
                Else
                    ordinal = CInt(Index)
                End If
                Return New Field(rows(position)(ordinal))
            End Get
        End Property
    End Class

    Public Class Field
        Public ReadOnly Property Value As Object

        Friend Sub New(ByVal fieldValue As Object)
            Value = fieldValue
        End Sub
    End Class

    Friend Module JetSql
        ' Jet reads a date literal as month/day/year; the time may use '.' for ':' and AM/PM.
        Private ReadOnly JetDate As New Regex("^\s*(?:(\d{1,2})/(\d{1,2})/(\d{4}))?\s*(?:(\d{1,2})[:.](\d{1,2})(?:[:.](\d{1,2}))?\s*([AP]M)?)?\s*$", RegexOptions.IgnoreCase)
        Private ReadOnly SelectList As New Regex("^\s*SELECT\s+(?:DISTINCT\s+)?(.*?)\s+FROM\s", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Private ReadOnly AliasItem As New Regex("\sAS\s+""?([\w.]+)""?$", RegexOptions.IgnoreCase)

        ''' <summary>
        ''' Copies the SQL, with each #...# outside a quoted string turned into 'yyyy-MM-dd HH:mm:ss':
        ''' a time alone falls on 1899-12-30 as Jet keeps times, a date alone at 00:00:00.
        ''' </summary>
        Function ToSqlite(ByVal sql As String) As String
            Dim result As New StringBuilder
            Dim i As Integer = 0
            While i < sql.Length
                Dim quote As Char = sql(i)
                If quote = "'"c OrElse quote = "#"c Then
                    Dim closing As Integer = sql.IndexOf(quote, i + 1)
                    If closing < 0 Then Throw New FormatException("Unclosed " & quote & " in: " & sql)
                    If quote = "'"c Then
                        result.Append(sql, i, closing - i + 1)
                    Else
                        result.Append("'").Append(JetDateText(sql.Substring(i + 1, closing - i - 1))).Append("'")
                    End If
                    i = closing + 1
                Else
                    result.Append(quote)
                    i += 1
                End If
            End While
            Return result.ToString()
        End Function

        Private Function JetDateText(ByVal literal As String) As String
            Dim m As Match = JetDate.Match(literal)
            If Not m.Success Then Throw New FormatException("Not a Jet date: #" & literal & "#")
            Dim value As New Date(1899, 12, 30)
            If m.Groups(3).Success Then value = New Date(CInt(m.Groups(3).Value), CInt(m.Groups(1).Value), CInt(m.Groups(2).Value))
            If m.Groups(4).Success Then
                Dim hour As Integer = CInt(m.Groups(4).Value)
                If m.Groups(7).Success Then hour = hour Mod 12 + If(m.Groups(7).Value.ToUpper() = "PM", 12, 0)
                value = value.Add(New TimeSpan(hour, CInt(m.Groups(5).Value), If(m.Groups(6).Success, CInt(m.Groups(6).Value), 0)))
            End If
            Return value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Names the result columns as ADO over Jet does: an AS alias; Table.column where two
        ''' columns share a name; else the plain column name, also for those a Table.* brings.
        ''' </summary>
        Function FieldNames(ByVal sql As String, ByVal reader As SqliteDataReader) As String()
            Dim qualifiers(reader.FieldCount - 1) As String
            Dim names(reader.FieldCount - 1) As String
            Dim aliased(reader.FieldCount - 1) As Boolean
            Dim m As Match = SelectList.Match(sql)
            If m.Success Then
                Dim items() As String = m.Groups(1).Value.Split(","c)
                Dim column As Integer = 0
                For Each item As String In items.Select(Function(s) s.Trim())
                    Dim itemAlias As Match = AliasItem.Match(item)
                    Dim dot As Integer = item.LastIndexOf("."c)
                    If item.EndsWith("*") Then
                        ' the columns a star brings are those the other items leave over
                        For k As Integer = 1 To reader.FieldCount - items.Length + 1
                            qualifiers(column) = item.Substring(0, Math.Max(dot, 0))
                            names(column) = reader.GetName(column)
                            column += 1
                        Next
                        Continue For
                    ElseIf itemAlias.Success Then
                        names(column) = itemAlias.Groups(1).Value
                        aliased(column) = True
                    Else
                        qualifiers(column) = item.Substring(0, Math.Max(dot, 0))
                        names(column) = item.Substring(dot + 1)
                    End If
                    column += 1
                Next
            End If
            Dim adoNames(reader.FieldCount - 1) As String
            For c As Integer = 0 To adoNames.Length - 1
                If names(c) Is Nothing Then names(c) = reader.GetName(c)
            Next
            For c As Integer = 0 To adoNames.Length - 1
                Dim name As String = names(c)
                Dim repeated As Boolean = names.Count(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase)) > 1
                adoNames(c) = If(repeated AndAlso Not aliased(c) AndAlso qualifiers(c) <> "", qualifiers(c) & "." & name, name)
            Next
            Return adoNames
        End Function
    End Module

End Namespace
