' Copies regional-language item names from a source table into med_unicode_item_hdr in the product
' database, all inside one transaction. A caller first sets the database, table and product-name
' properties, then calls getconnection, which creates the COM helper, opens the shared connection
' and starts Transaction_Obj. generateInsert_query then reads each source row, looks up its item
' code and inserts one row for it. CommitTransaction or RevertTransaction ends the work and closes
' the connection. The connection and transaction are module-level in Modfunction, so every
' instance shares them.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data

Public Class ClsRegionalLangImport

    Public glb_RLE_InsertQuery As String = ""
    Public glb_RLE_UpdateQuery As String = ""
    ''' <summary>
    ''' Declared without a type, so it is an Object and its getHexCode and getUNI8Format calls are
    ''' bound at run time; CreatePreprintDll fills it once.
    ''' </summary>
    Public vbEPTDll

    Private sourcedatabasename As String
    Private tablename As String
    Private product_databasename As String
    Private product_tablename As String
    Private product_name As String

    ''' <summary>
    ''' Gives True when every source row was inserted, and also when the source table is empty. On
    ''' any exception, RevertTransaction rolls back and closes the connection, so none of this run's
    ''' inserts are kept; the message is then logged and the function gives False.
    ''' </summary>
    Public Function generateInsert_query() As Boolean
        Dim unicode_list As DataTable
        Dim uni8_format As String = ""
        Dim hex_code As String = ""
        Dim item_code As String = ""
        Dim query As String = ""
        Dim eachRow As DataRow
        Try
            ' The source is addressed as database..table, which uses the default schema;
            ' sourcedatabasename "Src" and tablename "Lang" give "from Src..Lang".
            unicode_list = connection.GetDataTable("select Item_Name,Item_Name_In_Regional_Lang,Regional_Language_Name from " + sourcedatabasename + ".." + tablename, Transaction_Obj)
            If (unicode_list.Rows.Count > 0) Then
                For Each eachRow In unicode_list.Rows
                    ' Both values are cleared for each row, so a row with a blank regional name
                    ' cannot inherit the previous row's hex code.
                    hex_code = ""
                    uni8_format = ""
                    ' Blank or whitespace-only regional names skip the COM calls, and the row is
                    ' still inserted with an empty hexa code.
                    If Not eachRow("Item_Name_In_Regional_Lang").ToString.Trim.Equals("") Then
                        hex_code = vbEPTDll.getHexCode(eachRow("Item_Name_In_Regional_Lang").ToString)
                        uni8_format = vbEPTDll.getUNI8Format(eachRow("Item_Name_In_Regional_Lang").ToString)
                    End If

                    query = ""
                    ' Finds the product item code by exact item name, with the name's single
                    ' quotes doubled; the nolock hint reads without waiting on other sessions'
                    ' locks.
                    item_code = connection.GetValueFromTbl("select mih_item_code from " & product_databasename & "..med_item_hdr with (nolock) where mih_item_name = '" & eachRow("Item_Name").ToString.Replace("'", "''") & "'", False, Transaction_Obj, 30)
                    query = "insert into med_unicode_item_hdr (MUIH_ITEM_CODE,MUIH_MED_ITEM_NAME,MUIH_UNICODE_ITEM_NAME,MUIH_ITEM_HEXA_CODE,MUIH_UNICODE_lANGUAGE) values ("

                    ' The N prefix makes each literal Unicode so regional text survives, and
                    ' doubled quotes keep names intact: Item_Name "O'Neil" is written as
                    ' N'O''Neil'.
                    query = query + "N'" + Replace(item_code, "'", "''") + "',N'" + eachRow("Item_Name").ToString.Replace("'", "''") + "',N'" + eachRow("Item_Name_In_Regional_Lang").ToString.Replace("'", "''") + "',N'"
                    query = query + Replace(hex_code, "'", "''") + "',N'" + eachRow("Regional_Language_Name").ToString.Replace("'", "''") + "')"

                    ' Inserts run only through the transaction opened by getconnection, so they
                    ' are committed or rolled back together.
                    If Not query.Equals("") And Not Transaction_Obj Is Nothing Then
                        connection.ExecuteQry(query, False, Transaction_Obj, 30000)
                    End If
                Next

            End If
            Return True
        Catch ex As Exception
            If Not Transaction_Obj Is Nothing Then
                RevertTransaction()
            End If
            WriteErrorLog(ex.Message)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' The COM helper is created before the connection, and the transaction is stored in the shared
    ''' Transaction_Obj. Gives True once they are made; a failure is logged and gives False.
    ''' </summary>
    Public Function getconnection() As Boolean
        Try
            CreatePreprintDll()
            InitApplicationPrep(product_name)
            common_connection.initializeConnectionObject(product_name)
            connection = New classConnection(product_databasename)
            Transaction_Obj = connection.BeginTransaction
            Return True
        Catch ex As Exception
            WriteErrorLog(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The connection is closed after a commit, and the function gives True. If the commit throws, a
    ''' rollback is tried instead, the error is logged and the function gives False.
    ''' </summary>
    Public Function CommitTransaction()
        Try
            If Not Transaction_Obj Is Nothing Then
                connection.CommitTransaction(Transaction_Obj)
            End If
            connection.closeConnection()
            Return True
        Catch ex As Exception
            If Not Transaction_Obj Is Nothing Then
                RevertTransaction()
            End If
            WriteErrorLog(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The transaction is dropped once rolled back, so a later CommitTransaction has nothing to commit.
    ''' A rollback that fails, as on a lost connection, is logged.
    ''' </summary>
    Public Function RevertTransaction()
        Try
            If Not Transaction_Obj Is Nothing Then
                connection.RollbackTransaction(Transaction_Obj)
                Transaction_Obj = Nothing
            End If
            connection.closeConnection()
        Catch ex As Exception
            WriteErrorLog(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the late-bound COM object only if none exists yet, so repeated getconnection calls
    ''' reuse it. If CreateObject throws, for example when the component is not registered, the full
    ''' exception text is logged and the function returns its default, False.
    ''' </summary>
    Public Function CreatePreprintDll() As Boolean
        Try
            If vbEPTDll Is Nothing Then
                vbEPTDll = CreateObject("PrePrint.ClsPrePrinting")
            End If
            Return True
        Catch ex As Exception
            WriteErrorLog(ex.ToString, False, "", "CreatePreprintDll")
        End Try
    End Function

    ''' <summary>
    ''' These properties only store names that the queries splice into SQL text, so they must be set
    ''' before getconnection and generateInsert_query run.
    ''' </summary>
    Public Property psourcedatabasename() As String
        Get
            Return sourcedatabasename
        End Get
        Set(ByVal value As String)
            sourcedatabasename = value
        End Set
    End Property

    Public Property ptablename() As String
        Get
            Return tablename
        End Get
        Set(ByVal value As String)
            tablename = value
        End Set
    End Property

    Public Property pproduct_tablename() As String
        Get
            Return product_tablename
        End Get
        Set(ByVal value As String)
            product_tablename = value
        End Set
    End Property

    Public Property pproduct_databasename() As String
        Get
            Return product_databasename
        End Get
        Set(ByVal value As String)
            product_databasename = value
        End Set
    End Property

    Public Property pproduct_name() As String
        Get
            Return product_name
        End Get
        Set(ByVal value As String)
            product_name = value
        End Set
    End Property
End Class
