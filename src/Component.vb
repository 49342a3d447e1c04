' Looks up rows in a licensed city database and works out great-circle distances between cities or
' coordinate pairs. Each public method first calls CheckWebConfig, which checks the configured
' connection type and connection string and stores the edition's table name in the field
' strTableName. QueryData builds parameterised SQL against that table, and ExecuteDataTable runs
' it through ODBC (Access, MySQL) or SqlClient (SQL Server) according to the same connection type.
' Query and QueryDataSet do wildcard city searches, while DistanceByCity fetches one exact-match
' row per city and DistanceByLatLong checks raw coordinates; both distance methods feed
' distance(). The four public methods catch every exception and report it in the result's ErrMsg
' instead of throwing.
Imports System.Configuration
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Partial Public Class Component

#Region "Variables"
    ''' <summary>
    ''' Connection strings are read once from appSettings in the constructor; a missing key leaves
    ''' the field as an empty string, which CheckWebConfig reports as a configuration error.
    ''' </summary>
    Dim strGeoDataSourceConnAccess As String = ""
    Dim strGeoDataSourceConnMsSql As String = ""
    Dim strGeoDataSourceConnMySql As String = ""
    ''' <summary>
    ''' Holds "access", "mssql" or "mysql" in lower case. QueryData, ExecuteDataTable and
    ''' CheckWebConfig all compare against these lower-case literals, so the choice of SQL dialect
    ''' and provider depends on this field alone.
    ''' </summary>
    Dim strGeoDataSourceConnType As String = ""
    ''' <summary>
    ''' Holds a path to a license file, either absolute or relative to the application base
    ''' directory. CheckLicenseKey may overwrite it with the resolved full path.
    ''' </summary>
    Dim strGeoDataSourceLicenseKey As String = ""

    ''' <summary>
    ''' Set by CheckWebConfig to the Basic, Premium or Gold table name on every public call, then
    ''' read by QueryData and the Gold-only check in DistanceByCity. It is never reset to empty, so
    ''' an Access connection string that matches no edition keeps whatever value was there before.
    ''' </summary>
    Dim strTableName As String = ""
#End Region

#Region "Properties"
    ''' <summary>
    ''' Each setting is copied only when its key exists. The connection type is lower-cased here so
    ''' that later comparisons such as "mssql" match a configured value of "MsSql".
    ''' </summary>
    Public Sub New()
        If ConfigurationSettings.AppSettings("strGeoDataSourceConnAccess") IsNot Nothing Then strGeoDataSourceConnAccess = ConfigurationSettings.AppSettings("strGeoDataSourceConnAccess")
        If ConfigurationSettings.AppSettings("strGeoDataSourceConnMsSql") IsNot Nothing Then strGeoDataSourceConnMsSql = ConfigurationSettings.AppSettings("strGeoDataSourceConnMsSql")
        If ConfigurationSettings.AppSettings("strGeoDataSourceConnMySql") IsNot Nothing Then strGeoDataSourceConnMySql = ConfigurationSettings.AppSettings("strGeoDataSourceConnMySql")
        ' The type is lower-cased here so that later comparisons against lower-case names match a
        ' configured value in any case.
        If ConfigurationSettings.AppSettings("strGeoDataSourceConnType") IsNot Nothing Then strGeoDataSourceConnType = ConfigurationSettings.AppSettings("strGeoDataSourceConnType").ToLower
        If ConfigurationSettings.AppSettings("strGeoDataSourceLicenseKey") IsNot Nothing Then strGeoDataSourceLicenseKey = ConfigurationSettings.AppSettings("strGeoDataSourceLicenseKey")
    End Sub
#End Region

#Region "GeoDataSource"

    ''' <summary>
    ''' Returns the matching rows shaped by WriteResult. Any "*" in the city name becomes a LIKE
    ''' wildcard, so "New*" matches every city whose FULL_NAME_ND starts with "New". Problems,
    ''' including database exceptions, come back in ErrMsg.
    ''' </summary>
    Public Function Query(ByVal strCityName As String, ByVal strCountry As String) As LookupClass.GeoDataSource
        Dim objResult As New LookupClass.GeoDataSource
        Dim DS_GeoDataSource As DataSet

        Try
            ' Runs before anything else because it also sets strTableName. Without it QueryData
            ' would see an empty table name and return a DataSet with no tables.
            objResult.ErrMsg = CheckWebConfig()
            If objResult.ErrMsg <> "" Then Return objResult

            ' With no valid license file, about one call in ten, when GetRandomNumber returns 1
            ' out of 1 to 10, sleeps for five seconds before going on. The check happens before
            ' the city and country are validated, so even calls that are about to be rejected can
            ' be delayed.
            If CheckLicenseKey() = False Then If GetRandomNumber(1, 10) = 1 Then System.Threading.Thread.Sleep(5000)

            If Trim(strCityName) = "" Then
                objResult.ErrMsg = "City cannot not be empty."
                Return objResult
            End If
            If Trim(strCountry) = "" Then
                objResult.ErrMsg = "Country cannot not be empty."
                Return objResult
            End If

            ' The emptiness checks above test the trimmed strings, so a city or country of "  " is
            ' rejected there rather than reaching QueryData as an empty string that drops its filter.
            DS_GeoDataSource = QueryData(strCityName.Trim, strCountry.Trim, True)
            objResult = WriteResult(DS_GeoDataSource)

            Return objResult
        Catch ex As Exception
            objResult.ErrMsg = ex.Message
            Return objResult
        Finally
            ' VB captures the value of Return before Finally runs, so clearing the local here does
            ' not change the object the caller receives.
            objResult = Nothing
            If Not (DS_GeoDataSource Is Nothing) Then
                DS_GeoDataSource.Dispose()
            End If
            DS_GeoDataSource = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Follows the same validation and license steps as Query but hands the raw DataSet from
    ''' QueryData to the caller inside the result object instead of mapping it through WriteResult.
    ''' </summary>
    Public Function QueryDataSet(ByVal strCityName As String, ByVal strCountry As String) As LookupClass.GeoDataSourceDataSet
        Dim objResult As New LookupClass.GeoDataSourceDataSet
        Dim DS_GeoDataSource As DataSet

        Try
            objResult.ErrMsg = CheckWebConfig()
            If objResult.ErrMsg <> "" Then Return objResult

            If CheckLicenseKey() = False Then If GetRandomNumber(1, 10) = 1 Then System.Threading.Thread.Sleep(5000)

            If Trim(strCityName) = "" Then
                objResult.ErrMsg = "City cannot not be empty."
                Return objResult
            End If
            If Trim(strCountry) = "" Then
                objResult.ErrMsg = "Country cannot not be empty."
                Return objResult
            End If

            DS_GeoDataSource = QueryData(strCityName.Trim, strCountry.Trim, True)
            ' The caller receives this same DataSet reference; the Dispose call below runs after
            ' it has been placed in the result.
            objResult.DS_GeoDataSource = DS_GeoDataSource

            Return objResult
        Catch ex As Exception
            objResult.ErrMsg = ex.Message
            Return objResult
        Finally
            objResult = Nothing
            If Not (DS_GeoDataSource Is Nothing) Then
                DS_GeoDataSource.Dispose()
            End If
            DS_GeoDataSource = Nothing
        End Try
    End Function

#End Region

#Region "City Distance"
    ''' <summary>
    ''' Calculates the distance between the first exact-match row for each city and country. Unit
    ''' "K" gives kilometres, "N" gives nautical miles and any other character gives statute miles,
    ''' as handled in distance(). Only the Gold table is accepted.
    ''' </summary>
    Public Function DistanceByCity(ByVal strCityNameFrom As String, ByVal strCountryFrom As String, ByVal strCityNameTo As String, ByVal strCountryTo As String, Optional ByVal strUnit As Char = "K"c) As LookupClass.Distance
        Dim objResult As New LookupClass.Distance
        Dim DS_From As DataSet
        Dim DS_To As DataSet

        Try
            objResult.ErrMsg = CheckWebConfig()
            If objResult.ErrMsg <> "" Then Return objResult

            ' strTableName was just set by CheckWebConfig, so this check uses the edition found on
            ' the current connection rather than an older value.
            If strTableName <> "GEODATASOURCE_CITIES_GOLD" Then
                objResult.ErrMsg = "City Distance calculation function is only available for GeoDataSource Gold Edition."
                Return objResult
            End If

            ' These checks use the trimmed values, and QueryData below receives them trimmed too.
            If strCityNameFrom.Trim = "" Then
                objResult.ErrMsg = "City Name from cannot be empty."
                Return objResult
            End If
            If strCountryFrom.Trim = "" Then
                objResult.ErrMsg = "Country from cannot be empty."
                Return objResult
            End If
            If strCityNameTo.Trim = "" Then
                objResult.ErrMsg = "City Name to cannot be empty."
                Return objResult
            End If
            If strCountryTo.Trim = "" Then
                objResult.ErrMsg = "Country to cannot be empty."
                Return objResult
            End If

            ' WildCard False builds an equality test on FULL_NAME_ND, and a limit of 1 adds TOP 1
            ' or LIMIT 1, so each side yields at most one row. Which duplicate-named city is
            ' chosen depends on the order the database returns rows in.
            DS_From = QueryData(strCityNameFrom.Trim, strCountryFrom.Trim, False, 1)
            DS_To = QueryData(strCityNameTo.Trim, strCountryTo.Trim, False, 1)

            ' Both lookups have already run at this point, so a missing "from" city is reported
            ' even when the "to" city is also missing.
            If DS_From.Tables(0).Rows.Count = 0 Then
                objResult.ErrMsg = "City from not found."
                Return objResult
            End If

            If DS_To.Tables(0).Rows.Count = 0 Then
                objResult.ErrMsg = "City to not found."
                Return objResult
            End If

            ' The LATITUDE and LONGITUDE cells come back as Object and are converted implicitly to
            ' the Double parameters of distance.
            objResult.Distance = _
            distance(DS_From.Tables(0).Rows(0)("LATITUDE"), DS_From.Tables(0).Rows(0)("LONGITUDE"), _
            DS_To.Tables(0).Rows(0)("LATITUDE"), DS_To.Tables(0).Rows(0)("LONGITUDE"), strUnit)

            Return objResult
        Catch ex As Exception
            objResult.ErrMsg = ex.Message
            Return objResult
        Finally
            If Not (DS_From Is Nothing) Then
                DS_From.Dispose()
            End If
            DS_From = Nothing
            If Not (DS_To Is Nothing) Then
                DS_To.Dispose()
            End If
            DS_To = Nothing
            objResult = Nothing
        End Try
    End Function
#End Region

#Region "Latlong Distance"
    ''' <summary>
    ''' Coordinates arrive as Object but are handled as strings: Trim and the regex are applied to
    ''' them before they are converted to Double for distance(). The method never touches the
    ''' database beyond CheckWebConfig and does not check the license.
    ''' </summary>
    Public Function DistanceByLatLong(ByVal dblLatitudeFrom As Object, ByVal dblLongitudeFrom As Object, _
    ByVal dblLatitudeTo As Object, ByVal dblLongitudeTo As Object, _
    Optional ByVal strUnit As Char = "K"c) As LookupClass.Distance
        Dim objResult As New LookupClass.Distance
        Dim check_number As Match

        Try
            objResult.ErrMsg = CheckWebConfig()
            If objResult.ErrMsg <> "" Then Return objResult

            ' Each check calls Trim on the value late-bound, so the checks expect string
            ' arguments.
            If dblLatitudeFrom.Trim = "" Then
                objResult.ErrMsg = "Latitude from cannot be empty."
                Return objResult
            End If
            If dblLongitudeFrom.Trim = "" Then
                objResult.ErrMsg = "Longitude from cannot be empty."
                Return objResult
            End If
            If dblLatitudeTo.Trim = "" Then
                objResult.ErrMsg = "Latitude to cannot be empty."
                Return objResult
            End If
            If dblLongitudeTo.Trim = "" Then
                objResult.ErrMsg = "Longitude to cannot be empty."
                Return objResult
            End If

            ' The pattern accepts an optional sign, digits and an optional fractional part. For
            ' example "-33.87" and "+151" pass, while ".5", "1e3", "10," and "10.01 " fail. There
            ' is no range check, so a latitude of 200 is accepted.
            check_number = Regex.Match(dblLatitudeFrom, "^[-+]?\d+(\.\d+)?$")
            If Not (check_number.Success) Then
                objResult.ErrMsg = "Please use decimal in Latitude From. (Example: 10.01)"
                Return objResult
            End If

            check_number = Regex.Match(dblLongitudeFrom, "^[-+]?\d+(\.\d+)?$")
            If Not (check_number.Success) Then
                objResult.ErrMsg = "Please use decimal in Longitude From. (Example: 10.01)"
                Return objResult
            End If

            check_number = Regex.Match(dblLatitudeTo, "^[-+]?\d+(\.\d+)?$")
            If Not (check_number.Success) Then
                objResult.ErrMsg = "Please use decimal in Latitude To. (Example: 10.01)"
                Return objResult
            End If

            check_number = Regex.Match(dblLongitudeTo, "^[-+]?\d+(\.\d+)?$")
            If Not (check_number.Success) Then
                objResult.ErrMsg = "Please use decimal in Lognitude To. (Example: 10.01)"
                Return objResult
            End If

            ' The validated strings are converted implicitly to Double at this call.
            objResult.Distance = distance(dblLatitudeFrom, dblLongitudeFrom, dblLatitudeTo, dblLongitudeTo, strUnit)

            Return objResult
        Catch ex As Exception
            objResult.ErrMsg = ex.Message
            Return objResult
        Finally
            objResult = Nothing
        End Try
    End Function
#End Region

#Region "Distance Cal Function"
    ''' <summary>
    ''' Uses the spherical law of cosines. The angle between the points is found in degrees,
    ''' converted to nautical miles (60 per degree) and then to statute miles (times 1.1515). For
    ''' example, two points on the equator 1 degree of longitude apart give 1 degree, then 69.09
    ''' miles, which is about 111.19 km with "K" or about 60.0 nautical miles with "N".
    ''' </summary>
    Private Function distance(ByVal lat1 As Double, ByVal lon1 As Double, ByVal lat2 As Double, ByVal lon2 As Double, ByVal unit As Char) As Double
        Dim theta As Double
        Dim dist As Double

        ' Only the difference in longitude enters the formula, so the sign convention of the
        ' inputs must be consistent but the absolute reference does not matter.
        theta = lon1 - lon2
        dist = Math.Sin(deg2rad(lat1)) * Math.Sin(deg2rad(lat2)) + Math.Cos(deg2rad(lat1)) * Math.Cos(deg2rad(lat2)) * Math.Cos(deg2rad(theta))
        ' Acos returns the central angle in radians, in the range 0 to pi, so the result runs from
        ' 0 up to half the Earth's circumference. Rounding can push the cosine just past 1 or -1,
        ' where Acos gives NaN, so it is held to that range first.
        dist = Math.Acos(Math.Max(-1, Math.Min(1, dist)))
        dist = rad2deg(dist)
        ' Multiplying by 60 turns degrees of arc into nautical miles, and 1.1515 turns those into
        ' statute miles. Miles are therefore the default unit.
        dist = dist * 60 * 1.1515
        ' The comparison is case-sensitive: "k" or "n" fall through and return miles.
        If unit = "K" Then
            dist = dist * 1.609344
        ElseIf (unit = "N") Then
            dist = dist * 0.8684
        End If

        Return dist
    End Function

    Private Function deg2rad(ByVal deg As Double) As Double
        Return (deg * Math.PI / 180.0)
    End Function

    Private Function rad2deg(ByVal rad As Double) As Double
        Return (rad / Math.PI * 180.0)
    End Function
#End Region

#Region "Query Data"
    Private Function QueryData(ByVal strCityName As String, ByVal strCountry As String, Optional ByVal WildCard As Boolean = True, Optional ByVal intLimit As Integer = 0) As DataSet
        Dim DS_GeoDataSource As New DataSet
        Dim DT_Result As DataTable
        Dim oParams As New List(Of KeyValuePair(Of String, String))
        Dim strCityParam As String = "?"
        Dim strCountryParam As String = "?"

        Dim strSQL As String
        Try
            ' The "*" is replaced even on the exact-match path, where the "%" it produces is then
            ' compared literally by "=".
            If strCityName <> "" Then strCityName = strCityName.Replace("*", "%")

            If strTableName <> "" Then

                ' SqlClient needs named parameters, while ODBC for Access and MySQL keeps the
                ' positional "?" markers.
                If strGeoDataSourceConnType = "mssql" Then
                    strCityParam = "@CityName"
                    strCountryParam = "@Country"
                End If

                ' Access and SQL Server limit rows with TOP placed after SELECT, while MySQL needs
                ' LIMIT at the end (added below). This is why the limit is handled in two places.
                If (strGeoDataSourceConnType = "access" Or strGeoDataSourceConnType = "mssql") And intLimit <> 0 Then
                    strSQL = " SELECT TOP " & intLimit & " * FROM " & strTableName
                Else
                    strSQL = " SELECT * FROM " & strTableName
                End If

                ' The always-true condition lets each optional filter be added with a leading AND,
                ' whatever combination is present.
                strSQL += " WHERE 1 = 1 "
                If strCityName <> "" Then
                    If WildCard = True Then
                        strSQL += " AND FULL_NAME_ND LIKE " & strCityParam
                    Else
                        strSQL += " AND FULL_NAME_ND = " & strCityParam
                    End If
                    ' Parameters are added in the same order their markers appear in the SQL, city
                    ' before country. ODBC binds "?" markers by position, so this order must be
                    ' kept.
                    oParams.Add(New KeyValuePair(Of String, String)(strCityParam, strCityName))
                End If
                If strCountry <> "" Then
                    strSQL += " AND CC_ISO = " & strCountryParam
                    oParams.Add(New KeyValuePair(Of String, String)(strCountryParam, strCountry))
                End If

                ' Appended after the WHERE clause because MySQL expects LIMIT as the final clause.
                If strGeoDataSourceConnType = "mysql" And intLimit <> 0 Then
                    strSQL += " LIMIT " & intLimit
                End If

                ' The connection string is chosen by connection type, matching the provider that
                ' ExecuteDataTable picks from the same field.
                If strGeoDataSourceConnType = "access" Then
                    DT_Result = ExecuteDataTable(strSQL, strGeoDataSourceConnAccess, oParams)
                ElseIf strGeoDataSourceConnType = "mssql" Then
                    DT_Result = ExecuteDataTable(strSQL, strGeoDataSourceConnMsSql, oParams)
                ElseIf strGeoDataSourceConnType = "mysql" Then
                    DT_Result = ExecuteDataTable(strSQL, strGeoDataSourceConnMySql, oParams)
                End If
                ' The table returned by ExecuteDataTable becomes the only table in the DataSet,
                ' which is why callers read Tables(0).
                DS_GeoDataSource.Tables.Add(DT_Result)

            End If

            Return DS_GeoDataSource
        Catch ex As Exception
            Throw
        Finally
            strSQL = Nothing
            If Not (DS_GeoDataSource Is Nothing) Then
                DS_GeoDataSource.Dispose()
            End If
            DS_GeoDataSource = Nothing
            If Not (DT_Result Is Nothing) Then
                DT_Result.Dispose()
            End If
            DT_Result = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies each row of the first table into the result's parallel arrays. REGION is set first
    ''' because its setter sizes every array; database nulls become 0 or "" through DBNull.
    ''' </summary>
    Private Function WriteResult(ByVal DS_GeoDataSource As DataSet) As LookupClass.GeoDataSource
        Dim objResult As New LookupClass.GeoDataSource
        Dim oRow As DataRow
        Dim i As Integer

        For i = 0 To DS_GeoDataSource.Tables(0).Rows.Count - 1
            oRow = DS_GeoDataSource.Tables(0).Rows(i)
            objResult(i) = DBNull(oRow("REGION"), True)
            objResult.SUB_REGION(i) = DBNull(oRow("SUB_REGION"))
            objResult.UFI(i) = DBNull(oRow("UFI"), True)
            objResult.UNI(i) = DBNull(oRow("UNI"), True)
            objResult.DSG(i) = DBNull(oRow("DSG"))
            objResult.CC_FIPS(i) = DBNull(oRow("CC_FIPS"))
            objResult.CC_ISO(i) = DBNull(oRow("CC_ISO"))
            objResult.FULL_NAME(i) = DBNull(oRow("FULL_NAME"))
            objResult.FULL_NAME_ND(i) = DBNull(oRow("FULL_NAME_ND"))
            objResult.SORT_NAME(i) = DBNull(oRow("SORT_NAME"))
            objResult.ADM1_CODE(i) = DBNull(oRow("ADM1_CODE"))
            objResult.ADM1_FULL_NAME(i) = DBNull(oRow("ADM1_FULL_NAME"))
            objResult.ADM1_FULL_NAME_ND(i) = DBNull(oRow("ADM1_FULL_NAME_ND"))
            objResult.ADM2_CODE(i) = DBNull(oRow("ADM2_CODE"))
            objResult.ADM2_FULL_NAME(i) = DBNull(oRow("ADM2_FULL_NAME"))
            objResult.ADM2_FULL_NAME_ND(i) = DBNull(oRow("ADM2_FULL_NAME_ND"))
            objResult.LATITUDE(i) = DBNull(oRow("LATITUDE"), True)
            objResult.LONGITUDE(i) = DBNull(oRow("LONGITUDE"), True)
            objResult.DMS_LATITUDE(i) = DBNull(oRow("DMS_LATITUDE"), True)
            objResult.DMS_LONGITUDE(i) = DBNull(oRow("DMS_LONGITUDE"), True)
            objResult.UTM(i) = DBNull(oRow("UTM"))
            objResult.JOG(i) = DBNull(oRow("JOG"))
        Next

        Return objResult
    End Function
#End Region

#Region "Product Evaluation"
    ''' <summary>
    ''' Returns True only when the license file holds two or three lines and the last one equals
    ''' GenerateKey of the earlier lines joined together. A missing setting, a missing file, an
    ''' empty file, a wrong line count or any exception gives False.
    ''' </summary>
    Private Function CheckLicenseKey() As Boolean
        Dim strFullLicenseKey As String
        Dim arrLicenseKey As String()
        Dim strFileLine As String
        Dim oFileLicenseKey As StreamReader

        Try
            If strGeoDataSourceLicenseKey = "" Then
                Return False
            End If

            ' The path is tried as given first, then relative to the application base directory.
            ' On a match, the field is overwritten with the full path so later calls find the file
            ' directly.
            If File.Exists(strGeoDataSourceLicenseKey) = False Then
                If File.Exists(AppDomain.CurrentDomain.BaseDirectory & strGeoDataSourceLicenseKey) = False Then
                    Return False
                Else
                    strGeoDataSourceLicenseKey = AppDomain.CurrentDomain.BaseDirectory & strGeoDataSourceLicenseKey
                End If
            End If

            ' Every line, including blank ones, is counted. A trailing empty line therefore raises
            ' the count and can change a two-line file into a three-line one.
            oFileLicenseKey = New StreamReader(strGeoDataSourceLicenseKey)
            Do
                strFileLine = oFileLicenseKey.ReadLine()
                If strFileLine IsNot Nothing Then
                    ' Semicolons inside a line are turned into spaces, so the only ";" in the
                    ' joined string are the line separators added next.
                    strFileLine = strFileLine.Replace(";", " ")
                    strFullLicenseKey += strFileLine & ";"
                End If
            Loop Until strFileLine Is Nothing
            oFileLicenseKey.Close()

            If strFullLicenseKey = "" Then
                Return False
            End If

            ' Dropping the final separator makes Split give exactly one entry per line. For
            ' example "NAME;ABCD-EF01-2345-6789;" becomes two entries.
            arrLicenseKey = strFullLicenseKey.Substring(0, strFullLicenseKey.Length - 1).Split(";"c)

            ' A count of two means a single identity line followed by its key; a count of three
            ' means two identity lines whose concatenation is hashed.
            If arrLicenseKey.Length <> 2 And arrLicenseKey.Length <> 3 Then
                Return False
            End If

            ' The comparison is case- and format-sensitive: the key line must match GenerateKey's
            ' upper-case, dash-grouped form exactly.
            If arrLicenseKey.Length = 2 Then
                If arrLicenseKey(1) = GenerateKey(arrLicenseKey(0)) Then
                    Return True
                Else
                    Return False
                End If
            ElseIf arrLicenseKey.Length = 3 Then
                If arrLicenseKey(2) = GenerateKey(arrLicenseKey(0) & arrLicenseKey(1)) Then
                    Return True
                Else
                    Return False
                End If
            End If

        Catch ex As Exception
            Return False
        Finally
            oFileLicenseKey = Nothing
            strFileLine = Nothing
            arrLicenseKey = Nothing
            strFullLicenseKey = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Hashes the input plus a fixed salt string with SHA-1 and keeps the first 16 hex digits, in
    ''' four groups of four. For example, a hash that starts ABCDEF0123456789 gives
    ''' "ABCD-EF01-2345-6789".
    ''' </summary>
    Private Function GenerateKey(ByVal cleanString As String)
        Dim clearBytes As Byte()
        Dim hashedBytes As Byte()
        Dim strKey As String
        Dim strHashKey As String = "YOUR_LICENSE_HASH_SALT"

        ' UnicodeEncoding produces UTF-16 little-endian bytes, so the same text hashed with
        ' another encoding would give a different key.
        clearBytes = New UnicodeEncoding().GetBytes(cleanString & strHashKey)
        hashedBytes = CType(CryptoConfig.CreateFromName("SHA1").ComputeHash(clearBytes), Byte())
        strKey = BitConverter.ToString(hashedBytes).Replace("-", "")

        ' BitConverter.ToString writes upper-case hex, which is why license keys must be written
        ' in upper case.
        Return strKey.Substring(0, 4) & "-" & strKey.Substring(4, 4) & "-" & strKey.Substring(8, 4) & "-" & strKey.Substring(12, 4)
    End Function

    ''' <summary>
    ''' Returns an integer from Low to High inclusive. It is seeded from the current clock ticks
    ''' each time it is called.
    ''' </summary>
    Private Function GetRandomNumber(Optional ByVal Low As Integer = 1, Optional ByVal High As Integer = 10) As Integer
        Dim intTicks As Integer

        Dim oRandom As Random = New Random(System.DateTime.Now.Ticks Mod Int32.MaxValue)
        ' Random.Next excludes its upper bound, so High + 1 is passed to make High reachable; the
        ' defaults give 1 to 10.
        intTicks = oRandom.Next(Low, High + 1)

        Return intTicks
    End Function
#End Region

#Region "Database Related"
    ''' <summary>
    ''' Returns an empty string when the configuration is usable, or otherwise a message that the
    ''' public methods put in ErrMsg. As a side effect it sets strTableName. For SQL Server and
    ''' MySQL this means a probe query on every public call, trying Gold, then Premium, then Basic.
    ''' An unrecognised connection type matches no case and returns "".
    ''' </summary>
    Private Function CheckWebConfig() As String
        Dim strSQL As String = ""
        Try
            If strGeoDataSourceConnType = "" Then
                Return "ConnType is missing in your config file."
            End If

            ' Access is identified by a marker in the connection string. MySQL and SQL Server are
            ' identified by probing for tables.
            Select Case strGeoDataSourceConnType.ToLower
                Case "access"
                    If strGeoDataSourceConnAccess = "" Then
                        Return "strGeoDataSourceConnAccess is missing at your config file."
                    End If
                    If strGeoDataSourceConnAccess <> "" Then
                        ' IndexOf must be greater than 1, so the marker must start at the third
                        ' character or later. The checks run Basic, Premium, Gold in turn and
                        ' later matches overwrite earlier ones, so Gold wins when more than one
                        ' marker appears.
                        If strGeoDataSourceConnAccess.IndexOf("GEODATASOURCE-CITIES-BASIC") > 1 Then
                            strTableName = "GEODATASOURCE_CITIES_BASIC"
                        End If
                        If strGeoDataSourceConnAccess.IndexOf("GEODATASOURCE-CITIES-PREMIUM") > 1 Then
                            strTableName = "GEODATASOURCE_CITIES_PREMIUM"
                        End If
                        If strGeoDataSourceConnAccess.IndexOf("GEODATASOURCE-CITIES-GOLD") > 1 Then
                            strTableName = "GEODATASOURCE_CITIES_GOLD"
                        End If
                        If strTableName = "" Then
                            Return "GEODATASOURCE_CITIES_BASIC, GEODATASOURCE_CITIES_PREMIUM or GEODATASOURCE_CITIES_GOLD not found."
                        End If
                    End If
                Case "mysql"
                    If strGeoDataSourceConnMySql = "" Then
                        Return "strGeoDataSourceConnMySql is missing in your config file."
                    End If
                    If strGeoDataSourceConnMySql <> "" Then
                        ' Each probe is a single-row query. A success fixes the table name, and a
                        ' "table doesn't exist" failure moves on to the next edition down.
                        Try
                            strSQL = "SELECT REGION FROM GEODATASOURCE_CITIES_GOLD LIMIT 1"
                            ExecuteDataTable(strSQL, strGeoDataSourceConnMySql)
                            strTableName = "GEODATASOURCE_CITIES_GOLD"
                        Catch ex As Exception
                            ' Only an error whose message contains the "doesn't exist" text for
                            ' that table leads to the next probe. Any other failure, such as a bad
                            ' login, is returned as the error message as it stands.
                            If ex.Message.IndexOf("'geodatasource.geodatasource_cities_gold' doesn't exist") = -1 Then
                                Return ex.Message
                            Else
                                Try
                                    strSQL = "SELECT REGION FROM GEODATASOURCE_CITIES_PREMIUM LIMIT 1"
                                    ExecuteDataTable(strSQL, strGeoDataSourceConnMySql)
                                    strTableName = "GEODATASOURCE_CITIES_PREMIUM"
                                Catch ex_a As Exception
                                    If ex_a.Message.IndexOf("'geodatasource.geodatasource_cities_premium' doesn't exist") = -1 Then
                                        Return ex_a.Message
                                    Else
                                        Try
                                            strSQL = "SELECT REGION FROM GEODATASOURCE_CITIES_BASIC LIMIT 1"
                                            ExecuteDataTable(strSQL, strGeoDataSourceConnMySql)
                                            strTableName = "GEODATASOURCE_CITIES_BASIC"
                                        Catch ex_b As Exception
                                            If ex_b.Message.IndexOf("'geodatasource.geodatasource_cities_basic' doesn't exist") = -1 Then
                                                Return ex_b.Message
                                            Else
                                                Return "GEODATASOURCE_CITIES_BASIC, GEODATASOURCE_CITIES_PREMIUM or GEODATASOURCE_CITIES_GOLD not found."
                                            End If
                                        End Try
                                    End If
                                End Try
                            End If
                        End Try
                    End If
                Case "mssql"
                    If strGeoDataSourceConnMsSql = "" Then
                        Return "strGeoDataSourceConnMsSql is missing in your config file."
                    End If
                    If strGeoDataSourceConnMsSql <> "" Then
                        ' The editions are probed in the order Gold, Premium, Basic, so the
                        ' richest table present on the server is chosen.
                        Try
                            strSQL = "SELECT TOP 1 REGION FROM GEODATASOURCE_CITIES_GOLD"
                            ExecuteDataTable(strSQL, strGeoDataSourceConnMsSql)
                            strTableName = "GEODATASOURCE_CITIES_GOLD"
                        Catch ex As Exception
                            ' SQL Server errors are matched by their exact message text. A
                            ' different wording, for example in another server language, is
                            ' returned as a configuration error instead of falling through to the
                            ' next edition.
                            If ex.Message <> "Invalid object name 'GEODATASOURCE_CITIES_GOLD'." Then
                                Return ex.Message
                            Else
                                Try
                                    strSQL = "SELECT TOP 1 REGION FROM GEODATASOURCE_CITIES_PREMIUM"
                                    ExecuteDataTable(strSQL, strGeoDataSourceConnMsSql)
                                    strTableName = "GEODATASOURCE_CITIES_PREMIUM"
                                Catch ex_a As Exception
                                    If ex_a.Message <> "Invalid object name 'GEODATASOURCE_CITIES_PREMIUM'." Then
                                        Return ex_a.Message
                                    Else
                                        Try
                                            strSQL = "SELECT TOP 1 REGION FROM GEODATASOURCE_CITIES_BASIC"
                                            ExecuteDataTable(strSQL, strGeoDataSourceConnMsSql)
                                            strTableName = "GEODATASOURCE_CITIES_BASIC"
                                        Catch ex_b As Exception
                                            If ex_b.Message <> "Invalid object name 'GEODATASOURCE_CITIES_BASIC'." Then
                                                Return ex_b.Message
                                            Else
                                                Return "GEODATASOURCE_CITIES_BASIC, GEODATASOURCE_CITIES_PREMIUM or GEODATASOURCE_CITIES_GOLD not found."
                                            End If
                                        End Try
                                    End If
                                End Try
                            End If
                        End Try
                    End If
            End Select

            Return ""
        Catch ex As Exception
            Throw
        Finally
            strSQL = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs a SELECT and returns its rows as a DataTable. The provider is chosen by the connection
    ''' type, not by the connection string. A type other than the three known ones returns Nothing.
    ''' </summary>
    Private Function ExecuteDataTable(ByVal strSQL As String, ByVal strConn As String, Optional ByVal oParams As List(Of KeyValuePair(Of String, String)) = Nothing) As DataTable
        Dim DT_Result As New DataTable

        ' Access and MySQL both go through ODBC, so their parameters are positional "?" markers.
        ' The keys in oParams serve only as parameter names.
        If (strGeoDataSourceConnType = "access" Or strGeoDataSourceConnType = "mysql") Then
            Dim oConn As OdbcConnection      ' Database connection
            Dim sqlDap As OdbcDataAdapter
            Try
                oConn = New OdbcConnection(strConn)   ' Creating OdbcConnection object
                sqlDap = New OdbcDataAdapter(strSQL, oConn)
                ' AddWithValue binds each value as a string, so the database compares FULL_NAME_ND
                ' and CC_ISO against text values.
                If oParams IsNot Nothing Then
                    For Each oParam As KeyValuePair(Of String, String) In oParams
                        sqlDap.SelectCommand.Parameters.AddWithValue(oParam.Key, oParam.Value)
                    Next
                End If
                ' The connection is never opened here. DataAdapter.Fill opens a closed connection
                ' itself and closes it again when it finishes.
                oConn.Close()
                sqlDap.Fill(DT_Result)

                DT_Result.Locale = System.Globalization.CultureInfo.CurrentCulture

                Return DT_Result
            Catch ex As Exception
                Throw
            Finally
                If Not (DT_Result Is Nothing) Then
                    DT_Result.Dispose()
                End If

                If Not (oConn Is Nothing) Then
                    oConn.Dispose()
                End If

                If Not (sqlDap Is Nothing) Then
                    sqlDap.Dispose()
                End If
            End Try
        ElseIf strGeoDataSourceConnType = "mssql" Then
            Dim oConn As SqlConnection      ' Database connection
            Dim sqlDap As SqlDataAdapter
            Try
                oConn = New SqlConnection(strConn)   ' Creating SqlConnection object
                sqlDap = New SqlDataAdapter(strSQL, oConn)
                If oParams IsNot Nothing Then
                    For Each oParam As KeyValuePair(Of String, String) In oParams
                        sqlDap.SelectCommand.Parameters.AddWithValue(oParam.Key, oParam.Value)
                    Next
                End If
                oConn.Close()
                sqlDap.Fill(DT_Result)

                DT_Result.Locale = System.Globalization.CultureInfo.CurrentCulture

                Return DT_Result
            Catch ex As Exception
                Throw
            Finally
                If Not (DT_Result Is Nothing) Then
                    DT_Result.Dispose()
                End If

                If Not (oConn Is Nothing) Then
                    oConn.Dispose()
                End If

                If Not (sqlDap Is Nothing) Then
                    sqlDap.Dispose()
                End If
            End Try
        End If
    End Function

    ''' <summary>
    ''' Runs a statement on a connection it opens itself and returns the number of rows affected,
    ''' using the same choice of ODBC or SqlClient as ExecuteDataTable.
    ''' </summary>
    Private Function ExecuteNonQuery(ByVal strSQL As String, ByVal strConn As String) As Integer
        Dim intResult As Integer
        If strGeoDataSourceConnType.ToLower = "access" Or strGeoDataSourceConnType.ToLower = "mysql" Then
            Dim oComm As OdbcCommand
            Dim oConn As OdbcConnection

            Try
                oConn = New OdbcConnection(strConn)
                oConn.Open()

                oComm = New OdbcCommand(strSQL, oConn)
                intResult = oComm.ExecuteNonQuery
                oConn.Close()
                Return intResult
            Catch ex As Exception
                Throw
            Finally

                oComm.Dispose()
                oConn.Dispose()
                intResult = 0
            End Try
        ElseIf strGeoDataSourceConnType.ToLower = "mssql" Then
            Dim oComm As SqlCommand
            Dim oConn As SqlConnection

            Try
                oConn = New SqlConnection(strConn)
                oConn.Open()

                oComm = New SqlCommand(strSQL, oConn)
                intResult = oComm.ExecuteNonQuery
                oConn.Close()
                Return intResult
            Catch ex As Exception
                Throw
            Finally

                oComm.Dispose()
                oConn.Dispose()
                intResult = 0
            End Try
        End If
    End Function

    ''' <summary>
    ''' Replaces a database null with 0 when IsNumeric is True, or with an empty string otherwise.
    ''' Any other value is returned unchanged.
    ''' </summary>
    Private Function DBNull(ByVal oParam As Object, Optional ByVal IsNumeric As Boolean = False) As Object
        If IsNumeric Then
            Return IIf(IsDBNull(oParam), 0, oParam)
        Else
            Return IIf(IsDBNull(oParam), "", oParam)
        End If
    End Function
#End Region
End Class
