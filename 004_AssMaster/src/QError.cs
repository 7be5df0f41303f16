/*
 * Builds an exception that keeps a level, a number and a message on itself, and writes the same
 * three values to the given XmlOutputter during construction. The error therefore reaches the XML
 * output as soon as it is created.
 */
using System;
using System.Windows;
using PXMLPackager3;


namespace AssMaster
{

    /// <summary>
    ///     <para>
    ///         Application error that carries an error level, an error number and a reason,
    ///         and passes them on to the XML output.
    ///     </para>
    /// </summary>
    public class QError : System.ApplicationException, IDisposable
    {
        public int QErrorLevel;
        public int QErrorNumber;

        public string ShowReason;


        /// <summary>
        /// The number defaults to 0 here. xo must not be null, because it is dereferenced without a
        /// check.
        /// </summary>
        public QError(int QELevel, string stringMessage, XmlOutputter xo)
        {
            QErrorLevel = QELevel;
            QErrorNumber = 0;
            // String.Copy throws ArgumentNullException on a null message, before anything is
            // written to xo.
            ShowReason = String.Copy(stringMessage);

            xo.SetQErrorLevel(QELevel);
            xo.SetQErrorNumber(0);
            xo.SetQErrorDescription(stringMessage);
        }

        public QError(int QELevel, string stringMessage, int QENumber, XmlOutputter xo)
        {
            QErrorLevel = QELevel;
            QErrorNumber = QENumber;
            ShowReason = String.Copy(stringMessage);

            xo.SetQErrorLevel(QELevel);
            xo.SetQErrorNumber(QENumber);
            xo.SetQErrorDescription(stringMessage);
        }


        void fw()
        {
            return;
        }

        protected virtual void Dispose(bool disposing)
        {
        }


        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);

            GC.SuppressFinalize(this);
        }
        #endregion

    }
}
