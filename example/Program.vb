' Calls Component with the job and its input from the command line and prints what comes back:
'   query CITY CC | dataset CITY CC | city FROM_CITY FROM_CC TO_CITY TO_CC [UNIT] | latlong LAT1 LON1 LAT2 LON2 [UNIT]
Module Program

    Function Main(ByVal args As String()) As Integer
        Dim objComponent As New Component
        ' With no arguments the selector becomes "", which falls through to Case Else, so an empty
        ' command line prints usage and returns 2.
        Select Case If(args.Length > 0, args(0), "")
            Case "query"
                Dim objResult As LookupClass.GeoDataSource = objComponent.Query(args(1), args(2))
                ' The colon puts both statements under the single-line If, so Return 1 runs only
                ' when ErrMsg is non-empty; otherwise the result is read.
                If objResult.ErrMsg <> "" Then Console.WriteLine(objResult.ErrMsg) : Return 1
                ' The result holds parallel arrays indexed 0 to Length - 1, so entry i of each
                ' field belongs to the same place and is printed as one tab-separated line.
                For i As Integer = 0 To objResult.Length - 1
                    Console.WriteLine(String.Join(vbTab, objResult.FULL_NAME(i), objResult.CC_ISO(i), objResult.ADM1_FULL_NAME(i), objResult.LATITUDE(i), objResult.LONGITUDE(i)))
                Next
            Case "dataset"
                Dim objResult As LookupClass.GeoDataSourceDataSet = objComponent.QueryDataSet(args(1), args(2))
                If objResult.ErrMsg <> "" Then Console.WriteLine(objResult.ErrMsg) : Return 1
                ' Matches come back as rows of the first table in the DataSet, and the row count
                ' is printed before the rows.
                Dim dtRows As DataTable = objResult.DS_GeoDataSource.Tables(0)
                Console.WriteLine(dtRows.Rows.Count)
                For Each drRow As DataRow In dtRows.Rows
                    Console.WriteLine(String.Join(vbTab, drRow("FULL_NAME"), drRow("CC_ISO"), drRow("ADM1_FULL_NAME"), drRow("LATITUDE"), drRow("LONGITUDE")))
                Next
            Case "city"
                ' A missing sixth argument defaults the unit to "K"; the tests show that K gives
                ' kilometres, M miles and N nautical miles.
                Return WriteDistance(objComponent.DistanceByCity(args(1), args(2), args(3), args(4), If(args.Length > 5, args(5), "K")))
            Case "latlong"
                Return WriteDistance(objComponent.DistanceByLatLong(args(1), args(2), args(3), args(4), If(args.Length > 5, args(5), "K")))
            Case Else
                Console.WriteLine("Usage: query CITY CC | dataset CITY CC | city FROM_CITY FROM_CC TO_CITY TO_CC [UNIT] | latlong LAT1 LON1 LAT2 LON2 [UNIT]")
                Return 2
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' The city and latlong jobs share this step: it prints the error and returns 1, or it prints
    ''' the distance and returns 0.
    ''' </summary>
    Private Function WriteDistance(ByVal objResult As LookupClass.Distance) As Integer
        If objResult.ErrMsg <> "" Then Console.WriteLine(objResult.ErrMsg) : Return 1
        Console.WriteLine(objResult.Distance)
        Return 0
    End Function

End Module
