''' <summary>
''' Layouts of Citect's trend files (versions 5 and 6) and of dBase III's Trend.dbf. FileGet and
''' FilePut in Binary mode read and write the fields in this order with no gaps, so every field of
''' the file is declared here, padding included, and Len() of each Structure is its size on disk.
''' </summary>
Public Structure MASTERHEADER
    <VBFixedString(128)> Public Title As String
    <VBFixedString(8)> Public ID As String
    Public Type As Int16
    Public Version As Int16
    <VBFixedString(4)> Public Padding1 As String
    Public Mode As Int32
    Public History As Int16
    Public nFiles As Int16
    Public usNext As Int16
    Public Addon As Int16
    <VBFixedString(20)> Public Padding2 As String
End Structure

''' <summary>
''' Raw and engineering ranges of a data file's samples, the same in both versions.
''' </summary>
Public Structure SCALES
    Public RawZero As Single
    Public RawFull As Single
    Public EngZero As Single
    Public EngFull As Single
End Structure

''' <summary>
''' Version 5 header, 144 bytes. Times are seconds since 1970-01-01.
''' </summary>
Public Structure HEADER2
    <VBFixedString(8)> Public ID As String
    Public Type As Int16
    Public Version As Int16
    Public StartEvNo As Int32
    <VBFixedString(80)> Public LogName As String
    Public Mode As Int32
    Public Area As Int16
    Public Priv As Int16
    Public FileType As Int16
    Public SamplePeriod As Int32
    <VBFixedString(8)> Public sEngUnits As String
    Public Format As Int32
    Public StartTime As Int32
    Public EndTime As Int32
    Public DataLength As Int32
    Public FilePointer As Int32
    Public EndEvNo As Int32
    <VBFixedString(2)> Public Padding1 As String
End Structure

''' <summary>
''' Version 6 header, 176 bytes. Times are FILETIME values in UTC.
''' </summary>
Public Structure HEADER8
    <VBFixedString(8)> Public ID As String
    Public Type As Int16
    Public Version As Int16
    Public StartEvNo As Int64
    <VBFixedString(12)> Public Padding1 As String
    <VBFixedString(80)> Public LogName As String
    Public Mode As Int32
    Public Area As Int16
    Public Priv As Int16
    Public FileType As Int16
    Public SamplePeriod As Int32
    <VBFixedString(8)> Public sEngUnits As String
    Public Format As Int32
    Public StartTime As Int64
    Public EndTime As Int64
    Public DataLength As Int32
    Public FilePointer As Int32
    Public EndEvNo As Int64
    <VBFixedString(6)> Public Padding2 As String
End Structure

''' <summary>
''' A master file's entry for one version 5 data file; Name is the data file's full path.
''' </summary>
Public Structure HSTFILEHEADER2
    <VBFixedString(144)> Public Name As String
    Public Header As HEADER2
End Structure

Public Structure HSTFILEHEADER8
    <VBFixedString(272)> Public Name As String
    Public Header As HEADER8
End Structure

''' <summary>
''' The header at the start of a version 5 data file; the samples follow it.
''' </summary>
Public Structure DATAFILEHEADER2
    <VBFixedString(112)> Public Title As String
    Public Scales As SCALES
    Public Header As HEADER2
End Structure

Public Structure DATAFILEHEADER8
    <VBFixedString(112)> Public Title As String
    Public Scales As SCALES
    Public Header As HEADER8
End Structure

''' <summary>
''' Version 5 event sample: a raw value and its time in seconds since 1970 plus milliseconds.
''' </summary>
Public Structure SCALEDEVENTSAMPLE
    Public Value As Int32
    Public Time As Int32
    Public Milliseconds As Int32
End Structure

''' <summary>
''' Version 6 event sample: the value and its FILETIME.
''' </summary>
Public Structure FLOATEVENTSAMPLE
    Public Value As Double
    Public Time As Int64
End Structure

''' <summary>
''' One decoded sample as shown in ListView1. The CSV export writes its header from the order of
''' these public fields.
''' </summary>
Public Structure SAMPLE
    Public TS As Date
    Public Value As String
End Structure

''' <summary>
''' dBase III file header, 32 bytes. The date of the last update is YY, MM, DD.
''' </summary>
Public Structure DB3FILEHEADER
    Public Version As Byte
    Public UpdateYY As Byte
    Public UpdateMM As Byte
    Public UpdateDD As Byte
    Public Records As Int32
    Public HeaderSize As Int16
    Public RecordSize As Int16
    <VBFixedString(20)> Public Reserved As String
End Structure

''' <summary>
''' dBase III field header, 32 bytes. Name is padded with NULs.
''' </summary>
Public Structure DB3FIELDHEADER
    <VBFixedString(11)> Public Name As String
    <VBFixedString(1)> Public FieldType As String
    Public Address As Int32
    Public Length As Byte
    Public Decimals As Byte
    <VBFixedString(14)> Public Reserved As String
End Structure

''' <summary>
''' One Trend.dbf record as it stands in the file: the deletion flag, then the fields in the order
''' of the field headers. 4000 chars is dBase III's largest record; only the first RecordSize chars
''' belong to the record.
''' </summary>
Public Structure TRENDRECORD
    <VBFixedString(4000)> Public Record As String
End Structure
