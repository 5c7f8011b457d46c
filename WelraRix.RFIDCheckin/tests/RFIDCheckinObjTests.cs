/*
 * Checks RFIDCheckinObj on its own: replacing a booking, the medical-code rules, the display
 * strings and the JSON shape. Bookings and medical codes are read through JSON.NET serialization,
 * which writes short property names D to K, with the codes under J and the bookings under K.
 */
using System;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace WelraRix.RFIDCheckin.Tests
{
    public class RFIDCheckinObjTests
    {
        /// <summary>
        /// Bookings go in latest first, so the tests can tell insertion order from time order.
        /// </summary>
        private static RFIDCheckinObj TwoBookings()
        {
            var checkin = new RFIDCheckinObj { CustomerID = 7, FirstName = "Ana", LastName = "Lopez", Age = 34, WeightKg = 70, CountryCode = "ES" };
            checkin.AddMedicalCode("ASTHMA");
            checkin.AddMedicalCode("DIABETES");
            checkin.AddBooking(11, "LATE-1", new DateTime(2024, 5, 1, 14, 0, 0), out _);
            checkin.AddBooking(12, "EARLY-2", new DateTime(2024, 5, 1, 9, 30, 0), out _);
            return checkin;
        }

        [Fact]
        public void BookingWithTheSameIdOverwritesAndKeepsTheTimeOfDay()
        {
            var checkin = new RFIDCheckinObj();
            Assert.True(checkin.AddBooking(5, "A-1", new DateTime(2024, 5, 1, 9, 0, 0), out var error));
            Assert.Equal("", error);
            checkin.AddBooking(5, "B-2", new DateTime(2025, 1, 2, 10, 15, 0), out _);

            // Bookings are reached only through the serialized JSON, where K lists them and B and
            // C are a booking's code and time.
            var bookings = (JArray)JObject.Parse(JsonConvert.SerializeObject(checkin))["K"];
            Assert.Single(bookings);
            Assert.Equal("B-2", (string)bookings[0]["B"]);
            // The time is kept as a time of day, so the 2025 date of the replacement does not
            // show.
            Assert.Equal("10:15:00", (string)bookings[0]["C"]);
        }

        [Fact]
        public void MedicalCodesRefuseDuplicatesAndALoneNoneCountsAsNoCondition()
        {
            var checkin = new RFIDCheckinObj();
            Assert.Equal(0, checkin.NumberMedicalConditions());
            Assert.True(checkin.AddMedicalCode("none"));
            Assert.False(checkin.AddMedicalCode("none"));
            // A lone none counts as zero conditions, but once ASTHMA joins both are counted,
            // giving 2.
            Assert.Equal(0, checkin.NumberMedicalConditions());
            Assert.True(checkin.AddMedicalCode("ASTHMA"));
            Assert.Equal(2, checkin.NumberMedicalConditions());
            Assert.Equal("none, ASTHMA", checkin.MedicalCodeList(", "));
            // Only the trailing separator goes, not a code's own last characters.
            checkin.AddMedicalCode("NUTS,");
            Assert.Equal("none, ASTHMA, NUTS,", checkin.MedicalCodeList(", "));
            Assert.Equal("", new RFIDCheckinObj().MedicalCodeList("|"));
        }

        [Fact]
        public void DisplayCodesAndHumanReadableFormatListTheBookings()
        {
            var checkin = TwoBookings();
            // Each booking gives its code's text before the hyphen plus a tab, in insertion order,
            // so LATE-1 then EARLY-2 give LATE then EARLY.
            Assert.Equal("LATE\tEARLY\t", checkin.GetCheckinDisplayCodes());

            var text = checkin.HumanReadableFormat;
            Assert.DoesNotContain(Environment.NewLine, text);
            Assert.Contains("ASTHMA|DIABETES", text);
            Assert.Contains("<b>2</b>", text);
            // Unlike the display codes, the band text orders bookings by time, so 09:30 comes
            // before 14:00.
            Assert.True(text.IndexOf("EARLY-2") < text.IndexOf("LATE-1"));
            Assert.True(text.IndexOf("09:30:00") < text.IndexOf("14:00:00"));
        }

        [Fact]
        public void JsonKeepsTheShortNamesAndPrivateListsAndReadsBackEqual()
        {
            var json = JsonConvert.SerializeObject(TwoBookings());
            var parsed = JObject.Parse(json);
            Assert.Equal(new[] { "D", "E", "F", "G", "H", "I", "J", "K" }, parsed.Properties().Select(p => p.Name));
            Assert.Equal("DIABETES", (string)parsed["J"][1]);
            Assert.Equal(12, (int)parsed["K"][1]["A"]);

            var readBack = JsonConvert.DeserializeObject<RFIDCheckinObj>(json);
            // Serializing the read-back object gives the same JSON, so every field survives a
            // round trip.
            Assert.Equal(json, JsonConvert.SerializeObject(readBack));
        }
    }
}
