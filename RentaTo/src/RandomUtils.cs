/*
 * Produces random test data (letter strings, names, addresses, phone numbers, postcodes, e-mail
 * addresses and locale ids) plus a random sleep, all built on GenerateString and GenerateInteger,
 * which draw from one shared Random under rndLock.
 */
using System;
using System.Xml.Serialization;
using System.Web.Services;
using System.Threading;
using System.Xml.Schema;
using System.Xml.XPath;

namespace RentaTo
{
    /// <summary>
    /// Static helpers that share one Random instance across all callers, including any test
    /// threads; Random is not thread-safe, so its draws are made under rndLock.
    /// </summary>
    public class RandomUtils
    {
        private const int MAX_MEMBERID_LOW = 900000;
        private const int PHONE_AREACODE_MIN = 100;
        private const int PHONE_AREACODE_MAX = 999;
        private const int PHONE_NUMBER_MIN = 100000;
        private const int PHONE_NUMBER_MAX = 999999;
        private const int POSTCODE_LEN = 6;
        private const int NAME_MIN_LEN = 3;
        private const int NAME_MAX_LEN = 10;

        /// <summary>
        /// Seeded from the current tick count; ResetRandomObj can replace it, for example with a
        /// fixed-seed Random to repeat a sequence.
        /// </summary>
        private static Random rnd = new Random((int)DateTime.Now.Ticks);
        private static readonly object rndLock = new object();

        public static void RandomDelay(int d1, int d2)
        {
            // Sleeps between d1 and d2 - 1 milliseconds; any exception from Sleep is swallowed so
            // a bad delay does not stop the caller.
            int delayTime = GenerateInteger(d1, d2);
            try {
                Thread.Sleep(delayTime);
            } catch (Exception) { }
        }

        public static void ResetRandomObj(Random newRandom)
        {
            rnd = newRandom;
        }

        public static string GenerateString(int intStringSize)
        {
            string strRand = "";
            int intValue = 0;
            // A zero or negative size returns an empty string; each pass picks upper or lower case
            // with equal odds, then a letter, under one lock.
            for (int i = 0; i < intStringSize; i++)
            {
                lock (rndLock)
                {
                    if (rnd.Next(0, 2) == 1)
                    {
                        // The upper bound of Next is exclusive, so this gives 'A' to 'Z'.
                        intValue = rnd.Next(65, 91);
                    }
                    else
                    {
                        // Likewise 'a' to 'z'.
                        intValue = rnd.Next(97, 123);
                    }
                }

                strRand += (char)intValue;
            }
            return strRand;
        }

        public static int GenerateInteger(int intMin, int intMax)
        {
            // Bounds are min-inclusive and max-exclusive; a reversed pair collapses to intMin, and
            // Next(5, 5) returns 5, so GenerateInteger(5, 3) gives 5.
            if (intMax < intMin)
            {
                intMax = intMin;
            }
            lock (rndLock)
            {
                return rnd.Next(intMin, intMax);
            }
        }

        public static string GenerateName()
        {
            // The length comes from GenerateInteger(3, 10), so names run from 3 to 9 letters.
            return GenerateString(GenerateInteger(NAME_MIN_LEN, NAME_MAX_LEN));
        }

        public static string GenerateFullName()
        {
            return GenerateName() + " " + GenerateName() + " " + GenerateName();
        }

        public static string GenerateAddress()
        {
            return GenerateFullName() + " " + GenerateFullName();
        }

        public static string GeneratePhoneAreaCode()
        {
            // With the exclusive upper bound, area codes run from 100 to 998 and always have three
            // digits.
            return GenerateInteger(PHONE_AREACODE_MIN, PHONE_AREACODE_MAX).ToString();
        }

        public static string GeneratePhoneNumber()
        {
            // Likewise 100000 to 999998, always six digits.
            return GenerateInteger(PHONE_NUMBER_MIN, PHONE_NUMBER_MAX).ToString();
        }

        public static string GeneratePostCode()
        {
            return GenerateString(POSTCODE_LEN);  //Br. time, Canada postcode is 6 max letters/digits
        }

        public static string GenerateEmail(int len)
        {
            if (len <= 0)
                throw new ArgumentOutOfRangeException("GenerateEmail can not take len less than zero");

            return GenerateString(len) + "@" + GenerateString(len) + "." + GenerateString(3);
        }

        public static string GenerateLcid()
        {
            // The bound is exclusive, so every entry of Lcids, the last included, can be picked.
            int randId = GenerateInteger(0, Language.Lcids.Length);
            // Returns the chosen entry's lcid as decimal text.
            return Language.Lcids[randId].lcid.ToString();
        }
    }
}
