' Stand-in for Microsoft's ADO (COM, Windows only) that hands the work to MariaDB through MySqlConnector: only the
' members that Module1.vb calls. CreateObject("ADODB.Recordset") and CreateObject("ADODB.Command") find these classes
' by their full names.
Namespace ADODB

    ' A server error as ADO lists it in Connection.Errors.
    Public Class [Error]
        Public Source, Description As String
        Public Number As Integer
    End Class

    ' What ActiveConnection reads back as: where to connect, and the server's error from the last failed Open or Execute.
    Public Class Connection
        Public ReadOnly Errors As New List(Of [Error])
        Private ReadOnly Text As String

        Friend Sub New(connectionString As String)
            ' "Provider =SQLOLEDB.1;Data Source=…;Initial Catalog=…;User ID=…;Password=…": MySqlConnector knows the keys after the Provider.
            Text = connectionString.Substring(connectionString.IndexOf(";"c) + 1)
        End Sub

        ' Runs work with the statement, translated, on a new link to MariaDB in MSSQL mode (which reads [bracketed] names);
        ' a server error is kept in Errors and raised again.
        Friend Sub Run(statement As String, work As Action(Of MySqlCommand))
            Try
                Using link As New MySqlConnection(Text)
                    link.Open()
                    Call New MySqlCommand("SET sql_mode = 'MSSQL'", link).ExecuteNonQuery()
                    Dim command As New MySqlCommand(statement, link)
                    Translate(command)
                    work(command)
                End Using
            Catch ex As MySqlException
                Errors.Add(New [Error] With {.Source = ex.Source, .Description = ex.Message, .Number = ex.Number})
                Throw
            End Try
        End Sub

        ' Rewrites the Transact-SQL that MariaDB lacks, in the forms Module1.vb sends; every other statement stays as it is.
        Private Shared Sub Translate(command As MySqlCommand)
            Dim text = Regex.Replace(command.CommandText, "^IF\s+EXISTS \(SELECT \* FROM sys\.objects WHERE object_id = OBJECT_ID\(N'[^']*'\) AND type in \(N'U'\)\) drop table", "DROP TABLE IF EXISTS", RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "^select \* into (\S+) from ", "CREATE TABLE $1 AS SELECT * FROM ", RegexOptions.IgnoreCase)
            Dim update = Regex.Match(text, "^update (\S+) SET (.+?) from \1 (inner join .+)$", RegexOptions.IgnoreCase)
            If update.Success Then
                ' MariaDB wants the SET columns qualified.
                Dim table = update.Groups(1).Value
                text = "UPDATE " & table & " " & update.Groups(3).Value & " SET " & Regex.Replace(update.Groups(2).Value, "(\w+) =", table & ".$1 =")
            End If
            ' SQL Server's last_user_update: MariaDB keeps the time of each table's last write in information_schema.
            Dim usage = Regex.Match(text, "FROM sys\.dm_db_index_usage_stats WHERE database_id = DB_ID\( '([^']*)'\)", RegexOptions.IgnoreCase)
            If usage.Success Then
                command.Parameters.AddWithValue("@database", usage.Groups(1).Value)
                command.Parameters.AddWithValue("@tables", String.Join(",", From name In Regex.Matches(text, "OBJECT_ID\('([^']*)'\)").Cast(Of Match)() Select name.Groups(1).Value))
                text = "SELECT MAX(UPDATE_TIME) FROM information_schema.TABLES WHERE TABLE_SCHEMA = @database AND FIND_IN_SET(TABLE_NAME, @tables)"
            End If
            command.CommandText = text
        End Sub
    End Class

    ' What Recordset and Command share: ActiveConnection is set with Main's connection string and reads back as a Connection.
    Public MustInherit Class Connected
        Protected Link As Connection

        Public Property ActiveConnection As Object
            Get
                Return Link
            End Get
            Set(value As Object)
                Link = New Connection(value)
            End Set
        End Property
    End Class

    Public Class Recordset
        Inherits Connected

        Public Source As String
        Public LockType, CursorLocation, CursorType, CacheSize As Integer
        Friend Rows As DataTable
        Private Position As Integer

        ' Runs Source and keeps its rows here, as ADO's client cursor (CursorLocation 3) does.
        Public Sub Open()
            Rows = New DataTable()
            Link.Run(Source, Sub(command) Call New MySqlDataAdapter(command).Fill(Rows))
            Position = 0
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return Position >= Rows.Rows.Count
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Me)
            End Get
        End Property

        Friend ReadOnly Property Current As DataRow
            Get
                Return Rows.Rows(Position)
            End Get
        End Property

        Public Sub MoveFirst()
            Position = 0
        End Sub

        Public Sub MoveNext()
            Position += 1
        End Sub

        Public Sub AddNew()
            Rows.Rows.Add(Rows.NewRow())
            Position = Rows.Rows.Count - 1
        End Sub

        ' Writes the rows added since the last UpdateBatch into the Source's table as parameterized INSERTs.
        Public Sub UpdateBatch(affect As Integer)
            Link.Run(Source, Sub(command)
                                 Dim adapter As New MySqlDataAdapter(command)
                                 adapter.InsertCommand = New MySqlCommandBuilder(adapter).GetInsertCommand()
                                 adapter.Update(Rows)
                             End Sub)
        End Sub

        Public Sub Close()
            Rows = Nothing
        End Sub
    End Class

    Public Class Fields
        Private ReadOnly Owner As Recordset

        Friend Sub New(owner As Recordset)
            Me.Owner = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Owner.Rows.Columns.Count
            End Get
        End Property

        ' A column by its index or its name.
        Default Public ReadOnly Property Item(index As Object) As Field
            Get
                Return New Field(Owner, If(TypeOf index Is String, Owner.Rows.Columns(CStr(index)), Owner.Rows.Columns(CInt(index))))
            End Get
        End Property
    End Class

    ' A column, its Value read and written on the current row.
    Public Class Field
        Private ReadOnly Owner As Recordset
        Private ReadOnly Column As DataColumn

        Friend Sub New(owner As Recordset, column As DataColumn)
            Me.Owner = owner
            Me.Column = column
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Column.ColumnName
            End Get
        End Property

        Public Property Value As Object
            Get
                Return Owner.Current(Column)
            End Get
            Set(value As Object)
                Owner.Current(Column) = value
            End Set
        End Property
    End Class

    ' A property of a Command: only "Command Time Out" (seconds) is read.
    Public Class [Property]
        Public Value As Object
    End Class

    Public Class Command
        Inherits Connected

        Public CommandText As String
        Public ReadOnly Properties As New Dictionary(Of String, [Property]) From {{"Command Time Out", New [Property] With {.Value = 30}}}

        Public Sub Execute()
            Link.Run(CommandText, Sub(command)
                                      command.CommandTimeout = CInt(Properties("Command Time Out").Value)
                                      command.ExecuteNonQuery()
                                  End Sub)
        End Sub
    End Class

End Namespace
