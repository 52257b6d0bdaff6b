Imports System.Configuration
Imports MySqlConnector

''' <summary>
''' Runs one query on the clinic's MariaDB database and holds its rows. The connection string is
''' the "DLL_Connection" entry of the host program's config file.
''' </summary>
Public Class clsDB
    Public ReadOnly DataTable As New DataTable

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Fills DataTable with the rows of sSQL. A failing query throws to the caller.
    ''' </summary>
    Public Sub New(ByVal sSQL As String)
        Using da As New MySqlDataAdapter(sSQL, ConnectionString)
            da.Fill(DataTable)
        End Using
    End Sub
    ''' <summary>
    ''' Always the table's own default view, so rows and edits show on both sides and a RowFilter
    ''' stays on it.
    ''' </summary>
    Public ReadOnly Property DataView As DataView
        Get
            Return DataTable.DefaultView
        End Get
    End Property
    ''' <summary>
    ''' Returns sField of the first row of sSQL as text, or Nothing when there is no row.
    ''' </summary>
    Public Function sExReader(ByVal sSQL As String, ByVal sField As String) As String
        Using cn As New MySqlConnection(ConnectionString), cmd As New MySqlCommand(sSQL, cn)
            cn.Open()
            Using rd As MySqlDataReader = cmd.ExecuteReader()
                If rd.Read() Then Return rd(sField).ToString
            End Using
        End Using
        Return Nothing
    End Function
    Private Shared ReadOnly Property ConnectionString As String
        Get
            Return ConfigurationManager.ConnectionStrings("DLL_Connection").ConnectionString
        End Get
    End Property
End Class
