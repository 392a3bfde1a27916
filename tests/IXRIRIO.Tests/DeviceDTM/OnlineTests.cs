/*
 * Tests of the drivers' online transfers against a simulated positioner built from each driver's
 * Device.xml and a table of starting values. Connect starts the driver and attaches the channel.
 * It keeps the channel so that tests can change the device's object store. Transfer asks for an
 * upload or download under invoke id "I1" and waits until the frame logs the online state going
 * off. It then reports whether the matching finish event was a success. Parameter reads the
 * driver's own data model, so the local value can be compared with what a transfer brought.
 */
using System.Collections.Generic;
using System.IO;
using FdtFrame;
using Jigfdt.Fdt100;
using MIDETRA.DTM.DeviceDTM.Business;
using Xunit;
using Dtm002 = IXRIRIO.CDTM3738_50.CDTM3738_50;
using Dtm003 = IXRIRIO.CDTM373x_5_rev3.CDTM373x_5_rev3;

namespace IXRIRIO.Tests.DeviceDTM
{
    public class OnlineTests
    {
        /// <summary>
        /// A new frame per test instance, so each test's event log starts empty.
        /// </summary>
        private readonly CFrame m_Frame = new CFrame(null);
        private CFdtChannel m_Channel;

        /// <summary>A started driver with a channel to a positioner holding the given values.</summary>
        private CDeviceDtm Connect(CDeviceDtm aDtm, Dictionary<string, string> aDeviceValues)
        {
            Assert.True(m_Frame.Start(aDtm, "TAG1", "planningEngineer"));
            // The description is found under a folder named after the driver's class, inside its
            // installation path.
            string description = Path.Combine(Path.Combine(aDtm.InstallationPath, aDtm.GetType().Name), "Device.xml");
            m_Channel = new CFdtChannel(new CFFDevice(description, aDeviceValues));
            Assert.True(((IDtm)aDtm).SetCommunication(m_Channel));
            return aDtm;
        }

        private bool Transfer(CDeviceDtm aDtm, bool aDownload, string aPath = "/")
        {
            // Events already logged are skipped, so WaitFor sees only this transfer's events.
            int from = m_Frame.Events.Count;
            IDtmOnlineParameter online = (IDtmOnlineParameter)aDtm;
            Assert.True(aDownload ? online.DownloadRequest("I1", aPath) : online.UploadRequest("I1", aPath));
            // A false result means the transfer did not end within WaitFor's wait; success or
            // failure is read afterwards.
            Assert.True(m_Frame.WaitFor("OnOnlineStateChanged(False)", from));
            return m_Frame.Events.Contains(aDownload ? "OnDownloadFinished(True)" : "OnUploadFinished(True)");
        }

        private static CDtmParameter Parameter(CDeviceDtm aDtm, string aPath)
        {
            return ((CDtmDataModel)aDtm.RTContext.DataModel).Lookup(aPath);
        }

        [Fact]
        public void UploadBringsTheDevicesValues()
        {
            CDeviceDtm dtm = Connect(new Dtm003(), new Dictionary<string, string> { { "RATED_TRAVEL", "30" }, { "TAG_DESC", "FV-101" } });
            Assert.True(Transfer(dtm, false));
            // TAG_DESC is checked through the FDT XML that GetParameters returns, RATED_TRAVEL
            // through the data model.
            Assert.Contains("<fdt:Variant dataType=\"VisibleString\" value=\"FV-101\" />", ((IDtmParameter)dtm).GetParameters("/RB/TAG_DESC"));
            Assert.Equal("30", Parameter(dtm, "/TB/RATED_TRAVEL").Value);
            List<string> events = m_Frame.Events;
            int online = events.IndexOf("OnOnlineStateChanged(True)");
            // The driver must go online before its last progress report, and that report must come
            // before the upload finishes.
            Assert.True(online >= 0 && online < events.FindLastIndex(e => e.StartsWith("OnProgress(")));
            Assert.True(events.FindLastIndex(e => e.StartsWith("OnProgress(")) < events.IndexOf("OnUploadFinished(True)"));
        }

        [Fact]
        public void DownloadedValuesComeBackOnUpload()
        {
            CDeviceDtm dtm = Connect(new Dtm002(), new Dictionary<string, string>());
            Parameter(dtm, "/TB/DEADBAND").Value = "2.5";
            Parameter(dtm, "/RB/TAG_DESC").Value = "Feed valve";
            Assert.True(Transfer(dtm, true));
            // Overwriting the local values means the next assertions can only pass if the upload
            // fetched the downloaded values back from the device.
            Parameter(dtm, "/TB/DEADBAND").Value = "0";
            Parameter(dtm, "/RB/TAG_DESC").Value = "";
            Assert.True(Transfer(dtm, false));
            Assert.Equal("2.5", Parameter(dtm, "/TB/DEADBAND").Value);
            Assert.Equal("Feed valve", Parameter(dtm, "/RB/TAG_DESC").Value);
        }

        [Fact]
        public void UploadOfAnObjectTheDeviceLacksFails()
        {
            CDeviceDtm dtm = Connect(new Dtm003(), new Dictionary<string, string>());
            // Takes the object out of the device store, so the device answers the upload with an
            // error instead of a value.
            m_Channel.Device.Store.Remove(2026);
            Assert.False(Transfer(dtm, false, "/TB/RATED_TRAVEL"));
            Assert.Contains("OnUploadFinished(False)", m_Frame.Events);
            Assert.Contains(m_Frame.Events, e => e.Contains("Object does not exist"));
        }

        [Fact]
        public void CancelEndsAnUpload()
        {
            CDeviceDtm dtm = Connect(new Dtm003(), new Dictionary<string, string> { { "RATED_TRAVEL", "30" } });
            // The cancel follows straight after the request, before the upload can end.
            Assert.True(((IDtmOnlineParameter)dtm).UploadRequest("I1", "/"));
            Assert.True(((IDtmOnlineParameter)dtm).CancelAction("I1"));
            Assert.True(m_Frame.WaitFor("OnOnlineStateChanged(False)", 0));
            Assert.DoesNotContain("OnUploadFinished(True)", m_Frame.Events);
            // The value is still 15, not the device's 30, so the cancel stopped the upload before
            // it wrote this parameter.
            Assert.Equal("15", Parameter(dtm, "/TB/RATED_TRAVEL").Value);
        }

        [Fact]
        public void PrivateFunctionReadsFromTheDevice()
        {
            CDeviceDtm dtm = Connect(new Dtm002(), new Dictionary<string, string> { { "WRITE_LOCK", "2" } });
            // With the device's WRITE_LOCK at 2, private function 11 must fail and report the lock
            // through the frame.
            Assert.True(((IDtm)dtm).InvokeFunctionRequest("I2", CFrame.FunctionCall("11")));
            Assert.Contains(m_Frame.Events, e => e.Contains("The device is write-locked"));
            Assert.Contains("OnInvokedFunctionFinished(False)", m_Frame.Events);
        }
    }
}
