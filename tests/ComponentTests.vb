' Runs the four jobs of Component against the MariaDB sample data that db/setup.sh loads.
Public Class ComponentTests

    <Fact>
    Public Sub QueryFindsEveryCityMatchingTheWildcardInOneCountry()
        ' A trailing * matches by prefix, so "New*" in US should give exactly three sample cities.
        Dim objResult As LookupClass.GeoDataSource = New Component().Query("New*", "US")

        Assert.Equal("", objResult.ErrMsg)
        Assert.Equal(3, objResult.Length)
        Dim strNames As New List(Of String)
        For i As Integer = 0 To objResult.Length - 1
            strNames.Add(objResult.FULL_NAME(i))
            Assert.Equal("US", objResult.CC_ISO(i))
        Next
        ' The names are sorted before comparing because the order from Query is not checked;
        ' ordinal order puts "New York" before "Newark", since a space sorts before 'a'.
        Assert.Equal({"New Orleans", "New York", "Newark"}, strNames.OrderBy(Function(s) s, StringComparer.Ordinal))
        Dim i_NewYork As Integer = strNames.IndexOf("New York")
        ' With a precision of 5, both values are rounded to five decimal places before they are
        ' compared.
        Assert.Equal(40.71427, objResult.LATITUDE(i_NewYork), 5)
        Assert.Equal(-74.00597, objResult.LONGITUDE(i_NewYork), 5)
        ' For this sample row, unfilled text fields come back as "" and the numeric UFI as 0.
        Assert.Equal("", objResult.SUB_REGION(i_NewYork))
        Assert.Equal(0, objResult.UFI(i_NewYork))
    End Sub

    <Fact>
    Public Sub QueryDataSetKeepsToTheGivenCountry()
        Dim objResult As LookupClass.GeoDataSourceDataSet = New Component().QueryDataSet("London", "GB")

        Assert.Equal("", objResult.ErrMsg)
        Dim drRow As DataRow = Assert.Single(objResult.DS_GeoDataSource.Tables(0).Rows.Cast(Of DataRow))
        Assert.Equal("GB", CStr(drRow("CC_ISO")))
    End Sub

    <Fact>
    Public Sub DistanceByCityInEachUnit()
        Dim objComponent As New Component

        Dim objKm As LookupClass.Distance = objComponent.DistanceByCity("London", "GB", "Paris", "FR")
        Assert.Equal("", objKm.ErrMsg)
        Assert.Equal(343.5, objKm.Distance, 0.1)
        ' The nautical figure is the kilometre distance converted to miles and then scaled by
        ' 0.8684: 343.5 / 1.609344 ≈ 213.44, and 213.44 × 0.8684 ≈ 185.35, within an absolute
        ' tolerance of 0.1.
        Assert.Equal(343.5 * 0.8684 / 1.609344, objComponent.DistanceByCity("London", "GB", "Paris", "FR", "N"c).Distance, 0.1)
        Assert.Equal(343.5 / 1.609344, objComponent.DistanceByCity("London", "GB", "Paris", "FR", "M"c).Distance, 0.1)
    End Sub

    <Fact>
    Public Sub DistanceByLatLongOfOneDegreeAtTheEquator()
        Dim objResult As LookupClass.Distance = New Component().DistanceByLatLong("0", "0", "0", "1")

        Assert.Equal("", objResult.ErrMsg)
        ' One degree along the equator is 2π × 6371 / 360 ≈ 111.19 km, which matches an Earth
        ' radius near 6371 km.
        Assert.Equal(111.19, objResult.Distance, 0.01)
        Assert.Equal(0, New Component().DistanceByLatLong("2.5", "10", "2.5", "10").Distance)
    End Sub

    <Fact>
    Public Sub ErrorsComeBackInErrMsg()
        Dim objComponent As New Component

        ' Bad input is reported through ErrMsg rather than thrown. "10," fails the decimal format
        ' check, while a blank " " is reported as empty rather than as a format error.
        Assert.Equal("City cannot not be empty.", objComponent.Query("", "US").ErrMsg)
        Assert.Equal("City from not found.", objComponent.DistanceByCity("Atlantis", "GB", "Paris", "FR").ErrMsg)
        Assert.Equal("Please use decimal in Latitude From. (Example: 10.01)", objComponent.DistanceByLatLong("10,", "0", "0", "1").ErrMsg)
        Assert.Equal("Latitude from cannot be empty.", objComponent.DistanceByLatLong(" ", "0", "0", "1").ErrMsg)
    End Sub

End Class
