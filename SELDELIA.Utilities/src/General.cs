/*
 * Builds production serial numbers, either as a text code from today's date or as five bytes
 * packing a timestamp with type and machine fields, formats bytes as hex, and converts between
 * tick counts and positions. Only the text serial number uses another member here,
 * GetIso8601WeekOfYear, and no state is shared.
 */
using System;
using System.Globalization;
using System.Text;

namespace SELDELIA.Utilities
{
    public class General
    {
        public static string GenerateSerialNumber(int sequentialNumber, string productionLocation, string articleGroup)
        {
            DateTime dateTime = DateTime.Today;
            // Year's last digit, two-digit ISO week, then day of week with Sunday as 0; a Thursday
            // in week 7 of a year ending in 4 gives "4074".
            string time = dateTime.ToString("yyyy").Substring(3)
                          + GetIso8601WeekOfYear(dateTime).ToString("D2") + ((int)dateTime.DayOfWeek);

            return productionLocation + articleGroup + time + sequentialNumber.ToString("D6");
        }

        public static byte[] GenerateSerialNumber(int type = 0, int subtype = 0, int maschineId = 0, DateTime? date = null)
        {
            // 40 bit = 5 byte 0x00 0x00 0x00 0x00 0x00;
            byte[] barcodedata = new byte[5];

            DateTimeFormatInfo myDTFI = DateTimeFormatInfo.CurrentInfo;

            if (date == null)
            {
                date = DateTime.Now;
            }

            Calendar cal = myDTFI.Calendar;

            int jahr = date.Value.Year;
            int monat = date.Value.Month;
            int tag = date.Value.Day;
            int stunde = date.Value.Hour;
            int minute = date.Value.Minute;
            int sekunde = date.Value.Second;

            // Seconds round down to a multiple of five, so each step below is five seconds.
            sekunde = (sekunde - (sekunde % 5));

            // Every month counts as 31 days, so one year spans 6,428,160 steps and real dates
            // leave gaps in the count.
            long minutenJahr = (jahr - 2016) * 12 * 60 * 24 * 31 * 12;
            long minutenMonat = ((monat) - 1) * 12 * 60 * 24 * 31;
            long minutenTag = ((tag) - 1) * 12 * 60 * 24;
            long minutenTotalInTag = ((stunde) * 12 * 60);
            long minutenTotalInStunde = (minute * 12);
            long minutenTotalInMinute = sekunde / 5;

            long minutenGesamt = minutenJahr + minutenMonat + minutenTag + minutenTotalInTag + minutenTotalInStunde + minutenTotalInMinute;

            int woche = cal.GetWeekOfYear(date.Value, myDTFI.CalendarWeekRule, myDTFI.FirstDayOfWeek);

            barcodedata[0] = (byte)((type << 3) + subtype);
            // Bytes 1 to 3 take bits 20–27, 12–19 and 4–11 of the step count; bits above 27 are
            // dropped.
            barcodedata[1] = (byte)((minutenGesamt & 0b001111111100000000000000000000) >> 20);
            barcodedata[2] = (byte)((minutenGesamt & 0b000000000011111111000000000000) >> 12);
            barcodedata[3] = (byte)((minutenGesamt & 0b000000000000000000111111110000) >> 4);
            // The lowest four bits fill the high nibble, leaving the low nibble for maschineId: 13
            // steps gives 0xD0, and id 3 makes 0xD3.
            barcodedata[4] = (byte)((minutenGesamt & 0b000000000000000000000000001111) << 4);

            barcodedata[4] = (byte)(barcodedata[4] + maschineId);


            return barcodedata;
        }

        public static string ByteArrayToString(byte[] byteArray)
        {
            StringBuilder stringBuilder = new StringBuilder(byteArray.Length * 2);
            foreach (byte sByte in byteArray)
            {
                // Two lowercase hex digits plus a space per byte, so {0x0A, 0xFF} yields "0a ff "
                // with a trailing space.
                stringBuilder.AppendFormat("{0:x2} ", sByte);
            }

            return stringBuilder.ToString();
        }

        public static int GetIso8601WeekOfYear(DateTime date)
        {
            // Seek the week of the year using the invariant culture's calendar.
            DayOfWeek day = CultureInfo.InvariantCulture.Calendar.GetDayOfWeek(date);
            // Moving Monday to Wednesday ahead three days reaches the same ISO week's Thursday, so
            // late-December Mondays count as week 1.
            if (day >= DayOfWeek.Monday && day <= DayOfWeek.Wednesday)
            {
                date = date.AddDays(3);
            }

            return CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(date, CalendarWeekRule.FirstFourDayWeek,
                       DayOfWeek.Monday);
        }

        public static double GetPositionInMeasurementUnit(double height, double minHeight, int pitch, int offset,
            bool isImperial)
        {
            if (height < minHeight)
            {
                return offset / 10d;
            }
            else
            {
                if (!isImperial)
                {
                    // Pitch applies per 4096 ticks, a tenth of it in metric: 4096 ticks above
                    // minHeight, pitch 5, offset 20 gives 2.5, or 7 imperial.
                    return (height - minHeight) * pitch / 4096d / 10d + offset / 10d;
                }

                return (height - minHeight) * pitch / 4096d + offset / 10d;
            }
        }

        public static double GetPositionInHALLTicks(double height, int pitch, int offset, int minHeight,
            bool isImperial)
        {
            if (!isImperial)
            {
                // Inverse of GetPositionInMeasurementUnit without its clamp: 2.5, pitch 5, offset
                // 20 gives minHeight + 4096.
                return (height - offset / 10d) / pitch * 4096 * 10 + minHeight;
            }

            return (height - offset / 10d) / pitch * 4096 + minHeight;
        }
    }
}
