Imports System.ComponentModel
Imports BelteVia
Imports Xunit

''' <summary>
''' Drives each worker as MainWindow's BtConvert_Click does and reads the files it writes.
''' </summary>
Public Class WorkerTests
    Implements IDisposable
    ' Header, a line with an unreadable origin X, then heading 90 with two pairs; Z 12.5 is negated.
    Private Const BranelorCsv As String = "Date,Time,KP,X,Y,Z,Heading,Count,Pairs" & vbCrLf &
        "2024-01-02,10:20:31,1.6,abc,2000,12.5,90,1,1,0.5" & vbCrLf &
        "2024-01-02,10:20:30,1.5,1000,2000,12.5,90,2,1,0.5,2,1.5" & vbCrLf
    ' The same scan in the Lorvator layout, where Z is kept as read.
    Private Const LorvatorTxt As String = "KP X Y Z DateTime Heading Count Pairs" & vbCrLf &
        "1.5 1000 2000 12.5 20240102102030 90 2 1,0.5,2,1.5" & vbCrLf

    Private ReadOnly Folder As String = IO.Directory.CreateTempSubdirectory().FullName

    ''' <summary>
    ''' Writes Input, runs Worker on it with the given "DXF" or "NO", and returns its Result.
    ''' </summary>
    Private Function Run(Worker As BackgroundWorker, Input As String, Dxf As String) As Object
        Dim Done As New Threading.ManualResetEventSlim(False)
        Dim Completed As RunWorkerCompletedEventArgs = Nothing
        If (Input IsNot Nothing) Then
            IO.File.WriteAllText(IO.Path.Combine(Folder, "in.txt"), Input)
        End If
        Worker.WorkerReportsProgress = True
        AddHandler Worker.RunWorkerCompleted, Sub(sender, e)
                                                  Completed = e
                                                  Done.Set()
                                              End Sub
        Worker.RunWorkerAsync(New String() {IO.Path.Combine(Folder, "in.txt"), IO.Path.Combine(Folder, "out.xyz"), Dxf})
        Assert.True(Done.Wait(10000))
        Assert.Null(Completed.Error)
        Return Completed.Result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(Folder, True)
    End Sub

    Private Function Output(Name As String) As String
        Return IO.File.ReadAllText(IO.Path.Combine(Folder, Name))
    End Function

    <Fact>
    Public Sub BranelorToFullWritesRowsOfParsedLinesOnly()
        Assert.Equal(True, Run(New BranelorToFull, BranelorCsv, "NO"))
        Assert.Equal("Date,Time,KP,Easting,Northing,Elevation,Heading,DeltaX,DeltaY,NoSection,NoPoint,PointX,PointY,PointZ" & vbCrLf &
                     "2024-01-02,10:20:30,1.500,1000.000,2000.000,-12.500,90.000,1.000,0.500,2,1,1000.000,1999.000,-13.000" & vbCrLf &
                     "2024-01-02,10:20:30,1.500,1000.000,2000.000,-12.500,90.000,2.000,1.500,2,2,1000.000,1998.000,-14.000" & vbCrLf,
                     Output("out.xyz"))
    End Sub

    ''' <summary>
    ''' Runs DoWork on the calling thread with a cancel already asked, so it is seen after the first line.
    ''' </summary>
    Private Class CancelledFull
        Inherits BranelorToFull
        Public Function RunCancelled(Arguments As String()) As DoWorkEventArgs
            Dim e As New DoWorkEventArgs(Arguments)
            WorkerReportsProgress = True
            WorkerSupportsCancellation = True
            CancelAsync()
            OnDoWork(e)
            Return e
        End Function
    End Class

    <Fact>
    Public Sub CancelledBranelorToFullStopsAfterTheCurrentLine()
        Dim Result As DoWorkEventArgs
        IO.File.WriteAllText(IO.Path.Combine(Folder, "in.txt"), BranelorCsv)
        Result = New CancelledFull().RunCancelled(New String() {IO.Path.Combine(Folder, "in.txt"), IO.Path.Combine(Folder, "out.xyz"), "NO"})
        Assert.True(Result.Cancel)
        Assert.Equal(False, Result.Result)
        ' The first data line does not parse, so only the header is written before the stop.
        Assert.Equal(1, Output("out.xyz").Split(vbCrLf, StringSplitOptions.RemoveEmptyEntries).Length)
    End Sub

    <Fact>
    Public Sub MissingInputGivesFalseAndNoOutput()
        Assert.Equal(False, Run(New BranelorToFull, Nothing, "NO"))
        Assert.False(IO.File.Exists(IO.Path.Combine(Folder, "out.xyz")))
    End Sub

    <Fact>
    Public Sub LorvatorToFullSplitsDateTimeAndKeepsZ()
        Assert.Equal(True, Run(New LorvatorToFull, LorvatorTxt, "NO"))
        Assert.Equal("20240102,102030,1.500,1000.000,2000.000,12.500,90.000,1.000,0.500,1,1,1000.000,1999.000,12.000",
                     Output("out.xyz").Split(vbCrLf)(1))
    End Sub

    <Fact>
    Public Sub BranelorToXYZWritesRotatedPointsAndDxf()
        Dim Dxf As String
        Assert.Equal(True, Run(New BranelorToXYZ, BranelorCsv, "DXF"))
        ' Heading 90 puts Point.X to the south, and Z is the negated origin Z less Point.Y.
        Assert.Equal("1000.000,1999.000,-13.000" & vbCrLf & "1000.000,1998.000,-14.000" & vbCrLf, Output("out.xyz"))
        Dxf = Output("out.dxf")
        Assert.StartsWith("0" & vbCrLf & "SECTION" & vbCrLf & "2" & vbCrLf & "ENTITIES" & vbCrLf, Dxf)
        Assert.Contains("0" & vbCrLf & "POINT" & vbCrLf & "8" & vbCrLf & "0" & vbCrLf & "10" & vbCrLf & "1000.000" & vbCrLf &
                        "20" & vbCrLf & "1998.000" & vbCrLf & "30" & vbCrLf & "-14.000" & vbCrLf, Dxf)
        Assert.Equal(2, Dxf.Split(vbCrLf & "POINT" & vbCrLf).Length - 1)
        Assert.EndsWith("0" & vbCrLf & "ENDSEC" & vbCrLf & "0" & vbCrLf & "EOF" & vbCrLf, Dxf)
    End Sub

    <Fact>
    Public Sub LorvatorToXYZKeepsZAndWritesNoDxfWithNo()
        Assert.Equal(True, Run(New LorvatorToXYZ, LorvatorTxt, "NO"))
        Assert.Equal("1000.000,1999.000,12.000" & vbCrLf & "1000.000,1998.000,11.000" & vbCrLf, Output("out.xyz"))
        Assert.False(IO.File.Exists(IO.Path.Combine(Folder, "out.dxf")))
    End Sub

End Class
