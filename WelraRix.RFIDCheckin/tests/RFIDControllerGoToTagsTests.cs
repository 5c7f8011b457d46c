/*
 * Drives the RFIDControllerGoToTags singleton against in-memory Device readers. Bands are put on a
 * reader with PutTag, and once the reader listens, each new band raises TagFound into the
 * controller, which reports through its own TagFound and DisableRFIDButtons events.
 * LicenseManager.Unlock throws for every key, so a passed Initialise is imitated by setting
 * private properties through reflection. The singleton outlives each test, so the constructor
 * subscribes and Dispose unsubscribes and resets logging and the initialised flag.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using GoToTags.Nfc.Devices;
using Newtonsoft.Json;
using Xunit;
using static WelraRix.RFIDCheckin.RFIDControllerGoToTags;

namespace WelraRix.RFIDCheckin.Tests
{
    public class RFIDControllerGoToTagsTests : IDisposable
    {
        /// <summary>
        /// xUnit makes a new class instance per test, but Instance is the same object each time, so
        /// its state carries over unless Dispose clears it.
        /// </summary>
        private readonly RFIDControllerGoToTags controller = Instance;
        /// <summary>
        /// Each new Device adds itself to DeviceManager.Instance.Devices.
        /// </summary>
        private readonly Device reader = new Device();
        private readonly List<TagFoundEventArgs> found = new List<TagFoundEventArgs>();
        private int buttonsDisabled;

        public RFIDControllerGoToTagsTests()
        {
            controller.TagFound += OnTagFound;
            controller.DisableRFIDButtons += OnDisableRFIDButtons;
        }

        public void Dispose()
        {
            controller.TagFound -= OnTagFound;
            controller.DisableRFIDButtons -= OnDisableRFIDButtons;
            controller.LogToFile = false;
            SetPrivate("Initialised", false);
        }

        private void OnTagFound(object sender, TagFoundEventArgs e) => found.Add(e);
        private void OnDisableRFIDButtons(object sender, EventArgs e) => buttonsDisabled++;

        /// <summary>
        /// Sets a non-public instance property of the controller. A name that matches no property
        /// makes GetProperty return null, and the call then throws.
        /// </summary>
        private void SetPrivate(string name, object value) =>
            typeof(RFIDControllerGoToTags).GetProperty(name, BindingFlags.NonPublic | BindingFlags.Instance).SetValue(controller, value);

        /// <summary>Leaves the controller as a passed Initialise would, behind the licence check.</summary>
        private void BeginBehindLicence(Device device = null)
        {
            device = device ?? reader;
            SetPrivate("NFCReader", device);
            SetPrivate("Initialised", true);
            // Hooks the controller's private NFCReader_TagFound method to the device by name, then
            // starts listening, after which each PutTag raises TagFound at once.
            device.TagFound += (TagFoundEventHandler)Delegate.CreateDelegate(typeof(TagFoundEventHandler), controller, "NFCReader_TagFound");
            device.StartListenTags();
        }

        private static RFIDCheckinObj Checkin()
        {
            var checkin = new RFIDCheckinObj { CustomerID = 42, FirstName = "José", LastName = "Núñez", CountryCode = "ES" };
            checkin.AddMedicalCode("NONE");
            checkin.AddBooking(9, "CHK-9", new DateTime(2024, 5, 1, 9, 30, 0), out _);
            return checkin;
        }

        [Fact]
        public void InitialiseRefusesTheLicenceAndListeningIsThenRefused()
        {
            // Reset first, so the check runs uninitialised whatever an earlier test left behind.
            SetPrivate("Initialised", false);
            Assert.False(controller.Initialise(false, "", "ANY-KEY", out var error));
            Assert.StartsWith("The licence key for RFID SDK is incorrect.", error);
            Assert.EndsWith("You will not be able to use RFID.", error);

            Assert.False(controller.StartListenForTag(Checkin(), RFIDReaderMode.WriteAndReadTag, out var listenError));
            // Without initialisation, listening is refused and no TagFound is raised.
            Assert.StartsWith("The RFID reader has not been initialised correctly.", listenError);
            Assert.Empty(found);
        }

        [Fact]
        public void WritingToABandOnTheReaderReadsBackACopyAndTheUid()
        {
            // The band goes on before listening starts, so PutTag raises nothing. The controller
            // finds the band inside StartListenForTag and reports it before the call returns.
            var band = reader.PutTag(new byte[] { 4, 1, 2, 3 });
            BeginBehindLicence();
            var checkin = Checkin();

            Assert.True(controller.StartListenForTag(checkin, RFIDReaderMode.WriteAndReadTag, out var error));
            Assert.Equal("", error);

            var e = Assert.Single(found);
            Assert.True(e.DataOK, e.ErrorMessage);
            Assert.Equal(RFIDReaderMode.WriteAndReadTag, e.ReaderMode);
            // The reported data is a separate object read back from the band, equal in JSON to
            // what was written.
            Assert.NotSame(checkin, e.DataOnTag);
            Assert.Equal(JsonConvert.SerializeObject(checkin), JsonConvert.SerializeObject(e.DataOnTag));
            Assert.Equal(band.Uid, e.TagUniqueID);
            Assert.True(band.Formatted);
            Assert.True(controller.ExistingTagFound);
            // After one band is handled, the mode goes back to DoNothing.
            Assert.Equal(RFIDReaderMode.DoNothing, controller.ReaderMode);

            // A null check-in is accepted for reading, and the band still holds customer 42 from
            // the write.
            Assert.True(controller.StartListenForTag(null, RFIDReaderMode.ReadTagOnly, out _));
            Assert.True(found[1].DataOK, found[1].ErrorMessage);
            Assert.Equal(42, found[1].DataOnTag.CustomerID);
        }

        [Fact]
        public void ABandPutOnAfterListeningDisablesTheButtonsAndIsReported()
        {
            BeginBehindLicence();
            Assert.True(controller.StartListenForTag(Checkin(), RFIDReaderMode.WriteAndReadTag, out _));
            // No band is on the reader yet, so listening succeeds without any report.
            Assert.Empty(found);

            reader.PutTag(new byte[] { 9 });
            Assert.Equal(1, buttonsDisabled);
            Assert.True(Assert.Single(found).DataOK);

            // The mode went back to DoNothing, so the next band is only reported.
            reader.PutTag(new byte[] { 8 });
            Assert.False(found[1].DataOK);
            Assert.Equal(RFIDReaderMode.DoNothing, found[1].ReaderMode);
            Assert.Null(found[1].DataOnTag);
            Assert.Equal(new byte[] { 8 }, found[1].TagUniqueID);
            Assert.StartsWith("No Mode Selected", found[1].ErrorMessage);
        }

        [Fact]
        public void TwoBandsALockedBandAndAnEmptyBandAreRefused()
        {
            reader.PutTag(new byte[] { 1 });
            reader.PutTag(new byte[] { 2 });
            BeginBehindLicence();
            Assert.True(controller.StartListenForTag(Checkin(), RFIDReaderMode.WriteAndReadTag, out _));
            Assert.False(found[0].DataOK);
            // With two bands no single UID can be reported, so it is null.
            Assert.Null(found[0].TagUniqueID);
            Assert.Equal("More than one tag was found.Only one tag can be read/written to at a time.", found[0].ErrorMessage);

            var lockedReader = new Device();
            // NdefTechnology.WriteNdefMessage throws on a locked band, and that shows up as the
            // write error below.
            lockedReader.PutTag(new byte[] { 3 }).Locked = true;
            BeginBehindLicence(lockedReader);
            controller.StartListenForTag(Checkin(), RFIDReaderMode.WriteAndReadTag, out _);
            // found keeps growing across the three cases, hence indexes 1 and 2.
            Assert.False(found[1].DataOK);
            Assert.StartsWith("There was an unexpected error writing to the tag:", found[1].ErrorMessage);

            var emptyReader = new Device();
            // A new band holds an NDEF message with no records, so reading finds no data.
            emptyReader.PutTag(new byte[] { 5 });
            BeginBehindLicence(emptyReader);
            controller.StartListenForTag(null, RFIDReaderMode.ReadTagOnly, out _);
            Assert.False(found[2].DataOK);
            Assert.Equal("An unexpected error was found reading the tag: No data was found on the band.", found[2].ErrorMessage);
        }

        [Fact]
        public void TheLogFileGetsTheLinesWhenLogToFileIsSet()
        {
            // A fresh folder per run keeps older log lines out of the check.
            var folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            Directory.CreateDirectory(folder);
            BeginBehindLicence();
            // With the controller already marked initialised, this call turns logging on and
            // returns true despite the null key.
            Assert.True(controller.Initialise(true, folder, null, out _));

            controller.StartListenForTag(Checkin(), RFIDReaderMode.WriteAndReadTag, out _);
            reader.PutTag(new byte[] { 7 });

            var log = File.ReadAllText(Path.Combine(folder, "GoToTagsDebug.log"));
            // The first line comes from StartListenForTag finding no band, and the second from
            // handling the band put on afterwards.
            Assert.Contains("In CheckForExisting.No tags found", log);
            Assert.Contains("In WriteAndCheckRead.ReadData OK", log);
            Directory.Delete(folder, true);
        }
    }
}
