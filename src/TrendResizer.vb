Imports System.IO
Imports System.ComponentModel

''' <summary>
''' Resizes periodic trends to a new sample period on BackgroundWorker1. Each master file named in
''' ListOfPoints is read from SourceDir, and the master and data files are written to DestDir with
''' the same time span at NewSamplePeriod. With UpdateDBF the project's Trend.dbf, read by Form1,
''' gets the new period for the resized trends and is written to DestDir. Every message goes to the
''' form through the worker's ReportProgress.
''' </summary>
Public Class TrendResizer
    Public SourceDir As String
    Public DestDir As String
    ''' <summary>
    ''' Master file names without ".hst", one a line.
    ''' </summary>
    Public ListOfPoints As String
    ''' <summary>
    ''' In milliseconds.
    ''' </summary>
    Public NewSamplePeriod As UInt32
    Public UpdateDBF As Boolean
    Public DB3Trends() As TRENDRECORD
    Public DB3FieldHdr() As DB3FIELDHEADER
    Public Db3FileHdr As DB3FILEHEADER

    ''' <summary>
    ''' A message for the form's log, handed over as the UserState of ReportProgress.
    ''' </summary>
    Public Class CurrentEvent
        Public EvtString As String
    End Class

    Private worker As BackgroundWorker
    Private percent As Integer
    ''' <summary>
    ''' LogNames of the resized trends in upper case, matched against Trend.dbf's NAME field.
    ''' </summary>
    Private resizedNames As New List(Of String)

    Public Sub TRHandler(ByVal worker As BackgroundWorker, ByVal e As DoWorkEventArgs)
        Dim names() As String = ListOfPoints.Split(New Char() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Me.worker = worker

        For i As Integer = 0 To names.Length - 1
            percent = i * 100 \ names.Length
            If worker.CancellationPending Then
                e.Cancel = True
                Report("Resizing stopped before " & names(i))
                Return
            End If
            Report("Resizing trend " & names(i))
            Try
                ResizeTrend(names(i))
            Catch ex As Exception
                Report(names(i) & ": " & ex.Message)
            End Try
        Next

        percent = 100
        If UpdateDBF Then
            If DB3Trends Is Nothing Then
                Report("No project's Trend.dbf was read, so Trend.dbf was not updated")
            Else
                UpdateTrendDbf()
            End If
        End If
    End Sub

    Private Sub Report(ByVal evtString As String)
        Dim evt As New CurrentEvent
        evt.EvtString = evtString
        worker.ReportProgress(percent, evt)
    End Sub

    ''' <summary>
    ''' Reads SourceDir\name.hst and every data file it lists, and writes them resized to DestDir.
    ''' </summary>
    Private Sub ResizeTrend(ByVal name As String)
        Dim mstrHdr As MASTERHEADER
        Dim nFile As Integer = FreeFile()
        FileOpen(nFile, SourceDir & "\" & name & ".hst", OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
        FileGet(nFile, mstrHdr, 1)

        Select Case mstrHdr.Version
            Case 5
                Dim hstHdrs As New List(Of HSTFILEHEADER2)
                Dim hstHdr As HSTFILEHEADER2
                Dim datHdr As DATAFILEHEADER2
                While Not EOF(nFile)
                    FileGet(nFile, hstHdr, Len(mstrHdr) + Len(hstHdr) * hstHdrs.Count + 1)
                    hstHdrs.Add(hstHdr)
                End While
                FileClose(nFile)
                If hstHdrs.Exists(Function(h) h.Header.FileType <> 0) Then
                    Report(name & " is an event trend and cannot be resized")
                    Return
                End If

                For i As Integer = 0 To hstHdrs.Count - 1
                    hstHdr = hstHdrs(i)
                    Dim dataName As String = DataFileName(hstHdr.Name)
                    Dim P As Int64 = hstHdr.Header.SamplePeriod
                    nFile = FreeFile()
                    FileOpen(nFile, SourceDir & "\" & dataName, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
                    FileGet(nFile, datHdr, 1)
                    FileClose(nFile)
                    Dim samples() As Byte = ResizedSamples(dataName, Len(datHdr), 2, P)
                    SetNewPeriod(datHdr.Header, P, samples.Length \ 2)
                    SetNewPeriod(hstHdr.Header, P, samples.Length \ 2)
                    WriteDataFile(dataName, datHdr, samples)
                    hstHdrs(i) = hstHdr
                    resizedNames.Add(UCase(Trim(Split(hstHdr.Header.LogName, vbNullChar)(0))))
                Next
                WriteMasterFile(name, mstrHdr, hstHdrs.ToArray)

            Case 6
                Dim hstHdrs As New List(Of HSTFILEHEADER8)
                Dim hstHdr As HSTFILEHEADER8
                Dim datHdr As DATAFILEHEADER8
                While Not EOF(nFile)
                    FileGet(nFile, hstHdr, Len(mstrHdr) + Len(hstHdr) * hstHdrs.Count + 1)
                    hstHdrs.Add(hstHdr)
                End While
                FileClose(nFile)
                If hstHdrs.Exists(Function(h) h.Header.FileType <> 0) Then
                    Report(name & " is an event trend and cannot be resized")
                    Return
                End If

                For i As Integer = 0 To hstHdrs.Count - 1
                    hstHdr = hstHdrs(i)
                    Dim dataName As String = DataFileName(hstHdr.Name)
                    Dim P As Int64 = hstHdr.Header.SamplePeriod
                    nFile = FreeFile()
                    FileOpen(nFile, SourceDir & "\" & dataName, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
                    FileGet(nFile, datHdr, 1)
                    FileClose(nFile)
                    Dim samples() As Byte = ResizedSamples(dataName, Len(datHdr), 8, P)
                    SetNewPeriod(datHdr.Header, P, samples.Length \ 8)
                    SetNewPeriod(hstHdr.Header, P, samples.Length \ 8)
                    WriteDataFile(dataName, datHdr, samples)
                    hstHdrs(i) = hstHdr
                    resizedNames.Add(UCase(Trim(Split(hstHdr.Header.LogName, vbNullChar)(0))))
                Next
                WriteMasterFile(name, mstrHdr, hstHdrs.ToArray)

            Case Else
                FileClose(nFile)
                Report(name & ": version " & mstrHdr.Version & " is not supported")
        End Select
    End Sub

    ''' <summary>
    ''' The data file's name is the last part of the path in the master file, cut at the first NUL.
    ''' </summary>
    Private Function DataFileName(ByVal hstName As String) As String
        Dim a() As String = Split(Split(hstName, vbNullChar)(0), "\")
        Return a(UBound(a))
    End Function

    ''' <summary>
    ''' The samples of SourceDir\dataName after its header, resampled so that they span the same
    ''' time at NewSamplePeriod: new sample j is old sample j x Q \ P, its bytes copied as they are.
    ''' </summary>
    Private Function ResizedSamples(ByVal dataName As String, ByVal headerSize As Integer, ByVal sampleSize As Integer, ByVal P As Int64) As Byte()
        Dim old() As Byte = File.ReadAllBytes(SourceDir & "\" & dataName)
        Dim Q As Int64 = NewSamplePeriod
        Dim M As Int64 = ((old.Length - headerSize) \ sampleSize) * P \ Q
        Dim samples(CInt(M * sampleSize) - 1) As Byte
        For j As Int64 = 0 To M - 1
            Array.Copy(old, headerSize + (j * Q \ P) * sampleSize, samples, j * sampleSize, sampleSize)
        Next
        Return samples
    End Function

    Private Sub SetNewPeriod(ByRef hdr As HEADER2, ByVal P As Int64, ByVal M As Int32)
        hdr.FilePointer = hdr.FilePointer * P \ NewSamplePeriod
        hdr.SamplePeriod = NewSamplePeriod
        hdr.DataLength = M
    End Sub

    Private Sub SetNewPeriod(ByRef hdr As HEADER8, ByVal P As Int64, ByVal M As Int32)
        hdr.FilePointer = hdr.FilePointer * P \ NewSamplePeriod
        hdr.SamplePeriod = NewSamplePeriod
        hdr.DataLength = M
    End Sub

    ''' <summary>
    ''' Opens DestDir\fileName for writing, replacing any file of that name: Binary mode alone
    ''' would leave the end of a longer old file.
    ''' </summary>
    Private Function CreateDestFile(ByVal fileName As String) As Integer
        Dim nFile As Integer = FreeFile()
        File.Delete(DestDir & "\" & fileName)
        FileOpen(nFile, DestDir & "\" & fileName, OpenMode.Binary, OpenAccess.Write)
        Return nFile
    End Function

    Private Sub WriteDataFile(ByVal dataName As String, ByVal datHdr As ValueType, ByVal samples() As Byte)
        Dim nFile As Integer = CreateDestFile(dataName)
        FilePut(nFile, datHdr, 1)
        FileClose(nFile)
        FileIO.FileSystem.WriteAllBytes(DestDir & "\" & dataName, samples, True)
    End Sub

    Private Sub WriteMasterFile(ByVal name As String, ByVal mstrHdr As MASTERHEADER, ByVal hstHdrs As Array)
        Dim nFile As Integer = CreateDestFile(name & ".hst")
        FilePut(nFile, mstrHdr, 1)
        For Each hstHdr As ValueType In hstHdrs
            FilePut(nFile, hstHdr)
        Next
        FileClose(nFile)
    End Sub

    ''' <summary>
    ''' Sets SAMPLEPER to the new period as hh:mm:ss.fff in the records whose NAME is a resized
    ''' trend's LogName, and writes the whole Trend.dbf to DestDir. A field starts at 1 + the lengths
    ''' of the fields before it, the deletion flag being first.
    ''' </summary>
    Private Sub UpdateTrendDbf()
        Dim nameStart, nameLength, periodStart, periodLength As Integer
        Dim fieldStart As Integer = 2
        For Each fieldHdr As DB3FIELDHEADER In DB3FieldHdr
            Select Case UCase(Trim(Split(fieldHdr.Name, vbNullChar)(0)))
                Case "NAME"
                    nameStart = fieldStart
                    nameLength = fieldHdr.Length
                Case "SAMPLEPER"
                    periodStart = fieldStart
                    periodLength = fieldHdr.Length
            End Select
            fieldStart += fieldHdr.Length
        Next

        Dim Q As UInt32 = NewSamplePeriod
        Dim period As String = String.Format("{0:00}:{1:00}:{2:00}.{3:000}", Q \ 3600000, Q \ 60000 Mod 60, Q \ 1000 Mod 60, Q Mod 1000)
        Dim changed As Integer
        For i As Integer = 0 To DB3Trends.Length - 1
            If resizedNames.Contains(UCase(Trim(Mid(DB3Trends(i).Record, nameStart, nameLength)))) Then
                Mid(DB3Trends(i).Record, periodStart, periodLength) = LSet(period, periodLength)
                changed += 1
            End If
        Next

        Dim nFile As Integer = CreateDestFile("Trend.dbf")
        FilePut(nFile, Db3FileHdr, 1)
        For Each fieldHdr As DB3FIELDHEADER In DB3FieldHdr
            FilePut(nFile, fieldHdr)
        Next
        FilePut(nFile, CByte(&HD))
        For i As Integer = 0 To DB3Trends.Length - 1
            FilePut(nFile, Left(DB3Trends(i).Record, Db3FileHdr.RecordSize), Db3FileHdr.HeaderSize + Db3FileHdr.RecordSize * i + 1)
        Next
        FilePut(nFile, CByte(&H1A), Db3FileHdr.HeaderSize + Db3FileHdr.RecordSize * DB3Trends.Length + 1)
        FileClose(nFile)
        Report("Trend.dbf written to " & DestDir & " with " & changed & " trend records changed")
    End Sub
End Class
