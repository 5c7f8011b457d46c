/*
 * Drives a single NFC reader through the GoToTags SDK as one process-wide instance, writing a
 * check-in record to a tag as JSON and reading it back. Initialise unlocks the SDK licence, takes
 * the only connected reader, hooks its TagFound callback and starts listening. StartListenForTag
 * must come after it; it stores the mode and the serialized record, then handles any tag already
 * on the reader. Each tag then passes through TagIsFound, which writes and verifies or only reads,
 * reports the outcome through the TagFound event and resets ReaderMode to DoNothing, so one
 * StartListenForTag call covers one tag.
 */
using GoToTags.Common;
using GoToTags.Common.Licensing;
using GoToTags.Nfc;
using GoToTags.Nfc.Devices;
using GoToTags.Nfc.Ndef;
using GoToTags.Nfc.Tech;
using WelraRix.Base.Extensions;
using Newtonsoft.Json;
using System;
using System.IO;
using System.Linq;
using System.Text;

namespace WelraRix.RFIDCheckin
{
    public sealed class RFIDControllerGoToTags
    {
        /// <summary>
        /// Lazy&lt;T&gt; builds the single instance on first access to Instance, thread-safely by
        /// default; the private constructor keeps other code from creating another.
        /// </summary>
        private static readonly Lazy<RFIDControllerGoToTags> lazy = new Lazy<RFIDControllerGoToTags>(() => new RFIDControllerGoToTags());
        public static RFIDControllerGoToTags Instance => lazy.Value;


        private RFIDControllerGoToTags()
        {

        }

        #region Events


        /// <summary>
        /// Raised at the start of each reader callback, before the tag is read or written.
        /// </summary>
        public event EventHandler DisableRFIDButtons;
        private void OnDisableRFIDButtons()
        {
            DisableRFIDButtons?.Invoke(this, new EventArgs());
        }


        /// <summary>
        /// Raised once per handled tag, whether it succeeded or failed, and also when several tags
        /// are seen at once.
        /// </summary>
        public event EventHandler<TagFoundEventArgs> TagFound;
        private void OnTagFound(TagFoundEventArgs e)
        {
            TagFound?.Invoke(this, e);
        }


        #endregion

        #region Other Initialisation

        /// <summary>
        /// Set when CheckForExistingTag finds one or more tags already on the reader as listening
        /// starts.
        /// </summary>
        public bool ExistingTagFound { get; private set; } = false;

        private Device NFCReader { get; set; }
        /// <summary>
        /// Holds the JSON of the record given to StartListenForTag; it stays null until that method
        /// first serializes a record.
        /// </summary>
        private string TagData { get; set; }
        private bool Initialised { get; set; }

        #endregion Other Initialisation

        #region Enums and Classes
        /// <summary>
        /// Filled by TagIsFound or CheckForExistingTag. DataOK defaults to false, so paths that
        /// never set it, such as DoNothing, report failure.
        /// </summary>
        public class TagFoundEventArgs : EventArgs
        {
            public bool DataOK { get; set; }
            public RFIDReaderMode ReaderMode { get; set; }
            public RFIDCheckinObj DataOnTag { get; set; }
            public byte[] TagUniqueID { get; set; }
            public String ErrorMessage { get; set; }
        }

        /// <summary>
        /// ReadTagOnly accepts whatever record is on the tag, and WriteAndReadTag also requires the
        /// read-back text to equal what was written. DoNothing only reports that no mode was
        /// chosen.
        /// </summary>
        public enum RFIDReaderMode
        {
            DoNothing,
            WriteAndReadTag,
            ReadTagOnly
        }

        #endregion

        #region Device Initialisation and Setup

        public Boolean LogToFile { get; set; }
        private String LogFilePath { get; set; }

        public RFIDReaderMode ReaderMode { get; set; }
        private string RFIDLicence { get; set; }

        /// <summary>
        /// Any exception from the unlock becomes false with its innermost message, so Initialise
        /// can report it instead of throwing.
        /// </summary>
        private bool SetLicence(String licenceKey, out string err)
        {
            err = "";
            try
            {
                LicenseManager.Instance.Unlock(licenceKey);
                return true;
            }
            catch (Exception e)
            {
                err = e.GetBaseException().Message;
                return false;
            }
        }

        /// <summary>
        /// Repeat calls after success return true at once, but they still update the logging
        /// settings, which are assigned before that check. Each step gates the next: licence, then
        /// exactly one reader, then event hook-up and listening. A failure at any step leaves
        /// Initialised false and appends the closing warning to the error.
        /// </summary>
        public Boolean Initialise(bool logToFile, string logFilePath, string rfidLicence, out string initialisationError)
        {
            initialisationError = "";
            LogToFile = logToFile;
            LogFilePath = logFilePath;
            if (Initialised) return true;
            var initialised = false;

            // A blank licence keeps the key stored by an earlier call, so re-initialising does not
            // need the key again.
            if (!string.IsNullOrWhiteSpace(rfidLicence))
            {
                RFIDLicence = rfidLicence;
            }

            if (SetLicence(RFIDLicence, out initialisationError))
            {
                initialised =
                    true;
            }
            else
            {
                initialisationError = "The licence key for RFID SDK is incorrect." + initialisationError;
            }

            if (initialised)
            {
                // Overwrites initialisationError, so after a successful reader lookup it is empty.
                NFCReader = GetGoTagReader(out initialisationError);
                if (NFCReader == null)
                {
                    WriteLogToFile(string.Format("In Initialise - GetGoTagReader failed :{0}", initialisationError));
                    initialised = false;
                }
                else
                {
                    WriteLogToFile("In Initialise - All OK");
                    if (NFCReader.HasTagBuzzer)
                    {
                        NFCReader.EnableTagBuzzer(true);
                    }
                }
            }

            if (!initialised)
            {
                initialisationError = initialisationError + "You will not be able to use RFID.";
            }
            else
            {
                // Removing the handler before adding it keeps it from being attached twice to the
                // same device object when Initialise runs again after Initialised was cleared.
                NFCReader.TagFound -= NFCReader_TagFound;
                NFCReader.TagFound += NFCReader_TagFound;
                NFCReader.StartListenTags();
            }

            Initialised = initialised;
            return initialised;
        }


        /// <summary>
        /// Reads the first NDEF record as a UTF-8 string. A tag with no records still returns
        /// true, with an empty tagData.
        /// </summary>
        private bool ReadData(Device device, TagInformation tagInfo, out string tagData, out string errMsg)
        {
            WriteLogToFile("In ReadData");
            errMsg = "";
            var sb = new StringBuilder();
            tagData = "";
            try
            {
                using (var ndef = NdefTechnology.Connect(device, tagInfo))
                {
                    WriteLogToFile("In ReadData.Connected OK");

                    var msg = ndef.GetNdefMessage();

                    if (msg.NdefRecords.Any())
                    {
                        // Only the first record is read, and it must be a MIME record; any other
                        // record type makes the cast throw, which lands in the catch and returns
                        // false.
                        var asset = (NdefMimeRecord)msg.NdefRecords[0];
                        var bytes = asset.Payload;
                        tagData = Encoding.UTF8.GetString(bytes);
                    }
                    else
                    {
                        WriteLogToFile("In ReadData.No NDefRecords found");
                    }

                    return true;
                }
            }
            catch (Exception e)
            {
                // The exception text goes only to the log; the caller gets the fixed advice about
                // holding the tag on the reader.
                sb.AppendLine("There was an unexpected error reading from the tag:");
                sb.Append("Make sure you are leaving the tag on the reader for long enough.");
                errMsg = sb.ToString();
                WriteLogToFile(string.Format("In ReadData.Exception found:{0}", e.ToString()));
                return false;
            }
        }

        /// <summary>
        /// Writes tagData and then reads it back through CheckReadData; success needs both. On
        /// either failure, the detailed reason is logged first and errMsg is then replaced by a
        /// user-facing message.
        /// </summary>
        private bool WriteAndCheckRead(Device device, TagInformation tagInfo, string tagData, out RFIDCheckinObj readObject, out string errMsg)
        {
            WriteLogToFile("In WriteAndCheckRead");
            readObject = null;
            var sb = new StringBuilder();
            // TagData is null until StartListenForTag has run, so a tag handled before then ends
            // here with an empty record and nothing written.
            if (tagData == null)
            {
                readObject = new RFIDCheckinObj();
                errMsg = "No data has been set to write to the tag.";
                return false;
            }

            if (WriteData(device, tagInfo, tagData, out errMsg))
            {
                WriteLogToFile("In WriteAndCheckRead.WriteData OK");
                if (CheckReadData(device, tagInfo, tagData, out readObject, out errMsg))
                {
                    WriteLogToFile("In WriteAndCheckRead.ReadData OK");
                    return true;
                }
                else
                {
                    sb.AppendLine("The tag was written to OK, but there was an error reading back from the tag:");
                    sb.Append("Make sure you are leaving the tag on the reader for long enough.");
                    WriteLogToFile(string.Format("In WriteAndCheckRead.CheckReadData false.Error: {0}", errMsg));
                    errMsg = sb.ToString();
                    return false;
                }
            }
            else
            {
                sb.AppendLine("There was an unexpected error writing to the tag:");
                sb.Append("Make sure you are leaving the tag on the reader for long enough.");
                WriteLogToFile(string.Format("In WriteAndCheckRead. {0}", errMsg));
                errMsg = sb.ToString();
                return false;
            }
        }


        /// <summary>
        /// Returns true only when it also produces a deserialized record. If the read succeeds but
        /// the mode check below does not pass, it returns false with the empty errMsg that ReadData
        /// left.
        /// </summary>
        private bool CheckReadData(Device device, TagInformation tagInfo, string tagData, out RFIDCheckinObj readObject, out String errMsg)
        {
            var success = false;
            readObject = null;
            String tagDataRead;
            if (ReadData(device, tagInfo, out tagDataRead, out errMsg))
            {
                WriteLogToFile("In CheckReadData.ReadData OK");
                // && binds tighter than ||, so WriteAndReadTag needs the read text to equal
                // tagData exactly, while ReadTagOnly accepts any text and ignores tagData.
                if ((ReaderMode == RFIDReaderMode.WriteAndReadTag) && tagDataRead == tagData || (ReaderMode == RFIDReaderMode.ReadTagOnly))
                {
                    string jsonErrors;
                    var r = ConvertJsonToCheckinObject(tagDataRead, out jsonErrors);
                    // A non-null record is accepted even if the deserializer collected handled
                    // errors; only a null result fails here, as for a blank tag.
                    if (r == null)
                    {
                        WriteLogToFile(string.Format("In CheckReadData.readdata is null. Errors:{0}", jsonErrors));
                        errMsg = string.Format("An unexpected error was found reading the tag: {0}", jsonErrors);
                        return false;
                    }
                    else
                    {
                        readObject = r;
                        success = true;
                    }
                }
                else
                {
                    WriteLogToFile("In CheckReadData.readData <> tagData");
                }
            }

            return success;
        }


        /// <summary>
        /// Entry point for tags the reader reports while listening. CheckForExistingTag calls
        /// TagIsFound directly, so that path raises no DisableRFIDButtons.
        /// </summary>
        private void NFCReader_TagFound(Device device, TagInformation tagInfo)
        {
            OnDisableRFIDButtons();
            WriteLogToFile("In NFCReader_TagFound");
            TagIsFound(device, tagInfo);
        }

        /// <summary>
        /// The finally block raises TagFound on every path, including exceptions, and then sets
        /// ReaderMode to DoNothing. A tag arriving before the next StartListenForTag therefore gets
        /// the No Mode Selected message.
        /// </summary>
        private void TagIsFound(Device device, TagInformation tagInfo)
        {
            var e = new TagFoundEventArgs();
            try
            {
                e.ReaderMode = this.ReaderMode;
                string err;
                RFIDCheckinObj readData;
                switch (ReaderMode)
                {
                    case RFIDReaderMode.WriteAndReadTag:
                        e.DataOK = WriteAndCheckRead(device, tagInfo, TagData, out readData, out err);
                        break;
                    case RFIDReaderMode.ReadTagOnly:
                        e.DataOK = CheckReadData(device, tagInfo, TagData, out readData, out err);
                        break;
                    case RFIDReaderMode.DoNothing:
                        readData = null;
                        err = string.Format("No Mode Selected{0}Click 'Write To Tag' or 'Read From Tag'", Environment.NewLine);
                        break;
                    default:
                        readData = null;
                        err = string.Format("Unknown ReaderMode:{0}", ReaderMode);
                        break;
                }

                e.DataOnTag = readData._DeepCopy();
                // If an exception is thrown before these assignments, TagUniqueID and DataOnTag
                // stay null in the raised event.
                e.TagUniqueID = tagInfo.Uid;
                e.ErrorMessage = err;
            }
            catch (Exception ex)
            {
                WriteLogToFile("In TagIsFound - exception");
                e.DataOK = false;
                e.ErrorMessage = string.Format("Unexpected error : {0}", ex.GetBaseException().Message);
            }
            finally
            {
                WriteLogToFile("In TagIsFound - finally. Calling OnTagFound");
                OnTagFound(e);
                ReaderMode = RFIDReaderMode.DoNothing;
            }
        }

        /// <summary>
        /// ReaderMode is set before the Initialised check, so it changes even when the call fails.
        /// CheckForExistingTag may raise TagFound synchronously before this method returns.
        /// </summary>
        public bool StartListenForTag(RFIDCheckinObj checkin, RFIDReaderMode readerMode, out String err)
        {
            WriteLogToFile("In StartListenForDataToTag");
            err = "";

            ReaderMode = readerMode;

            if (Initialised)
            {
                try
                {
                    WriteLogToFile("In StartListenForDataToTag. Initialise OK");
                    TagData = JsonConvert.SerializeObject(checkin);

                    CheckForExistingTag();
                    
                    return true;
                }
                catch (Exception e)
                {
                    WriteLogToFile(string.Format("In StartListenForDataToTag. Unexpected error: {0}", e.ToString()));
                    err = string.Format(
                        "An unexpected error with the RFID reader occurred.{0}Please try again.{0}{0}If you continue to see this message," +
                        "close the screen or reset and try again.", Environment.NewLine);
                    // Clearing Initialised makes later calls fail with the re-initialise message
                    // and lets Initialise run its full setup again.
                    Initialised = false;
                    return false;
                }
            }
            else
            {
                err = "The RFID reader has not been initialised correctly. Reset or close the screen and re-open to run initialisation again";
                return false;
            }
        }

        /// <summary>
        /// Handles tags already on the reader as listening starts. With none, everything is left to
        /// the reader's TagFound callback, and one tag goes through TagIsFound as if just detected.
        /// More than one raises a failure event without touching any tag, and in that case
        /// ReaderMode is not reset.
        /// </summary>
        private void CheckForExistingTag()
        {
            WriteLogToFile("In CheckForExistingTag");
            var tags = NFCReader.GetTags();

            var numTags = tags.Length;
            var e = new TagFoundEventArgs();
            switch (numTags)
            {
                case 0:
                    WriteLogToFile("In CheckForExisting.No tags found");
                    break;
                case 1:
                    WriteLogToFile("In CheckForExisting.Found a tag");
                    ExistingTagFound = true;
                    TagIsFound(NFCReader, tags[0]);
                    break;
                default:
                    WriteLogToFile("In CheckForExisting.Found multiple tags");
                    ExistingTagFound = true;
                    e.DataOnTag = null;
                    e.TagUniqueID = null;
                    e.DataOK = false;
                    e.ErrorMessage = "More than one tag was found.Only one tag can be read/written to at a time.";
                    OnTagFound(e);
                    break;
            }

        }

        /// <summary>
        /// Deserialization errors are marked handled, so Newtonsoft.Json keeps going and returns
        /// whatever it could build, while each message is gathered and joined by new lines. A blank
        /// input replaces those messages with the no-data text. For example, an empty tag read in
        /// ReadTagOnly mode gives "" here, and that message reaches the user through CheckReadData.
        /// </summary>
        private RFIDCheckinObj ConvertJsonToCheckinObject(String readData, out string error)
        {
            var jsonErrors = new System.Collections.Generic.List<String>();
            error = "";
            var associatedTagInfo = JsonConvert.DeserializeObject<RFIDCheckinObj>(readData,
            new JsonSerializerSettings
            {
                Error = (sender, args) =>
                {
                    jsonErrors.Add(args.ErrorContext.Error.Message);
                    args.ErrorContext.Handled = true;
                },
            });

            if (jsonErrors.Any())
            {
                error = string.Join(Environment.NewLine, jsonErrors);
            }

            if (string.IsNullOrWhiteSpace(readData))
            {
                error = "No data was found on the band.";
            }

            return associatedTagInfo;
        }


        /// <summary>
        /// Appends one tab-separated line, stamped with the local time in general date format, to
        /// GoToTagsDebug.log in LogFilePath. Any failure, including a null path, is swallowed, so
        /// logging never interrupts tag handling.
        /// </summary>
        public void WriteLogToFile(String text)
        {
            if (LogToFile)
            {
                try
                {
                    File.AppendAllText(Path.Combine(LogFilePath, "GoToTagsDebug.log"),
                                                    string.Format("{0:G}\t{1}{2}", DateTime.Now, text, Environment.NewLine));
                }
                catch (Exception)
                {

                }
            }
        }

        /// <summary>
        /// Requires exactly one connected device; zero or several return null with a message, and
        /// SDK exceptions are also turned into a message.
        /// </summary>
        private Device GetGoTagReader(out String err)
        {
            err = "";
            try
            {
                var devices = DeviceManager.Instance.GetDevices();

                switch (devices.Count())
                {
                    case 0:
                        err = "No RFID reader/writer can be found connected to this machine.";
                        return null;
                    case 1:
                        return devices.Single();
                    default:
                        err = "More than one RFID reader/writer has been detected connected to this machine.";
                        return null;
                }
            }
            catch (Exception e)
            {
                err = string.Format("Unexpected error with RFID Reader: {0}", e.GetBaseException().Message);
                return null;
            }
        }


        /// <summary>
        /// Returns false without writing when the tag reports itself locked, and an unformatted tag
        /// that the SDK can format is formatted first. The payload is a single MIME record typed
        /// application/json.
        /// </summary>
        private bool WriteData(Device device, TagInformation tagInfo, String tagJsonData, out string err)
        {
            err = "";
            try
            {

                using (var ndef = NdefTechnology.Connect(device, tagInfo))
                {
                    var tag = ndef.Tag;

                    if (tag.Locked == true)
                    {
                        err = "The tag has been locked, so cannot be written to.";
                        return false;
                    }

                    if (ndef.CanFormat && !tag.Formatted)
                        ndef.Format();

                    // The JSON is written as UTF-8, as ReadData reads it, so names keep their accents.
                    byte[] bytes = Encoding.UTF8.GetBytes(tagJsonData);

                    var extRecord = new NdefMimeRecord("application/json", bytes);
                    var message = new NdefMessage(new NdefRecord[] { extRecord });

                    ndef.WriteNdefMessage(message);
                    return true;
                }
            }
            catch (Exception e)
            {
                err = e.GetBaseException().Message;
                return false;
            }
        }

        #endregion

    }
}
