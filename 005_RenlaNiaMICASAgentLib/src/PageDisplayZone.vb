' Holds a page zone's rectangle, title, flag and image URLs; XmlSerializer writes the position,
' size, title and flag as the attributes x, y, width, height, title and isSharpZone.
Imports System.Xml.Serialization
Imports Newtonsoft.Json

Public Class PageDisplayZone
    ''' <summary>
    ''' With no XmlAttribute, XmlSerializer writes this as a child element, as it does both URL
    ''' properties.
    ''' </summary>
    Public Property ID As Integer
    <XmlAttribute(AttributeName:="x")>
    Public Property Left As Integer
    <XmlAttribute(AttributeName:="y")>
    Public Property Top As Integer
    <XmlAttribute(AttributeName:="width")>
    Public Property Width As Integer
    <XmlAttribute(AttributeName:="height")>
    Public Property Height As Integer
    <XmlAttribute(AttributeName:="title")>
    Public Property Title As String
    <XmlAttribute(AttributeName:="isSharpZone")>
    Public Property IsSharpZone As Boolean
    Public Property ImageUrl As String
    Public Property ParsedImageUrl As String
End Class
