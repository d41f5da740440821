Imports Mono.Data.Sqlite
Imports DotNetNuke.Common.Utilities

Namespace ElriLio.DNN.Modules.StockTicker.Data

    ''' <summary>
    ''' The concrete data provider on SQLite. The database file StockTicker.db lies in the site's
    ''' App_Data (the application's DataDirectory); the table is created on first use. Entries
    ''' saved by editors have no user (Null.NullInteger, stored as NULL) and form the module's
    ''' shared list.
    ''' </summary>
    Public Class SqliteDataProvider
        Inherits DataProvider

        ''' <summary>
        ''' Each query appends its own WHERE or ORDER BY to this text, so the trailing space is
        ''' needed. CBO fills objects by column name, so these names must match the property names
        ''' of the filled type.
        ''' </summary>
        Private Const Columns As String = "SELECT ItemId, ModuleId, PortalId, StockSymbol, SortOrder, LastUpdated, SymbolValues, UserId FROM StockTicker "

        ''' <summary>
        ''' Every call opens its own connection to App_Data's StockTicker.db. DataDirectory must be
        ''' set (the tests set it); otherwise the folder is an empty string and
        ''' Directory.CreateDirectory throws. The table is created on every call, and IF NOT EXISTS
        ''' makes the repeats harmless, so no setup step has to run first. The connection belongs to
        ''' the returned command; Reader and Execute are the ones that close it.
        ''' </summary>
        Private Function Command(ByVal sql As String, ByVal ParamArray parameters() As Object) As SqliteCommand
            Dim folder As String = Convert.ToString(AppDomain.CurrentDomain.GetData("DataDirectory"))
            IO.Directory.CreateDirectory(folder)
            Dim connection As New SqliteConnection("Data Source=" & IO.Path.Combine(folder, "StockTicker.db"))
            connection.Open()
            Dim cmd As New SqliteCommand("CREATE TABLE IF NOT EXISTS StockTicker (ItemId INTEGER PRIMARY KEY AUTOINCREMENT, ModuleId INTEGER NOT NULL, PortalId INTEGER NOT NULL, StockSymbol TEXT NOT NULL, SortOrder INTEGER NOT NULL, LastUpdated DATETIME, SymbolValues TEXT, UserId INTEGER)", connection)
            cmd.ExecuteNonQuery()
            cmd.CommandText = sql
            ' The parameters come in name/value pairs. For example, "@ItemId", 3 binds @ItemId to
            ' 3. An odd count fails at parameters(i + 1).
            For i As Integer = 0 To parameters.Length - 1 Step 2
                cmd.Parameters.AddWithValue(CStr(parameters(i)), parameters(i + 1))
            Next
            Return cmd
        End Function

        Private Function Reader(ByVal sql As String, ByVal ParamArray parameters() As Object) As IDataReader
            ' CloseConnection ties the connection to the reader, so whoever reads the rows must
            ' close the reader to release the database file. CBO.FillObject and FillCollection
            ' close it in a Finally.
            Return Command(sql, parameters).ExecuteReader(CommandBehavior.CloseConnection)
        End Function

        ' Runs sql and returns the first column of its first row, if any.
        Private Function Execute(ByVal sql As String, ByVal ParamArray parameters() As Object) As Object
            ' ExecuteScalar gives Nothing for UPDATE and DELETE, which return no rows.
            ' AddStockTicker is the only caller that uses the result.
            Using cmd As SqliteCommand = Command(sql, parameters)
                Try
                    Return cmd.ExecuteScalar()
                Finally
                    cmd.Connection.Close()
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Null.NullInteger (-1) becomes DBNull, so shared entries are stored as NULL and match
        ''' "UserId IS NULL". Any other id is stored as it is. For example, -1 gives NULL and 5
        ''' gives 5. On reading, CBO turns NULL back into -1.
        ''' </summary>
        Private Shared Function UserValue(ByVal userId As Integer) As Object
            If Null.IsNull(userId) Then Return DBNull.Value
            Return userId
        End Function

        ''' <summary>
        ''' The ModuleId condition means that an item asked for under another module returns no row,
        ''' and the caller gets Nothing.
        ''' </summary>
        Public Overrides Function GetStockTicker(ByVal itemId As Integer, ByVal moduleId As Integer) As IDataReader
            Return Reader(Columns & "WHERE ItemId = @ItemId AND ModuleId = @ModuleId", "@ItemId", itemId, "@ModuleId", moduleId)
        End Function

        ''' <summary>
        ''' This lists every module, portal and user, in insertion order.
        ''' </summary>
        Public Overrides Function ListStockTicker() As IDataReader
            Return Reader(Columns & "ORDER BY ItemId")
        End Function

        ''' <summary>
        ''' Only shared rows (UserId NULL) are returned. ItemId breaks ties between equal SortOrder
        ''' values.
        ''' </summary>
        Public Overrides Function ListStockTickerByModules(ByVal moduleId As Integer, ByVal portalId As Integer) As IDataReader
            Return Reader(Columns & "WHERE ModuleId = @ModuleId AND PortalId = @PortalId AND UserId IS NULL ORDER BY SortOrder, ItemId", "@ModuleId", moduleId, "@PortalId", portalId)
        End Function

        Public Overrides Function ListStockTickerByModulesForUser(ByVal moduleId As Integer, ByVal portalId As Integer, ByVal userId As Integer) As IDataReader
            Return Reader(Columns & "WHERE ModuleId = @ModuleId AND PortalId = @PortalId AND UserId = @UserId ORDER BY SortOrder, ItemId", "@ModuleId", moduleId, "@PortalId", portalId, "@UserId", userId)
        End Function

        Public Overrides Function AddStockTicker(ByVal moduleId As Integer, ByVal portalId As Integer, ByVal stockSymbol As String, ByVal sortOrder As Integer, ByVal lastUpdated As DateTime, ByVal symbolValues As String, ByVal UserId As Integer) As Integer
            ' Both statements run on the same connection, so last_insert_rowid() gives this row's
            ' ItemId. Convert.ToInt32 narrows SQLite's 64-bit integer.
            Return Convert.ToInt32(Execute("INSERT INTO StockTicker (ModuleId, PortalId, StockSymbol, SortOrder, LastUpdated, SymbolValues, UserId) VALUES (@ModuleId, @PortalId, @StockSymbol, @SortOrder, @LastUpdated, @SymbolValues, @UserId); SELECT last_insert_rowid();", "@ModuleId", moduleId, "@PortalId", portalId, "@StockSymbol", stockSymbol, "@SortOrder", sortOrder, "@LastUpdated", lastUpdated, "@SymbolValues", symbolValues, "@UserId", UserValue(UserId)))
        End Function

        Public Overrides Sub UpdateStockTicker(ByVal itemId As Integer, ByVal moduleId As Integer, ByVal portalId As Integer, ByVal stockSymbol As String, ByVal sortOrder As Integer, ByVal lastUpdated As DateTime, ByVal symbolValues As String, ByVal UserId As Integer)
            ' Every column is rewritten, and the row is matched by ItemId alone. Passing -1 as the
            ' user turns a personal entry into a shared one, and a different moduleId moves the
            ' item to that module.
            Execute("UPDATE StockTicker SET ModuleId = @ModuleId, PortalId = @PortalId, StockSymbol = @StockSymbol, SortOrder = @SortOrder, LastUpdated = @LastUpdated, SymbolValues = @SymbolValues, UserId = @UserId WHERE ItemId = @ItemId", "@ItemId", itemId, "@ModuleId", moduleId, "@PortalId", portalId, "@StockSymbol", stockSymbol, "@SortOrder", sortOrder, "@LastUpdated", lastUpdated, "@SymbolValues", symbolValues, "@UserId", UserValue(UserId))
        End Sub

        Public Overrides Sub DeleteStockTicker(ByVal itemId As Integer)
            ' An ItemId that does not exist deletes nothing and raises no error.
            Execute("DELETE FROM StockTicker WHERE ItemId = @ItemId", "@ItemId", itemId)
        End Sub

    End Class

End Namespace
