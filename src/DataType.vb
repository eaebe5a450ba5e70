' Data type values with their XML names; Int and Guid serialize as Integer and GUID, Decimal is
' 10, AutoNumber 99.
Imports System.Xml.Serialization

<XmlType("DataType")>
Public Enum DataType As Integer
    <XmlEnum()> None
    <XmlEnum()> VarChar
    <XmlEnum("Integer")> [Int]
    <XmlEnum()> [Single]
    <XmlEnum()> [DateTime]
    <XmlEnum()> SmallDateTime
    <XmlEnum()> Image
    <XmlEnum("GUID")> Guid
    <XmlEnum("Boolean")> [Boolean]
    <XmlEnum()> [Double]
    <XmlEnum()> [Decimal] = 10
    <XmlEnum()> AutoNumber = 99
End Enum
