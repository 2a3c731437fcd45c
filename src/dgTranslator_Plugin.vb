' Translates a comma-separated measurement report into per-sample records and hands each one to
' the base plugin's export. dgTranslate scans lines until one matches a known column-header
' layout. From that line it takes the positions of the name, control, nominal and tolerance
' columns and the columns that hold samples, and it creates one child record per sample. It then
' reads every data row into a measurement list and a parallel list of comma-joined sample values,
' spreads X/Y/Z nominals across rows that share a name, and turns tolerances into absolute limits.
' Each sample then gets its own measurement array, is checked against _ValidMeasArray unless the
' load is nominal, and is exported when it passes; _cdbl supplies the tolerant number parsing used
' throughout.
Imports System.IO
Imports System.Text


Public Class dgTranslator_Plugin
    Inherits dgBASE_TRANS.dgBASE_TRANS_Plugin
    ''' <summary>
    ''' Sentinel written as the actual value when a sample cell is blank or cannot be parsed as a
    ''' number.
    ''' </summary>
    Const dblNULLVALUE As Double = 99999999.0
    Const DEVATION_BASED As Boolean = False
    Const ISZEROBASEDSPECS = False
    ''' <summary>
    ''' Entry point for the base plugin; SampleArray is passed ByRef because dgTranslate grows it
    ''' with ReDim Preserve, one element per sample column found in the header.
    ''' </summary>
    Public Overrides Function Translate(ByRef SampleArray() As ErrorsAndEvents.Dcs_DataPullSession_ChildInfo) As Integer
        Return dgTranslate(SampleArray)
    End Function

    ''' <summary>
    ''' Returns True as soon as source_txt begins with any entry of paramList and False for an empty
    ''' list. The case-insensitive mode upper-cases both sides before comparing.
    ''' </summary>
    Private Function startsWithOneOf(ByVal source_txt As String, ByRef paramList As List(Of String), ByVal caseSensitive As Boolean) As Boolean
        For Each param As String In paramList
            If caseSensitive Then
                If source_txt.StartsWith(param) Then Return True
            Else
                If source_txt.ToUpper.StartsWith(param.ToUpper) Then Return True
            End If

        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the result of the last sample's export, or the negative validation code that blocked
    ''' it, and 0 when nothing was exported. The status of each sample is reported through
    ''' SampleArray.
    ''' </summary>
    Private Function dgTranslate(ByRef SampleArray() As ErrorsAndEvents.Dcs_DataPullSession_ChildInfo) As Integer
        'a couple of notes
        'current file format accommodates only one type of measurement in the file. However at this point it is discovered that 
        ' the device can export more than one measurement type (I1-, I3-, I4- etc..)
        Dim strTranslatorVer As String = "2.0.2"

        dcs_Stdio.AddStatusLog("DCSTRANS_Polyworks1:v." & strTranslatorVer, LogFile, 0)
        ' Latin-1 keeps single-byte characters such as the ± sign in tolerance cells readable,
        ' which the ± branch of the tolerance parsing depends on.
        Dim encoding As Encoding = Encoding.GetEncoding("iso-8859-1") ' instead of ascii

        Dim iNumFeatOut As Integer
        ' Largest allowed distance between an actual value and the reference nominal for a
        ' measurement to count as a proximity match.
        Dim dblPointProx_thresh As Double = 30.0
        Dim dblPercentInSpec_thresh As Double = 80.0
        Dim dblPercentFeatMatch_thresh As Double = 80.0
        Dim dblPercentInTol_thresh As Double = 0.0

        Dim isNomFile As Boolean = False 'If the subroutine is loading Nominal data or not.(Cases with both Nominal and Actl)
        ' The load is treated as nominal when the header says so or when no reference measurement
        ' is loaded, and in both cases the validation against _ValidMeasArray is skipped.
        If defHeader.IsNominal = 1 Or _ValidMeasArray(0) Is Nothing Then isNomFile = True

        Dim TotalFeatMatches As Integer = 0, NumInSpecMatch As Integer = 0, NumProximityMatch As Integer = 0

        ' Copy of the incoming header that is passed to each export; defSINGLEOUTFILE starts at 0
        ' here and is switched to 1 after the first export.
        Dim headerX As New PluginInterface.PluginCommon.HeadRecType()
        headerX.defPARTID = defHeader.defPARTID
        headerX.defDATIME = defHeader.defDATIME
        headerX.dtDATIME = defHeader.dtDATIME
        headerX.defPLANT = defHeader.defPLANT
        headerX.defOPERATOR = defHeader.defOPERATOR
        headerX.defCMM = defHeader.defCMM
        headerX.defCMMPROG = defHeader.defCMMPROG
        headerX.defSHIFT = defHeader.defSHIFT
        headerX.defTOOL = defHeader.defTOOL
        headerX.defPath = defHeader.defPath
        headerX.defOutFileFormat = defHeader.defOutFileFormat
        headerX.defOutFileName = defHeader.defOutFileName
        headerX.defOutFileType = defHeader.defOutFileType
        headerX.defSINGLEOUTFILE = 0
        headerX.defVEHFAM = defHeader.defVEHFAM
        headerX.defTCPIP = defHeader.defTCPIP
        headerX.defSUPCODE = defHeader.defSUPCODE
        headerX.defRELORG = defHeader.defRELORG
        headerX.defLAB = defHeader.defLAB
        headerX.defDIVISION = defHeader.defDIVISION
        headerX.defDATAMEASTYPE = defHeader.defDATAMEASTYPE
        headerX.defBUILDTYPE = defHeader.defBUILDTYPE
        headerX.defPROGRAM = defHeader.defPROGRAM
        headerX.defDATASETNAME = defHeader.defDATASETNAME

        headerX.defDATASOURCE_ID = defHeader.defDATASOURCE_ID
        headerX.defPARTNUM_ID = defHeader.defPARTNUM_ID
        headerX.defDATASET_ID = defHeader.defDATASET_ID
        headerX.defDEVICE_ID = defHeader.defDEVICE_ID
        headerX.IsNominal = defHeader.IsNominal

        Dim nSampleCount As Integer = -1
        Dim SampleMeasArray() As ErrorsAndEvents.Dcs_DataPullSessionInfo.MEASTYPE
        Dim uid As String = System.IO.Path.GetFileNameWithoutExtension(_strOrigFileName)  'no extension
        'read cmm programs
        Dim SequenceIndex As Integer = -1
        ' Known header layouts. A header line is recognised when it starts with one of these
        ' texts, compared without regard to case after quotes are stripped.
        Dim units_proto As String = "Units,Object,Control,Nominal,Tolerance"
        Dim feat_proto As String = "Feature Name,Control,Nominal,Tolerance"
        Dim units_proto_2 As String = "Units,Object,Control, NOMINAL ,   +TOL  ,   -TOL  ,"
        Dim feat_proto_2 As String = "Description,Axis, NOMINAL ,   +TOL  ,   -TOL  "
        Dim divchars_proto As String = "SR NO,Dimension / Characteristics,Control,Specification,Toll"
        Dim sekonic_proto As String = "Name,Control,Nom,Meas,Tol,Dev"
        ' Zero-based default column positions, used when a header matches case-insensitively but
        ' none of the exact-case branches below.
        Dim nameColIndex As Integer = 1
        Dim controlColIndex As Integer = 2
        Dim nomColIndex As Integer = 3
        Dim tolColIndex As Integer = 4
        Dim lslColIndex As Integer = -1
        Dim isTolOffset As Boolean = False
        ' Column where the first sample value sits. It is -1 for the single measured-column
        ' layout, where values are taken from measColIndex instead.
        Dim SheetCol As Integer = 5
        Dim measColIndex As Integer = -1
        Dim devColIndex As Integer = -1
        ' Fallback timestamp source for samples; each sample is offset from this time by its index
        ' in seconds.
        Dim inputLastModifiedDate As String = File.GetLastWriteTime(_strOrigFileName)
        ' Measurement rows in file order; each entry lines up by position with the same entry of
        ' measvaluesList.
        Dim meas_array As New List(Of meas_with_index)
        Dim currentIndex As Integer = -1
        Dim measvaluesList As New List(Of String)

        Dim fields() As String

        Try
            Dim strLine As String = ""
            Dim LineCount As Integer = 0
            Dim SheetRow As Integer = -1
            Dim AttribOffset As Integer = 4
            Dim AttributeNameList As New List(Of String)
            Dim FirstLine As String = ""
            Dim AttributeValueList As New List(Of String)

            Dim IsHeaderFound As Boolean = False
            ' ReadLine is used while looking for the header and ReadFields for data rows, so
            ' quoted data cells are split by the parser rather than by a plain comma split.
            Using parser As New FileIO.TextFieldParser(FileName, encoding)
                parser.TextFieldType = FileIO.FieldType.Delimited
                parser.Delimiters = New String() {","}

                If LineCount = 0 Then

                    Do Until parser.EndOfData
                        ' strLine keeps the previous raw line and FirstLine the current one, so
                        ' the divchars check below can see that the line before this one was the
                        ' header.
                        strLine = FirstLine
                        FirstLine = parser.ReadLine.Replace("""", "")
                        LineCount += 1

                        ' In the divchars layout the sample names sit on the line after the
                        ' header. SheetCol becomes the first non-blank cell of this line, and
                        ' cells from there up to a STATUS cell become the sample list. The loop
                        ' exits here only when a STATUS cell is found.
                        If strLine.ToUpper.StartsWith(divchars_proto.ToUpper) Then
                            SheetCol = -1
                            Dim tempList As New List(Of String)
                            AttributeValueList.Clear()
                            AttributeValueList.AddRange(FirstLine.ToUpper.Split(New Char() {","c}))

                            For istart As Integer = 0 To AttributeValueList.Count - 1
                                If SheetCol < 0 Then
                                    If AttributeValueList.Item(istart).Trim <> "" Then
                                        SheetCol = istart
                                        tempList.Add(AttributeValueList.Item(istart))
                                    End If
                                Else
                                    If AttributeValueList.Item(istart).ToUpper.Trim = "STATUS" Then
                                        AttributeValueList.Item(istart) = ""
                                        AttributeValueList.Clear()
                                        AttributeValueList.AddRange(tempList)
                                        Exit Do
                                    Else
                                        tempList.Add(AttributeValueList.Item(istart))
                                    End If
                                End If
                            Next
                        End If

                        Dim headerProto1 As String = "Object,Control"
                        ' The line is accepted as a header when it starts with any of the seven
                        ' layouts. Cells are then upper-cased and trimmed, so a cell such as "
                        ' NOMINAL " is looked up as NOMINAL.
                        If FirstLine.ToUpper.StartsWith(headerProto1.ToUpper) Or FirstLine.ToUpper.StartsWith(units_proto.ToUpper) Or FirstLine.ToUpper.StartsWith(feat_proto.ToUpper) Or FirstLine.ToUpper.StartsWith(units_proto_2.ToUpper) Or FirstLine.ToUpper.StartsWith(feat_proto_2.ToUpper) Or FirstLine.ToUpper.StartsWith(divchars_proto.ToUpper) Or FirstLine.ToUpper.StartsWith(sekonic_proto.ToUpper) Then
                            'Polyworks 9 Report Format (CSV)
                            'Feature Name,Control,Nominal,Tolerance,Meas,TolLow,TolUp,Dev,Outtol,Act mod
                            'A,Conpos:Estimated,Plane[1],Perpendicularity[(1) relative to (p1)],N/A,0.150000,0.300000,-0.194771,No,A,
                            'X,Control,Nominal,Tolerance,Meas,TolLow,TolUp,Dev,Outtol,Act mod
                            'E1_XP,Conpos:Estimated,2662,2662.582680, N/A ,-0.200000,0.200000,-0.582680,No,E1_XP,
                            'Units,Object,Control,Nominal,+Tol,-Tol,Actual,Deviation,+Amt,-Amt,OOT?

                            AttributeValueList.Clear()
                            AttributeValueList.AddRange(FirstLine.ToUpper.Split(New Char() {","c}))
                            For istart As Integer = 0 To AttributeValueList.Count - 1
                                AttributeValueList.Item(istart) = AttributeValueList.Item(istart).ToUpper.Trim
                            Next
                            ' The branches below compare with exact case, so their order matters:
                            ' the Units/Object layouts are tried first, and a Tolerance column
                            ' wins over a USL/LSL pair.
                            If FirstLine.StartsWith(units_proto) Or FirstLine.StartsWith(headerProto1) Then
                                nameColIndex = AttributeValueList.IndexOf("Object".ToUpper)
                                controlColIndex = AttributeValueList.IndexOf("Control".ToUpper)
                                nomColIndex = AttributeValueList.IndexOf("Nominal".ToUpper)
                                tolColIndex = AttributeValueList.IndexOf("Tolerance".ToUpper)
                                ' Without a Tolerance cell the upper and lower spec columns are
                                ' used, and samples start right after the LSL column.
                                If tolColIndex = -1 Then
                                    tolColIndex = AttributeValueList.IndexOf("USL")
                                    lslColIndex = AttributeValueList.IndexOf("LSL")
                                    SheetCol = lslColIndex + 1
                                Else
                                    SheetCol = tolColIndex + 1
                                End If
                            ElseIf FirstLine.StartsWith(feat_proto) Then
                                nameColIndex = AttributeValueList.IndexOf("Feature Name".ToUpper)
                                controlColIndex = AttributeValueList.IndexOf("Control".ToUpper)
                                nomColIndex = AttributeValueList.IndexOf("Nominal".ToUpper)
                                tolColIndex = AttributeValueList.IndexOf("Tolerance".ToUpper)
                                SheetCol = tolColIndex + 1
                            ElseIf FirstLine.StartsWith(units_proto_2) Then
                                nameColIndex = AttributeValueList.IndexOf("Object".ToUpper)
                                controlColIndex = AttributeValueList.IndexOf("Control".ToUpper)
                                nomColIndex = AttributeValueList.IndexOf("Nominal".ToUpper)
                                tolColIndex = AttributeValueList.IndexOf("Tolerance".ToUpper)
                                SheetCol = tolColIndex + 1
                            ElseIf FirstLine.StartsWith(feat_proto_2) Then
                                nameColIndex = AttributeValueList.IndexOf("Description".ToUpper)
                                controlColIndex = AttributeValueList.IndexOf("Axis".ToUpper)
                                nomColIndex = AttributeValueList.IndexOf("Nominal".ToUpper)
                                tolColIndex = AttributeValueList.IndexOf("Tolerance".ToUpper)
                                SheetCol = tolColIndex + 1
                            ElseIf FirstLine.StartsWith(divchars_proto) Then
                                nameColIndex = AttributeValueList.IndexOf("Dimension / Characteristics".ToUpper)
                                controlColIndex = AttributeValueList.IndexOf("Control".ToUpper)
                                nomColIndex = AttributeValueList.IndexOf("Specification".ToUpper)
                                tolColIndex = AttributeValueList.IndexOf("Toll".ToUpper)
                                SheetCol = tolColIndex + 1
                            ElseIf FirstLine.StartsWith(sekonic_proto) Then
                                ' In this layout each row carries one measured value in its own
                                ' column, so the file holds a single sample named after the input
                                ' file.
                                nameColIndex = AttributeValueList.IndexOf("Name".ToUpper)
                                controlColIndex = AttributeValueList.IndexOf("Control".ToUpper)
                                nomColIndex = AttributeValueList.IndexOf("Nom".ToUpper)
                                tolColIndex = AttributeValueList.IndexOf("Tol".ToUpper)

                                SheetCol = -1
                                measColIndex = AttributeValueList.IndexOf("Meas".ToUpper)
                                devColIndex = AttributeValueList.IndexOf("Dev".ToUpper)
                                SheetRow = 1

                                AttributeValueList.Clear()
                                AttributeValueList.Add(uid)
                            End If

                            ' Layouts whose header has no "Tolerance" cell use +TOL as the upper
                            ' column and -TOL as the lower column, both offsets from the nominal.
                            If tolColIndex = -1 Then
                                tolColIndex = AttributeValueList.IndexOf("+TOL".ToUpper)
                                lslColIndex = AttributeValueList.IndexOf("-TOL".ToUpper)
                                isTolOffset = True
                            End If
                            ' Equal upper and lower indexes mark a single tolerance column; the
                            ' tolerance parsing later tells the one-column and two-column cases
                            ' apart this way.
                            If lslColIndex = -1 Then lslColIndex = tolColIndex 'single tol
                            ' Samples begin one column after the last tolerance column. For
                            ' example, with the header Object,Control,Nominal,Tolerance,S1,S2 the
                            ' tolerance index is 3, SheetCol becomes 4, and removing the first 4
                            ' cells leaves S1 and S2 as sample names.
                            If SheetCol > -1 Then SheetCol = lslColIndex + 1
                            ' A layout that lacks any of the four required columns stops the
                            ' translation, and the outer Catch marks the first sample with status
                            ' -9.
                            If nameColIndex = -1 Or controlColIndex = -1 Or nomColIndex = -1 Or tolColIndex = -1 Then
                                Throw New Exception("Invalid or unknown file format")
                            End If


                            If measColIndex = -1 Then
                                ' Leaves only the sample names in AttributeValueList; each
                                ' remaining cell becomes one sample's sequence number.
                                AttributeValueList.RemoveRange(0, SheetCol)
                            End If
                            IsHeaderFound = True
                            ' A blank first sample cell means the names follow on a later line, so
                            ' scanning continues; the divchars branch above then reads them from
                            ' the next line.
                            If AttributeValueList.Item(0).Trim = "" Then
                                'First line is blank, then just read and ignore.

                            Else
                                Exit Do
                            End If
                        Else
                            'ignore the line and continue
                        End If
                    Loop

                End If
                If IsHeaderFound = False Then Throw New ArgumentException("Column header line not found:" & units_proto)
                ' Sample records are created only when data lines remain after the header.
                If Not parser.EndOfData Then
                    For Each jsn As String In AttributeValueList
                        dcs_Stdio.AddStatusLog("JSNstring:" & jsn, LogFile, 0)
                        nSampleCount += 1
                        ReDim Preserve SampleArray(nSampleCount)
                        SampleArray(nSampleCount) = New ErrorsAndEvents.Dcs_DataPullSession_ChildInfo

                        SampleArray(nSampleCount).TranslationStartDateTime = Now
                        SampleArray(nSampleCount).TranslationEndDateTime = Now
                        SampleArray(nSampleCount).FileFormatValidity = "Invalid"

                        SampleArray(nSampleCount).DPSessionParentID = _Sessionid
                        SampleArray(nSampleCount).InitChild(ConnString)
                        SampleArray(nSampleCount).S_SequenceNumber = jsn
                        ' LoadType is taken from _HeaderRec, while the nominal checks elsewhere in
                        ' this method use defHeader.
                        If _HeaderRec.IsNominal = 1 Then
                            SampleArray(nSampleCount).LoadType = "Nominal"
                        Else
                            SampleArray(nSampleCount).LoadType = "Actual"
                        End If
                        Try
                            ' The date comes from AttributeNameList when it has an entry for this
                            ' sample. Otherwise the file's last write time plus the sample index
                            ' in seconds is used, so the third sample (index 2) is stamped two
                            ' seconds later. A date that cannot be converted falls back to the
                            ' current time.
                            If AttributeNameList.Count > nSampleCount Then
                                SampleArray(nSampleCount).S_DateTime = Convert.ToDateTime(AttributeNameList.Item(nSampleCount))
                            Else
                                SampleArray(nSampleCount).S_DateTime = Convert.ToDateTime(inputLastModifiedDate).AddSeconds(nSampleCount)
                            End If

                        Catch ex As Exception
                            SampleArray(nSampleCount).S_DateTime = Now
                        End Try
                    Next
                End If

                ' SheetRow now holds the number of samples, which sets how many value cells each
                ' data row must supply.
                SheetRow = SampleArray.Length
                ' nSampleCount stays -1 while rows are read, so an error in this phase is recorded
                ' on the first sample by the Catch block.
                nSampleCount = -1
                Dim measName As String = ""
                Dim measDir As String = ""
                Do Until parser.EndOfData

                    fields = parser.ReadFields
                    LineCount += 1

                    If fields.Length < 1 Then Continue Do

                    ' Header text repeated inside the data is skipped. A blank name clears the
                    ' name and direction, so that row fails the keep test below.
                    If fields(nameColIndex).ToUpper.Trim = "UNITS".ToUpper Or fields(nameColIndex).ToUpper.Trim = "Feature Name".ToUpper Or fields(nameColIndex).ToUpper.Trim = "Description".ToUpper Or fields(nameColIndex).ToUpper.Trim = "Object".ToUpper Then
                        Continue Do
                    ElseIf fields(nameColIndex).Trim = "" Then
                        measName = ""
                        measDir = ""
                    Else
                        ' Control text ending in X, Y or Z becomes that axis, and distance-like or
                        ' placeholder entries become V. Any other control text is kept as it
                        ' stands, so it has to equal DEV to match a reference entry during
                        ' validation.
                        measDir = fields(controlColIndex).Trim
                        If measDir.EndsWith(" x", StringComparison.OrdinalIgnoreCase) Then
                            measDir = "X"
                        ElseIf measDir.EndsWith(" Y", StringComparison.OrdinalIgnoreCase) Then
                            measDir = "Y"
                        ElseIf measDir.EndsWith(" Z", StringComparison.OrdinalIgnoreCase) Then
                            measDir = "Z"
                        ElseIf measDir = "3D Distance" Then
                            measDir = "V"
                        ElseIf measDir.Trim = "?" Then
                            measDir = "V"
                        ElseIf measDir.Trim = "" Then
                            measDir = "V"
                        ElseIf measDir.Trim = "----" Then
                            measDir = "V"
                        ElseIf measDir.Trim = "M" Then
                            measDir = "V"
                        End If

                        measName = fields(nameColIndex).Trim
                    End If

                    ' A row is kept only if it has a name, a direction, and at least AttribOffset,
                    ' or SheetCol when the samples start later, plus one field per sample. For
                    ' example, 3 samples need 7 fields.
                    If fields.Length >= Math.Max(AttribOffset, SheetCol) + SheetRow And measName.Length > 0 And measDir.Length > 0 Then
                        Dim input As New meas_with_index
                        currentIndex += 1
                        input.MeasName = measName
                        input.Index = currentIndex
                        input.MeasDir = measDir
                        ' Blank or unparseable nominals become 0.0 through _cdbl's default, and
                        ' n/a is also mapped to 0.0 explicitly.
                        Dim nom As Double
                        nom = _cdbl(fields(nomColIndex), 0.0)
                        If fields(nomColIndex).Trim = "" Or fields(nomColIndex) = "n/a" Then
                            input.nom = 0.0
                        Else

                            input.nom = nom
                        End If

                        ' nom is reset so the limits below are stored as offsets from the nominal;
                        ' they become absolute limits later, in the pass that spreads the
                        ' nominals.
                        nom = 0.0
                        ' Handles "upper/lower" text: 0.2/-0.1 gives offsets +0.2 and -0.1, and
                        ' with a nominal of 10 these become the limits 10.2 and 9.9.
                        If fields(tolColIndex).Contains("/") Then
                            Dim arr() As String = fields(tolColIndex).Trim.Split(New Char() {"/"c})
                            input.udl = nom + _cdbl(arr(0), 0.0)
                            input.ldl = nom + _cdbl(arr(1), 0.0)
                        ElseIf fields(tolColIndex).Trim.Contains("±") Then
                            ' Everything before the ± sign is dropped, so "10 ±0.5" gives the
                            ' offsets +0.5 and -0.5.
                            Dim tolText As String = fields(tolColIndex).Substring(fields(tolColIndex).IndexOf("±")).Trim
                            input.udl = nom + _cdbl(tolText.Replace("±", "").Trim, 0.0)
                            input.ldl = nom + -1 * _cdbl(tolText.Replace("±", "").Trim, 0.0)
                        ElseIf fields(tolColIndex).Trim = "" Then
                            input.udl = nom + 1.0
                            input.ldl = nom + -1.0
                        ElseIf tolColIndex <> lslColIndex Then
                            input.udl = _cdbl(fields(tolColIndex), 0.0)
                            input.ldl = _cdbl(fields(lslColIndex), 0.0)
                            ' USL/LSL cells are absolute limits; +TOL/-TOL cells are already offsets.
                            If Not isTolOffset Then
                                input.udl = input.udl - input.nom
                                input.ldl = input.ldl - input.nom
                            End If
                        Else
                            ' A single numeric tolerance is taken as the upper offset, with the
                            ' lower limit equal to the nominal.
                            input.udl = nom + _cdbl(fields(tolColIndex).Trim, 0.0)
                            input.ldl = nom + 0.0
                        End If

                        meas_array.Add(input)
                        Dim MeasValue As String = ""

                        ' The single measured-column layout yields one value per row. Otherwise
                        ' the SheetRow cells starting at SheetCol are joined with commas in sample
                        ' order.
                        If measColIndex > -1 Or devColIndex > -1 Then
                            MeasValue = fields(measColIndex)
                        Else
                            Dim start As Integer = SheetCol
                            Dim stp As Integer = SheetCol + SheetRow - 1

                            For X As Integer = start To stp
                                If (X > SheetCol) Then MeasValue &= ","

                                MeasValue &= fields(X)

                            Next
                        End If

                        ' Stored at the same position as the row's meas_array entry; the later
                        ' re-sort by Index restores meas_array to this order so the two lists line
                        ' up again.
                        measvaluesList.Add(MeasValue)
                        SequenceIndex += 1

                    End If

                Loop
                'assign nominals to the measurement list.
                Dim xnom, ynom, znom As Double
                Dim measnamecur As String = ""
                Dim measNamePrev As String = ""

                ' Sorting by name puts rows of one feature next to each other. The walk below
                ' collects the X, Y and Z nominals of each name group and, when the name changes,
                ' writes them to every row of the previous group. For example, rows P1 X=100, P1
                ' Y=50, P1 Z=20 and P1 V all get xnom 100, ynom 50 and znom 20.
                meas_array.Sort(Function(x, y) x.MeasName.CompareTo(y.MeasName))
                For Each meas As meas_with_index In meas_array
                    measnamecur = meas.MeasName
                    If measNamePrev = "" Then measNamePrev = measnamecur
                    If measnamecur <> measNamePrev Then
                        Dim nomsAssigned As Integer = -1
                        For Each submeas As meas_with_index In meas_array
                            If submeas.MeasName = measNamePrev Then
                                nomsAssigned = 1
                                submeas.xnom = xnom
                                submeas.ynom = ynom
                                submeas.znom = znom
                            End If
                            ' The list is sorted by name, so the inner search can stop at the
                            ' first row past the matching group.
                            If submeas.MeasName <> measNamePrev And nomsAssigned = 1 Then Exit For
                        Next
                        xnom = 0.0
                        ynom = 0.0
                        znom = 0.0
                        measNamePrev = measnamecur
                    End If
                    Select Case meas.MeasDir.ToUpper
                        Case "X"
                            xnom = meas.nom
                        Case "Y"
                            ynom = meas.nom
                        Case "Z"
                            znom = meas.nom
                    End Select
                    ' Converts the stored offsets into absolute limits; this runs exactly once for
                    ' each row.
                    meas.ldl = meas.nom + meas.ldl
                    meas.udl = meas.nom + meas.udl
                Next
                ' The last name group has no following name change, so it is assigned here.
                For Each meas As meas_with_index In meas_array
                    If meas.MeasName = measnamecur Then
                        meas.xnom = xnom
                        meas.ynom = ynom
                        meas.znom = znom
                    End If
                Next
                ' Restores file order so that position i again refers to the same row in
                ' meas_array and measvaluesList.
                meas_array.Sort(Function(x, y) x.Index.CompareTo(y.Index))
                Dim nSampleIndex As Integer = -1
                For Each s_sample_info In SampleArray
                    nSampleIndex += 1
                    nSampleCount = nSampleIndex
                    iNumFeatOut = 0
                    uid = SampleArray(nSampleCount).S_SequenceNumber
                    ' SequenceIndex is the number of kept rows minus one, so the array holds one
                    ' entry per measurement row.
                    ReDim SampleMeasArray(SequenceIndex)
                    For i As Integer = 0 To meas_array.Count - 1
                        ' The value for this sample is the item at the sample's index in the
                        ' joined string; a blank or non-numeric item becomes the 99999999
                        ' sentinel.
                        Dim tmparr() As String = Split(measvaluesList.Item(i), ",")
                        meas_array.Item(i).actl = _cdbl(tmparr(nSampleIndex), dblNULLVALUE)
                        ' A new MEASTYPE is built for each sample, because the actl field of
                        ' meas_array is overwritten on every pass.
                        SampleMeasArray(i) = New ErrorsAndEvents.Dcs_DataPullSessionInfo.MEASTYPE
                        SampleMeasArray(i).actl = meas_array.Item(i).actl
                        SampleMeasArray(i).area = meas_array.Item(i).area
                        SampleMeasArray(i).description = meas_array.Item(i).description
                        SampleMeasArray(i).ldl = meas_array.Item(i).ldl
                        SampleMeasArray(i).udl = meas_array.Item(i).udl
                        SampleMeasArray(i).nom = meas_array.Item(i).nom
                        SampleMeasArray(i).MeasDir = meas_array.Item(i).MeasDir
                        SampleMeasArray(i).MeasName = meas_array.Item(i).MeasName
                        SampleMeasArray(i).xnom = meas_array.Item(i).xnom
                        SampleMeasArray(i).ynom = meas_array.Item(i).ynom
                        SampleMeasArray(i).znom = meas_array.Item(i).znom
                    Next
                    SampleArray(nSampleCount).FileFormatValidity = "Valid"
                    SampleArray(nSampleCount).FeaturesRead = SampleMeasArray.GetLength(0)


                    If Not isNomFile Then
                        TotalFeatMatches = 0
                        NumInSpecMatch = 0
                        NumProximityMatch = 0
                        Dim recs_expected_proto As Integer
                        recs_expected_proto = 0
                        ' Each measurement is matched against reference entries whose direction is
                        ' DEV, by comparing Name_Direction strings. Only the first matching entry
                        ' counts. A match counts for proximity when the actual value lies within
                        ' 30 of the reference nominal, and counts as in spec when it falls between
                        ' the reference limits, both limits included.
                        For X As Integer = 0 To UBound(SampleMeasArray)
                            Dim fstr As String
                            SampleMeasArray(X).valid_featmatch = 0
                            SampleMeasArray(X).valid_proximity = 0
                            SampleMeasArray(X).valid_InSpec = 0
                            For i As Integer = 0 To UBound(_ValidMeasArray)
                                If _ValidMeasArray(i).MeasDir = "DEV" Then
                                    fstr = SampleMeasArray(X).MeasName & "_" & SampleMeasArray(X).MeasDir
                                    If fstr = _ValidMeasArray(i).MeasName & "_" & _ValidMeasArray(i).MeasDir Then
                                        recs_expected_proto += 1
                                        SampleMeasArray(X).valid_featmatch = 1
                                        TotalFeatMatches += 1
                                        If Math.Abs(SampleMeasArray(X).actl - _ValidMeasArray(i).nom) < dblPointProx_thresh Then
                                            SampleMeasArray(X).valid_proximity = 1
                                            NumProximityMatch += 1
                                        End If

                                        If SampleMeasArray(X).actl <= _ValidMeasArray(i).udl And SampleMeasArray(X).actl >= _ValidMeasArray(i).ldl Then
                                            SampleMeasArray(X).valid_InSpec = 1
                                            NumInSpecMatch += 1
                                        End If

                                        Exit For
                                    End If
                                End If
                            Next
                        Next
                        SampleArray(nSampleCount).NumNominals = recs_expected_proto

                        ' Percentages are taken over all features read, not over the matches. For
                        ' example, 50 features with 45 matches give 90 percent, and 38 proximity
                        ' hits give 76 percent.
                        recs_expected_proto = SampleArray(nSampleCount).FeaturesRead
                        SampleArray(nSampleCount).PercentFeatureMatch = TotalFeatMatches / recs_expected_proto * 100.0
                        SampleArray(nSampleCount).PercentInSpecMatch = NumInSpecMatch / recs_expected_proto * 100.0
                        SampleArray(nSampleCount).PercentProximityMatch = NumProximityMatch / recs_expected_proto * 100.0
                        SampleArray(nSampleCount).NumFeatureMatch = TotalFeatMatches
                        SampleArray(nSampleCount).NumProximityMatch = NumProximityMatch
                        SampleArray(nSampleCount).NumInSpecMatch = NumInSpecMatch
                        ' Checks run in order and the first failure sets the code: feature match
                        ' below 80 percent gives -2, and proximity below the 80 percent held in
                        ' dblPercentInSpec_thresh gives -3. The in-spec check compares against
                        ' 0.0, which any non-negative percentage passes.
                        If SampleArray(nSampleCount).PercentFeatureMatch < dblPercentFeatMatch_thresh Then
                            iNumFeatOut = -2
                            SampleArray(nSampleCount).ReportSentMessage = " SampleID: [" & uid & "] - Failed MeasName Validation."

                        ElseIf SampleArray(nSampleCount).PercentProximityMatch < dblPercentInSpec_thresh Then  'So it passes the valid features test but fails to fit criteria then
                            iNumFeatOut = -3
                            SampleArray(nSampleCount).ReportSentMessage = " SampleID: [" & uid & "] - Failed Proximity Validation."

                        ElseIf SampleArray(nSampleCount).PercentInSpecMatch < dblPercentInTol_thresh Then  'So it passes the valid features test but fails to fit criteria then
                            iNumFeatOut = -4
                            SampleArray(nSampleCount).ReportSentMessage = " SampleID: [" & uid & "] - Failed SpecLimit Validation."
                        End If
                    End If

                    SampleArray(nSampleCount).TranslationEndDateTime = Now
                    ' iNumFeatOut starts at 0 for each sample, and validation may set a negative
                    ' code. Values of -2 and below skip the export.
                    If iNumFeatOut > -2 Then        'to disable export of invalid files to xml/db
                        ' Each export receives a one-element array, so each sample is written on
                        ' its own with its own sequence number and timestamp.
                        Dim SampleInfoArray(0) As ErrorsAndEvents.Dcs_DataPullSession_ChildInfo
                        SampleInfoArray(0) = SampleArray(nSampleCount)
                        'Export data to database
                        iNumFeatOut = MyBase.ExportData(SampleInfoArray, SampleMeasArray, SampleArray(nSampleCount).S_SequenceNumber, SampleArray(nSampleCount).S_DateTime.ToString("MM/dd/yyyy HH:mm:ss"), headerX, LogFile, OriginalFileName, ConnString, CBool(headerX.defSINGLEOUTFILE))

                        ' The first export receives False for the single-file flag and every later
                        ' sample receives True.
                        headerX.defSINGLEOUTFILE = 1 ' one sample per file.

                        ' For an actual load, an export result of zero or less is kept as the
                        ' sample's status, together with a possible-duplicate message.
                        If iNumFeatOut <= 0 And defHeader.IsNominal <> 1 Then
                            SampleArray(nSampleCount).ReportSentMessage = " SampleID: [" & uid & "] -Data not inserted to database. Possible duplicate file."
                            SampleArray(nSampleCount).Status = iNumFeatOut
                        Else
                            SampleArray(nSampleCount).Status = 1
                        End If
                        ' Nominal loads are also written to a .NOM file next to the input. Actual
                        ' loads are written to a .ACTL file when _ValidationRule_ID is 2 or
                        ' higher. Both calls pass the full SampleArray.
                        If defHeader.IsNominal = 1 Then
                            'Export data to CSV
                            MyBase.ExportData_DB2CSV(SampleArray, SampleMeasArray, SampleArray(nSampleCount).S_SequenceNumber, SampleArray(nSampleCount).S_DateTime.ToString("MM/dd/yyyy HH:mm:ss"), defHeader, LogFile, _strOrigFileName, _strOrigFileName & ".NOM")
                        End If
                        If defHeader.IsNominal = 0 And _ValidationRule_ID >= 2 Then
                            MyBase.ExportData_DB2CSV(SampleArray, SampleMeasArray, SampleArray(nSampleCount).S_SequenceNumber, SampleArray(nSampleCount).S_DateTime.ToString("MM/dd/yyyy HH:mm:ss"), defHeader, LogFile, _strOrigFileName, _strOrigFileName & ".ACTL")
                        End If
                        SampleArray(nSampleCount).LoadEndDateTime = Now
                        SampleArray(nSampleCount).FeaturesLoaded = iNumFeatOut
                    Else
                        SampleArray(nSampleCount).Status = iNumFeatOut
                    End If
                Next

                parser.Close()
            End Using

        Catch ex As Exception
            ' Errors are printed to the debug output and also logged.
            Debug.Print(ex.Message & vbNewLine & ex.StackTrace)
            ' Errors are logged, and the sample at the current nSampleCount, or the first sample
            ' while there is none, is marked with status -9.
            dcs_Stdio.AddStatusLog("File could not be read:" & FileName & "| error: " & ex.Message, LogFile, 0)
            If nSampleCount < 0 Then nSampleCount = 0
            SampleArray(nSampleCount).TranslationEndDateTime = Now
            SampleArray(nSampleCount).LoadEndDateTime = Now
            SampleArray(nSampleCount).Status = -9
            SampleArray(nSampleCount).ReportSentMessage = "File could not be read:" & FileName & "| error: " & ex.Message
        End Try
        Return iNumFeatOut

    End Function

    ''' <summary>
    ''' This splits only where a double quote is directly followed by a comma. A piece is unquoted
    ''' only when it is at least two characters long and both starts and ends with a quote.
    ''' </summary>
    Public Function SplitTrim(ByVal Text As String, Optional ByVal DelimiterTbl As String = " ", Optional ByVal TrimChar As String = """") As String()
        Dim tmparr() As String
        tmparr = Text.Split(New String() {""","}, StringSplitOptions.None)
        Try
            For index As Integer = 0 To tmparr.GetUpperBound(0)
                Dim info As String = tmparr(index)
                If info.Length > 1 And info.StartsWith("""") And info.EndsWith("""") Then
                    info = info.Substring(1)
                    info = info.Substring(0, info.Length - 1)
                    tmparr(index) = info
                End If
            Next
        Catch ex As Exception

        End Try

        Return tmparr
    End Function

    ''' <summary>
    ''' Splits Text on any character found in DelimiterTbl and treats a run of delimiters as one
    ''' break, with leading and trailing delimiters ignored. For example, "12  4.5" with a space
    ''' delimiter gives 12 and 4.5.
    ''' </summary>
    Public Function SplitTbl(ByVal Text As String, Optional ByVal DelimiterTbl As String = " ") As String()
        ' Starts with room for 11 items and grows by 10 whenever an item would fall past the end.
        Dim avalues(10) As String
        Dim lngStartPosition As Long
        Dim lngTextLength As Long, i As Long
        Dim lngItemCount As Long

        lngTextLength = Len(Text)
        For i = 1 To lngTextLength
            If InStr(DelimiterTbl, Mid$(Text, i, 1)) <> 0 Then
                ' Positions are 1-based, so 0 marks that no item is open and any other value is
                ' where the current item began.
                If lngStartPosition Then
                    If lngItemCount > UBound(avalues) Then
                        ReDim Preserve avalues(lngItemCount + 10)
                    End If
                    avalues(lngItemCount) = Mid$(Text, lngStartPosition, i - lngStartPosition)
                    lngItemCount = lngItemCount + 1
                    lngStartPosition = 0
                End If
            Else
                If lngStartPosition = 0 Then
                    lngStartPosition = i
                End If
            End If
        Next
        ' After the loop i is one past the last character, so this length takes the final item up
        ' to the end of the text.
        If lngStartPosition Then
            If lngItemCount > UBound(avalues) Then
                ReDim Preserve avalues(lngItemCount + 10)
            End If
            avalues(lngItemCount) = Mid$(Text, lngStartPosition, i - lngStartPosition)
            lngItemCount = lngItemCount + 1
        End If
        ' The array is cut down to the items actually found; when none were found the result falls
        ' back to Split of an empty string.
        If lngItemCount > 0 Then
            ReDim Preserve avalues(lngItemCount - 1)
            SplitTbl = avalues
        Else
            SplitTbl = Split("")
        End If
    End Function

    ''' <summary>
    ''' Returns the 99999999 sentinel for a null or empty string or for text that CDbl cannot
    ''' convert; conversion follows the current culture.
    ''' </summary>
    Private Function text2DoubleOrNull(ByVal str As String) As Double
        Dim result As Double = dblNULLVALUE
        If String.IsNullOrEmpty(str) Then
            result = dblNULLVALUE
        Else
            Try
                result = CDbl(str)
            Catch ex As Exception
                result = dblNULLVALUE
            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns defval for blank or unparseable text, otherwise the trimmed text parsed with the
    ''' current culture's number format.
    ''' </summary>
    Private Function _cdbl(ByVal str As String, ByVal defval As Double) As Double
        Dim result As Double = defval
        If str.Trim = "" Then
            Return result
        Else
            Dim parsed As Double
            If Double.TryParse(str.Trim, parsed) Then result = parsed
            Return result
        End If
    End Function

    ''' <summary>
    ''' Measurement row that also records its position in the file, so meas_array can be sorted by
    ''' name for the nominal pass and then sorted back to stay aligned with measvaluesList.
    ''' </summary>
    Private Class meas_with_index
        Inherits ErrorsAndEvents.Dcs_DataPullSessionInfo.MEASTYPE
        Public Index As Integer

    End Class

End Class
