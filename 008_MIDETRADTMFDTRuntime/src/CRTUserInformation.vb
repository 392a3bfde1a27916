Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports System.Xml

''' <summary>
''' Details of the logged-in user. CreateXML writes them for the host, and ReadXML fills the fields
''' from the host's answer.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTUserInformation
    ''' <summary>
    ''' These fields are the state shared by both methods: CreateXML reads every one of them and
    ''' ReadXML overwrites them. Until something sets them, the Booleans are False, the strings are
    ''' Nothing, the time is DateTime.MinValue and the level is 0, which is dulObserver.
    ''' </summary>
    Private m_bAdministrator As Boolean
    Private m_sLoginLocation As String
    Private m_dLoginTime As System.DateTime
    Private m_bOemService As Boolean
    Private m_sProjectName As String
    Private m_sSessionDescription As String
    Private m_eUserLevel As CRTUserInformation.RTDtmUserLevel
    Private m_sUserName As String

    ''' <summary>
    ''' Fills the UserInformation form from the context's XML helpers, replacing one tag per field.
    ''' The result is assigned only after the last replacement, so the caller gets either the
    ''' complete form or an empty string. Exceptions other than ApplicationException are not caught
    ''' here and reach the caller.
    ''' </summary>
    Public Function CreateXML(ByVal aRTContext As CRTContext) As String
        CreateXML = String.Empty
        Dim instanceXml As String
        Dim userLevel As String
        Try
            With aRTContext.XmlHelpers
                instanceXml = .GetInstanceXMLForm("UserInformation", True)
                '
                .ReplaceXMLFormTag(instanceXml, "userName", Me.m_sUserName, True)
                ' dulExtraManufacturer and any unknown value are written as "observer", so they do
                ' not survive a write and read round trip.
                Select Case Me.m_eUserLevel
                    Case RTDtmUserLevel.dulObserver
                        userLevel = "observer"
                    Case RTDtmUserLevel.dulOperator
                        userLevel = "operator"
                    Case RTDtmUserLevel.dulMaintenance
                        userLevel = "maintenance"
                    Case RTDtmUserLevel.dulPlanningEngineer
                        userLevel = "planningEngineer"
                    Case Else
                        userLevel = "observer"
                End Select
                .ReplaceXMLFormTag(instanceXml, "userLevel", userLevel, True)
                .ReplaceXMLFormTag(instanceXml, "projectName", Me.m_sProjectName, True)
                .ReplaceXMLFormTag(instanceXml, "loginTime", Me.m_dLoginTime, True)
                .ReplaceXMLFormTag(instanceXml, "loginLocation", Me.m_sLoginLocation, True)
                .ReplaceXMLFormTag(instanceXml, "sessionDescription", Me.m_sSessionDescription, True)
                .ReplaceXMLFormTag(instanceXml, "administrator", Me.m_bAdministrator, True)
                .ReplaceXMLFormTag(instanceXml, "oemService", Me.m_bOemService, True)
                '
                CreateXML = instanceXml
            End With
        Catch reThrow As System.ApplicationException
            ' An ApplicationException from any helper call ends up here. The error is logged, and
            ' the empty string tells the caller that no form was built.
            CreateXML = String.Empty
            ' The logged text is the runtime type name, then the dictionary message for the key, a
            ' blank line and the exception's own message.
            aRTContext.LogErrorMessage(Me.GetType.FullName & ": " & _
                aRTContext.GetRuntimeDictionaryMessage("xml_create_error") & _
                Environment.NewLine & Environment.NewLine & _
                reThrow.Message)
        End Try
    End Function

    ''' <summary>
    ''' Parses the host's XML, finds the FDTUserInformation node under the root element and copies
    ''' its attributes into the fields. It returns True only when every read and conversion
    ''' finished. Fields are written one at a time, so a failure part way leaves earlier fields
    ''' updated and later ones unchanged.
    ''' </summary>
    Public Function ReadXML(ByVal aXmlString As String, _
                            ByVal aRTContext As CRTContext) As Boolean
        ReadXML = False
        Dim itemNode As XmlNode
        Dim xmlDom As XmlDocument
        Dim sAttribute As String
        Dim sTemp As String
        Try
            With aRTContext.XmlHelpers
                xmlDom = .CreateDocFromXML(aXmlString)
                itemNode = .SelectSingleNode(xmlDom.DocumentElement, "FDTUserInformation", True, Nothing)
                ' userName, userLevel and projectName are read with the last argument True. The
                ' attributes after them are read with False. When such a read returns Nothing, the
                ' field keeps its previous value.
                Me.m_sUserName = .ReadAttribute("userName", itemNode, Nothing, True)
                ' Any text other than the four names falls to the Else branch and becomes
                ' dulObserver, so ReadXML can never set dulExtraManufacturer.
                sAttribute = .ReadAttribute("userLevel", itemNode, Nothing, True)
                If sAttribute = "observer" Then
                    Me.m_eUserLevel = RTDtmUserLevel.dulObserver
                ElseIf sAttribute = "operator" Then
                    Me.m_eUserLevel = RTDtmUserLevel.dulOperator
                ElseIf sAttribute = "maintenance" Then
                    Me.m_eUserLevel = RTDtmUserLevel.dulMaintenance
                ElseIf sAttribute = "planningEngineer" Then
                    Me.m_eUserLevel = RTDtmUserLevel.dulPlanningEngineer
                Else : Me.m_eUserLevel = RTDtmUserLevel.dulObserver
                End If
                Me.m_sProjectName = .ReadAttribute("projectName", itemNode, Nothing, True)
                ' The Booleans are read before the optional text fields, so an
                ' InvalidCastException here leaves administrator, loginTime, loginLocation and
                ' sessionDescription at their old values.
                sTemp = .ReadAttribute("oemService", itemNode, Nothing, False)
                If sTemp IsNot Nothing Then
                    ' CType accepts "True" or "False" in any case, as well as numeric text. Other
                    ' text throws InvalidCastException. That is not an ApplicationException, so it
                    ' leaves ReadXML uncaught.
                    Me.m_bOemService = CType(sTemp, Boolean)
                End If
                ' Uses the same conversion as oemService: for example "0" gives False and "-1"
                ' gives True.
                sTemp = .ReadAttribute("administrator", itemNode, Nothing, False)
                If sTemp IsNot Nothing Then
                    Me.m_bAdministrator = CType(sTemp, Boolean)
                End If
                'Attributes not mandatory
                sTemp = .ReadAttribute("loginTime", itemNode, Nothing, False)
                If sTemp IsNot Nothing Then
                    ' The text is parsed with the current culture. Unparsable text throws
                    ' InvalidCastException, which is not caught here.
                    Me.m_dLoginTime = CType(sTemp, DateTime)
                End If
                sTemp = .ReadAttribute("loginLocation", itemNode, Nothing, False)
                ' An empty string is not Nothing, so an attribute that is present with no text
                ' still replaces the stored location.
                If sTemp IsNot Nothing Then
                    Me.m_sLoginLocation = sTemp
                End If
                sTemp = .ReadAttribute("sessionDescription", itemNode, Nothing, False)
                ' Stored as given, with no conversion, so this read cannot throw after the
                ' ReadAttribute call itself.
                If sTemp IsNot Nothing Then
                    Me.m_sSessionDescription = sTemp
                End If
                '
                ReadXML = True
            End With
        Catch reThrow As System.ApplicationException
            ' False does not undo the fields already assigned earlier in this call.
            ReadXML = False
            aRTContext.LogErrorMessage(Me.GetType.FullName & ": " & _
                aRTContext.GetRuntimeDictionaryMessage("xml_read_error") & _
                Environment.NewLine & Environment.NewLine & _
                reThrow.Message)
        End Try
    End Function

    ''' <summary>
    ''' The properties read and write the fields directly with no checks, so a value set here goes
    ''' into the next CreateXML unchanged, apart from the user level mapping.
    ''' </summary>
    Public Property Administrator() As Boolean
        Get
            Return Me.m_bAdministrator
        End Get
        Set(ByVal Value As Boolean)
            Me.m_bAdministrator = Value
        End Set
    End Property

    Public Property LoginLocation() As String
        Get
            Return Me.m_sLoginLocation
        End Get
        Set(ByVal Value As String)
            Me.m_sLoginLocation = Value
        End Set
    End Property

    ''' <summary>
    ''' Stays DateTime.MinValue until it is set here or by a loginTime attribute, and CreateXML
    ''' writes whatever value it holds.
    ''' </summary>
    Public Property LoginTime() As DateTime
        Get
            Return Me.m_dLoginTime
        End Get
        Set(ByVal Value As DateTime)
            Me.m_dLoginTime = Value
        End Set
    End Property

    Public Property OemService() As Boolean
        Get
            Return Me.m_bOemService
        End Get
        Set(ByVal Value As Boolean)
            Me.m_bOemService = Value
        End Set
    End Property

    Public Property ProjectName() As String
        Get
            Return Me.m_sProjectName
        End Get
        Set(ByVal Value As String)
            Me.m_sProjectName = Value
        End Set
    End Property

    Public Property SessionDescription() As String
        Get
            Return Me.m_sSessionDescription
        End Get
        Set(ByVal Value As String)
            Me.m_sSessionDescription = Value
        End Set
    End Property

    ''' <summary>
    ''' Any RTDtmUserLevel can be stored here, but only the four named levels keep their value
    ''' through CreateXML, because dulExtraManufacturer is written as observer.
    ''' </summary>
    Public Property UserLevel() As RTDtmUserLevel
        Get
            Return Me.m_eUserLevel
        End Get
        Set(ByVal Value As RTDtmUserLevel)
            Me.m_eUserLevel = Value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return Me.m_sUserName
        End Get
        Set(ByVal Value As String)
            Me.m_sUserName = Value
        End Set
    End Property

    ''' <summary>
    ''' dulExtraManufacturer has no XML name in either direction.
    ''' </summary>
    Public Enum RTDtmUserLevel As Int32
        ''' <summary>
        ''' dulObserver is 0, the default of an unset field, which matches the fallback that both
        ''' CreateXML and ReadXML use for unknown levels.
        ''' </summary>
        dulObserver = &H0
        dulOperator = &H1
        dulMaintenance = &H2
        dulPlanningEngineer = &H3
        dulExtraManufacturer = &HFF
    End Enum
End Class
