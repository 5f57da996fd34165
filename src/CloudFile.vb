' Holds a point cloud in memory as a list of CloudSupport.CloudPoint records, reads and writes it
' in several text and binary point-cloud formats chosen by file extension, and edits the records
' in place. Import and the Add methods append records and keep running extents and content flags
' (color, nonzero C, intensity), which Export later uses for header values and optional columns.
' The filtering Apply methods do not delete records: they set S to 0, and Compact, which Export
' calls first, removes those records. Set Limits and ClassLimits before Import, because Import
' checks them while reading. Set Color before AddPoint or the Point3d overload of AddList so those
' records take it.
Imports System.IO
Imports Autodesk.AutoCAD.Geometry
Imports DotNetSupp

Public Class CloudFile : Implements IDisposable

    ''' <summary>
    ''' Every record the object holds, in insertion order; Compact, Export and the Apply methods
    ''' work on it by position, and Dispose sets it to Nothing.
    ''' </summary>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _DatLst As List(Of CloudSupport.CloudPoint)
    ''' <summary>
    ''' Point count taken from a file header. Import sets it in header-only mode for CL3, LAS, LAZ
    ''' and MPB, and on every PTS import.
    ''' </summary>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _HdrCnt As UInteger
    ''' <summary>
    ''' Each Import branch for a listed extension sets this to True whether or not the file
    ''' signature matched; an unlisted extension leaves it unchanged.
    ''' </summary>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _ValFil As Boolean
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _PrjCod As String
    ''' <summary>
    ''' UpdateFlags sets these to True as records arrive. Export reads _HasCol and _HasCls to decide
    ''' whether to write color and C values.
    ''' </summary>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _HasCls As Boolean
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _HasInt As Boolean
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _HasCol As Boolean
    ''' <summary>
    ''' While Limits is active, UpdateExtents ignores points outside this box and HeaderPass rejects
    ''' files whose header box misses it.
    ''' </summary>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _LimExt As Autodesk.AutoCAD.DatabaseServices.Extents3d
    ''' <summary>
    ''' The Limits setter turns this on; while it is False, UpdateExtents widens the extents for
    ''' every point and HeaderPass always passes.
    ''' </summary>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _LimAct As Boolean
    ''' <summary>
    ''' Running extents per axis, widened by UpdateExtents. The LAS, LAZ, MPB and PCG imports
    ''' overwrite all six from the file header instead. Export writes them into the LAS, LAZ and MPB
    ''' headers and uses the minimums as LAS offsets.
    ''' </summary>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _MinEas As Double
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _MinNor As Double
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _MinElv As Double
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _MaxEas As Double
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _MaxNor As Double
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _MaxElv As Double
    ''' <summary>
    ''' One slot per byte value of C; UpdateFlags sets the slot of each added record's C to 1, and
    ''' the default HasClass property reads it.
    ''' </summary>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _ClsArr() As Byte
    ''' <summary>
    ''' C values that the LAS and LAZ imports accept; it starts with all 256 byte values, so by
    ''' default no record is dropped.
    ''' </summary>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _ClsLim As List(Of Byte)
    ''' <summary>
    ''' Channels given to records created by AddPoint and the Point3d overload of AddList. Until it
    ''' is set it is the default Drawing.Color, whose R, G and B are 0, which ColorValid treats as
    ''' no color.
    ''' </summary>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _CurCol As Drawing.Color
    ''' <summary>
    ''' Dispose(Boolean) sets this so that a second call does not touch _DatLst again.
    ''' </summary>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _Disposed As Boolean

    ''' <summary>
    ''' Every class is kept until the caller narrows ClassLimits. The tracked minimum starts at
    ''' Double.MaxValue and the maximum at Double.MinValue, so the first point sets Extents.
    ''' </summary>
    Public Sub New()
        _DatLst = New List(Of CloudSupport.CloudPoint)
        _ClsLim = New List(Of Byte)
        For ClsInd As Integer = 0 To 255
            _ClsLim.Add(ClsInd)
        Next
        ' An upper bound of 255 gives 256 slots, indexes 0 to 255, one for every Byte value of C.
        ReDim _ClsArr(255)
        _MinEas = Double.MaxValue : _MinNor = Double.MaxValue : _MinElv = Double.MaxValue
        _MaxEas = Double.MinValue : _MaxNor = Double.MinValue : _MaxElv = Double.MinValue
    End Sub

#Region "  Points Set Functions  "

    ''' <summary>
    ''' Extents and flags are updated before the record is stored. With Limits active, a point
    ''' outside them is still stored but does not widen the extents.
    ''' </summary>
    Public Sub Add(ByVal AddRec As CloudSupport.CloudPoint)
        UpdateExtents(AddRec)
        UpdateFlags(AddRec)
        _DatLst.Add(AddRec)
    End Sub

    ''' <summary>
    ''' All records are appended at once and then each goes through UpdateExtents and UpdateFlags,
    ''' so the end state matches calling Add for each one.
    ''' </summary>
    Public Sub AddList(ByVal AddLst As List(Of CloudSupport.CloudPoint))
        _DatLst.AddRange(AddLst.ToArray)
        For Each OurRec As CloudSupport.CloudPoint In AddLst
            UpdateExtents(OurRec)
            UpdateFlags(OurRec)
        Next
    End Sub

    ''' <summary>
    ''' Builds one record per Point3d with S = 1, C = 0 and R, G, B taken from Color, so setting
    ''' Color first colors the whole batch.
    ''' </summary>
    Public Sub AddList(ByVal PntLst As List(Of Point3d))
        For Each AddPnt As Point3d In PntLst
            Dim NewRec As CloudSupport.CloudPoint = Nothing
            NewRec.S = 1
            NewRec.C = 0
            NewRec.X = AddPnt.X
            NewRec.Y = AddPnt.Y
            NewRec.Z = AddPnt.Z
            NewRec.R = _CurCol.R
            NewRec.G = _CurCol.G
            NewRec.B = _CurCol.B
            UpdateExtents(NewRec)
            UpdateFlags(NewRec)
            _DatLst.Add(NewRec)
        Next
    End Sub

    ''' <summary>
    ''' Builds the same record as the Point3d overload of AddList. This calls UpdateFlags but not
    ''' UpdateExtents, so Extents keeps its previous corners.
    ''' </summary>
    Public Sub AddPoint(ByVal PntRec As Point3d)
        Dim NewRec As New CloudSupport.CloudPoint
        NewRec.S = 1
        NewRec.C = 0
        NewRec.X = PntRec.X
        NewRec.Y = PntRec.Y
        NewRec.Z = PntRec.Z
        NewRec.R = _CurCol.R
        NewRec.G = _CurCol.G
        NewRec.B = _CurCol.B
        UpdateFlags(NewRec)
        _DatLst.Add(NewRec)
    End Sub

    ''' <summary>
    ''' Same record layout as the Point3d overload, built from three separate coordinates; here too
    ''' the extents are left as they were.
    ''' </summary>
    Public Sub AddPoint(ByVal X As Double, ByVal Y As Double, ByVal Z As Double)
        Dim NewRec As New CloudSupport.CloudPoint
        NewRec.S = 1
        NewRec.C = 0
        NewRec.X = X
        NewRec.Y = Y
        NewRec.Z = Z
        NewRec.R = _CurCol.R
        NewRec.G = _CurCol.G
        NewRec.B = _CurCol.B
        UpdateFlags(NewRec)
        _DatLst.Add(NewRec)
    End Sub

#End Region

#Region "  Points Query Functions  "

    ''' <summary>
    ''' Local Point List Container
    ''' </summary>
    Public Property Records As List(Of CloudSupport.CloudPoint)
        Get
            ' Returns the list object itself, so a caller that changes it goes around the extents
            ' and flags that Add and Import keep.
            Return _DatLst
        End Get
        Set(value As List(Of CloudSupport.CloudPoint))
            ' Replacing the list keeps the old extents and flags; they are not recalculated from
            ' the new records.
            _DatLst = value
        End Set
    End Property

    ''' <summary>
    ''' Classes to Include in the File Output
    ''' </summary>
    Public Property ClassLimits As List(Of Byte)
        Get
            Return _ClsLim
        End Get
        Set(value As List(Of Byte))
            ' The LAS and LAZ branches of Import read this list object directly, so changes made
            ' to it after assignment still affect later imports.
            _ClsLim = value
        End Set
    End Property

    ReadOnly Property Extents As Autodesk.AutoCAD.DatabaseServices.Extents3d
        Get
            ' A new Extents3d is built from the six running fields on every read.
            Dim MinPnt As New Point3d(_MinEas, _MinNor, _MinElv)
            Dim MaxPnt As New Point3d(_MaxEas, _MaxNor, _MaxElv)
            Dim NewExt As New Autodesk.AutoCAD.DatabaseServices.Extents3d(MinPnt, MaxPnt)
            Return NewExt
        End Get
    End Property

    ''' <summary>
    ''' True once any added record had a nonzero C. Export then writes a C column to CSV.
    ''' </summary>
    ReadOnly Property HasClassifications As Boolean
        Get
            Return _HasCls
        End Get
    End Property

    ''' <summary>
    ''' True once any added record had a nonzero R, G or B, or after ApplyColorByClass. Export uses
    ''' it for CL3 and PCD color output.
    ''' </summary>
    ReadOnly Property HasColor As Boolean
        Get
            Return _HasCol
        End Get
    End Property

    ''' <summary>
    ''' True once any added record had a nonzero I.
    ''' </summary>
    ReadOnly Property HasIntensity As Boolean
        Get
            Return _HasInt
        End Get
    End Property

    ''' <summary>
    ''' ClsInd is untyped, so any value convertible to an index works; outside 0 to 255 the array
    ''' access throws IndexOutOfRangeException. Example: after adding records with C values 0 and 2,
    ''' HasClass(2) is True and HasClass(1) is False.
    ''' </summary>
    Default ReadOnly Property HasClass(ByVal ClsInd) As Boolean
        Get
            Return _ClsArr(ClsInd) = 1
        End Get
    End Property

    ''' <summary>
    ''' Counts every stored record, including those with S = 0 that Compact has not yet removed.
    ''' </summary>
    ReadOnly Property Count As UInteger
        Get
            Return _DatLst.Count
        End Get
    End Property

    ReadOnly Property HeaderCount As UInteger
        Get
            Return _HdrCnt
        End Get
    End Property

    ''' <summary>
    ''' Indexes of records with S = 0 are gathered in ascending order and removed from the highest
    ''' down, so an earlier removal cannot shift a position still to be removed. Example: with S = 0
    ''' at indexes 2 and 5, index 5 goes first, then 2; removing 2 first would move the second
    ''' target to 4. Extents and flags are not recalculated.
    ''' </summary>
    Public Sub Compact()
        ' Guards the loop: with an empty list, Count - 1 is -1, which cannot convert to the
        ' UInteger loop variable and would throw an OverflowException.
        If _DatLst.Count > 0 Then
            Dim DelLst As New List(Of UInteger)
            For PntInd As UInteger = 0 To _DatLst.Count - 1
                If _DatLst(PntInd).S = 0 Then DelLst.Add(PntInd)
            Next
            If DelLst.Count > 0 Then
                DelLst.Reverse()
                For Each PntInd As UInteger In DelLst
                    _DatLst.RemoveAt(PntInd)
                Next
            End If
        End If
    End Sub

    ReadOnly Property IsValid As Boolean
        Get
            Return _ValFil
        End Get
    End Property

    Public Property Limits As Autodesk.AutoCAD.DatabaseServices.Extents3d
        Get
            Return _LimExt
        End Get
        Set(value As Autodesk.AutoCAD.DatabaseServices.Extents3d)
            ' Setting the box also sets _LimAct, which UpdateExtents and HeaderPass check; the
            ' getter returns the stored box whether or not it was ever set.
            _LimExt = value
            _LimAct = True
        End Set
    End Property

    ''' <summary>
    ''' Returns a new list of positions for records whose S equals StaCod. The default 1 gives
    ''' records the Apply filters left alone, and 0 gives the ones they marked.
    ''' </summary>
    ReadOnly Property Points(Optional ByVal StaCod As Byte = 1) As List(Of Point3d)
        Get
            Dim PntLst As New List(Of Point3d)
            For Each CldRec As CloudSupport.CloudPoint In _DatLst
                If CldRec.S = StaCod Then
                    PntLst.Add(New Point3d(CldRec.X, CldRec.Y, CldRec.Z))
                End If
            Next
            Return PntLst
        End Get
    End Property

    Public Property ProjectCode As String
        Get
            Return _PrjCod
        End Get
        Set(value As String)
            _PrjCod = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or replaces one record by zero-based position; an index at or past Count throws
    ''' ArgumentOutOfRangeException from the list.
    ''' </summary>
    Public Property Record(ByVal RecInd As UInteger) As CloudSupport.CloudPoint
        Get
            Return _DatLst.Item(RecInd)
        End Get
        Set(SetPnt As CloudSupport.CloudPoint)
            _DatLst.Item(RecInd) = SetPnt
        End Set
    End Property

    ''' <summary>
    ''' Only AddPoint and the Point3d overload of AddList read this; imports and the CloudPoint
    ''' overloads keep each record's own channels.
    ''' </summary>
    Public Property Color As Drawing.Color
        Get
            Return _CurCol
        End Get
        Set(value As System.Drawing.Color)
            _CurCol = value
        End Set
    End Property

#End Region

#Region "  Points Functions  "

    ''' <summary>
    ''' Black counts as no color: with all three channels zero the function returns False.
    ''' </summary>
    Private Function ColorValid(ByVal ChkRec As CloudSupport.CloudPoint) As Boolean
        ' A single nonzero channel is enough; for example R 0, G 0, B 1 counts as color.
        If ChkRec.R > 0 Or ChkRec.G > 0 Or ChkRec.B > 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Compares the box read from a file header with Limits and fails only when the two are
    ''' disjoint on some axis, so a partial overlap passes. With no limits set it always passes.
    ''' Example: limits X 0 to 100 and a header X range of 150 to 200 give _MinEas 150 &gt; 100, so
    ''' the file's points are skipped. The header box must be in the six fields before this runs.
    ''' </summary>
    Private Function HeaderPass() As Boolean
        If _LimAct Then
            Dim IsOK As Boolean = True
            If _MaxEas < _LimExt.MinPoint.X Then
                IsOK = False
            ElseIf _MinEas > _LimExt.MaxPoint.X Then
                IsOK = False
            ElseIf _MaxNor < _LimExt.MinPoint.Y Then
                IsOK = False
            ElseIf _MinNor > _LimExt.MaxPoint.Y Then
                IsOK = False
            ElseIf _MaxElv < _LimExt.MinPoint.Z Then
                IsOK = False
            ElseIf _MinElv > _LimExt.MaxPoint.Z Then
                IsOK = False
            End If
            Return IsOK
        End If
        Return True
    End Function

    ''' <summary>
    ''' With limits active, a point widens the extents only if SupExtExtents3d.Encloses reports it
    ''' inside _LimExt; the caller stores the point either way. Example: from the constructor
    ''' values, a first point at (5, 7, 2) sets both the minimum and the maximum on each axis to
    ''' that point.
    ''' </summary>
    Private Sub UpdateExtents(ByVal AddRec As CloudSupport.CloudPoint)
        Dim IsOK As Boolean = True
        If _LimAct Then
            IsOK = SupExtExtents3d.Encloses(_LimExt, New Point3d(AddRec.X, AddRec.Y, AddRec.Z), False)
        End If
        If IsOK Then
            _MinNor = Math.Min(_MinNor, AddRec.Y) : _MaxNor = Math.Max(_MaxNor, AddRec.Y)
            _MinEas = Math.Min(_MinEas, AddRec.X) : _MaxEas = Math.Max(_MaxEas, AddRec.X)
            _MinElv = Math.Min(_MinElv, AddRec.Z) : _MaxElv = Math.Max(_MaxElv, AddRec.Z)
        End If
    End Sub

    ''' <summary>
    ''' Marks what a stored record holds: color, a class other than 0, intensity, and its class
    ''' slot in _ClsArr.
    ''' </summary>
    Private Sub UpdateFlags(ByVal AddRec As CloudSupport.CloudPoint)
        If ColorValid(AddRec) Then _HasCol = True
        If AddRec.C <> 0 Then _HasCls = True
        If AddRec.I <> 0 Then _HasInt = True
        ' C indexes a 256-slot array, so a C outside 0 to 255 throws here and stops the add or
        ' import at that record.
        _ClsArr(AddRec.C) = 1
    End Sub

    ''' <summary>
    ''' Overwrites C on every record, including those with S = 0; _HasCls and _ClsArr keep the
    ''' values they got when the records were added.
    ''' </summary>
    Public Sub SetClassValue(ByVal ClaVal As Short)
        Dim NewRec As New CloudSupport.CloudPoint
        For PntInd As Integer = 0 To _DatLst.Count - 1
            NewRec = _DatLst(PntInd)
            NewRec.C = ClaVal
            _DatLst(PntInd) = NewRec
        Next
    End Sub

    ''' <summary>
    ''' Appends a file's records, choosing a reader by extension; an unlisted extension adds
    ''' nothing. With HdrOnl, the CL3, LAS, LAZ, MPB and PCG readers stop after the header, and all
    ''' of them except PCG store its point count in _HdrCnt; the other readers ignore HdrOnl. After
    ''' the branch, UpdateFlags runs over the newly added records.
    ''' </summary>
    Public Sub Import(ByVal FilNam As String, Optional ByVal HdrOnl As Boolean = False)
        ' Remembers where this call's records start, so the closing loop flags only those records.
        Dim OldCnt As Integer = _DatLst.Count
        ' The extension is upper-cased before matching, so .las and .LAS are read alike.
        Select Case IO.Path.GetExtension(FilNam).ToUpper
            Case ".CL3"
                Dim MulFac As Double = 1.0
                Using OurFil As New IO.BinaryReader(IO.File.OpenRead(FilNam), System.Text.Encoding.ASCII)
                    ' The first three characters serve only as a signature check; the stream is
                    ' then rewound because they also begin the 32-character version field.
                    Dim CL3Str As String = New String(OurFil.ReadChars(3))
                    If CL3Str = "CL3" Then
                        OurFil.BaseStream.Seek(0, SeekOrigin.Begin)
                        Dim VerStr As String = New String(OurFil.ReadChars(32))
                        Dim DrgStr As String = New String(OurFil.ReadChars(12))
                        Dim MulStr As String = New String(OurFil.ReadChars(4))
                        Dim ScaStr As String = New String(OurFil.ReadChars(4))
                        ' The multiplier and scale strings must each have a period as their second
                        ' character, as in 1.00; otherwise no points are read, but _ValFil is
                        ' still set.
                        If MulStr.Substring(1, 1) = "." And ScaStr.Substring(1, 1) = "." Then
                            Dim OwnStr As String = New String(OurFil.ReadChars(12))
                            Dim DatStr As String = New String(OurFil.ReadChars(8))
                            Dim TimStr As String = New String(OurFil.ReadChars(6))
                            ' These header values are read only to move the stream to the point
                            ' data; the running extents come from UpdateExtents on each point
                            ' instead.
                            Dim SthVal As Double = OurFil.ReadSingle
                            Dim WstVal As Double = OurFil.ReadSingle
                            Dim BotVal As Double = OurFil.ReadSingle
                            Dim NrtVal As Double = OurFil.ReadSingle
                            Dim EstVal As Double = OurFil.ReadSingle
                            Dim TopVal As Double = OurFil.ReadSingle
                            Dim VarMin As Single = OurFil.ReadSingle
                            Dim VarMax As Single = OurFil.ReadSingle
                            ' HasClr = 1 means each point record carries three color bytes after
                            ' the intensity; Export writes this byte from _HasCol.
                            Dim HasClr As Byte = OurFil.ReadByte
                            Dim LevNum As Integer = OurFil.ReadUInt32
                            Dim LevCnt As Integer = OurFil.ReadUInt32
                            Dim LevOrd As Byte = OurFil.ReadByte
                            If Not HdrOnl Then
                                For LevInd As Integer = 1 To LevCnt
                                    Dim AddRec As New CloudSupport.CloudPoint
                                    AddRec.S = 1
                                    AddRec.C = 0
                                    ' Each record is three doubles, a single for intensity, and
                                    ' three bytes when HasClr = 1. MulFac is fixed at 1.0, and the
                                    ' header multiplier string is not parsed.
                                    AddRec.X = GenDouble.MultiplyBy(OurFil.ReadDouble, MulFac)
                                    AddRec.Y = GenDouble.MultiplyBy(OurFil.ReadDouble, MulFac)
                                    AddRec.Z = GenDouble.MultiplyBy(OurFil.ReadDouble, MulFac)
                                    ' The stored intensity is multiplied by 100; for example, 0.75
                                    ' becomes 75.
                                    AddRec.I = OurFil.ReadSingle * 100
                                    If HasClr = 1 Then
                                        AddRec.R = OurFil.ReadByte
                                        AddRec.G = OurFil.ReadByte
                                        AddRec.B = OurFil.ReadByte
                                    End If
                                    UpdateExtents(AddRec)
                                    _DatLst.Add(AddRec)
                                Next
                            Else
                                ' Header-only mode stores the count without reading any point
                                ' data.
                                _HdrCnt = LevCnt
                            End If
                        End If
                    Else
                        ' A wrong signature only shows a message. The branch still sets _ValFil,
                        ' and the closing flag loop then covers no new records.
                        MsgBox("Invalid File Format! ", MsgBoxStyle.Information)
                    End If
                    OurFil.Close()
                End Using
                _ValFil = True
            Case ".CSV"
                Using OurFil As New StreamReader(FilNam, System.Text.Encoding.Default)
                    Dim LinStr As String
                    Dim LinSym As List(Of String)
                    Do While OurFil.Peek >= 0
                        ' Spaces left after GenStrings.StripDouble become commas, so space- and
                        ' comma-separated lines split the same way. A line with a numeric first
                        ' field but fewer than three fields throws ArgumentOutOfRangeException
                        ' from the list.
                        LinStr = GenStrings.StripDouble(OurFil.ReadLine).Replace(" ", ",")
                        LinSym = New List(Of String)(LinStr.Split(","))
                        ' A line that does not start with a number, such as the X,Y,Z header that
                        ' Export writes, is no point.
                        If Not IsNumeric(LinSym(0)) Then Continue Do
                        ' Only the coordinates are read; a fourth column, such as the C column
                        ' Export can write, is not read back.
                        Dim NewRec As New CloudSupport.CloudPoint
                        NewRec.S = 1
                        NewRec.C = 0
                        NewRec.X = GenStrings.ToDouble(LinSym(0))
                        NewRec.Y = GenStrings.ToDouble(LinSym(1))
                        NewRec.Z = GenStrings.ToDouble(LinSym(2))
                        UpdateExtents(NewRec)
                        _DatLst.Add(NewRec)
                    Loop
                    OurFil.Close()
                    _ValFil = True
                End Using
            Case ".E57"
                ' An external unpacker does the E57 parsing. GenCompression.DecompressFile writes
                ' its executable into the temp folder from the bin file beside the application,
                ' and the process below runs it against a new folder.
                Dim ExeSpc As String = String.Concat(IO.Path.GetTempPath, "E57Unpack.exe")
                Dim BinSpc As String = String.Concat(My.Application.Info.DirectoryPath, "\SupportExec.bin")
                GenCompression.DecompressFile(BinSpc, IO.Path.GetFileName(ExeSpc), IO.Path.GetTempPath)
                ' A GUID-named folder keeps this run's output apart from other temp files, so the
                ' CSV search below finds only what the unpacker wrote.
                Dim NewDir As String = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString)
                IO.Directory.CreateDirectory(NewDir)
                Dim ThnTim As DateTime = Now
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Unpacking E57 File ... ", False)
                GenSystem.DoEvents()
                ' The process runs without a window, and WaitForExit blocks the import until it
                ' ends. Its exit code is not checked, so success is judged only by the CSV that
                ' appears.
                Using UnpPrc As New Process
                    With UnpPrc
                        .StartInfo.UseShellExecute = False
                        .StartInfo.RedirectStandardOutput = True
                        .StartInfo.CreateNoWindow = True
                        .StartInfo.Arguments = String.Concat(GenStrings.InQuotes(FilNam, """"), " --dst ", GenStrings.InQuotes(NewDir, """"))
                        .StartInfo.FileName = ExeSpc
                        .Start()
                        .WaitForExit()
                    End With
                End Using
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Unpacking E57 File ... " & Now.Subtract(ThnTim).TotalSeconds.ToString("0.0000 Seconds"), True)
                GenSystem.DoEvents()
                ' Exactly one CSV must appear. With none or several, no points are added, but
                ' cleanup still runs and _ValFil is still set.
                Dim CsvFls As String() = IO.Directory.GetFiles(NewDir, "*.csv")
                If CsvFls.Length = 1 Then
                    Using TxtFil As New StreamReader(CsvFls(0), System.Text.Encoding.Default)
                        Dim LinStr As String
                        Dim LinSym As List(Of String)
                        Do While TxtFil.Peek >= 0
                            ' Each line is split on commas. The first three fields give
                            ' coordinates, and exactly six fields add color from fields four to
                            ' six through GenStrings.ToByte.
                            LinStr = TxtFil.ReadLine.Trim
                            LinSym = New List(Of String)(LinStr.Split(","))
                            Dim NewRec As New CloudSupport.CloudPoint
                            NewRec.S = 1
                            NewRec.C = 0
                            NewRec.X = GenStrings.ToDouble(LinSym(0))
                            NewRec.Y = GenStrings.ToDouble(LinSym(1))
                            NewRec.Z = GenStrings.ToDouble(LinSym(2))
                            If LinSym.Count = 6 Then
                                NewRec.R = GenStrings.ToByte(LinSym(3))
                                NewRec.G = GenStrings.ToByte(LinSym(4))
                                NewRec.B = GenStrings.ToByte(LinSym(5))
                            End If
                            UpdateExtents(NewRec)
                            _DatLst.Add(NewRec)
                        Loop
                        TxtFil.Close()
                    End Using
                End If
                ' Deletes the folder with its contents, then the unpacker; an exception earlier in
                ' the branch skips this cleanup.
                IO.Directory.Delete(NewDir, True)
                IO.File.Delete(ExeSpc)
                _ValFil = True
            Case ".LAS"
                Dim DatLen As Short = 0
                Dim LasFrm As Byte = Nothing
                Dim TxtStr As String = ""
                Dim TotPnt As ULong
                ' The reads follow the LAS public header field by field, so every width matters:
                ' one wrong width shifts all the fields after it.
                Using NewFil As New IO.BinaryReader(IO.File.OpenRead(FilNam), System.Text.Encoding.ASCII)
                    NewFil.BaseStream.Seek(0, SeekOrigin.Begin)
                    TxtStr = New String(NewFil.ReadChars(4))
                    If TxtStr = "LASF" Then
                        ' These 20 characters cover the file source ID, the global encoding and
                        ' the project GUID.
                        TxtStr = New String(NewFil.ReadChars(20))
                        Dim VerMaj As Byte = NewFil.ReadByte
                        Dim VerMin As Byte = NewFil.ReadByte
                        ' These 70 characters cover the system identifier, generating software,
                        ' creation day and year, and header size, which leaves the stream at the
                        ' offset to point data.
                        TxtStr = New String(NewFil.ReadChars(70))
                        Dim FilPos As ULong = NewFil.ReadInt32
                        ' Skips the count of variable-length records; the point data is reached by
                        ' seeking to FilPos instead.
                        TxtStr = New String(NewFil.ReadChars(4))
                        LasFrm = NewFil.ReadByte
                        DatLen = NewFil.ReadInt16
                        TotPnt = NewFil.ReadInt32
                        TxtStr = New String(NewFil.ReadChars(20))
                        Dim FacX As Double = NewFil.ReadDouble
                        Dim FacY As Double = NewFil.ReadDouble
                        Dim FacZ As Double = NewFil.ReadDouble
                        Dim AddX As Double = NewFil.ReadDouble
                        Dim AddY As Double = NewFil.ReadDouble
                        Dim AddZ As Double = NewFil.ReadDouble
                        ' LAS stores each axis as maximum then minimum. The header box replaces
                        ' the running extents and is what HeaderPass tests.
                        _MaxEas = NewFil.ReadDouble : _MinEas = NewFil.ReadDouble
                        _MaxNor = NewFil.ReadDouble : _MinNor = NewFil.ReadDouble
                        _MaxElv = NewFil.ReadDouble : _MinElv = NewFil.ReadDouble
                        ' Version 1.4 headers have 20 more bytes after the extents and then a
                        ' 64-bit point count, which replaces the 32-bit count read earlier.
                        If VerMaj = 1 And VerMin = 4 Then
                            NewFil.ReadChars(20) ' Prepadded Bytes
                            TotPnt = NewFil.ReadUInt64 ' Number of Point Records
                        End If
                        If Not HdrOnl Then
                            If HeaderPass() Then
                                ' Point records start at the offset read from the header, past any
                                ' variable-length records.
                                NewFil.BaseStream.Seek(FilPos, SeekOrigin.Begin)
                                For PntInd As Integer = 1 To TotPnt
                                    Dim OurPnt As New CloudSupport.CloudPoint
                                    OurPnt.S = 1
                                    ' The stored integers are scaled and offset; for example,
                                    ' 123456 × 0.01 + 500000 gives 501234.56.
                                    OurPnt.X = NewFil.ReadInt32 * FacX + AddX
                                    OurPnt.Y = NewFil.ReadInt32 * FacY + AddY
                                    OurPnt.Z = NewFil.ReadInt32 * FacZ + AddZ
                                    ' Each branch consumes exactly DatLen bytes so the next record
                                    ' starts aligned. Format 1 at 28 bytes is 12 for coordinates,
                                    ' 2 for intensity, 1 skipped, 1 class byte, then 12 more.
                                    ' Format 2 at 26 bytes ends with three UInt16 colors.
                                    If LasFrm = 1 And DatLen = 28 Then
                                        OurPnt.I = NewFil.ReadUInt16
                                        NewFil.ReadBytes(1)
                                        OurPnt.C = CloudSupport.ClassValue(NewFil.ReadByte)
                                        NewFil.ReadByte() : NewFil.ReadByte() : NewFil.ReadUInt16() : NewFil.ReadDouble()
                                    ElseIf LasFrm = 2 And DatLen = 25 Then
                                        OurPnt.I = NewFil.ReadUInt16
                                        NewFil.ReadBytes(1)
                                        OurPnt.C = CloudSupport.ClassValue(NewFil.ReadByte)
                                        NewFil.ReadByte() : NewFil.ReadUInt16()
                                        OurPnt.R = NewFil.ReadUInt16 : OurPnt.G = NewFil.ReadUInt16 : OurPnt.B = NewFil.ReadUInt16
                                    ElseIf LasFrm = 2 And DatLen = 26 Then
                                        OurPnt.I = NewFil.ReadUInt16
                                        NewFil.ReadBytes(1)
                                        OurPnt.C = CloudSupport.ClassValue(NewFil.ReadByte)
                                        NewFil.ReadByte() : NewFil.ReadByte() : NewFil.ReadUInt16()
                                        OurPnt.R = NewFil.ReadUInt16 : OurPnt.G = NewFil.ReadUInt16 : OurPnt.B = NewFil.ReadUInt16
                                    ElseIf LasFrm = 7 Then
                                        OurPnt.I = NewFil.ReadUInt16
                                        NewFil.ReadBytes(2)
                                        OurPnt.C = CloudSupport.ClassValue(NewFil.ReadByte)
                                        NewFil.ReadBytes(DatLen - 23)
                                        OurPnt.R = NewFil.ReadUInt16 \ 256
                                        OurPnt.G = NewFil.ReadUInt16 \ 256
                                        OurPnt.B = NewFil.ReadUInt16 \ 256
                                    Else
                                        NewFil.ReadBytes(3)
                                        OurPnt.C = CloudSupport.ClassValue(NewFil.ReadByte)
                                        NewFil.ReadBytes(DatLen - 16)
                                    End If
                                    ' Only records whose C is in ClassLimits are kept. LAS records
                                    ' do not go through UpdateExtents, so Limits filters whole
                                    ' files through HeaderPass, not single points.
                                    If _ClsLim.Contains(OurPnt.C) Then
                                        Me._DatLst.Add(OurPnt)
                                    End If
                                Next
                            End If
                        Else
                            _HdrCnt = TotPnt
                        End If
                    Else
                        MsgBox("Invalid File Format! ", MsgBoxStyle.Information)
                    End If
                    NewFil.Close()
                End Using
                _ValFil = True
            Case ".LAZ"
                Dim ClsVal As Byte = 0
                Dim LazFil As New laszip.net.LASzip
                ' The laszip.net reader handles the compressed data; the header box replaces the
                ' extents before HeaderPass checks it.
                LazFil.open_reader(FilNam, True)
                Dim FilPnt As UInteger = LazFil.header.number_of_point_records
                _MinEas = LazFil.header.min_x : _MinNor = LazFil.header.min_y : _MinElv = LazFil.header.min_z
                _MaxEas = LazFil.header.max_x : _MaxNor = LazFil.header.max_y : _MaxElv = LazFil.header.max_z
                If Not HdrOnl Then
                    If HeaderPass() Then
                        Dim XyzAry(2) As Double
                        Dim RgbArr(4) As UShort
                        For PntInd As Integer = 0 To FilPnt - 1
                            ' The loop ends early when read_point returns nonzero, and the records
                            ' read so far stay in the list.
                            If LazFil.read_point() <> 0 Then Exit For
                            ' get_coordinates fills XyzAry with the scaled X, Y and Z of the
                            ' current point.
                            LazFil.get_coordinates(XyzAry)
                            ClsVal = CloudSupport.ClassValue(LazFil.point.classification)
                            ' The point's rgb array replaces RgbArr. Only its first three entries
                            ' are used, each divided by 256 to fit a byte; for example, 32768
                            ' becomes 128.
                            RgbArr = LazFil.point.rgb
                            If _ClsLim.Contains(ClsVal) Then
                                Dim NewRec As New CloudSupport.CloudPoint
                                NewRec.S = 1
                                NewRec.X = XyzAry(0) : NewRec.Y = XyzAry(1) : NewRec.Z = XyzAry(2)
                                NewRec.C = ClsVal
                                NewRec.R = RgbArr(0) \ 256 : NewRec.G = RgbArr(1) \ 256 : NewRec.B = RgbArr(2) \ 256
                                _DatLst.Add(NewRec)
                            End If
                        Next
                    End If
                Else
                    _HdrCnt = FilPnt
                End If
                LazFil.close_reader()
                _ValFil = True
            Case ".MPB"
                Using PntStr As New BinaryReader(IO.File.OpenRead(FilNam), System.Text.Encoding.ASCII)
                    ' The five-character signature is MPB followed by a two-digit layout code,
                    ' which sets the record size below; the count and the extents follow, minimums
                    ' before maximums.
                    Dim TxtStr As String = New String(PntStr.ReadChars(5))
                    If TxtStr.StartsWith("MPB") Then
                        ' The stored project code is read only to move the stream forward; it is
                        ' not kept.
                        Dim PrjCod As Integer = PntStr.ReadInt32
                        Dim PntCnt As UInteger = PntStr.ReadInt32
                        _MinEas = PntStr.ReadDouble
                        _MinNor = PntStr.ReadDouble
                        _MinElv = PntStr.ReadDouble
                        _MaxEas = PntStr.ReadDouble
                        _MaxNor = PntStr.ReadDouble
                        _MaxElv = PntStr.ReadDouble
                        If Not HdrOnl Then
                            If HeaderPass() Then
                                ' Layout 01 is three doubles, 24 bytes per point.
                                If TxtStr.EndsWith("01") Then
                                    For PntInd As UInteger = 1 To PntCnt
                                        Dim InqRec As New CloudSupport.CloudPoint
                                        InqRec.S = 1
                                        InqRec.C = 0
                                        InqRec.X = PntStr.ReadDouble
                                        InqRec.Y = PntStr.ReadDouble
                                        InqRec.Z = PntStr.ReadDouble
                                        _DatLst.Add(InqRec)
                                    Next
                                ElseIf TxtStr.EndsWith("02") Then
                                    For PntInd As UInteger = 1 To PntCnt
                                        Dim InqRec As New CloudSupport.CloudPoint
                                        InqRec.S = 1
                                        InqRec.X = PntStr.ReadDouble
                                        InqRec.Y = PntStr.ReadDouble
                                        InqRec.Z = PntStr.ReadDouble
                                        InqRec.I = PntStr.ReadInt32
                                        InqRec.C = PntStr.ReadInt16
                                        InqRec.R = PntStr.ReadInt16
                                        InqRec.G = PntStr.ReadInt16
                                        InqRec.B = PntStr.ReadInt16
                                        _DatLst.Add(InqRec)
                                    Next
                                End If
                            End If
                        Else
                            _HdrCnt = PntCnt
                        End If
                    Else
                        MsgBox("Invalid File Format! ", MsgBoxStyle.Information)
                    End If
                    PntStr.Close()
                End Using
                _ValFil = True
            Case ".PCD"
                Using PcdFil As New StreamReader(FilNam)
                    Dim PcdLin As String = PcdFil.ReadLine
                    ' The first line must contain PCD, and exactly ten header lines must follow in
                    ' a fixed order. Only POINTS and DATA are used, and only ascii data is read;
                    ' other data adds no points.
                    If PcdLin.Contains("PCD") Then
                        Dim PcdVer As String = PcdFil.ReadLine.Replace("VERSION", "").Trim
                        Dim PcdFld As String = PcdFil.ReadLine.Replace("FIELDS", "").Trim
                        Dim PcdSiz As String = PcdFil.ReadLine.Replace("SIZE", "").Trim
                        Dim PcdTyp As String = PcdFil.ReadLine.Replace("TYPE", "").Trim
                        Dim PcdCnt As String = PcdFil.ReadLine.Replace("COUNT", "").Trim
                        Dim PcdWid As String = PcdFil.ReadLine.Replace("WIDTH", "").Trim
                        Dim PcdHgt As String = PcdFil.ReadLine.Replace("HEIGHT", "").Trim
                        Dim PcdVew As String = PcdFil.ReadLine.Replace("VIEWPOINT", "").Trim
                        Dim PcdPts As String = PcdFil.ReadLine.Replace("POINTS", "").Trim
                        Dim PcdDat As String = PcdFil.ReadLine.Replace("DATA", "").Trim
                        If PcdDat.ToUpper = "ASCII" Then
                            Dim PcdRgb As Integer = 0
                            Dim PcdTot As Integer = GenStrings.ToInteger(PcdPts)
                            For PntInd As Long = 1 To PcdTot
                                Dim PcdRow As String = PcdFil.ReadLine
                                ' Fields are split on single spaces; a fourth field is taken as a
                                ' packed integer color.
                                Dim PcdCol As New List(Of String)(PcdRow.Split(" "))
                                Dim NewRec As New CloudSupport.CloudPoint
                                NewRec.S = 1
                                NewRec.C = 0
                                NewRec.X = GenStrings.ToDouble(PcdCol(0))
                                NewRec.Y = GenStrings.ToDouble(PcdCol(1))
                                NewRec.Z = GenStrings.ToDouble(PcdCol(2))
                                If PcdCol.Count >= 4 Then
                                    PcdRgb = GenStrings.ToInteger(PcdCol(3))
                                    ' Example: 660510 unpacks to R 10 (660510 >> 16), G 20 (2580
                                    ' And 255) and B 30.
                                    NewRec.R = (PcdRgb >> 16) And 255
                                    NewRec.G = (PcdRgb >> 8) And 255
                                    NewRec.B = PcdRgb And 255
                                End If
                                UpdateExtents(NewRec)
                                _DatLst.Add(NewRec)
                            Next
                        End If
                    End If
                    PcdFil.Close()
                End Using
                _ValFil = True
            Case ".PCG"
                Using PntStr As New BinaryReader(IO.File.OpenRead(FilNam), System.Text.Encoding.ASCII)
                    PntStr.BaseStream.Seek(0, SeekOrigin.Begin)                         ' Start
                    Dim PcgStr As String = New String(PntStr.ReadChars(3))
                    ' The header box is read into the extents, followed by an origin that is added
                    ' to every point's stored offsets.
                    If PcgStr.StartsWith("PCG") Then
                        Dim PcgVer As Byte = PntStr.ReadByte
                        Dim PcgPrc As Byte = PntStr.ReadByte
                        PntStr.ReadBytes(6)                                             ' AECH>
                        PntStr.ReadBytes(8)                                             ' FILEH>
                        _MinEas = PntStr.ReadDouble
                        _MinNor = PntStr.ReadDouble
                        _MinElv = PntStr.ReadDouble
                        _MaxEas = PntStr.ReadDouble
                        _MaxNor = PntStr.ReadDouble
                        _MaxElv = PntStr.ReadDouble
                        Dim OrgEas As Double = PntStr.ReadDouble
                        Dim OrgNor As Double = PntStr.ReadDouble
                        Dim OrgElv As Double = PntStr.ReadDouble
                        ' Point data is read from this fixed offset, whatever the header contains.
                        PntStr.BaseStream.Seek(19063, SeekOrigin.Begin)
                        If Not HdrOnl Then
                            ' Each record read is 19 bytes: three singles, four skipped bytes,
                            ' then R, G, B; the loop stops once fewer than 19 bytes remain.
                            Do While PntStr.BaseStream.Position <= PntStr.BaseStream.Length - 19
                                Dim InqRec As New CloudSupport.CloudPoint
                                InqRec.S = 1
                                InqRec.C = 0
                                ' Coordinates are singles relative to the origin; for example, an
                                ' origin of 500000 plus 12.5 gives 500012.5.
                                InqRec.X = OrgEas + PntStr.ReadSingle
                                InqRec.Y = OrgNor + PntStr.ReadSingle
                                InqRec.Z = OrgElv + PntStr.ReadSingle
                                PntStr.ReadBytes(4)
                                InqRec.R = PntStr.ReadByte
                                InqRec.G = PntStr.ReadByte
                                InqRec.B = PntStr.ReadByte
                                _DatLst.Add(InqRec)
                            Loop
                        End If
                    Else
                        MsgBox("Invalid File Format! ", MsgBoxStyle.Information)
                    End If
                    PntStr.Close()
                End Using
                _ValFil = True
            Case ".PTS"
                Using NewFil As New IO.StreamReader(FilNam)
                    ' The first line holds the point count and exactly that many lines are read
                    ' after it. _HdrCnt gets the count even when all the points are read.
                    Dim TotPnt As Long = Val(NewFil.ReadLine.Trim)
                    For PntInd As Long = 1 To TotPnt
                        Dim LinStr As String = NewFil.ReadLine
                        ' Fields are split on single spaces: X Y Z, then C, then R G B when there
                        ' are at least seven fields, which is the order Export writes.
                        Dim PntLin As New List(Of String)(LinStr.Split(" "))
                        Dim NewRec As New CloudSupport.CloudPoint
                        NewRec.S = 1
                        NewRec.C = 0
                        NewRec.X = GenStrings.ToDouble(PntLin(0))
                        NewRec.Y = GenStrings.ToDouble(PntLin(1))
                        NewRec.Z = GenStrings.ToDouble(PntLin(2))
                        If PntLin.Count >= 4 Then
                            NewRec.C = PntLin(3)
                        End If
                        If PntLin.Count >= 7 Then
                            NewRec.R = GenStrings.ToByte(PntLin(4))
                            NewRec.G = GenStrings.ToByte(PntLin(5))
                            NewRec.B = GenStrings.ToByte(PntLin(6))
                        End If
                        Me.UpdateExtents(NewRec)
                        _DatLst.Add(NewRec)
                    Next
                    _HdrCnt = TotPnt
                    NewFil.Close()
                End Using
                _ValFil = True
            Case ".XYZ"
                ' The separator comes from the first line that contains a comma or a space, with
                ' the comma preferred, and is kept for the rest of the file.
                Dim SepVal As String = ""
                Dim CurLin As String = ""
                Using XyzFil As New StreamReader(FilNam, System.Text.Encoding.Default)
                    Do While XyzFil.Peek >= 0
                        CurLin = XyzFil.ReadLine.Trim
                        If SepVal.Length = 0 Then
                            If CurLin.Contains(",") Then
                                SepVal = ","
                            ElseIf CurLin.Contains(" ") Then
                                SepVal = " "
                            End If
                        End If
                        CurLin = GenStrings.StripDouble(CurLin)
                        Dim ParSym As List(Of String) = New List(Of String)(CurLin.Split(SepVal))
                        Dim NewRec As New CloudSupport.CloudPoint
                        NewRec.S = 1
                        NewRec.C = 0
                        NewRec.X = GenStrings.ToDouble(ParSym(0))
                        NewRec.Y = GenStrings.ToDouble(ParSym(1))
                        NewRec.Z = GenStrings.ToDouble(ParSym(2))
                        Me.UpdateExtents(NewRec)
                        _DatLst.Add(NewRec)
                    Loop
                    XyzFil.Close()
                End Using
                _ValFil = True
            Case ".XYZC", ".XYZI"
                Dim ExtStr As String = IO.Path.GetExtension(FilNam).ToUpper
                Using NewFil As New IO.StreamReader(FilNam)
                    Dim PntStr As String
                    Dim PntCol As List(Of String)
                    Do While NewFil.Peek >= 0
                        PntStr = NewFil.ReadLine
                        PntCol = New List(Of String)(PntStr.Split(","))
                        Dim NewRec As New CloudSupport.CloudPoint
                        NewRec.S = 1
                        NewRec.C = 0
                        NewRec.X = GenStrings.ToDouble(PntCol(0))
                        NewRec.Y = GenStrings.ToDouble(PntCol(1))
                        NewRec.Z = GenStrings.ToDouble(PntCol(2))
                        If ExtStr = ".XYZC" Then
                            NewRec.C = GenStrings.ToInteger(PntCol(3))
                        ElseIf ExtStr = ".XYZI" Then
                            NewRec.I = GenStrings.ToInteger(PntCol(3))
                        End If
                        Me.UpdateExtents(NewRec)
                        _DatLst.Add(NewRec)
                    Loop
                    NewFil.Close()
                End Using
                _ValFil = True
        End Select
        ' Flags are computed only for records this call added, starting at OldCnt. LAS, LAZ, MPB
        ' and PCG records get their flags here even though they skipped UpdateExtents.
        For PntInd As Integer = OldCnt To _DatLst.Count - 1
            UpdateFlags(_DatLst(PntInd))
        Next
    End Sub

    ''' <summary>
    ''' Writes every record in the format chosen by the extension and returns True when a listed
    ''' format was written; an unlisted extension writes nothing and returns False. Compact runs
    ''' first, so records with S = 0 are removed from this object, not just left out of the file.
    ''' </summary>
    Public Function Export(ByVal FilNam As String) As Boolean
        Me.Compact()
        Dim OutOK As Boolean = False
        Select Case IO.Path.GetExtension(FilNam).ToUpper
            Case ".CL3"
                Dim UsrFac As Double = 1.0
                ' HasClr tells the reader whether each point carries three color bytes; it is the
                ' same flag Import checks.
                Dim HasClr As Byte = IIf(_HasCol, 1, 0)
                Using NewFil As New BinaryWriter(IO.File.Open(FilNam, FileMode.Create))
                    NewFil.Seek(0, SeekOrigin.Begin)
                    ' Header fields are written in the order Import reads them, with the six box
                    ' values, VarMin and VarMax written as zero.
                    GenBinary.WriteString(NewFil, "CL3_0.7", 32, False) ' Version
                    GenBinary.WriteString(NewFil, "ABC1000", 12, False) ' DrgNum
                    GenBinary.WriteString(NewFil, "1.00", 0, False) ' UsmMul
                    GenBinary.WriteString(NewFil, "1.00", 0, False) ' LisSca
                    GenBinary.WriteString(NewFil, "000001", 12, False) ' LisOwn
                    GenBinary.WriteString(NewFil, Format(Now, "yyyyMMdd"), 0, False) ' LisDat
                    GenBinary.WriteString(NewFil, Format(Now, "HHmmss"), 0, False) ' LisTim
                    GenBinary.WriteSingle(NewFil, 0.0, 1) ' SthVal
                    GenBinary.WriteSingle(NewFil, 0.0, 1) ' WstVal
                    GenBinary.WriteSingle(NewFil, 0.0, 1) ' BotVal
                    GenBinary.WriteSingle(NewFil, 0.0, 1) ' NrtVal
                    GenBinary.WriteSingle(NewFil, 0.0, 1) ' EstVal
                    GenBinary.WriteSingle(NewFil, 0.0, 1) ' TopVal
                    GenBinary.WriteSingle(NewFil, 0.0, 1) ' VarMin
                    GenBinary.WriteSingle(NewFil, 0.0, 1) ' VarMax
                    GenBinary.WriteByte(NewFil, HasClr, 1) ' TypMet
                    GenBinary.WriteUInt32(NewFil, 1, 1) ' LevNum
                    ' LevCnt is the point count that Import loops over.
                    GenBinary.WriteUInt32(NewFil, Me._DatLst.Count, 1) ' LevCnt
                    GenBinary.WriteByte(NewFil, 1, 1) ' LevOrd
                    For PntInd As Integer = 0 To Me._DatLst.Count - 1
                        Dim OurRec As CloudSupport.CloudPoint = _DatLst(PntInd)
                        GenBinary.WriteDouble(NewFil, OurRec.X * UsrFac, 1)
                        GenBinary.WriteDouble(NewFil, OurRec.Y * UsrFac, 1)
                        GenBinary.WriteDouble(NewFil, OurRec.Z * UsrFac, 1)
                        ' Intensity is written as stored, while Import multiplies the value it
                        ' reads by 100.
                        GenBinary.WriteSingle(NewFil, OurRec.I, 1)
                        If _HasCol Then
                            GenBinary.WriteByte(NewFil, OurRec.R, 1)
                            GenBinary.WriteByte(NewFil, OurRec.G, 1)
                            GenBinary.WriteByte(NewFil, OurRec.B, 1)
                        End If
                    Next
                    NewFil.Close()
                End Using
                OutOK = True
            Case ".CSV"
                Using FilStr As New StreamWriter(FilNam, False, System.Text.Encoding.ASCII)
                    ' A C column is added only when some record had a nonzero C. Import skips the
                    ' header line because its first field is not numeric.
                    If Not _HasCls Then
                        FilStr.WriteLine("X,Y,Z")
                        For PntInd As Integer = 0 To _DatLst.Count - 1
                            Dim NewRec As CloudSupport.CloudPoint = _DatLst(PntInd)
                            FilStr.WriteLine("{0},{1},{2}", NewRec.X, NewRec.Y, NewRec.Z)
                        Next
                    Else
                        FilStr.WriteLine("X,Y,Z,Class")
                        For PntInd As Integer = 0 To _DatLst.Count - 1
                            Dim NewRec As CloudSupport.CloudPoint = _DatLst(PntInd)
                            FilStr.WriteLine("{0},{1},{2},{3}", NewRec.X, NewRec.Y, NewRec.Z, NewRec.C)
                        Next
                    End If
                    FilStr.Close()
                End Using
                OutOK = True
            Case ".LAS"
                ' Writes a LAS 1.2 header with point format 2 and 26-byte records, storing
                ' coordinates as integers in units of 0.01 from the minimum extents.
                Dim XyzSca As Double = 0.01
                Dim ObjNam As String = "WINPC OTHER"
                Dim PrdNam As String = "AlreMex CloudFile Driver"
                Using NewFil As New BinaryWriter(IO.File.Open(FilNam, FileMode.Create))
                    NewFil.Seek(0, SeekOrigin.Begin)
                    GenBinary.WriteString(NewFil, "LASF", 0, False)     ' Filwid 4
                    GenBinary.WriteUShort(NewFil, 0, 1)                 ' File Source Id
                    GenBinary.WriteUShort(NewFil, 0, 1)                 ' Global Encoding
                    GenBinary.WriteUInt32(NewFil, 0, 1)                 ' Project ID/GUID      UInt32  4
                    GenBinary.WriteUShort(NewFil, 0, 1)                 ' Project ID/GUID      UInt16  2
                    GenBinary.WriteUShort(NewFil, 0, 1)                 ' Project ID/GUID      UInt16  2
                    GenBinary.WriteString(NewFil, Chr(0), 8, False)     ' Project ID/GUID      Byte    8
                    GenBinary.WriteByte(NewFil, 1, 1)                   ' Version Major        Byte    1
                    GenBinary.WriteByte(NewFil, 2, 1)                   ' Version Minor        Byte    1
                    GenBinary.WriteString(NewFil, ObjNam, 32, False)    ' System Identifier    Char   32
                    GenBinary.WriteString(NewFil, PrdNam, 32, False)    ' Generating Software  Char   32
                    GenBinary.WriteUShort(NewFil, 0, 1)                 ' File Creation Day    UInt16  2
                    GenBinary.WriteUShort(NewFil, 0, 1)                 ' File Creation Year   UInt16  2
                    ' RecPos marks the header size and point offset fields. They are written as
                    ' zero now and patched after the points, once EndPos is known.
                    Dim RecPos As Integer = NewFil.BaseStream.Position
                    GenBinary.WriteUInt16(NewFil, 0, 1)                 ' Header Size          UInt16  2
                    GenBinary.WriteUInt32(NewFil, 0, 1)                 ' Offset to Points     UInt32  4
                    GenBinary.WriteUInt32(NewFil, 0, 1)                 ' Num Var Length Rec   UInt32  4
                    GenBinary.WriteByte(NewFil, 2, 1)                   ' Record Fmt           Byte    1
                    GenBinary.WriteUShort(NewFil, 26, 1)                ' Record Length        UInt16  2
                    GenBinary.WriteUInt32(NewFil, _DatLst.Count, 1)      ' Number of Records    UInt32  4
                    ' Five zero UInt32 values fill the 20-byte points-by-return array.
                    GenBinary.WriteUInt32(NewFil, 0, 5)                 ' Number of Rec Return UInt32 20
                    GenBinary.WriteDouble(NewFil, XyzSca, 1)            ' X Scale Factor       Double  8
                    GenBinary.WriteDouble(NewFil, XyzSca, 1)            ' Y Scale Factor       Double  8
                    GenBinary.WriteDouble(NewFil, XyzSca, 1)            ' Z Scale Factor       Double  8
                    ' The minimums serve as offsets, so each stored integer is (value - minimum) /
                    ' 0.01. Each axis span must stay below 2^31 × 0.01, about 21.47 million units,
                    ' to fit an Int32.
                    GenBinary.WriteDouble(NewFil, _MinEas, 1)           ' X Offset             Double  8
                    GenBinary.WriteDouble(NewFil, _MinNor, 1)           ' Y Offset             Double  8
                    GenBinary.WriteDouble(NewFil, _MinElv, 1)           ' Z Offset             Double  8
                    ' Bounds are written as maximum-then-minimum pairs per axis, the order Import
                    ' reads them.
                    GenBinary.WriteDouble(NewFil, _MaxEas, 1)           ' Maximum X            Double  8
                    GenBinary.WriteDouble(NewFil, _MinEas, 1)           ' Minimum X            Double  8
                    GenBinary.WriteDouble(NewFil, _MaxNor, 1)           ' Maximum Y            Double  8
                    GenBinary.WriteDouble(NewFil, _MinNor, 1)           ' Minimum Y            Double  8
                    GenBinary.WriteDouble(NewFil, _MaxElv, 1)           ' Maximum Z            Double  8
                    GenBinary.WriteDouble(NewFil, _MinElv, 1)           ' Minimum Z            Double  8
                    ' EndPos is where the header ends and, with no variable-length records, where
                    ' the points begin.
                    Dim EndPos As Integer = NewFil.BaseStream.Position
                    For PntInd As Integer = 0 To _DatLst.Count - 1
                        Dim AryRec As CloudSupport.CloudPoint = _DatLst(PntInd)
                        ' Example: X 1234.567 with _MinEas 1000 gives 23456.7 units of 0.01.
                        GenBinary.WriteInt32(NewFil, (AryRec.X - _MinEas) / XyzSca, 1)
                        GenBinary.WriteInt32(NewFil, (AryRec.Y - _MinNor) / XyzSca, 1)
                        GenBinary.WriteInt32(NewFil, (AryRec.Z - _MinElv) / XyzSca, 1)
                        GenBinary.WriteUShort(NewFil, AryRec.I, 1)
                        GenBinary.WriteByte(NewFil, 0, 1)
                        GenBinary.WriteByte(NewFil, AryRec.C, 1)
                        ' These fields make each record 26 bytes: 12 for coordinates, 2 for
                        ' intensity, four single bytes, 2 for scan angle and 6 for color. Import
                        ' reads them back in its format 2, 26-byte branch.
                        GenBinary.WriteByte(NewFil, 0, 1)                   ' Scan Direction Flag
                        GenBinary.WriteByte(NewFil, 0, 1)                   ' Edge of Flightline
                        GenBinary.WriteShort(NewFil, 0, 1)                  ' Scan Angle
                        GenBinary.WriteUShort(NewFil, AryRec.R, 1)
                        GenBinary.WriteUShort(NewFil, AryRec.G, 1)
                        GenBinary.WriteUShort(NewFil, AryRec.B, 1)
                    Next
                    ' Seeks back to RecPos to patch the header size and point offset fields with
                    ' EndPos.
                    NewFil.Seek(RecPos, SeekOrigin.Begin)
                    GenBinary.WriteUInt16(NewFil, EndPos, 1)               ' Header Size          UInt16  2
                    GenBinary.WriteUInt64(NewFil, EndPos, 1)
                    NewFil.Close()
                End Using
                OutOK = True
            Case ".LAZ"
                Dim LasFil As New laszip.net.LASzip
                ' clean resets the laszip.net object. A nonzero return from it or from open_writer
                ' skips writing and leaves the result False.
                Dim LasRtn As Integer = LasFil.clean()
                If LasRtn = 0 Then
                    LasFil.header.number_of_point_records = _DatLst.Count
                    LasFil.header.extended_number_of_point_records = _DatLst.Count
                    LasFil.header.min_x = _MinEas : LasFil.header.min_y = _MinNor : LasFil.header.min_z = _MinElv
                    LasFil.header.max_x = _MaxEas : LasFil.header.max_y = _MaxNor : LasFil.header.max_z = _MaxElv
                    ' The offsets come from GenDouble.RoundBy applied to the minimums, with -1000
                    ' for X and Y and -100 for Z.
                    LasFil.header.x_offset = GenDouble.RoundBy(_MinEas, -1000)
                    LasFil.header.y_offset = GenDouble.RoundBy(_MinNor, -1000)
                    LasFil.header.z_offset = GenDouble.RoundBy(_MinElv, -100)
                    LasRtn = LasFil.open_writer(FilNam, True)
                    If LasRtn = 0 Then
                        Dim XyzAry(2) As Double
                        For PntInd As Integer = 0 To _DatLst.Count - 1
                            Dim AryRec As CloudSupport.CloudPoint = _DatLst(PntInd)
                            XyzAry(0) = AryRec.X : XyzAry(1) = AryRec.Y : XyzAry(2) = AryRec.Z
                            LasFil.set_coordinates(XyzAry)
                            LasFil.point.classification = AryRec.C
                            ' LAZ color is 16-bit: the 8-bit values are scaled up, as Import scales
                            ' them down.
                            LasFil.point.rgb(0) = AryRec.R * 256
                            LasFil.point.rgb(1) = AryRec.G * 256
                            LasFil.point.rgb(2) = AryRec.B * 256
                            LasFil.point.rgb(3) = 255
                            ' Writing stops at the first nonzero return, and the result is True
                            ' only if the last write returned 0.
                            LasRtn = LasFil.write_point()
                            If LasRtn <> 0 Then Exit For
                        Next
                        LasFil.close_writer()
                        OutOK = (LasRtn = 0)
                        LasFil = Nothing
                    End If
                End If
            Case ".MPB"
                ' This branch always writes layout 02, so Import reads I, C and the colors back.
                ' The project code comes from Project.DwgCodeGet through GenStrings.ToInteger, not
                ' from ProjectCode.
                Dim PrjCod As Integer = GenStrings.ToInteger(Project.DwgCodeGet)
                Using PntStr As New BinaryWriter(IO.File.Open(FilNam, FileMode.Create), System.Text.Encoding.ASCII)
                    GenBinary.WriteString(PntStr, "MPB02", 0, False)
                    GenBinary.WriteInt32(PntStr, PrjCod, 1)
                    ' Count is an Integer, so Write emits four bytes, matching the Int32 that
                    ' Import reads.
                    PntStr.Write(_DatLst.Count)
                    PntStr.Write(_MinEas) : PntStr.Write(_MinNor) : PntStr.Write(_MinElv)
                    PntStr.Write(_MaxEas) : PntStr.Write(_MaxNor) : PntStr.Write(_MaxElv)
                    For PntInd As Integer = 0 To _DatLst.Count - 1
                        Dim OutRec As CloudSupport.CloudPoint = _DatLst(PntInd)
                        GenBinary.WriteDouble(PntStr, OutRec.X, 1)
                        GenBinary.WriteDouble(PntStr, OutRec.Y, 1)
                        GenBinary.WriteDouble(PntStr, OutRec.Z, 1)
                        GenBinary.WriteInt32(PntStr, OutRec.I, 1)
                        GenBinary.WriteInt16(PntStr, OutRec.C, 1)
                        GenBinary.WriteInt16(PntStr, OutRec.R, 1)
                        GenBinary.WriteInt16(PntStr, OutRec.G, 1)
                        GenBinary.WriteInt16(PntStr, OutRec.B, 1)
                    Next
                    PntStr.Close()
                End Using
                OutOK = True
            Case ".PCD"
                Using PcdFil As New StreamWriter(FilNam, False, System.Text.Encoding.ASCII)
                    PcdFil.WriteLine("# .PCD v.7 - Point Cloud Data file format")
                    PcdFil.WriteLine("VERSION .7")
                    ' The rgb field is added to each header line only when _HasCol is set, so
                    ' FIELDS, SIZE, TYPE and COUNT stay in step.
                    PcdFil.WriteLine("FIELDS x y z" & IIf(_HasCol, " rgb", ""))
                    PcdFil.WriteLine("SIZE 4 4 4" & IIf(_HasCol, " 4", ""))
                    PcdFil.WriteLine("TYPE F F F" & IIf(_HasCol, " U", ""))
                    PcdFil.WriteLine("COUNT 1 1 1" & IIf(_HasCol, " 1", ""))
                    ' An unorganized cloud is one row of all its points.
                    PcdFil.WriteLine("WIDTH " & _DatLst.Count)
                    PcdFil.WriteLine("HEIGHT 1")
                    PcdFil.WriteLine("VIEWPOINT 0 0 0 1 0 0 0")
                    PcdFil.WriteLine("POINTS " & _DatLst.Count)
                    PcdFil.WriteLine("DATA ascii")
                    If Not _HasCol Then
                        For PntInd As Integer = 0 To _DatLst.Count - 1
                            Dim AryRec As CloudSupport.CloudPoint = _DatLst(PntInd)
                            PcdFil.WriteLine("{0} {1} {2}", AryRec.X, AryRec.Y, AryRec.Z)
                        Next
                    Else
                        For PntInd As Integer = 0 To _DatLst.Count - 1
                            Dim AryRec As CloudSupport.CloudPoint = _DatLst(PntInd)
                            ' Packs the color as R << 16 Or G << 8 Or B; for example, 10, 20, 30
                            ' gives 660510, which Import unpacks to the same channels.
                            Dim RgbVal As Integer = (CInt(AryRec.R) << 16) Or (CInt(AryRec.G) << 8) Or (AryRec.B)
                            PcdFil.WriteLine("{0} {1} {2} {3}", AryRec.X, AryRec.Y, AryRec.Z, RgbVal)
                        Next
                    End If
                    PcdFil.Close()
                End Using
                OutOK = True
            Case ".PTS"
                Using PtsFil As New StreamWriter(FilNam, False, System.Text.Encoding.ASCII)
                    ' The count line comes first because Import reads it to know how many point
                    ' lines follow.
                    PtsFil.WriteLine(_DatLst.Count)
                    For PntInd As Integer = 0 To _DatLst.Count - 1
                        Dim PntRec As CloudSupport.CloudPoint = _DatLst(PntInd)
                        PtsFil.WriteLine("{0} {1} {2} {3} {4} {5} {6}", PntRec.X, PntRec.Y, PntRec.Z, _
                                            PntRec.C, PntRec.R, PntRec.G, PntRec.B)
                    Next
                    PtsFil.Close()
                End Using
                OutOK = True
            Case ".XYZ"
                Using XyzFil As New StreamWriter(FilNam, False, System.Text.Encoding.ASCII)
                    For PntInd As Integer = 0 To _DatLst.Count - 1
                        Dim AryRec As CloudSupport.CloudPoint = _DatLst(PntInd)
                        ' Values are separated by spaces, and Import detects the separator from
                        ' the first line.
                        XyzFil.WriteLine("{0} {1} {2}", AryRec.X, AryRec.Y, AryRec.Z)
                    Next
                    XyzFil.Close()
                End Using
                OutOK = True
            Case ".XYZC"
                Using XyzFil As New StreamWriter(FilNam, False, System.Text.Encoding.ASCII)
                    For PntInd As Integer = 0 To _DatLst.Count - 1
                        Dim AryRec As CloudSupport.CloudPoint = _DatLst(PntInd)
                        XyzFil.WriteLine("{0},{1},{2},{3}", AryRec.X, AryRec.Y, AryRec.Z, AryRec.C)
                    Next
                    XyzFil.Close()
                End Using
                OutOK = True
            Case ".XYZI"
                Using XyzFil As New StreamWriter(FilNam, False, System.Text.Encoding.ASCII)
                    For PntInd As Integer = 0 To _DatLst.Count - 1
                        Dim AryRec As CloudSupport.CloudPoint = _DatLst(PntInd)
                        XyzFil.WriteLine("{0},{1},{2},{3}", AryRec.X, AryRec.Y, AryRec.Z, AryRec.I)
                    Next
                    XyzFil.Close()
                End Using
                OutOK = True
        End Select
        Return OutOK
    End Function

    ''' <summary>
    ''' Marks with S = 0 each active record whose position SupExtMath.PntInPoly reports outside the
    ''' polygon PntLst. The polygon's bounding box from SupExtPoint3d.Extents is computed once and
    ''' passed to every test.
    ''' </summary>
    Public Sub ApplyBoundary(ByVal PntLst As List(Of Point3d))
        Dim BndExt As Autodesk.AutoCAD.DatabaseServices.Extents3d = SupExtPoint3d.Extents(PntLst)
        Dim CurPnt As Point3d
        For PntInd As Integer = 0 To _DatLst.Count - 1
            Dim TstRec As CloudSupport.CloudPoint = _DatLst(PntInd)
            If TstRec.S = 1 Then
                CurPnt = New Point3d(TstRec.X, TstRec.Y, TstRec.Z)
                If Not SupExtMath.PntInPoly(CurPnt, BndExt, PntLst, False) Then
                    TstRec.S = 0
                    _DatLst(PntInd) = TstRec
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Marks records whose Z GenDouble.Between reports outside MinElv to MaxElv. Only records with
    ''' S = 1 are tested, so earlier marks stay in place.
    ''' </summary>
    Public Sub ApplyAboveBelow(ByVal MinElv As Double, ByVal MaxElv As Double)
        For PntInd As Integer = 0 To _DatLst.Count - 1
            Dim TstRec As CloudSupport.CloudPoint = _DatLst(PntInd)
            If TstRec.S = 1 Then
                If Not GenDouble.Between(TstRec.Z, MinElv, MaxElv) Then
                    TstRec.S = 0
                    _DatLst(PntInd) = TstRec
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Marks records whose C is in the list, which is the opposite of ClassLimits, whose list holds
    ''' the values to keep.
    ''' </summary>
    Public Sub ApplyClasses(ByVal ClsLst As List(Of Integer))
        For PntInd As Integer = 0 To _DatLst.Count - 1
            Dim TstRec As CloudSupport.CloudPoint = _DatLst(PntInd)
            If TstRec.S = 1 Then
                If ClsLst.Contains(TstRec.C) Then
                    TstRec.S = 0
                    _DatLst(PntInd) = TstRec
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Recolors active records whose C has an entry in ClsDic; records without an entry keep their
    ''' channels. _HasCol is set afterwards even if no record matched, so Export then writes color.
    ''' </summary>
    Public Sub ApplyColorByClass(ByVal ClsDic As Dictionary(Of Integer, Drawing.Color))
        Dim CurCol As Drawing.Color = Drawing.Color.Empty
        For PntInd As Integer = 0 To _DatLst.Count - 1
            Dim TstRec As CloudSupport.CloudPoint = _DatLst(PntInd)
            If TstRec.S = 1 Then
                If ClsDic.ContainsKey(TstRec.C) Then
                    CurCol = ClsDic(TstRec.C)
                    TstRec.R = CurCol.R : TstRec.G = CurCol.G : TstRec.B = CurCol.B
                    _DatLst(PntInd) = TstRec
                End If
            End If
        Next
        _HasCol = True
    End Sub

    ''' <summary>
    ''' Shifts or scales the Z of active records about BasElv. Example: BasElv 100, Z 110 and
    ''' Multiply by 2 give 100 + 10 × 2 = 120. Add and Subtract reduce to Z plus or minus FacVal, so
    ''' BasElv matters only for Multiply and Divide. Divide with FacVal 0 gives infinity, or NaN
    ''' when Z equals BasElv. Invert ignores BasElv and FacVal. Extents are not updated.
    ''' </summary>
    Public Sub ApplyFactor(ByVal BasElv As Double, ByVal FacOpt As CloudSupport.FactorMode, ByVal FacVal As Double)
        Dim CurVal As Double = 0.0
        For PntInd As Integer = 0 To _DatLst.Count - 1
            Dim TstRec As CloudSupport.CloudPoint = _DatLst(PntInd)
            If TstRec.S = 1 Then
                CurVal = TstRec.Z
                Select Case FacOpt
                    Case CloudSupport.FactorMode.Add
                        CurVal = BasElv + ((CurVal - BasElv) + FacVal)
                    Case CloudSupport.FactorMode.Subtract
                        CurVal = BasElv + ((CurVal - BasElv) - FacVal)
                    Case CloudSupport.FactorMode.Multiply
                        CurVal = BasElv + ((CurVal - BasElv) * FacVal)
                    Case CloudSupport.FactorMode.Divide
                        CurVal = BasElv + ((CurVal - BasElv) / FacVal)
                    Case CloudSupport.FactorMode.Invert
                        CurVal = GenDouble.Inverted(CurVal)
                End Select
                TstRec.Z = CurVal
                _DatLst(PntInd) = TstRec
            End If
        Next
    End Sub

    ''' <summary>
    ''' Compares every active record with every other active record, n × (n - 1) pairs, so run time
    ''' grows with the square of the count. A pair matches when its Z difference is within VerTol
    ''' and its horizontal distance within HorTol. With RetInt -1 the outer record is marked when it
    ''' is above the inner one, with 1 the inner record is marked when it is above the outer one,
    ''' and any other value marks nothing.
    ''' </summary>
    Public Sub ApplyRelative(ByVal HorTol As Double, ByVal VerTol As Double, ByVal RetInt As Integer)
        Dim IntPrd As Integer
        Dim DifElv As Double
        Dim DifEas As Double
        Dim DifNor As Double
        Dim DifHor As Double
        Dim PrgPrd As Integer
        Dim TstRec As CloudSupport.CloudPoint = Nothing
        Dim TotPnt As Integer = _DatLst.Count - 1
        SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Evaluating:", 100)
        For PntInd As Integer = 0 To TotPnt
            Dim ThsRec As CloudSupport.CloudPoint = _DatLst(PntInd)
            If ThsRec.S = 1 Then
                For CpnInd As Integer = 0 To TotPnt
                    If _DatLst(CpnInd).S = 1 Then
                        If Not PntInd.Equals(CpnInd) Then
                            ' Check Variance
                            DifElv = _DatLst(PntInd).Z - _DatLst(CpnInd).Z
                            ' The Z test runs first, so the square root is computed only for pairs
                            ' within VerTol.
                            If Math.Abs(DifElv) <= VerTol Then
                                ' Check Horizontal
                                DifEas = _DatLst(PntInd).X - _DatLst(CpnInd).X
                                DifNor = _DatLst(PntInd).Y - _DatLst(CpnInd).Y
                                DifHor = Math.Sqrt(DifNor * DifNor + DifEas * DifEas)
                                If DifHor <= HorTol Then
                                    If RetInt = -1 And DifElv > 0.0 Then
                                        TstRec = _DatLst(PntInd)
                                        TstRec.S = 0
                                        _DatLst(PntInd) = TstRec
                                    ElseIf RetInt = 1 And DifElv < 0.0 Then
                                        TstRec = _DatLst(CpnInd)
                                        TstRec.S = 0
                                        _DatLst(CpnInd) = TstRec
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                ' Progress is a whole percent; for example, record 500 of 1000 (TotPnt 999) gives
                ' 50. ProgressBump and DoEvents run only when that percent changes, not once per
                ' record.
                PrgPrd = (PntInd / Math.Max(TotPnt, 1)) * 100
                If PrgPrd <> IntPrd Then
                    SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                    IntPrd = PrgPrd
                    GenSystem.DoEvents()
                End If
            End If
        Next
        SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
    End Sub

    ''' <summary>
    ''' Marks active records whose Z lies more than TolVal above the nearest lower multiple of
    ''' IntVal. Example: Z 102.35 with IntVal 0.5 gives Int(204.7) = 204, a remainder of 0.35, so
    ''' the record is marked when TolVal is 0.1. Int rounds down, so Z -1.2 with IntVal 1 leaves
    ''' 0.8, and a Z just below a multiple, such as 101.99, leaves 0.49 and is marked too.
    ''' </summary>
    Public Sub ApplyThrowOut(ByVal IntVal As Double, ByVal TolVal As Double)
        Dim LimVar As Double = 0.0
        For PntInd As Integer = 0 To _DatLst.Count - 1
            Dim TstRec As CloudSupport.CloudPoint = _DatLst(PntInd)
            If TstRec.S = 1 Then
                LimVar = TstRec.Z - (Int(TstRec.Z / IntVal) * IntVal)
                If Math.Abs(LimVar) > TolVal Then
                    TstRec.S = 0
                    _DatLst(PntInd) = TstRec
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets Z on every record, including those with S = 0; the stored extents keep their old Z
    ''' range.
    ''' </summary>
    Public Sub SetElevations(ByVal NewElv As Double)
        Dim ChgRec As CloudSupport.CloudPoint = Nothing
        For PntInd As Integer = 0 To _DatLst.Count - 1
            ChgRec = _DatLst(PntInd)
            ChgRec.Z = NewElv
            _DatLst(PntInd) = ChgRec
        Next
    End Sub

#End Region

#Region " IDisposable Support "

    ''' <summary>
    ''' Clears and releases the record list on the first call only; after that, members that use
    ''' _DatLst raise NullReferenceException. _Disposed is set even when Disposing is False.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal Disposing As Boolean)
        If Not _Disposed Then
            If Disposing Then
                _DatLst.Clear()
                _DatLst = Nothing
            End If
        End If
        _Disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Tells the runtime not to run a finalizer for this object, since disposal has already
        ' been done.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
