' Stand-in for the host program's database layer (WRDB.DBProviders), which cannot be had here: the
' members that clsImportICIS and the clsProject stand-in call, on a SQLite file through Mono.Data.Sqlite.
Imports System.Data.Common
Imports System.Globalization
Imports Mono.Data.Sqlite

Namespace WRDB.DBProviders

    Public Class clsDB

        Public Enum enumDBType
            MSSQL_Server
            MSSQL_ServerCE
            MSAccess_2007_accdb
            MSAccess_2000_mdb
            ORACLE_ODP
            ORACLE_Xe
            ORACLE_Inst
            SQLite
            OLEDB_Other
        End Enum

        ''' <summary>The form in which dates are stored: it sorts as text and STRFTIME reads it.</summary>
        Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss"

        Friend ReadOnly Connection As SqliteConnection

        ''' <summary>Set by a Progress handler to stop the table import under way.</summary>
        Public Property Cancelled As Boolean

        Public Sub New(ByVal FileName As String)
            Connection = New SqliteConnection("Data Source=" & FileName)
            Connection.Open()
        End Sub

        Public ReadOnly Property DatabaseType As enumDBType
            Get
                Return enumDBType.SQLite
            End Get
        End Property

        ''' <summary>Nothing when the SQL fails.</summary>
        Public Function ExecuteReader(ByVal SQL As String) As DbDataReader
            Try
                Return New SqliteCommand(SQL, Connection).ExecuteReader()
            Catch ex As DbException
                Return Nothing
            End Try
        End Function

        ''' <summary>Args fill the {0}, {1}... placeholders of SQL. Returns the rows affected, -2 on failure.</summary>
        Public Function ExecuteNonQuery(ByVal SQL As String, ByVal ParamArray Args() As Object) As Integer
            Try
                Return New SqliteCommand(If(Args.Length = 0, SQL, String.Format(SQL, Args)), Connection).ExecuteNonQuery()
            Catch ex As DbException
                Return -2
            End Try
        End Function

        ''' <summary>The SQL literal of a date, in the form that dates are stored.</summary>
        Public Function DateTime(ByVal Value As Date) As String
            Return "'" & Value.ToString(DateFormat, CultureInfo.InvariantCulture) & "'"
        End Function

        Public Sub DropTable(ByVal TableName As String)
            ExecuteNonQuery("DROP TABLE IF EXISTS [{0}]", TableName)
        End Sub

        ''' <summary>Makes or replaces the table with the columns of Table and writes its rows.</summary>
        Public Function SaveTable(ByVal TableName As String, ByVal Table As DataTable) As Boolean
            Dim Columns As New List(Of String)
            For Each Column As DataColumn In Table.Columns
                Columns.Add(Column.ColumnName)
            Next
            DropTable(TableName)
            If ExecuteNonQuery("CREATE TABLE [{0}] ([{1}])", TableName, String.Join("],[", Columns)) = -2 Then Return False
            Try
                Using Trans As SqliteTransaction = Connection.BeginTransaction(), Cmd As SqliteCommand = InsertCommand(TableName, Columns)
                    For Each Row As DataRow In Table.Rows
                        For i As Integer = 0 To Columns.Count - 1
                            Cmd.Parameters(i).Value = Row(i)
                        Next
                        Cmd.ExecuteNonQuery()
                    Next
                    Trans.Commit()
                End Using
                Return True
            Catch ex As DbException
                Return False
            End Try
        End Function

        ''' <summary>An INSERT of the named columns, with one parameter for each in the same order.</summary>
        Friend Function InsertCommand(ByVal TableName As String, ByVal Columns As IList(Of String)) As SqliteCommand
            Dim Names As New List(Of String)
            For i As Integer = 0 To Columns.Count - 1
                Names.Add("@p" & i)
            Next
            Dim Cmd As New SqliteCommand(String.Format("INSERT INTO [{0}] ([{1}]) VALUES ({2})", TableName, String.Join("],[", Columns), String.Join(",", Names)), Connection)
            For Each Name As String In Names
                Cmd.Parameters.Add(New SqliteParameter(Name))
            Next
            Return Cmd
        End Function

    End Class

End Namespace
