''' <summary>
''' Form1's start, views, log, CSV export and Trend.dbf read, driven through its controls as a
''' user would.
''' </summary>
Public Class Form1Tests
    Inherits TestFolders

    ''' <summary>
    ''' Finds the first row whose first column is the parameter name and returns its second column.
    ''' First throws when no row has that name, which fails the test.
    ''' </summary>
    Private Function Row(ByVal list As ListView, ByVal parameter As String) As String
        Return list.Items.Cast(Of ListViewItem).First(Function(item) item.Text = parameter).SubItems(1).Text
    End Function

    ''' <summary>
    ''' ListView1 is a virtual list, so rows are fetched by index up to VirtualListSize. Each row
    ''' gives "time value".
    ''' </summary>
    Private Function Samples(ByVal form As Form1) As String()
        Return Enumerable.Range(0, form.ListView1.VirtualListSize).Select(Function(i) form.ListView1.Items(i).Text & " " & form.ListView1.Items(i).SubItems(1).Text).ToArray
    End Function

    ''' <summary>
    ''' Formats a time the way ListView1 shows it, e.g. At(1.234) is StartTime plus 1.234 s, ending
    ''' in "22:13:21.234".
    ''' </summary>
    Private Function At(ByVal seconds As Double) As String
        Return StartTime.AddSeconds(seconds).ToString("dd-MMM-yyyy HH:mm:ss.fff")
    End Function

    ''' <summary>
    ''' StartForm writes the data key with spaces around its name and value, so TextBox1 showing the
    ''' plain data path means those spaces are trimmed. Both lists are sorted before comparing
    ''' because the shown order is not checked.
    ''' </summary>
    <Fact>
    Public Sub StartListsTheMasterFilesAndProjectsOfCitectIni()
        WriteTrend(data, "TAG6", 6, 0, 8, Doubles(1))
        WriteTrend(data, "TAG5", 5, 0, 2, Int16s(1))
        Using form As Form1 = StartForm(root)
            Assert.Equal(data, form.TextBox1.Text)
            Assert.Equal({"TAG5", "TAG6"}, form.ListBox1.Items.Cast(Of String).OrderBy(Function(s) s))
            Assert.Equal("Master Files - 2", form.Label2.Text)
            Assert.Equal({"ProjA", "ProjB"}, form.ListBox3.Items.Cast(Of String).OrderBy(Function(s) s))
        End Using
    End Sub

    ''' <summary>
    ''' The letter is rejected by the period box's mask, and the rejection reaches the log.
    ''' </summary>
    <Fact>
    Public Sub ARejectedKeyIsLogged()
        Using form As Form1 = StartForm(root)
            form.MaskedTextBox1.Text = "0a:00:10.000"
            Assert.Contains("Entered character not allowed", Log(form))
        End Using
    End Sub

    ''' <summary>
    ''' TAG6 has two data files, so its master file has two entries and ListView3 shows two Logname
    ''' rows. WriteTrend's 5000 ms period shows as 00:00:05.000.
    ''' </summary>
    <Fact>
    Public Sub SelectingAMasterFileShowsItsHeadersAndDataFiles()
        WriteTrend(data, "TAG6", 6, 0, 8, Doubles(1), Doubles(2))
        WriteTrend(data, "TAG5", 5, 0, 2, Int16s(1))
        Using form As Form1 = StartForm(root)
            SelectOnly(form.ListBox1, "TAG6")
            Assert.Equal({"TAG6.000", "TAG6.001"}, form.ListBox2.Items.Cast(Of String))
            Assert.StartsWith("TAG6 trend" & vbNullChar, Row(form.ListView3, "Title"))
            Assert.Equal(2, form.ListView3.Items.Cast(Of ListViewItem).Count(Function(item) item.Text = "Logname" AndAlso item.SubItems(1).Text.StartsWith("TAG6" & vbNullChar)))
            Assert.Equal("00:00:05.000", form.MaskedTextBox1.Text)

            SelectOnly(form.ListBox1, "TAG5")
            Assert.Equal({"TAG5.000"}, form.ListBox2.Items.Cast(Of String))
            Assert.Equal("5", Row(form.ListView3, "Version"))
            Assert.StartsWith("TAG5" & vbNullChar, Row(form.ListView3, "Logname"))
        End Using
    End Sub

    ''' <summary>
    ''' Periodic samples are 5 s apart from StartTime. Version 5 raw values scale from 0..32000 to
    ''' 0..100, so 16000 gives 50 and 32000 gives 100. -32001 and -32002 show as Invalid and Gated,
    ''' as do the Invalid8 and Gated8 doubles. Each event sample carries its own time.
    ''' </summary>
    <Fact>
    Public Sub SelectingADataFileShowsItsSamples()
        WriteTrend(data, "TAG6", 6, 0, 8, Doubles(1.5, Invalid8, Gated8, -2))
        WriteTrend(data, "TAG5", 5, 0, 2, Int16s(16000, 32000, -32001, -32002))
        Dim events As New MemoryStream
        Using w As New BinaryWriter(events)
            w.Write(4.25) : w.Write(StartTime.AddMilliseconds(1234).ToFileTimeUtc)
            w.Write(Invalid8) : w.Write(StartTime.AddSeconds(100).ToFileTimeUtc)
        End Using
        WriteTrend(data, "EV6", 6, 4, 16, events.ToArray)
        ' Each version 5 event sample is 12 bytes: raw 16000, seconds StartSeconds+1 and 234 ms,
        ' so it shows At(1.234) and 50.
        WriteTrend(data, "EV5", 5, 4, 12, New Integer() {16000, StartSeconds + 1, 234}.SelectMany(AddressOf BitConverter.GetBytes).ToArray)
        Using form As Form1 = StartForm(root)
            SelectOnly(form.ListBox1, "TAG6")
            SelectOnly(form.ListBox2, "TAG6.000")
            Assert.Equal({At(0) & " 1.5", At(5) & " Invalid", At(10) & " Gated", At(15) & " -2"}, Samples(form))
            Assert.Equal("Data - 4 samples", form.Label4.Text)

            SelectOnly(form.ListBox1, "TAG5")
            SelectOnly(form.ListBox2, "TAG5.000")
            Assert.Equal({At(0) & " 50", At(5) & " 100", At(10) & " Invalid", At(15) & " Gated"}, Samples(form))
            Assert.StartsWith("TAG5 data" & vbNullChar, Row(form.ListView4, "Title"))

            SelectOnly(form.ListBox1, "EV6")
            SelectOnly(form.ListBox2, "EV6.000")
            Assert.Equal({At(1.234) & " 4.25", At(100) & " Invalid"}, Samples(form))

            SelectOnly(form.ListBox1, "EV5")
            SelectOnly(form.ListBox2, "EV5.000")
            Assert.Equal({At(1.234) & " 50"}, Samples(form))
        End Using
    End Sub

    ''' <summary>
    ''' Under German culture, raw 80 scales to 80 × 100 / 32000 = 0.25, written "0,25". Because it
    ''' contains the CSV separator, it is quoted. Times use the culture's default Date format.
    ''' </summary>
    <Fact>
    Public Sub ExportWritesTheShownSamplesToTheDestination()
        UseGermanCulture()
        WriteTrend(data, "TAG5", 5, 0, 2, Int16s(16000, -32001, 80))
        Using form As Form1 = StartForm(root)
            SelectOnly(form.ListBox1, "TAG5")
            SelectOnly(form.ListBox2, "TAG5.000")
            form.Button4.PerformClick()
            ' Export without a destination only logs and writes no file.
            Assert.Equal("Destination folder should be selected first", Log(form).Last)
            Assert.Empty(Directory.GetFiles(dest))

            ChooseDestination(form, data)
            ' Choosing the source folder as destination is refused and leaves Start disabled.
            Assert.Equal("Destination folder should not be the same as the source folder", Log(form).Last)
            Assert.False(form.Button3.Enabled)
            ChooseDestination(form, dest)
            Assert.True(form.Button3.Enabled)
            form.Button4.PerformClick()
            Assert.Equal({"TS,Value", StartTime.ToString() & ",50", StartTime.AddSeconds(5).ToString() & ",Invalid", StartTime.AddSeconds(10).ToString() & ",""0,25"""},
                         File.ReadAllLines(Path.Combine(dest, "TAG5.000.csv")))
        End Using
    End Sub

    ''' <summary>
    ''' ProjB's Trend.dbf has its last 10 bytes cut off, so its size no longer matches the header
    ''' and record count, and the form logs the size mismatch instead of reading it.
    ''' </summary>
    <Fact>
    Public Sub TickingTheBoxAndSelectingAProjectReadsItsTrendDbf()
        WriteTrendDbf(Path.Combine(root, "user", "ProjA"), "TAG6", "TAG5", "OTHER")
        Dim dbf As Byte() = File.ReadAllBytes(Path.Combine(root, "user", "ProjA", "Trend.dbf"))
        File.WriteAllBytes(Path.Combine(root, "user", "ProjB", "Trend.dbf"), dbf.Take(dbf.Length - 10).ToArray)
        Using form As Form1 = StartForm(root)
            form.CheckBox1.Checked = True
            Assert.True(form.ListBox3.Enabled)
            form.ListBox3.SelectedItem = "ProjA"
            Assert.Equal("Found & read 3 trend records", Log(form).Last)
            form.ListBox3.SelectedItem = "ProjB"
            Assert.Equal("Unknown format of Trend.dbf (Size mismatch). Cannot proceed.", Log(form).Last)
        End Using
    End Sub
End Class
