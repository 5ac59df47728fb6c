Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Copies reference tables from a central SQL Server into the local cashier database, and runs as a
''' single-instance console job whose exit code is 0 on success or a skipped sync, 1 on a second
''' instance or an error, and 2 without Cashier.ini. Main reads both connection strings from
''' Cashier.ini and takes a staging-table name from the cashier of the latest local bill. For each
''' table it copies server rows into that empty staging table through ADO batch updates, then merges
''' or replaces the local table with SQL. CheckUpdateTable compares the server's last update time
''' with the one stored in SynStocks.flag and can end the run after PreStock. After a full run, Main
''' writes that time back to the file.
''' </summary>
Module Module1

    Private Declare Auto Function GetPrivateProfileString Lib "kernel32" (ByVal lpAppName As String, _
     ByVal lpKeyName As String, _
     ByVal lpDefault As String, _
     ByVal lpReturnedString As StringBuilder, _
     ByVal nSize As Integer, _
     ByVal lpFileName As String) As Integer


    ''' <summary>
    ''' Shared ADO objects reused for every table; each Open must be paired with a Close before the
    ''' recordset is pointed at another source.
    ''' </summary>
    Private oRecordsetRead, oRecordsetWrite As Object
    Private ServerConnectionString As String
    Private LocalConnectionString As String
    Private LastTime As String
    Private LastSCash As String
    Private oCommand As Object
    ''' <summary>
    ''' Last server update time for the tracked tables, filled by CheckUpdateTable and written to
    ''' the flag file at the end of Main; stays at the Date default when the server returns no
    ''' value.
    ''' </summary>
    Private MaxDate As Date
    Private sb As StringBuilder
    ''' <summary>
    ''' Flag file that holds the server update time of the last complete sync, formatted as
    ''' yyyy-MM-dd HH:mm:ss.
    ''' </summary>
    Private FullFileName As String = Directory.GetCurrentDirectory() & "\SynStocks.flag"

    Sub Main()
        ' Any failure from here on jumps to err_, which logs the error and exits with code 1.
        On Error GoTo err_
        If Not My.Computer.FileSystem.FileExists((Directory.GetCurrentDirectory() & "\" & "Cashier.ini")) Then Environment.Exit(2)

        Dim mainappname = System.Diagnostics.Process.GetCurrentProcess.ProcessName
        ' The array returned includes this process, so an upper bound above 0 means another copy
        ' with the same name is already running.
        Dim cou = UBound(System.Diagnostics.Process.GetProcessesByName(mainappname))
        If cou > 0 Then Environment.Exit(1)

        Dim Count As Object

        oRecordsetRead = CreateObject("ADODB.Recordset")
        oRecordsetWrite = CreateObject("ADODB.Recordset")
        oCommand = CreateObject("ADODB.Command")
        sb = New StringBuilder(500)
        ' The ini value is appended after "Provider =", so it must hold the rest of a full ADO
        ' connection string; the 500-character buffer caps its length, and a missing key yields
        ' just "Provider =".
        GetPrivateProfileString("SQLServerCentral", "Provider", "", sb, sb.Capacity, (Directory.GetCurrentDirectory() & "\" & "Cashier.ini"))
        ServerConnectionString = "Provider =" & sb.ToString

        GetPrivateProfileString("SQLServer", "Provider", "", sb, sb.Capacity, (Directory.GetCurrentDirectory() & "\" & "Cashier.ini"))
        LocalConnectionString = "Provider =" & sb.ToString
        sb = Nothing

        ' The SCash of the newest retail bill names the staging table, so each cashier uses its
        ' own scratch table.
        oRecordsetRead.ActiveConnection = LocalConnectionString
        oRecordsetRead.Source = "select SCash from retail where billdatetime = (select max(billdatetime) from retail)"
        oRecordsetRead.Open()
        ' An empty retail table ends the run with exit code 0 before anything is synced.
        If oRecordsetRead.EOF Then
            Environment.Exit(0)
            LastSCash = ""
        Else
            LastSCash = oRecordsetRead.Fields(0).Value
            ' Each character outside ASCII letters, digits and underscore becomes "_", so "Cash-01
            ' A" gives the staging table "aCash_01_A"; each non-ASCII letter also turns into "_".
            LastSCash = Regex.Replace(If(LastSCash, ""), "[^A-Za-z0-9_]", "_")
        End If
        oRecordsetRead.Close()

        oRecordsetRead.ActiveConnection = ServerConnectionString
        oRecordsetRead.Source = "SELECT * FROM PreStock"
        ' ADO constants: 1 is read-only locking, 3 a client-side cursor, 0 forward-only; the
        ' server side is only read.
        oRecordsetRead.LockType = 1
        oRecordsetRead.CursorLocation = 3
        oRecordsetRead.CursorType = 0
        oRecordsetRead.CacheSize = 10000
        oRecordsetRead.Open()

        If Not oRecordsetRead.EOF Then

            oCommand.ActiveConnection = LocalConnectionString
            ' Drops a staging table left behind by an earlier failed run, so the SELECT INTO below
            ' can create it again.
            oCommand.CommandText = "IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[a" & LastSCash & "]') AND type in (N'U')) drop table [a" & LastSCash & "]"
            oCommand.Execute()

            oCommand.ActiveConnection = LocalConnectionString
            ' WHERE 1 = 2 copies no rows, giving an empty table with the local PreStock columns;
            ' every server column must exist locally, because the copy loop looks up write fields
            ' by server column name.
            oCommand.CommandText = "select * into a" & LastSCash & " from PreStock Where 1 = 2"
            oCommand.Execute


            oRecordsetWrite.ActiveConnection = LocalConnectionString
            oRecordsetWrite.Source = "select * from a" & LastSCash
            ' 4 is batch-optimistic locking, which lets AddNew rows wait on the client until
            ' UpdateBatch sends them.
            oRecordsetWrite.LockType = 4
            oRecordsetWrite.CursorLocation = 3
            oRecordsetWrite.CursorType = 0
            oRecordsetWrite.CacheSize = 10000
            oRecordsetWrite.Open()

            Dim FieldCount = oRecordsetRead.Fields.Count
            Count = 0
            oRecordsetRead.MoveFirst()
            While Not oRecordsetRead.EOF
                oRecordsetWrite.AddNew()
                For i = 0 To FieldCount - 1
                    oRecordsetWrite.Fields(oRecordsetRead.Fields(i).Name).Value = oRecordsetRead.Fields(i).Value
                Next
                Count = Count + 1
                ' Sends rows in batches of 100, so 250 rows go out at 100 and 200, and the
                ' UpdateBatch after the loop sends the last 50.
                If Count = 100 Then
                    Count = 0
                    oRecordsetWrite.UpdateBatch(3)
                End If
                oRecordsetRead.MoveNext()
            End While
            oRecordsetWrite.UpdateBatch(3)
            oRecordsetWrite.Close()

            oCommand.ActiveConnection = LocalConnectionString
            ' Adds only the server rows whose IDStock is not yet local; local rows missing on the
            ' server are kept.
            oCommand.CommandText = "INSERT INTO PreStock SELECT a.* FROM a" & LastSCash & " a LEFT JOIN PreStock p ON p.IDStock = a.IDstock Where p.IDStock is NULL"
            oCommand.Execute()

            oCommand.ActiveConnection = LocalConnectionString
            ' Runs after the insert, so rows that already existed get these five columns from the
            ' server and the others keep their local values.
            oCommand.CommandText = "update PreStock SET Active = a.Active, CountUp = a.CountUp, StartStock = a.StartStock, StopStock = a.StopStock, MaxPresentCount = a.MaxPresentCount from PreStock inner join a" & LastSCash & " a ON a.IDStock = PreStock.IDStock"
            oCommand.Execute()

            oCommand.ActiveConnection = LocalConnectionString
            oCommand.CommandText = "drop table [a" & LastSCash & "]"
            oCommand.Execute()
        End If
        oRecordsetRead.Close()
        ' When the other tables are unchanged on the server since the last full sync, the run
        ' stops here with exit code 0 and leaves the flag file as it is.
        If CheckUpdateTable() Then Environment.Exit(0)


        ' These tables are only added to, matched on Id; existing local rows are never updated or
        ' deleted.
        For Each TableName In New String() {"PreStockType", "PrePresentType"}

            oRecordsetRead.ActiveConnection = ServerConnectionString
            oRecordsetRead.Source = "select * from " & TableName
            oRecordsetRead.LockType = 1
            oRecordsetRead.CursorLocation = 3
            oRecordsetRead.CursorType = 0
            oRecordsetRead.CacheSize = 10000
            oRecordsetRead.Open()
            Count = 0
            If Not oRecordsetRead.EOF Then

                oCommand.ActiveConnection = LocalConnectionString
                oCommand.CommandText = "IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[a" & LastSCash & "]') AND type in (N'U')) drop table [a" & LastSCash & "]"
                oCommand.Execute()

                oCommand.ActiveConnection = LocalConnectionString
                oCommand.CommandText = "select * into a" & LastSCash & " from " & TableName & " Where 1 = 2"
                oCommand.Execute


                oRecordsetWrite.ActiveConnection = LocalConnectionString
                oRecordsetWrite.Source = "select * from a" & LastSCash
                oRecordsetWrite.LockType = 4
                oRecordsetWrite.CursorLocation = 3
                oRecordsetWrite.CursorType = 0
                oRecordsetWrite.CacheSize = 10000
                oRecordsetWrite.Open()

                Dim FieldCount = oRecordsetRead.Fields.Count
                Count = 0
                oRecordsetRead.MoveFirst()
                While Not oRecordsetRead.EOF
                    oRecordsetWrite.AddNew()
                    For i = 0 To FieldCount - 1
                        oRecordsetWrite.Fields(oRecordsetRead.Fields(i).Name).Value = oRecordsetRead.Fields(i).Value
                    Next
                    oRecordsetRead.MoveNext()
                End While
                ' No intermediate batches here, so all rows of the table are sent in this single
                ' UpdateBatch.
                oRecordsetWrite.UpdateBatch(3)
                oRecordsetWrite.Close()

                oCommand.ActiveConnection = LocalConnectionString
                oCommand.CommandText = "INSERT INTO " & TableName & " SELECT b.* FROM a" & LastSCash & " b LEFT JOIN " & TableName & " p ON p.Id = b.Id Where p.Id is NULL"
                ' Sets a 120-second timeout on the shared command; later commands reuse that same
                ' object.
                oCommand.Properties.Item("Command Time Out").Value = 120
                oCommand.Execute()

                oCommand.ActiveConnection = LocalConnectionString
                oCommand.CommandText = "drop table a" & LastSCash
                oCommand.Execute()
            End If
            oRecordsetRead.Close()
        Next

        Console.WriteLine("Заполняем PreProduct")
        oRecordsetRead.ActiveConnection = ServerConnectionString
        oRecordsetRead.Source = "select * from PreProduct"
        oRecordsetRead.LockType = 1
        oRecordsetRead.CursorLocation = 3
        oRecordsetRead.CursorType = 0
        oRecordsetRead.CacheSize = 10000
        oRecordsetRead.Open()
        Count = 0
        ' An empty PreProduct on the server leaves the local table untouched.
        If Not oRecordsetRead.EOF Then

            oCommand.ActiveConnection = LocalConnectionString
            oCommand.CommandText = "IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[a" & LastSCash & "]') AND type in (N'U')) drop table [a" & LastSCash & "]"
            oCommand.Execute()

            oCommand.ActiveConnection = LocalConnectionString
            oCommand.CommandText = "select * into a" & LastSCash & " from PreProduct Where 1 = 2"
            oCommand.Execute()

            oRecordsetWrite.ActiveConnection = LocalConnectionString
            oRecordsetWrite.Source = "select * from a" & LastSCash
            oRecordsetWrite.LockType = 4
            oRecordsetWrite.CursorLocation = 3
            oRecordsetWrite.CursorType = 0
            oRecordsetWrite.CacheSize = 10000
            oRecordsetWrite.Open()

            Dim FieldCount = oRecordsetRead.Fields.Count
            Count = 0
            While Not oRecordsetRead.EOF
                oRecordsetWrite.AddNew()
                For i = 0 To FieldCount - 1
                    oRecordsetWrite.Fields(oRecordsetRead.Fields(i).Name).Value = oRecordsetRead.Fields(i).Value
                Next
                Count = Count + 1
                If Count = 100 Then
                    Count = 0
                    oRecordsetWrite.UpdateBatch(3)
                End If
                oRecordsetRead.MoveNext()
            End While
            oRecordsetWrite.UpdateBatch(3)
            oRecordsetWrite.Close()

            oCommand.ActiveConnection = LocalConnectionString
            ' Full replace: all local rows are deleted, then every staged server row is inserted,
            ' so the column order of the two tables must match for SELECT *.
            oCommand.CommandText = "delete from PreProduct"
            oCommand.Execute()
            oCommand.ActiveConnection = LocalConnectionString
            oCommand.CommandText = "INSERT INTO PreProduct SELECT * FROM a" & LastSCash & " a"
            oCommand.Properties.Item("Command Time Out").Value = 120
            oCommand.Execute()

            oCommand.ActiveConnection = LocalConnectionString
            oCommand.CommandText = "drop table a" & LastSCash
            oCommand.Execute()
        End If
        oRecordsetRead.Close()

        ' The same full replace is applied to these tables; PrePresent is bracketed as it is in
        ' the SQL text.
        For Each TableName In {"PreConditions", "[PrePresent]", "PreSklad"}
            Console.WriteLine("Заполняем " & TableName)
            oRecordsetRead.ActiveConnection = ServerConnectionString
            oRecordsetRead.Source = "select * from " & TableName
            oRecordsetRead.LockType = 1
            oRecordsetRead.CursorLocation = 3
            oRecordsetRead.CursorType = 0
            oRecordsetRead.CacheSize = 10000
            oRecordsetRead.Open()
            Count = 0
            If Not oRecordsetRead.EOF Then

                oCommand.ActiveConnection = LocalConnectionString
                oCommand.CommandText = "IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[a" & LastSCash & "]') AND type in (N'U')) drop table [a" & LastSCash & "]"
                oCommand.Execute()

                oCommand.ActiveConnection = LocalConnectionString
                oCommand.CommandText = "select * into a" & LastSCash & " from " & TableName & " Where 1 = 2"
                oCommand.Execute

                oRecordsetWrite.ActiveConnection = LocalConnectionString
                oRecordsetWrite.Source = "select * from a" & LastSCash
                oRecordsetWrite.LockType = 4
                oRecordsetWrite.CursorLocation = 3
                oRecordsetWrite.CursorType = 0
                oRecordsetWrite.CacheSize = 10000
                oRecordsetWrite.Open()

                Dim FieldCount = oRecordsetRead.Fields.Count

                Count = 0
                While Not oRecordsetRead.EOF
                    oRecordsetWrite.AddNew()
                    For i = 0 To FieldCount - 1
                        oRecordsetWrite.Fields(oRecordsetRead.Fields(i).Name).Value = oRecordsetRead.Fields(i).Value
                    Next
                    Count = Count + 1
                    If Count = 100 Then
                        Count = 0
                        oRecordsetWrite.UpdateBatch(3)
                    End If
                    oRecordsetRead.MoveNext()
                End While
                oRecordsetWrite.UpdateBatch(3)
                oRecordsetWrite.Close()

                oCommand.ActiveConnection = LocalConnectionString
                oCommand.CommandText = "delete from " & TableName
                oCommand.Execute()
                oCommand.ActiveConnection = LocalConnectionString
                oCommand.CommandText = "INSERT INTO " & TableName & " SELECT * FROM a" & LastSCash & " a"
                oCommand.Properties.Item("Command Time Out").Value = 120
                oCommand.Execute()

                oCommand.ActiveConnection = LocalConnectionString
                oCommand.CommandText = "drop table a" & LastSCash
                oCommand.Execute()
            Else
                ' An empty server table also empties the local one, unlike PreProduct above.
                oCommand.ActiveConnection = LocalConnectionString
                oCommand.CommandText = "delete from " & TableName
                oCommand.Execute()
            End If
            oRecordsetRead.Close()

        Next



        oRecordsetRead = Nothing
        oCommand = Nothing

        ' Reached only after a full sync, so the next run skips the reference tables until the
        ' server time differs from this value.
        File.WriteAllText(FullFileName, MaxDate.ToString("yyyy-MM-dd HH:mm:ss"))

        Environment.Exit(0)
err_:
        ' Resume log_ clears the error state before cleanup; the handler lists VBScript error
        ' details, then the ADO errors of the read connection.
        Console.WriteLine(Now & " " & Err().Source & " " & Err().Description & " " & Err.Number)
        Resume log_
log_:
        ' Cleanup must not raise again, for example when the read recordset never got a
        ' connection.
        On Error Resume Next
        For Each adoError In oRecordsetRead.ActiveConnection.Errors
            Console.WriteLine(Now & adoError.Source & " " & adoError.Description & " " & adoError.Number)
        Next
        oRecordsetRead = Nothing
        oRecordsetWrite = Nothing
        oCommand = Nothing
        Environment.Exit(1)

    End Sub


    ''' <summary>
    ''' Returns True only when the flag file exists, is not empty and holds exactly the formatted
    ''' MaxDate, meaning none of the six tables changed since the last full sync; PreStock is not
    ''' among them, since Main syncs it before calling this.
    ''' </summary>
    Public Function CheckUpdateTable() As Boolean
        Dim DBName As String = "DB_1C8_1"

        Dim LastMaxDate As String = ""
        If System.IO.File.Exists(FullFileName) Then
            LastMaxDate = System.IO.File.ReadAllText(FullFileName)
        Else
            ' The query below still runs, so MaxDate is set and can be saved at the end of Main.
            CheckUpdateTable = False
        End If

        oRecordsetRead.ActiveConnection = ServerConnectionString
        ' Takes the latest write time recorded in the server's index usage statistics for the six
        ' reference tables in the named database.
        oRecordsetRead.Source = "SELECT MAX(last_user_update) FROM sys.dm_db_index_usage_stats WHERE database_id = DB_ID( '" & DBName & "') AND (OBJECT_ID = OBJECT_ID('PreProduct') OR OBJECT_ID = OBJECT_ID('PreConditions') OR OBJECT_ID = OBJECT_ID('PrePresent') OR OBJECT_ID = OBJECT_ID('PreSklad') OR OBJECT_ID = OBJECT_ID('PreStockType') OR OBJECT_ID = OBJECT_ID('PrePresentType'))"
        oRecordsetRead.LockType = 1
        oRecordsetRead.CursorLocation = 3
        oRecordsetRead.CursorType = 0
        oRecordsetRead.CacheSize = 10000
        oRecordsetRead.Open()

        ' A NULL result keeps the previous MaxDate, which on a first call is the Date default.
        If Not IsDBNull(oRecordsetRead.Fields(0).Value) Then MaxDate = oRecordsetRead.Fields(0).Value

        If LastMaxDate = "" Then
            CheckUpdateTable = False
        Else
            ' Both sides use the same format that Main writes, so any change in that format forces
            ' a full sync.
            If (MaxDate.ToString("yyyy-MM-dd HH:mm:ss") <> LastMaxDate) Then
                CheckUpdateTable = False
            Else
                CheckUpdateTable = True
            End If
        End If
        oRecordsetRead.Close()
    End Function

End Module
