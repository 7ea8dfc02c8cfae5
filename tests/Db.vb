<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' What the tests share: the database named by POSINTERFACE_DB (default: the server that
' with-mariadb.sh starts), emptied before each test, rows inserted with parameters, and a fresh
' folder for the files.
Public Module Db

    Public ReadOnly Util As New POSMySQL.POSControl.CDBUtil

    Public Function Open() As MySqlConnection
        Dim cnn As New MySqlConnection(If(Environment.GetEnvironmentVariable("POSINTERFACE_DB"),
            "Server=127.0.0.1;Port=3306;Database=posinterface;Uid=pos;Pwd=pos;SslMode=None"))
        cnn.Open()
        For Each table As DataRow In Util.List("SELECT table_name FROM information_schema.tables WHERE table_schema=DATABASE() AND table_type='BASE TABLE'", cnn).Rows
            Util.sqlExecute("TRUNCATE TABLE `" & table(0) & "`", cnn)
        Next
        Return cnn
    End Function

    ''' <summary>Inserts one row; the values are bound in the order of the columns.</summary>
    Public Sub Insert(cnn As MySqlConnection, table As String, columns As String, ParamArray values() As Object)
        Using cmd As New MySqlCommand("INSERT INTO " & table & "(" & columns & ") VALUES(" &
                                      String.Join(",", values.Select(Function(v, i) "@p" & i)) & ")", cnn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Query(cnn As MySqlConnection, sql As String) As DataRow()
        Return Util.List(sql, cnn).Select()
    End Function

    ''' <summary>The first column of a query's rows, as text.</summary>
    Public Function Column(cnn As MySqlConnection, sql As String) As String()
        Return Query(cnn, sql).Select(Function(r) CStr(r(0))).ToArray()
    End Function

    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>The day's movement file of a shop code, as the exports name it.</summary>
    Public Function MvtFile(folder As String, shopCode As String) As String
        Return folder & "MVT" & shopCode & Date.Now.ToString("yyyyMMdd") & ".txt"
    End Function

    ''' <summary>A line of a movement file, without its CRLF.</summary>
    Public Function Tabbed(ParamArray fields() As String) As String
        Return String.Join(vbTab, fields)
    End Function

    ''' <summary>The lines of a file whose every line ends with CRLF, sorted.</summary>
    Public Function SortedLines(file As String) As String()
        Dim text As String = IO.File.ReadAllText(file)
        Assert.EndsWith(vbCrLf, text)
        Return text.Substring(0, text.Length - 2).Split(vbCrLf).OrderBy(Function(l) l, StringComparer.Ordinal).ToArray()
    End Function

    ''' <summary>A productlevel row: a shop, inventory or warehouse.</summary>
    Public Sub Level(cnn As MySqlConnection, id As Integer, code As String, Optional isShop As Integer = 0, Optional isInv As Integer = 0)
        Insert(cnn, "productlevel", "ProductLevelID,ProductLevelCode,ProductLevelName,IsShop,IsInv", id, code, code, isShop, isInv)
    End Sub

    ''' <summary>A document type's number header, in LangID 1, for a shop.</summary>
    Public Sub DocType(cnn As MySqlConnection, typeID As Integer, shopID As Integer, header As String)
        Insert(cnn, "documenttype", "DocumentTypeID,ShopID,LangID,DocumentTypeName,DocumentTypeHeader", typeID, shopID, 1, header, header)
    End Sub

End Module
