Imports System.Xml

'''<exclude/>
<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Public Class CRTDtmParamPersist

    '------------------------------------------------------------------
    'CreatePrivatePersistenceXML
    'Return: Returns the created string or empty in case of an error
    'Purpose: Creates the passed XML-substructure
    '         Stores the type as XML format
    'Params:
    ' In:  CRTContext for XML-helpers and error handling
    '      aPersistentName (Unique) name of the structure
    '      aPropertyBag Object containing the contents
    'Remark: Called by Data CRT class *StateStore
    '        Called by Data CRT class Reset
    '        May be called externally and thread-safe
    'Format of the created XML:
    '      <PersistenceData name="aPersistentName" format="CRTPropertyBag">
    '         6A551EFEF.....
    '      </PersistenceData>
    '------------------------------------------------------------------
    Public Function CreatePrivatePersistenceXML(ByVal aRTContext As CRTContext, _
                                                ByVal aPersistentName As String, _
                                                ByVal aPropertyBag As CRTPropertyBag) _
                                                As String
        ' Stays empty when an ApplicationException occurs. Other exception types reach the caller.
        Dim result As String = String.Empty
        Try
            Dim m_XmlHelpers As CRTXmlHelpers = aRTContext.XmlHelpers
            With m_XmlHelpers
                Dim createdDoc As XmlDocument = _
                    .CreateDocFromXML("<DTMPrivate>&#10;</DTMPrivate>")
                Dim createdElement As XmlElement = .AddElement("PersistenceData", _
                                                               createdDoc.DocumentElement, Nothing)
                .AddAttribute("name", aPersistentName, createdElement, Nothing)
                ' The format is the runtime type name of the bag. ReadPrivatePersistenceXML
                ' accepts the data only when its own bag has the same type name.
                .AddAttribute("format", aPropertyBag.GetType.Name, createdElement, Nothing)
                ' The bytes are stored as hex text, which HexStrToByteArray turns back into bytes
                ' on reading.
                createdElement.InnerText = _
                    CRTConvStr.ByteArrayToHexStr(aPropertyBag.Contents)
                ' The whole DTMPrivate document is returned, not only the PersistenceData element.
                result = createdDoc.OuterXml
            End With
        Catch ex As System.ApplicationException
            'DtmProperty write error due to error from PropertyBag
            aRTContext.LogErrorMessage(Me.GetType.FullName & ": " & aRTContext.GetRuntimeDictionaryMessage("xml_create_error") & _
                Environment.NewLine & Environment.NewLine & ex.Message)
        End Try
        Return (result)
    End Function

    Public Function CreatePrivatePersistenceXML(ByVal aRTContext As CRTContext, _
                                          ByVal aPersistObject As IRTPersist) As String
        Dim aPropertyBag As New CRTPropertyBag
        aPersistObject.WriteToPropBag(aPropertyBag)
        ' The persistent name is the type name of the object, so two objects of the same type
        ' write the same name. The reading overload finds the data by that name alone.
        Return CreatePrivatePersistenceXML(aRTContext, aPersistObject.GetType.Name, aPropertyBag)
    End Function

    '------------------------------------------------------------------
    'ReadPrivatePersistenceXML
    'Return: True: Substructure read successfully
    '        False: Could not read the Types substructure
    'Purpose: Reads the passed XML-substructure into the PropertyBag
    '         Converts the byte string to the PropertyBag content
    'Params:
    ' In:  CRTContext for XML-helpers and error handling
    '      aXmlString XML-string containing the DtmProperty
    '      aPersistentName (Unique) name of the structure
    ' Out: aPropertyBag filled with the saved contents
    'Remark: Called by Data CRT class *StateStore
    '        May be called externally and thread-safe
    '------------------------------------------------------------------
    Public Function ReadPrivatePersistenceXML(ByVal aRTContext As CRTContext, _
                                       ByVal aXmlString As String, _
                                       ByVal aPersistentName As String, _
                                       ByVal aPropertyBag As CRTPropertyBag) _
                                       As Boolean
        Dim result As Boolean = False
        Try
            ' The name is placed between double quotes in the XPath below, so it must not contain
            ' a double quote itself.
            Dim xmlHelpers As CRTXmlHelpers = aRTContext.XmlHelpers
            With xmlHelpers
                'Load document
                Dim xmlDoc As XmlDocument = .CreateDocFromXML(aXmlString)
                'Select the private persistence node
                Dim xmlNode As XmlNode = .SelectSingleNode(xmlDoc.DocumentElement, _
                                             "PersistenceData[@name = """ & aPersistentName & """]", _
                                             True, Nothing)
                'Is the property of the correct type?
                If .ReadAttribute("format", _
                               xmlNode, Nothing, True) = aPropertyBag.GetType.Name Then
                    ' Contents are replaced only when the format matches. On a mismatch the bag is
                    ' left as passed in and False is returned.
                    aPropertyBag.Contents = _
                        CRTConvStr.HexStrToByteArray(xmlNode.InnerText, False)
                    result = True
                Else
                    'The property is of the wrong type
                    aRTContext.LogErrorMessage(Me.GetType.FullName & ": " & aRTContext.GetRuntimeDictionaryMessage("invalid_data_format"))
                End If
            End With
        Catch ex As System.ApplicationException
            'DtmProperty read error due to error from PropertyBag
            result = False
            aRTContext.LogErrorMessage(Me.GetType.FullName & ": " & aRTContext.GetRuntimeDictionaryMessage("xml_read_error") & _
                Environment.NewLine & Environment.NewLine & ex.Message)
        End Try
        Return (result)
    End Function
    Public Function ReadPrivatePersistenceXML(ByVal aRTContext As CRTContext, _
                                       ByVal aXmlString As String, _
                                       ByVal aPersistObject As IRTPersist) _
                                       As Boolean
        Dim aPropertyBag As New CRTPropertyBag
        If ReadPrivatePersistenceXML(aRTContext, aXmlString, aPersistObject.GetType.Name, aPropertyBag) Then
            ' The object reads from the bag only after a successful parse, so on failure it keeps
            ' its current state.
            aPersistObject.ReadFromPropBag(aPropertyBag)
            Return True
        Else
            Return False
        End If
    End Function

End Class
