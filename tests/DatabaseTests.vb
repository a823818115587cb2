' The database jobs, against the stand-in (stubs/AzureSql/start.sh) with the shipped Config.
' Rows are set up and checked straight in the stand-in's SQLite file, so that every run starts the same.
Public Class DatabaseTests
    ''' <summary>
    ''' Four levels up from the test output folder is the repository's stubs/AzureSql folder, so
    ''' this path holds only while the build output stays that deep.
    ''' </summary>
    Private Shared ReadOnly sDbFile As String = Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "stubs", "AzureSql", "azure.db")
    Private ReadOnly oAzure As New DLL_Azure.clsAzure

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets a fresh oAzure on which
    ''' bTestAzureConn has already run; its result is not checked here.
    ''' </summary>
    Public Sub New()
        oAzure.bTestAzureConn()
    End Sub

    ' Runs SQL on the stand-in's database with the values as parameters $1, $2, ...; gives the first value read.
    Private Shared Function Db(sql As String, ParamArray values As Object()) As Object
        ' Mode=ReadWrite opens an existing file only, so a missing azure.db fails here instead of
        ' creating an empty database.
        Using conn As New SqliteConnection("Data Source=" & sDbFile & ";Mode=ReadWrite"), cmd = conn.CreateCommand()
            conn.Open()
            cmd.CommandText = sql
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("$" & (i + 1), values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Shared Sub SetKey(name As String, header As String, format As String, zero As Integer, nextNo As Integer)
        ' Deleting first makes the insert work whether or not the key exists, so every test starts
        ' from exactly these values.
        Db("DELETE FROM key_setting WHERE key_name = $1", name)
        Db("INSERT INTO key_setting (key_name, key_header, key_dt_format, key_zero, key_next_no) VALUES ($1, $2, $3, $4, $5)", name, header, format, zero, nextNo)
    End Sub

    <Fact>
    Public Sub TestConnIsTrueWithTheShippedConfig()
        Assert.True(New DLL_Azure.clsAzure().bTestAzureConn())
    End Sub

    <Fact>
    Public Sub FirstNonQueryAndFirstReaderOnANewClsAzureWork()
        Db("DELETE FROM patient WHERE pat_id = $1", "T_FIRST")
        Assert.True(New DLL_Azure.clsAzure().bExNonQuery("INSERT INTO patient (pat_id) VALUES ('T_FIRST')"))
        Assert.Equal("T_FIRST", New DLL_Azure.clsAzure().sExReader("SELECT pat_id FROM patient WHERE pat_id = 'T_FIRST'", "pat_id"))
        ' The NULL column ahead of pat_id checks that the value is found by column name, not by
        ' position.
        Assert.Equal("T_FIRST", oAzure.sExReader("SELECT NULL AS n, pat_id FROM patient WHERE pat_id = 'T_FIRST'", "pat_id"))
    End Sub

    <Fact>
    Public Sub ReaderGivesEmptyForNoRowAndNonQueryFalseForABadStatement()
        Db("DELETE FROM patient WHERE pat_id = $1", "T_NONE")
        Assert.Equal("", oAzure.sExReader("SELECT pat_id FROM patient WHERE pat_id = 'T_NONE'", "pat_id"))
        ' no_such_table does not exist, so the server answers with an error and bExNonQuery is
        ' expected to give False.
        Assert.False(oAzure.bExNonQuery("UPDATE no_such_table SET x = 1"))
    End Sub

    <Fact>
    Public Sub QueryFillsDataViewAndUpdateDataSetShowsNewRows()
        Db("DELETE FROM patient WHERE pat_id LIKE 'T_DS%'")
        Db("INSERT INTO patient (pat_id) VALUES ($1)", "T_DS1")
        Dim loaded As New DLL_Azure.clsAzure("SELECT pat_id FROM patient WHERE pat_id LIKE 'T_DS%' ORDER BY pat_id")
        Assert.Equal(1, loaded.DataView.Count)
        ' This row is added after loading, so the assertion below holds only if updateDataSet runs
        ' the query again.
        Db("INSERT INTO patient (pat_id) VALUES ($1)", "T_DS2")
        loaded.updateDataSet()
        Assert.Equal({"T_DS1", "T_DS2"}, loaded.DataTable.Rows.Cast(Of DataRow).Select(Function(r) r("pat_id").ToString()))
    End Sub

    <Fact>
    Public Sub RollbackUndoesCommitKeepsAndCommitWithNoTransactionIsFalse()
        Db("DELETE FROM patient WHERE pat_id IN ($1, $2)", "T_TX1", "T_TX2")
        oAzure.beginTransaction()
        Assert.True(oAzure.bExNonQuery("INSERT INTO patient (pat_id) VALUES ('T_TX1')"))
        Assert.True(oAzure.bRollBackTransaction())
        oAzure.beginTransaction()
        Assert.True(oAzure.bExNonQuery("INSERT INTO patient (pat_id) VALUES ('T_TX2')"))
        Assert.True(oAzure.bCommitTransaction())
        ' group_concat joins the matching ids; only T_TX2 is expected, since the T_TX1 insert was
        ' rolled back.
        Assert.Equal("T_TX2", Db("SELECT group_concat(pat_id) FROM patient WHERE pat_id IN ($1, $2)", "T_TX1", "T_TX2").ToString())
        ' No transaction is open after the commit above, so a second commit is expected to give
        ' False.
        Assert.False(oAzure.bCommitTransaction())
    End Sub

    <Fact>
    Public Sub KeyWithoutDateFormatIsHeaderAndPaddedNumberAndUnknownKeyIsEmpty()
        ' Header T, width 5 and next number 42 are expected to give T plus 42 padded to five
        ' digits, T00042.
        SetKey("t_plain", "T", "", 5, 42)
        Assert.Equal("T00042", oAzure.sGetPrimaryKey("t_plain"))
        Assert.Equal("", oAzure.sGetPrimaryKey("t_no_such_key"))
    End Sub

    <Fact>
    Public Sub KeyWithDateFormatStartsAtOneInANewPeriodThenFollowsTheCounter()
        ' R followed by the current year and month; registrations under it are deleted next, so
        ' the period looks new to sGetPrimaryKey.
        Dim period = "R" & Now.ToString("yyyyMM")
        Db("DELETE FROM registration WHERE reg_id LIKE $1", period & "%")
        SetKey("reg_id", "R", "yyyyMM", 4, 7)
        Assert.Equal(period & "0001", oAzure.sGetPrimaryKey("reg_id"))
        ' Although key_next_no was set to 7, a new period is expected to reset it to 1; SQLite
        ' returns integers as Long, hence 1L.
        Assert.Equal(1L, Db("SELECT key_next_no FROM key_setting WHERE key_name = $1", "reg_id"))
        Db("INSERT INTO registration (reg_id) VALUES ($1)", period & "0001")
        Assert.True(oAzure.bIncreasePrimaryKey("reg_id"))
        Assert.Equal(period & "0002", oAzure.sGetPrimaryKey("reg_id"))
    End Sub

    <Fact>
    Public Sub HasPrimaryKeyTellsPresentFromAbsent()
        Db("DELETE FROM patient WHERE pat_id IN ($1, $2)", "T_HAS", "T_NONE")
        Db("INSERT INTO patient (pat_id) VALUES ($1)", "T_HAS")
        Assert.True(oAzure.bHasPrimaryKey("patient", "pat_id", "T_HAS"))
        Assert.False(oAzure.bHasPrimaryKey("patient", "pat_id", "T_NONE"))
    End Sub
End Class
