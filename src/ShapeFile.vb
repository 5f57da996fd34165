' Reads and writes a set of shapefile, .shx index and .dbf attribute files, with AutoCAD Point3d
' and Extents3d values as the geometry types. For writing, call Create, add the fields, then for
' each record call WritePoint or WritePoints and WriteData; Dispose then fills in the .shp header,
' builds the .shx from the recorded offsets and stores the .dbf record count. For reading, Open
' loads the header, the record offsets from the .shx and the field list, and ReadPoint, ReadPoints
' and ReadData then seek to one record by index. _PosLst and _ConLst hold one entry per record and
' link the geometry calls to the index file in both modes. Measure and Measures hold the measure
' values of the last point or record that was read or is about to be written.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Imports System.Runtime.InteropServices
Imports System.IO

Imports DotNetSupp

''' <summary>
''' Holds open streams on the .shp and .dbf files until disposed, so it should be used in a Using
''' block or disposed explicitly; otherwise the written headers and the .shx file are never
''' produced.
''' </summary>
Public Class ShapeFile
    Implements IDisposable

#Region "Properties"
    ''' <summary>
    ''' Raw integer shape type code from the header or from Create, compared against
    ''' ShapeSupport.ShapeType values throughout.
    ''' </summary>
    Private _ShpTyp As Integer
    ''' <summary>
    ''' File length in bytes, taken from the header's length in 16-bit words times two.
    ''' </summary>
    Private _FilLen As Integer
    Private _ExtBox As Extents3d
    ''' <summary>
    ''' Set by the first WriteData call once the .dbf header and field descriptors are on disk, so
    ''' fields added after that call are not written.
    ''' </summary>
    Private _DbfHed As Boolean
    Private _ErrDis As Double
    Private _ErrLst As List(Of String)
    Private _FldLst As List(Of GenDataTable.DataField)
    ''' <summary>
    ''' Bytes per .dbf record: the sum of field lengths plus one leading deletion-flag byte.
    ''' </summary>
    Private _RecLen As Integer
    ''' <summary>
    ''' Count of records written so far; it gives each record its 1-based record number and becomes
    ''' the .dbf record count at Dispose.
    ''' </summary>
    Private _CurInd As UInt32
    Private _SysCod As UInt32
#End Region

#Region "Shape File Read Write"
    Private _ShpStr As FileStream
    Private _ShpRed As BinaryReader
    Private _ShpWrt As BinaryWriter
#End Region

#Region "Shape File Points"
    ''' <summary>
    ''' Measure of a single point: set by the caller before WritePoint, or set by ReadPoint for the
    ''' M and Z point types.
    ''' </summary>
    Private _MeaVal As Double
    ''' <summary>
    ''' One list of measures per part returned by ReadPoints, in the same order as the returned
    ''' parts.
    ''' </summary>
    Private _MeaLst As List(Of List(Of Double))
#End Region

#Region "Data File Read Write"
    Private _DbfStr As FileStream
    Private _DbfRed As BinaryReader
    Private _DbfWrt As BinaryWriter
#End Region

#Region "Data File Index"
    ''' <summary>
    ''' When writing, the byte position of each record header; after Open, the byte position just
    ''' past each record's header and shape type.
    ''' </summary>
    Private _PosLst As List(Of Integer)
    ''' <summary>
    ''' Content length of each record in 16-bit words, as stored in the .shx index.
    ''' </summary>
    Private _ConLst As List(Of Integer)
#End Region

#Region "Object Plumbing"
    Private _EchoCmds As Boolean
    Private _Disposed As Boolean
#End Region

#Region "Plumbing"
    Public Sub New()
        _FldLst = New List(Of GenDataTable.DataField) : _ErrLst = New List(Of String)
        _PosLst = New List(Of Integer) : _ConLst = New List(Of Integer) : _MeaLst = New List(Of List(Of Double))
    End Sub

    ''' <summary>
    ''' Number of records indexed, whether read from the .shx or added by the write calls.
    ''' </summary>
    ReadOnly Property Count As UInt32
        Get
            Return _PosLst.Count
        End Get
    End Property
#End Region

#Region "Plumbing"
    ''' <summary>
    ''' Private, so it is reached only through IDisposable, for example by a Using block.
    ''' </summary>
    Private Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The write-mode branches finish the files in a fixed order: the .shp header is rewritten
    ''' before its writer closes, WriteIndex then reads _ShpStr.Name and the lists, and the lists
    ''' are cleared only afterwards.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal Disposing As Boolean)
        If Not _Disposed Then
            If Disposing Then

                'Dispose of managed resources
                If _ShpRed IsNot Nothing Then
                    _ShpRed.Close() : _ShpRed = Nothing
                End If
                If _ShpWrt IsNot Nothing Then
                    ' Create left 100 zero bytes at the start; they are overwritten here now that
                    ' the final length and extents are known.
                    _ShpStr.Seek(0, SeekOrigin.Begin)
                    GenBinary.WriteInt32(_ShpWrt, 9994, -1) 'File Code
                    GenBinary.WriteInt32(_ShpWrt, 0, 5) 'Unused
                    ' Length is stored in 16-bit words, so a 1,000-byte file is written as 500;
                    ' the calls passing -1 line up with the fields the format stores big-endian.
                    GenBinary.WriteInt32(_ShpWrt, CInt(_ShpStr.Length \ 2), -1) 'File Length
                    GenBinary.WriteInt32(_ShpWrt, 1000, 1) 'Version
                    GenBinary.WriteInt32(_ShpWrt, _ShpTyp, 1) 'Shape Type
                    GenBinary.WriteDouble(_ShpWrt, _ExtBox.MinPoint.X, 1) 'Bounding Box Xmin
                    GenBinary.WriteDouble(_ShpWrt, _ExtBox.MinPoint.Y, 1) 'Bounding Box Ymin
                    GenBinary.WriteDouble(_ShpWrt, _ExtBox.MaxPoint.X, 1) 'Bounding Box Xmax
                    GenBinary.WriteDouble(_ShpWrt, _ExtBox.MaxPoint.Y, 1) 'Bounding Box Ymax
                    GenBinary.WriteDouble(_ShpWrt, _ExtBox.MinPoint.Z, 1) 'Bounding Box Zmin
                    GenBinary.WriteDouble(_ShpWrt, _ExtBox.MaxPoint.Z, 1) 'Bounding Box Zmax
                    GenBinary.WriteDouble(_ShpWrt, 0, 1) 'Bounding Box Mmin
                    GenBinary.WriteDouble(_ShpWrt, 0, 1) 'Bounding Box Mmax
                    _ShpWrt.Close() : _ShpWrt = Nothing
                    ' Needs _PosLst, _ConLst, _ExtBox and _ShpStr.Name, so it must run before the
                    ' stream is closed and the lists are cleared.
                    WriteIndex()
                End If
                _ShpStr.Close()
                _ShpStr = Nothing
                If _DbfRed IsNot Nothing Then
                    _DbfRed.Close() : _DbfRed = Nothing
                End If
                If _DbfWrt IsNot Nothing Then
                    ' 0x1A closes the data records; the record count at offset 4, left as zero by
                    ' Create, is then overwritten with the number of records written.
                    GenBinary.WriteByte(_DbfWrt, 26, 1) 'Last Byte
                    _DbfStr.Seek(4, SeekOrigin.Begin)
                    GenBinary.WriteInt32(_DbfWrt, CInt(_CurInd), 1)
                    _DbfWrt.Close() : _DbfWrt = Nothing
                End If
                If _DbfStr IsNot Nothing Then
                    _DbfStr.Close()
                    _DbfStr = Nothing
                End If
                _PosLst.Clear()
                _ConLst.Clear()
            End If
        End If
        _Disposed = True
    End Sub
#End Region

#Region "Properties"
    Public Property EchoCmds As Boolean
        Get
            Return _EchoCmds
        End Get
        Set(value As Boolean)
            _EchoCmds = value
        End Set
    End Property

    ReadOnly Property ErrorList As List(Of String)
        Get
            Return _ErrLst
        End Get
    End Property

    Public Property Extents() As Extents3d
        Get
            Return _ExtBox
        End Get
        Set(ByVal Value As Extents3d)
            _ExtBox = Value
        End Set
    End Property

    ReadOnly Property FieldList As List(Of GenDataTable.DataField)
        Get
            Return _FldLst
        End Get
    End Property

    ReadOnly Property FileCode() As Integer
        Get
            Return _ShpTyp
        End Get
    End Property

    ReadOnly Property FileSize() As Integer
        Get
            Return _FilLen
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the shape file type. Verify the value is correct before writing to the stream.
    ''' </summary>
    Public Property FileType() As ShapeSupport.ShapeType
        Get
            Return ShapeSupport.ShapeIntType(_ShpTyp)
        End Get
        Set(ByVal Value As ShapeSupport.ShapeType)
            _ShpTyp = Value
        End Set
    End Property

    Public Property Measure() As Double
        Get
            Return _MeaVal
        End Get
        Set(ByVal Value As Double)
            _MeaVal = Value
        End Set
    End Property

    Public Property Measures() As List(Of List(Of Double))
        Get
            Return _MeaLst
        End Get
        Set(ByVal Value As List(Of List(Of Double)))
            _MeaLst = Value
        End Set
    End Property
#End Region

#Region "Procedures"
    Public Sub AddField(ByVal AddFld As GenDataTable.DataField)
        _FldLst.Add(AddFld)
    End Sub

    Public Sub AddField(ByVal FldNam As String, ByVal FldTyp As String, ByVal FldLen As Integer, Optional ByVal FldDec As Integer = 0)
        Dim AddFld As New GenDataTable.DataField
        AddFld.FldNam = FldNam : AddFld.FldTyp = FldTyp : AddFld.FldLen = FldLen : AddFld.FldDec = FldDec
        _FldLst.Add(AddFld)
    End Sub

    Public Sub AddFields(ByVal FldLst As List(Of GenDataTable.DataField))
        For Each ChkFld As GenDataTable.DataField In FldLst
            _FldLst.Add(ChkFld)
        Next ChkFld
    End Sub

    ''' <summary>
    ''' Any existing .shp and .dbf with these names are deleted first, so FileMode.CreateNew cannot
    ''' fail on an old file.
    ''' </summary>
    Public Sub Create(ByVal ShpFil As String, ByVal ShpTyp As ShapeSupport.ShapeType)
        Dim DbfFil As String

        'Create Shape File
        File.Delete(ShpFil) : _ShpStr = New FileStream(ShpFil, FileMode.CreateNew, FileAccess.ReadWrite)
        ' Reserves the 100-byte header, which Dispose fills in; records start at byte 100.
        _ShpWrt = New BinaryWriter(_ShpStr) : GenBinary.WriteByte(_ShpWrt, 0, 100)

        'Create Data File
        _ShpTyp = ShpTyp
        DbfFil = Path.ChangeExtension(_ShpStr.Name, ".dbf")
        File.Delete(DbfFil) : _DbfStr = New FileStream(DbfFil, FileMode.CreateNew, FileAccess.ReadWrite)
        ' Version byte 3 opens the .dbf header; the header length and record length are written
        ' later by the first WriteData call, since they depend on the fields.
        _DbfWrt = New BinaryWriter(_DbfStr) : GenBinary.WriteByte(_DbfWrt, 3, 1)
        GenBinary.WriteString(_DbfWrt, Chr(&H75), 0, False) : GenBinary.WriteString(_DbfWrt, Chr(&H08), 0, False) : GenBinary.WriteString(_DbfWrt, Chr(&H1D), 0, False) 'Date Record Last Updated
        ' Placeholder record count at offset 4, replaced at Dispose.
        GenBinary.WriteInt32(_DbfWrt, 0, 1)
    End Sub

    ''' <summary>
    ''' Opens a set for reading: the .shp header, each record's position from the .shx index (just
    ''' past the record's shape type, where ReadPoint and ReadPoints start) and the .dbf fields.
    ''' </summary>
    Public Sub Open(ByVal ShpFil As String)
        Dim BoxVal(5) As Double, FldBin() As Byte

        'Open Shape File
        _ShpStr = New FileStream(ShpFil, FileMode.Open, FileAccess.Read) : _ShpRed = New BinaryReader(_ShpStr)
        ' Offset 24 holds the big-endian file length in words; the following little-endian ints
        ' are the version, which is skipped, and the shape type.
        _ShpStr.Seek(24, SeekOrigin.Begin) : _FilLen = GenConvert.EndianInteger(_ShpRed.ReadInt32()) * 2
        _ShpRed.ReadInt32() : _ShpTyp = _ShpRed.ReadInt32()
        For Ind As Integer = 0 To 5
            BoxVal(Ind) = _ShpRed.ReadDouble()
        Next Ind
        ' Header doubles run Xmin, Ymin, Xmax, Ymax, Zmin, Zmax, so indexes 4 and 5 supply the Z
        ' of the min and max points.
        _ExtBox = New Extents3d(New Point3d(BoxVal(0), BoxVal(1), BoxVal(4)), New Point3d(BoxVal(2), BoxVal(3), BoxVal(5)))

        'Read Shape Index File
        Using ShxRed As New BinaryReader(File.OpenRead(Path.ChangeExtension(ShpFil, ".shx")))
            ' Index entries start after the 100-byte header, eight bytes each, and the loop stops
            ' at the last complete entry.
            ShxRed.BaseStream.Seek(100, SeekOrigin.Begin)
            Do While ShxRed.BaseStream.Position + 8 <= ShxRed.BaseStream.Length
                ' The offset is in words and points at the record header; times two gives bytes,
                ' and +12 skips the 8-byte header and 4-byte shape type. For example, offset 50
                ' becomes byte 112.
                _PosLst.Add(GenConvert.EndianInteger(ShxRed.ReadInt32()) * 2 + 12)
                _ConLst.Add(GenConvert.EndianInteger(ShxRed.ReadInt32()))
            Loop
        End Using

        'Open Data File
        _DbfStr = New FileStream(Path.ChangeExtension(ShpFil, ".dbf"), FileMode.Open, FileAccess.Read) : _DbfRed = New BinaryReader(_DbfStr)
        ' Offset 10 of the .dbf header holds the record length; field descriptors begin at byte
        ' 32.
        _DbfStr.Seek(10, SeekOrigin.Begin) : _RecLen = _DbfRed.ReadInt16()
        _DbfStr.Seek(32, SeekOrigin.Begin) : FldBin = _DbfRed.ReadBytes(32)
        ' Field descriptors run up to the 0x0D mark: name, type, 4 bytes, length, decimals.
        Do While FldBin.Length = 32 AndAlso FldBin(0) <> 13
            Dim AddFld As New GenDataTable.DataField
            ' Names are padded with zero bytes to 11, so the text before the first zero is kept.
            AddFld.FldNam = Text.Encoding.ASCII.GetString(FldBin, 0, 11).Split(Chr(0))(0) : AddFld.FldTyp = Chr(FldBin(11))
            AddFld.FldLen = FldBin(16) : AddFld.FldDec = FldBin(17)
            _FldLst.Add(AddFld) : FldBin = _DbfRed.ReadBytes(32)
        Loop
    End Sub

    ''' <summary>
    ''' Returns an empty dictionary when no .dbf is open for reading, and one entry per distinct
    ''' field name otherwise.
    ''' </summary>
    Public Function ReadData(ByVal RecInd As Integer) As System.Collections.Generic.Dictionary(Of String, String)
        Dim Ind As Integer, Pos As Long, Dat As String, Bin() As Byte

        'Read data
        ReadData = New System.Collections.Generic.Dictionary(Of String, String)
        If _DbfRed IsNot Nothing Then
            ' The header size is taken as 32 + 32 per field + 1 terminator byte, matching the
            ' layout WriteData writes. For example, with two fields, 19-byte records and RecInd 3,
            ' Pos = 32 + 64 + 57 + 1 = 154.
            Pos = 32 + _FldLst.Count * 32 + RecInd * _RecLen + 1
            ' The record's first byte is the deletion flag, so field data starts at index 1 of the
            ' buffer.
            _DbfStr.Seek(Pos, SeekOrigin.Begin) : Bin = _DbfRed.ReadBytes(_RecLen) : Dat = "" : Ind = 1
            For Each FldVal As GenDataTable.DataField In _FldLst
                Dat = Text.Encoding.UTF8.GetString(Bin, Ind, FldVal.FldLen).Trim
                ' Float values in exponent form are converted through a Double so callers get
                ' plain decimal text.
                If FldVal.FldTyp = "F" Then If Dat.ToUpper.Contains("E+") Then Dat = GenStrings.ToDouble(Dat).ToString
                ' When two fields share a name, only the first field's value is kept.
                If Not ReadData.ContainsKey(FldVal.FldNam) Then ReadData.Add(FldVal.FldNam, Dat)
                Ind += FldVal.FldLen
            Next FldVal
        End If
    End Function

    ''' <summary>
    ''' Positions come from Open, already past the shape type, so reading starts at the X
    ''' coordinate. Shape types other than the three point types return the origin.
    ''' </summary>
    Public Function ReadPoint(ByVal PntInd As Integer) As Point3d

        'Initialize Variables
        _MeaVal = 0
        ' Clearing _MeaVal first means a Point record reports a measure of zero.
        _ShpRed.BaseStream.Seek(_PosLst(PntInd), SeekOrigin.Begin)

        'Check Number of Parts
        If _ShpTyp = ShapeSupport.ShapeType.Point Then
            Dim ChkX As Double
            Dim ChkY As Double

            'Read Point
            ChkX = _ShpRed.ReadDouble() : ChkY = _ShpRed.ReadDouble()
            Return New Point3d(ChkX, ChkY, 0)
        ElseIf _ShpTyp = ShapeSupport.ShapeType.PointZ Then
            Dim ChkX As Double, ChkY As Double, ChkZ As Double
            ChkX = _ShpRed.ReadDouble() : ChkY = _ShpRed.ReadDouble() : ChkZ = _ShpRed.ReadDouble() : _MeaVal = _ShpRed.ReadDouble()
            Return New Point3d(ChkX, ChkY, ChkZ)
        ElseIf _ShpTyp = ShapeSupport.ShapeType.PointM Then
            Dim ChkX As Double, ChkY As Double
            ChkX = _ShpRed.ReadDouble() : ChkY = _ShpRed.ReadDouble() : _MeaVal = _ShpRed.ReadDouble()
            Return New Point3d(ChkX, ChkY, 0)
        End If
        Return New Point3d
    End Function

    ''' <summary>
    ''' Returns one point list per part with at least two points; the matching measures go to
    ''' Measures in the same order.
    ''' </summary>
    Public Function ReadPoints(ByVal RecInd As Integer) As List(Of List(Of Point3d))
        Dim CurInd As Integer, LstInd As Integer, NumPrt As Integer, NumPnt As Integer, PntLst As List(Of Point3d)

        'Initialize Variables
        _MeaVal = 0 : _MeaLst.Clear()
        ReadPoints = New List(Of List(Of Point3d))

        'Check Number of Parts
        _ShpRed.BaseStream.Seek(_PosLst(RecInd), SeekOrigin.Begin) : _ShpRed.BaseStream.Seek(32, SeekOrigin.Current)
        NumPrt = _ShpRed.ReadInt32() : NumPnt = _ShpRed.ReadInt32()
        ' Counts of 129 parts or more are logged to ErrorList, and an empty list is returned.
        If Math.Abs(NumPrt) < 129 Then

            'Initialize Variables
            Dim IndLst As New List(Of Integer), MeaLst As New List(Of Double), XvlLst As New List(Of Double), YvlLst As New List(Of Double), ZvlLst As New List(Of Double)
            ' Each part index is the position of that part's first point in the shared X/Y arrays.
            For CurInd = 0 To NumPrt - 1
                IndLst.Add(_ShpRed.ReadInt32())
            Next CurInd
            For CurInd = 0 To NumPnt - 1
                XvlLst.Add(_ShpRed.ReadDouble()) : YvlLst.Add(_ShpRed.ReadDouble())
            Next CurInd

            'Z and Measure Values
            If _ShpTyp = ShapeSupport.ShapeType.PolyLineZ Or _ShpTyp = ShapeSupport.ShapeType.PolygonZ Then
                ' Skips the Zmin and Zmax pair that precedes the Z values.
                _ShpRed.BaseStream.Seek(16, SeekOrigin.Current)
                For CurInd = 0 To NumPnt - 1
                    ZvlLst.Add(_ShpRed.ReadDouble())
                Next CurInd
                ' The measure block is optional: it is read only when the record's content length
                ' holds it, and its measures are zero otherwise.
                If _ConLst(RecInd) * 2 >= 76 + NumPrt * 4 + NumPnt * 32 Then
                    ' A record with measures has 4 + 32 + 8 + 4 per part + 32 per point bytes of
                    ' content, which is 76 + 4·parts + 32·points. For one part of 3 points that is
                    ' 176 bytes, or 88 words. The measure block is also preceded by a 16-byte
                    ' range, which this skips.
                    _ShpRed.BaseStream.Seek(16, SeekOrigin.Current)
                    For CurInd = 0 To NumPnt - 1
                        MeaLst.Add(_ShpRed.ReadDouble())
                    Next CurInd
                Else
                    GenDouble.AddValues(MeaLst, NumPnt, 0)
                End If
            Else
                GenDouble.AddValues(ZvlLst, NumPnt, 0)
                GenDouble.AddValues(MeaLst, NumPnt, 0)
            End If

            'Initialize Variables
            Dim XvlVal As Double, YvlVal As Double, ZvlVal As Double, PntInd As Integer, PntCnt As Integer

            'Extract Polylines
            For CurInd = 0 To NumPrt - 1
                PntCnt = 0 : LstInd = IndLst(CurInd)
                ' A part runs to the next part's start, and the last part runs to the end. With
                ' starts {0, 4} and 10 points, the counts are 4 and 6.
                If CurInd < NumPrt - 1 Then PntCnt = IndLst(CurInd + 1) - IndLst(CurInd) Else PntCnt = NumPnt - IndLst(CurInd)
                ' Parts of zero or one point are dropped from both the returned list and Measures.
                If PntCnt > 1 Then
                    PntLst = New List(Of Point3d)
                    For PntInd = 0 To PntCnt - 1
                        XvlVal = XvlLst(LstInd + PntInd) : YvlVal = YvlLst(LstInd + PntInd)
                        ZvlVal = ZvlLst(LstInd + PntInd)
                        PntLst.Add(New Point3d(XvlVal, YvlVal, ZvlVal))
                    Next PntInd

                    'Check for Closed Polylines
                    Select Case _ShpTyp
                        Case ShapeSupport.ShapeType.PolyLine, ShapeSupport.ShapeType.PolyLineZ, ShapeSupport.ShapeType.PolyLineM
                            ' Polyline types are passed False and polygon types True, together
                            ' with _ErrDis.
                            PntLst = SupExtPoint3d.Closed(PntLst, False, _ErrDis)
                        Case ShapeSupport.ShapeType.Polygon, ShapeSupport.ShapeType.PolygonZ, ShapeSupport.ShapeType.PolygonM
                            PntLst = SupExtPoint3d.Closed(PntLst, True, _ErrDis)
                    End Select

                    'Measure Values
                    Dim PrtMea As List(Of Double) = MeaLst.GetRange(LstInd, PntCnt)
                    ' When Closed changes the point count by one, the measures are matched to it
                    ' by repeating the first measure or dropping the last.
                    If PrtMea.Count < PntLst.Count Then
                        PrtMea.Add(PrtMea(0))
                    ElseIf PrtMea.Count > PntLst.Count Then
                        PrtMea.RemoveAt(PrtMea.Count - 1)
                    End If
                    _MeaLst.Add(PrtMea) : ReadPoints.Add(PntLst)
                End If
            Next CurInd
        Else
            _ErrLst.Add("Record: (" & RecInd & ") Number of Parts (" & NumPrt & ")")
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Keys are matched to field names case-insensitively, and the first matching key wins. A field
    ''' with no matching key is left blank.
    ''' </summary>
    Public Sub WriteData(ByVal DatDic As System.Collections.Generic.Dictionary(Of String, String))
        ' FldEnd is the running end of the fields written so far, used to pad any field left
        ' blank.
        Dim DatVal As String, StrVal As String, PadStr As String, FldEnd As Integer

        'Write Data Header
        If Not _DbfHed Then
            ' Header length: 32 bytes of header, 32 per field and one 0x0D terminator. For
            ' example, three fields give 129.
            GenBinary.WriteInt16(_DbfWrt, _FldLst.Count * 32 + 33, 1)
            For Each FldVal As GenDataTable.DataField In _FldLst
                _RecLen += FldVal.FldLen
            Next FldVal
            ' The extra byte is the deletion flag that starts each record. With fields of 10 and 8
            ' bytes the record length is 19.
            _RecLen += 1 : GenBinary.WriteInt16(_DbfWrt, _RecLen, 1)
            GenBinary.WriteByte(_DbfWrt, 0, 20)
            For Each FldVal As GenDataTable.DataField In _FldLst
                ' Each 32-byte descriptor is the name padded with zeros to 11 bytes, the type
                ' letter, 4 zero bytes, the length, the decimals and 14 zero bytes; names must
                ' therefore be at most 11 characters.
                GenBinary.WriteString(_DbfWrt, FldVal.FldNam & StrDup(11 - FldVal.FldNam.Length, Chr(0)), 0, False)
                GenBinary.WriteString(_DbfWrt, FldVal.FldTyp.Substring(0, 1), 0, False)
                GenBinary.WriteByte(_DbfWrt, 0, 4)
                GenBinary.WriteByte(_DbfWrt, FldVal.FldLen, 1)
                GenBinary.WriteByte(_DbfWrt, FldVal.FldDec, 1)
                GenBinary.WriteByte(_DbfWrt, 0, 14)
            Next FldVal
            GenBinary.WriteString(_DbfWrt, Chr(&H0D), 0, False)
            _DbfHed = True
        End If

        'Write Data Values
        DatVal = ""
        For Each FldVal As GenDataTable.DataField In _FldLst
            For Each AddPar As KeyValuePair(Of String, String) In DatDic
                If AddPar.Key.ToUpper = FldVal.FldNam.ToUpper Then
                    StrVal = ""
                    Select Case FldVal.FldTyp
                        ' C is trimmed text, F is fixed-point with FldDec decimals, L keeps only
                        ' the first character, and N is an integer. For example, "3.14159" in an F
                        ' field with 2 decimals becomes "3.14".
                        Case "C" : StrVal = AddPar.Value.Trim
                        Case "F" : StrVal = GenStrings.ToDouble(AddPar.Value.Trim).ToString("F" & FldVal.FldDec)
                        Case "L" : StrVal = AddPar.Value.ToString.Substring(0, 1)
                        Case "N" : StrVal = GenStrings.ToInteger(AddPar.Value.Trim).ToString
                        Case Else : StrVal = AddPar.Value.Trim
                    End Select

                    'Check Field Width
                    If StrVal.Length > FldVal.FldLen Then
                        StrVal = StrVal.Substring(0, FldVal.FldLen)
                    ElseIf StrVal.Length < FldVal.FldLen Then
                        PadStr = StrDup(FldVal.FldLen - StrVal.Length, " "c)
                        ' Text is left-aligned and every other type right-aligned, so "42" in an N
                        ' field of length 5 becomes "   42".
                        StrVal = IIf(FldVal.FldTyp = "C", StrVal & PadStr, PadStr & StrVal)
                    End If
                    DatVal &= StrVal
                    Exit For
                End If
            Next AddPar
            ' Padding to the running end leaves a field blank when no key matched it, so later
            ' fields stay at their fixed offsets.
            FldEnd += FldVal.FldLen : DatVal = DatVal.PadRight(FldEnd)
        Next FldVal
        ' A space deletion flag marks the record as active, then the row is written padded to
        ' _RecLen - 1 bytes.
        GenBinary.WriteString(_DbfWrt, " ", 0, False)
        GenBinary.WriteString(_DbfWrt, DatVal, _RecLen - 1, False)
    End Sub

    ''' <summary>
    ''' Overwrites any existing .shx next to the open .shp, building it from _PosLst and _ConLst; in
    ''' write mode _PosLst holds record-header positions, so offsets come out as the format expects.
    ''' </summary>
    Public Sub WriteIndex()
        Dim ShxFil As String
        Dim ShxWrt As BinaryWriter

        'Stream Length
        ShxFil = Path.ChangeExtension(_ShpStr.Name, ".shx") : File.Delete(ShxFil)

        'Write Shape Index File
        ShxWrt = New BinaryWriter(File.Open(ShxFil, FileMode.Create))

        'Write Shape Index File Header
        GenBinary.WriteInt32(ShxWrt, 9994, -1) 'File Code
        For Ind As Integer = 1 To 5
            GenBinary.WriteInt32(ShxWrt, 0, 1) 'Unused
        Next Ind
        ' Written as zero and patched once all entries are written: the stream length in words,
        ' written big-endian at offset 24. For example, 3 records give 100 + 24 = 124 bytes,
        ' stored as 62.
        GenBinary.WriteInt32(ShxWrt, 0, 1) 'File Length
        GenBinary.WriteInt32(ShxWrt, 1000, 1) 'Version
        GenBinary.WriteInt32(ShxWrt, _ShpTyp, 1) 'Shape Type
        GenBinary.WriteDouble(ShxWrt, _ExtBox.MinPoint.X, 1) 'Bounding Box Xmin
        GenBinary.WriteDouble(ShxWrt, _ExtBox.MinPoint.Y, 1) 'Bounding Box Ymin
        GenBinary.WriteDouble(ShxWrt, _ExtBox.MaxPoint.X, 1) 'Bounding Box Xmax
        GenBinary.WriteDouble(ShxWrt, _ExtBox.MaxPoint.Y, 1) 'Bounding Box Ymax
        GenBinary.WriteDouble(ShxWrt, _ExtBox.MinPoint.Z, 1) 'Bounding Box Zmin
        GenBinary.WriteDouble(ShxWrt, _ExtBox.MaxPoint.Z, 1) 'Bounding Box Zmax
        GenBinary.WriteDouble(ShxWrt, 0, 1) 'Bounding Box Mmin
        GenBinary.WriteDouble(ShxWrt, 0, 1) 'Bounding Box Mmax

        'Write Shape Index File
        For Ind As Integer = 0 To _ConLst.Count - 1
            ' Byte positions are halved to word offsets, so a record at byte 100 is written as 50.
            GenBinary.WriteInt32(ShxWrt, _PosLst(Ind) \ 2, -1) 'Record Offset
            GenBinary.WriteInt32(ShxWrt, _ConLst(Ind), -1) 'Content Length
        Next Ind

        'Close Shape Index File
        ShxWrt.BaseStream.Seek(24, SeekOrigin.Begin) : ShxWrt.Write(GenConvert.EndianInteger(CInt(ShxWrt.BaseStream.Length \ 2)))
        ShxWrt.Close()
    End Sub

    ''' <summary>
    ''' Set Measure before each call for PointZ and PointM, since it is written with the point and
    ''' then reset to zero.
    ''' </summary>
    Public Sub WritePoint(ByVal PntLoc As Point3d)

        'Write Record Header
        _CurInd += 1 : _PosLst.Add(_ShpStr.Position)
        ' Record numbers start at 1 because _CurInd is incremented first.
        GenBinary.WriteInt32(_ShpWrt, CInt(_CurInd), -1)

        'Write Point Record
        If _ShpTyp = ShapeSupport.ShapeType.Point Then
            ' Content lengths are in words: Point is 4 type + 16 XY bytes = 10, PointZ adds Z and
            ' M for 36 bytes = 18, and PointM adds M for 28 bytes = 14.
            GenBinary.WriteInt32(_ShpWrt, 10, -1) : GenBinary.WriteInt32(_ShpWrt, _ShpTyp, 1)
            GenBinary.WriteDouble(_ShpWrt, PntLoc.X, 1) : GenBinary.WriteDouble(_ShpWrt, PntLoc.Y, 1)
            _ConLst.Add(10)
        ElseIf _ShpTyp = ShapeSupport.ShapeType.PointZ Then
            GenBinary.WriteInt32(_ShpWrt, 18, -1) : GenBinary.WriteInt32(_ShpWrt, _ShpTyp, 1)
            GenBinary.WriteDouble(_ShpWrt, PntLoc.X, 1) : GenBinary.WriteDouble(_ShpWrt, PntLoc.Y, 1)
            GenBinary.WriteDouble(_ShpWrt, PntLoc.Z, 1) : GenBinary.WriteDouble(_ShpWrt, _MeaVal, 1)
            _ConLst.Add(18)
        ElseIf _ShpTyp = ShapeSupport.ShapeType.PointM Then
            GenBinary.WriteInt32(_ShpWrt, 14, -1) : GenBinary.WriteInt32(_ShpWrt, _ShpTyp, 1)
            GenBinary.WriteDouble(_ShpWrt, PntLoc.X, 1) : GenBinary.WriteDouble(_ShpWrt, PntLoc.Y, 1)
            GenBinary.WriteDouble(_ShpWrt, _MeaVal, 1) : _ConLst.Add(14)
        End If

        'Increment Extents and Reset Variables
        _ExtBox.AddPoint(PntLoc) : _MeaVal = 0
    End Sub

    ''' <summary>
    ''' Writes all parts as one record: the points are flattened into one list, and each part's
    ''' start index is stored.
    ''' </summary>
    Public Sub WritePoints(ByVal DatLst As List(Of List(Of Point3d)))
        Dim CurLen As Integer, PntInd As Integer, LstLen As Integer, MinMax As Extents3d

        'Initialize Variables
        LstLen = 0 : MinMax = New Extents3d
        Dim IndLst As New List(Of Integer), PntLst As New List(Of Point3d)
        For Each AddLst As List(Of Point3d) In DatLst
            ' Each part's start is the number of points written before it, so parts of 3 and 4
            ' points start at 0 and 3.
            IndLst.Add(LstLen)
            For Each AddPnt As Point3d In AddLst
                MinMax.AddPoint(AddPnt) : PntLst.Add(AddPnt) : LstLen += 1
            Next AddPnt
        Next AddLst

        'Write Record Header
        _CurInd += 1 : _PosLst.Add(_ShpStr.Position)
        ' The position is taken before the record number is written, so it is the record header's
        ' start, as WriteIndex expects.
        GenBinary.WriteInt32(_ShpWrt, CInt(_CurInd), -1)

        'Write Point Record
        CurLen = 0
        Select Case _ShpTyp
            Case ShapeSupport.ShapeType.PolyLine
                ' 44 bytes cover the type, the box and both counts. Two parts of 3 points give 44
                ' + 8 + 96 = 148 bytes, or 74 words; the byte totals are always even, so halving
                ' is exact.
                CurLen = (44 + IndLst.Count * 4 + PntLst.Count * 16) / 2
            Case ShapeSupport.ShapeType.PolyLineZ, ShapeSupport.ShapeType.PolygonZ
                ' The Z form adds a 16-byte Z range, 8 bytes per Z value, a 16-byte measure range
                ' and 8 bytes per measure; the example above becomes 276 bytes, or 138 words.
                CurLen = (44 + IndLst.Count * 4 + PntLst.Count * 16 + 16 + PntLst.Count * 8 + 16 + PntLst.Count * 8) / 2
            Case ShapeSupport.ShapeType.Polygon
                CurLen = (44 + IndLst.Count * 4 + PntLst.Count * 16) / 2
        End Select
        GenBinary.WriteInt32(_ShpWrt, CurLen, -1)

        'Write Polyline Extents
        GenBinary.WriteInt32(_ShpWrt, _ShpTyp, 1) : GenBinary.WriteDouble(_ShpWrt, MinMax.MinPoint.X, 1)
        GenBinary.WriteDouble(_ShpWrt, MinMax.MinPoint.Y, 1) : GenBinary.WriteDouble(_ShpWrt, MinMax.MaxPoint.X, 1)
        GenBinary.WriteDouble(_ShpWrt, MinMax.MaxPoint.Y, 1)

        'Write Polyline Vertexes
        GenBinary.WriteInt32(_ShpWrt, IndLst.Count, 1)
        GenBinary.WriteInt32(_ShpWrt, PntLst.Count, 1)
        For Each ChkInd As Integer In IndLst
            GenBinary.WriteInt32(_ShpWrt, ChkInd, 1)
        Next ChkInd
        For PntInd = 0 To PntLst.Count - 1
            _ShpWrt.Write(PntLst(PntInd).X)
            _ShpWrt.Write(PntLst(PntInd).Y)
        Next PntInd

        'Z Values
        If _ShpTyp = ShapeSupport.ShapeType.PolyLineZ Or _ShpTyp = ShapeSupport.ShapeType.PolygonZ Then
            GenBinary.WriteDouble(_ShpWrt, MinMax.MinPoint.Z, 1) : GenBinary.WriteDouble(_ShpWrt, MinMax.MaxPoint.Z, 1)
            For PntInd = 0 To PntLst.Count - 1
                _ShpWrt.Write(PntLst(PntInd).Z)
            Next PntInd
            ' Measures are written as zeros, with a zero range, so the record has the full length
            ' counted in CurLen.
            GenBinary.WriteDouble(_ShpWrt, 0, 1)
            GenBinary.WriteDouble(_ShpWrt, 0, 1)
            For PntInd = 0 To PntLst.Count - 1
                _ShpWrt.Write(0.0)
            Next PntInd
        End If

        'Increment Extents and Reset Variables
        _ConLst.Add(CurLen) : _ExtBox.AddExtents(MinMax)
    End Sub
#End Region

#Region "Functions"
    ''' <summary>
    ''' 1, 3 and 5 are the shapefile type codes for point, polyline and polygon without Z or M; a
    ''' new list is returned on each call.
    ''' </summary>
    Private Function FlatTypes() As List(Of Integer)
        Return New List(Of Integer)(New Integer() {1, 3, 5})
    End Function
#End Region

End Class
