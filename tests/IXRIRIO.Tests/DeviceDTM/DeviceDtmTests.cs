/*
 * Drives the two device driver classes and their GUI classes through the frame double CFrame: COM
 * registration, start-up state, information, functions, documentation, and the parameter
 * interface. Parameters are changed by reading them with GetParameters, editing the value
 * attribute and sending the XML back with SetParameters, so each change passes the driver's
 * validation and post-edit rules. Values and flags are then checked directly in the runtime data
 * model.
 */
using System;
using System.Xml;
using FdtFrame;
using Jigfdt.Fdt100;
using MIDETRA.DTM.DeviceDTM.Business;
using MIDETRA.DTM.FDT.Runtime;
using MIDETRA.DTM.PrivateFunctions;
using Microsoft.Win32;
using Xunit;
using Dtm002 = IXRIRIO.CDTM3738_50.CDTM3738_50;
using Dtm003 = IXRIRIO.CDTM373x_5_rev3.CDTM373x_5_rev3;
using GUI002 = IXRIRIO.CDTM3738_50.CDtmGUIControl;
using GUI003 = IXRIRIO.CDTM373x_5_rev3.CDtmGUIControl;

namespace IXRIRIO.Tests.DeviceDTM
{
    public class DeviceDtmTests
    {
        /// <summary>
        /// xUnit creates a new class instance for every test, so each test starts with a new frame
        /// and its own event list.
        /// </summary>
        private readonly CFrame m_Frame = new CFrame(null);

        private CDeviceDtm Start(CDeviceDtm aDtm, string aUser = "planningEngineer")
        {
            // Start must succeed, and aUser gives the user role; observer is used to test refused
            // edits.
            Assert.True(m_Frame.Start(aDtm, "TAG1", aUser));
            return aDtm;
        }

        private static CDtmParameter Parameter(CDeviceDtm aDtm, string aPath)
        {
            // The cast to CDtmDataModel is required for Lookup by parameter path.
            return ((CDtmDataModel)aDtm.RTContext.DataModel).Lookup(aPath);
        }

        /// <summary>SetParameters with one value changed in what GetParameters gave for the parameter.</summary>
        private static bool Set(CDeviceDtm aDtm, string aPath, string aValue)
        {
            XmlDocument doc = new XmlDocument();
            // The first Variant element in the parameter's XML is changed, and the edited document
            // is sent back with the root path "/".
            doc.LoadXml(((IDtmParameter)aDtm).GetParameters(aPath));
            XmlNamespaceManager ns = new XmlNamespaceManager(doc.NameTable);
            ns.AddNamespace("fdt", CFrame.FDT_NS);
            ((XmlElement)doc.SelectSingleNode("//fdt:Variant", ns)).SetAttribute("value", aValue);
            return ((IDtmParameter)aDtm).SetParameters("/", doc.OuterXml);
        }

        [Theory]
        [InlineData(typeof(Dtm002), "{036d1691-387b-11d4-86e1-00e0987270b9}")]
        [InlineData(typeof(GUI002), "{40fc6ed4-2438-11cf-a3db-080036f12502}")]
        [InlineData(typeof(Dtm003), "{036d1691-387b-11d4-86e1-00e0987270b9}")]
        [InlineData(typeof(GUI003), "{40fc6ed4-2438-11cf-a3db-080036f12502}")]
        public void DriverAndGuiClassRegisterAndUnregister(Type aType, string aCategory)
        {
            // The class key is created first and UnregisterFunction must remove it again entirely,
            // so the test leaves no key behind.
            string key = "CLSID\\" + aType.GUID.ToString("B");
            Registry.ClassesRoot.CreateSubKey(key).Close();
            aType.GetMethod("RegisterFunction").Invoke(null, new object[] { aType });
            // Registration is expected to add the given category under the class key.
            Assert.NotNull(Registry.ClassesRoot.OpenSubKey(key + "\\Implemented Categories\\" + aCategory));
            aType.GetMethod("UnregisterFunction").Invoke(null, new object[] { aType });
            Assert.Null(Registry.ClassesRoot.OpenSubKey(key));
        }

        [Fact]
        public void StartUpBringsTheDriverToConfigured()
        {
            Assert.Equal(CRTDtmInterface.RTDtmFdtState.dfsConfigured, Start(new Dtm003()).FdtState);
        }

        [Fact]
        public void CallsOutOfOrderAreRefused()
        {
            Dtm002 dtm = new Dtm002();
            // The call is refused because it comes before the persistence InitNew and the
            // Environment call, which the next two lines then make.
            Assert.False(((IDtm)dtm).InitNew(""));
            ((Jigfdt.COMInterop.UCOMIPersistStreamInit)dtm).InitNew();
            Assert.True(((IDtm)dtm).Environment("TAG1", m_Frame));
            // Config is refused here, so the state stays dfsNewEnabled.
            Assert.False(((IDtm)dtm).Config(CFrame.UserInformation("planningEngineer")));
            Assert.Equal(CRTDtmInterface.RTDtmFdtState.dfsNewEnabled, dtm.FdtState);
        }

        [Fact]
        public void InformationNamesTheDtmAndItsDeviceType()
        {
            string info = ((IDtmInformation)Start(new Dtm003())).GetInformation();
            Assert.Contains("name=\"DTM 373x-5 FF\"", info);
            Assert.Contains("deviceTypeId=\"12597\"", info);
        }

        [Fact]
        public void FunctionsListTheDescriptionsFunctions()
        {
            string functions = ((IDtm)Start(new Dtm002())).GetFunctions(CFrame.OperationPhase());
            Assert.Contains("fdt:name=\"Parameterize\" functionId=\"1\" hasGUI=\"1\"", functions);
            Assert.Contains("functionId=\"10\"", functions);
        }

        [Fact]
        public void InvokedFunctionRunsItsPrivateFunction()
        {
            CDeviceDtm dtm = Start(new Dtm002());
            // Function 10 is expected to reset the factor from 1.5 to "1" and to report its
            // completion to the frame.
            Assert.True(Set(dtm, "/TB/TRAVEL_FACTOR", "1.5"));
            Assert.True(((IDtm)dtm).InvokeFunctionRequest("I1", CFrame.FunctionCall("10")));
            Assert.Equal("1", Parameter(dtm, "/TB/TRAVEL_FACTOR").Value);
            Assert.Contains("OnInvokedFunctionFinished(True)", m_Frame.Events);
        }

        [Fact]
        public void DocumentationShowsTheConvertedValues()
        {
            string doc = ((IDtmDocumentation)Start(new Dtm003())).GetDocumentation(CFrame.FunctionCall("1"));
            Assert.Contains("<DocumentVariable fdt:name=\"Rated travel\" value=\"15.0\" unit=\"mm\" />", doc);
        }

        [Fact]
        public void GetParametersReturnsTheDescriptionsParametersWithValues()
        {
            string parameters = ((IDtmParameter)Start(new Dtm003())).GetParameters("/");
            Assert.Contains("<fdt:DtmVariable name=\"TRAVEL_LIMIT_HI\" descriptor=\"Travel limit high\"><fdt:Variant dataType=\"Float\" value=\"100\" unit=\"%\" />", parameters);
            Assert.Contains("name=\"CHAR_Y10\"", parameters);
        }

        [Fact]
        public void SetParametersRunsTheValidationRules()
        {
            CDeviceDtm dtm = Start(new Dtm003());
            Assert.True(Set(dtm, "/TB/TRAVEL_LIMIT_HI", "150"));
            // 150 is expected to be reduced to 125, and the rules also mark the parameter ReadOnly
            // and Disabled.
            Assert.Equal("125", Parameter(dtm, "/TB/TRAVEL_LIMIT_HI").Value);
            Assert.Equal(TParameterFlags.ReadOnly | TParameterFlags.Disabled, Parameter(dtm, "/TB/TRAVEL_LIMIT_HI").Flags);
            Assert.True(Set(dtm, "/TB/CONFIG_PRIORITY", "3"));
            // Setting another parameter changes the flags of a different one: CONFIG_PRIORITY acts
            // on LIMIT_CURVE_LO and CHARACT_TYPE acts on LIMIT_CURVE_HI.
            Assert.Equal(TParameterFlags.ReadOnly, Parameter(dtm, "/TB/LIMIT_CURVE_LO").Flags);
            Assert.True(Set(dtm, "/TB/CHARACT_TYPE", "3"));
            Assert.Equal(TParameterFlags.Hidden, Parameter(dtm, "/TB/LIMIT_CURVE_HI").Flags);
        }

        [Fact]
        public void PostEditRulesChangeOtherParameters()
        {
            CDeviceDtm dtm = Start(new Dtm002());
            Assert.True(Set(dtm, "/TB/TRAVEL_FACTOR", "2"));
            // A post-edit rule writes into TRAVEL_MM after TRAVEL_FACTOR is set to 2.
            Assert.Equal("30", Parameter(dtm, "/TB/TRAVEL_MM").Value);
            Assert.True(Set(dtm, "/TB/SERVO_MODE", "0"));
            Assert.Equal(TParameterFlags.Disabled, Parameter(dtm, "/TB/DEADBAND").Flags);
        }

        [Fact]
        public void InvalidEntriesAndObserversAreRefused()
        {
            CDeviceDtm dtm = Start(new Dtm002());
            // Text that is not a number is refused. The observer case uses a second instance, and
            // the value checked afterwards, 0.5, is the first instance's unchanged one.
            Assert.False(Set(dtm, "/TB/DEADBAND", "abc"));
            Assert.False(Set(Start(new Dtm002(), "observer"), "/TB/DEADBAND", "2"));
            Assert.Equal("0.5", Parameter(dtm, "/TB/DEADBAND").Value);
        }

        [Fact]
        public void ValueOutsideItsLimitIsFlagged()
        {
            CDeviceDtm dtm = Start(new Dtm003());
            Assert.True(Set(dtm, "/TB/NOMINAL_RANGE_LO", "90"));
            // The value is accepted but flagged instead of being changed.
            Assert.Equal(TParameterFlags.OutOfAllowedRange, Parameter(dtm, "/TB/NOMINAL_RANGE_LO").Flags);
        }

        [Fact]
        public void SavedInstanceLoadsWithTheSameValues()
        {
            CDeviceDtm dtm = Start(new Dtm002());
            Assert.True(Set(dtm, "/TB/DEADBAND", "2.5"));
            // The saved bytes are loaded into a new instance under a new frame and tag, and the
            // changed value must come back.
            byte[] saved = CFrame.Save(dtm);
            Dtm002 loaded = new Dtm002();
            Assert.True(new CFrame(null).Start(loaded, "TAG2", "planningEngineer", saved));
            Assert.Equal("2.5", Parameter(loaded, "/TB/DEADBAND").Value);
        }

        [Fact]
        public void ReleaseOfAChangedInstanceRequestsASave()
        {
            CDeviceDtm dtm = Start(new Dtm003());
            // A temporary file is given to the frame as the target that a save request should
            // report.
            m_Frame.SaveFile = System.IO.Path.GetTempFileName();
            Assert.True(Set(dtm, "/RB/TAG_DESC", "Feed valve"));
            Assert.True(((IDtm)dtm).PrepareToRelease());
            // After release the driver is in dfsZombie, and the frame has recorded both the save
            // request for the changed instance and the release notice.
            Assert.Equal(CRTDtmInterface.RTDtmFdtState.dfsZombie, dtm.FdtState);
            Assert.Contains("SaveRequest(TAG1) -> " + m_Frame.SaveFile, m_Frame.Events);
            Assert.Contains("OnPreparedToRelease(TAG1)", m_Frame.Events);
        }
    }
}
