/*
 * Holds one customer's check-in record and renders it for display; Newtonsoft.Json serializes it
 * to compact JSON under one-letter property names. AddBooking keys bookings by TourBookID and
 * AddMedicalCode drops duplicate codes. The read-only helpers summarise those two private lists as
 * counts, separated strings and rich-text markup.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
namespace WelraRix.RFIDCheckin
{
    [Serializable]
    public class RFIDCheckinObj
    {

        [JsonProperty(PropertyName = "D")]
        public int CustomerID { get; set; }

        [JsonProperty(PropertyName = "E")]
        public string FirstName { get; set; }

        [JsonProperty(PropertyName = "F")]
        public string LastName { get; set; }

        [JsonProperty(PropertyName = "G")]
        public int Age { get; set; }

        [JsonProperty(PropertyName = "H")]
        public int WeightKg { get; set; }

        [JsonProperty(PropertyName = "I")]
        public string CountryCode { get; set; }

        /// <summary>
        /// Private, but the JsonProperty attribute makes Newtonsoft.Json still write and read it,
        /// so the list travels with the JSON while callers reach it only through AddMedicalCode and
        /// the summary methods.
        /// </summary>
        [JsonProperty(PropertyName = "J")]
        private List<String> MedicalCodes { get; set; }

        /// <summary>
        /// Also private yet serialized because of its JsonProperty attribute; from outside,
        /// AddBooking is the only way to fill it.
        /// </summary>
        [JsonProperty(PropertyName = "K")]
        private List<BookingDetail> BookingDetails { get; set; }

        [Serializable]
        public class BookingDetail
        {
            [JsonProperty(PropertyName = "A")]
            public int TourBookID { get; set; }

            [JsonProperty(PropertyName = "B")]
            public String CheckinCode { get; set; }

            [JsonProperty(PropertyName = "C")]
            public String ProductTime { get; set; }
        }


        /// <summary>
        /// Both lists start empty, so every method can use them without null checks, and JSON
        /// lacking the J or K keys still yields empty lists.
        /// </summary>
        public RFIDCheckinObj()
        {
            MedicalCodes = new List<string>();
            BookingDetails = new List<BookingDetail>();
        }

        /// <summary>
        /// Upserts by TourBookID: a booking with that ID is overwritten with the new code and time,
        /// otherwise a new one is appended. SingleOrDefault throws if two bookings already share
        /// the ID, which this method never creates.
        /// </summary>
        public bool AddBooking(int tourBookID, string checkInCode, DateTime productDateTime, out string addError)
        {
            addError = "";

            var existingBookDetails = BookingDetails.Where(p => p.TourBookID == tourBookID).SingleOrDefault();

            if (existingBookDetails == null)
            {
                existingBookDetails = new BookingDetail();
                BookingDetails.Add(existingBookDetails);
            }

            existingBookDetails.TourBookID = tourBookID;
            existingBookDetails.CheckinCode = checkInCode;
            // Only the time of day is kept, e.g. 14:30 on any date becomes "14:30:00";
            // HumanReadableFormat sorts bookings on this zero-padded text.
            existingBookDetails.ProductTime = productDateTime.TimeOfDay.ToString();

            return true;
        }

        /// <summary>
        /// Returns false and leaves the list unchanged for a duplicate; the comparison is
        /// case-sensitive, so "abc" and "ABC" are both kept.
        /// </summary>
        public bool AddMedicalCode(string code)
        {
            if (MedicalCodes.Contains(code))
            {
                return false;
            }

            MedicalCodes.Add(code);
            return true;
        }

        private const String MedicalConditionCode_None = "NONE";

        /// <summary>
        /// A list holding only the NONE marker, in any letter case, counts as zero conditions. For
        /// example, ["none"] gives 0, while ["NONE", "X"] gives 2, because the marker is ignored
        /// only when it stands alone.
        /// </summary>
        public int NumberMedicalConditions()
        {
            var numMedicalConditions = MedicalCodes.Count;
            if (numMedicalConditions == 1 && MedicalCodes[0].ToUpper() == MedicalConditionCode_None)
            {
                return 0;
            }

            return numMedicalConditions;
        }

        /// <summary>
        /// Joins the codes with the separator, then trims the one trailing copy. For example, ["A",
        /// "B"] with "|" builds "A|B|" and returns "A|B"; an empty list returns "".
        /// </summary>
        public string MedicalCodeList(string seperator)
        {
            var allCodes = "";
            foreach (var c in MedicalCodes)
            {
                allCodes += c + seperator;
            }

            if (allCodes.EndsWith(seperator))
            {
                allCodes = allCodes.Substring(0, allCodes.Length - seperator.Length);
            }
            return allCodes;
        }

        /// <summary>
        /// Builds rich-text markup in which every line ends with AppendLine, and the final Replace
        /// turns those line breaks into &lt;br&gt; tags. Bookings are listed in ProductTime text
        /// order and numbered from 1 by bookingCount.
        /// </summary>
        [JsonIgnore]
        public String HumanReadableFormat
        {
            get
            {
                var bookingCount = 1;

                var sb = new StringBuilder();

                sb.AppendFormat("{0}Name{1}{2}{3}<nbsp>{4}{5}", "<i><size=20>", ":<nbsp></size></i><b><size=25>", "<b><size=25>", FirstName, LastName, "</size></b>").AppendLine();
                sb.AppendFormat("{0}Age{1}{2}{3}{4}<nbsp><nbsp>{0}Weight{1}{2}{5}<nbsp>kg{4}", "<i><size=20>", ":<nbsp></size></i><b><size=25>", "<b><size=25>", Age, "</size></b>", WeightKg).AppendLine();
                sb.AppendFormat("{0}Country{1}{2}{3}{4}", "<i><size=20>", ":<nbsp></size></i><b><size=25>", "<b><size=25>", CountryCode, "</size></b>").AppendLine();
                sb.AppendFormat("{0}Medical{1}{2}{3}{4}", "<i><size=20>", ":<nbsp></size></i><b><size=25>", "<b><size=25>", MedicalCodeList("|"), "</size></b>").AppendLine();

                sb.AppendFormat("{0}Customer ID{1}{2}{3}{4}", "<i><size=20>", ":<nbsp></size></i><b><size=25>", "<b><size=25>", CustomerID, "</size></b>").AppendLine();

                sb.AppendFormat("<b>{0}</b><nbsp>{1}bookings checked-in for today{2}", BookingDetails.Count, "<i><size=20>", ":<nbsp></size></i><b><size=25>").AppendLine();
                foreach (var bookDetail in BookingDetails.OrderBy(p => p.ProductTime))
                {
                    sb.AppendFormat("<nbsp><nbsp>{0}<u>Booking<nbsp>{1}</u>{2}{3}", "<i><size=20>", bookingCount, ":<nbsp></size></i><b><size=25>", "</size></b>").AppendLine();
                    sb.AppendFormat("<nbsp><nbsp><nbsp><nbsp>{0}{1}{2}", "<b><size=25>", bookDetail.TourBookID, "</size></b>").AppendLine();
                    sb.AppendFormat("<nbsp><nbsp><nbsp><nbsp>{0}{1}{2}", "<b><size=25>", bookDetail.CheckinCode, "</size></b>").AppendLine();
                    sb.AppendFormat("<nbsp><nbsp><nbsp><nbsp>{0}{1}{2}", "<b><size=25>", bookDetail.ProductTime, "</size></b>").AppendLine();
                    bookingCount++;
                }

                return sb.ToString().Replace(Environment.NewLine, "<br>");
            }
        }

        /// <summary>
        /// Returns the part of each CheckinCode before its first hyphen, each followed by a tab, in
        /// list order. For example, "AB12-XYZ" then "CD34" give AB12, tab, CD34, tab.
        /// </summary>
        public String GetCheckinDisplayCodes()
        {
            var displayCheckinCodes = "";
            foreach (var booking in BookingDetails)
            {
                var checkinShortCode = booking.CheckinCode.Split(new[] { "-" }, StringSplitOptions.None);
                displayCheckinCodes += string.Format("{0}{1}", checkinShortCode[0], "\t");
            }

            return displayCheckinCodes;
        }


    }
}
