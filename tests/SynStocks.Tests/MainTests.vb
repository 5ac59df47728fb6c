' Starts the built SynStocks as the README's start command does, in a temp folder whose Cashier.ini points at fresh
' databases (central DB_1C8_1, local SynStocksTest), and checks what each job of Main leaves there. The tests of one
' class run one after another, as the fixed name DB_1C8_1 needs.
Public Class MainTests
    ''' <summary>
    ''' Both names are used as database names by Query and in Cashier.ini, and the constructor drops
    ''' and recreates both before each test.
    ''' </summary>
    Private Const Central = "DB_1C8_1", Local = "SynStocksTest"
    Private Const Stocks = "SELECT * FROM PreStock ORDER BY IDStock"
    ''' <summary>
    ''' ADODB.Connection drops everything up to the first semicolon, so only the keys after
    ''' SQLOLEDB.1 reach MySqlConnector; the database name is appended after Initial Catalog=.
    ''' </summary>
    Private Const Provider = "SQLOLEDB.1;Data Source=localhost;User ID=synstocks;Password=synstocks;Initial Catalog="
    ''' <summary>
    ''' With an empty database name, Query connects with no default schema, which is how the
    ''' constructor creates databases and how the process list is read.
    ''' </summary>
    Private Const Login = "Server=localhost;User ID=synstocks;Password=synstocks;Database="
    ''' <summary>
    ''' Climbs five folders from the test output to the program's build, so it relies on that
    ''' layout.
    ''' </summary>
    Private Shared ReadOnly Built As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../../src/bin/Debug/net48"))
    ''' <summary>
    ''' Each test instance gets its own folder, so Cashier.ini and SynStocks.flag never carry over
    ''' between tests.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory("synstocks").FullName

    Public Sub New()
        ' Three folders above the build folder, Schema.sql sits beside the program's source.
        Dim schema = File.ReadAllText(Path.Combine(Built, "../../../Schema.sql"))
        For Each database In {Central, Local}
            ' The whole script goes in one command, so the schema's tables are created inside the
            ' database that was just made.
            Query("", $"DROP DATABASE IF EXISTS {database}; CREATE DATABASE {database}; USE {database}; {schema}")
        Next
        File.WriteAllText(Path.Combine(Folder, "Cashier.ini"), $"[SQLServerCentral]{vbLf}Provider={Provider}{Central}{vbLf}[SQLServer]{vbLf}Provider={Provider}{Local}{vbLf}")
    End Sub

    ' Runs sql and gives back its rows: values apart by spaces, rows by "|".
    Private Shared Function Query(database As String, sql As String) As String
        Using connection As New MySqlConnection(Login & database)
            connection.Open()
            Using reader = New MySqlCommand(sql, connection).ExecuteReader()
                Dim rows As New List(Of String)
                While reader.Read()
                    ' A null value joins as an empty string; rows (1, 'p') and (2, 'local') come
                    ' back as "1 p|2 local", and no rows as "".
                    rows.Add(String.Join(" ", Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader(i))))
                End While
                Return String.Join("|", rows)
            End Using
        End Using
    End Function

    Private Shared Sub Sale(register As String)
        ' The register name goes into the SQL as it is, so the table name that Main derives from
        ' it is driven by the test's text.
        Query(Local, $"INSERT INTO retail VALUES ('{register}', '2026-12-01 10:00:00')")
    End Sub

    Private Function Start() As Process
        ' Runs the launcher in the build folder with SynStocks.exe as its argument, working in
        ' Folder, where Main reads Cashier.ini and writes SynStocks.flag.
        Dim info As New ProcessStartInfo(Path.Combine(Built, "SynStocks"), Path.Combine(Built, "SynStocks.exe")) With {.WorkingDirectory = Folder, .RedirectStandardOutput = True}
        ' MONO_IOMAP lets Mono resolve file paths whose case or separators differ from those on
        ' disk.
        info.Environment("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    Private Function Run() As (Code As Integer, Output As String)
        Using program = Start()
            ' Output is read to its end before waiting, so the child cannot block on a full output
            ' pipe while the test waits for it to exit.
            Dim output = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Return (program.ExitCode, output)
        End Using
    End Function

    <Fact>
    Public Sub WithoutCashierIniExits2()
        File.Delete(Path.Combine(Folder, "Cashier.ini"))
        Assert.Equal(2, Run().Code)
    End Sub

    <Fact>
    Public Sub AnotherCopyRunningExits1()
        Sale("K1")
        Query(Central, "INSERT INTO PreConditions VALUES (1, 'rule')")
        Using holder As New MySqlConnection(Login & Local)
            holder.Open()
            ' The write lock from a second connection stalls the first copy when it reads retail,
            ' which keeps it running while the second copy starts.
            Call New MySqlCommand("LOCK TABLES retail WRITE", holder).ExecuteNonQuery()
            Dim first = Start()
            ' The first copy is past its own check once it waits for retail.
            While Not first.HasExited AndAlso Query("", "SELECT COUNT(*) FROM information_schema.PROCESSLIST WHERE INFO LIKE 'select SCash%'") = "0"
                Thread.Sleep(100)
            End While
            Assert.Equal(1, Run().Code)
            Call New MySqlCommand("UNLOCK TABLES", holder).ExecuteNonQuery()
            first.WaitForExit()
            Assert.Equal(0, first.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutSaleExits0AndChangesNothing()
        Query(Central, "INSERT INTO PreStock (IDStock) VALUES (1); INSERT INTO PreProduct VALUES (1, 'p')")
        Assert.Equal(0, Run().Code)
        ' Central holds rows but there is no sale, so both local tables must stay empty.
        Assert.Equal("", Query(Local, "SELECT IDStock FROM PreStock UNION ALL SELECT Id FROM PreProduct"))
    End Sub

    <Fact>
    Public Sub InsertsAndUpdatesPreStock()
        Sale("K 1/x") ' the work table takes the register's name, other characters than letters and digits as _
        Query(Local, "INSERT INTO PreStock VALUES (1, 0, 0, '2026-01-01', '2026-01-02', 0)")
        ' Stock 1 exists locally and must be updated, while stock 2 is new and must be inserted.
        Query(Central, "INSERT INTO PreStock VALUES (1, 1, 5, '2026-02-01', '2026-03-01', 2), (2, 1, 1, '2026-04-01', '2026-05-01', 3); INSERT INTO PreConditions VALUES (1, 'rule')")
        Assert.Equal(0, Run().Code)
        Assert.Equal(Query(Central, Stocks), Query(Local, Stocks))
        Assert.Equal("", Query(Local, "SHOW TABLES LIKE 'a%'"))
    End Sub

    <Fact>
    Public Sub AddsStockAndPresentTypesMissingLocally()
        Sale("K1")
        Query(Local, "INSERT INTO PreStockType VALUES (1, 'local'), (3, 'own'); INSERT INTO PrePresentType VALUES (5, 'kept')")
        Query(Central, "INSERT INTO PreStockType VALUES (1, 'central'), (2, 'new')")
        Assert.Equal(0, Run().Code)
        ' Id 1 keeps its local name, 2 is added and 3 stays, so only Ids missing locally are
        ' copied.
        Assert.Equal("1 local|2 new|3 own", Query(Local, "SELECT * FROM PreStockType ORDER BY Id"))
        Assert.Equal("5 kept", Query(Local, "SELECT * FROM PrePresentType"))
    End Sub

    <Fact>
    Public Sub ReplacesProductsPresentsConditionsAndStores()
        Sale("K1")
        Query(Local, "INSERT INTO PreProduct VALUES (1, 'old'); INSERT INTO PrePresent VALUES (1, 'old'); INSERT INTO PreConditions VALUES (1, 'old'); INSERT INTO PreSklad VALUES (1, 'old')")
        ' seq_1_to_250 comes from MariaDB's Sequence engine, giving 250 product rows.
        Query(Central, "INSERT INTO PreProduct SELECT seq, 'p' FROM seq_1_to_250; INSERT INTO PrePresent VALUES (2, 'gift'); INSERT INTO PreConditions VALUES (3, 'rule')")
        Assert.Equal(0, Run().Code)
        Assert.Equal(Query(Central, "SELECT * FROM PreProduct ORDER BY Id"), Query(Local, "SELECT * FROM PreProduct ORDER BY Id"))
        ' The old rows are gone, and the empty central PreSklad leaves the local one empty too.
        Assert.Equal("2 gift|3 rule", Query(Local, "SELECT * FROM PrePresent UNION ALL SELECT * FROM PreConditions UNION ALL SELECT * FROM PreSklad"))
        ' The flag must equal central's latest write time to the second, with nothing after it.
        Assert.Equal(Query(Central, $"SELECT DATE_FORMAT(MAX(UPDATE_TIME), '%Y-%m-%d %H:%i:%s') FROM information_schema.TABLES WHERE TABLE_SCHEMA = '{Central}'"),
                     File.ReadAllText(Path.Combine(Folder, "SynStocks.flag")))
    End Sub

    <Fact>
    Public Sub FailedCentralReadKeepsLocalStores()
        Sale("K1")
        Query(Local, "INSERT INTO PreSklad VALUES (1, 'old')")
        ' Without the central PreSklad the read fails, so the run must exit 1 and leave the local
        ' stores as they were.
        Query(Central, "INSERT INTO PreConditions VALUES (3, 'rule'); DROP TABLE PreSklad")
        Assert.Equal(1, Run().Code)
        Assert.Equal("1 old", Query(Local, "SELECT * FROM PreSklad"))
    End Sub

    <Fact>
    Public Sub CentralUnchangedSyncsOnlyPreStock()
        Sale("K1")
        Query(Local, "INSERT INTO PreSklad VALUES (1, 'old')")
        Assert.Equal(0, Run().Code) ' central not written since its tables were made: no last write time, copies all the same
        Assert.Equal("", Query(Local, "SELECT * FROM PreSklad"))
        Query(Central, "INSERT INTO PreProduct VALUES (1, 'p')")
        Assert.Equal(0, Run().Code)
        Query(Local, "INSERT INTO PreProduct VALUES (2, 'local')")
        Query(Central, "INSERT INTO PreStock (IDStock) VALUES (1)")
        Assert.Equal(0, Run().Code)
        Assert.Equal("1", Query(Local, "SELECT IDStock FROM PreStock"))
        ' Products were not replaced on this run, so the locally added row 2 survives beside the
        ' copied row.
        Assert.Equal("1 p|2 local", Query(Local, "SELECT * FROM PreProduct ORDER BY Id"))
        Thread.Sleep(1100) ' the flag holds whole seconds
        Query(Central, "INSERT INTO PreConditions VALUES (3, 'rule')")
        Assert.Equal(0, Run().Code)
        ' The new write moves central's latest time past the flag, so products are replaced and
        ' the local row 2 is gone.
        Assert.Equal("1 p", Query(Local, "SELECT * FROM PreProduct"))
    End Sub

    <Fact>
    Public Sub ServerErrorIsPrintedAndExits1()
        Sale("K1")
        Query(Local, "DROP TABLE PreStockType")
        Query(Central, "INSERT INTO PreStockType VALUES (1, 'central')")
        Dim result = Run()
        Assert.Equal(1, result.Code)
        ' With the local table dropped, the copy of central's stock type fails, and MariaDB's
        ' message reaches standard output.
        Assert.Contains($"Table '{Local}.PreStockType' doesn't exist", result.Output)
    End Sub
End Class
