''' <summary>
''' Does a caller's part: mono RegionalLanguageImportExample.exe &lt;source database&gt; &lt;source table&gt;
''' &lt;product database&gt; &lt;product name&gt;. App.config holds the product's connectionStrings entry.
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Dim import As New Regional_Language_Import.ClsRegionalLangImport
        import.psourcedatabasename = args(0)
        import.ptablename = args(1)
        import.pproduct_databasename = args(2)
        import.pproduct_name = args(3)
        Console.WriteLine("getconnection: " & import.getconnection())
        Dim inserted As Boolean = import.generateInsert_query()
        Console.WriteLine("generateInsert_query: " & inserted)
        If inserted Then
            import.CommitTransaction()
        End If
    End Sub
End Module
