/*
 * Exposes one static scale value, 8.4, shared by all callers.
 */
namespace SqlNormalization
{
    internal class Calibration
    {
        /// <summary>
        /// Not readonly, so any reassignment changes it for every reader.
        /// </summary>
        public static double ScaleFactor = 8.4;
    }

}
