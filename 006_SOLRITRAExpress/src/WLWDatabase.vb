' Runs SQL text against a MySQL database and returns the rows as a DataSet, a has-rows flag, or
' the first cell as a string. The constructor builds one connection string, with the host taken
' from an INI setting. Each method opens its own pooled connection, fills a DataSet through a data
' adapter, then closes the connection. On failure the connection is closed and the error is raised
' again with this object as its source.
Imports MySql.Data.MySqlClient

Public Class WLWDatabase

    ''' <summary>
    ''' Built once in New and shared by every query method.
    ''' </summary>
    Dim strConnection As String

    Public Sub New()

        Dim objMySQL As MySqlConnectionStringBuilder
        objMySQL = New MySqlConnectionStringBuilder
        objMySQL.Port = 3306
        objMySQL.Server = objINIFile.GetString("Properties", "MySQL Host", "radiomail.example")
        objMySQL.UserID = "wlwview"
        objMySQL.Password = "YOUR_DB_PASSWORD"
        objMySQL.UseCompression = False
        objMySQL.Database = "wlwmaster"
        objMySQL.Pooling = True
        strConnection = objMySQL.ConnectionString

    End Sub

    ''' <summary>
    ''' The result table is named strTableName ("Records" unless given), so callers can look it up
    ''' by that name.
    ''' </summary>
    Public Function FillDataSet(ByVal strSQL As String, Optional ByVal strTableName As String = "Records") As DataSet

        Dim CMD As MySqlCommand
        Dim ds As DataSet
        Dim da As MySqlDataAdapter

        Dim objConnection As MySqlConnection = New MySqlConnection(strConnection)

        ds = New DataSet

        Try
            objConnection.Open()

            CMD = New MySqlCommand(strSQL, objConnection)
            da = New MySqlDataAdapter
            da.SelectCommand = CMD
            da.Fill(ds, strTableName)
            da.Dispose()

            objConnection.Close()
            objConnection.Dispose()
            objConnection = Nothing

            Return ds

        Catch ex As Exception
            objConnection.Close()
            ' Err.Raise always throws, so callers get an exception rather than Nothing.
            Err.Raise(Err.Number, Me, Err.Description)
            Return Nothing

        End Try

    End Function

    Public Function ExecuteExistsQuery(ByVal strSQL As String) As Boolean

        Dim ds As DataSet = New DataSet()

        Dim objConnection As MySqlConnection = New MySqlConnection(strConnection)

        Try
            objConnection.Open()

            Dim CMD As MySqlCommand = New MySqlCommand(strSQL, objConnection)
            Dim da As MySqlDataAdapter = New MySqlDataAdapter
            da.SelectCommand = CMD
            da.Fill(ds)
            da.Dispose()

            ' Return true if anthing is returned
            If ds.Tables(0).Rows.Count > 0 Then
                ' Both outcomes reach CloseConnection, and the GoTo only skips the False
                ' assignment. Zero rows in the first table gives False.
                ExecuteExistsQuery = True
                GoTo CloseConnection
            End If

            ExecuteExistsQuery = False

        Catch ex As Exception
            ds.Dispose()
            objConnection.Close()
            Err.Raise(Err.Number, Me, Err.Description)
            Return False

        End Try

CloseConnection:

        ds.Dispose()
        objConnection.Close()
        objConnection.Dispose()
        objConnection = Nothing

        Return ExecuteExistsQuery

    End Function

    Public Function FillSingleValue(ByVal strSQL As String) As String

        Dim CMD As MySqlCommand
        Dim ds As DataSet
        Dim da As MySqlDataAdapter
        Dim strResult As String

        Dim objConnection As MySqlConnection = New MySqlConnection(strConnection)

        ds = New DataSet

        Try
            objConnection.Open()

            CMD = New MySqlCommand(strSQL, objConnection)
            da = New MySqlDataAdapter
            da.SelectCommand = CMD
            da.Fill(ds, "Records")
            da.Dispose()

            objConnection.Close()
            objConnection.Dispose()
            objConnection = Nothing


            ' The connection is already closed, but the rows stay in the DataSet. No rows gives
            ' "".
            If ds.Tables(0).Rows.Count > 0 Then
                strResult = ds.Tables(0).Rows(0).Item(0)

            Else
                strResult = ""

            End If

            ds.Dispose()


            Return strResult

        Catch ex As Exception
            ' objConnection is Nothing when the failure comes after it was closed, such as while
            ' reading the cell.
            If objConnection IsNot Nothing Then objConnection.Close()
            Err.Raise(Err.Number, Me, Err.Description)
            Return ""

        End Try

    End Function

End Class
