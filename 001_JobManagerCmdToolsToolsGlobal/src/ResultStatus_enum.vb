' Result severity levels, serialized to XML as their numbers 1, 2, 4 and 8.
Imports System.Xml.Serialization

Public Enum ResultStatus_enum
    <XmlEnum("1")> OK = 1
    <XmlEnum("2")> WRN = 2
    <XmlEnum("4")> ERR = 4
    <XmlEnum("8")> UNK = 8
End Enum
