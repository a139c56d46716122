Imports System.IO
Imports System.Windows.Forms
Imports DLL_Error_Log
Imports MySqlConnector

''' <summary>
''' Runs the commands of clsSQL on the MariaDB named by the connection rows (Server, Port, Database,
''' User, Password) of the settings file Documents\.TCMA\Config.
''' </summary>
Public Class clsDB
    Private EL As New clsErrorLog
    Private cmdQuery As MySqlCommand
    Private dtQuery As New DataTable

    Sub New()
    End Sub

    ''' <summary>
    ''' Runs the query at once. A failed query leaves the table empty and is logged.
    ''' </summary>
    Sub New(ByVal pcmdQuery As MySqlCommand)
        cmdQuery = pcmdQuery
        updateDataSet()
    End Sub

    Public ReadOnly Property DataTable() As DataTable
        Get
            Return dtQuery
        End Get
    End Property

    ''' <summary>
    ''' The same view every time, so a RowFilter set on it stays.
    ''' </summary>
    Public ReadOnly Property DataView() As DataView
        Get
            Return dtQuery.DefaultView
        End Get
    End Property

    Private Function conOpen(Optional ByVal psDatabase As String = "") As MySqlConnection
        Dim dsConfig As New DataSet
        Dim csb As New MySqlConnectionStringBuilder

        dsConfig.ReadXml(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), ".TCMA", "Config"))

        For Each sName In {"Server", "Port", "Database", "User", "Password"}
            For Each dr As DataRow In dsConfig.Tables(0).Select("name = '" & sName & "'")
                csb(sName) = dr("value").ToString.Trim
            Next
        Next
        If psDatabase <> "" Then csb.Database = psDatabase

        Dim con As New MySqlConnection(csb.ConnectionString)
        con.Open()
        Return con
    End Function

    ''' <summary>
    ''' Runs the query again and refills the same table in place, so a grid bound to the view shows
    ''' the new rows.
    ''' </summary>
    Public Sub updateDataSet()
        Try
            Using con As MySqlConnection = conOpen()
                cmdQuery.Connection = con
                dtQuery.Clear()
                Using da As New MySqlDataAdapter(cmdQuery)
                    da.Fill(dtQuery)
                End Using
            End Using
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the column of the first row as text, or "" when there is no row or on error.
    ''' </summary>
    Public Function sExReader(ByVal pcmdQuery As MySqlCommand, ByVal psColumn As String) As String
        Try
            Using con As MySqlConnection = conOpen()
                pcmdQuery.Connection = con
                Using rd As MySqlDataReader = pcmdQuery.ExecuteReader()
                    If rd.Read() Then Return rd(psColumn).ToString
                End Using
            End Using
        Catch ex As Exception
            EL.errLog(ex)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Runs the command in psDatabase, inside a transaction when pbTransaction is True. On failure
    ''' the error is logged, psMessage is shown unless it is "", and False is returned.
    ''' </summary>
    Public Function bExNonQuery(ByVal pcmdQuery As MySqlCommand, ByVal pbTransaction As Boolean, ByVal psMessage As String, ByVal psDatabase As String) As Boolean
        Try
            Using con As MySqlConnection = conOpen(psDatabase)
                pcmdQuery.Connection = con
                If pbTransaction Then pcmdQuery.Transaction = con.BeginTransaction()
                pcmdQuery.ExecuteNonQuery()
                If pbTransaction Then pcmdQuery.Transaction.Commit()
            End Using
            Return True
        Catch ex As Exception
            EL.errLog(ex)
            If psMessage <> "" Then MessageBox.Show(psMessage)
            Return False
        End Try
    End Function

    Public Sub Dispose()
        dtQuery.Dispose()
    End Sub
End Class
