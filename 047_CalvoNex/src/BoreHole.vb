' Loads borehole records and their soil layers into boreHoleList from one of two sources: a
' comma-separated borehole file with an optional comma-separated materials file, or an Excel
' workbook with one sheet per boring. The text path reads a header row, maps header names to
' column indexes through SetBoreholeColumnIndexes or SetMaterialColumnIndexes, and turns each
' later row into a boreHole or a soilbox. Each soilbox is then attached to its boring through
' AddSoilBoxToBoring by a case-insensitive name match. The workbook path reads fixed cells through
' XLGetCellValueRowCol. Row-level problems are appended to the caller's errorList, while
' file-level exceptions are shown in message boxes and swallowed.
Imports DocumentFormat.OpenXml
Imports System.IO
Imports System.Runtime.InteropServices.ComTypes
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Office2013.Excel
Imports DocumentFormat.OpenXml.Office2010.Excel
Imports DocumentFormat.OpenXml.Spreadsheet
Imports System.Linq
''' <summary>
''' Holds every boring loaded by whichever constructor is used; callers read the result from
''' boreHoleList after construction.
''' </summary>
Public Class BoreHoleData
    Public Const maxSoilEntries As Integer = 10
    ''' <summary>
    ''' Filled in file or sheet order; duplicate boring labels are kept as separate entries.
    ''' </summary>
    Public boreHoleList As New List(Of boreHole)
    ''' <summary>
    ''' Assigned only by the workbook constructor; the text-file constructor leaves these fields
    ''' unset.
    ''' </summary>
    Dim workBook As Workbook
    Dim sharedStrings As SharedStringTable
    Dim workSheets As IEnumerable(Of Sheet)
    Dim rule_level_Sheet As WorksheetPart

    ''' <summary>
    ''' Reads the borehole file first and the materials file second, because AddSoilBoxToBoring can
    ''' only attach a material row to a boring already in boreHoleList.
    ''' </summary>
    Public Sub New(ByVal boringFilename As String, ByVal materialFilename As String, ByRef errorList As List(Of String))
        Try
            Dim f As New FileInfo(boringFilename)
            Try
                If f.Exists Then

                    'check that file has one of the required fields (boring name and station, or x/y coordinates):
                    Dim borehole_name_index As Integer = -1
                    ' Every index starts at -1, meaning the column is absent;
                    ' SetBoreholeColumnIndexes overwrites only the ones whose header it finds, so
                    ' later code tests for values below zero.
                    Dim chain_name_index As Integer = -1
                    Dim description_index As Integer = -1
                    Dim station_index As Integer = -1
                    Dim offset_index As Integer = -1
                    Dim Depth_index As Integer = -1
                    Dim water_elev_Index As Integer = -1
                    Dim water_elev_24_index As Integer = -1
                    Dim water_elev_type_index As Integer = -1
                    Dim auger_elev_index As Integer = -1
                    Dim rok_elev_type_index As Integer = -1
                    Dim elevation_index As Integer = -1
                    Dim Location_point_x_index As Integer = -1
                    Dim Location_point_y_index As Integer = -1
                    Dim water_elev_0_date_index As Integer = -1
                    Dim water_elev_24_date_index As Integer = -1

                    Dim sr As New StreamReader(boringFilename)

                    ' Start as missing and are cleared only when the header contains the required
                    ' column names.
                    Dim boring_name_missing As Boolean = True
                    Dim station_missing As Boolean = True
                    Dim location_point_missing As Boolean = True

                    Dim line As String
                    Dim lineCount As Integer = 0
                    Dim stationValue As Double
                    Dim tmpBore As boreHole

                    ' Peek returns -1 at end of stream, so the loop reads every physical line,
                    ' blank ones included.
                    While sr.Peek <> -1
                        line = sr.ReadLine()
                        ' lineCount only advances on non-empty lines here, so leading blank lines
                        ' are skipped and the first non-empty line becomes the header.
                        If lineCount = 0 Then
                            'if first line, process headers to locate columns with necessary data:
                            If Not line = "" AndAlso lineCount = 0 Then
                                Dim strBoreData() As String
                                ' Only the header is lower-cased, so column matching ignores case
                                ' while data values keep theirs; names are not trimmed, so a
                                ' header such as " station" matches nothing.
                                strBoreData = line.ToLower.Split(",")
                                SetBoreholeColumnIndexes(strBoreData, borehole_name_index, description_index, chain_name_index, station_index, offset_index, Depth_index, water_elev_Index, water_elev_24_index, water_elev_type_index, auger_elev_index, rok_elev_type_index, elevation_index, Location_point_x_index, Location_point_y_index, water_elev_0_date_index, water_elev_24_date_index)
                                If Not borehole_name_index < 0 Then
                                    boring_name_missing = False
                                End If
                                If station_index >= 0 Then
                                    If Not offset_index < 0 Then
                                        'station and offset are both required for station-based location
                                        station_missing = False
                                    End If
                                End If
                                If Location_point_x_index >= 0 Then
                                    If Not Location_point_y_index < 0 Then
                                        location_point_missing = False
                                    End If
                                End If
                                ' Example: "borehole_name,location_point_x,location_point_y"
                                ' passes, but "borehole_name,station" fails because offset is
                                ' absent. Exit Sub returns before the materials file is read,
                                ' leaving boreHoleList empty.
                                If boring_name_missing OrElse (station_missing AndAlso location_point_missing) Then
                                    MsgBox("Not enough boring information detected: A minimum of borehole_name AND station/offset OR location xy fields must be provided")
                                    Exit Sub
                                End If
                                lineCount += 1
                            End If
                        Else
                            ' A boreHole is created for every data line, but only non-empty lines
                            ' reach boreHoleList.
                            tmpBore = New boreHole
                            Try
                                If Not line = "" Then
                                    ' Plain comma split with no quote handling, so a value
                                    ' containing a comma shifts every later column.
                                    Dim strBoreData = line.Split(",")
                                    ' The header check guarantees this index is set, but a row
                                    ' with fewer fields throws IndexOutOfRangeException, which the
                                    ' Catch below turns into an errorList entry while the loop
                                    ' continues.
                                    tmpBore.boreLabel = strBoreData(borehole_name_index)
                                    If Not station_missing Then
                                        tmpBore.boreStationLabel = strBoreData(station_index)
                                        ' Example: "101+01.23" becomes 10101.23. On failure the
                                        ' helper shows a message box, boreStation keeps its
                                        ' default, and boreStationLabel still holds the raw text.
                                        If convertStationStringToDouble(strBoreData(station_index), stationValue) Then
                                            tmpBore.boreStation = stationValue
                                        End If
                                        ' Offset has no numeric check, so non-numeric text throws
                                        ' and the whole row is rejected as a parsing error.
                                        tmpBore.boreOffset = Convert.ToDouble(strBoreData(offset_index))
                                    End If
                                    If Not elevation_index < 0 Then
                                        ' Elevation is copied as text without validation.
                                        tmpBore.boreElevation = strBoreData(elevation_index)
                                    End If
                                    If Not water_elev_Index < 0 Then
                                        ' A numeric value is converted to Double and then stored
                                        ' back into the String field boreWater, so "0812.50" is
                                        ' stored as "812.5"; non-numeric text goes to
                                        ' boreHeaderTest instead, and an empty value leaves both
                                        ' unset.
                                        If IsNumeric(strBoreData(water_elev_index)) Then
                                            tmpBore.boreWater = Convert.ToDouble(strBoreData(water_elev_Index))
                                        Else
                                            If Not strBoreData(water_elev_index) = "" Then
                                                tmpBore.boreHeaderTest = strBoreData(water_elev_Index)
                                            End If
                                        End If
                                    End If
                                    If Not water_elev_24_index < 0 Then
                                        ' These trailing optional columns are bounds-checked, so a
                                        ' short row simply leaves them unset rather than being
                                        ' rejected.
                                        If water_elev_24_index < strBoreData.Length Then
                                            If IsNumeric(strBoreData(water_elev_24_index)) Then
                                                tmpBore.bore24Water = Convert.ToDouble(strBoreData(water_elev_24_index))
                                            End If
                                        End If
                                    End If
                                    If Not chain_name_index < 0 Then
                                        If chain_name_index < strBoreData.Length Then
                                            tmpBore.boreAlignName = strBoreData(chain_name_index)
                                        End If
                                    End If
                                    If Not water_elev_0_date_index < 0 Then
                                        If water_elev_0_date_index < strBoreData.Length Then
                                            tmpBore.boreDate = strBoreData(water_elev_0_date_index)
                                        End If
                                    End If
                                    If Not water_elev_24_date_index < 0 Then
                                        If water_elev_24_date_index < strBoreData.Length Then
                                            tmpBore.bore24WaterDate = strBoreData(water_elev_24_date_index)
                                        End If
                                    End If
                                    ' Material rows are appended to this list later, through
                                    ' AddSoilBoxToBoring.
                                    tmpBore.boreBoxes = New List(Of soilbox)

                                    boreHoleList.Add(tmpBore)
                                    lineCount += 1
                                End If
                            Catch ex As Exception
                                ' The failed line is dropped and reading continues with the next
                                ' one.
                                errorList.Add("Parsing error reading borehole file," & line)
                            End Try
                        End If
                    End While

                End If
            Catch ex As Exception
                ' File-level failures end borehole reading only; the materials file below is still
                ' attempted.
                MsgBox("Exception in Borehole new method: " & ex.Message)
            End Try
        Catch ex As Exception
            MsgBox("Error Encountered" & ex.Message, MsgBoxStyle.Exclamation)
        End Try
        ' Runs even when the borehole file was missing, in which case boreHoleList is empty and
        ' every material row is reported as orphaned.
        If Not materialFilename = "" Then
            'now read materials file, if it exists:
            Try
                Dim fm As New FileInfo(materialFilename)
                Try
                    If fm.Exists Then

                        'locate the material columns:
                        Dim borehole_name_index As Integer = -1
                        ' As in the borehole section, -1 marks a column whose header was not
                        ' found.
                        Dim material_name_index As Integer = -1
                        Dim type_of_elev_index As Integer = -1
                        Dim description_index As Integer = -1
                        Dim doc_or_se_index As Integer = -1
                        Dim rock_data_index As Integer = -1
                        Dim record_percentage_index As Integer = -1
                        Dim required_percentage_index As Integer = -1

                        Dim tmpSoilbox As soilbox

                        Dim sr As New StreamReader(materialFilename)
                        Dim line As String
                        Dim lineCount As Integer = 0
                        While sr.Peek <> -1
                            line = sr.ReadLine()
                            ' Unlike the borehole loop, lineCount also advances at the end of
                            ' every iteration, so only the very first physical line can be the
                            ' header; if that line is blank, no header is read and every index
                            ' stays -1.
                            If lineCount = 0 Then
                                'if first line, process headers to locate columns with necessary data:
                                If Not line = "" AndAlso lineCount = 0 Then
                                    Dim strSoilData = line.ToLower.Split(",")
                                    SetMaterialColumnIndexes(strSoilData, borehole_name_index, material_name_index, type_of_elev_index, description_index, doc_or_se_index, rock_data_index, record_percentage_index, required_percentage_index)
                                    lineCount += 1
                                End If
                            Else
                                If Not line = "" Then
                                    'attempt to parse line:
                                    Try
                                        ' A fresh soilbox for each row, because the box is stored
                                        ' by reference in a boring's list.
                                        tmpSoilbox = New soilbox
                                        Dim strSoilData = line.Split(",")

                                        ' Each field is set only when its column was found; absent
                                        ' columns leave the soilbox defaults in place.
                                        If Not borehole_name_index < 0 Then
                                            tmpSoilBox.boreName = strSoilData(borehole_name_index)
                                        End If
                                        If Not material_name_index < 0 Then
                                            tmpSoilBox.boreSoilType = strSoilData(material_name_index)
                                        End If
                                        If Not type_of_elev_index < 0 Then
                                            tmpSoilBox.boreElevationType = strSoilData(type_of_elev_index)
                                        End If
                                        If Not doc_or_se_index < 0 Then
                                            ' The depth value is parsed as a Double; non-numeric
                                            ' text throws and the row is logged as a parsing
                                            ' error.
                                            tmpSoilBox.boreDepth = Convert.ToDouble(strSoilData(doc_or_se_index))
                                        End If

                                        ' A false result means no boring label matched this
                                        ' material's boring name, so the box is kept nowhere.
                                        Dim result As Boolean = AddSoilBoxToBoring(boreHoleList, tmpSoilBox)
                                        'if result = false, the boolean value is saying there are entries in the soil file that don't match a 
                                        'boring entry

                                        If Not result Then
                                            errorList.Add("Orphaned material entry: no matching bore hole entry," & tmpSoilBox.boreName)
                                        End If
                                    Catch ex As Exception
                                        errorList.Add("Parsing error reading material file," & line)
                                    End Try
                                End If
                            End If
                            lineCount += 1
                        End While


                    End If
                Catch ex As Exception
                    MsgBox("Exception in Borehole new method: " & ex.Message, MsgBoxStyle.Exclamation)
                End Try
            Catch ex As Exception
                MsgBox("Exception in Borehole new method: " & ex.Message, MsgBoxStyle.Exclamation)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Reads a workbook in which each sheet flagged "yes" in B1 describes one boring at fixed
    ''' cells, and adds it to boreHoleList only when its station, offset, elevation and layer depths
    ''' are all numeric.
    ''' </summary>
    Public Sub New(ByVal filename As String, ByRef errorList As List(Of String))
        'Old spreadsheet-based code, for backward compatibility:
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        Dim boreName As String
        Dim boreStation As Double
        Dim boreOffset As Double
        Dim boreElevment As String
        Dim boreTemp As String
        Dim boreWater As String
        Dim sheetIsValid As Boolean

        ' Status window and wait cursor are shown while the workbook is read and reset after the
        ' Using block.
        Dim boringStatus As New frmStatus
        boringStatus.Label1.Text = "Reading data from " & filename
        boringStatus.Show()
        boringStatus.Update()
        ' Opened read-only; the Using block disposes the package after every sheet has been
        ' processed.
        Using tmpDoc As SpreadsheetDocument = SpreadsheetDocument.Open(filename, False)
            Dim wbPart As WorkbookPart
            wbPart = tmpDoc.WorkbookPart
            workBook = tmpDoc.WorkbookPart.Workbook
            workSheets = workBook.Descendants(Of Sheet)()
            sharedStrings = tmpDoc.WorkbookPart.SharedStringTablePart.SharedStringTable
            For Each curWorksheet As Sheet In workSheets
                Dim lithKey As String
                sheetIsValid = True
                lithKey = curWorksheet.Name
                Dim curSheets As IEnumerable(Of Sheet) = tmpDoc.WorkbookPart.Workbook.GetFirstChild(Of Sheets).Elements(Of Sheet).Where(Function(s) s.Name = lithKey)
                Dim curRelationshipID As String = curSheets.First.Id.Value
                Dim curWorksheetPart As WorksheetPart = CType(tmpDoc.WorkbookPart.GetPartById(curRelationshipID), WorksheetPart)
                Dim sdata As SheetData = curWorksheetPart.Worksheet.GetFirstChild(Of SheetData)

                ' XLGetCellValueRowCol returns Nothing for a missing cell, so the IsNot Nothing
                ' test guards the ToLower call; sheets without "yes" are skipped silently.
                Dim minStartValue As String = XLGetCellValueRowCol(wbPart, lithKey, "B", 1)
                If Not minStartValue Is Nothing AndAlso minStartValue.ToLower = "yes" Then
                    '---------------------------------------------------
                    'Boring Name/Identifier:
                    boreName = XLGetCellValueRowCol(wbPart, lithKey, "D", 3)
                    ' In Visual Basic, Nothing compares equal to "", so a missing D3 cell also
                    ' falls back to the sheet name.
                    If boreName = "" Then
                        boreName = curWorksheet.Name
                    End If

                    '---------------------------------------------------
                    'Station:
                    boreTemp = XLGetCellValueRowCol(wbPart, lithKey, "D", 4)

                    ' Trim turns a missing cell (Nothing) into "", which then fails IsNumeric and
                    ' marks the sheet invalid.
                    boreTemp = Trim(boreTemp)
                    boreTemp = boreTemp.Replace("+", "") 'Total station may or may not be in "101+01.23" format; to deal with this, removing plus sign if it exists
                    If IsNumeric(boreTemp) Then
                        boreStation = CDbl(boreTemp)
                    Else
                        sheetIsValid = False
                    End If
                    '---------------------------------------------------
                    'Offset:
                    boreTemp = XLGetCellValueRowCol(wbPart, lithKey, "D", 6)
                    ' Offset is not trimmed, but IsNumeric accepts surrounding spaces, and so does
                    ' CDbl.
                    If IsNumeric(boreTemp) Then
                        boreOffset = CDbl(boreTemp)
                    Else
                        sheetIsValid = False
                    End If
                    '---------------------------------------------------
                    'Bore Elevation:
                    boreElevment = XLGetCellValueRowCol(wbPart, lithKey, "D", 7)
                    ' An empty elevation is allowed and stored as ""; only non-empty, non-numeric
                    ' text invalidates the sheet.
                    If boreElevment = "" Then
                    Else
                        If Not IsNumeric(boreElevment) Then
                            sheetIsValid = False
                        End If
                    End If
                    '---------------------------------------------------
                    'Water level:
                    boreWater = XLGetCellValueRowCol(wbPart, lithKey, "D", 13)
                    '---------------------------------------------------
                    Dim BoreHoleBoxListForCurrentLithKey As New List(Of soilbox)
                    '---------------------------------------------------
                    'Loop through all soil layers and get all elevation and material data
                    Dim layerElev As String
                    ' Rows 4 to 13 are read and reading stops at the first empty elevation cell,
                    ' so with I4 and I5 filled and I6 blank the boring gets two layers and I7
                    ' onward is ignored.
                    For curSoilNumber = 1 To maxSoilEntries
                        'Elevation:
                        Dim tmpSoilbox As New soilbox

                        layerElev = XLGetCellValueRowCol(wbPart, lithKey, "I", curSoilNumber + 3)
                        If layerElev = "" Then
                            Exit For
                        Else
                            If IsNumeric(layerElev) Then
                                tmpSoilbox.boreDepth = CDbl(layerElev)
                            Else
                                ' The layer is still added to the list, but the sheet will not be
                                ' committed.
                                sheetIsValid = False
                            End If
                        End If
                        'Soil type:
                        tmpSoilbox.boreSoilType = XLGetCellValueRowCol(wbPart, lithKey, "K", curSoilNumber + 3)
                        BoreHoleBoxListForCurrentLithKey.Add(tmpSoilbox)
                    Next curSoilNumber

                    '---------------------------------------------------
                    'Commit data from this sheet into borehole object:
                    If sheetIsValid Then


                        ' boreStation, boreOffset and the other locals are declared outside the
                        ' sheet loop, so they may hold values from an earlier sheet; only sheets
                        ' that passed every check reach this point.
                        Dim borehole As New boreHole

                        borehole.boreLabel = boreName
                        borehole.boreStation = boreStation
                        ' The raw D4 text is read again so the label keeps its "+" formatting,
                        ' while boreStation holds the stripped number.
                        borehole.boreStationLabel = XLGetCellValueRowCol(wbPart, lithKey, "D", 4)
                        borehole.boreOffset = boreOffset
                        borehole.boreElevation = boreElevment
                        borehole.boreWater = boreWater
                        borehole.boreBoxes = BoreHoleBoxListForCurrentLithKey
                        boreHoleList.Add(borehole)

                    End If
                End If
            Next curWorksheet
        End Using
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        boringStatus.Close()
    End Sub
    ''' <summary>
    ''' Scans an already lower-cased header row and writes each recognised column's position into
    ''' the matching ByRef index; unrecognised names are ignored and unmatched indexes keep their
    ''' incoming values.
    ''' </summary>
    Public Sub SetBoreholeColumnIndexes(ByVal strBoreData() As String, ByRef borehole_name_index As Integer,
                        ByRef description_index As Integer,
                        ByRef chain_name_index As Integer, ByRef station_index As Integer,
                        ByRef offset_index As Integer, ByRef depth_index As Integer,
                        ByRef water_elev_0_index As Integer, ByRef water_elev_24_index As Integer,
                        ByRef water_elev_type_index As Integer, ByRef rok_elev_index As Integer,
                        ByRef rok_elev_type_index As Integer, ByRef elevation_index As Integer,
                        ByRef location_point_x_index As Integer, ByRef location_point_y_index As Integer,
                        ByRef water_elev_0_date_index As Integer, ByRef water_elev_24_date_index As Integer)

        ' A line with no comma gives a one-element array, so every index stays unset and the
        ' caller reports missing columns.
        If strBoreData.Count > 1 Then
            Dim counter As Integer = 0
            For Each title As String In strBoreData
                ' Match is exact and case-sensitive; if a name appears twice, the later column
                ' wins because counter keeps advancing.
                Select Case title
                    Case "borehole_name"
                        borehole_name_index = counter
                    Case "description"
                        description_index = counter
                    Case "chain_name"
                        chain_name_index = counter
                    Case "station"
                        station_index = counter
                    Case "offset"
                        offset_index = counter
                    Case "depth"
                        depth_index = counter
                    Case "water_elev_0"
                        water_elev_0_index = counter
                    Case "water_elev_24"
                        water_elev_24_index = counter
                    Case "water_elev_type"
                        water_elev_type_index = counter

                    Case "rok_elev"
                        rok_elev_index = counter
                    Case "rok_elev_type"
                        rok_elev_type_index = counter

                    Case "elevation"
                        elevation_index = counter
                    Case "location_point_x"
                        location_point_x_index = counter
                    Case "location_point_y"
                        location_point_y_index = counter
                    Case "water_elev_0_date"
                        water_elev_0_date_index = counter
                    Case "water_elev_24_date"
                        water_elev_24_date_index = counter
                End Select
                counter += 1
            Next
        End If
    End Sub
    ''' <summary>
    ''' Works like SetBoreholeColumnIndexes for the materials header: each exact name match records
    ''' its zero-based column position in the corresponding ByRef index.
    ''' </summary>
    Public Sub SetMaterialColumnIndexes(ByVal strBoreData() As String, ByRef borehole_name_index As Integer,
                                           ByRef material_name_index As Integer, ByRef type_of_elev_index As Integer,
                                           ByRef description_index As Integer, ByRef doc_or_se_index As Integer,
                                           ByRef include_rock_data_index As Integer, ByRef record_percentage_index As Integer,
                                           ByRef required_percentage_index As Integer)
        If strBoreData.Count > 1 Then
            Dim counter As Integer = 0
            For Each title As String In strBoreData
                Select Case title
                    Case "borehole_name"
                        borehole_name_index = counter
                    Case "material_name"
                        material_name_index = counter
                    Case "type_of_elev"
                        type_of_elev_index = counter
                    Case "description"
                        description_index = counter
                    Case "doc_or_se"
                        doc_or_se_index = counter
                    Case "include_rock_data"
                        include_rock_data_index = counter
                    Case "record_percentage"
                        record_percentage_index = counter
                    Case "required_percentage_index"
                        required_percentage_index = counter
                End Select
                counter += 1
            Next
        End If
    End Sub
    ''' <summary>
    ''' Strips every "+" and parses the rest, so "12+34.5" yields 1234.5 and True; on failure it
    ''' shows a message box, returns False and leaves station unchanged.
    ''' </summary>
    Private Function convertStationStringToDouble(ByVal strStation As String, ByRef station As Double) As Boolean

        Dim tmpString = strStation.Replace("+", "")
        If IsNumeric(tmpString) Then
            Try
                station = Convert.ToDouble(tmpString)
                convertStationStringToDouble = True
            Catch ex As Exception
                MsgBox("Station: " + strStation + " could not be converted to numeric format")
                convertStationStringToDouble = False
            End Try
        Else
            MsgBox("Station: " + strStation + " could not be converted to numeric format")
            convertStationStringToDouble = False
        End If
    End Function
    ''' <summary>
    ''' Returns True when at least one boring received the soil box, and False when none matched.
    ''' </summary>
    Private Function AddSoilBoxToBoring(ByRef boringList As List(Of boreHole), ByVal tmpSoilbox As soilbox) As Boolean
        'adds soil box to appropriate boring; should be case-insensitive, as previous version of tool incorrectly lower-cased input
        'data in some instances
        AddSoilBoxToBoring = False
        For Each boring In boringList
            ' Both sides are lower-cased, so "BH-1" matches "bh-1"; the loop does not stop at the
            ' first match, so every boring sharing the label gets the same soilbox object.
            If boring.boreLabel.ToLower = tmpSoilbox.boreName.ToLower Then
                boring.boreBoxes.Add(tmpSoilbox)
                AddSoilBoxToBoring = True
            End If
        Next
    End Function
    ''' <summary>
    ''' Returns the display text of one cell, given its sheet name, column letter and row number, or
    ''' Nothing when the cell is absent; the sheet and cell are looked up again on every call.
    ''' </summary>
    Public Function XLGetCellValueRowCol(ByVal wbPart As DocumentFormat.OpenXml.Packaging.WorkbookPart, ByVal SheetName As String, ByVal colName As String, ByVal row As Integer) As String
        XLGetCellValueRowCol = Nothing
        ' Retrieve a reference to the sheet by name.
        Dim theSheet As Sheet = wbPart.Workbook.Descendants(Of Sheet)().Where(Function(s) s.Name = SheetName).FirstOrDefault()

        ' Use the sheet ID to retrieve the worksheet part
        Dim wsPart As WorksheetPart = CType(wbPart.GetPartById(theSheet.Id), WorksheetPart)

        ' The reference is built as column plus row, e.g. "D" and 4 give "D4", and is matched by
        ' scanning every cell in the worksheet.
        Dim theCell As Cell = wsPart.Worksheet.Descendants(Of Cell).Where(Function(c) c.CellReference = (colName & row.ToString)).FirstOrDefault()
        ' If the cell doesn't exist, return Nothing.
        If theCell IsNot Nothing Then
            XLGetCellValueRowCol = theCell.InnerText
            ' If the cell represents an integer number, you're done. 
            ' For dates, this code returns the serialized value that 
            ' represents the date. The code handles strings and Booleans
            ' individually. For shared strings, the code looks up the corresponding
            ' value in the shared string table. For Booleans, the code converts 
            ' the value into the words TRUE or FALSE.
            If theCell.DataType IsNot Nothing Then
                Select Case theCell.DataType.Value
                    Case CellValues.SharedString
                        ' For shared strings, look up the value in the shared strings table.
                        Dim stringTable As SharedStringTablePart = wbPart.GetPartsOfType(Of SharedStringTablePart).FirstOrDefault()
                        ' If the shared string table is missing, something's wrong.
                        ' Just return the index that you found in the cell.
                        ' Otherwise, look up the correct text in the table.
                        If stringTable IsNot Nothing Then
                            ' The cell text is a zero-based index into the shared string table, so
                            ' "5" returns the sixth entry's text.
                            XLGetCellValueRowCol = stringTable.SharedStringTable.ElementAt(Integer.Parse(XLGetCellValueRowCol)).InnerText
                        End If
                    Case CellValues.Boolean
                        ' Any stored value other than "0" is reported as TRUE.
                        Select Case XLGetCellValueRowCol
                            Case "0"
                                XLGetCellValueRowCol = "FALSE"
                            Case Else
                                XLGetCellValueRowCol = "TRUE"
                        End Select
                End Select
            End If
        End If
    End Function
End Class
''' <summary>
''' Augerbore object, used to transfer borehole data from spreadsheets or a CSV into auger panels
''' </summary>
''' <remarks></remarks>
Public Class boreHole
    ''' <summary>
    ''' Used by AddSoilBoxToBoring as the key that material rows are matched against, ignoring case.
    ''' </summary>
    Public boreLabel As String
    ''' <summary>
    ''' Numeric station with "+" removed; boreStationLabel keeps the text as read.
    ''' </summary>
    Public boreStation As Double
    Public boreStationLabel As String
    Public boreOffset As Double
    Public boreElevation As String
    Public boreElevationType As String
    ''' <summary>
    ''' Text either way: numeric text converted from the CSV value, or the raw D13 cell text from a
    ''' workbook, which is not validated.
    ''' </summary>
    Public boreWater As String
    Public bore24Water As String
    Public bore24WaterDate As String
    Public boreAlignName As String
    ''' <summary>
    ''' Ordered list of soil layers; the text path appends them in materials-file order, and the
    ''' workbook path in row order.
    ''' </summary>
    Public Property boreBoxes As List(Of soilbox)
    Public boreDate As String
    ''' <summary>
    ''' Holds non-numeric, non-empty water-level text from the CSV path, which would otherwise be
    ''' discarded.
    ''' </summary>
    Public boreHeaderTest As String

    ''' <summary>
    ''' Starting with an empty list means AddSoilBoxToBoring can append to any boreHole without a
    ''' Nothing check.
    ''' </summary>
    Public Sub New()
        'constructor:
        boreBoxes = New List(Of soilbox)
    End Sub
End Class

''' <summary>
''' Plain record of one boring's fields; the shown code neither fills nor reads it.
''' </summary>
Public Class AugerBore
    Public BoreName As String = ""
    Public Description As String = ""
    Public Chain As String = ""
    ''' <summary>
    ''' Numeric fields start at -999999 rather than zero, so a consumer can tell an unset field
    ''' apart from a real zero value.
    ''' </summary>
    Public Station As Double = -999999
    Public offset As Double = -999999
    Public depth As Double = -999999
    Public waterElev0 As Double = -999999
    Public waterElev0Date As String = ""
    Public waterElev24 As Double = -999999
    Public waterElev24Date As String = ""
    Public waterElevType As Integer = 0 'sets water level to be plotted via wl label style
    Public rok_elev As Double = -999999
    Public rok_elevType As Integer = 0
    Public elevation As Double = -999999
    Public locationX As Double = -999999
    Public locationY As Double = -999999
    ''' <summary>
    ''' Created with each instance, so Material is never Nothing on a new AugerBore.
    ''' </summary>
    Public Material As List(Of AugerMaterial) = New List(Of CalvoNex.AugerMaterial)
    Public boreTerminated As Double
    Public plotByDepth As Boolean = False
    Public isValidData As Boolean = True
End Class
''' <summary>
''' Plain record of one material layer; no code shown here fills or reads it.
''' </summary>
Public Class AugerMaterial
    Public BoreName As String = ""
    Public MaterialName As String = ""
    ''' <summary>
    ''' Defaults differ in case: typeOfElev is upper-case "DOC" while DocOrSE is lower-case "doc".
    ''' </summary>
    Public typeOfElev As String = "DOC"
    Public Description As String = ""
    Public DocOrSE As String = "doc"
    Public includeRockData As Integer = 0
    Public recordPercentage As Double = -999999
    Public requiredPercentage As Double = -999999
    Public topOfStrata As Double = 0
    Public bottomOfStrata As Double = 0
End Class
