' Reads binary trend history files and lets the user inspect them and hand them to a resizer. At
' startup the data folder and user folder come from an INI file through the Win32 profile API, and
' the user folder's subfolders are listed as projects. Selecting a master .hst file (ListBox1)
' stores its header in MstrHdr, shows its entries and lists their data files in ListBox2.
' Selecting a data file then decodes its samples, using MstrHdr.Version to pick the layout, into
' lvItems; the virtual ListView1 shows them and Button4 exports them to CSV. Start passes the
' selected master names, the new period and any Trend.dbf data read from a project to a
' TrendResizer on BackgroundWorker1, with the inputs locked until it completes; AddEvent logs
' every step and error.
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports System.Text

Public Class Form1

    ''' <summary>
    ''' Header of the master file read last. Its Version (5 or 6) picks the entry layout here and
    ''' the data file layout in ListBox2_SelectedIndexChanged, so data files are always decoded with
    ''' whichever master was selected most recently.
    ''' </summary>
    Private MstrHdr As MASTERHEADER
    ''' <summary>
    ''' Used only through Len, as the byte size of one version 6 entry in the offset arithmetic.
    ''' </summary>
    Private HstHdr8 As HSTFILEHEADER8
    ''' <summary>
    ''' Entries of the selected version 6 master file, one per data file, sized from the file length
    ''' before reading.
    ''' </summary>
    Private HstHdrs8() As HSTFILEHEADER8
    ''' <summary>
    ''' Header of the selected version 6 data file; Len(DatHdr8) is the byte offset of its first
    ''' sample.
    ''' </summary>
    Private DatHdr8 As DATAFILEHEADER8
    ''' <summary>
    ''' Used only through Len, as the byte size of one version 5 entry.
    ''' </summary>
    Private HstHdr2 As HSTFILEHEADER2
    ''' <summary>
    ''' Entries of the selected version 5 master file.
    ''' </summary>
    Private HstHdrs2() As HSTFILEHEADER2
    ''' <summary>
    ''' Header of the selected version 5 data file; Len(DatHdr2) is the byte offset of its first
    ''' sample.
    ''' </summary>
    Private DatHdr2 As DATAFILEHEADER2

    ''' <summary>
    ''' Header of the chosen project's Trend.dbf; HeaderSize, RecordSize and Records drive the reads
    ''' and the size check, and it is handed to the resizer on Start.
    ''' </summary>
    Private Db3FileHdr As DB3FILEHEADER
    ''' <summary>
    ''' Used only through Len, as the byte size of one field header.
    ''' </summary>
    Private DB3FieldHdrTemp As DB3FIELDHEADER
    ''' <summary>
    ''' Field headers and records read from Trend.dbf; both go to the resizer on every Start
    ''' together with the UpdateDBF flag, and are Nothing until a project has been read.
    ''' </summary>
    Private DB3FieldHdr() As DB3FIELDHEADER
    Private DB3Trends() As TRENDRECORD
    ''' <summary>
    ''' VBFixedString(2) marks this as a two-character string for the legacy file functions; the
    ''' loader also sizes it to two characters before reading into it.
    ''' </summary>
    <VBFixedString(2)> Public DB3FileAlignment As String

    ''' <summary>
    ''' Decoded samples of the selected data file. ListView1 pulls rows from it on demand and
    ''' Button4 exports it, so it is rebuilt before VirtualListSize is raised.
    ''' </summary>
    Private lvItems() As SAMPLE
    ''' <summary>
    ''' Folder named by the INI file's User key; each subfolder is listed in ListBox3 and is
    ''' expected to hold Trend.dbf.
    ''' </summary>
    Private UserDir As String
    ''' <summary>
    ''' Number of AddEvent calls since the log was last cleared.
    ''' </summary>
    Private lvItemCount As Int64

    ''' <summary>
    ''' Win32 INI reader: copies the key's value, or the given default when the key is absent, into
    ''' the StringBuilder, writing at most nSize characters. Auto lets the runtime choose the ANSI
    ''' or Unicode entry point; the returned count is not used here.
    ''' </summary>
    Private Declare Auto Function GetPrivateProfileString Lib "kernel32" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer


    ''' <summary>
    ''' Prefers the saved INI path and opens a file dialog only when none is saved. The path is
    ''' saved only when the file exists, so a cancelled dialog leads to the same prompt on the next
    ''' start.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Check if user has specified the ctedit.ini file name location. Otherwise try with the normal location
        Try
            Dim CtEditFN As String
            If My.Settings.DefaultINIPath = "" Then
                OpenFileDialog1.InitialDirectory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "schneider electric")
                OpenFileDialog1.ShowDialog()
                CtEditFN = OpenFileDialog1.FileName
            Else
                CtEditFN = My.Settings.DefaultINIPath
            End If

            If File.Exists(CtEditFN) Then
                My.Settings.DefaultINIPath = CtEditFN
                My.Settings.Save()
                Dim sb As New StringBuilder(500)
                ' GetProperString cuts the value at its first NUL character, if one is present.
                GetPrivateProfileString("CtEdit", "Data", "", sb, sb.Capacity, CtEditFN)
                TextBox1.Text = GetProperString(sb.ToString)

                sb = New StringBuilder(500)
                GetPrivateProfileString("CtEdit", "User", "", sb, sb.Capacity, CtEditFN)
                UserDir = GetProperString(sb.ToString)

                ' If the User folder cannot be enumerated, the exception is logged and loading
                ' continues after the Try.
                For Each di As DirectoryInfo In New DirectoryInfo(UserDir).EnumerateDirectories()
                    ListBox3.Items.Add(di.Name)
                Next
            End If

        Catch ex As Exception
            AddEvent(ex.Message)
        End Try

        ' Fills the master list from whatever folder TextBox1 holds at this point.
        ListBox1.Items.Clear()
        UpdateHSTListView()
        ' ListView1 gets its rows from lvItems through RetrieveVirtualItem, so only its columns
        ' are set up here.
        ListView1.Columns.Add("Timestamp (GMT)", 150, HorizontalAlignment.Left)
        ListView1.Columns.Add("Sample Value", 100, HorizontalAlignment.Left)
        ' A width of -2 sizes each column to its header text.
        ListView2.Columns.Add("Event Timestamp", -2, HorizontalAlignment.Left)
        ListView2.Columns.Add("Event information", -2, HorizontalAlignment.Left)
        ListView2.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize)
        ListView3.Columns.Add("Parameter", 75, HorizontalAlignment.Left)
        ListView3.Columns.Add("Value", 300, HorizontalAlignment.Left)
        ListView4.Columns.Add("Parameter", 75, HorizontalAlignment.Left)
        ListView4.Columns.Add("Value", 300, HorizontalAlignment.Left)
        AddEvent("Backup the Citect configuration & data before resizing to avoid unforeseen mishaps")
    End Sub


    ''' <summary>
    ''' SelectedPath starts at the current data folder, so cancelling the dialog leaves TextBox1
    ''' unchanged; the master list is cleared and refilled either way.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Try
            FolderBrowserDialog1.SelectedPath = TextBox1.Text
            FolderBrowserDialog1.ShowDialog()
            TextBox1.Text = FolderBrowserDialog1.SelectedPath
            ListBox1.Items.Clear()
        Catch ex As Exception
            AddEvent(ex.Message)
        End Try

        UpdateHSTListView()
    End Sub


    ''' <summary>
    ''' Adds the top-level *.hst names without extension and does not clear ListBox1 itself, so
    ''' callers clear it first to avoid duplicates. The handlers later rejoin each name with the
    ''' folder and ".hst" to open the file.
    ''' </summary>
    Private Sub UpdateHSTListView()
        Try
            For Each foundFile As String In FileIO.FileSystem.GetFiles(TextBox1.Text, FileIO.SearchOption.SearchTopLevelOnly, "*.hst")
                ListBox1.Items.Add(Path.GetFileNameWithoutExtension(foundFile))
            Next
            Label2.Text = "Master Files - " + ListBox1.Items.Count.ToString
        Catch ex As Exception
            AddEvent(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the selected master file read-only, shows its header and every entry in ListView3, and
    ''' lists each entry's data file in ListBox2. It reads only when exactly one master is selected;
    ''' with several selected, ListBox2 and ListView3 keep their earlier content and only the two
    ''' counters below are updated.
    ''' </summary>
    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        Dim nFile, FileCount, i As Int32
        Dim HSTFileSize, entryPosition As Int64
        Dim lvI As ListViewItem
        Try
            If ListBox1.Text <> "" And ListBox1.SelectedItems.Count = 1 Then
                ListBox2.Items.Clear()
                AddEvent("Starting file read - " & TextBox1.Text & "\" & ListBox1.Text & ".hst")
                HSTFileSize = FileLen(TextBox1.Text & "\" & ListBox1.Text & ".hst")
                ' FreeFile supplies an unused number for the legacy file functions; the file is
                ' closed on each exit path below, including the catch.
                nFile = FreeFile()
                FileOpen(nFile, TextBox1.Text & "\" & ListBox1.Text & ".hst", OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
                ' Positions for FileGet are 1-based, so position 1 is the file's first byte.
                FileGet(nFile, MstrHdr, 1)
                ListView3.Items.Clear()
                lvI = New ListViewItem("Title")
                lvI.SubItems.Add(MstrHdr.Title)
                ListView3.Items.Add(lvI)
                lvI = New ListViewItem("ID")
                lvI.SubItems.Add(MstrHdr.ID)
                ListView3.Items.Add(lvI)
                lvI = New ListViewItem("Type")
                lvI.SubItems.Add(MstrHdr.Type)
                ListView3.Items.Add(lvI)
                lvI = New ListViewItem("Version")
                lvI.SubItems.Add(MstrHdr.Version)
                ListView3.Items.Add(lvI)
                lvI = New ListViewItem("Mode")
                lvI.SubItems.Add(CStr(MstrHdr.Mode))
                ListView3.Items.Add(lvI)
                lvI = New ListViewItem("History")
                lvI.SubItems.Add(MstrHdr.History)
                ListView3.Items.Add(lvI)
                lvI = New ListViewItem("Files")
                lvI.SubItems.Add(MstrHdr.nFiles)
                ListView3.Items.Add(lvI)
                lvI = New ListViewItem("Next")
                lvI.SubItems.Add(MstrHdr.usNext)
                ListView3.Items.Add(lvI)
                lvI = New ListViewItem("Addon")
                lvI.SubItems.Add(MstrHdr.Addon)
                ListView3.Items.Add(lvI)

                ' Version 5 entries carry times in seconds, version 6 entries carry 64-bit
                ' FILETIME values; each version is read through its own structure layout.
                Select Case MstrHdr.Version
                    Case 5
                        ' FileCount is the highest array index: the bytes after the master header
                        ' divided by the entry size, minus one, with the '/' result rounded into
                        ' Int32. Example: a 100-byte master header, 300-byte entries and a
                        ' 1000-byte file give 900 / 300 - 1 = 2, an array of three.
                        FileCount = (HSTFileSize - Len(MstrHdr)) / Len(HstHdr2) - 1
                        ReDim HstHdrs2(FileCount)
                        ' Entries are read until end of file rather than counted against
                        ' FileCount; each is fetched by absolute position, the master header
                        ' length plus i entry lengths plus 1 for the 1-based offset.
                        While Not (EOF(nFile))
                            entryPosition = Len(MstrHdr) + Len(HstHdr2) * i + 1
                            FileGet(nFile, HstHdrs2(i), entryPosition)
                            Dim a() As String
                            ' Only the text after the last backslash is listed, cut at its first
                            ' NUL, so ListBox2 names are relative to the data folder in TextBox1.
                            a = Split(HstHdrs2(i).Name, "\")
                            ListBox2.Items.Add(GetProperString(a(UBound(a))))
                            ' Set once per entry, so the sample period box ends up with the last
                            ' entry's period.
                            MaskedTextBox1.Text = FormatSP(HstHdrs2(i).Header.SamplePeriod)

                            lvI = New ListViewItem("-----")
                            lvI.SubItems.Add("-----")
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("Name")
                            lvI.SubItems.Add(HstHdrs2(i).Name)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("ID")
                            lvI.SubItems.Add(HstHdrs2(i).Header.ID)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("Type")
                            lvI.SubItems.Add(HstHdrs2(i).Header.Type)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("Version")
                            lvI.SubItems.Add(HstHdrs2(i).Header.Version)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("StartEvNo")
                            lvI.SubItems.Add(CStr(HstHdrs2(i).Header.StartEvNo))
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("Logname")
                            lvI.SubItems.Add(HstHdrs2(i).Header.LogName)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("Mode")
                            lvI.SubItems.Add(HstHdrs2(i).Header.Mode)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("Area")
                            lvI.SubItems.Add(HstHdrs2(i).Header.Area)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("Priv")
                            lvI.SubItems.Add(HstHdrs2(i).Header.Priv)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("FileType")
                            lvI.SubItems.Add(HstHdrs2(i).Header.FileType)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("SamplePeriod")
                            lvI.SubItems.Add(CStr(HstHdrs2(i).Header.SamplePeriod))
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("EngUnits")
                            lvI.SubItems.Add(HstHdrs2(i).Header.sEngUnits)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("Format")
                            lvI.SubItems.Add(HstHdrs2(i).Header.Format)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("StartTime")
                            ' StartTime and EndTime here count seconds from 1 January 1970;
                            ' DateAdd turns them into a date, shown next to the raw number.
                            lvI.SubItems.Add(CStr(HstHdrs2(i).Header.StartTime) + " (" +
                                             Format(DateAdd(DateInterval.Second, HstHdrs2(i).Header.StartTime, CDate("1/1/1970")), "dd-MM-yyyy HH:mm:ss.fff") + ")")
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("Endtime")
                            lvI.SubItems.Add(CStr(HstHdrs2(i).Header.EndTime) + " (" +
                                             Format(DateAdd(DateInterval.Second, HstHdrs2(i).Header.EndTime, CDate("1/1/1970")), "dd-MM-yyyy HH:mm:ss.fff") + ")")
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("Datalength")
                            lvI.SubItems.Add(HstHdrs2(i).Header.DataLength)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("Filepointer")
                            lvI.SubItems.Add(HstHdrs2(i).Header.FilePointer)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("EndEvNo")
                            lvI.SubItems.Add(HstHdrs2(i).Header.EndEvNo)
                            ListView3.Items.Add(lvI)
                            i += 1
                        End While
                    Case 6
                        ' Same index arithmetic as version 5, using the version 6 entry size.
                        FileCount = (HSTFileSize - Len(MstrHdr)) / Len(HstHdr8) - 1
                        ReDim HstHdrs8(FileCount)
                        While Not (EOF(nFile))
                            entryPosition = Len(MstrHdr) + Len(HstHdr8) * i + 1
                            FileGet(nFile, HstHdrs8(i), entryPosition)
                            Dim a() As String
                            a = Split(HstHdrs8(i).Name, "\")
                            ListBox2.Items.Add(GetProperString(a(UBound(a))))
                            MaskedTextBox1.Text = FormatSP(HstHdrs8(i).Header.SamplePeriod)

                            lvI = New ListViewItem("-----")
                            lvI.SubItems.Add("-----")
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("Name")
                            lvI.SubItems.Add(HstHdrs8(i).Name)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("ID")
                            lvI.SubItems.Add(HstHdrs8(i).Header.ID)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("Type")
                            lvI.SubItems.Add(HstHdrs8(i).Header.Type)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("Version")
                            lvI.SubItems.Add(HstHdrs8(i).Header.Version)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("StartEvNo")
                            lvI.SubItems.Add(CStr(HstHdrs8(i).Header.StartEvNo))
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("Logname")
                            lvI.SubItems.Add(HstHdrs8(i).Header.LogName)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("Mode")
                            lvI.SubItems.Add(HstHdrs8(i).Header.Mode)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("Area")
                            lvI.SubItems.Add(HstHdrs8(i).Header.Area)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("Priv")
                            lvI.SubItems.Add(HstHdrs8(i).Header.Priv)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("FileType")
                            lvI.SubItems.Add(HstHdrs8(i).Header.FileType)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("SamplePeriod")
                            lvI.SubItems.Add(CStr(HstHdrs8(i).Header.SamplePeriod))
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("EngUnits")
                            lvI.SubItems.Add(HstHdrs8(i).Header.sEngUnits)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("Format")
                            lvI.SubItems.Add(HstHdrs8(i).Header.Format)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("StartTime")
                            ' FromFileTimeUtc reads the 64-bit value as 100-nanosecond intervals
                            ' since 1 January 1601 UTC.
                            lvI.SubItems.Add(CStr(HstHdrs8(i).Header.StartTime) + " (" +
                                             Format(DateTime.FromFileTimeUtc(HstHdrs8(i).Header.StartTime), "dd-MM-yyyy HH:mm:ss.fff") + ")")
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("Endtime")
                            lvI.SubItems.Add(CStr(HstHdrs8(i).Header.EndTime) + " (" +
                                             Format(DateTime.FromFileTimeUtc(HstHdrs8(i).Header.EndTime), "dd-MM-yyyy HH:mm:ss.fff") + ")")
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("Datalength")
                            lvI.SubItems.Add(HstHdrs8(i).Header.DataLength)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("Filepointer")
                            lvI.SubItems.Add(HstHdrs8(i).Header.FilePointer)
                            ListView3.Items.Add(lvI)
                            lvI = New ListViewItem("EndEvNo")
                            lvI.SubItems.Add(HstHdrs8(i).Header.EndEvNo)
                            ListView3.Items.Add(lvI)
                            i += 1
                        End While
                    Case Else
                        ' The early exit also skips the count labels and the finished message
                        ' below.
                        MsgBox("Pre-V6 file not supported")
                        FileClose(nFile)
                        Exit Sub
                End Select

                FileClose(nFile)
            End If
        Catch ex As Exception
            AddEvent(ex.Message)
            ' FileClose(0) would close every open file.
            If nFile > 0 Then FileClose(nFile)
        End Try

        ' These run even when the read was skipped or failed, so they always reflect the current
        ' lists.
        Label3.Text = "Data Files - " + ListBox2.Items.Count.ToString
        Label6.Text = "Selected Files - " + ListBox1.SelectedItems.Count.ToString

        AddEvent("Finished file read")
    End Sub

    ''' <summary>
    ''' Decodes the selected data file into lvItems and shows its header in ListView4. The header
    ''' comes from the open file through FileGet, while the samples are taken from a byte copy of
    ''' the whole file through BitConverter.
    ''' </summary>
    Private Sub ListBox2_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBox2.SelectedIndexChanged
        Dim nFile, buffsize, DatHdrSize, TotalSize, TotalSamples As Int32
        Dim i As Int64
        Dim lvI As ListViewItem

        Try
            If ListBox2.Text <> "" Then
                AddEvent("Starting file read - " & TextBox1.Text & "\" & ListBox2.Text)
                ' Zeroing the virtual size first keeps ListView1 from asking for rows while
                ' lvItems is being replaced.
                ListView1.VirtualListSize = 0
                TotalSize = FileLen(TextBox1.Text & "\" & ListBox2.Text)
                nFile = FreeFile()
                Dim filebytes As Byte()
                ' BitConverter indexes this array from 0, whereas FileGet positions on the same
                ' file start at 1; the offsets below add 1 only for FileGet.
                filebytes = File.ReadAllBytes(TextBox1.Text & "\" & ListBox2.Text)
                FileOpen(nFile, TextBox1.Text & "\" & ListBox2.Text, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
                ' The data file layout is chosen by the version of the master file read last in
                ' ListBox1_SelectedIndexChanged, so a master file must be selected first. While
                ' MstrHdr is still empty, neither case matches and no samples are decoded.
                Select Case MstrHdr.Version
                    Case 5
                        FileGet(nFile, DatHdr2, 1)
                        ListView4.Items.Clear()
                        lvI = New ListViewItem("Title")
                        lvI.SubItems.Add(DatHdr2.Title)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("RawZero")
                        lvI.SubItems.Add(DatHdr2.Scales.RawZero)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("RawFull")
                        lvI.SubItems.Add(DatHdr2.Scales.RawFull)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("EngZero")
                        lvI.SubItems.Add(DatHdr2.Scales.EngZero)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("EngFull")
                        lvI.SubItems.Add(DatHdr2.Scales.EngFull)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("ID")
                        lvI.SubItems.Add(DatHdr2.Header.ID)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("Type")
                        lvI.SubItems.Add(DatHdr2.Header.Type)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("Version")
                        lvI.SubItems.Add(DatHdr2.Header.Version)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("StartEvNo")
                        lvI.SubItems.Add(CStr(DatHdr2.Header.StartEvNo))
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("Logname")
                        lvI.SubItems.Add(DatHdr2.Header.LogName)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("Mode")
                        lvI.SubItems.Add(DatHdr2.Header.Mode)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("Area")
                        lvI.SubItems.Add(DatHdr2.Header.Area)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("Priv")
                        lvI.SubItems.Add(DatHdr2.Header.Priv)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("FileType")
                        lvI.SubItems.Add(DatHdr2.Header.FileType)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("SamplePeriod")
                        lvI.SubItems.Add(CStr(DatHdr2.Header.SamplePeriod))
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("EngUnits")
                        lvI.SubItems.Add(DatHdr2.Header.sEngUnits)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("Format")
                        lvI.SubItems.Add(DatHdr2.Header.Format)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("StartTime")
                        lvI.SubItems.Add(CStr(DatHdr2.Header.StartTime) + " (" +
                                         Format(DateAdd(DateInterval.Second, DatHdr2.Header.StartTime, CDate("1/1/1970")), "dd-MM-yyyy HH:mm:ss.fff") + ")")
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("Endtime")
                        lvI.SubItems.Add(CStr(DatHdr2.Header.EndTime) + " (" +
                                         Format(DateAdd(DateInterval.Second, DatHdr2.Header.EndTime, CDate("1/1/1970")), "dd-MM-yyyy HH:mm:ss.fff") + ")")
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("Datalength")
                        lvI.SubItems.Add(DatHdr2.Header.DataLength)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("Filepointer")
                        lvI.SubItems.Add(DatHdr2.Header.FilePointer)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("EndEvNo")
                        lvI.SubItems.Add(DatHdr2.Header.EndEvNo)
                        ListView4.Items.Add(lvI)

                        ' Samples start right after the header, so its length is the offset of
                        ' sample 0.
                        DatHdrSize = Len(DatHdr2)

                        ' FileType 0 is decoded as evenly spaced 16-bit raw values, FileType 4 as
                        ' timestamped event records. Any other type decodes nothing and leaves
                        ' TotalSamples at 0, so the list stays empty.
                        Select Case DatHdr2.Header.FileType
                            Case 0
                                ' Two bytes per sample, with the division rounded into Int32.
                                ' Example: 1000 bytes after a 200-byte header give 400 samples.
                                TotalSamples = (TotalSize - DatHdrSize) / 2
                                ' ReDim to TotalSamples - 1 gives exactly TotalSamples elements;
                                ' zero samples give an empty array.
                                ReDim lvItems(TotalSamples - 1)
                                ListView1.VirtualListSize = TotalSamples

                                Dim startTime As Date = DateAdd(DateInterval.Second, DatHdr2.Header.StartTime, CDate("1/1/1970"))
                                Dim period As Double = DatHdr2.Header.SamplePeriod
                                While i < TotalSamples
                                    ' Times are derived rather than stored: the start time plus i
                                    ' sample periods in milliseconds. Example: a period of 1000
                                    ' and i = 3 give start + 3 s.
                                    Dim sampleTime As Date = startTime.AddMilliseconds(period * i)
                                    Dim raw As Int16 = BitConverter.ToInt16(filebytes, DatHdrSize + i * 2)
                                    ' -32001 and -32002 are reserved codes, shown as text instead
                                    ' of being scaled.
                                    Select Case raw
                                        Case -32001
                                            lvItems(i).Value = "Invalid"
                                        Case -32002
                                            lvItems(i).Value = "Gated"
                                        Case Else
                                            ' Linear scaling that maps raw 0 to EngZero and raw
                                            ' 32000 to EngFull. Example: EngZero 0, EngFull 100
                                            ' and raw 16000 give 50.
                                            Dim avResult As Single = (DatHdr2.Scales.EngFull - DatHdr2.Scales.EngZero) * raw / 32000 + DatHdr2.Scales.EngZero
                                            lvItems(i).Value = CStr(avResult)
                                    End Select

                                    lvItems(i).TS = sampleTime

                                    i += 1
                                End While

                            Case 4
                                Dim evs As SCALEDEVENTSAMPLE
                                ' Len gives the record size; each record holds an Int32 value,
                                ' seconds and milliseconds at byte offsets 0, 4 and 8.
                                buffsize = Len(evs)
                                TotalSamples = (TotalSize - DatHdrSize) / buffsize
                                ReDim lvItems(TotalSamples - 1)
                                ListView1.VirtualListSize = TotalSamples

                                While i < TotalSamples
                                    ' FileGet fills evs from the file, then the three fields are
                                    ' read again from the byte copy at the same record offset;
                                    ' only FileGet needs the +1.
                                    FileGet(nFile, evs, DatHdrSize + i * buffsize + 1)
                                    evs.Value = BitConverter.ToInt32(filebytes, DatHdrSize + i * buffsize)
                                    evs.Time = BitConverter.ToInt32(filebytes, DatHdrSize + i * buffsize + 4)
                                    evs.Milliseconds = BitConverter.ToInt32(filebytes, DatHdrSize + i * buffsize + 8)
                                    ' DateAdd counts whole seconds only, so the milliseconds are
                                    ' added after it.
                                    lvItems(i).TS = DateAdd(DateInterval.Second, evs.Time, CDate("1/1/1970")).AddMilliseconds(evs.Milliseconds)


                                    ' Same reserved codes and scaling as FileType 0, applied to
                                    ' the event's value.
                                    Select Case evs.Value
                                        Case -32001
                                            lvItems(i).Value = "Invalid"
                                        Case -32002
                                            lvItems(i).Value = "Gated"
                                        Case Else
                                            Dim avResult As Single = (DatHdr2.Scales.EngFull - DatHdr2.Scales.EngZero) * evs.Value / 32000 + DatHdr2.Scales.EngZero
                                            lvItems(i).Value = CStr(avResult)
                                    End Select
                                    i += 1
                                End While


                            Case Else

                        End Select
                    Case 6
                        FileGet(nFile, DatHdr8, 1)
                        ListView4.Items.Clear()
                        lvI = New ListViewItem("Title")
                        lvI.SubItems.Add(DatHdr8.Title)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("RawZero")
                        lvI.SubItems.Add(DatHdr8.Scales.RawZero)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("RawFull")
                        lvI.SubItems.Add(DatHdr8.Scales.RawFull)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("EngZero")
                        lvI.SubItems.Add(DatHdr8.Scales.EngZero)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("EngFull")
                        lvI.SubItems.Add(DatHdr8.Scales.EngFull)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("ID")
                        lvI.SubItems.Add(DatHdr8.Header.ID)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("Type")
                        lvI.SubItems.Add(DatHdr8.Header.Type)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("Version")
                        lvI.SubItems.Add(DatHdr8.Header.Version)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("StartEvNo")
                        lvI.SubItems.Add(CStr(DatHdr8.Header.StartEvNo))
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("Logname")
                        lvI.SubItems.Add(DatHdr8.Header.LogName)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("Mode")
                        lvI.SubItems.Add(DatHdr8.Header.Mode)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("Area")
                        lvI.SubItems.Add(DatHdr8.Header.Area)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("Priv")
                        lvI.SubItems.Add(DatHdr8.Header.Priv)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("FileType")
                        lvI.SubItems.Add(DatHdr8.Header.FileType)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("SamplePeriod")
                        lvI.SubItems.Add(CStr(DatHdr8.Header.SamplePeriod))
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("EngUnits")
                        lvI.SubItems.Add(DatHdr8.Header.sEngUnits)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("Format")
                        lvI.SubItems.Add(DatHdr8.Header.Format)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("StartTime")
                        lvI.SubItems.Add(CStr(DatHdr8.Header.StartTime) + " (" +
                                         Format(DateTime.FromFileTimeUtc(DatHdr8.Header.StartTime), "dd-MM-yyyy HH:mm:ss.fff") + ")")
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("Endtime")
                        lvI.SubItems.Add(CStr(DatHdr8.Header.EndTime) + " (" +
                                         Format(DateTime.FromFileTimeUtc(DatHdr8.Header.EndTime), "dd-MM-yyyy HH:mm:ss.fff") + ")")
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("Datalength")
                        lvI.SubItems.Add(DatHdr8.Header.DataLength)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("Filepointer")
                        lvI.SubItems.Add(DatHdr8.Header.FilePointer)
                        ListView4.Items.Add(lvI)
                        lvI = New ListViewItem("EndEvNo")
                        lvI.SubItems.Add(DatHdr8.Header.EndEvNo)
                        ListView4.Items.Add(lvI)

                        DatHdrSize = Len(DatHdr8)

                        Select Case DatHdr8.Header.FileType
                            Case 0
                                ' Eight bytes per sample. Example: 800 bytes after the header give
                                ' 100 samples.
                                TotalSamples = (TotalSize - DatHdrSize) / 8
                                ReDim lvItems(TotalSamples - 1)
                                ListView1.VirtualListSize = TotalSamples
                                Dim lngVal As Int64
                                Dim dblVal As Double

                                Dim startTime As DateTime = DateTime.FromFileTimeUtc(DatHdr8.Header.StartTime)
                                Dim period As Double = DatHdr8.Header.SamplePeriod
                                While i < TotalSamples
                                    ' Same derived timestamps as version 5, counted from a
                                    ' FILETIME start.
                                    Dim sampleTime As DateTime = startTime.AddMilliseconds(i * period)
                                    lngVal = BitConverter.ToInt64(filebytes, DatHdrSize + i * 8)
                                    ' The eight bytes are first compared as a 64-bit integer
                                    ' against the two marker values, and only otherwise
                                    ' reinterpreted as a Double, so a marker is never shown as a
                                    ' number.
                                    Select Case lngVal
                                        Case &HFFFFBBBBL 'Check for invalid
                                            lvItems(i).Value = "Invalid"
                                        Case &HFFFFAAAAL 'Check for gated
                                            lvItems(i).Value = "Gated"
                                        Case Else
                                            dblVal = BitConverter.ToDouble(filebytes, DatHdrSize + i * 8)
                                            lvItems(i).Value = CStr(dblVal)
                                    End Select
                                    lvItems(i).TS = sampleTime
                                    i += 1
                                End While

                            Case 4
                                Dim evs As FLOATEVENTSAMPLE
                                ' Each record holds an 8-byte value at offset 0 and a 64-bit
                                ' FILETIME at offset 8.
                                buffsize = Len(evs)
                                TotalSamples = (TotalSize - DatHdrSize) / buffsize
                                ReDim lvItems(TotalSamples - 1)
                                ListView1.VirtualListSize = TotalSamples
                                Dim lngVal As Int64
                                Dim dblVal As Double
                                While i < TotalSamples
                                    lngVal = BitConverter.ToInt64(filebytes, DatHdrSize + i * buffsize)
                                    Select Case lngVal
                                        Case &HFFFFBBBBL 'Check for invalid
                                            lvItems(i).Value = "Invalid"
                                        Case &HFFFFAAAAL 'Check for gated
                                            lvItems(i).Value = "Gated"
                                        Case Else
                                            dblVal = BitConverter.ToDouble(filebytes, DatHdrSize + i * buffsize)
                                            lvItems(i).Value = CStr(dblVal)
                                    End Select
                                    ' evs serves only as a holder for the time here; no FileGet
                                    ' fills it in this branch.
                                    evs.Time = BitConverter.ToInt64(filebytes, DatHdrSize + i * buffsize + 8)
                                    lvItems(i).TS = DateTime.FromFileTimeUtc(evs.Time)
                                    i += 1
                                End While
                            Case Else

                        End Select
                End Select
                ' Reached only without an exception; the catch below closes the file otherwise.
                FileClose(nFile)
                ' "#,0" adds digit group separators; TotalSamples is still 0 when no branch
                ' decoded anything.
                Label4.Text = "Data - " + TotalSamples.ToString("#,0") + " samples"
                ' Makes ListView1 request its visible rows again from the new lvItems.
                ListView1.Invalidate()
                AddEvent("Finished file read")

            End If

        Catch ex As Exception
            AddEvent(ex.Message)
            ' FileClose(0) would close every open file.
            If nFile > 0 Then FileClose(nFile)
        End Try


    End Sub

    ''' <summary>
    ''' Returns sIn up to its first NUL character, or whole when there is none; an empty string
    ''' comes back unchanged. ASCII encoding gives one byte per character, so the byte index i is
    ''' also the character count for Left. On an exception the message is logged and the result is
    ''' Nothing.
    ''' </summary>
    Private Function GetProperString(ByVal sIn As String) As String
        Dim b() As Byte
        b = System.Text.Encoding.ASCII.GetBytes(sIn)
        Dim LowB, UpB As Integer
        Dim i As Integer
        Try
            LowB = b.GetLowerBound(0)
            UpB = b.GetUpperBound(0)
            For i = LowB To UpB
                If b(i) = 0 Then
                    GetProperString = Strings.Left(sIn, i)
                    Exit Function
                End If
            Next
            GetProperString = sIn
        Catch ex As Exception
            AddEvent(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Builds each visible row on request from lvItems. VirtualListSize is set to 0 before lvItems
    ''' is rebuilt and to its length afterwards, so ItemIndex stays inside the array.
    ''' </summary>
    Private Sub ListView1_RetrieveVirtualItem(ByVal sender As System.Object, ByVal e As System.Windows.Forms.RetrieveVirtualItemEventArgs) Handles ListView1.RetrieveVirtualItem
        Dim lvItem As New ListViewItem(lvItems(e.ItemIndex).TS.ToString("dd-MMM-yyyy HH:mm:ss.fff"))
        lvItem.SubItems.Add(lvItems(e.ItemIndex).Value)
        e.Item = lvItem
    End Sub

    ''' <summary>
    ''' Appends a timestamped line to the event log and scrolls to it. The counter clears the log on
    ''' its 1000th call and restarts at 0 before adding, so the first cycle holds at most 999 lines
    ''' and later ones at most 1000.
    ''' </summary>
    Private Sub AddEvent(ByVal evtInfo As String)
        lvItemCount += 1
        If lvItemCount >= 1000 Then
            ListView2.Items.Clear()
            lvItemCount = 0
        End If
        Dim lvItem As New ListViewItem(Now.ToString("HH:mm:ss.fff"))
        lvItem.SubItems.Add(evtInfo)
        ListView2.Items.Add(lvItem)
        ' Columns are refitted to their content after every entry.
        ListView2.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)
        ListView2.Items(ListView2.Items.Count - 1).EnsureVisible()
    End Sub

    ''' <summary>
    ''' Unlike Start, this compares the folders case-sensitively; Start checks them again ignoring
    ''' case. Choosing an accepted destination enables the Start button.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Try
            FolderBrowserDialog1.ShowDialog()
            If FolderBrowserDialog1.SelectedPath = TextBox1.Text Then
                AddEvent("Destination folder should not be the same as the source folder")
            Else
                TextBox2.Text = FolderBrowserDialog1.SelectedPath
                Button3.Enabled = True
            End If
        Catch ex As Exception
            AddEvent(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The caption doubles as state: "Start" checks the folders and project choice, collects the
    ''' selected master names and starts the worker; any other caption asks the running worker to
    ''' cancel.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button3.Click
        Dim TR As New TrendResizer
        Dim listOfPoints As New System.Text.StringBuilder
        Dim i As Integer = 0

        Try
            If Button3.Text = "Start" Then
                If LCase(TextBox1.Text) <> LCase(TextBox2.Text) Then
                    ' With the checkbox set, a project must be selected in ListBox3; with it
                    ' cleared, this check passes.
                    If (CheckBox1.Checked And ListBox3.Text <> "") Or Not CheckBox1.Checked Then
                        TR.DestDir = TextBox2.Text

                        ' Selection is tested by index so that every selected master is collected,
                        ' one name per line and without extension.
                        While i <= ListBox1.Items.Count - 1
                            LockControls()
                            If ListBox1.GetSelected(i) Then listOfPoints.AppendLine(ListBox1.Items(i))
                            i += 1
                        End While

                        TR.ListOfPoints = listOfPoints.ToString

                        ' The period is taken from the mask text in milliseconds; text that
                        ' SP2Uint cannot parse throws here and is logged by the catch.
                        TR.NewSamplePeriod = SP2Uint(MaskedTextBox1.Text)
                        TR.SourceDir = TextBox1.Text
                        TR.UpdateDBF = CheckBox1.Checked
                        ' The Trend.dbf data from the last project read goes along even when
                        ' UpdateDBF is False, and is Nothing if no project was read.
                        TR.DB3Trends = DB3Trends
                        TR.DB3FieldHdr = DB3FieldHdr
                        TR.Db3FileHdr = Db3FileHdr

                        ' TR arrives in DoWork as e.Argument. The caption changes only after the
                        ' worker has started, so a failed start leaves "Start".
                        BackgroundWorker1.RunWorkerAsync(TR)
                        Button3.Text = "Stop"
                    Else
                        AddEvent("Select the correct Citect project before resizing or uncheck the checkbox")
                    End If
                Else
                    AddEvent("Destination folder should not be the same as the source folder")
                End If
            Else
                ' CancelAsync only raises a request; RunWorkerCompleted restores the caption and
                ' the controls once the worker has ended.
                BackgroundWorker1.CancelAsync()
            End If
        Catch ex As Exception
            AddEvent(ex.Message)
            ' The worker did not start, so RunWorkerCompleted will not unlock the controls.
            UnLockControls()
        End Try
    End Sub

    ''' <summary>
    ''' Writes a header row of SAMPLE's public field names, then one row per sample. Values go
    ''' through Convert.ToString, a value holding a comma, such as a decimal comma, is quoted, and an
    ''' empty sequence yields only the header row.
    ''' </summary>
    Private Function SamplesToCSV(ByVal samples As IEnumerable(Of SAMPLE)) As String
        Dim csv As New StringBuilder()
        ' Get the fields of type SAMPLE
        Dim fields() = GetType(SAMPLE).GetFields()

        Dim row As String
        Dim fld As System.Reflection.FieldInfo
        Dim smp As SAMPLE
        Dim fieldvalue As System.Reflection.FieldInfo

        ' Write comma delimited header of members in SAMPLE structure
        For Each fld In fields
            csv.Append(fld.Name)
            csv.Append(",")
        Next
        ' Drops the comma after the last field name before ending the header row.
        csv.Remove(csv.Length - 1, 1)
        csv.AppendLine("")

        ' Loop through samples array and write values
        For Each smp In samples
            For Each fieldvalue In fields
                ' Header and rows walk the same fields array, so each value stays under its column
                ' name whatever order GetFields returns.
                row = Convert.ToString(fieldvalue.GetValue(smp))
                If row.Contains(",") Then row = """" & row & """"
                csv.Append(row)
                csv.Append(",")
            Next
            csv.Remove(csv.Length - 1, 1)
            csv.AppendLine("")
        Next

        Return csv.ToString()
    End Function

    ''' <summary>
    ''' Exports whatever lvItems holds, which is the data file decoded last, to the selected data
    ''' file's name plus ".csv" in the destination folder; File.WriteAllText replaces an existing
    ''' file of that name.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Dim csv As String

        Try
            If ListBox2.Text <> "" Then
                If TextBox2.Text <> "" Then
                    AddEvent("Converting items to CSV format")
                    csv = SamplesToCSV(lvItems)

                    AddEvent("Writing to file " & TextBox2.Text & "\" & ListBox2.Text & ".csv")
                    File.WriteAllText(TextBox2.Text & "\" & ListBox2.Text & ".csv", csv)

                    AddEvent("Done")
                Else
                    AddEvent("Destination folder should be selected first")
                End If
            End If
        Catch ex As Exception
            AddEvent(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Checking enables the project list; unchecking leaves it enabled and any Trend.dbf data
    ''' already loaded stays in place.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CheckBox1.CheckedChanged
        If CheckBox1.Checked Then
            AddEvent("If you get file read errors, close Citect & try again")
            ListBox3.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Disables the inputs that choose folders, files and period while the worker runs; Button3 is
    ''' not touched, so it remains usable for stopping the run.
    ''' </summary>
    Private Sub LockControls()
        Button1.Enabled = False
        Button2.Enabled = False
        Button4.Enabled = False
        ListBox1.Enabled = False
        ListBox2.Enabled = False
        MaskedTextBox1.Enabled = False
    End Sub

    ''' <summary>
    ''' Re-enables exactly the controls LockControls disables.
    ''' </summary>
    Private Sub UnLockControls()
        Button1.Enabled = True
        Button2.Enabled = True
        Button4.Enabled = True
        ListBox1.Enabled = True
        ListBox2.Enabled = True
        MaskedTextBox1.Enabled = True
    End Sub

    ''' <summary>
    ''' Reads the selected project's Trend.dbf in this order: a file header, FieldHdrCount field
    ''' headers, two bytes kept in DB3FileAlignment, then Records rows of RecordSize bytes starting
    ''' at HeaderSize.
    ''' </summary>
    Private Sub ListBox3_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ListBox3.SelectedIndexChanged
        Dim file, FileHdrSize, FieldHdrCount, FieldHdrSize, i As Integer

        Try
            If ListBox3.SelectedItems.Count = 1 Then
                AddEvent("Please wait. Getting trend info from project - " + ListBox3.Text)

                FileHdrSize = Len(Db3FileHdr)
                FieldHdrSize = Len(DB3FieldHdrTemp)

                ' A file no larger than its own header is rejected before it is opened.
                If FileLen(UserDir + "\" + ListBox3.Text + "\Trend.dbf") > FileHdrSize Then
                    file = FreeFile()
                    FileOpen(file, UserDir + "\" + ListBox3.Text + "\Trend.dbf", OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)

                    FileGet(file, Db3FileHdr, 1)
                    ' HeaderSize covers the file header, the field headers and any bytes after
                    ' them. The division is rounded to an Integer, so a short remainder drops out.
                    ' Example: FileHdrSize 32, FieldHdrSize 32 and HeaderSize 97 give 2.03, so 2.
                    FieldHdrCount = (Db3FileHdr.HeaderSize - FileHdrSize) / FieldHdrSize

                    ' A count that rounds to zero or below reads nothing more, but the size check
                    ' after closing still runs.
                    If FieldHdrCount > 0 Then
                        ReDim DB3FieldHdr(FieldHdrCount - 1)
                        ' Records sets the number of record slots; zero records give an empty
                        ' array.
                        ReDim DB3Trends(Db3FileHdr.Records - 1)

                        While i < FieldHdrCount
                            ' Field headers sit back to back right after the file header; +1
                            ' converts to FileGet's 1-based position.
                            FileGet(file, DB3FieldHdr(i), FileHdrSize + FieldHdrSize * i + 1)
                            i += 1
                        End While

                        ' The string is given a two-character length before the read, and the
                        ' reused counter is reset after it.
                        DB3FileAlignment = Space(2)
                        FileGet(file, DB3FileAlignment, FileHdrSize + FieldHdrSize * FieldHdrCount + 1, False)

                        i = 0
                        While i < Db3FileHdr.Records
                            ' Records are located from HeaderSize and RecordSize apart,
                            ' independent of the alignment bytes read above.
                            FileGet(file, DB3Trends(i), Db3FileHdr.HeaderSize + Db3FileHdr.RecordSize * i + 1)
                            i += 1
                        End While
                    Else
                        AddEvent("Could not read Trend.dbf successfully")
                    End If
                    FileClose(file)

                    ' The expected length is the header plus all records plus one more byte.
                    ' Example: HeaderSize 97, RecordSize 50 and 10 records expect 598 bytes. The
                    ' logged count is i, which equals Records after a full read.
                    If FileLen(UserDir + "\" + ListBox3.Text + "\Trend.dbf") = Db3FileHdr.HeaderSize + Db3FileHdr.RecordSize * Db3FileHdr.Records + 1 Then
                        AddEvent("Found & read " + i.ToString + " trend records")
                    Else
                        AddEvent("Unknown format of Trend.dbf (Size mismatch). Cannot proceed.")
                    End If
                Else
                    AddEvent("Unknown format of Trend.dbf (Size too small). Cannot proceed.")
                End If

            End If
        Catch ex As Exception
            AddEvent(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a worker thread, so form controls must not be touched from here; TRHandler gets the
    ''' worker and the event args, and anything it passes to ReportProgress arrives in
    ''' ProgressChanged.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Dim worker As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)
        Dim TR As TrendResizer = CType(e.Argument, TrendResizer)

        TR.TRHandler(worker, e)
    End Sub

    ''' <summary>
    ''' ProgressChanged runs on the UI thread, so AddEvent can update the log; UserState must be a
    ''' TrendResizer.CurrentEvent or the cast throws.
    ''' </summary>
    Private Sub BackgroundWorker1_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        Dim EvtInfo As TrendResizer.CurrentEvent = CType(e.UserState, TrendResizer.CurrentEvent)

        AddEvent(EvtInfo.EvtString)
    End Sub

    ''' <summary>
    ''' Runs after normal completion, cancellation or an exception in DoWork alike. An exception's
    ''' message is logged in place of "Done".
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        UnLockControls()
        If e.Error IsNot Nothing Then
            AddEvent(e.Error.Message)
        Else
            ' A cancelled run also arrives here without an error, so it is logged as Done as well.
            AddEvent("Done")
        End If
        Button3.Text = "Start"
    End Sub

    ''' <summary>
    ''' Fires when a typed character does not fit the mask.
    ''' </summary>
    Private Sub MaskedTextBox1_MaskInputRejected(sender As Object, e As System.Windows.Forms.MaskInputRejectedEventArgs) Handles MaskedTextBox1.MaskInputRejected
        AddEvent("Entered character not allowed")
    End Sub


    ''' <summary>
    ''' Converts a sample period in milliseconds to "hh:mm:ss.fff" for the mask. Below one second
    ''' the milliseconds are kept (250 gives "00:00:00.250"); from one second on they are dropped
    ''' (90500 gives "00:01:30.000"). An exception leaves the result Nothing. The mask's culture is
    ''' the invariant one, so its separators are ":" and "." whatever the system's culture.
    ''' </summary>
    Private Function FormatSP(ByVal InSP As UInt32) As String
        Dim OutSP, hh, mm, ss As UInt32
        Try
            If InSP < 1000 Then
                FormatSP = "00:00:00." + Format(InSP, "000")
            Else
                ' Integer division drops the milliseconds, then hours and minutes are taken off in
                ' turn. Example: 3725000 ms gives 3725 s, hh 1, remainder 125, mm 2 and ss 5, so
                ' "01:02:05.000". A period of 100 hours or more prints three-digit hours.
                OutSP = InSP \ 1000
                hh = OutSP \ 3600
                OutSP -= (3600 * hh)
                mm = OutSP \ 60
                OutSP -= (60 * mm)
                ss = OutSP
                FormatSP = Format(hh, "00") + ":" + Format(mm, "00") + ":" + Format(ss, "00") + ".000"
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Inverse of FormatSP: parses "hh:mm:ss.fff" into milliseconds and, like FormatSP, counts the
    ''' milliseconds only when the whole-seconds part is zero. Example: "00:00:00.250" gives 250 and
    ''' "00:01:30.500" gives 90000. Text with fewer than two colons, or no dot after the last colon,
    ''' throws.
    ''' </summary>
    Private Function SP2Uint(ByVal InSP As String) As UInt32
        Dim parts() As String
        Dim secondParts() As String
        parts = Split(InSP, ":")
        secondParts = Split(parts(2), ".")
        Dim wholeSeconds As UInt32 = CUInt(parts(0)) * 3600 + CUInt(parts(1)) * 60 + CUInt(secondParts(0))
        ' The function's name first holds the millisecond part and is zeroed when there are whole
        ' seconds.
        SP2Uint = CUInt(secondParts(1))
        If wholeSeconds > 0 Then SP2Uint = 0
        Return wholeSeconds * 1000 + SP2Uint
    End Function


End Class
