Imports System.Xml

'''<exclude/>
<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Public Class CRTDtmProtocols

    ''' <summary>
    ''' Nothing until ReadXML succeeds. A failed read leaves the previous array in place, because
    ''' the assignment is never reached.
    ''' </summary>
    Public BusCategories() As String

    '------------------------------------------------------------------
    'ReadXML
    'Return: True: XML read successfully
    '        False: XML read failed
    'Purpose: Reads the XML-coded string into BusCategories
    'Params:
    ' In:  xmlString XML-coded array of bus categories to read from
    '      CRTContext for XML-helpers, error handling and memTrace
    'Out: 
    'Remark: Called by DevTypeInfo CRT class
    '        Used in CRTDtmProvider
    '        Exceptions are caught here
    '------------------------------------------------------------------
    Public Function ReadXML(ByVal xmlString As String, ByVal RTContext As CRTContext) As Boolean
        Dim result As Boolean = False
        ' Only ApplicationException is handled. Any other exception type reaches the caller,
        ' including a NullReferenceException when RTContext is Nothing.
        Try
            With RTContext.XmlHelpers
                'Load document
                Dim xmlDoc As XmlDocument
                xmlDoc = .CreateDocFromXML(xmlString)

                ' One entry for each fdt:BusCategory element under fdt:BusCategories, taken from
                ' its busCategory attribute.
                BusCategories = .ReadAttributeArray("busCategory", _
                    .SelectNodes(xmlDoc.DocumentElement, _
                    "fdt:BusCategories/fdt:BusCategory", False, Nothing), Nothing)

                result = True
            End With

        Catch ex As System.ApplicationException
            'Error reading parameters from XML
            result = False
            RTContext.LogErrorMessage(Me.GetType.FullName & ": " & RTContext.GetRuntimeDictionaryMessage("xml_read_error") & _
                Environment.NewLine & Environment.NewLine & ex.Message)
        End Try
        Return (result)
    End Function


End Class
