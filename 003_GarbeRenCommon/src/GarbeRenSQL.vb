Imports System.Data.SQLite
Imports System.Globalization
Imports GarbeRen.Common.Models

''' <summary>
''' The project database (garberen.s3db beside the project): SolveLog holds one row per solve of an
''' option set drawing, SolveIndex the option set drawings last collected from the project sheets.
''' </summary>
Public Module GarbeRenSQL

    Private Function OpenDb(db As String) As SQLiteConnection
        ' Callers build the path with backslashes; the native library takes it as it is.
        Dim cn As New SQLiteConnection("Data Source=" & db.Replace("\"c, IO.Path.DirectorySeparatorChar))
        cn.Open()
        Using cmd As New SQLiteCommand("CREATE TABLE IF NOT EXISTS SolveLog (OptSetCode TEXT, SourceFile TEXT, SolveFile TEXT, DateSolved TEXT);" &
                                       "CREATE TABLE IF NOT EXISTS SolveIndex (OptSetCode TEXT, SourceName TEXT, SourceCategory TEXT, SourceFile TEXT, SourceFileCat INTEGER, " &
                                       "SolveName TEXT, SolveCategory TEXT, SolveFile TEXT, SolveFileCat INTEGER);", cn)
            cmd.ExecuteNonQuery()
        End Using
        Return cn
    End Function

    Private Sub AddParam(cmd As SQLiteCommand, name As String, val As Object)
        cmd.Parameters.AddWithValue(name, If(val, DBNull.Value))
    End Sub

    Private Function FilePathOf(fm As FileModel) As String
        If fm Is Nothing Then Return Nothing
        Return fm.FilePath
    End Function

    ''' <summary>
    ''' Logs that si was solved now.
    ''' </summary>
    Public Sub AddSolveLogItem(db As String, si As SolveItem)
        Using cn As SQLiteConnection = OpenDb(db)
            Using cmd As New SQLiteCommand("INSERT INTO SolveLog (OptSetCode, SourceFile, SolveFile, DateSolved) VALUES (@code, @src, @slv, @date)", cn)
                AddParam(cmd, "@code", si.OptSet.Code)
                AddParam(cmd, "@src", FilePathOf(si.SourceFile))
                AddParam(cmd, "@slv", FilePathOf(si.SolveFile))
                AddParam(cmd, "@date", Date.Now.ToString("s", CultureInfo.InvariantCulture))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The last time si's option set was solved from its source file (paths compared ignoring
    ''' case), or Date.MinValue when it never was.
    ''' </summary>
    Public Function GetSolveLogDate(db As String, si As SolveItem) As Date
        Using cn As SQLiteConnection = OpenDb(db)
            Using cmd As New SQLiteCommand("SELECT MAX(DateSolved) FROM SolveLog WHERE OptSetCode = @code AND SourceFile = @src COLLATE NOCASE", cn)
                AddParam(cmd, "@code", si.OptSet.Code)
                AddParam(cmd, "@src", FilePathOf(si.SourceFile))
                Dim res As Object = cmd.ExecuteScalar()
                If res Is Nothing OrElse IsDBNull(res) Then Return Date.MinValue
                Return Date.Parse(CStr(res), CultureInfo.InvariantCulture)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Replaces the stored solve index with soList.
    ''' </summary>
    Public Sub SaveSolveIndex(db As String, soList As List(Of SolveItem))
        Using cn As SQLiteConnection = OpenDb(db)
            Using tr As SQLiteTransaction = cn.BeginTransaction()
                Using cmd As New SQLiteCommand("DELETE FROM SolveIndex", cn, tr)
                    cmd.ExecuteNonQuery()
                End Using
                For Each si As SolveItem In soList
                    Using cmd As New SQLiteCommand("INSERT INTO SolveIndex VALUES (@code, @srcName, @srcCat, @src, @srcFileCat, @slvName, @slvCat, @slv, @slvFileCat)", cn, tr)
                        AddParam(cmd, "@code", si.OptSet.Code)
                        AddParam(cmd, "@srcName", si.SourceFile.Name)
                        AddParam(cmd, "@srcCat", si.SourceFile.Category)
                        AddParam(cmd, "@src", si.SourceFile.FilePath)
                        AddParam(cmd, "@srcFileCat", si.SourceFile.FileCat)
                        AddParam(cmd, "@slvName", If(si.SolveFile Is Nothing, Nothing, si.SolveFile.Name))
                        AddParam(cmd, "@slvCat", If(si.SolveFile Is Nothing, Nothing, si.SolveFile.Category))
                        AddParam(cmd, "@slv", FilePathOf(si.SolveFile))
                        AddParam(cmd, "@slvFileCat", If(si.SolveFile Is Nothing, 0, si.SolveFile.FileCat))
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                tr.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads the stored solve index. Option sets are looked up in lspecFile; an item whose set is
    ''' no longer there keeps a bare set with its code and is marked IsValid False.
    ''' </summary>
    Public Function GetSolveIndex(db As String, lspecFile As String) As List(Of SolveItem)
        Dim result As New List(Of SolveItem)
        Using cn As SQLiteConnection = OpenDb(db)
            Using cmd As New SQLiteCommand("SELECT OptSetCode, SourceName, SourceCategory, SourceFile, SourceFileCat, SolveName, SolveCategory, SolveFile, SolveFileCat FROM SolveIndex", cn)
                Using rdr As SQLiteDataReader = cmd.ExecuteReader()
                    While rdr.Read()
                        Dim code As String = CStr(rdr("OptSetCode"))
                        Dim ost As OptSet = GarbeRenXml.GetOptSet(lspecFile, New OptSet(code), True)
                        Dim si As New SolveItem(If(ost, New OptSet(code)),
                                                New FileModel(DbStr(rdr("SourceName")), DbStr(rdr("SourceCategory")), DbStr(rdr("SourceFile")), CInt(rdr("SourceFileCat")), False),
                                                New FileModel(DbStr(rdr("SolveName")), DbStr(rdr("SolveCategory")), DbStr(rdr("SolveFile")), CInt(rdr("SolveFileCat")), False))
                        si.IsValid = ost IsNot Nothing
                        result.Add(si)
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    Private Function DbStr(val As Object) As String
        If IsDBNull(val) Then Return ""
        Return CStr(val)
    End Function

End Module
