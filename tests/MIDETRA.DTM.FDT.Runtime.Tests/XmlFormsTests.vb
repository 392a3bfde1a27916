Imports System.Windows.Forms

Public Class XmlFormsTests

    ''' <summary>
    ''' xUnit builds a new class instance per test, so each test gets its own context. The form path
    ''' set in FunctionListsKeepEveryFunctionOfEachDocument therefore does not reach the other
    ''' tests.
    ''' </summary>
    Private ReadOnly m_Context As New CRTContext

    <Fact>
    Public Sub DeviceTypeFormCarriesTheDeviceIdentityToAndFromTheFrame()
        Dim oInit As New CRTDtmInit
        With oInit
            .ManufacturerId = &H1E6D : .DeviceTypeId = &H3730 : .SubDeviceType = "5"
            ' The "<", ">" and "&" in the name must be escaped when written and restored when read
            ' back.
            .DeviceName = "Positioner <3730> & Co" : .DeviceVendor = "Vendor" : .DeviceVersion = "1.2"
            .DeviceDate = New DateTime(2021, 6, 1) : .DeviceIconPath = "3730.ico"
            .LanguageIds = New Integer() {1031, 1033} : .BusCategories = New String() {CRTRegisterServices.PROTOCOL_FFH1_GUID}
        End With

        Dim oRead As New CRTDtmInit
        ' CreateXML builds the document the frame receives, and ReadXML parses it into a fresh
        ' object. Every value set above must come back equal.
        Assert.True(oRead.ReadXML(oInit.CreateXML(m_Context), m_Context))
        With oRead
            Assert.Equal(&H1E6D, .ManufacturerId) : Assert.Equal(&H3730, .DeviceTypeId) : Assert.Equal("5", .SubDeviceType)
            Assert.Equal("Positioner <3730> & Co", .DeviceName) : Assert.Equal("1.2", .DeviceVersion)
            Assert.Equal(New DateTime(2021, 6, 1), .DeviceDate) : Assert.Equal("3730.ico", .DeviceIconPath)
            Assert.Equal(New Integer() {1031, 1033}, .LanguageIds)
            Assert.Equal(New String() {CRTRegisterServices.PROTOCOL_FFH1_GUID}, .BusCategories)
        End With
    End Sub

    <Fact>
    Public Sub UnsetValuesLeaveTheirAttributesAndElementsOut()
        ' Only DeviceName is set, so the ids, the icon and the language list must be left out
        ' entirely. No "$(" form tag may remain untranslated either.
        Dim sXml As String = New CRTDtmInit With {.DeviceName = "X"}.CreateXML(m_Context)
        Assert.DoesNotContain("manufacturerId", sXml)
        Assert.DoesNotContain("DeviceIcon", sXml)
        Assert.DoesNotContain("LanguageId ", sXml)
        Assert.DoesNotContain("$(", sXml)
    End Sub

    <Fact>
    Public Sub FunctionCallsRoundTripAndDropAnUnsetApplication()
        Dim oCall As New CRTFunctionCall With {.FunctionId = 12, .ApplicationID = CRTFunctionCall.RTFdtApplicationId.faiDiagnosis,
                                               .OperationPhase = CRTOperationPhase.RTDtmOperationPhase.dopCommissioning}
        Dim oRead As New CRTFunctionCall
        Assert.True(oRead.ReadXML(oCall.CreateXML(m_Context), m_Context))
        Assert.Equal(12, oRead.FunctionId)
        Assert.Equal(CRTFunctionCall.RTFdtApplicationId.faiDiagnosis, oRead.ApplicationID)
        Assert.Equal(CRTOperationPhase.RTDtmOperationPhase.dopCommissioning, oRead.OperationPhase)

        oCall.ApplicationID = CRTFunctionCall.RTFdtApplicationId.faiNone
        ' faiNone means no application, so the whole ApplicationId element is dropped instead of
        ' being written with an empty value.
        Assert.DoesNotContain("<appId:ApplicationId", oCall.CreateXML(m_Context))
    End Sub

    <Fact>
    Public Sub UserMessageListsItsLinesAndReadsTheFramesAnswer()
        ' TextLines is split at vbCrLf into one child element per line, each with a text
        ' attribute, as checked below.
        Dim oMsg As New CRTUserMessage With {.Title = "Reset", .MessageButtons = MessageBoxButtons.YesNo, .TextLines = "Reset the device?" & vbCrLf & "Data is lost."}
        Dim oDoc As Xml.XmlDocument = m_Context.XmlHelpers.CreateDocFromXML(oMsg.CreateXML(m_Context))
        Dim oNode As Xml.XmlNode = m_Context.XmlHelpers.SelectSingleNode(oDoc.DocumentElement, "FDTUserMessage", True)
        ' The buttons value is written as "buttons" followed by the enum member name.
        Assert.Equal("buttonsYesNo", oNode.Attributes("messageButtons").Value)
        Assert.Equal({"Reset the device?", "Data is lost."}, (From n As Xml.XmlNode In oNode.ChildNodes Select n.Attributes("text").Value).ToArray())
        ' An unset help file leaves its attribute out.
        Assert.Null(oNode.Attributes("helpFile"))

        ' The frame answers by setting resultMessage and resultStatus on the same element. ReadXML
        ' maps "buttonYes" to DialogResult.Yes and "ok" to drsOk.
        CType(oNode, Xml.XmlElement).SetAttribute("resultMessage", "buttonYes")
        CType(oNode, Xml.XmlElement).SetAttribute("resultStatus", "ok")
        Assert.True(oMsg.ReadXML(oDoc.OuterXml, m_Context))
        Assert.Equal(DialogResult.Yes, oMsg.ResultMessage)
        Assert.Equal(CRTUserMessage.RTDialogResultStatus.drsOk, oMsg.ResultStatus)
    End Sub

    <Fact>
    Public Sub UserInformationRoundTrips()
        Dim oUser As New CRTUserInformation With {.UserName = "maint", .UserLevel = CRTUserInformation.RTDtmUserLevel.dulMaintenance,
                                                  .ProjectName = "Plant", .Administrator = True}
        Dim oRead As New CRTUserInformation
        Assert.True(oRead.ReadXML(oUser.CreateXML(m_Context), m_Context))
        Assert.Equal("maint", oRead.UserName)
        Assert.Equal(CRTUserInformation.RTDtmUserLevel.dulMaintenance, oRead.UserLevel)
        Assert.True(oRead.Administrator)
        ' OemService was never set and must stay False after the round trip.
        Assert.False(oRead.OemService)
    End Sub

    <Fact>
    Public Sub DriverFormsComeBeforeTheSharedOnesAndAMissingFormFails()
        ' A GUID in the folder name keeps repeated or parallel runs apart.
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "XMLForms" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Try
            ' A form in XMLFormPath takes precedence over the built-in form of the same name.
            File.WriteAllText(Path.Combine(sDir, "UserMessage.xml"), "<Own/>")
            Dim oHelpers As New CRTXmlHelpers With {.XMLFormPath = sDir}
            Assert.Equal("<Own/>", oHelpers.GetInstanceXMLForm("UserMessage"))
            ' With no file of that name in the folder, the shared built-in form is returned. A
            ' name found in neither place throws CRTXmlException.
            Assert.Contains("FDTUserInformation", oHelpers.GetInstanceXMLForm("UserInformation"))
            Assert.Throws(Of CRTXmlHelpers.CRTXmlException)(Function() oHelpers.GetInstanceXMLForm("NoSuchForm"))
        Finally
            Directory.Delete(sDir, True)
        End Try
    End Sub

    <Fact>
    Public Sub FunctionListsKeepEveryFunctionOfEachDocument()
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "XMLForms" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Try
            ' {0} takes the Function elements, and the namespaces bind the elements and attributes
            ' to the functions, data type and application id schemas.
            Dim sForm As String = "<FDT xmlns=""x-schema:DTMFunctionsSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"" " &
                "xmlns:appId=""x-schema:FDTApplicationIdSchema.xml""><Functions>{0}</Functions></FDT>"
            Dim sFunction As String = "<Function fdt:name=""{0}"" functionId=""{1}""><Status enabled=""1""/>" &
                "<appId:ApplicationId applicationId=""{2}""/></Function>"
            ' One id may serve two functions whose applications are disjoint.
            File.WriteAllText(Path.Combine(sDir, "DTMFunctions.xml"), String.Format(sForm,
                String.Format(sFunction, "Parameterize", 1, "fdtOfflineParameterize") & String.Format(sFunction, "Diagnose", 1, "fdtDiagnosis")))
            ' This second document holds id 10, so the cache must collect functions from both
            ' documents.
            File.WriteAllText(Path.Combine(sDir, "MoreFunctions.xml"), String.Format(sForm, String.Format(sFunction, "Reset", 10, "fdtOfflineParameterize")))
            ' Points the context's helpers at the folder; the change lasts only for this test's
            ' class instance.
            m_Context.XmlHelpers.XMLFormPath = sDir
            Dim oFunctions As New CRTDtmFunctions

            ' Each call names the document to load and an operation phase.
            Assert.Contains("Diagnose", oFunctions.CreateXML(m_Context, "DTMFunctions", CRTOperationPhase.RTDtmOperationPhase.dopCommissioning))
            Assert.Contains("Reset", oFunctions.CreateXML(m_Context, "MoreFunctions", CRTOperationPhase.RTDtmOperationPhase.dopCommissioning))
            ' Of the two functions sharing id 1, the cache answers with the first one in the
            ' document, "Parameterize".
            Assert.Equal("Parameterize", oFunctions.GetCachedFunctionInfo(1).Name)
            ' Id 10 comes from the second document, so loading one document does not drop the
            ' other's functions.
            Assert.Equal("Reset", oFunctions.GetCachedFunctionInfo(10).Name)
        Finally
            Directory.Delete(sDir, True)
        End Try
    End Sub

    <Fact>
    Public Sub BuiltInTextsReplaceFormTagsAlsoUnclosedAndUnderATurkishCulture()
        Dim oHelpers As New CRTXmlHelpers
        Dim aUnknown As String() = Nothing
        ' The tag has no closing parenthesis and is still replaced.
        Dim sText As String = "Error: $(xml_read_error"
        ' True means every tag in the text was known.
        Assert.True(oHelpers.TranslateFormTags(New CRTDefaultTranslator, sText, "Runtime", Nothing, aUnknown))
        Assert.Equal("Error: Error reading XML.", sText)
        sText = "Error: $(no_such_text"
        ' An unknown tag makes the call return False.
        Assert.False(oHelpers.TranslateFormTags(New CRTDefaultTranslator, sText, "Runtime", Nothing, aUnknown))

        Dim oCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Under tr-TR, upper-casing turns "i" into a dotted capital I. The lookup of
        ' "invalid_data_format" therefore succeeds only if it does not depend on the thread
        ' culture's casing.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("tr-TR")
        Try
            sText = "$(invalid_data_format)"
            Assert.True(oHelpers.TranslateFormTags(New CRTDefaultTranslator, sText, "Runtime", Nothing, aUnknown))
            Assert.Equal("Invalid data format.", sText)
        Finally
            ' The thread culture outlives the test, so it is restored in Finally even when an
            ' assert fails.
            Threading.Thread.CurrentThread.CurrentCulture = oCulture
        End Try
    End Sub

End Class
