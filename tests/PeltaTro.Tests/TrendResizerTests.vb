Imports System.ComponentModel

''' <summary>
''' Resizing behind Start/Stop, and the branches of TrendResizer.
''' </summary>
Public Class TrendResizerTests
    Inherits TestFolders

    ''' <summary>
    ''' The samples after a data file's header, as they stand in the file.
    ''' </summary>
    Private Function SampleBytes(ByVal file As String, ByVal headerSize As Integer) As Byte()
        Return IO.File.ReadAllBytes(file).Skip(headerSize).ToArray
    End Function

    ''' <summary>
    ''' Clicks Start and waits for the worker to end.
    ''' </summary>
    Private Sub StartAndWait(ByVal form As Form1)
        form.Button3.PerformClick()
        Dim until As Date = Now.AddSeconds(30)
        While form.Button3.Text <> "Start" AndAlso Now < until
            Application.DoEvents()
        End While
    End Sub

    <Fact>
    Public Sub StartResizesTheSelectedTrendsAndTheirTrendDbfRecords()
        UseGermanCulture()
        WriteTrend(data, "TAG6", 6, 0, 8, Doubles(1.5, 2.5, Invalid8, 4.5), Doubles(5, 6, 7, 8))
        WriteTrend(data, "TAG5", 5, 0, 2, Int16s(100, 200, -32002, 400))
        WriteTrendDbf(Path.Combine(root, "user", "ProjA"), "TAG6", "tag5", "OTHER")
        Using form As Form1 = StartForm(root)
            ChooseDestination(form, dest)
            form.CheckBox1.Checked = True
            form.ListBox3.SelectedItem = "ProjA"
            SelectOnly(form.ListBox1, "TAG6", "TAG5")
            ' An incomplete period is refused and leaves the controls usable.
            form.MaskedTextBox1.Text = ""
            form.Button3.PerformClick()
            Assert.True(form.MaskedTextBox1.Enabled)

            ' With the destination gone, writing Trend.dbf fails, and that is logged, not "Done".
            form.MaskedTextBox1.Text = "00:00:10.000"
            Directory.Delete(dest)
            StartAndWait(form)
            Assert.Contains("Trend.dbf", Log(form).Last)

            Directory.CreateDirectory(dest)
            StartAndWait(form)
            Assert.Equal("Done", Log(form).Last)
            Assert.Contains("Resizing trend TAG6", Log(form))
        End Using

        ' Data file headers: SamplePeriod, DataLength and FilePointer (3 x 5000 \ 10000).
        For Each file As String In {"TAG6.000", "TAG6.001"}
            Assert.Equal({10000, 2, 1}, {250, 282, 286}.Select(Function(offset) Int32At(Path.Combine(dest, file), offset)))
        Next
        Assert.Equal({10000, 2, 1}, {234, 258, 262}.Select(Function(offset) Int32At(Path.Combine(dest, "TAG5.000"), offset)))
        Assert.Equal(Doubles(1.5, Invalid8), SampleBytes(Path.Combine(dest, "TAG6.000"), 304))
        Assert.Equal(Doubles(5, 7), SampleBytes(Path.Combine(dest, "TAG6.001"), 304))
        Assert.Equal(Int16s(100, -32002), SampleBytes(Path.Combine(dest, "TAG5.000"), 272))

        ' Master files: the header as it was, then each entry with the same changes.
        Dim master() As Byte = File.ReadAllBytes(Path.Combine(dest, "TAG6.hst"))
        Assert.Equal(File.ReadAllBytes(Path.Combine(data, "TAG6.hst")).Take(176), master.Take(176))
        Assert.Equal(176 + 2 * 448, master.Length)
        Assert.Equal({10000, 2, 1, 10000, 2, 1}, {570, 602, 606, 1018, 1050, 1054}.Select(Function(offset) Int32At(Path.Combine(dest, "TAG6.hst"), offset)))
        Assert.Equal({10000, 2, 1}, {426, 450, 454}.Select(Function(offset) Int32At(Path.Combine(dest, "TAG5.hst"), offset)))

        Dim records() As String = File.ReadAllText(Path.Combine(dest, "Trend.dbf")).Substring(129).Split({" TAG6", " tag5", " OTHER"}, StringSplitOptions.None)
        Assert.Equal({"", Space(16) & "00:00:10.000    note      ", Space(16) & "00:00:10.000    note      ", Space(15) & "00:00:05.000    note      " & ChrW(26)}, records)
    End Sub

    ''' <summary>
    ''' Runs a TrendResizer from data to dest at newPeriod on a worker that is not started, and
    ''' returns its messages.
    ''' </summary>
    Private Function Resize(ByVal newPeriod As UInt32, ByVal cancel As Boolean, ByVal ParamArray names() As String) As List(Of String)
        Dim worker As New BackgroundWorker With {.WorkerReportsProgress = True, .WorkerSupportsCancellation = True}
        Dim messages As New List(Of String)
        AddHandler worker.ProgressChanged, Sub(sender, e) messages.Add(CType(e.UserState, TrendResizer.CurrentEvent).EvtString)
        If cancel Then worker.CancelAsync()
        Dim args As New DoWorkEventArgs(Nothing)
        Dim resizer As New TrendResizer With {.SourceDir = data, .DestDir = dest, .NewSamplePeriod = newPeriod, .ListOfPoints = String.Join(vbCrLf, names)}
        resizer.TRHandler(worker, args)
        Assert.Equal(cancel, args.Cancel)
        Return messages
    End Function

    <Fact>
    Public Sub AShorterPeriodRepeatsSamples()
        WriteTrend(data, "TAG6", 6, 0, 8, Doubles(1, 2))
        Resize(2500, False, "TAG6")
        Assert.Equal(Doubles(1, 1, 2, 2), SampleBytes(Path.Combine(dest, "TAG6.000"), 304))
    End Sub

    <Fact>
    Public Sub EventTrendsAndMissingFilesAreReportedAndNotWritten()
        WriteTrend(data, "EV5", 5, 4, 12, New Byte(23) {})
        Dim messages As List(Of String) = Resize(10000, False, "EV5", "GONE")
        Assert.Contains("EV5 is an event trend and cannot be resized", messages)
        Assert.Contains(messages, Function(m) m.StartsWith("GONE: "))
        Assert.Empty(Directory.GetFiles(dest))
    End Sub

    <Fact>
    Public Sub StopBeforeTheFirstTrendWritesNothing()
        WriteTrend(data, "TAG6", 6, 0, 8, Doubles(1, 2))
        Assert.Equal({"Resizing stopped before TAG6"}, Resize(10000, True, "TAG6"))
        Assert.Empty(Directory.GetFiles(dest))
    End Sub
End Class
