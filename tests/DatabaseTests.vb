''' <summary>
''' Traducteur's statements, sent through its DbData and FileLigne to the SQL Server Compact
''' replacement, as MainWindow and File send them (their windows need WPF, which Mono lacks).
''' </summary>
Public Class DatabaseTests

    ''' <summary>
    ''' Each statement runs in turn through the same DbData, which is disposed once all have run.
    ''' </summary>
    Private Shared Sub Execute(ParamArray statements As String())
        Using db As New DbData
            For Each sql As String In statements
                db.CommandText = sql
                db.ExecuteNonquery()
            Next
        End Using
    End Sub

    Private Shared Function Scalar(sql As String) As Object
        Using db As New DbData
            db.CommandText = sql
            Return db.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' CreateBase, then MajBase's steps on the new base, each run while MajBase's own reader
    ''' is open; a second start finds the table and the index, and version 1.61.
    ''' </summary>
    <Fact>
    Public Sub NewBaseIsUpgradedToVersion161()
        ' DbData.ConnectionString is shared, so every later DbData in the test opens this file. It
        ' sits in a new random temp folder, so each run gets an empty base. CreateDatabase must
        ' come first because SqlCeConnection opens with ReadWrite and will not create a missing
        ' file.
        DbData.ConnectionString = "Data Source=" & Path.Combine(StandInServer.NewFolder(), "bdd.sdf")
        Using engine As New Data.SqlServerCe.SqlCeEngine(DbData.ConnectionString)
            engine.CreateDatabase()
        End Using
        ' SqlCeCommand.Translate rewrites "bigint identity PRIMARY KEY" to "INTEGER PRIMARY KEY
        ' AUTOINCREMENT", so these ids are SQLite rowids.
        Execute("CREATE TABLE Files (IdFile bigint identity PRIMARY KEY, FileName nvarchar(200), DateHeure datetime, Title nvarchar(200))",
                "CREATE TABLE FileContent (IdLine bigint identity PRIMARY KEY, IdFile bigint, header nvarchar(1000), texte nvarchar(4000), texteTraduit nvarchar(4000))")

        ' Each key is a check query, and an empty result means its value statements still have to
        ' run. Translate turns INFORMATION_SCHEMA.Tables and INDEXES into subqueries on
        ' sqlite_master. The two ntext ALTERs become empty text, which ExecuteNonQuery answers
        ' with 0 without running anything.
        Dim steps As New Dictionary(Of String, String()) From {
            {"SELECT 1 FROM INFORMATION_SCHEMA.Tables WHERE TABLE_NAME = 'Settings'",
             {"CREATE TABLE Settings (Version decimal(6,3))", "INSERT INTO Settings VALUES (1.1)",
              "ALTER TABLE FileContent ALTER COLUMN texte ntext", "ALTER TABLE FileContent ALTER COLUMN texteTraduit ntext"}},
            {"SELECT 1 FROM INFORMATION_SCHEMA.INDEXES WHERE INDEX_NAME = 'FileContentHeader'",
             {"CREATE INDEX FileContentHeader ON FileContent (header)"}}}
        Using db As New DbData
            For Each check In steps
                db.CommandText = check.Key
                ' The statements run through Execute's own DbData while this reader is still open,
                ' so the base has to accept writes from a second connection while a read is in
                ' progress.
                Using dr As Data.SqlServerCe.SqlCeDataReader = db.ExecuteReader
                    Assert.False(dr.Read)
                    Execute(check.Value)
                End Using
            Next
            ' The inserted 1.1 is below 1.6, so exactly one row becomes 1.6.
            db.CommandText = "UPDATE Settings SET Version = 1.6 WHERE Version < 1.6"
            db.ExecuteNonquery()
            db.CommandText = "SELECT Version FROM Settings"
            Assert.Equal(1.6D, CDec(db.ExecuteScalar))
            ' The mixed-case "SEttings" still matches, because SQLite compares table names
            ' case-insensitively. The added column has no default, so the existing row gets NULL,
            ' which is checked at the end.
            Execute("ALTER TABLE Settings ADD PcInfosSended bit", "UPDATE SEttings SET Version = 1.61")

            ' The second pass mirrors a second start, where every check now finds its table or
            ' index.
            For Each check In steps
                db.CommandText = check.Key
                Using dr As Data.SqlServerCe.SqlCeDataReader = db.ExecuteReader
                    Assert.True(dr.Read)
                End Using
            Next
        End Using
        Assert.Equal(1.61D, CDec(Scalar("SELECT Version FROM Settings")))
        Assert.Equal(DBNull.Value, Scalar("SELECT PcInfosSended FROM Settings"))
    End Sub

    ''' <summary>
    ''' File.AddFile's transaction (rolled back, then committed and its id read back),
    ''' its lines loaded, a translation typed, proposed again by SearchSame, and the file deleted.
    ''' </summary>
    <Fact>
    Public Sub FileIsStoredTranslatedAndDeleted()
        ' Gives this test its own freshly upgraded base in a new folder.
        NewBaseIsUpgradedToVersion161()
        Dim added As New Date(2026, 12, 15, 20, 43, 0)
        Dim id As Long
        ' The first pass rolls back and leaves 0 lines. The second commits and leaves 2, and its
        ' id overwrites the one read in the rolled-back pass.
        For Each commit As Boolean In {False, True}
            Using db As New DbData
                db.BeginTran()
                db.CommandText = "INSERT INTO Files (FileName, DateHeure, Title) VALUES (@filename, @dateheure, @title)"
                db.Parameters.Add("@filename", "jeu.csv")
                db.Parameters.Add("@dateheure", added)
                db.Parameters.Add("@title", "Jeu")
                db.ExecuteNonquery()
                db.Parameters.Clear()
                ' Translate turns this into last_insert_rowid(), which reads the id of the Files
                ' insert just above.
                db.CommandText = "SELECT @@IDENTITY"
                id = CLng(db.ExecuteScalar)

                db.Parameters.Clear()
                ' The three typed Adds create parameters with no value. Each loop pass fills them,
                ' so one command inserts both rows H1 and H2.
                db.Parameters.Add("@IdFile", id)
                db.Parameters.Add("@header", SqlDbType.NVarChar)
                db.Parameters.Add("@texte", SqlDbType.NVarChar)
                db.Parameters.Add("@texteTraduit", SqlDbType.NVarChar)
                db.CommandText = "INSERT INTO FileContent (IdFile, header, texte, texteTraduit) VALUES (@IdFile, @header, @texte, @texteTraduit)"
                For Each header As String In {"H1", "H2"}
                    db.Parameters("@header").Value = header
                    db.Parameters("@texte").Value = "Hello"
                    db.Parameters("@texteTraduit").Value = ""
                    db.ExecuteNonquery()
                Next
                If commit Then db.CommitTran() Else db.RollbackTran()
            End Using
            Assert.Equal(If(commit, 2L, 0L), CLng(Scalar("SELECT COUNT(*) FROM FileContent")))
        Next

        Using db As New DbData
            db.CommandText = "SELECT IdFile, FileName, DateHeure, Title FROM Files"
            Using dr As Data.SqlServerCe.SqlCeDataReader = db.ExecuteReader()
                Assert.True(dr.Read)
                ' The date bound at insert must come back unchanged through GetDateTime.
                Assert.Equal({id, "jeu.csv", "Jeu"}, {dr.GetInt64(0), dr.GetString(1), dr.GetString(3)})
                Assert.Equal(added, dr.GetDateTime(2))
            End Using
        End Using

        Dim ligne As FileLigne
        Using db As New DbData
            ' The id is a Long, so concatenating it only selects lines of the committed file.
            db.CommandText = "SELECT IdLine, header, texte, texteTraduit FROM FileContent WHERE IdFile = " & id
            Using dr As Data.SqlServerCe.SqlCeDataReader = db.ExecuteReader()
                Assert.True(dr.Read)
                ligne = New FileLigne(dr.GetString(3)) With {.IdLine = dr.GetInt64(0), .Header = dr.GetString(1), .Texte = dr.GetString(2)}
            End Using
        End Using
        ' No statement in this test writes texteTraduit, so the proposal asserted below can only
        ' come from this assignment reaching the base.
        ligne.TexteTraduit = "Bonjour"

        Dim proposals As New List(Of String)
        Using db As New DbData
            ' NOT LIKE '' skips empty translations, so only the H1 line holding "Bonjour"
            ' qualifies.
            db.CommandText = "SELECT texteTraduit FROM FileContent WHERE header = @header AND texteTraduit NOT LIKE ''"
            db.Parameters.Add("@header", "H1")
            Using resultats As Data.SqlServerCe.SqlCeDataReader = db.ExecuteReader
                While resultats.Read
                    proposals.Add(resultats(0).ToString())
                End While
            End Using
        End Using
        Assert.Equal({"Bonjour"}, proposals)

        Execute("DELETE FROM Files WHERE IdFile = " & id)
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM Files")))
    End Sub
End Class
