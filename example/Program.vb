' Example host: does the data-pull host's part and no more. It loads the plug-in, sets what the
' host sets, calls Translate on one file and prints each sample.
' dotnet run --project example -- FILE [--nominal] [--rule N] [--store STORE]

Imports System.IO
Imports ErrorsAndEvents
Imports dgATOS_BlueLight

Module Program

    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: FILE [--nominal] [--rule N] [--store STORE]")
            Return 2
        End If

        Dim plugin As New dgTranslator_Plugin
        plugin.FileName = Path.GetFullPath(args(0))
        plugin._strOrigFileName = plugin.FileName
        plugin._HeaderRec.IsNominal = If(args.Contains("--nominal"), 1, 0)
        plugin._ValidationRule_ID = CInt(OptionValue(args, "--rule", "1"))
        plugin.ConnString = Path.GetFullPath(OptionValue(args, "--store", "store.csv"))
        plugin._Sessionid = 1

        ' The master list: the Nominal lines already in the store.
        Dim masterList As New List(Of Dcs_DataPullSessionInfo.MEASTYPE)
        If File.Exists(plugin.ConnString) Then
            For Each storedLine In File.ReadLines(plugin.ConnString)
                Dim fields = storedLine.Split(","c)
                If fields(0) <> "Nominal" Then Continue For
                masterList.Add(New Dcs_DataPullSessionInfo.MEASTYPE With {
                    .MeasName = fields(3), .MeasDir = fields(4), .nom = CDbl(fields(5)), .ldl = CDbl(fields(7)), .udl = CDbl(fields(8))})
            Next
        End If
        If masterList.Count > 0 Then plugin._ValidMeasArray = masterList.ToArray

        Dim samples() As Dcs_DataPullSession_ChildInfo = Nothing
        Console.WriteLine("Translate: " & plugin.Translate(samples))
        For Each sample In samples
            Console.WriteLine(String.Join(" | ", sample.S_SequenceNumber, sample.LoadType, sample.Status,
                                          sample.FeaturesRead, sample.FeaturesLoaded, sample.PercentFeatureMatch,
                                          sample.PercentProximityMatch, sample.PercentInSpecMatch, sample.ReportSentMessage))
        Next
        Return 0
    End Function

    Private Function OptionValue(args As String(), name As String, defaultValue As String) As String
        Dim i = Array.IndexOf(args, name)
        Return If(i >= 0 AndAlso i + 1 < args.Length, args(i + 1), defaultValue)
    End Function

End Module
