// Stand-in for the GoToTags NFC SDK, a device SDK that no registry serves. It drives no device:
// a caller makes a Device, puts bands on it with PutTag and marks them Locked, and the reader
// keeps each band's NDEF message in memory. The licence check refuses every key.
using System;
using System.Collections.Generic;
using System.Linq;
using GoToTags.Nfc;
using GoToTags.Nfc.Devices;
using GoToTags.Nfc.Ndef;

namespace GoToTags.Common.Licensing
{
    public sealed class LicenseManager
    {
        public static LicenseManager Instance { get; } = new LicenseManager();

        /// <summary>No licence server can be reached from the stand-in, so no key unlocks it.</summary>
        public void Unlock(string licenseKey)
        {
            throw new InvalidOperationException("The licence key could not be verified: this SDK stand-in accepts no key.");
        }
    }
}

namespace GoToTags.Nfc
{
    /// <summary>One band on a reader: its UID, its state and the NDEF message it holds.</summary>
    public class TagInformation
    {
        public TagInformation(byte[] uid) { Uid = uid; }
        public byte[] Uid { get; }
        public bool Locked { get; set; }
        public bool Formatted { get; internal set; }
        internal NdefMessage Message { get; set; } = new NdefMessage(new NdefRecord[0]);
    }
}

namespace GoToTags.Nfc.Devices
{
    public delegate void TagFoundEventHandler(Device device, TagInformation tagInfo);

    /// <summary>A reader. Each one made is listed by DeviceManager.</summary>
    public class Device
    {
        private readonly List<TagInformation> tags = new List<TagInformation>();
        private bool listening;

        public Device() { DeviceManager.Instance.Devices.Add(this); }

        public event TagFoundEventHandler TagFound;
        public bool HasTagBuzzer => true;
        public void EnableTagBuzzer(bool enable) { }
        public void StartListenTags() { listening = true; }
        public TagInformation[] GetTags() => tags.ToArray();

        /// <summary>Puts a band on the reader; once listening, the reader reports it.</summary>
        public TagInformation PutTag(byte[] uid)
        {
            var tag = new TagInformation(uid);
            tags.Add(tag);
            if (listening) TagFound?.Invoke(this, tag);
            return tag;
        }
    }

    public sealed class DeviceManager
    {
        public static DeviceManager Instance { get; } = new DeviceManager();
        internal List<Device> Devices { get; } = new List<Device>();
        public IEnumerable<Device> GetDevices() => Devices.ToArray();
    }
}

namespace GoToTags.Nfc.Ndef
{
    public class NdefRecord
    {
        public byte[] Payload { get; protected set; }
    }

    public class NdefMimeRecord : NdefRecord
    {
        public NdefMimeRecord(string mimeType, byte[] payload) { Payload = payload; }
    }

    public class NdefMessage
    {
        public NdefMessage(NdefRecord[] records) { NdefRecords = records.ToList(); }
        public List<NdefRecord> NdefRecords { get; }
    }
}

namespace GoToTags.Nfc.Tech
{
    /// <summary>A connection to one band on a reader, for reading and writing its NDEF message.</summary>
    public sealed class NdefTechnology : IDisposable
    {
        private NdefTechnology(TagInformation tag) { Tag = tag; }

        public static NdefTechnology Connect(Device device, TagInformation tagInfo)
        {
            if (!device.GetTags().Contains(tagInfo)) throw new InvalidOperationException("The tag is not on the reader.");
            return new NdefTechnology(tagInfo);
        }

        public TagInformation Tag { get; }
        public bool CanFormat => !Tag.Locked;
        public void Format() { Tag.Formatted = true; }
        public NdefMessage GetNdefMessage() => Tag.Message;

        public void WriteNdefMessage(NdefMessage message)
        {
            if (Tag.Locked) throw new InvalidOperationException("The tag is locked.");
            Tag.Message = message;
        }

        public void Dispose() { }
    }
}
