Option Explicit On

Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' LandXML 1.2 (http://www.landxml.org/schema/LandXML-1.2) as far as the converter reads it: the points (CgPoints),
''' the chains (PlanFeatures with their lines and curves) and the pipe networks. Every other element and attribute
''' (Units, Surfaces, Survey, ...) is kept as it was read, so Write gives back the file with only the changes made here.
''' </summary>
Namespace LandXML_1._2

    <XmlRoot("LandXML", Namespace:=LandXML.Schema)>
    Public Class LandXML
        Public Const Schema As String = "http://www.landxml.org/schema/LandXML-1.2"

        <XmlAnyAttribute> Public Property AnyAttr As XmlAttribute()
        Public Property CgPoints As CgPoints
        Public Property PlanFeatures As PlanFeatures
        Public Property PipeNetworks As PipeNetworks
        <XmlAnyElement> Public Property Any As XmlElement()

        Private Shared ReadOnly Serializer As New XmlSerializer(GetType(LandXML))

        Public Shared Function Read(path As String) As LandXML
            Using reader As XmlReader = XmlReader.Create(path)
                Return CType(Serializer.Deserialize(reader), LandXML)
            End Using
        End Function

        Public Sub Write(path As String)
            Using writer As XmlWriter = XmlWriter.Create(path, New XmlWriterSettings With {.Indent = True})
                Serializer.Serialize(writer, Me)
            End Using
        End Sub
    End Class

    ''' <summary>A collection of points; collections nest, so points can stand in named groups.</summary>
    Public Class CgPoints
        <XmlAttribute("name")> Public Property Name As String
        <XmlAnyAttribute> Public Property AnyAttr As XmlAttribute()
        <XmlElement("CgPoint")> Public Property CgPoint As New List(Of CgPoint)
        <XmlElement("CgPoints")> Public Property Groups As New List(Of CgPoints)
        <XmlAnyElement> Public Property Any As XmlElement()
    End Class

    ''' <summary>A point: its text holds "northing easting [elevation]"; a tab in desc starts the field book's comment.</summary>
    Public Class CgPoint
        <XmlAttribute("name")> Public Property Name As String
        <XmlAttribute("code")> Public Property Code As String
        <XmlAttribute("desc")> Public Property Desc As String
        <XmlAttribute("role")> Public Property Role As String
        <XmlAttribute("zone")> Public Property Zone As String
        <XmlAttribute("featureRef")> Public Property FeatureRef As String
        <XmlAttribute("pointGeometry")> Public Property PointGeometry As String
        <XmlAttribute("DTMAttribute")> Public Property DTMAttribute As String
        <XmlAnyAttribute> Public Property AnyAttr As XmlAttribute()
        <XmlText> Public Property Coordinates As String
    End Class

    Public Class PlanFeatures
        <XmlAttribute("name")> Public Property Name As String
        <XmlAnyAttribute> Public Property AnyAttr As XmlAttribute()
        <XmlElement("PlanFeature")> Public Property PlanFeature As New List(Of PlanFeature)
        <XmlAnyElement> Public Property Any As XmlElement()
    End Class

    ''' <summary>A chain: the points its lines and curves run through, in order.</summary>
    Public Class PlanFeature
        <XmlAttribute("name")> Public Property Name As String
        <XmlAttribute("code")> Public Property Code As String
        <XmlAttribute("desc")> Public Property Desc As String
        <XmlAnyAttribute> Public Property AnyAttr As XmlAttribute()
        Public Property CoordGeom As CoordGeom
        <XmlAnyElement> Public Property Any As XmlElement()
    End Class

    Public Class CoordGeom
        <XmlElement("Line", GetType(Line)), XmlElement("Curve", GetType(Curve))>
        Public Property Segments As New List(Of Segment)
        <XmlAnyElement> Public Property Any As XmlElement()
    End Class

    ''' <summary>A line or curve. Only Start and End are chain points; Center and PI stand in curves alone.</summary>
    Public MustInherit Class Segment
        <XmlAttribute("staStart")> Public Property StaStart As String
        <XmlAnyAttribute> Public Property AnyAttr As XmlAttribute()
        Public Property Start As PointRef
        Public Property Center As PointRef
        Public Property [End] As PointRef
        Public Property PI As PointRef
        <XmlAnyElement> Public Property Any As XmlElement()
    End Class

    Public Class Line
        Inherits Segment
    End Class

    Public Class Curve
        Inherits Segment
    End Class

    Public Class PointRef
        <XmlAttribute("pntRef")> Public Property PntRef As String
        <XmlText> Public Property Coordinates As String
    End Class

    ''' <summary>Pipe networks are carried over as they were read.</summary>
    Public Class PipeNetworks
        <XmlAnyAttribute> Public Property AnyAttr As XmlAttribute()
        <XmlAnyElement> Public Property Any As XmlElement()
    End Class

End Namespace
