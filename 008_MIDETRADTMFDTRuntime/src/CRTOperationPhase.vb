Imports System
Imports System.Xml

''' <summary>
''' Implementation of CRTOperationPhase provides the access to FDT2.0 operationPhase.
''' </summary>
''' <remarks>Note that operationPhase is RO  
''' (thus it is not a subject of
''' save/load serialization of DTM data to/from persist report). 
''' RO properties are passed to the Loader by the 
''' Interface Handler (<see cref="IRTIFHandler"></see>) 
''' at Load time by the Param structure.</remarks>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTOperationPhase

    ''' <summary>
    ''' The reference operation phase enumeration.
    ''' Notes:<list type="bullet">
    ''' <item><description>bit wise enumerated values, except for the "dopNotSupported" message</description></item>
    ''' <item><description>int values of the enumeration elements are equivalent to the flags defined in "frameifCA.h"</description></item>
    ''' </list>
    ''' These flags contain a special value and 3 operation phases:
    ''' <list type="bullet">
    ''' <item><description>dopNotSupported (special value): means that the channel at hand is/or will be able to communicate with any OP</description>
    ''' </item>
    ''' <item><description>dopEngineering : engineering</description>
    ''' </item>
    ''' <item><description>dopCommissioning : commissioning</description>
    ''' </item>
    ''' <item><description>dopRuntime: runtime</description>
    ''' </item>
    ''' </list>
    ''' </summary>
    Public Enum RTDtmOperationPhase

        ''' <summary>
        ''' Value undefined
        ''' </summary>
        dopUndefined = 0

        ''' <summary>
        ''' ''Interface not supported'' means that the channel/module/device at hand is/or will be able
        ''' to communicate with any Operation Phase control.
        ''' Implies that read/write of a parameter may happen in any operation phase
        ''' </summary>
        dopNotSupported = 1

        ''' <summary>
        ''' Implies that read/write of a parameter may happen in engineering
        ''' </summary>
        dopEngineering = 2

        ''' <summary>
        ''' Implies that a parameter only can be read in Commissioning
        ''' </summary>
        dopCommissioning = 4

        ''' <summary>
        ''' Implies that read/write of a parameter may happen in Runtime
        ''' </summary>
        dopRuntime = 8

        ''' <summary>
        ''' Implies that read/write of a parameter may happen in any operation phase
        ''' </summary>
        dopFilterAll = dopNotSupported Or dopEngineering Or dopCommissioning Or dopRuntime

    End Enum

    Public OperationPhase As RTDtmOperationPhase = RTDtmOperationPhase.dopNotSupported

    ''' <summary>
    ''' Reads the operationPhase from the node.
    ''' </summary>
    ''' <param name="aNode">Document element from which the <see cref="OperationPhase">
    ''' operationPhase</see>
    ''' is extracted.</param>
    ''' <param name="RTContext">The reference to the <see cref="CRTContext">context</see></param>
    ''' <param name="bMandatory">if true, reading is meant to be mandatory, and if the
    ''' document element doesn't embed any operationPhase attribute,
    ''' an exception is generated.</param>
    ''' <returns>true if OK, false otherwise. In the case 
    ''' <paramref name="bMandatory">bMandatory</paramref>
    ''' is true, and no operationPhase
    ''' attribute exists, the return is false</returns>
    Public Function ReadFromNode(aNode As XmlNode, RTContext As CRTContext, Optional bMandatory As Boolean = False) As Boolean

        Dim vText As String = Nothing

        Dim vOK As Boolean = False

        vText = RTContext.XmlHelpers.ReadAttribute("operationPhase", aNode, "x-schema:FDTOperationPhaseSchema.xml", bMandatory)

        If Not vText Is Nothing Then

            OperationPhase = DecodeOperationPhase(vText)

            vOK = True

        End If

        Return vOK

    End Function

    ''' <summary>
    ''' Decodes the operation phase from its string representation.
    ''' </summary>
    ''' <param name="opPhase">The string value representing the operation phase</param>
    ''' <returns>the enumerated value of the 
    ''' <see cref="RTDtmOperationPhase">RTDtmOperationPhase</see> , or
    ''' <see cref="RTDtmOperationPhase.dopNotSupported">RTDtmOperationPhase.dopNotSupported</see>
    ''' if the dtm operation phase could not be decoded</returns>
    Public Shared Function DecodeOperationPhase(opPhase As String) As RTDtmOperationPhase

        If Not opPhase Is Nothing Then
            Select Case opPhase
                Case "engineering"
                    Return RTDtmOperationPhase.dopEngineering
                Case "commissioning"
                    Return RTDtmOperationPhase.dopCommissioning
                Case "runtime"
                    Return RTDtmOperationPhase.dopRuntime
                Case Else
                    Return RTDtmOperationPhase.dopNotSupported
            End Select
        Else
            Return RTDtmOperationPhase.dopNotSupported
        End If

    End Function

    ''' <summary>
    ''' Encodes the operation phase to its string representation.
    ''' </summary>
    ''' <param name="opPhase">The operation phase to be translated to string.</param>
    ''' <returns>the string representation of the operation phase</returns>
    Public Shared Function EncodeOperationPhase(opPhase As RTDtmOperationPhase) As String
        Select Case opPhase
            Case RTDtmOperationPhase.dopEngineering
                Return "engineering"
            Case RTDtmOperationPhase.dopCommissioning
                Return "commissioning"
            Case RTDtmOperationPhase.dopRuntime
                Return "runtime"
            Case Else
                Return "notSupported"
        End Select
    End Function

    ''' <summary>
    ''' Reads an XML definition of the DTM operation phase returns true if OK, false otherwise.
    ''' <list type="number">
    ''' <item><description>The actual dom document is loaded,</description></item>
    ''' <item><description>then its root node is used to load the operation phase by the
    ''' <see cref="O:ReadFromNode">ReadFromNode</see> member function.</description></item>
    ''' </list>
    ''' </summary>
    ''' <param name="xmlString">The string encoding the xml data structure.</param>
    ''' <param name="RTContext">The reference to the <see cref="CRTContext">context</see></param>
    Public Function ReadXML(xmlString As String, RTContext As CRTContext) As Boolean

        Dim vOK As Boolean = False

        Try

            ' the Doc shall be read without validating schema.
            Dim XmlHelpers As CRTXmlHelpers = RTContext.XmlHelpers

            Dim vDoc As XmlDocument = XmlHelpers.CreateDocFromXML(xmlString)

            vOK = ReadFromNode(vDoc.DocumentElement, RTContext, True)

            XmlHelpers = Nothing

        Catch exc As ApplicationException

            vOK = False

            RTContext.LogErrorMessage(Me.GetType().FullName & ": " & RTContext.GetRuntimeDictionaryMessage("xml_read_error") & System.Environment.NewLine & System.Environment.NewLine & exc.Message)

        End Try

        Return vOK

    End Function


End Class
