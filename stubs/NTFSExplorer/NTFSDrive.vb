' Stand-in for the NTFSExplorer library, a separate licensed product that can't be had here. It reads an NTFS volume's
' boot sector, BIOS parameter block and MFT records from the volume's own bytes; its licence server always refuses.
Public Class NTFSDrive

    ''' <summary>What went wrong opening or reading the volume.</summary>
    Public Errors As New List(Of String)
    Public BootSector As BootSector
    Public BPD As BPD
    Private path As String

    ''' <summary>
    ''' Opens volume <paramref name="drive"/>: the image or device that the environment variable NTFS_VOLUME_(letter) names,
    ''' else the raw volume \\.\(letter):.
    ''' </summary>
    Public Sub New(ByVal drive As String)
        path = Environment.GetEnvironmentVariable("NTFS_VOLUME_" & drive.ToUpperInvariant())
        If String.IsNullOrEmpty(path) Then path = "\\.\" & drive & ":"
        Dim sector0 As Byte() = ReadBytes(0, 512)
        If sector0 Is Nothing Then Exit Sub
        BootSector = New BootSector With {.Data = sector0}
        If BootSector.OEMID = "NTFS    " Then
            BPD = New BPD With {.Data = sector0}
        Else
            Errors.Add("Volume " & drive & " (" & path & ") is not NTFS: its OEM ID is """ & BootSector.OEMID & """")
        End If
    End Sub

    ''' <summary>The library's licence activation. There is no licence server here: activation is always refused.</summary>
    Public Sub Activate()
        MsgBox("Licence activation was refused by the licence server.", MsgBoxStyle.Exclamation)
    End Sub

    ''' <summary>Record <paramref name="number"/> of $MFT with its fixups applied; Nothing where it can't be had.</summary>
    Public Function GetMFTRecord(ByVal number As ULong) As MFR
        If BPD Is Nothing Then Return Nothing
        Dim mft As ULong = BPD.MFTCluster * BPD.ClusterSize
        Dim size As ULong = BPD.RecordSize
        If mft >= BPD.VolumeSize OrElse number >= (BPD.VolumeSize - mft) \ size Then Return Nothing
        Dim record As Byte() = ReadBytes(mft + number * size, CInt(size))
        If record Is Nothing OrElse Text.Encoding.ASCII.GetString(record, 0, 4) <> "FILE" Then Return Nothing
        ' The last two bytes of each 512-byte stride stand in the update sequence array.
        Dim usa As Integer = BitConverter.ToUInt16(record, 4)
        For i As Integer = 1 To BitConverter.ToUInt16(record, 6) - 1
            record(i * 512 - 2) = record(usa + 2 * i)
            record(i * 512 - 1) = record(usa + 2 * i + 1)
        Next
        Return New MFR(record)
    End Function

    Private Function ReadBytes(ByVal offset As ULong, ByVal count As Integer) As Byte()
        Try
            Using volume As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                volume.Position = CLng(offset)
                Dim bytes(count - 1) As Byte
                If volume.Read(bytes, 0, count) = count Then Return bytes
                Errors.Add(path & " ends before byte " & (offset + CULng(count)))
            End Using
        Catch ex As Exception
            Errors.Add("Can't read " & path & ": " & ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>An MFT record: its header and its attributes in record order.</summary>
    Public Class MFR
        Public MFRHeader As RecordHeader
        Public colAttributes As New List(Of AttributeInformation)

        Friend Sub New(ByVal record As Byte())
            MFRHeader = New RecordHeader With {.Data = record}
            Dim pos As Integer = MFRHeader.U16(&H14)
            Do While BitConverter.ToUInt32(record, pos) <> &HFFFFFFFFUI
                Dim header As New AttributeHeader With {.Data = record, .Start = pos}
                Dim attribute As AttributeInformation
                Select Case header.U32(0)
                    Case &H10 : attribute = New StandardInformation
                    Case &H30 : attribute = New NameInformation
                    Case &H60 : attribute = New VolumeNameInformation
                    Case &H70 : attribute = New VolumeInformation
                    Case &H80 : attribute = New DataInformation
                    Case &H90 : attribute = New RootIndexInformation
                    Case &HA0 : attribute = New IndexAllocation
                    Case &HB0 : attribute = New BitmapInformation
                    Case &H100 : attribute = New UtilityStreamInformation
                    Case Else : attribute = New AttributeInformation
                End Select
                attribute.AttributeHeader = header
                attribute.Data = record
                attribute.Start = pos + header.U16(&H14)
                colAttributes.Add(attribute)
                pos += CInt(header.U32(4))
            Loop
        End Sub
    End Class

    ''' <summary>An attribute of an MFT record; Start is where a resident attribute's content begins.</summary>
    Public Class AttributeInformation
        Inherits DiskStructure
        Public AttributeHeader As AttributeHeader

        Friend Function Times(ByVal o As Integer) As String
            Return Line("Created", Time(o)) & Line("Modified", Time(o + 8)) & Line("MFT changed", Time(o + 16)) & Line("Read", Time(o + 24))
        End Function

        Public Overrides Function ToString() As String
            Return AttributeHeader.ToString
        End Function
    End Class

    Public Class StandardInformation
        Inherits AttributeInformation
        Public Overrides Function ToString() As String
            Return MyBase.ToString & Times(0) & Line("File attributes", "0x" & Hex(U32(32)))
        End Function
    End Class

    Public Class NameInformation
        Inherits AttributeInformation
        Public Overrides Function ToString() As String
            Return MyBase.ToString & Line("Parent record", (U64(0) And &HFFFFFFFFFFFFUL) & ", sequence " & (U64(0) >> 48)) & Times(8) &
                Line("Allocated size", U64(40)) & Line("Real size", U64(48)) & Line("Flags", "0x" & Hex(U32(56))) &
                Line("Namespace", Choose(U8(65) + 1, "POSIX", "Win32", "DOS", "Win32 & DOS")) & Line("Name", Unicode(66, U8(64)))
        End Function
    End Class

    Public Class VolumeNameInformation
        Inherits AttributeInformation
        Public Overrides Function ToString() As String
            Return MyBase.ToString & Line("Volume name", Unicode(0, CInt(AttributeHeader.U32(&H10)) \ 2))
        End Function
    End Class

    Public Class VolumeInformation
        Inherits AttributeInformation
        Public Overrides Function ToString() As String
            Return MyBase.ToString & Line("Version", U8(8) & "." & U8(9)) & Line("Flags", "0x" & Hex(U16(10)))
        End Function
    End Class

    Public Class DataInformation
        Inherits AttributeInformation
    End Class

    Public Class RootIndexInformation
        Inherits AttributeInformation
        Public Overrides Function ToString() As String
            Return MyBase.ToString & Line("Indexed attribute type", "0x" & Hex(U32(0))) & Line("Collation rule", U32(4)) &
                Line("Index block size", U32(8)) & Line("Clusters per index block", U8(12)) & Line("Entries offset", U32(16)) &
                Line("Index size", U32(20)) & Line("Index allocated size", U32(24)) & Line("Node flags", "0x" & Hex(U8(28)))
        End Function
    End Class

    Public Class IndexAllocation
        Inherits AttributeInformation
    End Class

    Public Class BitmapInformation
        Inherits AttributeInformation
        Public Overrides Function ToString() As String
            If Not AttributeHeader.Resident Then Return MyBase.ToString
            Return MyBase.ToString & Line("Bitmap", BitConverter.ToString(Data, Start, CInt(AttributeHeader.U32(&H10))))
        End Function
    End Class

    Public Class UtilityStreamInformation
        Inherits AttributeInformation
    End Class
End Class

''' <summary>The bytes of an on-disk structure from Start on, and the helpers that read and label them.</summary>
Public MustInherit Class DiskStructure
    Friend Data As Byte()
    Friend Start As Integer

    Friend Function U8(ByVal o As Integer) As Byte
        Return Data(Start + o)
    End Function

    Friend Function U16(ByVal o As Integer) As UShort
        Return BitConverter.ToUInt16(Data, Start + o)
    End Function

    Friend Function U32(ByVal o As Integer) As UInteger
        Return BitConverter.ToUInt32(Data, Start + o)
    End Function

    Friend Function U64(ByVal o As Integer) As ULong
        Return BitConverter.ToUInt64(Data, Start + o)
    End Function

    ''' <summary>The little-endian number of <paramref name="size"/> bytes at o, sign-extended where signed.</summary>
    Friend Function Number(ByVal o As Integer, ByVal size As Integer, ByVal signed As Boolean) As Long
        Dim value As Long = 0
        For i As Integer = size - 1 To 0 Step -1
            value = (value << 8) Or U8(o + i)
        Next
        If signed Then value = (value << (64 - 8 * size)) >> (64 - 8 * size)
        Return value
    End Function

    Friend Function Time(ByVal o As Integer) As String
        Return Date.FromFileTimeUtc(CLng(U64(o))).ToString("u")
    End Function

    Friend Function Unicode(ByVal o As Integer, ByVal characters As Integer) As String
        Return Text.Encoding.Unicode.GetString(Data, Start + o, 2 * characters)
    End Function

    Protected Shared Function Line(ByVal label As String, ByVal value As Object) As String
        Return label & ": " & value & vbCrLf
    End Function
End Class

Public Class BootSector
    Inherits DiskStructure

    Friend Function OEMID() As String
        Return Text.Encoding.ASCII.GetString(Data, 3, 8)
    End Function

    Public Overrides Function ToString() As String
        Return Line("Jump instruction", BitConverter.ToString(Data, 0, 3)) & Line("OEM ID", OEMID()) & Line("End marker", "0x" & Hex(U16(510)))
    End Function
End Class

''' <summary>The BIOS parameter block, in the boot sector.</summary>
Public Class BPD
    Inherits DiskStructure

    Friend Function ClusterSize() As ULong
        Return CULng(U16(&HB)) * U8(&HD)
    End Function

    Friend Function MFTCluster() As ULong
        Return U64(&H30)
    End Function

    Friend Function VolumeSize() As ULong
        Return U64(&H28) * U16(&HB)
    End Function

    Friend Function RecordSize() As ULong
        Return SizeAt(&H40)
    End Function

    ''' <summary>A size in clusters, or where the byte is negative, -n, 2^n bytes.</summary>
    Private Function SizeAt(ByVal o As Integer) As ULong
        Dim clusters As Long = Number(o, 1, True)
        Return If(clusters < 0, 1UL << CInt(-clusters), CULng(clusters) * ClusterSize())
    End Function

    Public Overrides Function ToString() As String
        Return Line("Bytes per sector", U16(&HB)) & Line("Sectors per cluster", U8(&HD)) & Line("Reserved sectors", U16(&HE)) &
            Line("Media descriptor", "0x" & Hex(U8(&H15))) & Line("Sectors per track", U16(&H18)) & Line("Heads", U16(&H1A)) &
            Line("Hidden sectors", U32(&H1C)) & Line("Total sectors", U64(&H28)) & Line("$MFT cluster", MFTCluster()) &
            Line("$MFTMirr cluster", U64(&H38)) & Line("File record size", RecordSize()) & Line("Index buffer size", SizeAt(&H44)) &
            Line("Volume serial number", "0x" & Hex(U64(&H48)))
    End Function
End Class

''' <summary>An MFT record's header.</summary>
Public Class RecordHeader
    Inherits DiskStructure

    Public Overrides Function ToString() As String
        Dim flags As UShort = U16(&H16)
        Return Line("Signature", Text.Encoding.ASCII.GetString(Data, 0, 4)) & Line("Update sequence offset", U16(4)) &
            Line("Update sequence count", U16(6)) & Line("$LogFile sequence number", U64(8)) & Line("Sequence number", U16(&H10)) &
            Line("Hard link count", U16(&H12)) & Line("First attribute offset", U16(&H14)) &
            Line("Flags", "0x" & Hex(flags) & If((flags And 1) <> 0, " in use", "") & If((flags And 2) <> 0, " directory", "")) &
            Line("Bytes used", U32(&H18)) & Line("Bytes allocated", U32(&H1C)) & Line("Base record reference", U64(&H20)) &
            Line("Next attribute id", U16(&H28))
    End Function
End Class

''' <summary>An attribute's header, at the attribute's start.</summary>
Public Class AttributeHeader
    Inherits DiskStructure
    Private Shared ReadOnly TypeNames As String() = {"$STANDARD_INFORMATION", "$ATTRIBUTE_LIST", "$FILE_NAME", "$OBJECT_ID",
        "$SECURITY_DESCRIPTOR", "$VOLUME_NAME", "$VOLUME_INFORMATION", "$DATA", "$INDEX_ROOT", "$INDEX_ALLOCATION", "$BITMAP",
        "$REPARSE_POINT", "$EA_INFORMATION", "$EA", Nothing, "$LOGGED_UTILITY_STREAM"}

    ''' <summary>The type's NTFS name, then the attribute's own name where it has one.</summary>
    Public ReadOnly Property Description As String
        Get
            Dim index As Long = U32(0) \ 16 - 1
            Dim typeName As String = Nothing
            If U32(0) Mod 16 = 0 AndAlso index >= 0 AndAlso index < TypeNames.Length Then typeName = TypeNames(index)
            Return If(typeName, "0x" & Hex(U32(0))) & If(Name() = "", "", " " & Name())
        End Get
    End Property

    Friend Function Name() As String
        Return Unicode(U16(10), U8(9))
    End Function

    Friend Function Resident() As Boolean
        Return U8(8) = 0
    End Function

    Public Overrides Function ToString() As String
        Dim common As String = Line("Attribute", Description) & Line("Type", "0x" & Hex(U32(0))) & Line("Length", U32(4)) &
            Line("Resident", Resident()) & Line("Name", Name()) & Line("Flags", "0x" & Hex(U16(12))) & Line("Id", U16(14))
        If Resident() Then Return common & Line("Content length", U32(&H10)) & Line("Content offset", U16(&H14))
        Return common & Line("VCN range", U64(&H10) & " to " & U64(&H18)) & Line("Allocated size", U64(&H28)) &
            Line("Real size", U64(&H30)) & Line("Initialized size", U64(&H38)) & Line("Data runs", Runs())
    End Function

    ''' <summary>
    ''' The data runs. Each starts with a byte whose low and high nibbles count the bytes of the run's length and of its
    ''' first cluster's offset from the run before; a run without offset is sparse.
    ''' </summary>
    Private Function Runs() As String
        Dim p As Integer = U16(&H20), cluster As Long = 0, text As String = ""
        Do While U8(p) <> 0
            Dim lengthSize As Integer = U8(p) And &HF, offsetSize As Integer = U8(p) >> 4
            cluster += Number(p + 1 + lengthSize, offsetSize, True)
            text &= Number(p + 1, lengthSize, False) & " clusters at " & If(offsetSize = 0, "(sparse)", "cluster " & cluster) & "; "
            p += 1 + lengthSize + offsetSize
        Loop
        Return text
    End Function
End Class
