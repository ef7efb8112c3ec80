' Stands in for SQL Server's BACKUP DATABASE, in the one form the WinApp's backup script holds
' (db.zip's scripts\backup.sql, run by FrmInicial.btnBackup_Click): after its comment lines,
' BACKUP DATABASE <name> TO DISK = '<file>'. The file gets a dump of that database: its sql_mode,
' each table's CREATE TABLE and its rows as INSERTs. The file is named as on SQL Server's Windows host: its drive
' is this machine's root and its backslashes are folders (C:\www\pos\db\x.bak is /www/pos/db/x.bak).
Imports System.IO
Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient

Friend Module SqlServerBackup

    Private ReadOnly Statement As New Regex("^(?:\s*--[^\n]*\n)*\s*BACKUP\s+DATABASE\s+(\w+)\s+TO\s+DISK\s*=\s*'([^']*)'\s*$", RegexOptions.IgnoreCase)

    ''' <summary>Runs sql when it is a BACKUP DATABASE statement; False when it is not one.</summary>
    Public Function Run(sql As String, connection As MySqlConnection) As Boolean
        Dim m = Statement.Match(If(sql, ""))
        If Not m.Success Then Return False
        Dim database = m.Groups(1).Value
        Dim tables As New List(Of String)
        Using cmd As New MySqlCommand("SELECT TABLE_NAME FROM information_schema.TABLES WHERE TABLE_SCHEMA = @db AND TABLE_TYPE = 'BASE TABLE' ORDER BY TABLE_NAME", connection)
            cmd.Parameters.AddWithValue("@db", database)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    tables.Add(r.GetString(0))
                End While
            End Using
        End Using
        Using dump As New StreamWriter(Regex.Replace(m.Groups(2).Value, "^[A-Za-z]:", "").Replace("\"c, "/"c))
            ' SHOW CREATE TABLE quotes names as the session's sql_mode says: the dump sets that mode first.
            Using cmd As New MySqlCommand("SELECT @@SESSION.sql_mode", connection)
                dump.WriteLine($"SET sql_mode = '{cmd.ExecuteScalar()}';")
            End Using
            For Each table In tables
                Dim name = $"`{database}`.`{table}`"
                Using cmd As New MySqlCommand("SHOW CREATE TABLE " & name, connection), r = cmd.ExecuteReader()
                    r.Read()
                    dump.WriteLine(r.GetString(1) & ";")
                End Using
                ' Each row's values, quoted by MariaDB itself (QUOTE gives NULL for a null).
                Dim values As String
                Using cmd As New MySqlCommand("SELECT GROUP_CONCAT(CONCAT('QUOTE(`', COLUMN_NAME, '`)') ORDER BY ORDINAL_POSITION) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = @db AND TABLE_NAME = @table", connection)
                    cmd.Parameters.AddWithValue("@db", database)
                    cmd.Parameters.AddWithValue("@table", table)
                    values = CStr(cmd.ExecuteScalar())
                End Using
                Using cmd As New MySqlCommand($"SELECT CONCAT_WS(',', {values}) FROM {name}", connection), r = cmd.ExecuteReader()
                    While r.Read()
                        dump.WriteLine($"INSERT INTO `{table}` VALUES ({r.GetString(0)});")
                    End While
                End Using
            Next
        End Using
        Return True
    End Function

End Module
