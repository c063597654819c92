' Stand-in for the Jet OLE DB provider, which Mono lacks: the connection opens the
' connection string's "Data source" file with SQLite (Mono.Data.Sqlite) and the
' adapter hands it the given SQL unchanged. Built only where the build is not on Windows.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Friend m_objSqlite As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Dim strFile As String = ""
            For Each strPart As String In connectionString.Split(";"c)
                Dim strPair() As String = strPart.Split("="c)
                If strPair(0).Trim.ToLower = "data source" Then strFile = strPair(1).Trim
            Next
            strFile = strFile.Replace("\"c, IO.Path.DirectorySeparatorChar)
            m_objSqlite = New SqliteConnection("Data Source=" & strFile & ";FailIfMissing=True")
        End Sub

        Public Sub Close()
            m_objSqlite.Close()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Dim m_objAdapter As SqliteDataAdapter

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            m_objAdapter = New SqliteDataAdapter(selectCommandText, selectConnection.m_objSqlite)
        End Sub

        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Return m_objAdapter.Fill(dataSet)
        End Function
    End Class
End Namespace
