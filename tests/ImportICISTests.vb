Imports System.Data.Common
Imports System.IO
Imports LumenWorks.Framework.IO.Csv
Imports WRDB.DBProviders
Imports WRDB.Project
Imports Xunit

''' <summary>
''' Each test writes small CSV files into a new import folder and runs clsImportICIS on a new SQLite
''' project database, as the host does.
''' </summary>
Public Class ImportICISTests
    Implements IDisposable

    ''' <summary>
    ''' The import finds fields by these column names: the tests that rename one column, here and in
    ''' DataHeader, expect MissingFieldCsvException.
    ''' </summary>
    Private Const StationHeader As String = "NPDES ID,Perm Feature ID,Version Nmbr,Permit Name,Perm Feature Desc,Latitude in Decimal Degrees,Longitude in Decimal Degrees,Issue Date,Expiration Date,Curr. Major Minor Status,FIPS County Code,State Water Body,State Water Body Name,Number of Limits,Number of Received DMR Values,Number of DMR Violations,Permit Status Desc"
    Private Const PCodeHeader As String = "Parameter Code,Parameter Desc,Parameter Unit Group Desc,Parameter SNC Group,State Code,Limit Unit Short Desc,Std. Concentration Unit Short Desc,Std. Quantity Unit Short Desc"
    Private Const DataHeader As String = "NPDES ID,Perm Feature ID,Version Nmbr,Monitoring Period End Date,Parameter Code,DMR Value,DMR Value Qualifier Code,NODI Code,Limit Value,Limit Value Type Code,Limit Sample Type Code,Statistical Base Code,Monitoring Location Code,Limit Value Qualifier Code,Limit Unit Short Desc,Std. Concentration Unit Short Desc,Std. Quantity Unit Short Desc"
    ''' <summary>
    ''' The Progress text that CancelAfterDeleting waits for before it cancels.
    ''' </summary>
    Private Const Deleting As String = "Deleting data records since 2008..."

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own random folder and
    ''' database, and Dispose removes both.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Folder is not made here; setting ImportURL makes it, as
    ''' ImportURL_AndMissingOrWrongFiles_Throw asserts, so WriteCsv can only run after that
    ''' assignment.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Root, "icis")
    Private ReadOnly Project As clsProject
    Private ReadOnly Import As clsImportICIS
    Private ReadOnly Events As New List(Of String)

    Public Sub New()
        Directory.CreateDirectory(Root)
        ' TempPath is shared, and pointing it into Root lets Dispose delete the import's temporary
        ' files with everything else.
        clsProject.TempPath = Root
        Project = New clsProject(Path.Combine(Root, "project.db"))
        ' Gives FIPS 13121 a county, so a station with FIPS code GA121 gets 13121 and "Fulton" in
        ' the expected rows.
        Project.DB.ExecuteNonQuery("INSERT INTO FIPSCodes VALUES (13121, 'Fulton')")
        Import = New clsImportICIS(Project)
        Import.ImportURL = Folder
        AddHandler Import.Progress, AddressOf OnProgress
        ' These default files are what ImportICIS_LoadsEveryTable expects; each other test
        ' overwrites only the files it needs.
        WriteCsv("Stations", StationHeader, Station("GA0001234,001,0", "GA121", "0330", "UPPER CREEK - CHATT RB"))
        WriteCsv("PCodes", PCodeHeader, "00530,Solids,Conc,1,GA,mg/L,mg/L,lb/d", "00530,Solids,Load,1,GA,lb/d,mg/L,lb/d",
                 "00600,Nitrogen,Conc,2,GA,mg/L,mg/L,lb/d", "00400,pH,Other,1,GA,SU,SU,", "00300,Oxygen,Conc,1,GA,mg/L,mg/L,")
        WriteCsv("CCodes", "Limit Sample Type Code,Limit Sample Type Desc,State Code", "CP,COMPOSITE,GA", "GR,GRAB,GA")
        ' Of these four codes, only "C" ends up in the RCodes table.
        WriteCsv("RCodes", "NODI Code,NODI Desc,State Code", "C,No Discharge,GA", "=,Equal,GA", "DMR1,Internal,GA", ",Blank,GA")
        WriteCsv("SCodes", "Statistical Base Code,Statistical Base Long Desc,State Code", "MK,MONTHLY AVERAGE,GA", "IB,DAILY MINIMUM,GA")
        WriteCsv("LCodes", "Monitoring Location Code,Monitoring Location Desc,State Code", "1,Effluent Gross,GA")
        WriteCsv("Data_Limits08-11", DataHeader, Dmr("00530", "01/31/2010", "12", "10", "="))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

    Private Sub WriteCsv(ByVal Name As String, ByVal Header As String, ByVal ParamArray Lines() As String)
        File.WriteAllLines(Path.Combine(Folder, Name & ".csv"), {Header}.Concat(Lines))
    End Sub

    ''' <summary>A Stations line; Permit is the NPDES ID, feature and version.</summary>
    Private Shared Function Station(ByVal Permit As String, ByVal FIPS As String, ByVal WaterBody As String, ByVal WaterBodyName As String) As String
        ' Permit fills the first three of the 17 StationHeader fields, the fixed text the next
        ' seven, then FIPS, water body and its name, and the last four.
        Return String.Join(",", Permit, "CITY OF ATLANTA WPCP,OUTFALL 001,33.75,-84.39,01/01/2008 00:00:00,12/31/2012 00:00:00,Major",
                           FIPS, WaterBody, WaterBodyName, "12,40,2,Effective")
    End Function

    ''' <summary>A Data_Limits line at monitoring location 1.</summary>
    Private Shared Function Dmr(ByVal PCode As String, ByVal EndDate As String, ByVal Value As String, ByVal Limit As String,
                                Optional ByVal Qualifier As String = "", Optional ByVal NODI As String = "", Optional ByVal SampleType As String = "CP",
                                Optional ByVal StatBase As String = "MK", Optional ByVal LimitUnit As String = "mg/L",
                                Optional ByVal Permit As String = "GA0001234,001,0") As String
        ' Joins 17 fields in DataHeader order; "C1", "1" and "<=" fill Limit Value Type,
        ' Monitoring Location and Limit Value Qualifier.
        Return String.Join(",", Permit, EndDate, PCode, Value, Qualifier, NODI, Limit, "C1", SampleType, StatBase, "1", "<=", LimitUnit, "mg/L", "lb/d")
    End Function

    ''' <summary>Each row that the query returns, its values joined by '|'.</summary>
    Private Function Rows(ByVal SQL As String) As String()
        ' String.Join writes a DBNull as an empty string, so "12||10" means the middle column is
        ' NULL.
        Dim Result As New List(Of String)
        Using RST As DbDataReader = Project.DB.ExecuteReader(SQL)
            Do While RST.Read()
                Dim Values(RST.FieldCount - 1) As Object
                RST.GetValues(Values)
                Result.Add(String.Join("|", Values))
            Loop
        End Using
        Return Result.ToArray
    End Function

    Private Sub OnProgress(ByRef DB As clsDB, ByVal Value As Integer, ByVal MaxValue As Integer, ByVal ProgressText As String)
        Events.Add(ProgressText)
    End Sub

    ''' <summary>
    ''' Added after OnProgress, so for each event the text is already in Events when this checks it;
    ''' once the deleting message has been seen, every later event sets Cancelled again.
    ''' </summary>
    Private Sub CancelAfterDeleting(ByRef DB As clsDB, ByVal Value As Integer, ByVal MaxValue As Integer, ByVal ProgressText As String)
        If Events.Contains(Deleting) Then DB.Cancelled = True
    End Sub

    <Fact>
    Public Sub ImportICIS_LoadsEveryTable()
        Assert.True(Import.ImportICIS())

        ' The ID joins NPDES ID, "+" feature and "-" version, so "GA0001234,001,0" becomes
        ' "GA0001234+001-0"; names come out in title case, and Permit Status Desc "Effective"
        ' lands in WaterBodyType.
        Assert.Equal({"GA0001234+001-0|City Of Atlanta Wpcp|Outfall 001|CHATTAHOOCHEE|13121|GA|Fulton|031300010000|Chattahoochee|Upper Creek|Effective"},
                     Rows("SELECT Station_ID, Station_Name, Other, Basin_Name, FIPS_Code, State, County_Name, HUC, Reach_ID, Ecoregion, WaterBodyType FROM Stations"))
        ' Code 00530 has two limit units, so the lb/d row is stored as 00530_LB/D, with the unit
        ' upper-cased in the suffix.
        Assert.Equal({"00530|mg/L|1", "00530_LB/D|lb/d|1", "00600|mg/L|2", "00400|SU|1", "00300|mg/L|1"}, Rows("SELECT PCode, Units, Test_Method FROM PCodes"))
        ' An UNK row comes first; blank sample types are stored as UNK in the data.
        Assert.Equal({"UNK|UNKNOWN|Unknown", "CP|COMPOSITE|Composite", "GR|GRAB|Grab"}, Rows("SELECT * FROM CCodes"))
        Assert.Equal({"C|No Discharge|False|True|False|0.5"}, Rows("SELECT * FROM RCodes"))
        ' SCodes and LCodes go into Validation under their field names, followed by the
        ' WaterBodyType values taken from the stations.
        Assert.Equal({"SCode|MK|MONTHLY AVERAGE", "SCode|IB|DAILY MINIMUM", "LCode|1|Effluent Gross", "WaterBodyType|Effective|Effective"}, Rows("SELECT * FROM Validation"))
        ' Qualifier "=" is stored as a NULL RCode, and LEW_Pct holds the limit, 10.
        Assert.Equal({"GA0001234+001-0|2010-01-31|00530|12||10|CP|MK|1"},
                     Rows("SELECT Station_ID, DATE(Date_Time), PCode, Result, RCode, LEW_Pct, CCode, SCode, LCode FROM Master"))
    End Sub

    <Fact>
    Public Sub ImportStations_MapsBasinCodesNamesAndCounties()
        ' Six stations: the last has no NPDES ID and is dropped, leaving five rows; with no
        ' feature the ID is only NPDES ID "-" version.
        WriteCsv("Stations", StationHeader,
                 Station("GA0000001,,1", "GA121", "0317", "SAV RIVER BASIN"),
                 Station("GA0000002,,1", "AL001", "0316", "TOWN BRANCH"),
                 Station("GA0000003,,1", "", "0329", "LAKE - TENN BASIN"),
                 Station("GA0000004,,1", "", "03140315", ""),
                 Station("GA0000005,,1", "", "9999", ""),
                 Station(",,1", "", "0313", ""))
        Assert.True(Import.ImportICIS())

        ' AL001 gives FIPS 1001 and no county; a blank FIPS stays blank; water body 03140315 is
        ' kept as the HUC itself, and 9999 gets no basin.
        Assert.Equal({"GA0000001-1|ALTAMAHA|13121|Fulton|030701060000|Savannah|",
                      "GA0000002-1|OCMULGEE|1001||030701000000||Town Branch",
                      "GA0000003-1|FLINT|||031300000000|Tennessee|Lake",
                      "GA0000004-1|OGEECHEE/OCONEE|||03140315||",
                      "GA0000005-1||||9999||"},
                     Rows("SELECT Station_ID, Basin_Name, FIPS_Code, County_Name, HUC, Reach_ID, Ecoregion FROM Stations"))
    End Sub

    <Fact>
    Public Sub ImportOnlyData_RenamesPCodesByLimitUnit()
        ' A third row for 00530, with unit lb/day, must get a code different from 00530_LB/D; the
        ' expected code is 00530_LB/2.
        WriteCsv("PCodes", PCodeHeader, "00530,Solids,Conc,1,GA,mg/L,mg/L,lb/d", "00530,Solids,Load,1,GA,lb/d,mg/L,lb/d", "00530,Solids,Load,1,GA,lb/day,mg/L,lb/d")
        WriteCsv("Data_Limits08-11", DataHeader, Dmr("00530", "01/31/2010", "12", "10"), Dmr("00530", "02/28/2010", "150", "100", LimitUnit:="lb/day"))
        Assert.True(Import.ImportOnlyData())

        Assert.Equal({"00530", "00530_LB/D", "00530_LB/2"}, Rows("SELECT PCode FROM PCodes"))
        Assert.Equal({"00530", "00530_LB/2"}, Rows("SELECT PCode FROM Master ORDER BY Date_Time"))

        ' A code and limit unit that PCodes.csv lacks aborts the data import.
        WriteCsv("Data_Limits08-11", DataHeader, Dmr("00530", "01/31/2010", "12", "10", LimitUnit:="kg/d"))
        ' Data is matched to PCodes by code and limit unit together, so an unknown pair throws
        ' KeyNotFoundException.
        Assert.Throws(Of KeyNotFoundException)(Function() Import.ImportOnlyData())
    End Sub

    <Fact>
    Public Sub ImportData_StoresNodiCodesQualifiersAndUnknownSampleTypes()
        WriteCsv("Data_Limits08-11", DataHeader,
                 Dmr("00530", "01/31/2010", "12", "10", "="),
                 Dmr("00530", "02/28/2010", "0.5", "10", "<", SampleType:=""),
                 Dmr("00530", "03/31/2010", "", "10", "<", "C"),
                 Dmr("00530", "04/30/2010", "", "10"),
                 Dmr("00530", "05/31/2010", "7", "10", Permit:=",001,0"))
        Assert.True(Import.ImportOnlyData())

        ' Five lines give three rows: the April line has neither value nor NODI code and the May
        ' line has no NPDES ID, so both are dropped; "<" with a blank sample type becomes UNK, and
        ' NODI "C" is stored as RCode with a NULL result.
        Assert.Equal({"2010-01-31|12||CP", "2010-02-28|0.5|<|UNK", "2010-03-31||C|CP"},
                     Rows("SELECT DATE(Date_Time), Result, RCode, CCode FROM Master ORDER BY Date_Time"))
    End Sub

    <Fact>
    Public Sub ImportOnlyData_ReplacesRowsSince2008_OrEverythingOnRebuild()
        Project.DB.ExecuteNonQuery("INSERT INTO Master (Station_ID, Date_Time, PCode) VALUES ('OLD', {0}, '00530'), ('OLD', {1}, '00530')",
                                   Project.DB.DateTime(New Date(2005, 6, 30)), Project.DB.DateTime(New Date(2009, 6, 30)))
        WriteCsv("Data_Limits01-07", DataHeader, Dmr("00530", "06/30/2006", "8", "10"))

        ' Without Rebuild, only Master rows since 2008 are deleted: OLD 2005 stays, OLD 2009 goes,
        ' and Data_Limits01-07 is not read.
        Assert.True(Import.ImportOnlyData())
        Assert.Equal({"OLD|2005-06-30", "GA0001234+001-0|2010-01-31"}, Rows("SELECT Station_ID, DATE(Date_Time) FROM Master ORDER BY Date_Time"))

        Import.Rebuild = True
        ' With Rebuild every row goes, the 2006 file is loaded, and OLD 2005 disappears.
        Assert.True(Import.ImportOnlyData())
        Assert.Equal({"GA0001234+001-0|2006-06-30", "GA0001234+001-0|2010-01-31"}, Rows("SELECT Station_ID, DATE(Date_Time) FROM Master ORDER BY Date_Time"))
    End Sub

    <Fact>
    Public Sub OutputReportIcis_BuildsTheAnnualTable()
        WriteCsv("Data_Limits08-11", DataHeader,
                 Dmr("00530", "01/31/2010", "12", "10"),
                 Dmr("00530", "02/28/2010", "0.456", "10", "<"),
                 Dmr("00530", "03/31/2010", "", "10", NODI:="C"),
                 Dmr("00530", "04/30/2009", "20", "10"),
                 Dmr("00530", "04/30/2010", "20", "10", Permit:="GA0009999,001,0"))
        Assert.True(Import.ImportICIS())
        ' Station "GA0001234" selects GA0001234+001-0; the 2009 line and the other permit stay out
        ' of the 2010 report.
        Assert.True(Import.OutputReportIcis("Master", "GA0001234", 2010))

        ' Feb 0.456 with "<" shows as <0.46, Mar shows its NODI code, Apr stays blank; Total is
        ' 12+0.456 = 12.46 and Avg is 12.456/3 = 4.15; only Jan, 12 over 10, is flagged V.
        Assert.Equal({"00530|Solids|mg/L|Effluent Gross|Composite|MONTHLY AVERAGE|12|<0.46|C||12.46|4.15|10|10||V||"},
                     Rows("SELECT PCode, Anal_Name, Units, LCode_Name, CCode_Name, SCode_Name, Jan, Feb, Mar, Apr, Total, Avg, Jan_Lmt, Mar_Lmt, Apr_Lmt, Jan_Viol, Feb_Viol, Apr_Viol FROM Temp_RptAnnual"))
    End Sub

    <Fact>
    Public Sub OutputReportIcis_FlagsMinimumAndToxicityViolations()
        WriteCsv("Data_Limits08-11", DataHeader,
                 Dmr("00530", "01/31/2010", "15", "10"), Dmr("00530", "02/28/2010", "13", "10"), Dmr("00530", "03/31/2010", "9", "10"),
                 Dmr("00600", "01/31/2010", "13", "10"), Dmr("00600", "02/28/2010", "11", "10"),
                 Dmr("00400", "01/31/2010", "15", "10", LimitUnit:="SU"),
                 Dmr("00300", "01/31/2010", "4", "5", StatBase:="IB"), Dmr("00300", "02/28/2010", "15", "5", StatBase:="IB"))
        Assert.True(Import.ImportICIS())
        Assert.True(Import.OutputReportIcis("Master", "GA0001234+001", 2010))

        ' 00300 has a daily minimum: Jan 4 is under 5 and flagged, Feb 15 is not. For 00530 the
        ' Jan excess is marked T, the Feb excess V, and Mar 9 is not flagged.
        Assert.Equal({"00300|V||", "00400|V||", "00530|T|V|", "00600|T|V|"}, Rows("SELECT PCode, Jan_Viol, Feb_Viol, Mar_Viol FROM Temp_RptAnnual ORDER BY PCode"))
    End Sub

    <Fact>
    Public Sub ImportURL_AndMissingOrWrongFiles_Throw()
        Assert.True(Directory.Exists(Folder))
        ' The getter adds a trailing separator: a backslash for a local folder, a slash for a "//"
        ' path.
        Assert.Equal(Folder & "\", Import.ImportURL)

        ' A wrong data header fails before Master is touched.
        Project.DB.ExecuteNonQuery("INSERT INTO Master (Station_ID, Date_Time) VALUES ('KEEP', {0})", Project.DB.DateTime(New Date(2010, 1, 31)))
        WriteCsv("Data_Limits08-11", DataHeader.Replace("DMR Value,", "Value,"), Dmr("00530", "01/31/2010", "12", "10"))
        Assert.Throws(Of MissingFieldCsvException)(Function() Import.ImportOnlyData())
        ' The header check throws before the deletion, so the KEEP row is still there.
        Assert.Equal({"KEEP"}, Rows("SELECT Station_ID FROM Master"))

        WriteCsv("Stations", StationHeader.Replace("Permit Name", "Name"), Station("GA0001234,001,0", "GA121", "0330", ""))
        Assert.Throws(Of MissingFieldCsvException)(Function() Import.ImportICIS())
        File.Delete(Path.Combine(Folder, "Stations.csv"))
        Assert.Throws(Of FileNotFoundException)(Function() Import.ImportICIS())
        Directory.Delete(Folder, True)
        Assert.Throws(Of DirectoryNotFoundException)(Function() Import.ImportURL)

        ' A path that starts with "//" is neither made nor checked.
        Import.ImportURL = "/" & Path.Combine(Root, "remote")
        Assert.Equal("/" & Path.Combine(Root, "remote") & "/", Import.ImportURL)
        Assert.False(Directory.Exists(Path.Combine(Root, "remote")))
    End Sub

    <Fact>
    Public Sub Progress_IsRaisedAndRelayed_AndCancelStopsTheDataLoad()
        AddHandler Import.Progress, AddressOf CancelAfterDeleting
        Assert.True(Import.ImportICIS())

        ' Cancelling stops only the Master load: ImportICIS still returns True and raises more
        ' than two events after the deleting message.
        Assert.Empty(Rows("SELECT * FROM Master"))
        Assert.Equal("Importing ICIS stations to temporary file...", Events.First)
        Assert.Equal("Import is complete.", Events.Last)
        Assert.True(Events.Count - Events.IndexOf(Deleting) > 2)
    End Sub

End Class
