''' -----------------------------------------------------------------------------
''' <summary>
'''   Interface for persistence for Runtime
''' </summary>
''' <remarks>
'''   Classes implementing this interface are supposed to care for 
'''   - reading and writing of the device data
''' </remarks>
''' <history>
''' </history>
''' -----------------------------------------------------------------------------
Public Interface IRTPersist
    ' Initialzes the custom device data persistence according to a given reference version
    ' This is required for DtmInit initialization.
    Sub InitNew(ByVal aDtmInit As CRTDtmInit)

    ' Reads the device data Persistence from the runtime interface property bag
    ' This is used for devices with persistent data in the Runtime configuration
    Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag)

    ' Writes the device data from the runtime interface property bag
    ' This is used for devices with persistent data in the Runtime configuration
    Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag)

    ''' <summary>
    ''' dpsPersistent is 0 and dpsTransient is 1.
    ''' </summary>
    Enum RTDataPersistState
        dpsPersistent = 0
        dpsTransient
    End Enum

End Interface
