' A parameter with name, label, value and directory flag that reads from and writes to XML
' elements for DTM and document variables.
Imports System.Xml

Public Interface IRTParameter
    Function ReadFromDtmVariable(ByVal aDOMNode As XmlElement) As Boolean
    Function WriteToDocVariable(ByVal aDOMNode As XmlElement) As Boolean
    Function WriteToDtmVariable(ByVal aDOMNode As XmlElement) As Boolean

    ReadOnly Property FullName() As String
    ReadOnly Property Label() As String
    Property Value() As Object
    ReadOnly Property IsDirectory() As Boolean
End Interface
