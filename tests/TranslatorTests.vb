Imports System.IO
Imports ErrorsAndEvents
Imports dgATOS_BlueLight

''' <summary>
''' Each test acts as the host does: it sets the plug-in's fields, calls Translate and reads the
''' samples and the store (a CSV file: LoadType,sequence,date time,MeasName,MeasDir,nom,actl,ldl,udl,xnom,ynom,znom).
''' </summary>
Public Class TranslatorTests

    ''' <summary>
    ''' Runs the translator end to end as the host would, one xUnit test at a time. The Translate
    ''' helper writes a CSV file into a temporary folder, sets the plug-in's public fields and calls
    ''' Translate. Stored then reads back the CSV store that Translate fills, so each test checks
    ''' both the returned samples and what landed in the store. xUnit builds a new instance for each
    ''' test, so every test gets its own folder and an empty store.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateTempSubdirectory("translator").FullName
    Private ReadOnly store As String = Path.Combine(folder, "store.csv")

    Private Const SingleHeader As String = "Element,Datum,Property,Nominal,Actual,Tol -,Tol +,Dev,Check,Out"
    Private Const MultiHeader As String = "Element,Datum,Property,Nominal,Tol -,Tol +,Dev,Check,Out,S1,S2"
    Private ReadOnly partRows As String() = {SingleHeader, "P1,A,X,10,10.1,-0.5,0.5,0.1,,", "P2,A,Z,5,5.1,-0.2,0.2,0.1,,", "P1,A,Y,20,19.9,-0.5,0.5,-0.1,,"}
    Private ReadOnly multiRows As String() = {MultiHeader, "P1,A,X,10,9.5,10.5,,,,10.1,", "P1,A,Y,20,19.5,20.5,,,,19.9,20.2"}

    ''' <summary>
    ''' Writes the file (none when lines is Nothing) and translates it as the host does.
    ''' </summary>
    Private Function Translate(name As String, lines As String(), Optional isNominal As Integer = 0, Optional rule As Integer = 1,
                               Optional master As Dcs_DataPullSessionInfo.MEASTYPE() = Nothing) As Dcs_DataPullSession_ChildInfo()
        Dim file = Path.Combine(folder, name)
        If lines IsNot Nothing Then IO.File.WriteAllLines(file, lines)
        ' Session id and log file are left at their defaults; only the fields the translator is
        ' expected to read are set.
        Dim plugin As New dgTranslator_Plugin With {.FileName = file, ._strOrigFileName = file, .ConnString = store, ._ValidationRule_ID = rule}
        plugin._HeaderRec.IsNominal = isNominal
        ' Without a master list the plug-in keeps its default one-element array of Nothing.
        If master IsNot Nothing Then plugin._ValidMeasArray = master
        Dim samples() As Dcs_DataPullSession_ChildInfo = Nothing
        plugin.Translate(samples)
        Return samples
    End Function

    ''' <summary>
    ''' The stored lines, without the date time column.
    ''' </summary>
    Private Function Stored(Optional file As String = Nothing) As String()
        file = If(file, store)
        If Not IO.File.Exists(file) Then Return {}
        ' Drops column index 2, the date time, which differs from run to run, so stored lines can
        ' be compared as fixed strings.
        Return IO.File.ReadAllLines(file).Select(Function(l) String.Join(",", l.Split(","c).Where(Function(f, i) i <> 2))).ToArray
    End Function

    <Fact>
    Public Sub SingleSampleFileIsStoredWithLimitsAndAxisNominals()
        Dim samples = Translate("part.csv", partRows)

        Dim sample = Assert.Single(samples)
        Assert.Equal("part Actual 1 3 3", String.Join(" ", sample.S_SequenceNumber, sample.LoadType, sample.Status, sample.FeaturesRead, sample.FeaturesLoaded))
        ' Limits come from nominal plus the tolerances, so P1 X becomes 10-0.5=9.5 and
        ' 10+0.5=10.5. The axis nominals gather every row of the same element: both P1 lines carry
        ' xnom 10 and ynom 20, while P2 has only Z=5.
        Assert.Equal({"Actual,part,P1,X,10,10.1,9.5,10.5,10,20,0",
                      "Actual,part,P2,Z,5,5.1,4.8,5.2,0,0,5",
                      "Actual,part,P1,Y,20,19.9,19.5,20.5,10,20,0"}, Stored())
    End Sub

    <Fact>
    Public Sub SameFileLoadedTwiceIsReportedAsDuplicate()
        Translate("part.csv", partRows)
        ' Passing Nothing skips writing the file, so the same part.csv is translated again with
        ' the same sequence number.
        Dim sample = Translate("part.csv", Nothing)(0)

        Assert.Equal(0, sample.Status)
        Assert.Equal(" SampleID: [part] -Data not inserted to database. Possible duplicate file.", sample.ReportSentMessage)
        ' The store still holds only the first load's three lines.
        Assert.Equal(3, Stored().Length)
    End Sub

    <Fact>
    Public Sub MultiSampleFileStoresEachSampleWithBlankOrTextAsNull()
        Dim samples = Translate("multi.csv", multiRows)

        Assert.Equal({"S1", "S2"}, samples.Select(Function(s) s.S_SequenceNumber))
        Assert.All(samples, Sub(s) Assert.Equal(1, s.Status))
        ' S2 has an empty cell for P1 X, and the test expects 99999999 to be stored for its
        ' actual.
        Assert.Equal({"Actual,S1,P1,X,10,10.1,9.5,10.5,10,20,0", "Actual,S1,P1,Y,20,19.9,19.5,20.5,10,20,0",
                      "Actual,S2,P1,X,10,99999999,9.5,10.5,10,20,0", "Actual,S2,P1,Y,20,20.2,19.5,20.5,10,20,0"}, Stored())

        ' With no Out column the samples start after the last named column.
        Dim noOut = Translate("noout.csv", {"Element,Datum,Property,Nominal,Tol -,Tol +,Dev,Check,T1", "P1,A,X,10,9.5,10.5,,,n/a"})
        Assert.Equal("T1", Assert.Single(noOut).S_SequenceNumber)
        ' The text "n/a" is also expected as 99999999, and ynom is 0 because T1 has only an X row.
        Assert.Equal("Actual,T1,P1,X,10,99999999,9.5,10.5,10,0,0", Stored().Last)
    End Sub

    <Fact>
    Public Sub NominalLoadStoresFirstSampleAndWritesNomFile()
        Dim sample = Assert.Single(Translate("multi.csv", multiRows, isNominal:=1))

        Assert.Equal("S1 Nominal 1", String.Join(" ", sample.S_SequenceNumber, sample.LoadType, sample.Status))
        Assert.Equal({"Nominal,S1,P1,X,10,10.1,9.5,10.5,10,20,0", "Nominal,S1,P1,Y,20,19.9,19.5,20.5,10,20,0"}, Stored())
        ' The .NOM file next to the source is expected to hold exactly the lines written to the
        ' store.
        Assert.Equal(Stored(), Stored(Path.Combine(folder, "multi.csv.NOM")))
    End Sub

    <Fact>
    Public Sub ActualLoadIsValidatedAgainstMasterList()
        ' Each master entry has ldl = nom - 0.2 and udl = nom, so the master's spec window is
        ' narrower than the file's.
        Dim master = {("P1", "X", 10.0), ("P1", "Y", 20.0), ("P2", "Z", 5.0)}.Select(
            Function(m) New Dcs_DataPullSessionInfo.MEASTYPE With {.MeasName = m.Item1, .MeasDir = m.Item2, .nom = m.Item3, .ldl = m.Item3 - 0.2, .udl = m.Item3}).ToArray

        Dim names = Translate("names.csv", {SingleHeader, "Q1,A,X,10,10,0,0,0,,", "P2,A,Z,5,5,0,0,0,,"}, master:=master)(0)
        Dim far = Translate("far.csv", {SingleHeader, "P1,A,X,10,100,0,0,0,,", "P1,A,Y,20,20,0,0,0,,", "P2,A,Z,5,5,0,0,0,,"}, master:=master)(0)
        ' Q1 is not in the master list, so the load fails on its name before any proximity check.
        Assert.Equal("-2 SampleID: [names] - Failed MeasName Validation.", names.Status & names.ReportSentMessage)
        ' Here the names match but the actual of 100 is far from the nominal of 10.
        Assert.Equal("-3 SampleID: [far] - Failed Proximity Validation.", far.Status & far.ReportSentMessage)
        ' Failed validations store nothing.
        Assert.Empty(Stored())

        Dim good = Translate("part.csv", partRows, master:=master)(0)
        ' Only P1 Y at 19.9 falls inside its master window of 19.8 to 20. P1 X at 10.1 and P2 Z at
        ' 5.1 lie above their udl, so the in-spec share is 1 of 3, or 33.333333 percent.
        Assert.Equal({1, 100, 100, 33.333333}, {good.Status, good.PercentFeatureMatch, good.PercentProximityMatch, good.PercentInSpecMatch}.Select(Function(v) Math.Round(CDbl(v), 6)))
        Assert.Equal(3, Stored().Length)
    End Sub

    <Fact>
    Public Sub ActualLoadUnderRuleTwoWritesActlFile()
        Translate("part.csv", partRows, rule:=2)

        Assert.Equal(Stored(), Stored(Path.Combine(folder, "part.csv.ACTL")))
    End Sub

    <Theory>
    <InlineData(Nothing, "Could not find file")>
    <InlineData("Foo,Bar|1,2", "Index was outside the bounds of the array.")>
    <InlineData("Elem,Datum,Property,Nominal,Actual,Tol -,Tol +,Dev,Check,Out|P1,A,X,1,1,0,0,0,,", "HEADERS DO NOT MATCH SPECIFICATION FOR TRANSLATOR.")>
    <InlineData(SingleHeader, "No measures read from file")>
    Public Sub UnreadableFileReportsOneSampleWithMinusNine(content As String, message As String)
        ' Rows are joined with '|' in the attributes and split back here; Nothing writes no file
        ' at all.
        Dim sample = Assert.Single(Translate("bad.csv", content?.Split("|"c)))

        Assert.Equal(-9, sample.Status)
        Assert.StartsWith("File could not be read:" & Path.Combine(folder, "bad.csv") & "| error: ", sample.ReportSentMessage)
        Assert.Contains(message, sample.ReportSentMessage)
    End Sub

    <Fact>
    Public Sub FailureInSampleLoopMarksThatSample()
        ' The second row has no S2 cell, so S1 is expected to load both rows while S2 fails with
        ' -9.
        Dim samples = Translate("short.csv", {MultiHeader, "P1,A,X,10,9.5,10.5,,,,10.1,10.2", "P1,A,Y,20,19.5,20.5,,,,19.9"})

        Assert.Equal({1, -9}, samples.Select(Function(s) s.Status))
        Assert.Equal(2, Stored().Length)
    End Sub

    <Fact>
    Public Sub ParseCommaDelimitedWithQuotesAnswersWhetherEveryRowParsed()
        Dim good = Path.Combine(folder, "good.csv"), bad = Path.Combine(folder, "quote.csv")
        ' The first row's quoted field holds a comma; the second file leaves its quote unclosed.
        File.WriteAllLines(good, {"a,""b,c"",d", "e,f"})
        File.WriteAllLines(bad, {"a,""b", "c,d"})

        Assert.True(New dgTranslator_Plugin().ParseCommaDelimitedWithQuotes(good))
        Assert.False(New dgTranslator_Plugin().ParseCommaDelimitedWithQuotes(bad))
    End Sub

End Class
