' Stand-in for the data-pull host's SDK: the dgBASE_TRANS base class of a translator plug-in.
' Its database is one CSV file, named by ConnString, one line per stored measure:
' LoadType,sequence number,date time,MeasName,MeasDir,nom,actl,ldl,udl,xnom,ynom,znom

Imports System.IO
Imports ErrorsAndEvents

Namespace dgBASE_TRANS

    ''' <summary>
    ''' The load header that the host sets before Translate.
    ''' </summary>
    Public Class HEADERTYPE
        ''' <summary>1 for a nominal load, 0 for an actual load.</summary>
        Public IsNominal As Integer
        Public defSINGLEOUTFILE As Boolean
    End Class

    Public MustInherit Class dgBASE_TRANS_Plugin

        Public FileName As String
        Public _strOrigFileName As String
        Public _Sessionid As Integer
        Public ConnString As String
        Public LogFile As String
        Public _ValidationRule_ID As Integer
        Public _HeaderRec As New HEADERTYPE
        ''' <summary>The master list; one Nothing element when there is none.</summary>
        Public _ValidMeasArray As Dcs_DataPullSessionInfo.MEASTYPE() = {Nothing}

        Public ReadOnly Property OriginalFileName As String
            Get
                Return _strOrigFileName
            End Get
        End Property

        Public ReadOnly Property defHeader As HEADERTYPE
            Get
                Return _HeaderRec
            End Get
        End Property

        Public MustOverride Function Translate(ByRef SampleArray() As Dcs_DataPullSession_ChildInfo) As Integer

        ''' <summary>
        ''' Stores the measures of the last sample in SampleArray in the store ConnString and
        ''' returns how many were stored; 0 when that sequence number with that date time is
        ''' already there.
        ''' </summary>
        Public Function ExportData(SampleArray() As Dcs_DataPullSession_ChildInfo, SortedMeas() As Dcs_DataPullSessionInfo.MEASTYPE,
                                   sequenceNumber As String, dateTime As String, defHeader As HEADERTYPE,
                                   LogFile As String, OriginalFileName As String, ConnString As String, SingleOutputFile As Boolean) As Integer
            If File.Exists(ConnString) Then
                For Each storedLine In File.ReadLines(ConnString)
                    Dim fields = storedLine.Split(","c)
                    If fields.Length > 2 AndAlso fields(1) = sequenceNumber AndAlso fields(2) = dateTime Then Return 0
                Next
            End If
            File.AppendAllLines(ConnString, MeasLines(SampleArray, SortedMeas, sequenceNumber, dateTime))
            Return SortedMeas.Length
        End Function

        ''' <summary>
        ''' Writes the measures of the last sample in SampleArray to the CSV file outputFile.
        ''' </summary>
        Public Sub ExportData_DB2CSV(SampleArray() As Dcs_DataPullSession_ChildInfo, SortedMeas() As Dcs_DataPullSessionInfo.MEASTYPE,
                                     sequenceNumber As String, dateTime As String, defHeader As HEADERTYPE,
                                     LogFile As String, originalFileName As String, outputFile As String)
            File.AppendAllLines(outputFile, MeasLines(SampleArray, SortedMeas, sequenceNumber, dateTime))
        End Sub

        Private Shared Function MeasLines(SampleArray() As Dcs_DataPullSession_ChildInfo, SortedMeas() As Dcs_DataPullSessionInfo.MEASTYPE,
                                          sequenceNumber As String, dateTime As String) As IEnumerable(Of String)
            Dim loadType = SampleArray(SampleArray.GetUpperBound(0)).LoadType
            Return SortedMeas.Select(Function(m) String.Join(",", loadType, sequenceNumber, dateTime, m.MeasName, m.MeasDir,
                                                             m.nom, m.actl, m.ldl, m.udl, m.xnom, m.ynom, m.znom))
        End Function

    End Class

End Namespace
