' Stand-in for the host program's project layer (WRDB.Project), which cannot be had here: the members
' that clsImportICIS calls, on a project database in a SQLite file.
Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports WRDB.DBProviders

Namespace WRDB.Project

    Public Class clsProject

        Public Enum enumTableTypes
            FIPSCodes
            Stations
            PCodes
            CCodes
            RCodes
            Validation
            Data
        End Enum

        ''' <summary>The existing folder where imports write their temporary files.</summary>
        Public Shared TempPath As String = Path.GetTempPath().TrimEnd(Path.DirectorySeparatorChar)
        ''' <summary>Starts the names of temporary tables.</summary>
        Public Shared TempPrefix As String = "Temp"

        Public ReadOnly Property DB As clsDB

        Public Event Progress(ByRef DB As clsDB, ByVal Value As Integer, ByVal MaxValue As Integer, ByVal ProgressText As String)

        ''' <summary>Opens the project database file, creating it and the host's tables that are missing.</summary>
        Public Sub New(ByVal FileName As String)
            DB = New clsDB(FileName)
            For Each TableType As enumTableTypes In [Enum].GetValues(GetType(enumTableTypes))
                CreateTable(TableType, If(TableType = enumTableTypes.Data, "Master", TableType.ToString))
            Next
        End Sub

        ''' <summary>
        ''' Makes the table, with the columns of its type, when it is missing. IsServer is the host's flag
        ''' for SQL Server tables; SQLite has no use for it.
        ''' </summary>
        Public Sub CreateTable(ByVal TableType As enumTableTypes, ByVal TableName As String, Optional ByVal IsServer As Boolean = False)
            Dim Columns As String = ""
            Select Case TableType
                Case enumTableTypes.FIPSCodes : Columns = "FIPS_Code INTEGER, County_Name TEXT"
                Case enumTableTypes.Stations : Columns = "Station_ID TEXT, Station_Name TEXT, Station_Type TEXT, Latitude REAL, Longitude REAL, " &
                    "Remarks TEXT, Other TEXT, Basin_Name TEXT, FIPS_Code TEXT, State TEXT, County_Name TEXT, HUC TEXT, Reach_ID TEXT, " &
                    "Agency TEXT, Ecoregion TEXT, Data_Freq TEXT, Elevation REAL, River_Mile REAL, WaterBodyType TEXT"
                Case enumTableTypes.PCodes : Columns = "PCode TEXT, Anal_Name TEXT, Units TEXT, Test_Method TEXT"
                Case enumTableTypes.CCodes : Columns = "CCode TEXT, CCode_Name TEXT, Description TEXT"
                Case enumTableTypes.RCodes : Columns = "RCode TEXT, Description TEXT, Calc_Stats BOOLEAN, NonDetect_PCode BOOLEAN, " &
                    "NonDetect_Result BOOLEAN, Detect_Mult REAL"
                Case enumTableTypes.Validation : Columns = "Field_Name TEXT, Valid_Value TEXT, Description TEXT"
                Case enumTableTypes.Data : Columns = "Station_ID TEXT, Date_Time DATETIME, PCode TEXT, Result REAL, RCode TEXT, " &
                    "LEW_Pct REAL, CCode TEXT, SCode TEXT, LCode TEXT, Validated BOOLEAN"
            End Select
            DB.ExecuteNonQuery("CREATE TABLE IF NOT EXISTS [{0}] ({1})", TableName, Columns)
        End Sub

        ''' <summary>
        ''' Loads a tab-separated file whose first line names the columns. The old rows are kept only when
        ''' Append, and blank values become NULL. Returns False on failure or when DB.Cancelled is set by a
        ''' Progress handler; ShowProgress says whether Progress is raised for each row.
        ''' </summary>
        Public Function ImportTable(ByVal TableName As String, ByVal FileName As String, ByVal Append As Boolean, Optional ByVal ShowProgress As Boolean = True) As Boolean
            Dim Lines() As String = File.ReadAllLines(FileName)
            Dim Columns() As String = Lines(0).Split(ControlChars.Tab)
            Dim Types As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Using RST As DbDataReader = DB.ExecuteReader(String.Format("PRAGMA table_info([{0}])", TableName))
                Do While RST.Read()
                    Types(CStr(RST("name"))) = CStr(RST("type")).ToUpper
                Loop
            End Using
            DB.Cancelled = False
            Dim Trans As DbTransaction = DB.Connection.BeginTransaction()
            Try
                If Not Append Then DB.ExecuteNonQuery("DELETE FROM [{0}]", TableName)
                Using Cmd As DbCommand = DB.InsertCommand(TableName, Columns)
                    For Row As Integer = 1 To Lines.Length - 1
                        Dim Values() As String = Lines(Row).Split(ControlChars.Tab)
                        For i As Integer = 0 To Columns.Length - 1
                            Cmd.Parameters(i).Value = ToDbValue(Values(i), Types(Columns(i)))
                        Next
                        Cmd.ExecuteNonQuery()
                        If ShowProgress Then RaiseEvent Progress(DB, Row, Lines.Length - 1, String.Format("Loading {0} record {1}", TableName, Row))
                        If DB.Cancelled Then
                            Trans.Rollback()
                            Return False
                        End If
                    Next
                End Using
                Trans.Commit()
                Return True
            Catch ex As Exception
                Trans.Rollback()
                Return False
            End Try
        End Function

        Private Shared Function ToDbValue(ByVal Value As String, ByVal ColumnType As String) As Object
            If Value = "" Then Return DBNull.Value
            If ColumnType.Contains("DATE") Then Return Date.Parse(Value, CultureInfo.InvariantCulture).ToString(clsDB.DateFormat, CultureInfo.InvariantCulture)
            If ColumnType.Contains("BOOL") Then Return CBool(Value)
            Return Value
        End Function

    End Class

    ''' <summary>A table of data records in the project database.</summary>
    Public Class clsDataTable

        Private ReadOnly _Project As clsProject
        Private ReadOnly _TableName As String

        Public Sub New(ByVal Project As clsProject, ByVal TableName As String)
            _Project = Project
            _TableName = TableName
        End Sub

        ''' <summary>The table's records; Filter and Sort are SQL WHERE and ORDER BY clauses, blank for none.</summary>
        Public Function SelectRecords(ByVal Filter As String, ByVal Sort As String) As List(Of clsDataRecord)
            Dim SQL As String = String.Format("SELECT PCode, CCode, LCode, SCode, Date_Time, RCode, Result, LEW_Pct FROM [{0}]", _TableName)
            If Filter <> "" Then SQL &= " WHERE " & Filter
            If Sort <> "" Then SQL &= " ORDER BY " & Sort
            Dim Records As New List(Of clsDataRecord)
            Using RST As DbDataReader = _Project.DB.ExecuteReader(SQL)
                Do While RST.Read()
                    Records.Add(New clsDataRecord With {
                        .PCode = RST(0).ToString, .CCode = RST(1).ToString, .LCode = RST(2).ToString, .SCode = RST(3).ToString,
                        .DateTime = Date.Parse(RST(4).ToString, CultureInfo.InvariantCulture), .RCode = RST(5).ToString,
                        .Result = If(IsDBNull(RST(6)), Single.MinValue, CSng(RST(6))),
                        .LEWPct = If(IsDBNull(RST(7)), Single.MinValue, CSng(RST(7)))})
                Loop
            End Using
            Return Records
        End Function

    End Class

    ''' <summary>One data record; Result and LEWPct are Single.MinValue where there is none.</summary>
    Public Class clsDataRecord
        Public PCode, CCode, LCode, SCode, RCode As String
        Public DateTime As Date
        Public Result, LEWPct As Single
    End Class

End Namespace
