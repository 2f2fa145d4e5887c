' Imports permit-compliance CSV extracts from the import folder into project tables. Each import
' step reads one CSV through OpenCSV, checks its headers against a fixed list, writes a
' tab-delimited temporary file and passes it to the project's ImportTable. ImportICIS runs the
' steps in a fixed order: stations, parameter codes, sample-type codes, remark codes, validation
' values, then monitoring data. ImportOnlyData runs only parameter codes and data. Two fields
' carry state between steps: the station step gathers water body types that the validation step
' writes, and the parameter-code step builds the code map the data step needs. OutputReportIcis
' separately builds a month-by-month annual table for one station prefix and year, with limits and
' violation flags.
Option Explicit On
Imports System.IO
Imports System.Data.Common
Imports LumenWorks.Framework.IO.Csv
Imports WRDB.Project
Imports WRDB.DBProviders

''' <summary>
''' Each instance keeps its import folder, rebuild flag and the lookup state gathered between steps,
''' so the import steps must run on the same instance and in order.
''' </summary>
Public Class clsImportICIS

    ''' <summary>
    ''' The constructor and the ImportURL setter both leave this ending in a separator, so file
    ''' names can be appended directly.
    ''' </summary>
    Private _ImportURL As String
    ''' <summary>
    ''' When True, ImportData reads every Data_Limits*.csv file and empties Master before importing.
    ''' When False, it reads one named file and replaces only the Master rows from the cut-off date
    ''' in ImportData onward.
    ''' </summary>
    Private _Rebuild As Boolean
    ''' <summary>
    ''' Declared WithEvents so that _Project_Progress can forward the project's progress to this
    ''' class's listeners. The project also supplies the database, the temp path and the ImportTable
    ''' used by each step.
    ''' </summary>
    Private WithEvents _Project As clsProject

    ''' <summary>
    ''' Filled by ImportPCodes, which clears it first, and read by ImportData. The key is
    ''' parameter code plus limit unit, and the value is the code written to PCodes.
    ''' </summary>
    Private dictPCodes As New Dictionary(Of String, String)
    ''' <summary>
    ''' Holds distinct, non-empty water body types in first-seen order. ImportStations clears and
    ''' fills it, and ImportValidate writes each type as a WaterBodyType validation value.
    ''' </summary>
    Private lstWaterBodyTypes As New List(Of String)

    ''' <summary>
    ''' Raised for each record during the CSV passes, with the record index against an estimated
    ''' record count, so Value can exceed MaxValue. ImportData also raises a final 100 of 100
    ''' whether it succeeds or fails.
    ''' </summary>
    Public Event Progress(ByRef DB As clsDB, ByVal Value As Integer, ByVal MaxValue As Integer, ByVal ProgressText As String)

    ''' <summary>
    ''' These are column positions in the Data_Limits files, 0 to 16, in the same order as their
    ''' headers. ImportStations also uses the first three, as its file starts with the same columns.
    ''' </summary>
    Private Enum EnumData
        NPDES_ID '0
        Feature_ID
        Version_Num
        End_Date
        Parm_Code
        DMR_Value
        Qual_Code
        NODI_Code
        Limit_Value
        Limit_Value_Type
        Limit_Sample_Type
        Stat_Base_Code
        Mon_Loc_Code
        Limit_Qualif_Code
        Limit_Unit
        Conc_Unit
        Load_Unit '16
    End Enum


    ''' <summary>
    ''' Starts with a fixed local import folder and Rebuild off. Set ImportURL before importing to
    ''' read from another folder.
    ''' </summary>
    Public Sub New(ByVal WRDBProject As clsProject)
        Me._Project = WRDBProject
        Me._ImportURL = "C:\Project Files\NorroTro\ICIS-Georgia Update\"
        Me._Rebuild = False
    End Sub

    Public Property Rebuild() As Boolean
        Get
            Return _Rebuild
        End Get
        Set(ByVal value As Boolean)
            Me._Rebuild = value
        End Set
    End Property

#Region "Import ICIS"

    Public Property ImportURL() As String
        Get
            ' A path starting with "//" counts as FTP and skips the existence check. Any other
            ' path must exist when read, so each OpenCSV call fails early with
            ' DirectoryNotFoundException for a missing folder.
            If Not UrlIsFTP() Then
                If Not My.Computer.FileSystem.DirectoryExists(_ImportURL) Then
                    Throw New DirectoryNotFoundException(String.Format("ICIS Import directory not found: '{0}'", _ImportURL))
                End If
            End If
            Return _ImportURL
        End Get
        Set(ByVal value As String)
            ' The setter normalises the trailing separator: "//srv/in" becomes "//srv/in/" and
            ' "D:\in" becomes "D:\in\". A local folder that does not exist is also created here.
            If value.StartsWith("//") Then
                If Not value.EndsWith("/") Then
                    value &= "/"
                End If
            Else
                If Not value.EndsWith("\") Then
                    value &= "\"
                End If
                If Not My.Computer.FileSystem.DirectoryExists(value) Then
                    My.Computer.FileSystem.CreateDirectory(value)
                End If
            End If
            _ImportURL = value
        End Set
    End Property
    ''' <summary>
    ''' A path counts as FTP only by its "//" prefix, the same test the setter applies to the
    ''' incoming value.
    ''' </summary>
    Private Function UrlIsFTP() As Boolean
        Return _ImportURL.StartsWith("//")
    End Function

    ''' <summary>
    ''' Returns a reader positioned before the first data row, and through NumRecords an estimate of
    ''' the row count for progress reporting. The estimate reads up to 100 lines after the header
    ''' and sums their lengths plus two per line. It then divides the file's byte length by one
    ''' hundredth of that sum. For example, sampled lines totalling 5,000 characters give an average
    ''' of 50, so a 1,000,000-byte file gives 20,000.
    ''' </summary>
    Private Function OpenCSV(ByVal FileName As String, Optional ByRef NumRecords As Long = 0) As CsvReader
        Dim CSVFilePath As String = ImportURL & FileName & ".csv"
        If Not My.Computer.FileSystem.FileExists(CSVFilePath) Then
            Throw New FileNotFoundException(String.Format("ICIS Import file not found: '{0}'", CSVFilePath))
        End If
        'CSV FILE
        Dim SR As New StreamReader(CSVFilePath)
        ' The header is skipped so that the estimate samples only data lines.
        SR.ReadLine() 'read first header line and ignore
        '
        'ESTIMATE NUMBER OF LINES IN THE CSV
        '
        Dim ActualLength As Integer = 0
        Dim intProgress As Integer = 1
        Do
            ' Two is added per line for the CR LF pair, which ReadLine strips.
            ActualLength += Len(SR.ReadLine) + 2 ' + vbCrLf
            If SR.EndOfStream Then Exit Do
            intProgress += 1
        Loop While intProgress <= 100

        NumRecords = CInt(SR.BaseStream.Length / (ActualLength / 100))
        ' The file is closed and reopened so that the CsvReader starts at byte zero and reads the
        ' header row itself.
        SR.Close()
        '
        'MAIN CSV READER
        '
        'DECODE CSV FILE         
        SR = New StreamReader(CSVFilePath)
        ' The LumenWorks reader arguments are: headers present, comma delimiter, double-quote
        ' quoting, "|" as the escape character, a null comment character, values trimmed and a
        ' 50,000-character buffer. Callers then read fields by column index, as in csv(0).
        Return New CsvReader(SR, True, ","c, """"c, "|"c, Nothing, True, 50000)
    End Function

    ''' <summary>
    ''' Builds the Stations file. It forms each station ID, proper-cases names and turns the
    ''' state-prefixed county code into a numeric FIPS code and county name. It also splits the
    ''' water body name into reach and basin, and maps state basin codes to 12-digit HUCs and HUC8
    ''' basin names. The function returns True or throws.
    ''' </summary>
    Private Function ImportStations() As Boolean

        RaiseEvent Progress(_Project.DB, 0, 100, "Importing ICIS stations to temporary file...")

        'DICT OF US STATES (ICIS SPECIFIC)
        Dim strStates() As String = {"", "AL", "AK", "", "AZ", "AR", "CA", "", "CO",
            "CT", "DE", "DC", "FL", "GA", "", "HI", "ID", "IL", "IN", "IA", "KS", "KY", "LA", "ME", "MD", "MA", "MI", "MN",
            "MS", "MO", "MT", "NE", "NV", "NH", "NJ", "NM", "NY", "NC", "ND", "OH", "OK", "OR", "PA", "", "RI", "SC", "SD",
            "TN", "TX", "UT", "VT", "VA", "", "WA", "WV", "WI", "WY"}

        Dim SW As StreamWriter = Nothing
        Dim csv As CsvReader = Nothing
        Try
            ' Expected headers in column order. Columns 0 to 2 match the first three EnumData
            ' positions.
            Dim strHeaders() As String = {"NPDES ID", "Perm Feature ID", "Version Nmbr", "Permit Name",
                "Perm Feature Desc", "Latitude in Decimal Degrees", "Longitude in Decimal Degrees",
                "Issue Date", "Expiration Date", "Curr. Major Minor Status", "FIPS County Code",
                "State Water Body", "State Water Body Name", "Number of Limits",
                "Number of Received DMR Values", "Number of DMR Violations", "Permit Status Desc"}

            Dim intNumRecords As Integer = 0
            csv = OpenCSV("Stations", intNumRecords)
            Dim strOutFile As String = clsProject.TempPath & "\Stations.txt"

            'DO FIELD NAMES MATCH HEADERS, error Missing Field in the import file 
            Dim oldHeaders As String() = csv.GetFieldHeaders()
            ' Only as many columns as the file has are compared, each by exact, case-sensitive
            ' text. The first mismatch stops the import before any output file is opened.
            For i As Integer = 0 To csv.FieldCount - 1
                If oldHeaders(i) <> strHeaders(i) Then Throw New MissingFieldCsvException(String.Format("Invalid field name found in import file: {0}", oldHeaders(i)))
            Next

            SW = New StreamWriter(strOutFile)

            'OUTPUT HEADERS
            SW.WriteLine("STATION_ID\tSTATION_NAME\tSTATION_TYPE\tLATITUDE\tLONGITUDE\tREMARKS\tOTHER\tBASIN_NAME\tFIPS_CODE\tSTATE\tCOUNTY_NAME\tHUC\tREACH_ID\tAGENCY\tECOREGION\tDATA_FREQ\tELEVATION\tRIVER_MILE\tWaterBodyType".Replace("\t", vbTab))

            'DICT OF FIPS CODES AND COUNTY NAMES
            Dim dictFips As New Dictionary(Of Integer, String)
            ' Builds county names keyed by numeric FIPS code for the county lookup below. Rows
            ' with a zero or empty code, or an empty name, are skipped, and a repeated code makes
            ' Add throw.
            Dim RST As DbDataReader = _Project.DB.ExecuteReader("SELECT FIPS_Code,County_Name FROM FIPSCodes")
            ' HasRows is checked before Read, so an empty FIPSCodes table leaves the dictionary
            ' empty and every station gets an empty county.
            Do While (RST IsNot Nothing) AndAlso RST.HasRows AndAlso RST.Read()
                Dim intFIPSCode As Integer = CInt(TestNull(RST.GetValue(0), 0))
                Dim strCounty As String = CStr(TestNull(RST.GetValue(1), ""))
                If intFIPSCode <> 0 And strCounty <> "" Then dictFips.Add(intFIPSCode, strCounty)
            Loop
            RST.Close()
            'KEEPING TABS
            Dim lstMissingHUCs As New List(Of String)
            ' Cleared here so that a second run on the same instance holds only this file's types.
            lstWaterBodyTypes.Clear()

            ' Rows with an empty NPDES ID write nothing but still report progress. The station ID
            ' joins the permit ID, an optional feature ID and the version: NPDES "AB123", feature
            ' "001" and version "0" give "AB123+001-0", while an empty feature gives "AB123-0".
            ' ImportData builds the same form so that data rows match these stations.
            Do While csv.ReadNextRecord
                'DUMMY CHECK
                If csv(EnumData.NPDES_ID) <> "" Then
                    'STATION ID (PERMIT ID + FEATURE ID)
                    Dim StationID As String = String.Format("{0}{1}-{2}",
                                                            csv(EnumData.NPDES_ID),
                                                            IIf(csv(EnumData.Feature_ID) = "", "", "+" & csv(EnumData.Feature_ID)),
                                                            csv(EnumData.Version_Num)
                                                            )
                    'PERMIT NAME
                    Dim PermitName As String = StrConv(csv(3), VbStrConv.ProperCase)
                    'ALTERNATIVE NAME (FEATURE DESC)
                    Dim StationName As String = StrConv(csv(4), VbStrConv.ProperCase)
                    '
                    Dim Lat As String = csv(5)
                    Dim Lon As String = csv(6)
                    ' Dates keep their source text. Only a " 00:00:00" suffix is removed when they
                    ' are written to REMARKS as "start-end".
                    Dim StartDate As String = csv(7)
                    Dim EndDate As String = csv(8)
                    Dim StationType As String = csv(9)
                    'STATE
                    Dim State As String = ""
                    Dim County As String = ""
                    ' A non-empty county code must start with a two-letter state abbreviation and
                    ' have at least five characters, or Substring throws.
                    Dim FIPSCode As String = csv(10)
                    If FIPSCode <> "" Then
                        State = FIPSCode.Substring(0, 2)
                        ' The abbreviation's position in strStates becomes the numeric state
                        ' prefix, which is why that array keeps empty slots. For example, "GA121"
                        ' finds "GA" at index 13, giving "13121", which is looked up as 13121. An
                        ' abbreviation not in the array gives index -1.
                        FIPSCode = CStr(Array.IndexOf(strStates, State)) & FIPSCode.Substring(2, 3)
                        ' A missing key sets County to Nothing, which String.Format writes as an
                        ' empty field.
                        dictFips.TryGetValue(CInt(Val(FIPSCode)), County)
                    End If
                    '
                    Dim WaterBody As String = csv(11)
                    Dim WaterBodyName As String = csv(12)
                    Dim NumLimits As String = csv(13)
                    Dim NumResults As String = csv(14)
                    Dim NumViols As String = csv(15)
                    ' Column 16 is kept verbatim, both in the output line and in
                    ' lstWaterBodyTypes.
                    Dim WaterBodyType As String = csv(16)
                    'KEEP TRACK OF NEW WATER BODY TYPES
                    If Not String.IsNullOrEmpty(WaterBodyType) AndAlso Not lstWaterBodyTypes.Contains(WaterBodyType) Then
                        lstWaterBodyTypes.Add(WaterBodyType)
                    End If
                    'CONVERT TO BASIN/REACH
                    Dim Basin As String = ""
                    Dim Huc8 As String = ""
                    Dim Reach As String = ""
                    ' Reach and Basin come back proper-cased. ParseWaterbody explains how the name
                    ' is split.
                    ParseWaterbody(WaterBodyName, Reach, Basin)
                    'STATE HUC CODES TO WRDB HUC CODES
                    Select Case WaterBody
                        ' Known short state basin codes become 12-digit HUC codes. Both "315" and
                        ' "0315" are accepted for one code, as are "329" and "0329". Any other
                        ' non-blank code stays as read and is listed as missing.
                        Case "0313" : WaterBody = "030601000000"
                        Case "0314" : WaterBody = "030602000000"
                        Case "315", "0315" : WaterBody = "030701010000"
                        Case "0317" : WaterBody = "030701060000"
                        Case "0316" : WaterBody = "030701000000"
                        Case "0319" : WaterBody = "030702040000"
                        Case "0318" : WaterBody = "030702000000"
                        Case "0322" : WaterBody = "031101030000"
                        Case "0321" : WaterBody = "031100000000"
                        Case "0330" : WaterBody = "031300010000"
                        Case "0329", "329" : WaterBody = "031300000000"
                        Case "0334" : WaterBody = "031501080000"
                        Case "0335" : WaterBody = "031501000000"
                        Case "0408" : WaterBody = "060000000000"
                        Case Else
                            ' An unknown code can be listed twice: here, and again by the last
                            ' HUC8 branch below when no prefix matches it.
                            If Not WaterBody.Trim = "" Then lstMissingHUCs.Add(WaterBody & vbTab & StationID & vbTab & WaterBodyName)
                    End Select
                    'HUC8 NAMES
                    If WaterBody.StartsWith("030601") Then '0313
                        ' Branches are tried in order, so each narrower 8-digit prefix must stay
                        ' above the broader 6-digit prefix that contains it. "0315" maps to
                        ' 030701010000, which matches "03070101" and gets OCONEE. "0316" maps to
                        ' 030701000000, misses both 8-digit tests and gets OCMULGEE through
                        ' "030701".
                        Huc8 = "SAVANNAH"
                    ElseIf WaterBody.StartsWith("030602") Then '0314
                        Huc8 = "OGEECHEE"
                    ElseIf WaterBody = "03140315" Then '0314 + 0315
                        ' Only a raw value of exactly "03140315" reaches this branch, because it
                        ' does not start with "030602".
                        Huc8 = "OGEECHEE/OCONEE"
                    ElseIf WaterBody.StartsWith("03070101") Or WaterBody.StartsWith("03070102") Then '0316 + 0317
                        Huc8 = "OCONEE"
                    ElseIf WaterBody.StartsWith("03070106") Or WaterBody.StartsWith("03070107") Then '0318 + 0319
                        Huc8 = "ALTAMAHA"
                    ElseIf WaterBody.StartsWith("030701") Then '0315 + 0316 + 0317
                        Huc8 = "OCMULGEE"
                    ElseIf WaterBody.StartsWith("03070204") Then '03070204
                        Huc8 = "ST. MARYS"
                    ElseIf WaterBody.StartsWith("030702") Then '0319 + 0318
                        Huc8 = "SATILLA"
                    ElseIf WaterBody.StartsWith("0312") Or WaterBody.StartsWith("03110103") Then '0320 = 0312
                        ' "03110103" must be tested here, before the broader "0311" prefix below.
                        ' For the same reason, the four "031300xx" tests come before "031300".
                        Huc8 = "OCHLOCKONEE"
                    ElseIf WaterBody.StartsWith("0311") Then '0320
                        Huc8 = "SUWANNEE"
                    ElseIf WaterBody.StartsWith("03130001") Or WaterBody.StartsWith("03130002") Or WaterBody.StartsWith("03130003") Or WaterBody.StartsWith("03130004") Then '0327
                        Huc8 = "CHATTAHOOCHEE"
                    ElseIf WaterBody.StartsWith("031300") Then '0321 + 0322 + 0323 + 0324 + 0325 + 0326 + 0327 + 0328 + 0329 + 0330
                        Huc8 = "FLINT"
                    ElseIf WaterBody.StartsWith("03150108") Then '03150108
                        Huc8 = "TALLAPOOSA"
                    ElseIf WaterBody.StartsWith("031501") Then '0333 + 0334 + 0335
                        Huc8 = "COOSA"
                    ElseIf WaterBody.StartsWith("06") Then '0306 + 0308 + 408
                        Huc8 = "TENNESSEE"
                    ElseIf Not WaterBody.Trim = "" Then
                        ' The remaining non-blank codes are logged. A blank code leaves the HUC8
                        ' name empty.
                        lstMissingHUCs.Add(WaterBody & vbTab & StationID & vbTab & WaterBodyName)
                    End If

                    ' VB strings have no escapes, so the pattern holds the two characters
                    ' backslash and t; the real tab is put in only after the data is cleaned.
                    ' Fields are positional against the header line written above. BASIN_NAME
                    ' receives the HUC8 name, REACH_ID the parsed basin and ECOREGION the parsed
                    ' reach. DATA_FREQ, ELEVATION and RIVER_MILE receive the counts of DMR values,
                    ' limits and violations, and AGENCY gets a fixed value.
                    Dim strLine As String = "{0}\t{1}\t{2}\t{3}\t{4}\t{5}-{6}\t{7}\t{8}\t{9}\t{10}\t{11}\t{12}\t{13}\tDALREVIK\t{14}\t{15}\t{16}\t{17}\t{18}"
                    Dim strLine2 As String = String.Format(strLine, StationID, PermitName, StationType, Lat, Lon, StartDate.Replace(" 00:00:00", ""), EndDate.Replace(" 00:00:00", ""), StationName, Huc8, FIPSCode, State, County, WaterBody, Basin, Reach, NumResults, NumLimits, NumViols, WaterBodyType)
                    ' Cleaning runs before the placeholder swap, so tabs, CRs and LFs inside field
                    ' values cannot split rows or columns. Tabs become spaces, CR becomes ";" and
                    ' LF is dropped.
                    Dim strLine3 As String = strLine2.Replace(vbTab, " ").Replace(vbCr, ";").Replace(vbLf, "")
                    SW.WriteLine(strLine3.Replace("\t", vbTab))
                End If
                ' CurrentRecordIndex is zero-based, so the message shows it plus one.
                RaiseEvent Progress(_Project.DB, CInt(csv.CurrentRecordIndex), intNumRecords, "Processing ICIS Station record " & (csv.CurrentRecordIndex + 1))
            Loop

            ' Each unmatched code is recorded with its station ID and water body name. The list is
            ' sorted and written only to the debug output, and it does not stop the import.
            If lstMissingHUCs.Count > 0 Then
                lstMissingHUCs.Sort()
                Debug.Print("Missing HUCs:")
                For Each missingHUC As String In lstMissingHUCs
                    Debug.Print(missingHUC)
                Next
            End If

            ' The writer is closed before ImportTable reads the file. The second Close in Finally
            ' has no further effect.
            SW.Close()


            ' Import stations
            If Not _Project.ImportTable("Stations", strOutFile, False) Then
                ' A False result from ImportTable becomes an IOException, so each import step
                ' either returns True or throws.
                Throw New IOException(String.Format("Unable to import {0} to {1} table", strOutFile, "Stations"))
            End If

            Return True

        Catch ex As Exception
            ' The exception is rethrown unchanged, and Finally still releases the reader and
            ' writer.
            Throw

        Finally
            If SW IsNot Nothing Then
                SW.Close()
                SW.Dispose()
            End If
            If csv IsNot Nothing Then csv.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Splits a water body name at its last hyphen into a trimmed reach and basin: "MILL CREEK -
    ''' SAV RB" gives reach "Mill Creek" and basin "Savannah". A name without a hyphen is all basin
    ''' when it ends in " RB" or " BASIN", and otherwise all reach. Both results are proper-cased.
    ''' </summary>
    Private Sub ParseWaterbody(ByVal waterbody As String, ByRef reach As String, ByRef basin As String)
        reach = waterbody
        basin = ""
        If waterbody.Contains("-") Then
            ' LastIndexOf keeps earlier hyphens in the reach, so "A-B CREEK - OCONEE" gives the
            ' reach text "A-B CREEK" before proper-casing.
            Dim last As Integer = waterbody.LastIndexOf("-")
            reach = waterbody.Substring(0, last).Trim
            basin = waterbody.Substring(last + 1).Trim
        Else
            If waterbody.EndsWith(" RB") Or waterbody.EndsWith(" BASIN") Then
                basin = waterbody
                reach = ""
            End If
        End If

        ' Suffixes are stripped with the specific ones first. " RIVER BASIN" must come before "
        ' BASIN", or "OCONEE RIVER BASIN" would keep "OCONEE RIVER". Each Length test keeps a
        ' basin that is only the bare suffix from becoming empty.
        If basin.EndsWith(" RB") And basin.Length > 3 Then basin = basin.Substring(0, basin.Length - 3)
        If basin.EndsWith(" RV BASIN") And basin.Length > 9 Then basin = basin.Substring(0, basin.Length - 9)
        If basin.EndsWith(" RIVER BASIN") And basin.Length > 12 Then basin = basin.Substring(0, basin.Length - 12)
        If basin.EndsWith(" BASIN") And basin.Length > 6 Then basin = basin.Substring(0, basin.Length - 6)
        ' An abbreviation is expanded only when it is the whole remaining basin text. The
        ' comparison is case-sensitive and runs before proper-casing.
        If basin = "SAV" Then basin = "SAVANNAH"
        If basin = "CHATT" Then basin = "CHATTAHOOCHEE"
        If basin = "TENN" Then basin = "TENNESSEE"
        reach = StrConv(reach, VbStrConv.ProperCase) : basin = StrConv(basin, VbStrConv.ProperCase)
    End Sub

#End Region

#Region "Import PCodes"

    ''' <summary>
    ''' Writes the PCodes table and rebuilds dictPCodes, giving each pair of parameter code and
    ''' limit unit its own output code. The code stays as read when the limit and concentration
    ''' units match. Otherwise "_" and the first four characters of the limit unit, upper-cased, are
    ''' appended: "00530" with limit unit "lb/d" and concentration unit "mg/L" gives "00530_LB/D".
    ''' </summary>
    Private Function ImportPCodes() As Boolean
        Dim SW As StreamWriter = Nothing
        Dim csv As CsvReader = Nothing
        Try
            Dim strHeaders() As String = {"Parameter Code", "Parameter Desc", "Parameter Unit Group Desc", "Parameter SNC Group",
                                          "State Code", "Limit Unit Short Desc", "Std. Concentration Unit Short Desc",
                                          "Std. Quantity Unit Short Desc"}

            ' Cleared first so that the map reflects only this file. ImportData must run after
            ' this on the same instance.
            dictPCodes.Clear()
            csv = OpenCSV("PCodes")
            Dim strOutFile As String = clsProject.TempPath & "\PCodes.txt"

            'DO FIELD NAMES MATCH HEADERS
            Dim OldHeaders As String() = csv.GetFieldHeaders()
            For i As Integer = 0 To csv.FieldCount - 1
                If OldHeaders(i) <> strHeaders(i) Then Throw New MissingFieldCsvException(String.Format("Invalid field name found in import file: {0}", OldHeaders(i)))
            Next

            SW = New StreamWriter(strOutFile)

            'OUTPUT HEADERS
            SW.WriteLine("PCODE\tANAL_NAME\tUNITS\tTEST_METHOD".Replace("\t", vbTab))
            '
            Do While csv.ReadNextRecord
                Dim PCode As String = csv(0)
                If PCode <> "" Then
                    Dim ANAL_NAME As String = csv(1)
                    Dim TEST_METHOD As String = csv(3)
                    Dim Limit_Unit As String = csv(5)
                    Dim Conc_Unit As String = csv(6)
                    Dim NEWCODE As String = PCode
                    If Limit_Unit <> Conc_Unit Then NEWCODE &= "_" & Left(Limit_Unit, 4).ToUpper
                    Dim i As Integer = 2
                    ' A code already issued has its last character replaced by a counter starting
                    ' at 2 until the code is unused. A second "00530" becomes "00532", and then
                    ' "00533". A real code read later that equals an issued one is renamed the
                    ' same way.
                    Do While dictPCodes.ContainsValue(NEWCODE)
                        NEWCODE = NEWCODE.Substring(0, NEWCODE.Length - 1) & i
                        i += 1
                    Loop
                    ' The key is parameter code plus limit unit. A second row with the same pair
                    ' makes Add throw.
                    dictPCodes.Add(PCode & Limit_Unit, NEWCODE)

                    ' UNITS holds the limit unit. TEST_METHOD takes column 3, the SNC group, which
                    ' OutputReportIcis reads as a whole number to choose its toxic ratio.
                    SW.WriteLine(String.Format("{0}\t{1}\t{2}\t{3}", NEWCODE, ANAL_NAME, Limit_Unit, TEST_METHOD).Replace("\t", vbTab))
                End If
            Loop

            SW.Close()

            'Import PCodes
            If Not _Project.ImportTable("PCodes", strOutFile, False) Then
                Throw New IOException(String.Format("Unable to import {0} to {1} table", strOutFile, "PCodes"))
            End If

            Return True

        Catch ex As Exception
            Throw

        Finally
            If SW IsNot Nothing Then
                SW.Close()
                SW.Dispose()
            End If
            If csv IsNot Nothing Then csv.Dispose()
        End Try

    End Function

#End Region

#Region "RCodes"

    ''' <summary>
    ''' Writes remark codes from the NODI file, skipping blank codes, "=" and codes starting with
    ''' "DMR". Every row gets the same fixed settings: CALC_STATS False, NONDETECT_PCODE True,
    ''' NONDETECT_RESULT False and DETECT_MULT 0.5. ImportData writes NODI codes, and any qualifier
    ''' other than "=", into RCODE.
    ''' </summary>
    Private Function ImportRCodes() As Boolean

        Dim SW As StreamWriter = Nothing
        Dim csv As CsvReader = Nothing
        Try
            Dim strHeaders() As String = {"NODI Code", "NODI Desc", "State Code"}
            csv = OpenCSV("RCodes")
            Dim strOutFile As String = clsProject.TempPath & "\RCodes.txt"

            'DO FIELD NAMES MATCH HEADERS
            Dim OldHeaders As String() = csv.GetFieldHeaders()
            For i As Integer = 0 To csv.FieldCount - 1
                If OldHeaders(i) <> strHeaders(i) Then Throw New MissingFieldCsvException(String.Format("Invalid field name found in import file: {0}", OldHeaders(i)))
            Next

            SW = New StreamWriter(strOutFile)

            'OUTPUT HEADERS
            SW.WriteLine("RCODE\tDESCRIPTION\tCALC_STATS\tNONDETECT_PCODE\tNONDETECT_RESULT\tDETECT_MULT".Replace("\t", vbTab))
            '
            Do While csv.ReadNextRecord
                If csv(0) <> "" And csv(0) <> "=" And Not csv(0).StartsWith("DMR") Then SW.WriteLine(String.Format("{0}\t{1}\tFalse\tTrue\tFalse\t0.5", csv(0), csv(1)).Replace("\t", vbTab))
            Loop

            SW.Close()

            'Import RCodes
            If Not _Project.ImportTable("RCodes", strOutFile, False) Then
                Throw New IOException(String.Format("Unable to import {0} to {1} table", strOutFile, "RCodes"))
            End If

            Return True

        Catch ex As Exception
            Throw

        Finally
            If SW IsNot Nothing Then
                SW.Close()
                SW.Dispose()
            End If
            If csv IsNot Nothing Then csv.Dispose()
        End Try

    End Function

#End Region

#Region "Import CCodes"

    ''' <summary>
    ''' Writes sample-type codes, with the raw description as CCODE_NAME and a proper-cased copy as
    ''' DESCRIPTION.
    ''' </summary>
    Private Function ImportCCodes() As Boolean

        Dim SW As StreamWriter = Nothing
        Dim csv As CsvReader = Nothing
        Try
            Dim strHeaders() As String = {"Limit Sample Type Code", "Limit Sample Type Desc", "State Code"}

            csv = OpenCSV("CCodes")
            Dim strOutFile As String = clsProject.TempPath & "\CCodes.txt"

            'DO FIELD NAMES MATCH HEADERS
            Dim OldHeaders As String() = csv.GetFieldHeaders()
            For i As Integer = 0 To csv.FieldCount - 1
                If OldHeaders(i) <> strHeaders(i) Then Throw New MissingFieldCsvException(String.Format("Invalid field name found in import file: {0}", OldHeaders(i)))
            Next

            SW = New StreamWriter(strOutFile)

            'OUTPUT HEADERS
            SW.WriteLine("CCODE\tCCODE_NAME\tDESCRIPTION".Replace("\t", vbTab))
            ' A fixed UNK row is written first, because ImportData stores UNK for rows with no
            ' sample type and the report's join on CCodes needs a matching row.
            SW.WriteLine("UNK\tUNKNOWN\tUnknown".Replace("\t", vbTab))

            Do While csv.ReadNextRecord
                If csv(0) <> "" Then SW.WriteLine(String.Format("{0}\t{1}\t{2}",
                                                                csv(0), csv(1), StrConv(csv(1), VbStrConv.ProperCase)).Replace("\t", vbTab))
            Loop

            SW.Close()

            'Import CCodes
            If Not _Project.ImportTable("CCodes", strOutFile, False) Then
                Throw New IOException(String.Format("Unable to import {0} to {1} table", strOutFile, "CCodes"))
            End If

            Return True

        Catch ex As Exception
            Throw

        Finally
            If SW IsNot Nothing Then
                SW.Close()
                SW.Dispose()
            End If
            If csv IsNot Nothing Then csv.Dispose()
        End Try

    End Function

#End Region

#Region "Import Validation Codes"

    ''' <summary>
    ''' Writes Validation rows from the statistical-base and monitoring-location files, with
    ''' FIELD_NAME set to SCode or LCode. These are followed by one WaterBodyType row per type
    ''' gathered by ImportStations, using the type as both value and description.
    ''' </summary>
    Private Function ImportValidate() As Boolean
        ' The assertion fires only in debug builds. A run without stations simply writes no
        ' WaterBodyType rows.
        Debug.Assert(lstWaterBodyTypes.Count > 0, "You must import stations before validation")
        Dim SW As StreamWriter = Nothing
        Dim csv As CsvReader = Nothing
        Try
            Dim strOutFile As String = clsProject.TempPath & "\Validation.txt"

            '
            Dim strHeaders(,) As String = {{"Statistical Base Code", "Statistical Base Long Desc", "State Code"},
                                           {"Monitoring Location Code", "Monitoring Location Desc", "State Code"}}

            SW = New StreamWriter(strOutFile)

            'OUTPUT HEADERS
            SW.WriteLine("FIELD_NAME\tVALID_VALUE\tDESCRIPTION".Replace("\t", vbTab))

            'STATISTICAL BASE CODES/ MONITORING LOCATION CODES
            For intFile As Integer = 0 To 1
                ' The reader from the previous pass is released before the next file is opened.
                ' The last reader is released in Finally.
                If csv IsNot Nothing Then csv.Dispose()
                ' Choose is one-based, so pass 0 reads SCodes and pass 1 reads LCodes. Row intFile
                ' of strHeaders holds the matching headers.
                csv = OpenCSV(CStr(Choose(intFile + 1, "SCodes", "LCodes")))

                'DO FIELD NAMES MATCH HEADERS
                Dim OldSHeaders As String() = csv.GetFieldHeaders()
                For i As Integer = 0 To csv.FieldCount - 1
                    If OldSHeaders(i) <> strHeaders(intFile, i) Then Throw New MissingFieldCsvException(String.Format("Invalid field name found in import file: {0}", OldSHeaders(i)))
                Next

                Dim strCodeName As String = CStr(Choose(intFile + 1, "SCode", "LCode"))

                Do While csv.ReadNextRecord
                    If csv(0) <> "" Then SW.WriteLine(String.Format("{0}\t{1}\t{2}",
                                                                    strCodeName, csv(0), csv(1)).Replace("\t", vbTab))
                Loop

                ' Existing rows for this field name are deleted before the import, so the file's
                ' list replaces them. WaterBodyType rows are not deleted here.
                _Project.DB.ExecuteNonQuery("DELETE FROM Validation WHERE Field_Name='{0}'", strCodeName)

            Next
            For Each waterbodytype As String In lstWaterBodyTypes
                SW.WriteLine(String.Format("WaterBodyType\t{0}\t{0}", waterbodytype).Replace("\t", vbTab))
            Next
            SW.Close()
            '
            'Import Validation
            If Not _Project.ImportTable("Validation", strOutFile, True, False) Then
                Throw New IOException(String.Format("Unable to import {0} to {1} table", strOutFile, "Validation"))
            End If

            Return True

        Catch ex As Exception
            Throw

        Finally
            If SW IsNot Nothing Then
                SW.Close()
                SW.Dispose()
            End If
            If csv IsNot Nothing Then csv.Dispose()

        End Try

    End Function

#End Region

#Region "Import Data"

    ''' <summary>
    ''' Converts the Data_Limits files into Master rows. A row is kept only if it has an NPDES ID
    ''' and either a DMR value or a NODI code. Kept rows use the same station ID form as
    ''' ImportStations, and each parameter is renamed through dictPCodes.
    ''' </summary>
    Private Function ImportData() As Boolean
        ' This check runs only in debug builds. In a release build an empty map makes the first
        ' kept row throw KeyNotFoundException at the lookup below.
        Debug.Assert(dictPCodes.Count > 0, "You must import PCodes before data!")
        Dim SW As StreamWriter = Nothing
        Dim csv As CsvReader = Nothing
        Try
            Dim strOutFile As String = clsProject.TempPath & "\Data.txt"

            Dim strFileName As String = ""
            Dim strHeaders() As String = {"NPDES ID", "Perm Feature ID", "Version Nmbr", "Monitoring Period End Date",
                "Parameter Code", "DMR Value", "DMR Value Qualifier Code", "NODI Code", "Limit Value",
                "Limit Value Type Code", "Limit Sample Type Code", "Statistical Base Code", "Monitoring Location Code",
                "Limit Value Qualifier Code", "Limit Unit Short Desc", "Std. Concentration Unit Short Desc",
                "Std. Quantity Unit Short Desc"}

            'ProgressBar
            RaiseEvent Progress(_Project.DB, 0, 100, "Importing ICIS data to temporary file...")

            SW = New StreamWriter(strOutFile)

            'OUTPUT HEADERS
            SW.WriteLine("STATION_ID\tDATE_TIME\tPCODE\tRESULT\tRCODE\tLEW_PCT\tCCODE\tSCODE\tLCODE\tVALIDATED".Replace("\t", vbTab))

            ' With Rebuild, every matching file in the top level of the import folder is read.
            ' Otherwise only the one named file is read, and no rows are written if it is absent.
            If _Rebuild Then strFileName = "Data_Limits*.csv" Else strFileName = "Data_Limits08-11.csv"
            For Each file As String In My.Computer.FileSystem.GetFiles(_ImportURL, FileIO.SearchOption.SearchTopLevelOnly, strFileName)

                Dim intNumRecords As Integer
                If csv IsNot Nothing Then csv.Dispose()
                ' OpenCSV appends ".csv", so only the base name is passed.
                csv = OpenCSV(IO.Path.GetFileNameWithoutExtension(file), intNumRecords)

                'DO FIELD NAMES MATCH HEADERS
                Dim OldHeaders As String() = csv.GetFieldHeaders()
                For i As Integer = 0 To csv.FieldCount - 1
                    If OldHeaders(i) <> strHeaders(i) Then Throw New MissingFieldCsvException(String.Format("Invalid field name found in import file: {0}", OldHeaders(i)))
                Next

                Do While csv.ReadNextRecord
                    ' Rows with neither a DMR value nor a NODI code are skipped.
                    If csv(EnumData.NPDES_ID) <> "" And (csv(EnumData.DMR_Value) <> "" Or csv(EnumData.NODI_Code) <> "") Then
                        Dim StationID As String = String.Format("{0}{1}-{2}",
                                                                csv(EnumData.NPDES_ID),
                                                                IIf(csv(EnumData.Feature_ID) = "", "", "+" & csv(EnumData.Feature_ID)),
                                                                csv(EnumData.Version_Num)
                                                                )
                        Dim PCode As String = csv(EnumData.Parm_Code)
                        Dim Limit_Unit As String = csv(EnumData.Limit_Unit)
                        ' The key must match one that ImportPCodes built from the same code and
                        ' limit unit. Otherwise Item throws KeyNotFoundException and the import
                        ' stops.
                        Dim NEWCODE As String = dictPCodes.Item(PCode & Limit_Unit)
                        Dim CCode As String = csv(EnumData.Limit_Sample_Type)
                        ' A blank sample type becomes "UNK", the row that ImportCCodes adds.
                        If String.IsNullOrEmpty(CCode) Then CCode = "UNK"
                        Dim SCode As String = csv(EnumData.Stat_Base_Code)
                        Dim LCode As String = csv(EnumData.Mon_Loc_Code)
                        Dim strQualifier As String = csv(EnumData.Qual_Code)
                        ' A "=" qualifier is written as no qualifier. When the DMR value is empty,
                        ' the NODI code is used instead: value "" with NODI "X" gives RESULT ""
                        ' and RCODE "X".
                        If strQualifier = "=" Then strQualifier = ""
                        If csv(EnumData.DMR_Value) = "" Then strQualifier = csv(EnumData.NODI_Code)

                        ' The limit value goes to LEW_PCT, which OutputReportIcis divides results
                        ' by to find violations. Every row is marked VALIDATED True.
                        SW.WriteLine(String.Format("{0}\t{1}\t{2}\t{3}\t{4}\t{5}\t{6}\t{7}\t{8}\tTrue",
                                                   StationID, csv(EnumData.End_Date), NEWCODE, csv(EnumData.DMR_Value), strQualifier, csv(EnumData.Limit_Value), CCode, SCode, LCode).Replace("\t", vbTab))

                    End If
                    RaiseEvent Progress(_Project.DB, CInt(csv.CurrentRecordIndex), intNumRecords, "Processing ICIS Data record " & (csv.CurrentRecordIndex + 1))
                Loop
            Next

            SW.Close()

            ' Old rows are deleted only after the whole file is written and just before the
            ' import. An exception while reading the CSVs therefore leaves Master untouched.
            If _Rebuild Then
                'recreate master
                Dim nra As Integer = _Project.DB.ExecuteNonQuery("DELETE FROM Master")
                ' A return of -2 from ExecuteNonQuery counts as failure, but this check runs only
                ' in debug builds.
                Debug.Assert(nra <> -2, "Unable to delete records!")
            Else
                ' Without Rebuild, rows dated on or after the cut-off below are replaced by this
                ' import, and earlier rows are kept.
                RaiseEvent Progress(_Project.DB, 50, 100, "Deleting data records since 2008...")

                'delete all imported records 2008+ for this plugin 
                Dim nra As Integer = _Project.DB.ExecuteNonQuery("DELETE FROM Master WHERE Date_Time>={0}", _Project.DB.DateTime(New Date(2008, 1, 1)))
                Debug.Assert(nra <> -2, "Unable to delete records!")
            End If
            ' When the project reports the import as cancelled, a False result is not treated as
            ' an error and the method still returns True.
            If Not _Project.ImportTable("Master", strOutFile, Not _Rebuild, True) Then
                If Not _Project.DB.Cancelled Then
                    Throw New IOException(String.Format("Unable to import {0} to {1} table", strOutFile, "Master"))
                End If
            End If

            Return True

        Catch ex As Exception
            Throw

        Finally
            If SW IsNot Nothing Then
                SW.Close()
                SW.Dispose()
            End If
            If csv IsNot Nothing Then csv.Dispose()
            ' Raised from Finally, so listeners see completion even after an exception.
            RaiseEvent Progress(_Project.DB, 100, 100, "Import is complete.")

        End Try

    End Function

#End Region

#Region "Run"

    ''' <summary>
    ''' Steps run in this order because ImportValidate needs the water body types from
    ''' ImportStations, and ImportData needs the code map from ImportPCodes. Each step returns True
    ''' or throws, so AndAlso never skips a later step in practice. An exception stops the chain and
    ''' leaves the earlier tables imported.
    ''' </summary>
    Public Function ImportICIS() As Boolean
        Return ImportStations() AndAlso
            ImportPCodes() AndAlso
            ImportCCodes() AndAlso
            ImportRCodes() AndAlso
            ImportValidate() AndAlso
            ImportData()
    End Function


    ''' <summary>
    ''' The code map is rebuilt from PCodes first, since dictPCodes starts empty on a new instance.
    ''' The stations, code and validation tables are left unchanged.
    ''' </summary>
    Public Function ImportOnlyData() As Boolean
        Return ImportPCodes() AndAlso
            ImportData()
    End Function

#End Region

#Region "Reports"

    ''' <summary>
    ''' Builds the annual report for every station ID starting with Station_ID in the given year,
    ''' reading from ActiveTableName. Matching rows are copied to a temporary table. One report row
    ''' is made per distinct combination of parameter, location, sample type and statistical base
    ''' that has matching PCodes, CCodes and Validation entries. Each row is then filled per month
    ''' with result, limit and violation flag, saved as the _RptAnnual table, and the temporary
    ''' table is dropped in all cases.
    ''' </summary>
    Public Function OutputReportIcis(ByVal ActiveTableName As String, ByVal Station_ID As String, ByVal Year As Integer) As Boolean
        Dim TmpTable As String = clsProject.TempPrefix & "_IcisReport"
        Dim strSQL As String
        Dim RST As DbDataReader
        Dim rptTable As DataTable
        Dim tableActive As clsDataTable
        Dim DR As List(Of clsDataRecord)

        Try

            '
            'CREATE AN OUTPUT TABLE FOR STORING THE TEMP AND REAL-TIME RESULTS
            rptTable = New DataTable
            rptTable.Columns.Add(New DataColumn("PCode", GetType(String)))
            rptTable.Columns.Add(New DataColumn("Anal_Name", GetType(String)))
            rptTable.Columns.Add(New DataColumn("Units", GetType(String)))
            rptTable.Columns.Add(New DataColumn("Test_Method", GetType(String)))
            rptTable.Columns.Add(New DataColumn("LCode", GetType(String)))
            rptTable.Columns.Add(New DataColumn("LCode_Name", GetType(String)))
            rptTable.Columns.Add(New DataColumn("CCode", GetType(String)))
            rptTable.Columns.Add(New DataColumn("CCode_Name", GetType(String)))
            rptTable.Columns.Add(New DataColumn("SCode", GetType(String)))
            rptTable.Columns.Add(New DataColumn("SCode_Name", GetType(String)))
            ' After the ten group columns come twelve month results, Total and Avg, then twelve
            ' _Lmt and twelve _Viol columns, 48 columns in all.
            Dim MonthNames() As String = {"Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec"}
            For i As Integer = 0 To 11
                rptTable.Columns.Add(New DataColumn(MonthNames(i), GetType(String)))
            Next
            rptTable.Columns.Add(New DataColumn("Total", GetType(String)))
            rptTable.Columns.Add(New DataColumn("Avg", GetType(String)))
            For i As Integer = 0 To 11
                rptTable.Columns.Add(New DataColumn(MonthNames(i) & "_Lmt", GetType(String)))
            Next
            For i As Integer = 0 To 11
                rptTable.Columns.Add(New DataColumn(MonthNames(i) & "_Viol", GetType(String)))
            Next
            '
            'GET THE ICIS DATA FOR THE SELECTED CRITERIA
            Dim strYearFilter As String = ""
            ' Year extraction differs by database: YEAR() for the listed SQL Server, Access and
            ' Oracle providers, a strftime text comparison for SQLite, and EXTRACT for the rest.
            Select Case _Project.DB.DatabaseType
                Case DBProviders.clsDB.enumDBType.MSSQL_Server,
                    DBProviders.clsDB.enumDBType.MSSQL_ServerCE,
                    DBProviders.clsDB.enumDBType.MSAccess_2007_accdb,
                    DBProviders.clsDB.enumDBType.MSAccess_2000_mdb,
                    DBProviders.clsDB.enumDBType.ORACLE_ODP,
                    DBProviders.clsDB.enumDBType.ORACLE_Xe,
                    DBProviders.clsDB.enumDBType.ORACLE_Inst
                    strYearFilter = String.Format("YEAR(Date_Time)={0}", Year)
                Case DBProviders.clsDB.enumDBType.SQLite
                    strYearFilter = String.Format("STRFTIME('%Y',Date_Time)='{0}'", Year)
                Case Else
                    strYearFilter = String.Format("EXTRACT(YEAR from Date_Time)={0}", Year)
            End Select
            ' Station_ID is matched as a prefix, with single quotes doubled: "AB123" matches
            ' "AB123+001-0" and "AB123-0". ActiveTableName is inserted as given.
            strSQL = String.Format("SELECT * FROM {0} WHERE Station_ID LIKE '{1}%' AND {2} ORDER BY PCode, Date_Time", ActiveTableName, Replace(Station_ID, "'", "''"), strYearFilter)
            ' Dropped first so that a table left from an earlier run does not block the copy.
            _Project.DB.DropTable(TmpTable)
            Dim strWh As String = ""
            ' The copy uses SELECT INTO where supported, CREATE TABLE AS for SQLite and other OLE
            ' DB sources, and otherwise creates a Data-type table and inserts into it.
            Select Case _Project.DB.DatabaseType
                Case DBProviders.clsDB.enumDBType.MSSQL_Server,
                    DBProviders.clsDB.enumDBType.MSSQL_ServerCE,
                    DBProviders.clsDB.enumDBType.MSAccess_2007_accdb,
                    DBProviders.clsDB.enumDBType.MSAccess_2000_mdb
                    strWh = strSQL.Replace("*", "* INTO " & TmpTable)
                Case DBProviders.clsDB.enumDBType.SQLite,
                    DBProviders.clsDB.enumDBType.OLEDB_Other
                    strWh = String.Format("CREATE TABLE {0} AS {1}", TmpTable, strSQL)
                Case Else
                    _Project.CreateTable(clsProject.enumTableTypes.Data, TmpTable, _Project.DB.DatabaseType = DBProviders.clsDB.enumDBType.MSSQL_Server)
                    strWh = String.Format("INSERT INTO {0} {1}", TmpTable, strSQL)
            End Select
            '
            'STORE ICIS DATA TO A TMP TABLE
            _Project.DB.ExecuteNonQuery(strWh)
            '
            'CREATE A DISTINCT TABLE VIEW BASED ON THE TEMP TMP TABLE
            strSQL = String.Format("SELECT DISTINCT " & _
                                   "Dta.PCode, PCodes.Anal_Name, PCodes.Units, PCodes.Test_Method, " & _
                                   "Dta.LCode, Val_LCode.Description as LCode_Name, " & _
                                   "Dta.CCode, CCodes.Description, " & _
                                   "Dta.SCode,Val_SCode.Description as SCode_Name " & _
                                   "FROM {0} Dta, PCodes, CCodes, Validation Val_LCode, Validation Val_SCode " & _
                                   "WHERE Dta.PCode=PCodes.PCode AND Dta.CCode=CCodes.CCode AND " & _
                                   "Dta.LCode=Val_LCode.Valid_Value AND Val_LCode.Field_Name='LCode' AND " & _
                                   "Dta.SCode=Val_SCode.Valid_Value AND Val_SCode.Field_Name='SCode' " & _
                                   "ORDER BY Dta.PCode, Dta.LCode, Dta.CCode, Dta.SCode", _
                                   TmpTable)
            '
            'STORE THE DATA TO A PSEUDO-RST
            RST = _Project.DB.ExecuteReader(strSQL)
            ' Each distinct row is added by position. Columns past the query's ten stay DBNull
            ' until filled below, and the month count relies on that.
            Do While (RST IsNot Nothing) AndAlso RST.Read()
                Dim objRow(RST.FieldCount - 1) As Object
                RST.GetValues(objRow)
                rptTable.Rows.Add(objRow)
            Loop
            RST.Close()
            '
            'STORE THE TEMP TABLE DATA TO THE REAL-TIME REPORT TABLE
            tableActive = New clsDataTable(_Project, TmpTable)
            ' All temp-table records are loaded once and scanned for every report row and month,
            ' so the work grows as report rows times 12 times records.
            DR = tableActive.SelectRecords("", "")
            '
            'FOR EACH GROUP (PCODE, CCODE, SCODE, LCODE) DO THE FOLLOWING 
            '   (THIS IS FAR MUCH SLOWER HOWEVER SINCE ALL CRITERIA IS NOT THE SAME NOR IS THE ORDER)
            For Each row As DataRow In rptTable.Rows
                ' Total and count restart for each report row.
                Dim _Total As Double = 0
                Dim _Num As Integer = 0
                '
                'GET EACH ROW OF A GROUP BASED ON THE GROUP'S CRITERIA
                For i As Integer = 0 To 11
                    ' Reset for each month, so a month with no matching record adds nothing.
                    Dim MonthResult As Double = 0
                    For Each R As clsDataRecord In DR
                        ' Only records of the same group and calendar month fill the cell. When
                        ' several match, each overwrites the cell, the result and the flag, so the
                        ' last record in table order wins.
                        If row.Item("PCode") = R.PCode AndAlso
                                row.Item("CCode") = R.CCode AndAlso
                                row.Item("LCode") = R.LCode AndAlso
                                row.Item("SCode") = R.SCode AndAlso
                                CDate(R.DateTime).Month = i + 1 Then
                            row.Item(MonthNames(i)) = R.RCode
                            ' The cell holds the RCode followed by the result rounded to two
                            ' places. For example, RCode "<" and result 0.456 give "<0.46". Total
                            ' and Avg add that rounded result itself, since a leading RCode such as
                            ' "<" would make the cell text read as 0. A cell with no result adds 0.
                            MonthResult = 0
                            If R.Result <> Single.MinValue Then
                                MonthResult = Math.Round(Val(R.Result), 2)
                                row.Item(MonthNames(i)) = row.Item(MonthNames(i)) & MonthResult
                            End If
                            ' When this record has no limit, the limit cell keeps the previous
                            ' record's value.
                            If R.LEWPct <> Single.MinValue Then row.Item(MonthNames(i) & "_Lmt") = R.LEWPct
                            '
                            'CHECK FOR A VIOLATION
                            Dim TestMeth As Integer = CInt(TestNull(row.Item("Test_Method"), 0))
                            Dim ViolFlag As String = ""
                            ' A flag is set only when both the result and the limit are present
                            ' and the limit is positive, which also keeps the division from using
                            ' zero.
                            If R.Result <> Single.MinValue AndAlso R.LEWPct <> Single.MinValue AndAlso R.LEWPct > 0 Then
                                Dim Ratio As Double = R.Result / R.LEWPct
                                ' A statistical base whose description contains MINIMUM is a lower
                                ' bound, so a ratio under 1 is flagged V. Any other base is an
                                ' upper bound, so a ratio over 1 is flagged V.
                                If CStr(TestNull(row.Item("SCode_Name"), "")).ToUpper.Contains("MINIMUM") Then
                                    'CHECK FOR MINIMUM VIOLATION
                                    If Ratio < 1 Then ViolFlag = "V"
                                Else
                                    'CHECK FOR MAXIMUM VIOLATION
                                    If Ratio > 1 Then ViolFlag = "V"
                                    ' For parameters other than 00300 and 00400, Test_Method 1 or
                                    ' 2 can raise the flag to T, overriding V. With method 1, a
                                    ' result of 14 over a limit of 10 gives ratio 1.4 and T. With
                                    ' method 2, 11 over 10 gives 1.1, which stays V. Other methods
                                    ' never give T.
                                    If Not (R.PCode = "00300" Or R.PCode = "00400") Then
                                        'CHECK FOR TOXIC VIOLATION
                                        'TOXICITY = V > LIMIT AND SCODE(MAXIMUM) = TEST_METHOD
                                        Select Case TestMeth
                                            Case 1 : If Ratio >= 1.4 Then ViolFlag = "T"
                                            Case 2 : If Ratio >= 1.2 Then ViolFlag = "T"
                                        End Select
                                    End If
                                End If
                            End If
                            ' Written on every match, so a matching record without a limit or
                            ' result leaves the flag empty.
                            row.Item(MonthNames(i) & "_Viol") = ViolFlag
                        End If
                    Next
                    ' A month counts once if any record filled its cell. A record with no result
                    ' adds 0 to the total but still raises the count.
                    If Not IsDBNull(row.Item(MonthNames(i))) Then
                        _Total += MonthResult
                        _Num += 1
                    End If
                Next
                row.Item("Total") = Math.Round(_Total, 2)
                ' Avg divides by the counted months, or by 1 when there are none. For example,
                ' January 2.5 and March 0.46 give Total 2.96 and Avg 1.48.
                row.Item("Avg") = Math.Round(_Total / IIf(_Num = 0, 1, _Num), 2)
            Next
            '
            'CREATE THE REQUIRED OUTPUT TABLE IF IT DOES NOT EXIST
            If Not _Project.DB.SaveTable(clsProject.TempPrefix & "_RptAnnual", rptTable) Then Return False
            '
            'NO ERRORS OCCURRED
            rptTable.Clear()
            ' Reached only when SaveTable succeeds, since a False result returns before this.
            rptTable.Dispose()
            rptTable = Nothing
            Return True

        Catch ex As Exception
            Throw

        Finally
            '
            'DROP THE ROWS FROM THE TEMPORARY TABLE
            _Project.DB.DropTable(TmpTable)
            '
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Returns DefaultValue for DBNull, Nothing or an empty string, and Value otherwise. A zero or
    ''' whitespace text is passed through unchanged.
    ''' </summary>
    Public Function TestNull(ByVal Value As Object, ByVal DefaultValue As Object) As Object
        If IsDBNull(Value) OrElse IsNothing(Value) OrElse (TypeOf Value Is String AndAlso Value = "") Then Return DefaultValue Else Return Value
    End Function

    ''' <summary>
    ''' Forwards each progress event from the project, such as those raised during ImportTable, as
    ''' this class's event. It passes _Project.DB in place of the DB argument it received.
    ''' </summary>
    Private Sub _Project_Progress(ByRef DB As clsDB, ByVal Value As Integer, ByVal MaxValue As Integer, ByVal ProgressText As String) Handles _Project.Progress
        RaiseEvent Progress(_Project.DB, Value, MaxValue, ProgressText)
    End Sub

End Class
