''' -----------------------------------------------------------------------------
''' <summary>
'''   Interface for data model of custom device data for Runtime
''' </summary>
''' <remarks>
'''   Classes implementing this interface are supposed to care for 
'''   - reading and writing of the device configuration in its own format
'''   - reading from device and writing of value to the device
''' </remarks>
''' <history>
''' </history>
''' -----------------------------------------------------------------------------
Public Interface IRTDataModel
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Enumerates keys to reference different attributes of custom device data.
    '''   Values of this enumeration to be contained in CRTContext.RTDeviceDataKey.
    ''' </summary>
    ''' <version version="1.2.0"/>
    ''' -----------------------------------------------------------------------------
    Enum RTDeviceDataKey
        ''' <summary>
        ''' Later members follow on: Tag is 2, API 3, BusMasterConfigurationPart 4,
        ''' UserDefinedBusPart 5.
        ''' </summary>
        Address = 1
        Tag
        API
        BusMasterConfigurationPart
        UserDefinedBusPart

        ''' <version version="1.2.0"/>
        ProtocolSpecificData = 100
    End Enum

    Sub CreateDataModel(ByVal aDtmInit As CRTDtmInit)
    ''' <summary>
    ''' abDownload chooses between download and upload for the operation named by aInvokeId.
    ''' </summary>
    Function TriggerUpDownload(ByVal aInvokeId As String, ByVal aParameterPath As String, ByVal abDownload As Boolean) As Boolean
    Function CancelUpDownload(ByVal aInvokeId As String) As Boolean

    ''' <summary>
    ''' aFunctionCall is optional and defaults to Nothing.
    ''' </summary>
    Function GetParameterList(ByVal aParameterPath As String, Optional ByVal aFunctionCall As CRTFunctionCall = Nothing) As IRTParameterList
    Function GetChannelList() As IRTChannelList

    ''' <summary>
    ''' This is the default property, so model(key) reads it. CRTChannelTypeElement calls ToString
    ''' on every key except DtmDate.
    ''' </summary>
    Default ReadOnly Property DtmProperty(ByVal aKey As RTDtmPropertyKey) As Object
    ''' <summary>
    ''' Values run from DtmDate = 1 to DtmVersion = 5.
    ''' </summary>
    Enum RTDtmPropertyKey
        DtmDate = 1
        DtmDescriptor
        DtmName
        DtmVendor
        DtmVersion
    End Enum
    Property DeviceData(ByVal aKey As RTDeviceDataKey) As Object
    Property DataSetState() As CRTDtmDataState.RTDtmDataSetState
End Interface
