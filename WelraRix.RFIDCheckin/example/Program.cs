/*
 * Runs one check-in from the command line. It parses the arguments into an RFIDCheckinObj, prints
 * its band text and check-in codes, and subscribes to the reader singleton's events. It then
 * initialises the reader and starts listening in write-and-read mode. Results, failures included,
 * are only printed, so the exit code is 2 for too few arguments and 0 otherwise.
 */
using System;
using System.Globalization;
using WelraRix.RFIDCheckin;

namespace WelraRix.RFIDCheckin.Example
{
    /// <summary>
    /// Plays the check-in screen's part: builds the check-in, hands it to the reader and prints
    /// every answer. Arguments: customerID firstName lastName age weightKg countryCode
    /// medicalCodes(comma-separated) licenceKey logFolder booking [booking ...], where a booking
    /// is tourBookID,checkinCode,yyyy-MM-ddTHH:mm.
    /// </summary>
    internal static class Program
    {
        private static int Main(string[] args)
        {
            // Ten is the nine fixed arguments (indexes 0 to 8) plus at least one booking at index
            // 9.
            if (args.Length < 10)
            {
                Console.Error.WriteLine("usage: customerID firstName lastName age weightKg countryCode medicalCodes licenceKey logFolder tourBookID,checkinCode,yyyy-MM-ddTHH:mm ...");
                return 2;
            }

            var checkin = new RFIDCheckinObj
            {
                CustomerID = int.Parse(args[0]),
                FirstName = args[1],
                LastName = args[2],
                Age = int.Parse(args[3]),
                WeightKg = int.Parse(args[4]),
                CountryCode = args[5]
            };
            // AddMedicalCode returns false for a code already added, and that case is only
            // reported.
            foreach (var code in args[6].Split(','))
            {
                if (!checkin.AddMedicalCode(code)) Console.WriteLine("Medical code {0} was already added", code);
            }
            for (var i = 9; i < args.Length; i++)
            {
                // Each booking splits on commas into id, code and time. The time is parsed with
                // the invariant culture so the yyyy-MM-ddTHH:mm form reads the same on any
                // machine. AddBooking's error text is thrown away.
                var booking = args[i].Split(',');
                checkin.AddBooking(int.Parse(booking[0]), booking[1], DateTime.Parse(booking[2], CultureInfo.InvariantCulture), out _);
            }

            Console.WriteLine("Band text: {0}", checkin.HumanReadableFormat);
            Console.WriteLine("Check-in codes: {0}", checkin.GetCheckinDisplayCodes());

            var reader = RFIDControllerGoToTags.Instance;
            // Handlers go on before StartListenForTag because a band already on the reader is
            // reported during that call.
            reader.DisableRFIDButtons += (s, e) => Console.WriteLine("RFID buttons disabled");
            reader.TagFound += (s, e) => Console.WriteLine("Tag found: DataOK={0} Mode={1} UID={2} Error={3} Data={4}",
                e.DataOK, e.ReaderMode, e.TagUniqueID == null ? "" : BitConverter.ToString(e.TagUniqueID), e.ErrorMessage, e.DataOnTag?.HumanReadableFormat);

            var initialised = reader.Initialise(true, args[8], args[7], out var initialisationError);
            Console.WriteLine("Initialise: {0} {1}", initialised, initialisationError);

            var listening = reader.StartListenForTag(checkin, RFIDControllerGoToTags.RFIDReaderMode.WriteAndReadTag, out var err);
            Console.WriteLine("StartListenForTag: {0} {1}", listening, err);
            return 0;
        }
    }
}
