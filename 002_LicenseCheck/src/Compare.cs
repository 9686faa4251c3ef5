using System;

namespace Compare
{
    public class Class1
    {
        /// <summary>
        /// Compares two dates by calendar day, the time of day left out: negative when a is the
        /// earlier day, 0 on the same day, positive when a is later.
        /// </summary>
        public static int CompareD(ref DateTime a, ref DateTime b)
        {
            return DateTime.Compare(a.Date, b.Date);
        }
    }
}
