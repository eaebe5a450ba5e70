#Region "Enums"

''' <summary>
''' XML stores the member names as written, so renaming a member breaks reading
''' already-serialized documents.
''' </summary>
<Xml.Serialization.XmlType("UsageType")>
Public Enum UsageType
    ''' <summary>Utilizato solo lato DB</summary>
    <Xml.Serialization.XmlEnum> DBOnly
    ''' <summary>utilizzato dall'applicazione ma persistito anche sul db</summary>
    <Xml.Serialization.XmlEnum> DBAndNet
    ''' <summary>utilizzato solo dall'applicazione</summary>
    <Xml.Serialization.XmlEnum> NetOnly
End Enum

#End Region
