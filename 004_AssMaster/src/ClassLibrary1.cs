using AssMaster;
using PXMLPackager3;

namespace ClassLibrary1
{
    /// <summary>
    /// Program resources: messages are keyed by their own text behind a number, such as
    /// "512_An error occurred ...".
    /// </summary>
    public static class rr
    {
        public static string ApplicationName { get; private set; }

        public static void Init(string appName)
        {
            ApplicationName = appName;
        }

        /// <summary>
        /// The message text after its number.
        /// </summary>
        public static string xr(string key)
        {
            return key.Substring(key.IndexOf('_') + 1);
        }
    }

    public static class uu
    {
        public const int TerrorLevel = 1;

        /// <summary>
        /// Raises the program's error, which records the message in xo.
        /// </summary>
        public static void terror(string message, XmlOutputter xo)
        {
            throw new QError(TerrorLevel, message, xo);
        }

        public static unsafe string StringConvert(char* s)
        {
            return new string(s);
        }
    }
}
