''' <summary>
''' Each test imports through ClsRegionalLangImport as a caller does, against a fresh product database
''' made from src/schema.sql and a source table that the test fills.
''' </summary>
Public Class RegionalLangImportTests
    Private Const Product As String = "RegionalImportTest"
    Private Const ProductDatabase As String = "regional_test_product"
    Private Const SourceDatabase As String = "regional_test_source"
    ''' <summary>
    ''' The tests assert on this file's text, and the constructor deletes it so that each test reads
    ''' only what its own import logged.
    ''' </summary>
    Private ReadOnly LogPath As String = Path.Combine(Application.StartupPath, "logs", "RegionalLanguageImport_log.txt")

    Public Sub New()
        ' The constructor drops and re-creates both databases and fills them, so no test depends
        ' on another. The "use" makes schema.sql build its tables in the product database.
        ' Parameters carry the quote in O'Neil Syrup and the Tamil and Hindi text. The source rows
        ' cover a matched item with regional text, a matched item whose regional text is a blank,
        ' and a name that med_item_hdr lacks.
        Execute("drop database if exists " & ProductDatabase & "; drop database if exists " & SourceDatabase & ";" &
                "create database " & ProductDatabase & " character set utf8mb4; create database " & SourceDatabase & " character set utf8mb4;" &
                "use " & ProductDatabase & ";" & File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")) &
                "insert into med_item_hdr values ('IT001', @paracetamol), ('IT002', @oneil);" &
                "create table " & SourceDatabase & ".item_names (Item_Name varchar(200), Item_Name_In_Regional_Lang varchar(400), Regional_Language_Name varchar(100)) character set utf8mb4;" &
                "insert into " & SourceDatabase & ".item_names values (@paracetamol, @tamil, 'Tamil'), (@oneil, ' ', 'Hindi'), ('Unknown Item', @hindi, 'Hindi');",
                New MySqlParameter("@paracetamol", "Paracetamol"), New MySqlParameter("@oneil", "O'Neil Syrup"),
                New MySqlParameter("@tamil", "பால்"), New MySqlParameter("@hindi", "अज्ञात"))
        File.Delete(LogPath)
    End Sub

    ''' <summary>
    ''' Returns column 0 of each row as a string, so any query read through it must yield text as
    ''' its first column.
    ''' </summary>
    Private Shared Function Execute(ByVal sql As String, ByVal ParamArray parameters As MySqlParameter()) As String()
        Using connection As New MySqlConnection(ConfigurationManager.ConnectionStrings(Product).ConnectionString)
            connection.Open()
            Dim command As New MySqlCommand(sql, connection)
            command.Parameters.AddRange(parameters)
            Using reader = command.ExecuteReader()
                Dim rows As New List(Of String)
                While reader.Read()
                    rows.Add(reader.GetString(0))
                End While
                Return rows.ToArray()
            End Using
        End Using
    End Function

    Private Shared Function ImportedRows() As String()
        ' concat_ws skips NULLs, so an empty segment between bars in the expected rows means the
        ' column holds an empty string, not NULL.
        Return Execute("select concat_ws('|', MUIH_ITEM_CODE, MUIH_MED_ITEM_NAME, MUIH_UNICODE_ITEM_NAME, MUIH_ITEM_HEXA_CODE, MUIH_UNICODE_lANGUAGE) from " &
                       ProductDatabase & ".med_unicode_item_hdr order by MUIH_MED_ITEM_NAME")
    End Function

    Private Shared Function NewImport(ByVal table As String, Optional ByVal productDatabasename As String = ProductDatabase) As ClsRegionalLangImport
        Return New ClsRegionalLangImport With {.psourcedatabasename = SourceDatabase, .ptablename = table,
                                               .pproduct_databasename = productDatabasename, .pproduct_name = Product}
    End Function

    <Fact>
    Public Sub ImportAndCommitCopiesEveryRow()
        Dim import = NewImport("item_names")
        Assert.True(import.getconnection())
        Assert.True(import.generateInsert_query())
        Assert.True(import.CommitTransaction())
        ' Rows come sorted by item name. The expected hex code has four digits for each UTF-16
        ' unit: the four Tamil units give sixteen digits and the six Hindi units give twenty-four.
        ' The blank regional name has an empty hex code, and Unknown Item, which has no match in
        ' med_item_hdr, has an empty item code.
        Assert.Equal({"IT002|O'Neil Syrup| ||Hindi", "IT001|Paracetamol|பால்|0BAA0BBE0BB20BCD|Tamil", "|Unknown Item|अज्ञात|0905091C094D091E093E0924|Hindi"},
                     ImportedRows())
    End Sub

    <Fact>
    Public Sub RevertLeavesTheTableAsItWas()
        Dim import = NewImport("item_names")
        Assert.True(import.getconnection())
        Assert.True(import.generateInsert_query())
        ' The test expects RevertTransaction to undo the inserts that generateInsert_query made,
        ' so the table stays empty.
        import.RevertTransaction()
        Assert.Empty(ImportedRows())
    End Sub

    <Fact>
    Public Sub MissingSourceTableGivesFalseAndIsLogged()
        Dim import = NewImport("no_such_table")
        Assert.True(import.getconnection())
        Assert.False(import.generateInsert_query())
        import.CommitTransaction() ' as a caller may after a failed import: nothing is left to commit
        Assert.Empty(ImportedRows())
        Assert.Contains("Table '" & SourceDatabase & ".no_such_table' doesn't exist", File.ReadAllText(LogPath))
    End Sub

    <Fact>
    Public Sub FailedCommitGivesFalseAndIsLogged()
        Dim import = NewImport("item_names")
        Assert.True(import.getconnection())
        Assert.True(import.generateInsert_query())
        ' The import's connection is lost before the commit.
        Execute("kill @id", New MySqlParameter("@id", CLng(Execute("select cast(id as char) from information_schema.processlist where db = @db", New MySqlParameter("@db", ProductDatabase))(0))))
        Assert.False(import.CommitTransaction())
        ' Nothing is committed, so the product table stays empty.
        Assert.Empty(ImportedRows())
        Assert.Contains("Failed to read the result set", File.ReadAllText(LogPath))
    End Sub

    <Fact>
    Public Sub MissingProductDatabaseGivesFalseAndIsLogged()
        ' The product database named here does not exist, so getconnection must return False and
        ' log the server's error.
        Assert.False(NewImport("item_names", "no_such_product").getconnection())
        Assert.Contains("Unknown database 'no_such_product'", File.ReadAllText(LogPath))
    End Sub

    <Fact>
    Public Sub CreatePreprintDllKeepsOneHelper()
        Dim import = NewImport("item_names")
        Assert.True(import.CreatePreprintDll())
        Dim helper = import.vbEPTDll
        Assert.True(import.CreatePreprintDll())
        ' Assert.Same checks reference identity, so the second call must keep the first helper
        ' object, not make a new one.
        Assert.Same(helper, import.vbEPTDll)
    End Sub
End Class
