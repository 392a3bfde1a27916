''' <summary>
''' Supplies the built-in English texts for the runtime's own messages through IRTTranslator.
''' Callers pass a public KEY_ constant with the "Runtime" category. BuildDictionaryKey turns that
''' key into the name of a private VAL_ constant, and GetTextEntry reads that constant by
''' reflection. The class keeps no state beyond constants. Texts containing {0}, {1} and so on are
''' format strings that callers fill in with String.Format.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class CRTDefaultTranslator
  Implements IRTTranslator

  'translation constants for runtime
  Public Const RT_CATEGORY As String = "Runtime"
  ''' <summary>
  ''' Besides an empty or omitted attribute, this is the only key attribute BuildDictionaryKey
  ''' accepts; any other attribute makes the lookup fail.
  ''' </summary>
  Public Const RT_KEYATTR As String = "text"
  'communication errors
  Public Const KEY_CANNOT_CON_TO_DEV As String = "cannot_con_to_dev"
  ''' <summary>
  ''' Every KEY_ value must be the lowercase suffix of a matching VAL_ constant below, because the
  ''' lookup uppercases the key and prefixes "VAL_". So "cannot_con_to_dev" resolves to
  ''' VAL_CANNOT_CON_TO_DEV. A key with no such constant fails only at lookup time, not at compile
  ''' time.
  ''' </summary>
  Public Const KEY_CANNOT_DISCON_DEV As String = "cannot_discon_dev"
  Public Const KEY_COMM_CON_ABORTED As String = "comm_con_aborted"
  Public Const KEY_CANNOT_SHUT_DOWN_COMM As String = "cannot_shut_down_comm"
  Public Const KEY_ERROR_SHUT_DOWN_COMM As String = "error_shut_down_comm"
  Public Const KEY_CANNOT_VALIDATE_DEV_CON As String = "cannot_validate_dev_con"
  Public Const KEY_CON_RQ_TO_DEV_FAILED As String = "con_rq_to_dev_failed"
  Public Const KEY_DISCON_RQ_TO_DEV_FAILED As String = "discon_rq_to_dev_failed"
  Public Const KEY_COMM_ERR_AT_PARAM_UPLOAD As String = "comm_err_at_param_upload"
  Public Const KEY_COMM_ERR_AT_PARAM_DOWNLOAD = "comm_err_at_param_download"
  Public Const KEY_COMM_ERR_AT_DEVICE_VALIDATION = "comm_err_at_device_validation"
  ''' <summary>
  ''' The resolved text has four placeholders, {0} to {3}, so callers must pass four format
  ''' arguments.
  ''' </summary>
  Public Const KEY_COMM_ERR_AT_RESPONSE = "comm_err_at_response"
  Public Const KEY_COMM_RECOVER_HINT = "comm_recover_hint"
  ''' <summary>
  ''' The text has one placeholder, for the pending seconds. As with every key here that names X, Y
  ''' or Z, each letter stands for one format argument, in that order.
  ''' </summary>
  Public Const KEY_COMM_PENDING_X_SECONDS = "comm_pending_x_seconds"
  ''' <summary>
  ''' Also takes four format arguments (service, error class, error code, description), even though
  ''' its key names no X.
  ''' </summary>
  Public Const KEY_COMM_UNEXPECTED_SERVICE_RESPONSE = "comm_unexpected_service_response"
  'communication notices
  Public Const KEY_UPLOADING_PARAMS As String = "uploading_params"
  ''' <summary>
  ''' In these notices "upload" means reading from the device and "download" means writing to it, as
  ''' the matching VAL_ texts show.
  ''' </summary>
  Public Const KEY_DOWNLOADING_PARAMS As String = "downloading_params"
  Public Const KEY_VALIDATING_PARAMS As String = "validating_params"
  Public Const KEY_PARAM_UPLOAD_CANCELED As String = "param_upload_canceled"
  Public Const KEY_PARAM_DOWNLOAD_CANCELED As String = "param_download_canceled"
  Public Const KEY_CANNOT_START_PARAM_UPLOAD As String = "cannot_start_param_upload"
  Public Const KEY_NO_COMMANDS_FOR_PARAM_UPLOAD As String = "no_commands_for_param_upload"
  Public Const KEY_CANNOT_START_PARAM_DOWNLOAD As String = "cannot_start_param_download"
  Public Const KEY_NO_COMMANDS_FOR_PARAM_DOWNLOAD As String = "no_commands_for_param_download"
  Public Const KEY_CANNOT_START_INCON_PARAM_DOWNLOAD As String = "cannot_start_incon_param_download"
  Public Const KEY_VALIDATION_FAILED As String = "validation_failed"
  Public Const KEY_CANNOT_START_COMM_LOCKED_DATASET As String = "cannot_start_comm_locked_dataset"
  'runtime errors
  Public Const KEY_CANNOT_SET_PARAMETERS As String = "cannot_set_parameters"
  ''' <summary>
  ''' CRTDtmChannelInterface formats this with the channel id as its only argument.
  ''' </summary>
  Public Const KEY_CANNOT_SET_CHANNEL_X_PARAMETERS = "cannot_set_channel_x_parameters"
  Public Const KEY_CANNOT_LOCK_DATA_SET As String = "cannot_lock_data_set"
  Public Const KEY_UNLOCK_DATA_SET_FAILED As String = "unlock_data_set_failed"
  Public Const KEY_CANNOT_ACCESS_ZOMBIE_PARAMS As String = "cannot_access_zombie_params"
  Public Const KEY_REJECT_PARAMS_DEVTYPE_INVALID As String = "reject_params_devtype_invalid"
  Public Const KEY_REJECT_PARAMS_DEVVERSION_INVALID As String = "reject_params_devversion_invalid"
  Public Const KEY_CANNOT_DISPLAY_USERDIALOG_X As String = "cannot_display_userdialog_x"
  Public Const KEY_INTERNAL_ERROR_AT_X_OP_Y_FAILED As String = "internal_error_at_x_op_y_failed"
  Public Const KEY_ERROR_AT_X_OP_Y_FAILED_REASON_Z As String = "error_at_x_op_y_failed_reason_z"
  Public Const KEY_DEVTYPE_X_Y_Z_NOT_SUPPORTED As String = "devtype_x_y_z_not_supported"
  Public Const KEY_FILE_X_NOT_FOUND = "file_x_not_found"
  ''' <summary>
  ''' CRTDictResolver formats this once for each key it could not translate.
  ''' </summary>
  Public Const KEY_X_NOT_FOUND_IN_DICT = "x_not_found_in_dict"
  'xml errors
  Public Const KEY_XML_CREATE_ERROR = "xml_create_error"
  Public Const KEY_XML_READ_ERROR = "xml_read_error"
  Public Const KEY_INVALID_DATA_FORMAT = "invalid_data_format"

  'construction
  Public Sub New()
    MyBase.New
  End Sub

  'constant default texts
  'communication errors
  Private Const VAL_CANNOT_CON_TO_DEV As String = "Cannot connect to device."
  ''' <summary>
  ''' Each VAL_ name must stay exactly "VAL_" plus its uppercased key value, because GetTextEntry
  ''' finds it by name through reflection; renaming one silently breaks its key.
  ''' </summary>
  Private Const VAL_CANNOT_DISCON_DEV As String = "Cannot disconnect from device."
  Private Const VAL_COMM_CON_ABORTED As String = "Communication connection has been aborted."
  Private Const VAL_CANNOT_SHUT_DOWN_COMM As String = "Cannot shut down communication, aborting."
  Private Const VAL_ERROR_SHUT_DOWN_COMM As String = "Error shutting down communication."
  Private Const VAL_CANNOT_VALIDATE_DEV_CON As String = "Cannot validate device connection."
  Private Const VAL_CON_RQ_TO_DEV_FAILED As String = "Connect request to device failed."
  Private Const VAL_DISCON_RQ_TO_DEV_FAILED As String = "Disconnect request to device failed."
  Private Const VAL_COMM_ERR_AT_PARAM_UPLOAD As String = "Communication error at parameter upload."
  Private Const VAL_COMM_ERR_AT_PARAM_DOWNLOAD As String = "Communication error at parameter download."
  Private Const VAL_COMM_ERR_AT_DEVICE_VALIDATION As String = "Communication error at device validation."
  Private Const VAL_COMM_ERR_AT_RESPONSE As String = "Device does not respond. Received communication error '{0}': Tag='{1}', Descriptor='{2}', ErrorCode='{3}'"
  Private Const VAL_COMM_RECOVER_HINT As String = "Please check physical device connection and superordinate communication components."
  Private Const VAL_COMM_PENDING_X_SECONDS As String = "Warning: Communication is pending for {0} seconds."
  Private Const VAL_COMM_UNEXPECTED_SERVICE_RESPONSE As String = "Unexpected service response during communication. Service '{0}': ErrorClass='{1}', ErrorCode='{2}', Description='{3}'"
  'communication notices
  Private Const VAL_UPLOADING_PARAMS As String = "Reading parameters from device..."
  Private Const VAL_DOWNLOADING_PARAMS As String = "Writing parameters to device..."
  Private Const VAL_VALIDATING_PARAMS As String = "Validating parameters of device..."
  Private Const VAL_PARAM_UPLOAD_CANCELED As String = "Parameter upload has been canceled."
  Private Const VAL_PARAM_DOWNLOAD_CANCELED As String = "Parameter download has been canceled."
  Private Const VAL_CANNOT_START_PARAM_UPLOAD As String = "Cannot start parameter upload due to communication errors."
  Private Const VAL_NO_COMMANDS_FOR_PARAM_UPLOAD As String = "Cannot start parameter upload. No upload parameters found."
  Private Const VAL_CANNOT_START_PARAM_DOWNLOAD As String = "Cannot start parameter download due to communication errors."
  Private Const VAL_CANNOT_START_INCON_PARAM_DOWNLOAD As String = "Cannot start parameter download. Inconsistent parameters."
  Private Const VAL_NO_COMMANDS_FOR_PARAM_DOWNLOAD As String = "Cannot start parameter download. No download parameters found."
  Private Const VAL_VALIDATION_FAILED As String = "Validation of device failed. Upload/download is cancelled."
  Private Const VAL_CANNOT_START_COMM_LOCKED_DATASET As String = "Cannot start communication, because no exclusive access to data set is possible. Data set is locked by foreign access."
  'runtime errors
  Private Const VAL_CANNOT_SET_PARAMETERS As String = "Parameters could not be set to DTM."
  Private Const VAL_CANNOT_SET_CHANNEL_X_PARAMETERS As String = "Parameters could not be set to DTM channel '{0}'."
  Private Const VAL_CANNOT_LOCK_DATA_SET As String = "Cannot establish exclusive access to data set."
  Private Const VAL_UNLOCK_DATA_SET_FAILED As String = "Cannot unlock data set: Possibly the database should be cleaned up."
  Private Const VAL_CANNOT_ACCESS_ZOMBIE_PARAMS As String = "Cannot access parameters in dataset state 'zombie'."
  Private Const VAL_REJECT_PARAMS_DEVTYPE_INVALID As String = "DTMParameter-XML rejected: Invalid device type"
  Private Const VAL_REJECT_PARAMS_DEVVERSION_INVALID As String = "DTMParameter-XML rejected: Invalid device version"
  ''' <summary>
  ''' ChrW(13) &amp; ChrW(10) puts the quoted dialog text on its own line, and concatenating
  ''' constants still yields a constant.
  ''' </summary>
  Private Const VAL_CANNOT_DISPLAY_USERDIALOG_X As String = "Cannot display user dialog:" & ChrW(13) & ChrW(10) & "'{0}'" & ChrW(13) & ChrW(10) & "assuming default response" 'messagebox cannot be displayed for one reason or another
  Private Const VAL_INTERNAL_ERROR_AT_X_OP_Y_FAILED As String = "Internal error at {0}: {1} failed"
  Private Const VAL_ERROR_AT_X_OP_Y_FAILED_REASON_Z As String = "Error at {0}: {1} failed. Reason: {2}"
  Private Const VAL_DEVTYPE_X_Y_Z_NOT_SUPPORTED As String = "Device type Manufacturer={0} DeviceType={1} SubDeviceType={2} is not supported."
  Private Const VAL_FILE_X_NOT_FOUND = "File '{0}' not found."
  Private Const VAL_X_NOT_FOUND_IN_DICT = "Text key '{0}' not found in dictionary"
  'xml errors
  Private Const VAL_XML_CREATE_ERROR As String = "Error creating XML: XML-document not valid"
  Private Const VAL_XML_READ_ERROR As String = "Error reading XML."
  Private Const VAL_INVALID_DATA_FORMAT As String = "Invalid data format."

  'text built-in retrieval
  Public Function GetTextEntry(aCategory As String, aKey As String, aKeyAttribute As String, ByRef aValue As String) As Boolean Implements IRTTranslator.GetTextEntry
    ' Stays empty when BuildDictionaryKey rejects the category or key attribute, and in that case
    ' no reflection is attempted.
    Dim aFieldName As String = String.Empty
    'first get the dictionary constant name
    If Me.BuildDictionaryKey(aCategory, aKey, aKeyAttribute, aFieldName) Then
      Try
        'then get the default Value of the constant
        Dim aFieldInfo As System.Reflection.FieldInfo = Me.GetType().GetField(aFieldName, System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)
        ' GetValue on a static field ignores the instance argument. aValue is written only on
        ' success; on False it keeps whatever value the caller passed in.
        aValue = CStr(aFieldInfo.GetValue(Me))
        Return True
      Catch aError As System.SystemException
        'can be ignored: continue with FALSE return code
      End Try
    End If
    'lookup in builtin translations failed
    Return False
  End Function

  'key retrieval
  Public Function BuildDictionaryKey(aCategory As String, aKey As String, aKeyAttribute As String, ByRef aDictKey As String) As Boolean Implements IRTTranslator.BuildDictionaryKey
    ' Only the Runtime category is handled here; any other category returns False and leaves
    ' aDictKey unchanged.
    If aCategory = RT_CATEGORY Then
      ' In VB, comparing a string to Nothing with = is also true for an empty string, so Nothing,
      ' "" and "text" are the accepted attributes.
      If aKeyAttribute = Nothing OrElse aKeyAttribute.Length = 0 OrElse aKeyAttribute = RT_KEYATTR Then
        'key attribute is default or omitted
        aDictKey = "VAL_" & aKey.ToUpperInvariant
        ' For example, aKey "file_x_not_found" gives aDictKey "VAL_FILE_X_NOT_FOUND". aKey must
        ' not be Nothing here, because ToUpperInvariant would throw, and GetTextEntry calls this
        ' outside its Try.
        Return True
      End If
    End If
    Return False
  End Function

End Class
