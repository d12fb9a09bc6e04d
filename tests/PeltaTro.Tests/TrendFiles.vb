Imports System.Threading

' Form1 and My.Settings are used from one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Writes the files that the tests read, byte by byte in Citect's and dBase III's layouts, and
''' starts Form1 on them as the program starts.
''' </summary>
Friend Module TrendFiles
    ''' <summary>
    ''' The start of every test trend, 2023-11-14 22:13:20 UTC, and the same in seconds since 1970.
    ''' </summary>
    Friend ReadOnly StartTime As New Date(2023, 11, 14, 22, 13, 20)
    Friend Const StartSeconds As Integer = 1700000000
    Friend ReadOnly Invalid8 As Double = BitConverter.Int64BitsToDouble(&HFFFFBBBBL)
    Friend ReadOnly Gated8 As Double = BitConverter.Int64BitsToDouble(&HFFFFAAAAL)

    ''' <summary>
    ''' A new folder holding data, user\ProjA, user\ProjB and dest.
    ''' </summary>
    Friend Function NewRoot() As String
        Dim root As String = Path.Combine(Path.GetTempPath(), "PeltaTro-" & Guid.NewGuid.ToString("N"))
        For Each folder As String In {"data", "user/ProjA", "user/ProjB", "dest"}
            Directory.CreateDirectory(Path.Combine(root, folder))
        Next
        Return root
    End Function

    ''' <summary>
    ''' n chars: s, a NUL as Citect ends its strings, then spaces.
    ''' </summary>
    Private Function Chars(ByVal s As String, ByVal n As Integer) As Byte()
        Return Text.Encoding.ASCII.GetBytes((s & vbNullChar).PadRight(n))
    End Function

    Private Sub WriteHeader(ByVal w As BinaryWriter, ByVal version As Short, ByVal logName As String, ByVal fileType As Short, ByVal samples As Integer)
        Dim v5 As Boolean = version = 5
        Dim start As Long = If(v5, StartSeconds, StartTime.ToFileTimeUtc)
        w.Write(Chars("CITECT", 8)) : w.Write(1S) : w.Write(version)
        If v5 Then w.Write(0) Else w.Write(0L) : w.Write(New Byte(11) {})
        w.Write(Chars(logName, 80)) : w.Write(0) : w.Write(0S) : w.Write(0S) : w.Write(fileType) : w.Write(5000)
        w.Write(Chars("kW", 8)) : w.Write(0)
        If v5 Then w.Write(CInt(start)) : w.Write(CInt(start)) Else w.Write(start) : w.Write(start)
        w.Write(samples) : w.Write(samples - 1)
        If v5 Then w.Write(0) : w.Write(0S) Else w.Write(0L) : w.Write(New Byte(5) {})
    End Sub

    ''' <summary>
    ''' Writes folder\name.hst, of the given version and file type at 5000 ms, listing the data files
    ''' name.000, name.001 and so on, one for each array of sample bytes, which follow its header.
    ''' </summary>
    Friend Sub WriteTrend(ByVal folder As String, ByVal name As String, ByVal version As Short, ByVal fileType As Short, ByVal sampleSize As Integer, ByVal ParamArray files()() As Byte)
        Using w As New BinaryWriter(File.Create(Path.Combine(folder, name & ".hst")))
            w.Write(Chars(name & " trend", 128)) : w.Write(Chars("CITECT", 8)) : w.Write(0S) : w.Write(version)
            w.Write(0) : w.Write(1) : w.Write(2S) : w.Write(CShort(files.Length)) : w.Write(0S) : w.Write(0S) : w.Write(New Byte(19) {})
            For i As Integer = 0 To files.Length - 1
                Dim dataName As String = name & "." & i.ToString("000")
                w.Write(Chars("C:\Citect\Data\" & dataName, If(version = 5, 144, 272)))
                WriteHeader(w, version, name, fileType, files(i).Length \ sampleSize)
                Using d As New BinaryWriter(File.Create(Path.Combine(folder, dataName)))
                    d.Write(Chars(name & " data", 112)) : d.Write(0.0F) : d.Write(32000.0F) : d.Write(0.0F) : d.Write(100.0F)
                    WriteHeader(d, version, name, fileType, files(i).Length \ sampleSize)
                    d.Write(files(i))
                End Using
            Next
        End Using
    End Sub

    Friend Function Doubles(ByVal ParamArray values() As Double) As Byte()
        Return values.SelectMany(AddressOf BitConverter.GetBytes).ToArray
    End Function

    Friend Function Int16s(ByVal ParamArray values() As Short) As Byte()
        Return values.SelectMany(AddressOf BitConverter.GetBytes).ToArray
    End Function

    ''' <summary>
    ''' Writes folder\Trend.dbf with the text fields NAME (20), SAMPLEPER (16) and NOTE (10), and a
    ''' record at 00:00:05.000 for each name.
    ''' </summary>
    Friend Sub WriteTrendDbf(ByVal folder As String, ByVal ParamArray names() As String)
        Dim fields() As String = {"NAME", "SAMPLEPER", "NOTE"}
        Dim lengths() As Byte = {20, 16, 10}
        Using w As New BinaryWriter(File.Create(Path.Combine(folder, "Trend.dbf")))
            w.Write(New Byte() {3, 126, 12, 15}) : w.Write(names.Length) : w.Write(CShort(32 + 32 * 3 + 1)) : w.Write(CShort(1 + 46)) : w.Write(New Byte(19) {})
            For i As Integer = 0 To 2
                w.Write(Text.Encoding.ASCII.GetBytes(fields(i).PadRight(11, vbNullChar) & "C")) : w.Write(0) : w.Write(lengths(i)) : w.Write(New Byte(14) {})
            Next
            w.Write(CByte(13))
            For Each name As String In names
                w.Write(Text.Encoding.ASCII.GetBytes(" " & name.PadRight(20) & "00:00:05.000".PadRight(16) & "note".PadRight(10)))
            Next
            w.Write(CByte(26))
        End Using
    End Sub

    ''' <summary>
    ''' Writes root\Citect.ini naming root\data and root\user, saves its path as an earlier start
    ''' would have, and shows Form1 with the message loop's synchronization context in place.
    ''' </summary>
    Friend Function StartForm(ByVal root As String) As Form1
        Dim ini As String = Path.Combine(root, "Citect.ini")
        File.WriteAllText(ini, "[General]" & vbLf & "[CtEdit]" & vbLf & " data = " & Path.Combine(root, "data") & " " & vbLf & "User=" & Path.Combine(root, "user") & vbLf)
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        My.Settings.DefaultINIPath = ini
        Dim form As New Form1
        form.Show()
        Return form
    End Function

    ''' <summary>
    ''' Clicks a button that opens a dialog, and closes the dialog as soon as it shows.
    ''' </summary>
    Friend Sub ClickThroughDialog(ByVal form As Form1, ByVal button As Button)
        Dim closer As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    For Each dialog As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f IsNot form).ToList
                                        dialog.Close()
                                    Next
                                End Sub
        closer.Start()
        button.PerformClick()
        closer.Dispose()
    End Sub

    ''' <summary>
    ''' Chooses dest as the destination folder with the Select button.
    ''' </summary>
    Friend Sub ChooseDestination(ByVal form As Form1, ByVal dest As String)
        form.FolderBrowserDialog1.SelectedPath = dest
        ClickThroughDialog(form, form.Button2)
    End Sub

    Friend Sub SelectOnly(ByVal box As ListBox, ByVal ParamArray names() As String)
        box.ClearSelected()
        For Each name As String In names
            box.SetSelected(box.Items.IndexOf(name), True)
        Next
    End Sub

    ''' <summary>
    ''' The messages in the log, oldest first.
    ''' </summary>
    Friend Function Log(ByVal form As Form1) As List(Of String)
        Return form.ListView2.Items.Cast(Of ListViewItem).Select(Function(item) item.SubItems(1).Text).ToList
    End Function

    Friend Function Int32At(ByVal file As String, ByVal offset As Integer) As Integer
        Return BitConverter.ToInt32(IO.File.ReadAllBytes(file), offset)
    End Function
End Module

''' <summary>
''' The folders of one test, made by NewRoot and removed after the test, and the culture that a
''' test may change, set back after it.
''' </summary>
Public MustInherit Class TestFolders
    Implements IDisposable
    Protected ReadOnly root As String = NewRoot()
    Protected ReadOnly data As String = Path.Combine(root, "data")
    Protected ReadOnly dest As String = Path.Combine(root, "dest")
    Private ReadOnly culture As Globalization.CultureInfo = Thread.CurrentThread.CurrentCulture

    ''' <summary>
    ''' A culture whose decimal separator is a comma.
    ''' </summary>
    Protected Sub UseGermanCulture()
        Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Thread.CurrentThread.CurrentCulture = culture
        Directory.Delete(root, True)
    End Sub
End Class
