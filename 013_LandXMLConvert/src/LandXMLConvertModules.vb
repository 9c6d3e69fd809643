Imports System.IO
Imports System.Text.RegularExpressions
Imports LandXMLConvertFrm
Imports LandXMLNamespace

' In the global namespace, where ModConvert's Imports LandXMLConvertModules finds it.
Namespace Global

    ''' <summary>
    ''' The conversion steps ModConvert runs on the LandXML file read into lxml: fill in what is missing, the grouped
    ''' LandXML copy, the CAiCE survey (.srv) and point (.kcp) files and the GEOPAK COGO input (.inp).
    ''' </summary>
    Public Module LandXMLConvertModules

        Public Const Unknown As String = "UNKNOWN"
        Public lxml As LandXML

        ''' <summary>Every point, also those standing in nested groups.</summary>
        Private Function AllPoints(points As CgPoints) As List(Of CgPoint)
            Dim result As New List(Of CgPoint)
            If points IsNot Nothing Then
                result.AddRange(points.CgPoint)
                For Each group As CgPoints In points.Groups
                    result.AddRange(AllPoints(group))
                Next
            End If
            Return result
        End Function

        Private Function Known(value As String, what As String, sw As StreamWriter) As String
            If Trim(value) <> "" Then Return value
            sw.WriteLine(" WARNING: " & what & " missing, set to " & Unknown)
            Return Unknown
        End Function

        ''' <summary>Points without name, code or feature and chains without name or code get the value UNKNOWN.</summary>
        Public Sub VerifyLandXML(sw As StreamWriter)
            For Each point As CgPoint In AllPoints(lxml.CgPoints)
                point.Name = Known(point.Name, "Point name", sw)
                point.Code = Known(point.Code, "Code of point " & point.Name, sw)
                point.FeatureRef = Known(point.FeatureRef, "Feature of point " & point.Name, sw)
            Next
            If lxml.PlanFeatures IsNot Nothing Then
                For Each chain As PlanFeature In lxml.PlanFeatures.PlanFeature
                    chain.Name = Known(chain.Name, "Chain name", sw)
                    chain.Code = Known(chain.Code, "Code of chain " & chain.Name, sw)
                Next
            End If
            sw.WriteLine("Verifying LandXML data complete" & ControlChars.Lf)
        End Sub

        Private Function GroupKey(point As CgPoint, Group As GroupBy) As String
            Dim key As String = ""
            Select Case Group
                Case GroupBy.Name : key = point.Name
                Case GroupBy.Code : key = point.Code
                Case GroupBy.Role : key = point.Role
                Case GroupBy.Zone : key = point.Zone
                Case GroupBy.Feature : key = point.FeatureRef
            End Select
            Return If(Trim(key) = "", Unknown, key)
        End Function

        ''' <summary>
        ''' A copy of lxml whose points stand in one named CgPoints group per key (all in one list for GroupBy.None),
        ''' without the Survey elements when removeSurveyMetadata is set. lxml itself is left as it is.
        ''' </summary>
        Public Function XMLGroupBy(Group As GroupBy, sw As StreamWriter, removeSurveyMetadata As Boolean) As LandXML
            Dim copy As New LandXML With {.AnyAttr = lxml.AnyAttr, .PlanFeatures = lxml.PlanFeatures, .PipeNetworks = lxml.PipeNetworks}
            If lxml.Any IsNot Nothing Then
                copy.Any = lxml.Any.Where(Function(e) Not (removeSurveyMetadata AndAlso e.LocalName = "Survey")).ToArray()
            End If
            If lxml.CgPoints IsNot Nothing Then
                copy.CgPoints = New CgPoints With {.Name = lxml.CgPoints.Name, .AnyAttr = lxml.CgPoints.AnyAttr, .Any = lxml.CgPoints.Any}
                Dim points As List(Of CgPoint) = AllPoints(lxml.CgPoints)
                If Group = GroupBy.None Then
                    copy.CgPoints.CgPoint.AddRange(points)
                Else
                    For Each keyed In points.GroupBy(Function(p) GroupKey(p, Group)).OrderBy(Function(g) g.Key, StringComparer.Ordinal)
                        Dim grouped As New CgPoints With {.Name = keyed.Key}
                        grouped.CgPoint.AddRange(keyed)
                        copy.CgPoints.Groups.Add(grouped)
                    Next
                End If
            End If
            sw.WriteLine("Grouping LandXML points by " & Group.ToString() & " complete" & ControlChars.Lf)
            Return copy
        End Function

        ''' <summary>
        ''' The points whose text holds two or three coordinates (any white space between them); each other one is
        ''' logged as skipped by the named output and sets err.
        ''' </summary>
        Private Function ReadPoints(output As String, sw As StreamWriter, ByRef err As Boolean) As List(Of PointValue)
            Dim result As New List(Of PointValue)
            For Each point As CgPoint In AllPoints(lxml.CgPoints)
                Dim coordinates As String = String.Join(" ", If(point.Coordinates, "").Split(New Char() {}, StringSplitOptions.RemoveEmptyEntries))
                Dim value As New PointValue(point.Name, coordinates) With {.Desc = point.Desc, .Code = point.Code,
                    .Role = point.Role, .Zone = point.Zone, .Geometry = point.PointGeometry, .Attribute = point.DTMAttribute}
                If value.Status = PointValue.PointStatus.Normal2pt OrElse value.Status = PointValue.PointStatus.Normal3pt Then
                    result.Add(value)
                Else
                    sw.WriteLine(" WARNING: " & output & " skips point " & point.Name & ", coordinates """ & point.Coordinates & """")
                    err = True
                End If
            Next
            Return result
        End Function

        ''' <summary>The point names of each chain: the start of its first line or curve, then the end of each.</summary>
        Private Function ReadChains() As List(Of KeyValuePair(Of PlanFeature, List(Of String)))
            Dim result As New List(Of KeyValuePair(Of PlanFeature, List(Of String)))
            If lxml.PlanFeatures Is Nothing Then Return result
            For Each chain As PlanFeature In lxml.PlanFeatures.PlanFeature
                Dim names As New List(Of String)
                If chain.CoordGeom IsNot Nothing Then
                    For Each segment As Segment In chain.CoordGeom.Segments
                        For Each ref As PointRef In {segment.Start, segment.End}
                            If ref IsNot Nothing AndAlso ref.PntRef <> "" AndAlso (names.Count = 0 OrElse names.Last() <> ref.PntRef) Then names.Add(ref.PntRef)
                        Next
                    Next
                End If
                result.Add(New KeyValuePair(Of PlanFeature, List(Of String))(chain, names))
            Next
            Return result
        End Function

        ''' <summary>Runs of names numbered one after the other shrink to ranges ("EP1", "EP2", "EP3" give "EP1-3").</summary>
        Private Function ChainPoints(names As List(Of String)) As List(Of String)
            Dim result As New List(Of String)
            Dim range As PointValue.ChainRange = Nothing
            For Each name As String In names
                If range IsNot Nothing AndAlso Not range.Break(name) Then Continue For
                If range IsNot Nothing Then result.Add(range.Range)
                range = Nothing
                ' ChainRange needs a name with a prefix before its number
                If Regex.IsMatch(name, "\D\d+$") Then
                    range = New PointValue.ChainRange(name)
                Else
                    result.Add(name)
                End If
            Next
            If range IsNot Nothing Then result.Add(range.Range)
            Return result
        End Function

        ''' <summary>Northing, easting and elevation; a point without elevation takes missingZ, or none when that is "".</summary>
        Private Function NEZ(point As PointValue, missingZ As String) As String()
            Return {point.Coors(0), point.Coors(1), If(point.Coors.Length > 2, point.Coors(2), missingZ)}
        End Function

        ''' <summary>
        ''' Writes the CAiCE survey file (a SURVEY POINT block for each point, then a SURVEY CHAIN block for each chain)
        ''' and the CAiCE point file (name, northing, easting, elevation, code a line). Returns True when a point was
        ''' skipped.
        ''' </summary>
        Public Function Convert2CAiCE(srvFile As String, kcpFile As String, sw As StreamWriter, missingZ As String,
                                      frmMain As frmLandXMLConvert, WindowsFormEnabled As Boolean) As Boolean
            Dim err As Boolean = False
            Dim points As List(Of PointValue) = ReadPoints("CAiCE output", sw, err)
            Using srv As New StreamWriter(srvFile, False), kcp As New StreamWriter(kcpFile, False)
                For Each point As PointValue In points
                    Dim xyz() As String = NEZ(point, missingZ)
                    srv.WriteLine("*** SURVEY POINT ***")
                    srv.WriteLine("PN: " & point.Name)
                    srv.WriteLine("NC: " & xyz(0))
                    srv.WriteLine("EC: " & xyz(1))
                    If xyz(2) <> "" Then srv.WriteLine("EL: " & xyz(2))
                    srv.WriteLine("FC: " & point.Code)
                    srv.WriteLine("ZN: " & point.Zone)
                    srv.WriteLine("AT: " & point.Attribute)
                    If Trim(point.PD) <> "" Then srv.WriteLine("DS: " & Trim(point.PD))
                    kcp.WriteLine(String.Join(",", point.Name, xyz(0), xyz(1), xyz(2), point.Code))
                Next
                Dim byName As Dictionary(Of String, PointValue) = points.GroupBy(Function(p) p.Name).ToDictionary(Function(g) g.Key, Function(g) g.First())
                For Each chain In ReadChains()
                    Dim survey As New PointValue.SurveyChain(chain.Key.Name) With {.Code = chain.Key.Code, .Points = ChainPoints(chain.Value),
                        .Sta = If(chain.Key.CoordGeom?.Segments.FirstOrDefault()?.StaStart, "0")}
                    Dim bucket As New PointValue.DCBucket()
                    If chain.Key.Desc <> "" Then bucket.Concatenate(chain.Key.Desc)
                    For Each name As String In chain.Value.Where(Function(n) byName.ContainsKey(n))
                        bucket.Concatenate(byName(name).Desc)
                        If survey.Zone = "" Then survey.Zone = byName(name).Zone
                        If survey.Attr = "" Then survey.Attr = byName(name).Attribute
                    Next
                    survey.Description = bucket.Descriptions
                    survey.Comments = bucket.Comments
                    survey.Write(srv)
                Next
            End Using
            sw.WriteLine("Converting to CAiCE output complete - " & srvFile & ", " & kcpFile & ControlChars.Lf)
            Return err
        End Function

        ''' <summary>
        ''' Writes the GEOPAK COGO input: a STORE line for each point and a STORE CHAIN line for each chain, the window's
        ''' check boxes choosing either. Returns True when a point was skipped.
        ''' </summary>
        Public Function Convert2GEOPAK(inpFile As String, sw As StreamWriter, frmMain As frmLandXMLConvert, WindowsFormEnabled As Boolean) As Boolean
            Dim err As Boolean = False
            Dim withPoints As Boolean = Not WindowsFormEnabled OrElse frmMain.CheckBoxINPPoints.Checked
            Dim withChains As Boolean = Not WindowsFormEnabled OrElse frmMain.CheckBoxINPChains.Checked
            Using inp As New StreamWriter(inpFile, False)
                If withPoints Then
                    For Each point As PointValue In ReadPoints("GEOPAK output", sw, err)
                        Dim xyz() As String = NEZ(point, "")
                        inp.WriteLine("STORE " & point.Name & " N " & xyz(0) & " E " & xyz(1) & If(xyz(2) <> "", " EL " & xyz(2), ""))
                    Next
                End If
                If withChains Then
                    For Each chain In ReadChains()
                        inp.WriteLine("STORE CHAIN " & chain.Key.Name & " " & String.Join(" ", chain.Value))
                    Next
                End If
            End Using
            sw.WriteLine("Converting to GEOPAK output complete - " & inpFile & ControlChars.Lf)
            Return err
        End Function

    End Module

End Namespace
