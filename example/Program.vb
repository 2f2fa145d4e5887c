' The start: a short stand-in for the host program. It opens a project database, runs one job of
' clsImportICIS on it and prints the Progress events.
Imports WRDB.DBProviders
Imports WRDB.Project

Module Program

    ''' <summary>
    ''' WithEvents is what lets the Handles clause below bind Import_Progress, and assigning Import
    ''' in Main is what hooks it to the new object.
    ''' </summary>
    Private WithEvents Import As clsImportICIS

    Function Main(ByVal args() As String) As Integer
        ' args(0) is always the project file and args(1) the job, so "PROJECT.db report GA0001234
        ' 2010" gives Job "report" with the station in args(2) and the year in args(3).
        Dim Job As String = If(args.Length >= 2, args(1), "")
        ' A report needs a station and a year, so four arguments; import and data need only two.
        If Not (Job = "import" OrElse Job = "data" OrElse (Job = "report" AndAlso args.Length >= 4)) Then
            Console.Error.WriteLine("Usage: ImportICISExample.exe PROJECT.db import|data [FOLDER [rebuild]]")
            Console.Error.WriteLine("       ImportICISExample.exe PROJECT.db report STATION YEAR")
            Return 2
        End If
        Try
            Dim Project As New clsProject(args(0))
            Import = New clsImportICIS(Project)
            If Job = "report" Then
                ' The report is built from the "Master" table, which the clsProject constructor
                ' makes when it is missing.
                If Not Import.OutputReportIcis("Master", args(2), CInt(args(3))) Then Throw New ApplicationException("Unable to save the report table")
                Using RST As Common.DbDataReader = Project.DB.ExecuteReader("SELECT * FROM " & clsProject.TempPrefix & "_RptAnnual")
                    ' Values first holds the column names for the header line, then GetValues
                    ' refills it for each row, so its length must equal FieldCount.
                    Dim Values(RST.FieldCount - 1) As Object
                    For i As Integer = 0 To RST.FieldCount - 1
                        Values(i) = RST.GetName(i)
                    Next
                    Console.WriteLine(String.Join(vbTab, Values))
                    Do While RST.Read()
                        RST.GetValues(Values)
                        Console.WriteLine(String.Join(vbTab, Values))
                    Loop
                End Using
            Else
                ' Without a folder the class's own default stands.
                If args.Length > 2 Then Import.ImportURL = IO.Path.GetFullPath(args(2))
                ' Only the literal word "rebuild" sets it; the tests show Rebuild makes the data
                ' import replace every Master row instead of only those since 2008.
                Import.Rebuild = args.Length > 3 AndAlso args(3) = "rebuild"
                If Job = "import" Then Import.ImportICIS() Else Import.ImportOnlyData()
            End If
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine("Error: " & ex.Message)
            Return 1
        End Try
    End Function

    Private Sub Import_Progress(ByRef DB As clsDB, ByVal Value As Integer, ByVal MaxValue As Integer, ByVal ProgressText As String) Handles Import.Progress
        Console.WriteLine("{0}/{1} {2}", Value, MaxValue, ProgressText)
    End Sub

End Module
